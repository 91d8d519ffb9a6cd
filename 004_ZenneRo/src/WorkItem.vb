''' <summary>
''' Holds four values for one entry: a nominal code, a sign, an amount kind and a flag that asks for
''' the entry to be skipped when zero. The constructor first sets defaults and then replaces every
''' one of them with its arguments, so only skipWhenZero actually falls back to a default, which is
''' False. No value is checked, so the sign can be any Integer.
''' </summary>
Friend NotInheritable Class WorkItem
    Private _nominalCode As Integer
    Private _sign As Integer
    Private _amountType As ModuleNameHelper.ModuleKind
    Private _skipWhenZero As Boolean


    Friend Sub New(ByVal nominalCode As Integer, ByVal sign As Integer, ByVal amountType As ModuleNameHelper.ModuleKind, Optional ByVal skipWhenZero As Boolean = False)
        SetNominalCode(-1)
        SetSign(1)
        SetAmountType(CType(1, ModuleNameHelper.ModuleKind))
        SetSkipWhenZero(False)
        SetNominalCode(nominalCode)
        SetSign(sign)
        SetAmountType(amountType)
        SetSkipWhenZero(skipWhenZero)
    End Sub

    Friend Function GetNominalCode() As Integer
        Return _nominalCode
    End Function

    Friend Sub SetNominalCode(ByVal value As Integer)
        _nominalCode = value
    End Sub

    Friend Function GetSign() As Integer
        Return _sign
    End Function

    Friend Sub SetSign(ByVal value As Integer)
        _sign = value
    End Sub

    Friend Function GetAmountType() As ModuleNameHelper.ModuleKind
        Return _amountType
    End Function

    Friend Sub SetAmountType(ByVal value As ModuleNameHelper.ModuleKind)
        _amountType = value
    End Sub

    Friend Function GetSkipWhenZero() As Boolean
        Return _skipWhenZero
    End Function

    Friend Sub SetSkipWhenZero(ByVal value As Boolean)
        _skipWhenZero = value
    End Sub
End Class
