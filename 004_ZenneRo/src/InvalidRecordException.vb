''' <summary>
''' Thrown by the record parsers and the data objects when a fixed-layout record is deleted or
''' cannot be read as the record it should be; the batch loaders skip such records.
''' </summary>
<Serializable()>
Public Class InvalidRecordException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
