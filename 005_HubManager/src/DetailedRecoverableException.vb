' Extends RecoverableException with a Detail field, which the two-argument constructor fills from
' userFriendlyMessage.
Imports AdvantageCommonCode

Public NotInheritable Class DetailedRecoverableException
    Inherits RecoverableException

    Friend Detail As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String, ByVal userFriendlyMessage As String)
        MyBase.New(message)
        Me.Detail = userFriendlyMessage
    End Sub
End Class
