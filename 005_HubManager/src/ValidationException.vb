' Recoverable exception for validation failures, with an optional message.
Imports AdvantageCommonCode

Public NotInheritable Class ValidationException
    Inherits RecoverableException

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
