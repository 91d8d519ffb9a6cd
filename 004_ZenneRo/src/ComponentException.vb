''' <summary>
''' Builds a RecordFile whose path is the data directory joined with a label.
''' </summary>
Friend Class ComponentException
    Inherits RecordFile

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal label As String, ByVal elementSizeBytes As Integer)
        MyBase.New(RecordFile.GetDataDirectory() & label, elementSizeBytes)
    End Sub

End Class
