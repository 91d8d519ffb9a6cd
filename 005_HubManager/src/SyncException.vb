''' <summary>
''' Exception with an optional message, passed to Exception when given.
''' </summary>
Public NotInheritable Class SyncException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
