''' <summary>
''' Keeps a shared journal of 8-byte entries, each written as an accounts-file offset at byte 0 and
''' a record offset at byte 4. Open and AppendRecord recreate the shared instance and load it before
''' use. AppendRecord adds an entry, then saves. WriteRecord deletes the first entry holding a given
''' record offset. FindRecordIndex reads the loaded entries directly, so Open must run first.
''' </summary>
Friend NotInheritable Class AccountsJournal
    Inherits ComponentException
    Private Shared _emptyObject As Object = StringTable.GetString(-54503748)
    Private Shared _actFileId As Sage50FileLayout.Sage50AccountsDtaFile = Sage50FileLayout.Sage50AccountsDtaFile.PCTRNCIX
    Private Shared _vintEntrySize As Integer = 8
    Private Shared _dat As AccountsJournal = Nothing
    Private Shared _suppresFileFieldLoggingOnOpen As Boolean = False

    Private Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(pstrFilePath As String, pintEntrySize As Integer)
        MyBase.New(pstrFilePath, pintEntrySize)
    End Sub

    Friend Shared Sub AppendRecord(ByVal pintAccountsFileOffset As Integer, ByVal pintRecordOffset As Integer)
        LoadActDatOnDemand()
        _dat.LoadWithRetry(-1, -1)

        Dim byt(_vintEntrySize - 1) As Byte
        Sage50FileLayout.WriteInt32(byt, pintAccountsFileOffset, 0)
        Sage50FileLayout.WriteInt32(byt, pintRecordOffset, 4)
        _dat._records.Add(byt)
        _dat.RebuildKeyIndex(0, 4)
        _dat.Save()
    End Sub

    Friend Shared Sub Open()
        LoadActDatOnDemand()
        _dat.LoadWithRetry(-1, -1)
        _suppresFileFieldLoggingOnOpen = True
    End Sub

    Private Shared Sub LoadActDatOnDemand()
        _dat = New AccountsJournal(CStr(_emptyObject), Sage50FileLayout.GetRecordSize(_actFileId))
    End Sub

    Friend Shared Sub WriteRecord(intRecordId As Integer)
        ' Once Open has run, the flag stays set, so later calls reuse the loaded entries instead
        ' of reloading.
        If Not _suppresFileFieldLoggingOnOpen Then
            Open()
        End If

        Dim recordOffset As Integer = FindRecordIndex(intRecordId)
        ' Positions are 1-based and 0 means no match; a match on the third entry deletes position
        ' 3.
        If recordOffset > 0 Then
            _dat.DeleteRecord(CLng(recordOffset))
        End If
    End Sub

    Friend Shared Function FindRecordIndex(intRecordId As Integer) As Integer
        For lintIndex As Integer = 1 To _dat._records.Count
            If Sage50FileLayout.ReadInt32(_dat._records(lintIndex - 1), 4) = intRecordId Then
                Return lintIndex
            End If
        Next

        Return 0
    End Function
End Class
