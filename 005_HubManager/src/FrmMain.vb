' Serves as the main button window: on load it runs the startup checks, then shows or hides the
' refresh group according to the licence. Buttons open the settings dialog, the setup wizard at
' different screens, data cache maintenance, a data refresh, the About form and an external
' process. The settings, refresh and About paths restart the same service only when their call
' reports a change, showing a wait cursor meanwhile. The licence-dependent visibility is
' recomputed after the About form and the licence wizard.
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCode.Settings
Imports AdvantageControls

Public Class FrmMain

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' If the startup checks throw, setLicencedMenus is skipped, so RefreshGroup keeps its designer
    ''' visibility; the error is shown and the form stays open.
    ''' </summary>
    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            StartupChecks.RunStartupChecks()

            setLicencedMenus()
        Catch ex As Exception
            MessageBox.Show("Error occurred while initialising." & vbCrLf & ex.Message, "Initialisation Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Try
    End Sub

    ''' <summary>
    ''' The refresh group is shown only when the Settings operation is licensed. It is called again
    ''' after any step that may change the licence.
    ''' </summary>
    Private Sub setLicencedMenus()

        RefreshGroup.Visible = Licence.getLicence().isOperationLicensed(Operation.getOperationById(OperationId.Settings))

    End Sub

    Private Sub openSettings(sender As Object, e As EventArgs) Handles SettingsButton.Click
        loadSettings(Nothing)

        Dim mySettingsForm = AppState.MdiForm.showSettingsForm(Nothing, Nothing, Nothing)

        ' The restart happens only when the dialog reports changed settings. The cursor is reset
        ' to the arrow afterwards.
        If mySettingsForm.settingsChanged Then
            Cursor.Current = Cursors.WaitCursor
            CommonHelpers.RestartService(ResourceStrings.GetString(-96007828))
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Each wizard button passes a different TerminationReason. Only RecoverableException is
    ''' swallowed here, so the main form stays as it was; any other exception propagates.
    ''' </summary>
    Private Sub OperationFourButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OperationFourButton.Click
        Try
            LicenceSetupHelper.ShowSetupWizard(LicenceSetupHelper.TerminationReason.downloadSubjectContent)
        Catch ex As RecoverableException
            'do nothing.
        End Try
    End Sub

    Private Sub OperationTwoButton_Click(sender As Object, e As EventArgs) Handles OperationTwoButton.Click
        Try
            LicenceSetupHelper.ShowSetupWizard(LicenceSetupHelper.TerminationReason.setupScreenForSelectingDatabaseFolder)
        Catch ex As RecoverableException
            'do nothing.
        End Try
    End Sub

    Private Sub OperationEightButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OperationEightButton.Click
        Try
            LicenceSetupHelper.ShowSetupWizard(LicenceSetupHelper.TerminationReason.pickBackupPath)
        Catch ex As RecoverableException
            'do nothing.
        End Try
    End Sub

    Private Sub OperationSixteenButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OperationSixteenButton.Click
        Try
            LicenceSetupHelper.ShowSetupWizard(LicenceSetupHelper.TerminationReason.pickInstallPath)
        Catch ex As RecoverableException
            'do nothing.
        End Try
    End Sub

    Private Sub WebsiteButton_Click(sender As Object, e As EventArgs) Handles WebsiteButton.Click
        Try
            ' A failure to start the process is reported by joining a resource prefix with the
            ' exception message.
            System.Diagnostics.Process.Start(ResourceStrings.GetString(-95970941))
        Catch ex As Exception
            MessageBox.Show(ResourceStrings.GetString(-95971214) & ex.Message, ResourceStrings.GetString(-95971115), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub HelpButton_Click(sender As Object, e As EventArgs) Handles HelpButton.Click
        ' This button only explains that the option is not run from here; it starts nothing.
        MessageBox.Show("Please run this option from the HubManager icon on the desktop.", "Command Not Supported", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub ResetButton_Click(sender As Object, e As EventArgs) Handles ResetButton.Click
        StartupTasks.ShowDataCacheMaintenance()
    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As EventArgs) Handles RefreshButton.Click
        ' The service is restarted only when RefreshData returns True.
        If RefreshHelper.RefreshData() Then
            Cursor.Current = Cursors.WaitCursor
            CommonHelpers.RestartService(ResourceStrings.GetString(-96007828))
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    Private Sub AboutButton_Click(sender As Object, e As EventArgs) Handles AboutButton.Click
        ' A True result from the About form triggers the restart. The menus are re-evaluated in
        ' either case.
        If AppState.MdiForm.showAboutForm(ResourceStrings.GetString(-95970370), Me.ProductVersion, ResourceStrings.GetString(-95970391), ResourceStrings.GetString(-95970721), True) Then
            Cursor.Current = Cursors.WaitCursor
            CommonHelpers.RestartService(ResourceStrings.GetString(-96007828))
            Cursor.Current = Cursors.Arrow
        End If
        setLicencedMenus()
    End Sub

    Private Sub ExitButton_Click(sender As Object, e As EventArgs) Handles ExitButton.Click
        Me.Close()
    End Sub

    Private Sub OperationOneButton_Click(sender As Object, e As EventArgs) Handles OperationOneButton.Click
        Try
            ' Unlike the other wizard buttons, this one catches every exception. If the wizard
            ' throws, setLicencedMenus is skipped and visibility is left unchanged.
            LicenceSetupHelper.ShowSetupWizard(LicenceSetupHelper.TerminationReason.licenceScreen)
            setLicencedMenus()
        Catch ex As Exception
            'do nothing.
        End Try

    End Sub
End Class
