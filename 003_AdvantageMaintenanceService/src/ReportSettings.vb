''' <summary>
''' Holds a label, an amount, a limit and an enabled flag, read and written through paired Get and
''' Set methods with no validation. The constructor explicitly sets the flag to False. The label
''' starts as Nothing and both amounts start at zero until set.
''' </summary>
Friend NotInheritable Class ReportSettings

    Private _label As String
    Private _amount As Decimal
    Private _limit As Decimal
    Private _enabled As Boolean

    Public Sub New()
        SetEnabled(False)
    End Sub

    Friend Function GetLabel() As String
        Return _label
    End Function

    Friend Sub SetLabel(value As String)
        _label = value
    End Sub

    Friend Function GetAmount() As Decimal
        Return _amount
    End Function

    Friend Sub SetAmount(value As Decimal)
        _amount = value
    End Sub

    Friend Function GetLimit() As Decimal
        Return _limit
    End Function

    Friend Sub SetLimit(value As Decimal)
        _limit = value
    End Sub

    Friend Function GetEnabled() As Boolean
        Return _enabled
    End Function

    Friend Sub SetEnabled(value As Boolean)
        _enabled = value
    End Sub

End Class
