' A recoverable exception that also carries a detail string alongside its message.
Imports AdvantageCommonCode

Public NotInheritable Class RecoverableDetailException
    Inherits RecoverableException
    Friend Detail As String
    Public Sub New()
    End Sub

    Public Sub New(message As String, detailText As String)
        MyBase.New(message)
        Detail = detailText
    End Sub
End Class
