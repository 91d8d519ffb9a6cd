''' <summary>
''' Keeps a record file of 8-byte entries, each holding an offset at byte 0 and a record id at byte
''' 4, and works on it through shared methods that all use one shared instance. AppendRecord and
''' Open each replace that instance with a new one and reload it before use. AppendRecord then adds
''' the entry, rebuilds the key index and saves. RemoveRecord opens the file only on first use, then
''' finds the entry by id through FindRecordIndex and deletes it.
''' </summary>
Friend NotInheritable Class AccountsDataFile : Inherits ComponentException

#Region "Members"

    Private Shared _fileName As Object = StringTable.GetString(-54503801)
    Private Shared _fileKind As Sage50FileLayout.Sage50AccountsDtaFile = Sage50FileLayout.Sage50AccountsDtaFile.PCTRNSAX
    Private Shared _payloadSize As Integer = 8

    Private Shared _instance As AccountsDataFile = Nothing
    Private Shared _isOpen As Boolean = False

#End Region

#Region "Constructor"

    Private Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal fileName As String, ByVal recordSize As Integer)
        MyBase.New(fileName, recordSize)
    End Sub

#End Region

#Region "Public Methods"

    Friend Shared Sub AppendRecord(ByVal offset As Integer, ByVal recordId As Integer)

        ' initialize
        Call CreateInstance()

        _instance.LoadWithRetry(-1, -1)

        ' create the payload
        Dim payload(0 To _payloadSize - 1) As Byte

        ' write both values into the payload
        Call Sage50FileLayout.WriteInt32(payload, offset, 0)
        ' The id goes at byte 4, the same position FindRecordIndex reads, so searches match on the
        ' id and not on the offset.
        Call Sage50FileLayout.WriteInt32(payload, recordId, 4)

        ' add to the records
        _instance._records.Add(payload)

        ' save to file
        _instance.RebuildKeyIndex(0, 4)
        _instance.Save()

    End Sub

    Friend Shared Sub Open()

        ' initialize
        Call CreateInstance()

        ' load the records
        _instance.LoadWithRetry(-1, -1)

        ' mark as open
        _isOpen = True

    End Sub

    Friend Shared Sub RemoveRecord(ByVal recordId As Integer)

        ' open the file if not already open
        If _isOpen = False Then
            Call Open()
        End If

        Dim recordIndex As Integer = FindRecordIndex(recordId)
        ' FindRecordIndex returns a 1-based position, or 0 when there is no match, so only a found
        ' entry is passed to DeleteRecord.
        If Not recordIndex <= 0 Then
            _instance.DeleteRecord(recordIndex)
        End If

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Scans from the first entry and returns the 1-based position of the first entry whose id
    ''' matches, so with duplicate ids only the earliest is found; _instance must already exist.
    ''' </summary>
    Friend Shared Function FindRecordIndex(ByVal recordId As Integer) As Integer

        Dim recordCount As Integer = _instance._records.Count
        Dim index As Integer = 1

        While index <= recordCount
            If Sage50FileLayout.ReadInt32(_instance._records.Item(index - 1), 4) = recordId Then
                Return index
            End If
            index = index + 1
        End While

        Return 0
    End Function

    ''' <summary>
    ''' Creates the shared instance
    ''' </summary>
    Private Shared Sub CreateInstance()
        _instance = New AccountsDataFile(CStr(_fileName), Sage50FileLayout.GetRecordSize(_fileKind))
    End Sub

#End Region

End Class
