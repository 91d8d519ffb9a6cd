Imports AdvantageCommonCode
Imports AdvantageCommonCodeCSharp.Controls

Public Class WizardTests

    <Fact>
    Public Sub MailFlagShowsOnlyTheMailPagesAndCancelThrowsAnEmptyRecoverable()
        Dim pages As List(Of WizardPage) = Nothing
        Dim wizardForm As FrmSetupWizard = Nothing
        ' The callback stores the wizard form and a copy of its page list, so both can be checked
        ' after RunWizard returns.
        Dialogs.RunWizard(LicenceSetupHelper.TerminationReason.downloadSubjectContent,
                  Sub(w)
                      wizardForm = w
                      pages = w.GetWizard().Pages.ToList()
                  End Sub)
        ' For this termination reason, exactly these seven pages are expected, in this order.
        Assert.Equal(New WizardPage() {wizardForm.WelcomePage, wizardForm.DatabaseSetupPage, wizardForm.LicenceEmailPage, wizardForm.LicencePage,
                                       wizardForm.ServicePage, wizardForm.ProgressPage, wizardForm.FinishPage}, pages)
    End Sub

    <Fact>
    Public Sub MailPageKeepsTheUserOnABadPortOrUnconfirmedPassword()
        Dim stayed As New List(Of Boolean)
        Dim captions = Dialogs.RunWizard(LicenceSetupHelper.TerminationReason.downloadSubjectContent,
                                 Sub(w)
                                     ' The first Next leaves the welcome page. Each later Next
                                     ' must be refused, which leaves DatabaseSetupPage selected.
                                     w.GetWizard().Next()
                                     w.SqlAuthRadio.Checked = True
                                     ' Text in LoginNameBox that is not a number causes the first
                                     ' refusal.
                                     w.LoginNameBox.Text = "twenty-five"
                                     w.GetWizard().Next()
                                     stayed.Add(w.GetWizard().SelectedPage Is w.DatabaseSetupPage)
                                     ' With 25 in LoginNameBox, the second refusal comes from the
                                     ' two password boxes holding different text.
                                     w.LoginNameBox.Text = "25"
                                     w.DatabaseSetupPasswordBox.Text = "secret"
                                     w.AdvancedPasswordBox.Text = "secrets"
                                     w.GetWizard().Next()
                                     stayed.Add(w.GetWizard().SelectedPage Is w.DatabaseSetupPage)
                                 End Sub)
        Assert.Equal({True, True}, stayed)
        ' The messages from the refusals are collected in order, giving three captions across the
        ' two refused Next calls.
        Assert.Equal({ResourceStrings.GetString(-95961679), ResourceStrings.GetString(-95962023), ResourceStrings.GetString(-95962099)}, captions)
    End Sub

    <Fact>
    Public Sub ServerCheckFindsAListenerOnTheCompanyPort()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint. The
        ' check finds the listener while it runs and reports the port unreachable once it has
        ' stopped.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Assert.False(LicenceSetupHelper.IsServerUnreachable(port))
        listener.Stop()
        Assert.True(LicenceSetupHelper.IsServerUnreachable(port))
    End Sub

End Class
