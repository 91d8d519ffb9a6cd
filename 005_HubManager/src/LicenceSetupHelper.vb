Imports AdvantageCommonCode

Friend Module LicenceSetupHelper

    ''' <summary>
    ''' Presents the start-up wizard so the user can enter / confirm their licence key,
    ''' and also connect to the database (normally the SQLExpress one).
    ''' </summary>
    ''' <remarks>Will throw a RecoverableException with empty message if the user cancels the wizard.</remarks>
    Friend Sub ShowSetupWizard(ByVal flags As TerminationReason)

        Dim wizard As New HubManager.FrmSetupWizard

        Dim mustEnterSomethingOtherThanLicence As Boolean = False ' changed to true if anything other than licence screen is present

        If (flags And TerminationReason.licenceScreen) = TerminationReason.licenceScreen Then
            wizard.GetLoginBox.Text = Licencing.Licence.getUser.emailAddress
            wizard.GetLoginPasswordBox.Text = Licencing.Licence.getUser.password

            ' Support-assisted licences keep the credentials support entered; the controls that
            ' would change them are disabled.
            If Licencing.Licence.getUser.wasSupportAssisted Then
                wizard.GetAdvancedCheck.Checked = True
                wizard.GetAdvancedCheck.Enabled = False
                wizard.GetLoginPasswordBox.Enabled = False
                wizard.GetUpperBox.Enabled = False
                wizard.getButtonLogin.Enabled = False
            End If

        Else
            wizard.GetWizard.Pages.Remove(wizard.GetLoginPage)
        End If

        If (flags And TerminationReason.setupScreenForSelectingDatabaseFolder) <> TerminationReason.setupScreenForSelectingDatabaseFolder Then
            wizard.GetWizard.Pages.Remove(wizard.GetInstallPathPage)
            wizard.GetWizard.Pages.Remove(wizard.GetCredentialsPage)
        Else
            mustEnterSomethingOtherThanLicence = True
        End If

        If (flags And TerminationReason.pickBackupPath) <> TerminationReason.pickBackupPath Then
            wizard.GetWizard.Pages.Remove(wizard.GetDataFolderPage)
            wizard.GetWizard.Pages.Remove(wizard.getTabPageBackupOrRestoreDB)
        Else
            mustEnterSomethingOtherThanLicence = True
        End If

        If (flags And TerminationReason.pickInstallPath) <> TerminationReason.pickInstallPath Then
            wizard.GetWizard.Pages.Remove(wizard.GetLicenceFilePage)
            wizard.GetWizard.Pages.Remove(wizard.getTabPageDownloadJava)
        Else
            mustEnterSomethingOtherThanLicence = True
        End If

        ' This flag does not set mustEnterSomethingOtherThanLicence, so on its own the port and
        ' create-database pages are still removed.
        If (flags And TerminationReason.downloadSubjectContent) <> TerminationReason.downloadSubjectContent Then
            wizard.GetWizard.Pages.Remove(wizard.GetDatabaseSetupPage)
            wizard.GetWizard.Pages.Remove(wizard.GetLicenceEmailPage)
        End If

        ' The port and create-database pages appear only when a database-folder, backup-path or
        ' install-path flag is set.
        If Not mustEnterSomethingOtherThanLicence Then
            wizard.GetWizard.Pages.Remove(wizard.GetPortPage)
            wizard.GetWizard.Pages.Remove(wizard.GetCreateDatabasePage)
        End If

        If Not wizard.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' An empty message marks a cancel, and ConfirmAndExecute shows no dialog for it.
            Throw New RecoverableException("")
        End If

    End Sub

    ''' <summary>
    ''' True when no localhost address accepts a TCP connection on the port. Also True when
    ''' localhost resolves to no addresses.
    ''' </summary>
    Friend Function IsServerUnreachable(ByVal port As Integer) As Boolean
        Dim rc As Boolean = True

        For Each ip As System.Net.IPAddress In getIPAddress("localhost")
            If pingIpAddress(ip, port) Then
                rc = False
                Exit For
            End If
        Next

        Return rc
    End Function

    Private Function pingIpAddress(ByVal ip As System.Net.IPAddress, ByVal port As Integer) As Boolean
        Dim rc As Boolean = False
        Dim client As System.Net.Sockets.TcpClient = Nothing

        Try
            client = New System.Net.Sockets.TcpClient
            ' The parameterless TcpClient uses an IPv4 socket, so IPv6 addresses for localhost are
            ' skipped instead of tried.
            If ip.AddressFamily <> client.Client.AddressFamily Then
                Return False
            End If
            ' Blocks until the connection succeeds or the OS gives up. Any exception counts as not
            ' reachable.
            client.Connect(ip, port)
            If client.Connected Then
                rc = True
                client.Client.Close()
                client = Nothing
            End If
        Catch
            rc = False
        Finally
            If client IsNot Nothing Then client.Close()
            client = Nothing
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' A resolution failure throws here and is not caught, so it propagates out of
    ''' IsServerUnreachable.
    ''' </summary>
    Private Function getIPAddress(ByVal hostName As String) As System.Net.IPAddress()
        Dim host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(hostName)
        ReportLogger.ShowErrorMessage(LogLevel.info, "Host name: " & host.HostName & ResourceStrings.GetString(-96006657), 0, 0, 0)
        Return host.AddressList
    End Function

    ''' <summary>
    ''' On the first setup, an empty server name binds the licence to this machine. Afterwards a
    ''' different machine name raises a RecoverableException carrying the bound server's name.
    ''' </summary>
    Friend Sub ValidateLicence(licenceKey As String, user As String, password As String, supportCode As String, ByVal validateServerName As Boolean)
        If validateServerName Then
            startupWizardValidateLicenceServerName(licenceKey, user, password, supportCode)
        Else
            downloadInitialLicence(licenceKey, user)
        End If

        If Licencing.Licence.getLicence.company = "unknown company" Then
            MessageBox.Show("The company on the licence appears to need updating.  Please give us a call to update the licence file information", "No company on licence", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Throw New RecoverableException()
        End If

        Dim serverName As String = Licencing.Licence.getLicence.serverName

        If serverName = String.Empty Then
            ' The licence is saved encrypted with its new server name before the licence server is
            ' told, so the local settings already reflect the binding.
            Licencing.Licence.getLicence.serverName = System.Environment.MachineName
            Settings.setGlobalParameter(ResourceStrings.GetString(-96006244), StringCipher.EncryptString(Licencing.Licence.getLicence.buildLicenceMessage, False, True))
            ' Stored as the text of a Boolean, True only when enabledForOfflineDownload equals 1.
            Settings.setValue("Offline_Server_Mode", CStr(Licencing.Licence.getLicence.enabledForOfflineDownload = 1))
            Settings.saveSettings()
            Licencing.Licence.updateServerNameOnLicence("setup completed on server")
        Else
            ' Check to see if the server name on the licence is empty or matches the name of this server
            ' Is OK if it EMPTY. Otherwise the licence is tied to the server name indicated it is not OK.
            Dim localMachine As Object = Nothing
            Try
                ' If the machine name cannot be read, localMachine stays Nothing and the server
                ' check below is skipped.
                localMachine = System.Environment.MachineName
            Catch
            End Try
            If Not localMachine Is Nothing AndAlso serverName <> String.Empty AndAlso serverName <> localMachine Then
                Throw New RecoverableException("The licence only allows this software to be run on the server machine called '" & serverName & "'")
            End If
        End If
    End Sub

    Private Sub startupWizardValidateLicenceServerName(licenceKey As String, user As String, password As String, supportCode As String)
        Licencing.Licence.downloadLatestLicenceSupportAssisted(licenceKey, user, password, supportCode, Nothing, "setup completed on server", True)
    End Sub

    Private Sub downloadInitialLicence(licenceKey As String, user As String)
        Licencing.Licence.downloadLatestLicence(licenceKey, user, Nothing, "setup completed on server", False, True)
    End Sub

    ''' <summary>
    ''' Flags to control which screens are seen by the user as they progress through the licence
    ''' and database setup wizard.
    ''' </summary>
    <Flags()> Friend Enum TerminationReason
        [nothing] = 0
        ''' <summary>The wizard includes the licence input/update screen.</summary>
        licenceScreen = 1
        ''' <summary>The wizard includes screens for picking the Payroll database folder and selecting/confirming the name.</summary>
        setupScreenForSelectingDatabaseFolder = 2
        ''' <summary>The wizard includes the screen for picking the backup folder.</summary>
        pickBackupPath = 8
        ''' <summary>The wizard includes screens for picking the installation folder.</summary>
        pickInstallPath = 16
        downloadSubjectContent = 4
    End Enum

End Module
