''' <summary>
''' A record that cannot be used: not found, in use by another company, or not readable.
''' </summary>
Public NotInheritable Class InvalidRecordException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
