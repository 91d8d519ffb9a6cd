''' <summary>
''' Exception carrying only a caller-supplied message, with no added members.
''' </summary>
Public Class CellValidationException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
