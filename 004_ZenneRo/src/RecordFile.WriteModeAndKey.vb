Partial Public Class RecordFile

    ''' <summary>
    ''' Where a write goes: the data file alone, or the file and the in-memory record list.
    ''' The callers' other names for a write of a changed record write to both.
    ''' </summary>
    Friend Enum DataFileWriteMode
        FileAndMemory
        FileOnly
        Overwrite = FileAndMemory
        Replace = FileAndMemory
        Update = FileAndMemory
        autoDetect = FileAndMemory
    End Enum

    Partial Public NotInheritable Class RecordKey

        ''' <summary>The segment value, compared first.</summary>
        Friend Function SegmentValue() As Integer
            Return _segmentValue
        End Function

        Friend Sub SegmentValue(ByVal value As Integer)
            _segmentValue = value
        End Sub

        ''' <summary>The total value, compared within a segment.</summary>
        Friend Function TotalValue() As Integer
            Return _totalValue
        End Function

        Friend Sub TotalValue(ByVal value As Integer)
            _totalValue = value
        End Sub

    End Class

End Class
