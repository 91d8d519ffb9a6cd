''' <summary>
''' A recoverable exception that passes an optional message straight to its base class.
''' </summary>
Public NotInheritable Class UpdateRetryException
    Inherits AdvantageCommonCode.RecoverableException

    Public Sub New()

    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
