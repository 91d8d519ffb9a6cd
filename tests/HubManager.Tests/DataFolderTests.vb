Imports AdvantageCommonCode

Public Class DataFolderTests

    <Fact>
    Public Sub CredentialsCheckOffersTheDownloadWhenTheEngineIsMissing()
        ' The window whose caption matches the second expected caption is answered No and every
        ' other window OK. The import must return false after exactly three windows, in that
        ' order.
        Dim folder As String = Dialogs.AccountsFolder(26, "Acme Trading Ltd")
        Dim result As Boolean = True
        Dim captions = Dialogs.Answer(Sub() result = UpdateHelper.ConfirmAndImport(Constants.ConnectionType.Database, folder, "server", "database"),
                                      Function(f) If(f.Text = ResourceStrings.GetString(-96060373), DialogResult.No, DialogResult.OK))
        Assert.False(result)
        Assert.Equal({ResourceStrings.GetString(-95957639), ResourceStrings.GetString(-96060373), ResourceStrings.GetString(-96059443)}, captions)
    End Sub

    <Fact>
    Public Sub PayrollFolderIsReadAndConfirmed()
        Dim folder As String = Dialogs.PayrollFolder()
        Dim saved As Boolean = False
        ' A folder with a company row and one employee passes after two windows, both answered OK.
        Dim captions = Dialogs.AnswerOk(Sub() saved = DialogHelper.ConfirmAndSave(folder, "payroll", "pw"))
        Assert.True(saved)
        Assert.Equal({ResourceStrings.GetString(-95957639), ResourceStrings.GetString(-96060073)}, captions)

        ' An empty folder fails, and the last window shown carries a different caption.
        captions = Dialogs.AnswerOk(Sub() saved = DialogHelper.ConfirmAndSave(Dialogs.NewFolder(), "payroll", "pw"))
        Assert.False(saved)
        Assert.Equal(ResourceStrings.GetString(-96060108), captions.Last())
    End Sub

    <Fact>
    Public Sub CrmLogOnIsTestedWithTheDatabaseFileAndLoggedOff()
        Dim database As String = IO.Path.Combine(Dialogs.NewFolder(), "crm.pad")
        IO.File.WriteAllText(database, String.Empty)
        Dim ok As Boolean = False
        ' With an existing database file, the log-on succeeds and no session framework is left
        ' afterwards.
        Dim captions = Dialogs.AnswerOk(Sub() ok = ActionRunner.ConfirmAndExecute(database, "Chris", "pw"))
        Assert.True(ok)
        Assert.Equal({ResourceStrings.GetString(-96060951), ResourceStrings.GetString(-96060073)}, captions)
        Assert.Null(ActSession.Framework)

        ' A path that does not exist fails, with the same first window but a different second one.
        captions = Dialogs.AnswerOk(Sub() ok = ActionRunner.ConfirmAndExecute(database & ".missing", "Chris", "pw"))
        Assert.False(ok)
        Assert.Equal({ResourceStrings.GetString(-96060951), ResourceStrings.GetString(-96061012)}, captions)
    End Sub

End Class
