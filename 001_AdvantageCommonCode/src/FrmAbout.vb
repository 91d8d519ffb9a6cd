''' <summary>
''' An About dialog that shows the running version, two web links and, optionally, the current
''' licence holder and expiry. It also lets the user check for updates and download a fresh licence.
''' SetAboutDetails must run first, because the click handlers read the application name, server URL
''' and link addresses that it stores. The licenceUpdated flag is cleared there and set only after a
''' successful licence download, and IsLicenceUpdated reports it.
''' </summary>
Public Class FrmAbout

    Private applicationName As String
    Private baseURLOnServer As String
    Private visitAdvantageWebsiteURL As String
    Private visitAdvantageWithGroupURL As String
    ''' <summary>
    ''' Stays False until a licence download in this dialog succeeds; SetAboutDetails clears it
    ''' again.
    ''' </summary>
    Private licenceUpdated As Boolean = False
#Region "Constructors"


    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

    Friend Function IsLicenceUpdated() As Boolean
        Return licenceUpdated
    End Function

    Friend Sub SetAboutDetails(ByVal applicationName As String, _
                                  ByVal baseURLOnServer As String, _
                                  ByVal visitAdvantageWebsiteURL As String, _
                                  ByVal visitAdvantageWithGroupURL As String, _
                                  ByVal showLicence As Boolean)

        Me.applicationName = applicationName
        Me.baseURLOnServer = baseURLOnServer
        Me.visitAdvantageWebsiteURL = visitAdvantageWebsiteURL
        Me.HomepageLinkLabel.Text = visitAdvantageWebsiteURL
        Me.visitAdvantageWithGroupURL = visitAdvantageWithGroupURL
        Me.WebsiteLinkLabel.Text = visitAdvantageWithGroupURL

        setVersionText()

        If showLicence Then
            setLicenceText()
        Else
            'hide options
            Me.LicenceButton.Visible = False
            Me.LicenceGroupBox.Visible = False

            'Move version section up
            Me.LinksGroupBox.Top = Me.LicenceGroupBox.Top
        End If

        ' Cleared here so a dialog that is set up again reports only downloads made after that
        ' setup.
        Me.licenceUpdated = False
    End Sub
    Friend Sub OnFormLoad()
    End Sub

    ''' <summary>
    ''' Asks VersionChecking for the latest release of applicationName at baseURLOnServer. When a
    ''' newer one exists, the label turns orange and the install prompt follows. A
    ''' RecoverableException is caught and ignored, so the label keeps its previous text.
    ''' </summary>
    Private Sub updateDialog(ByVal sender As Object, ByVal e As EventArgs) Handles CheckUpdateButton.Click
        Dim vcomp As VersionChecking.UpdateCheckResult
        Try
            vcomp = VersionChecking.FetchLatestVersion(Me.applicationName, Me.baseURLOnServer, True, Me)
            If vcomp.updateAvailable Then
                Me.LatestVersionLabel.Text = "Update Available"
                Me.LatestVersionLabel.ForeColor = Color.Orange

                ' The product name passed to the installer is looked up from applicationName
                ' through the licence module.
                VersionChecking.ConfirmAndInstallUpdate(vcomp.theVersion, True, Licencing.Licence.getProductName(applicationName), Nothing, Nothing, True)
            Else
                Me.LatestVersionLabel.Text = "You have the latest version"
                Me.LatestVersionLabel.ForeColor = Color.Green
            End If
        Catch ex As RecoverableException
        End Try
    End Sub


    ''' <summary>
    ''' Handles both the refresh button and the homepage link. Process.Start hands the URL to the
    ''' shell's default handler, and any failure is reported in a message box.
    ''' </summary>
    Private Sub lnkVisitAdvantageWebsite_LinkClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshButton.Click, HomepageLinkLabel.LinkClicked
        Try
            System.Diagnostics.Process.Start(visitAdvantageWebsiteURL)
        Catch ex As Exception
            MessageBox.Show("Cannot open link.  See details: " + ex.Message, "Unable to Open Link", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub lnkVisitAdvantageWithGroupWebsite_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles WebsiteLinkLabel.LinkClicked
        Try
            System.Diagnostics.Process.Start("http://" + visitAdvantageWithGroupURL)
        Catch ex As Exception
            MessageBox.Show("Cannot open link.  See details: " + ex.Message, "Unable to Open Link", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Application.ProductVersion is the product version of the entry assembly.
    ''' </summary>
    Private Sub setVersionText()
        Me.VersionLabel.Text = Application.ProductVersion

    End Sub
    ''' <summary>
    ''' Builds the user line from the licence user's name and email, joining them with "; " only
    ''' when both are present. With an empty name, the label reads just "Email Address: " followed
    ''' by the address.
    ''' </summary>
    Private Sub setLicenceText()
        Me.CompanyLabel.Text = Licencing.Licence.getLicence().company
        Me.UserNameLabel.Text = Licencing.Licence.getUser().name
        If Licencing.Licence.getUser().emailAddress <> String.Empty Then
            If Me.UserNameLabel.Text <> String.Empty Then
                Me.UserNameLabel.Text += "; "
            End If
            Me.UserNameLabel.Text += "Email Address: " + Licencing.Licence.getUser().emailAddress + ""
        End If

        ' Expiry is compared with today at midnight, so a licence expiring today still shows its
        ' date, while one that expired yesterday shows "Licence Expired".
        If Licencing.Licence.getLicence().expiryDate >= New Date(Year(Now), Month(Now), Now.Day) Then
            Me.ExpiryDateLabel.Text = Licencing.Licence.getLicence().expiryDate.ToString("dd MMMM yyyy")
        Else
            Me.ExpiryDateLabel.Text = "Licence Expired"
        End If

        If Licencing.Licence.getUser().emailAddress <> String.Empty Then

        End If
        If Licencing.Licence.getUser().password <> String.Empty Then

        Else

        End If
    End Sub
    ''' <summary>
    ''' The application name doubles as the email argument to the download. For
    ''' Advantage_ServerManager the value is unchanged, but tryOne is switched on.
    ''' </summary>
    Private Sub btnRegisterLicence_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LicenceButton.Click
        Dim email As String = Me.applicationName
        Dim tryOne As Boolean = False
        If Me.applicationName = "Advantage_ServerManager" Then
            email = "Advantage_ServerManager"
            tryOne = True
        End If

        Dim supportAssisted As Boolean = False 'means licence key forced to nothing and cannot change
        Dim dialog As FrmRegisterApplication = FrmRegisterApplication.Create(email, "reload licence", "support@vendor.example", True)

        ' If the stored user cannot be read, supportAssisted stays False and the password box
        ' remains usable.
        Try
            supportAssisted = Licencing.Licence.getUser().wasSupportAssisted
        Catch
            'do nothing
        End Try
        ' For a support-assisted server-manager licence, the password box is cleared and locked,
        ' so the download is sent with an empty password.
        If Me.applicationName = "Advantage_ServerManager" And supportAssisted Then
            dialog.PasswordBox.Enabled = False
            dialog.PasswordBox.Text = String.Empty
        End If

        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim licenceEmailAddress As String = dialog.EmailBox.Text
            Dim password As String = dialog.PasswordBox.Text
            ' Typing an email other than the stored user's drops support-assisted mode for this
            ' download.
            If licenceEmailAddress <> Licencing.Licence.getUser().emailAddress Then supportAssisted = False
            Dim licenceDownloaded As Boolean = False
            Try
                licenceDownloaded = Licencing.Licence.downloadLatestLicence(licenceEmailAddress, _
                                                                             password, _
                                                                             AppLogger._logFilePath, _
                                                                             email, _
                                                                             supportAssisted, _
                                                                             tryOne)
            Catch ex As RecoverableException
                ' A RecoverableException shows its message and leaves without changing the status
                ' label. Any other exception leaves licenceDownloaded False and falls into the
                ' failure branch.
                MessageBox.Show(ex.Message, "Could Not Download Licence", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Catch
                'do nothing
            End Try

            ' On success the licence text is redrawn, settings are flagged for refresh, the status
            ' turns green and licenceUpdated becomes True.
            If licenceDownloaded Then
                setLicenceText()
                Settings.refreshRequired()
                Dim licenceSuccessDownloaded As String = "You have successfully registered a Valid Advantage Licence."
                If Licencing.Licence.getLicence().passwordWrong And Not supportAssisted Then
                    licenceSuccessDownloaded += vbCrLf & vbCrLf
                End If
                Me.LicenceStatusLabel.Text = licenceSuccessDownloaded
                Me.LicenceStatusLabel.ForeColor = Color.Green
                Me.licenceUpdated = True
                If Me.applicationName = "Advantage_ServerManager" Then
                    ' The server manager additionally records its name on the downloaded licence.
                    Licencing.Licence.updateServerNameOnLicence("Advantage_ServerManager")
                End If
            Else
                MessageBox.Show("Could not download latest licence - see exact details in the description on the bottom of the window.", "Could not download", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.LicenceStatusLabel.Text = "No Valid Advantage Licence have been found."
                Me.LicenceStatusLabel.ForeColor = Color.Red
            End If
        End If

    End Sub


    ''' <summary>
    ''' Also bound to HomepageLinkLabel.LinkClicked with an empty body, so a click on that link
    ''' opens the page only through the handler above.
    ''' </summary>
    Private Sub visitsAdvantageWithGroupWebsite(ByVal sender As System.Object, _
                                                 ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles HomepageLinkLabel.LinkClicked
    End Sub

End Class
