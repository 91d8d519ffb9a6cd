''' <summary>
''' A RecoverableException subtype whose parameterless constructor passes an empty message.
''' </summary>
Public Class IgnoreSiteException
    Inherits RecoverableException
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New()
        MyBase.New(String.Empty)
    End Sub
End Class
