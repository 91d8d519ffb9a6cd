Imports Sage50FileLayout

Partial Module SageRecordReader

    ''' <summary>
    ''' Decodes a raw project status record at fixed byte offsets into a ProjectStatus, trimming
    ''' padding from its Windows-1252 reference and name fields.
    ''' </summary>
    Friend Function BuildProjectStatus(data As Byte()) As ProjectStatus

        Dim _projectStatus As New ProjectStatus

        _projectStatus.id = ReadInt32(data, 0)
        ' The reference and name fields are read separately and trimmed, so surrounding padding is
        ' not kept in the stored values.
        _projectStatus.reference = ReadCp1252String(data, 4, 15).Trim
        _projectStatus.name = ReadCp1252String(data, 20, 30).Trim
        ' Postings are allowed for any non-zero value, not only 1.
        _projectStatus.allowPostings = (ReadUInt16(data, 53) <> 0)

        Return _projectStatus

    End Function

End Module
