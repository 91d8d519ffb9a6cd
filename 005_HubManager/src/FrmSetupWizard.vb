' Runs a multi-page setup wizard that collects settings for each company entry and for a group of
' email settings, then stops a Windows service, checks each company's port, sends a test email and
' starts the service again. Wizard_BeforeSwitchPages copies the fields of the page being left into
' the current CompanySettings entry or into _settings, and can validate, cancel or redirect the
' move by rewriting e.NewIndex. Rewriting e.NewIndex is also how the wizard loops through the
' companies. Wizard_AfterSwitchPages fills the arriving page from that shared state and, on
' forward arrival, starts one BackgroundWorker job selected by a resource-string key. The job
' reports back through Invoke-based helpers that set a label and re-enable Next. _companies is
' loaded lazily by the first folder page reached, and SaveSettings writes everything before the
' service-start job runs.
Imports System.ServiceProcess
Imports Ookii.Dialogs
Imports AdvantageCommonCodeCSharp.Controls

Public Class FrmSetupWizard

#Region "Declarations"
    ''' <summary>
    ''' Stays Nothing until AfterSwitchPages reaches InstallPathPage, DataFolderPage or
    ''' LicenceFilePage. Most handlers below index into it with _companyIndex.
    ''' </summary>
    Private _companies As List(Of CompanySettings) = Nothing
    ''' <summary>
    ''' Created on the first forward arrival at DatabaseSetupPage from the stored settings.
    ''' ReadEmailSettings, SendEmail and SaveSettings read and write it afterwards.
    ''' </summary>
    Private _settings As SetupSettings = Nothing
    ''' <summary>
    ''' Zero-based index of the company entry being edited. PortPage moves it forward and the folder
    ''' pages move it back; page descriptions show it as _companyIndex + 1 of _companies.Count.
    ''' </summary>
    Private _companyIndex As Integer = 0
    ''' <summary>
    ''' CredentialsPage serves two sub-steps with the same two boxes: 1 is server and database, 2 is
    ''' user name and password.
    ''' </summary>
    Private _connectionStep As Integer = 1

    'Flags for changing pages
    Private _skipInstallPath As Boolean = False
    ''' <summary>
    ''' Each skip flag is True only during the Wizard.Next call in its button handler.
    ''' BeforeSwitchPages therefore adds one to the target index for that single forward move.
    ''' </summary>
    Private _skipDataFolder As Boolean = False
    Private _skipLicenceFile As Boolean = False
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Implementation"
    ''' <summary>
    ''' e.OldIndex is the page being left. Each branch saves that page's controls first, in either
    ''' direction, and then may set e.Cancel, rewrite e.NewIndex or return early. No branch matches
    ''' when leaving a page not listed, so the move goes through untouched.
    ''' </summary>
    Private Sub Wizard_BeforeSwitchPages(ByVal sender As Object, ByVal e As AdvantageCommonCodeCSharp.Controls.Wizard.BeforeSwitchPagesEventArgs) Handles Wizard.BeforeSwitchPages

        Dim oPagePrevious As WizardPage = Wizard.Pages(e.OldIndex)

        ' Licence details are validated only when moving forward. ValidateLicence signals failure
        ' by throwing RecoverableException, which keeps the user on LoginPage.
        If oPagePrevious.Equals(LoginPage) Then
            If e.NewIndex > e.OldIndex Then
                Try
                    LicenceSetupHelper.ValidateLicence(LoginBox.Text, LoginPasswordBox.Text, UpperBox.Text, ExtraBox.Text, AdvancedCheck.Checked)
                Catch ex As AdvantageCommonCode.RecoverableException
                    e.Cancel = True
                    ' A RecoverableException with an empty message still cancels the move but
                    ' shows no message box.
                    If ex.Message <> String.Empty Then
                        MessageBox.Show(ex.Message, ResourceStrings.GetString(-95961708), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End Try
            End If

        ElseIf oPagePrevious.Equals(InstallPathPage) Then
            _companies(_companyIndex).SetCompanyName(FolderBox.Text)

            ' Forward with _skipInstallPath set lands one page further than requested. For
            ' example, OldIndex 2 would go to 4 instead of 3.
            If e.NewIndex > e.OldIndex AndAlso _skipInstallPath Then
                e.NewIndex += 1
            End If
            ' Backing out of this page for any company after the first steps back to the previous
            ' entry and jumps forward instead of back. For example, with _companyIndex 1 and
            ' OldIndex 3, the index becomes 0 and the target becomes 5.
            If e.NewIndex < e.OldIndex AndAlso _companyIndex > 0 Then
                _companyIndex -= 1
                e.NewIndex = e.OldIndex + 2
                Return
            End If

        ElseIf oPagePrevious.Equals(CredentialsPage) Then

            'records current state so can get correct two fields
            Dim currentState As Constants.ConnectionType = Constants.ConnectionType.Database
            ' Captured before the Select because the same two boxes mean different fields in each
            ' sub-step. ConfirmAndImport receives them together with currentState.
            Dim txtFieldOneValue As String = UserBox.Text
            Dim txtFieldTwoValue As String = CredentialsPasswordBox.Text

            ' Storing happens in both directions, so going back does not lose what was typed for
            ' the current sub-step.
            Select Case _connectionStep
                Case 1
                    currentState = Constants.ConnectionType.Database
                    _companies(_companyIndex).SetServer(UserBox.Text)
                    _companies(_companyIndex).SetDatabase(CredentialsPasswordBox.Text)
                Case 2
                    currentState = Constants.ConnectionType.Credentials
                    _companies(_companyIndex).SetUserName(UserBox.Text)
                    _companies(_companyIndex).SetPassword(CredentialsPasswordBox.Text)
            End Select

            If e.NewIndex > e.OldIndex Then 'moving forward...
                ' AppState.CurrentCompany is replaced by a new Company for this entry, using the
                ' company name as its data path, before ConfirmAndImport runs.
                AppState.CurrentCompany = New Company
                AppState.CurrentCompany.SetCompanyId(_companyIndex)
                AppState.CurrentCompany.SetDataPath(_companies(_companyIndex).GetCompanyName())
                AppState.CurrentCompany.SetTcpPort(_companies(_companyIndex).GetPort())

                ' If ConfirmAndImport returns False, the move is cancelled. If it returns True,
                ' the move can still be turned into a stay for sub-step 2.
                If UpdateHelper.ConfirmAndImport(currentState, _companies(_companyIndex).GetCompanyName(), txtFieldOneValue, txtFieldTwoValue) Then
                    ' After a successful step 1, step 2 is required when the entry's timeout is
                    ' below 21 or a stored boolean setting is True. The timeout is the number
                    ' CheckInstallPath parsed from the folder marker, so a marker of 20 forces
                    ' step 2 and 21 does not. After a successful step 2, the move proceeds and
                    ' _connectionStep is left at 2.
                    If _connectionStep = 1 And (_companies(_companyIndex).GetTimeout() < 21 Or AdvantageCommonCode.Settings.getBooleanValue(ResourceStrings.GetString(-95961990))) Then
                        _connectionStep = 2

                        'Staying on page
                        e.NewIndex = e.OldIndex
                        Return
                    End If
                Else
                    e.Cancel = True
                    Return
                End If
            ElseIf _connectionStep = 2 Then
                _connectionStep = 1
                e.NewIndex = e.OldIndex
                Return
            End If

        ElseIf oPagePrevious.Equals(DataFolderPage) Then
            ' Same pattern as InstallPathPage: save in both directions, skip one page on a flagged
            ' forward move, and step back to the previous company on a backward move.
            _companies(_companyIndex).SetPath(DataFolderBox.Text)

            If e.NewIndex > e.OldIndex AndAlso _skipDataFolder Then
                e.NewIndex += 1
            End If
            If e.NewIndex < e.OldIndex AndAlso _companyIndex > 0 Then
                _companyIndex -= 1
                e.NewIndex = e.OldIndex + 2
                Return
            End If

        ElseIf oPagePrevious.Equals(UserCredentialsPage) Then

            ' The two boxes are read before they are stored. The same values are passed to
            ' ConfirmAndSave when moving forward.
            Dim newUser As String = CredentialsUserBox.Text
            Dim newPassword As String = UserCredentialsPasswordBox.Text
            _companies(_companyIndex).SetPhone(CredentialsUserBox.Text)
            _companies(_companyIndex).SetAddress(UserCredentialsPasswordBox.Text)

            ' Forward only: the current entry's path becomes the payroll data path of a new
            ' AppState.CurrentCompany. ConfirmAndSave must return True or the move is cancelled.
            If e.NewIndex > e.OldIndex Then
                AppState.CurrentCompany = New Company
                AppState.CurrentCompany.SetCompanyId(_companyIndex)
                AppState.CurrentCompany.SetPayrollDataPath(_companies(_companyIndex).GetPath())
                AppState.CurrentCompany.SetTcpPort(_companies(_companyIndex).GetPort())
                If Not DialogHelper.ConfirmAndSave(_companies(_companyIndex).GetPath(), newUser, newPassword) Then
                    e.Cancel = True
                    Return
                End If
            End If

        ElseIf oPagePrevious.Equals(LicenceFilePage) Then
            ' Same folder-page pattern, driven by _skipLicenceFile. The licence file path is kept
            ' through SetCountry.
            _companies(_companyIndex).SetCountry(LicenceFileBox.Text)

            If e.NewIndex > e.OldIndex AndAlso _skipLicenceFile Then
                e.NewIndex += 1
            End If
            If e.NewIndex < e.OldIndex AndAlso _companyIndex > 0 Then
                _companyIndex -= 1
                e.NewIndex = e.OldIndex + 2
                Return
            End If

        ElseIf oPagePrevious.Equals(ServerCredentialsPage) Then

            Dim newServerUser As String = ServerUserBox.Text
            Dim newServerPassword As String = ServerPasswordBox.Text
            _companies(_companyIndex).SetRegion(ServerUserBox.Text)
            _companies(_companyIndex).SetCurrency(ServerPasswordBox.Text)

            ' Forward only: the licence file path (GetCountry) becomes the act data path of a new
            ' AppState.CurrentCompany. ConfirmAndExecute must return True or the move is
            ' cancelled.
            If e.NewIndex > e.OldIndex Then
                AppState.CurrentCompany = New Company
                AppState.CurrentCompany.SetCompanyId(_companyIndex)
                AppState.CurrentCompany.SetActDataPath(_companies(_companyIndex).GetCountry())
                AppState.CurrentCompany.SetTcpPort(_companies(_companyIndex).GetPort())
                If Not ActionRunner.ConfirmAndExecute(_companies(_companyIndex).GetCountry(), newServerUser, newServerPassword) Then
                    e.Cancel = True
                    Return
                End If
            End If

        ElseIf oPagePrevious.Equals(PortPage) Then
            ' PortBox text must convert with CInt, for example "8080" becomes 8080. The port is
            ' stored in both directions.
            _companies(_companyIndex).SetPort(CInt(PortBox.Text))

            ' Moving forward while companies remain restarts the per-company pages for the next
            ' entry, two pages before PortPage. With 3 companies, index 0 and OldIndex 6, the
            ' index becomes 1 and the target becomes 4. Only the last entry moves on normally.
            If e.NewIndex > e.OldIndex AndAlso _companyIndex < _companies.Count - 1 Then
                _companyIndex += 1
                e.NewIndex = e.OldIndex - 2
                Return
            End If
            ' Backing out of PortPage for an entry whose IsActive is False steps back one extra
            ' page. IsActive holds the last CheckInstallPath result.
            If e.NewIndex < e.OldIndex AndAlso Not _companies(_companyIndex).GetIsActive() Then
                e.NewIndex -= 1
                Return
            End If

        ElseIf oPagePrevious.Equals(DatabaseSetupPage) Then
            ' ReadEmailSettings can throw RecoverableException for a non-numeric port in
            ' SqlAuthRadio mode. Any exception shows its message and blocks the move in either
            ' direction.
            Try
                ReadEmailSettings()
            Catch ex As Exception
                MessageBox.Show(ex.Message, ResourceStrings.GetString(-95962023), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                e.Cancel = True
                Return
            End Try

            ' In SqlAuthRadio mode, moving forward is refused when the password and its
            ' confirmation differ.
            If e.NewIndex > e.OldIndex AndAlso _settings.GetMode() = ResourceStrings.GetString(-96002772) And _settings.GetPassword() <> _settings.GetConfirmPassword() Then
                MessageBox.Show(ResourceStrings.GetString(-95962076), ResourceStrings.GetString(-95962099), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                e.Cancel = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the page just shown from the stored state. Pages that run background work start it
    ''' only on forward arrival, so going back onto them does not rerun the job.
    ''' </summary>
    Private Sub Wizard_AfterSwitchPages(ByVal sender As Object, ByVal e As AdvantageCommonCodeCSharp.Controls.Wizard.AfterSwitchPagesEventArgs) Handles Wizard.AfterSwitchPages

        Dim page As WizardPage = Wizard.Pages(e.NewIndex)

        If page.Equals(InstallPathPage) Then
            ' Whichever of the three folder pages is reached first loads the company list. The
            ' others reuse it.
            If _companies Is Nothing Then _companies = CompanySettings.LoadCompanies()
            ' The description is prefix + (_companyIndex + 1) + middle + Count + suffix. The first
            ' of three entries shows 1 and 3.
            InstallPathPage.Description = ResourceStrings.GetString(-95961879) & CStr(_companyIndex + 1) & ResourceStrings.GetString(-96003019) & CStr(_companies.Count) & ResourceStrings.GetString(-96003004)
            FolderBox.Text = _companies(_companyIndex).GetCompanyName()
            ' Assigning a non-empty name that differs from the current text raises
            ' FolderBox_TextChanged, which runs CheckInstallPath. An empty name may not change the
            ' text, so the check is run here to disable Next and set IsActive.
            If FolderBox.Text = String.Empty Then
                _companies(_companyIndex).SetIsActive(CheckInstallPath())
            End If

        ElseIf page.Equals(CredentialsPage) Then
            ' The header and both boxes follow the current sub-step, so staying on the page for
            ' step 2 shows the user name and password instead.
            Select Case _connectionStep
                Case 1
                    ConnectionHeaderLabel.Text = ResourceStrings.GetString(-95961941)
                    UserBox.Text = _companies(_companyIndex).GetServer()
                    CredentialsPasswordBox.Text = _companies(_companyIndex).GetDatabase()
                Case 2
                    ConnectionHeaderLabel.Text = ResourceStrings.GetString(-95961104)
                    UserBox.Text = _companies(_companyIndex).GetUserName()
                    CredentialsPasswordBox.Text = _companies(_companyIndex).GetPassword()
            End Select

        ElseIf page.Equals(DataFolderPage) Then
            If _companies Is Nothing Then _companies = CompanySettings.LoadCompanies()
            DataFolderPage.Description = ResourceStrings.GetString(-95961535) & CStr(_companyIndex + 1) & ResourceStrings.GetString(-96003019) & CStr(_companies.Count) & ResourceStrings.GetString(-96003004)
            DataFolderBox.Text = _companies(_companyIndex).GetPath()
            If DataFolderBox.Text = String.Empty Then
                ' CheckDataFolder returns a boxed Boolean, so CBool only unwraps it.
                _companies(_companyIndex).SetIsEncrypted(CBool(CheckDataFolder()))
            End If

        ElseIf page.Equals(UserCredentialsPage) Then
            CredentialsUserBox.Text = _companies(_companyIndex).GetPhone()
            UserCredentialsPasswordBox.Text = _companies(_companyIndex).GetAddress()

        ElseIf page.Equals(LicenceFilePage) Then
            If _companies Is Nothing Then _companies = CompanySettings.LoadCompanies()
            LicenceFilePage.Description = ResourceStrings.GetString(-95961598) & CStr(_companyIndex + 1) & ResourceStrings.GetString(-96003019) & CStr(_companies.Count) & ResourceStrings.GetString(-96003004)
            LicenceFileBox.Text = _companies(_companyIndex).GetCountry()
            If LicenceFileBox.Text = String.Empty Then
                _companies(_companyIndex).SetIsHidden(CBool(CheckLicenceFile()))
            End If

        ElseIf page.Equals(ServerCredentialsPage) Then
            ServerUserBox.Text = _companies(_companyIndex).GetRegion()
            ServerPasswordBox.Text = _companies(_companyIndex).GetCurrency()

        Else
            ' Pages without their own branch are tested one by one below, so any page not listed
            ' does nothing here.
            If page.Equals(PortPage) Then
                PortBox.Text = CStr(_companies(_companyIndex).GetPort())
            End If

            If page.Equals(ServicePage) And e.NewIndex > e.OldIndex Then
                ' A marquee bar shows work in progress. Next stays disabled until BackGroundUpdate
                ' sets it from the job's result.
                ServiceProgress.Style = ProgressBarStyle.Marquee
                ServiceProgress.Value = ServiceProgress.Minimum
                ServiceResultLabel.Text = String.Empty
                Wizard.NextEnabled = False
                ' The argument string is the key Worker_DoWork uses to pick the job and
                ' BackGroundUpdate uses to pick the label. All three places must use the same key.
                ' A BackgroundWorker throws InvalidOperationException if RunWorkerAsync is called
                ' while a job is still running.
                Worker.RunWorkerAsync(ResourceStrings.GetString(-95961381))
            End If

            If page.Equals(DatabaseSetupPage) Then
                ' Built once from the stored settings. Later visits keep the values already edited
                ' on the page.
                If e.NewIndex > e.OldIndex AndAlso _settings Is Nothing Then
                    _settings = New SetupSettings()
                    _settings.SetMode(AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002458)))
                    _settings.SetServer(AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002465)))
                    _settings.SetPort(AdvantageCommonCode.Settings.getNumericValue(ResourceStrings.GetString(-96002512)))
                    _settings.SetFromAddress(AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002544)))
                    _settings.SetUserName(AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002549)))
                    _settings.SetPassword(AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96002307)))
                    _settings.SetConfirmPassword(AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-95961395)))
                    _settings.SetUseSsl(AdvantageCommonCode.Settings.getBooleanValue(ResourceStrings.GetString(-96002497)))
                    _settings.SetTimeout(AdvantageCommonCode.Settings.getNumericValue(ResourceStrings.GetString(-95973429)))
                    _settings.SetRetries(AdvantageCommonCode.Settings.getNumericValue(ResourceStrings.GetString(-95973468)))
                End If

                ' A stored mode matching neither resource string leaves both radios unchecked.
                ' ReadEmailSettings then stores the trusted mode through its Else branch.
                SqlAuthRadio.Checked = (_settings.GetMode() = ResourceStrings.GetString(-96002772))
                TrustedAuthRadio.Checked = (_settings.GetMode() = ResourceStrings.GetString(-96003031))
                SetEmailFieldsVisible(SqlAuthRadio.Checked)
                ' This control-to-setting mapping must mirror ReadEmailSettings: PasswordBox is
                ' the server, LoginNameBox the port, HostBox the from address, DatabaseNameBox the
                ' user name, DatabaseSetupPasswordBox the password, AdvancedPasswordBox the
                ' confirmation and AdvancedOptionsCheck SSL.
                PasswordBox.Text = _settings.GetServer()
                LoginNameBox.Text = _settings.GetPort().ToString()
                HostBox.Text = _settings.GetFromAddress()
                DatabaseNameBox.Text = _settings.GetUserName()
                DatabaseSetupPasswordBox.Text = _settings.GetPassword()
                AdvancedPasswordBox.Text = _settings.GetConfirmPassword()
                AdvancedOptionsCheck.Checked = _settings.GetUseSsl()
            End If

            If page.Equals(LicenceEmailPage) And e.NewIndex > e.OldIndex Then
                ' The caption embeds the email address of the licensed user, which is also the
                ' recipient SendTestEmail uses.
                LicenceEmailCaptionLabel.Text = ResourceStrings.GetString(-95961428) & AdvantageCommonCode.Licencing.Licence.getUser().emailAddress & ResourceStrings.GetString(-95968084)
                LicenceEmailProgress.Style = ProgressBarStyle.Marquee
                LicenceEmailProgress.Value = LicenceEmailProgress.Minimum
                LicenceEmailResultLabel.Text = String.Empty
                Wizard.NextEnabled = False
                Worker.RunWorkerAsync(ResourceStrings.GetString(-95961461))
            End If

            If page.Equals(CreateDatabasePage) And e.NewIndex > e.OldIndex Then
                ' Each step is 100 divided by one more than the company count. One step is taken
                ' here and CheckServers takes one per company. With 3 companies the step is 25 and
                ' four steps reach 100. With 2 companies the step is CInt(33.33) = 33, reaching 99
                ' until BackGroundUpdate sets 100.
                CreateDatabaseProgress.Step = CInt(100 / (_companies.Count + 1))
                CreateDatabaseProgress.Value = 0
                CreateDatabaseResultLabel.Text = String.Empty
                Wizard.NextEnabled = False
                CreateDatabaseProgress.PerformStep()
                Worker.RunWorkerAsync(ResourceStrings.GetString(-95962753))
            End If

            If page.Equals(ProgressPage) And e.NewIndex > e.OldIndex Then
                ' Settings are written on the UI thread before the service-start job is queued.
                SaveSettings()
                ProgressPageBar.Style = ProgressBarStyle.Marquee
                ProgressPageBar.Value = ProgressPageBar.Minimum
                ProgressResultLabel.Text = String.Empty
                Wizard.NextEnabled = False
                Worker.RunWorkerAsync(ResourceStrings.GetString(-95962796))
            End If
        End If

    End Sub

    ''' <summary>
    ''' The two extra login fields and their labels are shown only while AdvancedCheck is ticked.
    ''' </summary>
    Private Sub AdvancedCheck_CheckedChanged(sender As Object, e As EventArgs) Handles AdvancedCheck.CheckedChanged
        UpperLabel.Visible = AdvancedCheck.Checked
        ExtraLabel.Visible = AdvancedCheck.Checked
        UpperBox.Visible = AdvancedCheck.Checked
        ExtraBox.Visible = AdvancedCheck.Checked
    End Sub

    ''' <summary>
    ''' Any edit of the login name enables the other login controls. Nothing in this form disables
    ''' them again.
    ''' </summary>
    Private Sub LoginBox_TextChanged(sender As Object, e As EventArgs) Handles LoginBox.TextChanged
        AdvancedCheck.Enabled = True
        LoginPasswordBox.Enabled = True
        UpperBox.Enabled = True
        ExtraBox.Enabled = True
    End Sub

    ''' <summary>
    ''' Every edit re-runs the folder check. Its result becomes the entry's IsActive, which PortPage
    ''' reads when moving back.
    ''' </summary>
    Private Sub FolderBox_TextChanged(sender As Object, e As EventArgs) Handles FolderBox.TextChanged
        _companies(_companyIndex).SetIsActive(CheckInstallPath())
    End Sub

    Private Sub BrowseFolderButton_Click(sender As Object, e As EventArgs) Handles BrowseFolderButton.Click

        Dim folder As String = FolderBox.Text

        ' The dialog opens at the current text. A selection is kept only if the folder exists, and
        ' assigning it triggers FolderBox_TextChanged validation.
        Dim fDialog As New VistaFolderBrowserDialog()
        fDialog.SelectedPath = folder
        fDialog.Description = ResourceStrings.GetString(-95968508)
        fDialog.UseDescriptionForTitle = True

        If fDialog.ShowDialog() = DialogResult.OK Then
            Dim newFolder As String = fDialog.SelectedPath
            If System.IO.Directory.Exists(newFolder) Then
                FolderBox.Text = newFolder
            End If
        End If
    End Sub

    ''' <summary>
    ''' Next is disabled and the labels are cleared first, so every failing path, including
    ''' swallowed exceptions, returns False with Next disabled. Success requires an existing folder
    ''' whose marker is neither empty nor a rejected resource value. On success the marker is stored
    ''' as the entry's timeout.
    ''' </summary>
    Private Function CheckInstallPath() As Boolean
        Wizard.NextEnabled = False
        FolderDetailLabel.Text = String.Empty
        FolderStatusLabel.Text = String.Empty

        Dim sOrganisation As String
        Dim sDirectory As String = FolderBox.Text
        If System.IO.Directory.Exists(sDirectory) Then
            Try
                sOrganisation = SageConnection.ReadFileMarker(sDirectory)
                If sOrganisation <> ResourceStrings.GetString(-95962809) And sOrganisation <> String.Empty Then
                    Dim sCurrentYear As String
                    Dim sUser As String = SageConnection.ReadCompanyHeader(sDirectory)

                    FolderDetailLabel.Text = sUser

                    sCurrentYear = String.Empty

                    Try
                        ' The year shown is 1994 plus the marker number, so a marker of "20" gives
                        ' 2014. A non-numeric marker leaves the year text empty. Integer.Parse
                        ' below then throws, and the outer Catch returns False with the labels
                        ' already filled.
                        sCurrentYear = ResourceStrings.GetString(-96002996) & CStr(1994 + Integer.Parse(sOrganisation)) & ResourceStrings.GetString(-96003004)
                    Catch
                    End Try

                    FolderStatusLabel.Text = ResourceStrings.GetString(-95962801) & sOrganisation & sCurrentYear

                    _companies(_companyIndex).SetTimeout(Integer.Parse(sOrganisation))

                    'Allow the user to proceed
                    Wizard.NextEnabled = True

                    Return True
                End If
            Catch
            End Try
        End If
        Return False

    End Function

    ''' <summary>
    ''' The flag is raised only for this Next call, so BeforeSwitchPages skips one page for this
    ''' move alone.
    ''' </summary>
    Private Sub AdvanceButton_Click(sender As Object, e As EventArgs) Handles AdvanceButton.Click
        _skipInstallPath = True
        Wizard.Next()
        _skipInstallPath = False
    End Sub

    Private Sub DataFolderBox_TextChanged(sender As Object, e As EventArgs) Handles DataFolderBox.TextChanged
        ' CheckDataFolder's result is stored as the entry's IsEncrypted flag on every edit.
        _companies(_companyIndex).SetIsEncrypted(CBool(CheckDataFolder()))
    End Sub

    Private Sub BrowseDataFolderButton_Click(sender As Object, e As EventArgs) Handles BrowseDataFolderButton.Click

        Dim folder As String = DataFolderBox.Text

        Dim fDialog As New VistaFolderBrowserDialog()
        fDialog.SelectedPath = folder
        fDialog.Description = ResourceStrings.GetString(-95967551)
        fDialog.UseDescriptionForTitle = True

        If fDialog.ShowDialog() = DialogResult.OK Then
            Dim newFolder As String = fDialog.SelectedPath
            If System.IO.Directory.Exists(newFolder) Then
                DataFolderBox.Text = newFolder
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a boxed Boolean that callers pass through CBool. The folder must exist and contain
    ''' either of two resource-named files, whose names are appended to the folder text as is. The
    ''' first-row values then fill the labels and the entry's email.
    ''' </summary>
    Private Function CheckDataFolder() As Object
        Wizard.NextEnabled = False
        DataFolderSizeLabel.Text = String.Empty
        DataFolderStatusLabel.Text = String.Empty

        Dim sDirectory As String = DataFolderBox.Text
        If System.IO.Directory.Exists(sDirectory) Then
            If System.IO.File.Exists(sDirectory & ResourceStrings.GetString(-95962818)) Or System.IO.File.Exists(sDirectory & ResourceStrings.GetString(-95962863)) Then
                Try
                    Dim sOrganisation As String = PayrollDataAccess.GetCombinedRowText(sDirectory)

                    ' The same rejected value as in CheckInstallPath, or an empty result, keeps
                    ' Next disabled. Exceptions from the data access calls are swallowed and give
                    ' False.
                    If sOrganisation <> ResourceStrings.GetString(-95962809) And sOrganisation <> String.Empty Then
                        Dim sUser As String = PayrollDataAccess.GetFirstRowValue(sDirectory)

                        DataFolderSizeLabel.Text = sUser
                        DataFolderStatusLabel.Text = ResourceStrings.GetString(-95962801) & sOrganisation

                        'Allow the user to proceed
                        Wizard.NextEnabled = True

                        _companies(_companyIndex).SetEmail(sOrganisation)

                        Return True
                    End If
                Catch
                End Try
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Same one-move flag pattern as AdvanceButton, for DataFolderPage.
    ''' </summary>
    Private Sub SkipButton_Click(sender As Object, e As EventArgs) Handles SkipButton.Click
        _skipDataFolder = True
        Wizard.Next()
        _skipDataFolder = False
    End Sub

    Private Sub LicenceFileBox_TextChanged(sender As Object, e As EventArgs) Handles LicenceFileBox.TextChanged
        _companies(_companyIndex).SetIsHidden(CBool(CheckLicenceFile()))
    End Sub

    Private Sub BrowseLicenceButton_Click(sender As Object, e As EventArgs) Handles BrowseLicenceButton.Click

        ' RestoreDirectory puts the process's current directory back after the dialog closes.
        ' CheckPathExists makes the dialog reject paths that do not exist.
        Dim fDialog As New OpenFileDialog()
        fDialog.Filter = ResourceStrings.GetString(-95962875)
        fDialog.RestoreDirectory = True
        fDialog.CheckPathExists = True
        fDialog.Title = ResourceStrings.GetString(-95962643)

        If fDialog.ShowDialog() = DialogResult.OK Then
            Dim newFile As String = fDialog.FileName
            If System.IO.File.Exists(newFile) Then
                LicenceFileBox.Text = newFile
            End If
        End If
    End Sub

    ''' <summary>
    ''' Next is enabled only for an existing file whose extension matches the resource value.
    ''' FileInfo.Extension includes the leading dot. The boxed Boolean result becomes the entry's
    ''' IsHidden flag.
    ''' </summary>
    Private Function CheckLicenceFile() As Object
        Wizard.NextEnabled = False

        Dim sFile As String = LicenceFileBox.Text
        If System.IO.File.Exists(sFile) AndAlso New System.IO.FileInfo(sFile).Extension = ResourceStrings.GetString(-95962679) Then
            Wizard.NextEnabled = True
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same one-move flag pattern, for LicenceFilePage.
    ''' </summary>
    Private Sub LicenceAdvanceButton_Click(sender As Object, e As EventArgs) Handles LicenceAdvanceButton.Click
        _skipLicenceFile = True
        Wizard.Next()
        _skipLicenceFile = False
    End Sub

    ''' <summary>
    ''' Only this radio's handler changes visibility. Unchecking it when the other radio is chosen
    ''' hides the fields.
    ''' </summary>
    Private Sub SqlAuthRadio_CheckedChanged(sender As Object, e As EventArgs) Handles SqlAuthRadio.CheckedChanged
        SetEmailFieldsVisible(SqlAuthRadio.Checked)
    End Sub

    Private Sub TrustedAuthRadio_CheckedChanged(sender As Object, e As EventArgs) Handles TrustedAuthRadio.CheckedChanged
    End Sub

    ''' <summary>
    ''' Shows or hides the server, port, user name, password, confirmation and SSL controls. HostBox
    ''' is not among them, so the from address stays visible in both modes.
    ''' </summary>
    Private Sub SetEmailFieldsVisible(ByVal pVisible As Boolean)
        PasswordBox.Visible = pVisible
        LoginNameBox.Visible = pVisible
        DatabaseNameBox.Visible = pVisible
        DatabaseSetupPasswordBox.Visible = pVisible
        AdvancedPasswordBox.Visible = pVisible
        AdvancedOptionsCheck.Visible = pVisible
        LoginNameBox.Visible = pVisible
    End Sub

    Private Sub EmailField_TextChanged(sender As Object, e As EventArgs) Handles AdvancedPasswordBox.TextChanged, DatabaseSetupPasswordBox.TextChanged, DatabaseNameBox.TextChanged, LoginNameBox.TextChanged, PasswordBox.TextChanged
    End Sub

    Private Sub AdvancedOptionsCheck_CheckedChanged(sender As Object, e As EventArgs) Handles AdvancedOptionsCheck.CheckedChanged
    End Sub

    ''' <summary>
    ''' Requires _settings to exist. The mode is taken from SqlAuthRadio, so anything other than
    ''' SqlAuthRadio being checked stores the trusted mode. The remaining controls are copied using
    ''' the mapping AfterSwitchPages uses.
    ''' </summary>
    Private Sub ReadEmailSettings()
        If SqlAuthRadio.Checked Then
            _settings.SetMode(ResourceStrings.GetString(-96002772))
        Else
            _settings.SetMode(ResourceStrings.GetString(-96003031))
        End If
        _settings.SetServer(PasswordBox.Text)
        ' A non-numeric port is an error only in SqlAuthRadio mode. In the other mode the
        ' exception is swallowed and the previous port value stays.
        Try
            _settings.SetPort(CInt(LoginNameBox.Text))
        Catch ex As Exception
            If _settings.GetMode() = ResourceStrings.GetString(-96002772) Then
                Throw New AdvantageCommonCode.RecoverableException(ResourceStrings.GetString(-95962700))
            End If
        End Try
        _settings.SetFromAddress(HostBox.Text)
        _settings.SetUserName(DatabaseNameBox.Text)
        _settings.SetPassword(DatabaseSetupPasswordBox.Text)
        _settings.SetConfirmPassword(AdvancedPasswordBox.Text)
        _settings.SetUseSsl(AdvancedOptionsCheck.Checked)
    End Sub

    ''' <summary>
    ''' Sends to a single recipient built from the licensed user's name and email address joined
    ''' with resource strings. It uses sendMode 0, asynchronous sending and plain text, and returns
    ''' SendEmail's result.
    ''' </summary>
    Private Function SendTestEmail() As Boolean
        Dim sSenderName As String = ResourceStrings.GetString(-95971826)
        Dim sFromAddress As String = _settings.GetFromAddress()
        Dim recipients As New List(Of String) From {AdvantageCommonCode.Licencing.Licence.getUser().name & ResourceStrings.GetString(-96003546) & AdvantageCommonCode.Licencing.Licence.getUser().emailAddress & ResourceStrings.GetString(-96003537)}
        Return SendEmail(sSenderName, sFromAddress, recipients, sSenderName, sFromAddress, ResourceStrings.GetString(-95974228), ResourceStrings.GetString(-95962728), String.Empty, 0, False, False)
    End Function

    ''' <summary>
    ''' A non-empty configured from address always replaces senderAddress. CC and BCC lists are
    ''' empty, and the server, port, SSL and credentials come from _settings. The return value is
    ''' whatever EmailSendJob.Send reports.
    ''' </summary>
    Friend Function SendEmail(ByVal senderName As String, ByVal senderAddress As String, ByVal recipients As List(Of String), ByVal replyName As String, ByVal replyAddress As String, ByVal subject As String, ByVal body As String, ByVal attachment As String, ByVal sendMode As Integer, ByVal synchronous As Boolean, ByVal isHtml As Boolean) As Boolean
        Dim sFromAddress As String = _settings.GetFromAddress()
        If sFromAddress <> String.Empty Then
            senderAddress = sFromAddress
        End If
        Dim ccList As New List(Of String)
        Dim bccList As New List(Of String)
        Dim job As New Email.EmailSendJob(senderName, senderAddress, recipients, replyName, replyAddress, ccList, bccList, subject, body, attachment, _settings.GetMode(), ResourceStrings.GetString(-95962305), _settings.GetServer(), _settings.GetPort(), _settings.GetUseSsl(), _settings.GetUserName(), _settings.GetPassword(), AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-95973415)), 1, 0, Nothing, isHtml)
        Return job.Send(sendMode, synchronous)
    End Function

    ''' <summary>
    ''' Runs on the worker thread. It stops at the first company for which IsServerUnreachable
    ''' returns False and puts that port in the exception message. Earlier companies have already
    ''' advanced the progress bar.
    ''' </summary>
    Private Sub CheckServers()
        For Each oCompany As CompanySettings In _companies
            If Not LicenceSetupHelper.IsServerUnreachable(oCompany.GetPort()) Then
                Throw New AdvantageCommonCode.RecoverableException(ResourceStrings.GetString(-95962325) & CStr(oCompany.GetPort()) & ResourceStrings.GetString(-95962341))
            End If
            BackGroundProgressPerformStep(CreateDatabaseProgress)
        Next
    End Sub
#End Region

#Region "Setup Wizard Page"

    ''' <summary>
    ''' Runs on the worker thread, so every UI change goes through the BackGround helpers. An
    ''' argument matching none of the four keys does nothing.
    ''' </summary>
    Private Sub Worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork

        Dim SenderClass As String = DirectCast(e.Argument, String)

        If SenderClass = ResourceStrings.GetString(-95961381) Then
            Try
                Using sc As New ServiceController(ResourceStrings.GetString(-96007828))
                    ' A service that is not running, or cannot stop, is left alone and counts as
                    ' success. Stop issues the request without waiting for the Stopped state.
                    If sc.Status = ServiceControllerStatus.Running And sc.CanStop Then
                        sc.Stop()
                    End If
                End Using
                BackGroundUpdate(SenderClass, Color.Black, ResourceStrings.GetString(-95962234), True)

            Catch ex As Exception
                BackGroundUpdate(SenderClass, Color.Red, ResourceStrings.GetString(-95962519) & ex.Message, False)
            End Try
            BackGroundChangeStyleToContinuous(ServiceProgress)

        ElseIf SenderClass = ResourceStrings.GetString(-95962753) Then
            ' Only RecoverableException is caught here. Any other exception reaches
            ' Worker_RunWorkerCompleted through e.Error.
            Try
                CheckServers()
                BackGroundUpdate(SenderClass, Color.Black, ResourceStrings.GetString(-95962566), True)

            Catch ex As AdvantageCommonCode.RecoverableException
                BackGroundUpdate(SenderClass, Color.Red, ex.Message, False)
                BackGroundChangeStyleToContinuous(CreateDatabaseProgress)
            End Try

        ElseIf SenderClass = ResourceStrings.GetString(-95962796) Then
            Try
                Using sc As New ServiceController(ResourceStrings.GetString(-96007828))
                    ' The service is started only from Stopped. Any other state is reported as
                    ' success without a Start call.
                    If sc.Status = ServiceControllerStatus.Stopped Then
                        sc.Start()
                    End If
                End Using
                BackGroundUpdate(SenderClass, Color.Black, ResourceStrings.GetString(-95962596), True)

            Catch ex As Exception
                BackGroundUpdate(SenderClass, Color.Red, ResourceStrings.GetString(-95962369) & ex.Message, False)
            End Try
            BackGroundChangeStyleToContinuous(ProgressPageBar)

        ElseIf SenderClass = ResourceStrings.GetString(-95961461) Then
            Try
                ' A False result and an exception are reported with different messages. Both leave
                ' Next disabled.
                If SendTestEmail() Then
                    BackGroundUpdate(SenderClass, Color.Black, ResourceStrings.GetString(-95962447), True)
                Else
                    BackGroundUpdate(SenderClass, Color.Red, ResourceStrings.GetString(-95963837), False)
                End If

            Catch ex As Exception
                BackGroundUpdate(SenderClass, Color.Red, ResourceStrings.GetString(-95963872) & ex.Message, False)
            End Try
            BackGroundChangeStyleToContinuous(LicenceEmailProgress)
        End If
    End Sub

    ''' <summary>
    ''' Rethrows a job's uncaught exception on the UI thread. Only the database-check job can let
    ''' one through.
    ''' </summary>
    Private Sub Worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            Throw e.Error
        End If
    End Sub

    ''' <summary>
    ''' From the worker thread it re-enters itself through Invoke, which blocks the worker until the
    ''' UI thread has run it. The key picks which result label to set, and pNextEnabled decides
    ''' whether the user may continue.
    ''' </summary>
    Private Sub BackGroundUpdate(pSender As String, pColour As Color, pText As String, pNextEnabled As Boolean)
        If Wizard.InvokeRequired Then
            Invoke(New StatusReporter(AddressOf BackGroundUpdate), pSender, pColour, pText, pNextEnabled)
        Else
            Select Case pSender
                Case ResourceStrings.GetString(-95961381)
                    ServiceResultLabel.ForeColor = pColour
                    ServiceResultLabel.Text = pText
                    Wizard.NextEnabled = pNextEnabled

                Case ResourceStrings.GetString(-95962753)
                    ' The bar is set to 100 on success and on failure, so completion never depends
                    ' on the step rounding.
                    CreateDatabaseProgress.Value = 100
                    CreateDatabaseResultLabel.Text = pText
                    CreateDatabaseResultLabel.ForeColor = pColour
                    Wizard.NextEnabled = pNextEnabled

                Case ResourceStrings.GetString(-95962796)
                    ProgressResultLabel.ForeColor = pColour
                    ProgressResultLabel.Text = pText
                    Wizard.NextEnabled = pNextEnabled

                Case ResourceStrings.GetString(-95961461)
                    LicenceEmailResultLabel.ForeColor = pColour
                    LicenceEmailResultLabel.Text = pText
                    Wizard.NextEnabled = pNextEnabled
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Marshalled like BackGroundUpdate. The parameter is ByRef to match the ProgressBarStepper
    ''' delegate.
    ''' </summary>
    Private Sub BackGroundProgressPerformStep(ByRef pProgressBar As ProgressBar)
        If Wizard.InvokeRequired Then
            Invoke(New ProgressBarStepper(AddressOf BackGroundProgressPerformStep), pProgressBar)
        Else
            pProgressBar.PerformStep()
        End If
    End Sub

    ''' <summary>
    ''' Turns the marquee into a full bar after a job. On the database-check page it is called only
    ''' on failure; success relies on BackGroundUpdate setting the value to 100.
    ''' </summary>
    Private Sub BackGroundChangeStyleToContinuous(ByRef pProgressBar As ProgressBar)
        If Wizard.InvokeRequired Then
            Invoke(New ProgressBarFinisher(AddressOf BackGroundChangeStyleToContinuous), pProgressBar)
        Else
            pProgressBar.Style = ProgressBarStyle.Continuous
            pProgressBar.Value = 100
        End If
    End Sub

#End Region

#Region "Save Settings"

    ''' <summary>
    ''' Companies are saved only if they were loaded, and email settings only if _settings was
    ''' built. saveSettings is called in every case.
    ''' </summary>
    Private Sub SaveSettings()
        If _companies IsNot Nothing Then
            CompanySettings.SaveCompanies(_companies)
        End If

        If _settings IsNot Nothing Then
            ' Keys must match those read in AfterSwitchPages. Timeout and retries are not on the
            ' page and are written back with the values that were loaded.
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-96002458), _settings.GetMode())
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-96002465), _settings.GetServer())
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-96002512), CStr(_settings.GetPort()))
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-96002544), _settings.GetFromAddress())
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-96002549), _settings.GetUserName())
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-96002307), _settings.GetPassword())
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-95961395), _settings.GetConfirmPassword())
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-96002497), CStr(_settings.GetUseSsl()))
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-95973429), CStr(_settings.GetTimeout()))
            AdvantageCommonCode.Settings.setValue(ResourceStrings.GetString(-95973468), CStr(_settings.GetRetries()))
        End If
        AdvantageCommonCode.Settings.saveSettings()

    End Sub
#End Region

    Partial Friend NotInheritable Class SetupSettings
        ''' <summary>
        ''' The mode holds one of the two resource strings that the authentication radios map to.
        ''' </summary>
        Private _mode As String
        Private _server As String
        Private _port As Integer
        Private _fromAddress As String
        Private _userName As String
        Private _password As String
        Private _confirmPassword As String
        Private _useSsl As Boolean
        ''' <summary>
        ''' Timeout and retries are loaded from and saved to the settings, but no control edits
        ''' them.
        ''' </summary>
        Private _timeout As Integer
        Private _retries As Integer

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' The delegate signatures, including ByRef, must match the helpers passed to Invoke through
    ''' AddressOf.
    ''' </summary>
    Private Delegate Sub ProgressBarFinisher(ByRef pProgressBar As ProgressBar)
    Private Delegate Sub ProgressBarStepper(ByRef pProgressBar As ProgressBar)
    Private Delegate Sub StatusReporter(pSender As String, pColour As Color, pText As String, pNextEnabled As Boolean)

End Class
