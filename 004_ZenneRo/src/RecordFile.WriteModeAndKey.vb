Partial Public Class RecordFile

    ''' <summary>
    ''' Where a write goes: the data file, the in-memory record list, or both.
    ''' </summary>
    Friend Enum DataFileWriteMode
        FileAndMemory
        FileOnly
        Overwrite
        Replace
        Update
        autoDetect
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
