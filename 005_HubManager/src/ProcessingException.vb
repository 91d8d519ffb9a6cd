''' <summary>
''' Exception carrying only a message, which is passed to Exception.
''' </summary>
Public NotInheritable Class ProcessingException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
