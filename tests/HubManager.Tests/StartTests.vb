Imports AdvantageCommonCode

Public Class StartTests

    <Fact>
    Public Sub MainFormOpensAndReportsThatTheLibraryStaysLocked()
        Using main As New FrmMain()
            ' Showing the form and pumping pending messages with DoEvents lets its start-up work
            ' run. That work raises one message, and the form stays visible with its refresh group
            ' shown.
            Dim captions = Dialogs.AnswerOk(Sub()
                                                main.Show()
                                                Application.DoEvents()
                                            End Sub)
            Assert.Equal({"Initialisation Error"}, captions)
            Assert.True(main.Visible)
            Assert.True(main.RefreshGroup.Visible)
            ' The folders are set before the unlock, which refuses the program's pass phrase.
            Assert.EndsWith(ResourceStrings.GetString(-95970370), AppState.applicationFolder)
            Assert.Null(AppState.MdiForm)
            Assert.Throws(Of ArgumentException)(Sub() StartupChecks.RunStartupChecks())
        End Using
    End Sub

    <Fact>
    Public Sub ExitButtonClosesTheMainForm()
        Dim main As New FrmMain()
        ' The start-up message is answered first, so the exit click acts on a shown form. There is
        ' no Using block, because the click itself leaves the form disposed.
        Dialogs.AnswerOk(Sub() main.Show())
        main.ExitButton.PerformClick()
        Assert.True(main.IsDisposed)
    End Sub

    <Fact>
    Public Sub WebsiteButtonReportsAnAddressThatCannotBeOpened()
        Using main As New FrmMain()
            Dialogs.AnswerOk(Sub() main.Show())
            ' The click raises exactly one message, and its caption is compared with a resource
            ' string.
            Dim captions = Dialogs.AnswerOk(Sub() main.WebsiteButton.PerformClick())
            Assert.Equal({ResourceStrings.GetString(-95971115)}, captions)
        End Using
    End Sub

    <Fact>
    Public Sub ResetButtonOpensTheCacheMaintenanceScreen()
        Using main As New FrmMain()
            Dim opened As Form = Nothing
            Dialogs.AnswerOk(Sub() main.Show())
            ' The callback keeps whichever form the click opens and answers Cancel, so the type
            ' check runs once the click has returned.
            Dialogs.Answer(Sub() main.ResetButton.PerformClick(),
                           Function(f)
                               opened = f
                               Return DialogResult.Cancel
                           End Function)
            Assert.IsType(Of FrmDataCacheMaintenance)(opened)
        End Using
    End Sub

End Class
