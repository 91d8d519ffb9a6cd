''' <summary>
''' Exception carrying an optional message, with no extra state of its own.
''' </summary>
Public NotInheritable Class StoreException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
