''' <summary>
''' Keeps a file of 8-byte records on the RecordFile base, each holding two Int32 record numbers at
''' offsets 0 and 4. All access goes through shared methods and one shared instance, which
''' GetFileInstance replaces and Initialize or AppendRecord then load. AppendRecord adds a record,
''' rebuilds the key index and saves. MarkRecord deletes the record whose second number matches.
''' </summary>
Friend NotInheritable Class RecordStore
    Inherits ComponentException

    Private Shared fileLabel As Object = StringTable.GetString(-54503775)
    Private Shared fileName As Sage50FileLayout.Sage50AccountsDtaFile = Sage50FileLayout.Sage50AccountsDtaFile.PCTRNPIX
    Private Shared fileRecordSizeBytes As Integer = 8
    Private Shared fileInstance As RecordStore = Nothing
    Private Shared fileInstanceWasInitialized As Boolean = False

    Private Sub New()

    End Sub

    Protected Sub New(ByVal filename As String, ByVal fileSizeBytes As Integer)
        MyBase.New(filename, fileSizeBytes)
    End Sub

    Friend Shared Sub AppendRecord(ByVal transactionRecordNumber As Integer, ByVal nextRecordNumber As Integer)
        GetFileInstance()

        fileInstance.LoadWithRetry(-1, -1)

        Dim outstandingRecordNumbers(fileRecordSizeBytes - 1) As Byte

        Sage50FileLayout.WriteInt32(outstandingRecordNumbers, transactionRecordNumber, 0)

        Sage50FileLayout.WriteInt32(outstandingRecordNumbers, nextRecordNumber, 4)

        fileInstance._records.Add(outstandingRecordNumbers)
        fileInstance.RebuildKeyIndex(0, 4)
        fileInstance.Save()
    End Sub

    Friend Shared Sub Initialize()
        GetFileInstance()
        fileInstance.LoadWithRetry(-1, -1)
        fileInstanceWasInitialized = True
    End Sub

    Private Shared Sub GetFileInstance()
        ' Each call builds a fresh instance, so whatever the previous one loaded is replaced until
        ' the next LoadWithRetry.
        fileInstance = New RecordStore(CStr(fileLabel), Sage50FileLayout.GetRecordSize(fileName))
    End Sub

    Friend Shared Sub MarkRecord(ByVal headerRecordNumber As Integer)
        If Not fileInstanceWasInitialized Then
            Initialize()
        End If

        Dim recordIndex As Integer = FindRecordIndex(headerRecordNumber)

        ' FindRecordIndex is 1-based and returns 0 for not found. For example, with records (10,
        ' 3) and (11, 7), MarkRecord(7) deletes record 2.
        If recordIndex > 0 Then
            fileInstance.DeleteRecord(recordIndex)
        End If
    End Sub

    ''' <summary>
    ''' Scans in file order for the first record whose Int32 at offset 4 equals the argument.
    ''' fileInstance must already be set by Initialize or AppendRecord.
    ''' </summary>
    Friend Shared Function FindRecordIndex(ByVal headerRecordNumber As Integer) As Integer
        Dim totalRecords As Integer = fileInstance._records.Count
        For recordIndex As Integer = 1 To totalRecords
            Dim buffer As Byte() = fileInstance._records(recordIndex - 1)
            Dim currentHeaderRecordNumber As Integer = Sage50FileLayout.ReadInt32(buffer, 4)
            If currentHeaderRecordNumber = headerRecordNumber Then
                Return recordIndex
            End If
        Next
        Return 0
    End Function

End Class
