''' <summary>
''' Holds a code, an amount, a balance and an active flag behind Friend getter and setter methods,
''' with no checks or logic between them. A new instance starts inactive because the constructor
''' calls SetActive(False); code stays Nothing and both decimals stay zero until they are set.
''' </summary>
Friend NotInheritable Class FieldSnapshot
    Private code As String
    Private amount As Decimal
    Private balance As Decimal
    Private active As Boolean

    Public Sub New()
        SetActive(False)
    End Sub

    Friend Function GetCode() As String
        Return code
    End Function

    Friend Sub SetCode(ByVal value As String)
        code = value
    End Sub

    Friend Function GetAmount() As Decimal
        Return amount
    End Function

    Friend Sub SetAmount(ByVal value As Decimal)
        amount = value
    End Sub

    Friend Function GetBalance() As Decimal
        Return balance
    End Function

    Friend Sub SetBalance(ByVal value As Decimal)
        balance = value
    End Sub

    Friend Function IsActive() As Boolean
        Return active
    End Function

    Friend Sub SetActive(ByVal value As Boolean)
        active = value
    End Sub
End Class
