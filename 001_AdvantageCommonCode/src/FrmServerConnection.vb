' A dialog for when the server connection fails. It shows the error and lets the user retry by
' host name or scan for a server. It also opens help pages in the browser and the licensing
' settings, and on first display it checks for a newer program version. Connect and Test close the
' form with DialogResult OK only when their call returns without a handled exception. On failure
' they show a message box and reset DialogResult to None, so the modal dialog stays open for
' another try.
Imports AdvantageControls
Public Class FrmServerConnection
    Inherits FrmAdvantageBaseForm

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()
    End Sub

    Friend Sub ShowError(ByVal strError As String)
        ' Empty input leaves the label text as it was; in Visual Basic, Nothing compares equal to
        ' String.Empty, so a null string does the same.
        If strError <> String.Empty Then
            Me.ErrorLabel.Text = "Connection Failed:" & vbCrLf & strError & vbCrLf & "Please check your internet connection."
        End If
    End Sub

    Private Sub ConnectButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectButton.Click
        Try
            ' The cursor is put back to the arrow on success and again in each catch branch,
            ' because no Finally block does it.
            Cursor.Current = Cursors.WaitCursor
            AppLogger.Log(AppLogger.LogLevel.TRACE, "Update on inital connection", 0, 0, 0)
            ' Only ServerCommunicationException and SocketException are handled below; exceptions
            ' of any other type leave this handler uncaught.
            ServerCommunication.ConnectByHostName()
            Cursor.Current = Cursors.Arrow
        Catch ex As ServerCommunication.ServerCommunicationException
            Cursor.Current = Cursors.Arrow
            MessageBox.Show("Failed to connect to server with the following error: " & ex.Message, "Error Connecting to Advantage Server", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' None cancels any closing result so the modal dialog stays open, and Exit Sub skips
            ' the OK and Close at the end.
            Me.DialogResult = DialogResult.None
            Exit Sub
        Catch ex As Net.Sockets.SocketException
            Cursor.Current = Cursors.Arrow
            MessageBox.Show("Failed to connect to server with the following error: " & ex.Message, "Error Connecting to Advantage Server", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End Try
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click
        Try
            Cursor.Current = Cursors.WaitCursor
            ' A scan result whose _connected flag is False becomes a ServerCommunicationException,
            ' so it takes the same message-and-stay-open path as an exception thrown by the scan
            ' itself.
            If ServerCommunication.ScanForServer()._connected = False Then
                Throw New ServerCommunication.ServerCommunicationException("Error: Not able to set to offline licence.")
            End If
            Cursor.Current = Cursors.Arrow
        Catch ex As ServerCommunication.ServerCommunicationException
            Cursor.Current = Cursors.Arrow
            MessageBox.Show("Failed to connect to server with the following error: " & ex.Message, "Error Connecting to Advantage Server", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = DialogResult.None
            Exit Sub
        End Try
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ServerLink_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles ServerLink.LinkClicked
        ' Each link opens the same redirect page and differs only in the Target value; the empty
        ' string sends no target.
        OpenRedirectUrl(String.Empty)
    End Sub

    Private Sub SessionLink_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles SessionLink.LinkClicked
        OpenRedirectUrl("Free")
    End Sub

    Private Sub HelpLink_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles HelpLink.LinkClicked
        OpenRedirectUrl("Sizing%20Rates")
    End Sub

    Private Sub OpenRedirectUrl(ByVal strUrlParameter As String)

        ' The parameter is appended as-is, so callers must pass it already URL-encoded, as the %20
        ' in the help link shows.
        System.Diagnostics.Process.Start("http://www.ixnotia.co.za/Services/Redirect.aspx?Target=" & strUrlParameter)
    End Sub

    Private Sub SettingsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingsButton.Click

        ' Opens the settings form on the licensing section's General tab, passing the library that
        ' ServerCommunication returns.
        Settings.ShowSettingsForm(Settings.SettingsSection.Licencing, Licencing.ProgramTab.General, Nothing, ServerCommunication.GetLibrary())

    End Sub

    Private Sub FrmServerConnection_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim blnFormLoadCheck As Boolean = False

        ' Offline the check throws RecoverableException, which only skips the update offer.
        Dim versionResult As VersionChecking.UpdateCheckResult
        Try
            ' Runs in Shown, after the dialog is first displayed, so any update prompt appears
            ' over it.
            versionResult = VersionChecking.FetchLatestVersion("AdvantageXML", ProgramVersion, blnFormLoadCheck, Nothing)
        Catch ex As RecoverableException
            Return
        End Try

        Dim strFooterMessage As String = "Please download the latest version at your earliest convenience." & vbCrLf & vbCrLf & "NOTE: We try to limit the number of releases as far as possible, but if we have identified and implemented any bug fixes or enhancements, they will not be made available until this new release is rolled out."

        Dim strDefaultMessage As String = "We are always working on delivering updates and improvements to Advantage. There is a new version of Advantage available. The new version is: "

        ' Reached only when the check returned a result; the found version and the product name
        ' for ProgramVersion go to the confirm-and-install prompt with both messages.
        VersionChecking.ConfirmAndInstallUpdate(versionResult.theVersion, True, Licencing.Licence.getProductName(ProgramVersion), strDefaultMessage, strFooterMessage, False)

    End Sub

End Class
