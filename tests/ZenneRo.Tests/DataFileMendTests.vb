Imports AdvantageCommonCode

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

End Class
