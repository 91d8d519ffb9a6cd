''' <summary>
''' Opens a record file named by a fixed table name, scans every record, and increments the Int32
''' counter at offset 4 of each record whose first Int32 equals the requested type. It also stamps
''' the current time at offset 84 and writes that record back in place.
''' </summary>
Friend NotInheritable Class DataFileRecords
    Inherits ComponentException
    Private Shared _tableName As Object = "syssec_sup"
    Private Shared _tableType As Sage50FileLayout.Sage50AccountsDtaFile = Sage50FileLayout.Sage50AccountsDtaFile.TABLEMETADATA
    Private Shared hubCoID As Integer = 109
    Private Shared hubftrId As Integer = 131
    Private Shared securityData As DataFileRecords = Nothing

    Private Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal tablename As String, ByVal tableType As Integer)
        MyBase.New(tablename, tableType)
    End Sub

    ''' <summary>
    ''' Returns 0 when no record matches. When several records match, each one is incremented and
    ''' the value from the last one is returned. Records are written back by 1-based position, so
    ''' index + 1 is used.
    ''' </summary>
    Friend Shared Function IncrementRecordCount(ByVal recordType As Constants.StringConstants) As Integer
        Dim index As Integer
        Dim returnCount As Integer = 0
        getSecurityData()

        securityData.LoadWithRetry(-1, -1)
        For index = 0 To securityData._records.Count - 1
            If Sage50FileLayout.ReadInt32(securityData._records(index), 0) = CInt(recordType) Then
                returnCount = Sage50FileLayout.ReadInt32(securityData._records(index), 4) + 1
                'and then update
                Sage50FileLayout.WriteInt32(securityData._records(index), returnCount, 4)
                Sage50FileLayout.WriteOADate(securityData._records(index), DateTime.Now, 84)
                securityData.WriteRecord(securityData._records(index), index + 1, RecordFile.DataFileWriteMode.Update)
            End If
        Next

        Return returnCount
    End Function

    Private Shared Sub getSecurityData()

        ' Replaces the shared instance on every call, so each count starts from a freshly loaded
        ' file.
        securityData = New DataFileRecords(CStr(_tableName), Sage50FileLayout.GetRecordSize(_tableType))
    End Sub
End Class
