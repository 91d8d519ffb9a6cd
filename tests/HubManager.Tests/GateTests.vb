Imports AdvantageCommonCode
Imports AdvantageCommonCodeCSharp.Controls

''' <summary>Jobs that need the unlocked library, settings and a licence.</summary>
Public Class GateTests

    <Fact>
    Public Sub AboutOpensAndTheRefreshGroupFollowsTheSettingsLicence()
        ' Runs the same check with and without the Settings operation licensed. Each pass gets a
        ' fresh gate and a new main form.
        For Each licensed As Boolean In {True, False}
            Using gate As New BehindTheGate(If(licensed, {Licencing.OperationId.Settings}, {}))
                Using main As New FrmMain()
                    Dim opened As Form = Nothing
                    ' Any modal window raised while the main form shows is closed with OK.
                    Dialogs.AnswerOk(Sub() main.Show())
                    ' The About window is captured and cancelled. The refresh group's visibility
                    ' must then match whether Settings was licensed.
                    Dialogs.Answer(Sub() main.AboutButton.PerformClick(), Function(f)
                                                                              opened = f
                                                                              Return DialogResult.Cancel
                                                                          End Function)
                    Assert.IsType(Of FrmAbout)(opened)
                    Assert.Equal(licensed, main.RefreshGroup.Visible)
                End Using
            End Using
        Next
    End Sub

    <Fact>
    Public Sub InstallPathPageAcceptsAnAccountsFolderAndShowsItsVersion()
        Using gate As New BehindTheGate()
            Dim folder As String = Dialogs.AccountsFolder(26, "Acme Trading Ltd")
            Dim shown As String() = Nothing
            ' Starting at the folder-selection reason, one Next reaches the install path page. The
            ' labels are read straight after typing, so they must update on the text change
            ' itself.
            Dialogs.RunWizard(LicenceSetupHelper.TerminationReason.setupScreenForSelectingDatabaseFolder,
                              Sub(w)
                                  w.GetWizard().Next()
                                  w.FolderBox.Text = folder
                                  shown = {w.FolderDetailLabel.Text, w.FolderStatusLabel.Text, CStr(w.GetWizard().NextEnabled)}
                              End Sub)
            ' The detail label shows the company name from the marker file. The status label shows
            ' version 26 and 2020 between three resource strings, and Next must be enabled.
            Assert.Equal({"Acme Trading Ltd", ResourceStrings.GetString(-95962801) & "26" & ResourceStrings.GetString(-96002996) & "2020" & ResourceStrings.GetString(-96003004), "True"}, shown)
        End Using
    End Sub

    <Fact>
    Public Sub DataFolderPageAcceptsAPayrollFolderOnly()
        Using gate As New BehindTheGate()
            Dim folder As String = Dialogs.PayrollFolder()
            Dim nextEnabled As New List(Of Boolean)
            Dim status As String = Nothing
            ' Starting at the backup-path reason, one Next reaches the data folder page. A new
            ' empty folder must keep Next disabled, and the payroll folder must enable it.
            Dialogs.RunWizard(LicenceSetupHelper.TerminationReason.pickBackupPath,
                              Sub(w)
                                  w.GetWizard().Next()
                                  w.DataFolderBox.Text = Dialogs.NewFolder()
                                  nextEnabled.Add(w.GetWizard().NextEnabled)
                                  w.DataFolderBox.Text = folder
                                  nextEnabled.Add(w.GetWizard().NextEnabled)
                                  status = w.DataFolderStatusLabel.Text
                              End Sub)
            Assert.Equal({False, True}, nextEnabled)
            ' The status text puts the company row's two fields after a resource prefix, joined by
            ' a space and without the comma.
            Assert.Equal(ResourceStrings.GetString(-95962801) & "Acme Payroll 2024-03-31", status)
        End Using
    End Sub

    <Fact>
    Public Sub CompaniesReadBackEveryFieldTheWizardSaves()
        Using gate As New BehindTheGate()
            ' The seeded settings hold exactly one company, which Single requires. A save and
            ' reload must return all five stored values; the flag and the port are compared as
            ' text.
            Dim company As CompanySettings = CompanySettings.LoadCompanies().Single()
            company.SetCountry("crm.pad")
            company.SetRegion("Chris")
            company.SetCurrency("pw")
            company.SetIsHidden(True)
            company.SetPort(8300)
            CompanySettings.SaveCompanies({company}.ToList())
            Dim loaded As CompanySettings = CompanySettings.LoadCompanies().Single()
            Assert.Equal({"crm.pad", "Chris", "pw", "True", "8300"}, {loaded.GetCountry(), loaded.GetRegion(), loaded.GetCurrency(), CStr(loaded.GetIsHidden()), CStr(loaded.GetPort())})
        End Using
    End Sub

    <Fact>
    Public Sub PortPageNeedsANumber()
        Using gate As New BehindTheGate()
            Dim landed As WizardPage = Nothing
            Dialogs.RunWizard(LicenceSetupHelper.TerminationReason.setupScreenForSelectingDatabaseFolder,
                              Sub(w)
                                  ' After one Next, the advance button must land on the port page.
                                  w.GetWizard().Next()
                                  w.AdvanceButton.PerformClick()
                                  Assert.Same(w.PortPage, w.GetWizard().SelectedPage)
                                  w.PortBox.Text = String.Empty
                                  ' An empty port makes Next throw InvalidCastException, which the
                                  ' test expects. With 8300, Next moves on to a page whose title
                                  ' is checked below.
                                  Assert.Throws(Of InvalidCastException)(Sub() w.GetWizard().Next())
                                  w.PortBox.Text = "8300"
                                  w.GetWizard().Next()
                                  landed = w.GetWizard().SelectedPage
                              End Sub)
            Assert.NotNull(landed)
            Assert.Equal(landed.Title, ResourceStrings.GetString(-95965430))
        End Using
    End Sub

    <Fact>
    Public Sub ServicePageReportsAStopItCannotMakeAndKeepsNextOff()
        Using gate As New BehindTheGate()
            Dim report As String = Nothing
            Dim nextEnabled As Boolean = True
            Dialogs.RunWizard(LicenceSetupHelper.TerminationReason.setupScreenForSelectingDatabaseFolder,
                              Sub(w)
                                  ' Two Next calls past the port page, with the port text left as
                                  ' the page set it, bring the wizard to its service page.
                                  w.GetWizard().Next()
                                  w.AdvanceButton.PerformClick()
                                  w.GetWizard().Next()
                                  w.GetWizard().Next()
                                  ' The report appears only after later processing. Messages are
                                  ' therefore pumped every 50 ms until a service page label starts
                                  ' with the expected prefix, or 20 seconds pass.
                                  Dim deadline As Date = Date.Now.AddSeconds(20)
                                  Do While report Is Nothing AndAlso Date.Now < deadline
                                      Application.DoEvents()
                                      Threading.Thread.Sleep(50)
                                      report = w.ServicePage.Controls.OfType(Of Label)().Select(Function(l) l.Text).FirstOrDefault(Function(t) t.StartsWith(ResourceStrings.GetString(-95962519)))
                                  Loop
                                  ' Next is read once polling ends and must stay disabled after
                                  ' the reported stop.
                                  nextEnabled = w.GetWizard().NextEnabled
                              End Sub)
            Assert.NotNull(report)
            Assert.False(nextEnabled)
        End Using
    End Sub

End Class
