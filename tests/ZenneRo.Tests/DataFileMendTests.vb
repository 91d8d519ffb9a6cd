Imports AdvantageCommonCode

''' <summary>Records and date fields of the accounting data files.</summary>
<Collection("AreaB session")>
Public Class DataFileMendTests

    ''' <summary>
    ''' A nominal account is found through the index file, then read from the data file at the
    ''' record number the index gives. The folder setting's key and the index name are the
    ''' program's own expressions.
    ''' </summary>
    <Fact>
    Public Sub TheLastAccountInTheNominalIndexIsFound()
        UseProductCode(26)
        Dim folder As String = NewDataFolder() & IO.Path.DirectorySeparatorChar
        Globals.CurrentCompany = New Company()
        Globals.CurrentCompany.SetId(0)
        Settings.addParameter(StringTable.GetString(-54343222), StringTable.GetString(-54343222), folder, "", Settings.ParameterType.FOLDER, False, False, Settings.SettingsSection.GLOBALS, False, Nothing)

        Dim indexSize As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.NOMINDEX)
        Dim index(2 * indexSize - 1) As Byte
        Dim nominalSize As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.NOMINAL)
        Dim nominals(2 * nominalSize - 1) As Byte
        For i As Integer = 0 To 1
            Dim accountRef As String = CStr(1000 * (i + 1))
            Sage50FileLayout.WriteFixedString(index, accountRef, i * indexSize, 8)
            Sage50FileLayout.WriteInt32(index, i + 1, i * indexSize + 9)
            Sage50FileLayout.WriteFixedString(nominals, accountRef, i * nominalSize, 8)
        Next
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & "loadNominalCodesThroughDirectAccess", index)
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & "NOMINAL.DTA", nominals)

        Dim nominal = NominalFunctions.NominalCode.loadRecordByDirectFileAccess("2000")

        Assert.NotNull(nominal)
        Assert.Equal("2000", nominal.ACCOUNT_REF)
    End Sub

    ' The goods received note date is a two-byte day number just before the quantity.
    <Fact>
    Public Sub GoodsReceivedNoteDateIsReadAsADayNumber()
        Dim record(255) As Byte
        Sage50FileLayout.WriteInt32(record, 42, 0)
        Sage50FileLayout.WriteDayNumber(record, New Date(2024, 5, 17), 136)
        Sage50FileLayout.WriteDouble(record, 4.0, 138)

        Dim note = CType(GoodsNoteFunctions.GoodsReceivedNote.getGoodsReceivedNoteFromDtaRecord(28, record, Nothing, 1, True), GoodsNoteFunctions.GoodsReceivedNote)

        Assert.Equal(New Date(2024, 5, 17), note.POSTED_DATE)
        Assert.Equal(4D, note.QTY_AMOUNT)
    End Sub

    ' A date written with an afternoon time keeps its own day.
    <Fact>
    Public Sub AnAfternoonTimeDoesNotMoveTheStoredDay()
        Dim buffer(3) As Byte
        Sage50FileLayout.WriteDayNumber(buffer, New Date(2024, 5, 17, 15, 30, 0), 2)
        Assert.Equal(New Date(2024, 5, 17), Sage50FileLayout.ReadDate(buffer, 2))
    End Sub

End Class
