' Exception type that carries only a message supplied by the caller.
Imports SQLighter



Public Class EmailAddressNotValidatedException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
