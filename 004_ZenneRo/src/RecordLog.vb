''' <summary>
''' Keeps one shared instance over a data file of fixed-size records, each holding two 32-bit
''' integers. AppendRecord creates and loads a fresh instance, adds an encoded record, rebuilds the
''' key index and saves. RemoveRecord initializes the instance on first use, then finds a record by
''' its second integer and deletes it by position.
''' </summary>
Friend NotInheritable Class RecordLog
    Inherits ComponentException

    Private Shared _fileName As Object = StringTable.GetString(-54503704)

    Private Shared _dtaFile As Sage50FileLayout.Sage50AccountsDtaFile = Sage50FileLayout.Sage50AccountsDtaFile.PCTRNSIX

    ''' <summary>
    ''' Eight bytes: the first integer at offset 0 and the second at offset 4.
    ''' </summary>
    Private Shared _recordLength As Integer = 8

    Private Shared _instance As RecordLog = Nothing

    Private Shared _initialized As Boolean = False

    Private Sub New()
    End Sub

    Protected Sub New(dtaFileName As String, longRecLen As Integer)
        MyBase.New(dtaFileName, longRecLen)
    End Sub

    Friend Shared Sub AppendRecord(pStx As Integer, pClid As Integer)
        ' A new instance replaces any earlier one, so the record is appended to freshly loaded
        ' contents.
        CreateInstance()
        _instance.LoadWithRetry(-1, -1)
        Dim array As Byte() = New Byte(_recordLength - 1) {}
        Sage50FileLayout.WriteInt32(array, pStx, 0)
        Sage50FileLayout.WriteInt32(array, pClid, 4)
        _instance._records.Add(array)
        _instance.RebuildKeyIndex(0, 4)
        _instance.Save()
    End Sub

    Friend Shared Sub Initialize()
        CreateInstance()
        _instance.LoadWithRetry(-1, -1)
        _initialized = True
    End Sub

    Private Shared Sub CreateInstance()
        _instance = New RecordLog(CStr(_fileName), Sage50FileLayout.GetRecordSize(_dtaFile))
    End Sub

    Friend Shared Sub RemoveRecord(pClid As Integer)
        If Not _initialized Then
            Initialize()
        End If
        Dim logicalRecordIndex As Integer = FindRecordIndex(pClid)
        ' Positions are 1-based, so 0 means no match and nothing is deleted.
        If logicalRecordIndex > 0 Then
            _instance.DeleteRecord(logicalRecordIndex)
        End If
    End Sub

    ''' <summary>
    ''' Scans in order and returns the 1-based position of the first matching record. For example, a
    ''' match in list slot 1 returns 2. Needs _instance to exist already.
    ''' </summary>
    Friend Shared Function FindRecordIndex(pClid As Integer) As Integer
        Dim result As Integer
        Dim count As Integer = _instance._records.Count
        For i As Integer = 1 To count
            If Sage50FileLayout.ReadInt32(_instance._records(i - 1), 4) = pClid Then
                result = i
                Return result
            End If
        Next
        result = 0
        Return result
    End Function
End Class
