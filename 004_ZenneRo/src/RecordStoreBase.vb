''' <summary>
''' Keeps the data file's list of 8-byte keys in a shared instance and changes it only through
''' shared calls. AddRecord and Open each build a fresh instance and load the file. AddRecord then
''' appends a key that holds the sequence and record numbers, reindexes the list and saves it. Seek
''' loads the list once per run through Open, finds a key with FindRecordIndex and deletes that
''' entry. FindRecordIndex reads the shared instance directly, so Open or AddRecord must have run
''' first.
''' </summary>
Friend NotInheritable Class RecordStoreBase
    Inherits ComponentException

    Private Shared _Filename As String = "PCTRNAIX"
    Private Shared _File As Sage50FileLayout.Sage50AccountsDtaFile = Sage50FileLayout.Sage50AccountsDtaFile.PCTRNAIX

    Private Shared _ItemSize As Integer = 8
    Private Shared _Instance As RecordStoreBase = Nothing 'singleton

    Private Shared _EntireKeyListReadIn As Boolean = False

    Private Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(filename As String, filesize As Integer)

        MyBase.New(filename, filesize)

    End Sub

    'Add a key for a record being added to the data file
    Friend Shared Sub AddRecord(sequenceNumber As Int32, recordNumber As Int32)

        CreateInstance()
        _Instance.LoadWithRetry(-1, -1)

        Dim newKey As Byte() = New Byte(_ItemSize - 1) {}
        Sage50FileLayout.WriteInt32(newKey, sequenceNumber, 0)
        Sage50FileLayout.WriteInt32(newKey, recordNumber, 4)

        _Instance._records.Add(newKey)

        _Instance.RebuildKeyIndex(0, 4)
        _Instance.Save()

    End Sub

    Friend Shared Sub Open()
        CreateInstance()
        _Instance.LoadWithRetry(-1, -1)
        _EntireKeyListReadIn = True
    End Sub

    Private Shared Sub CreateInstance()
        _Instance = New RecordStoreBase(_Filename, Sage50FileLayout.GetRecordSize(_File))
    End Sub

    'Read a key (determined by its' sequence number) then delete the record from the data file
    Friend Shared Sub Seek(sequenceNumberToRemove As Integer)

        If _EntireKeyListReadIn = False Then
            Open()
        End If

        Dim listIndex As Integer = FindRecordIndex(sequenceNumberToRemove)
        If listIndex > 0 Then
            _Instance.DeleteRecord(listIndex)
        End If

    End Sub

    Friend Shared Function FindRecordIndex(sequenceNumber As Integer) As Integer

        Dim listIndex As Integer = 0 'list index start at 1

        For searchIndex As Integer = 1 To _Instance._records.Count
            If Sage50FileLayout.ReadInt32(_Instance._records(searchIndex - 1), 4) = sequenceNumber Then
                listIndex = searchIndex
                Exit For
            End If
        Next searchIndex

        FindRecordIndex = listIndex

    End Function

End Class
