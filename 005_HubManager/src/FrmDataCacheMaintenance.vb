' Gives a dialog whose buttons rerun the startup licence checks, clean company files after a
' yes/no prompt, and move the local cache or temp files folder to a new place. For each move, the
' folder setting is read before the settings form opens, so the old path is still known
' afterwards. Files are transferred only when the form reports a change and the new folder exists.
Imports AdvantageCommonCode
Imports AdvantageCommonCodeCSharp
Imports System.IO

Public Class FrmDataCacheMaintenance
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub FrmControllerData_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub DeleteLocationCache_Click(sender As Object, e As EventArgs) Handles RefreshButton.Click
        Cursor.Current = Cursors.WaitCursor
        StartupTasks.RunLicenceChecks()
        Cursor.Current = Cursors.Arrow
    End Sub

    Private Sub DeleteAllLocationsCache_Click(sender As Object, e As EventArgs) Handles ClearAllButton.Click
        Dim result = MessageBox.Show("This will close HubManager. Continue?", "Clear HubManager's internal caches.", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' Only an explicit Yes goes on to the cleanup, and any other answer leaves the files
        ' untouched.
        If result = Windows.Forms.DialogResult.Yes Then
            Cursor.Current = Cursors.WaitCursor
            StartupTasks.CleanCompanyFiles()
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    Private Sub DeleteTempUserFiles_Click(sender As Object, e As EventArgs) Handles PrimaryLocationButton.Click
        ' This value must be read before showSettingsForm runs, because after a change the same
        ' key returns the new path and the source folder would be lost.
        Dim originalPath = AdvantageCommonCode.Settings.getValue("LocalCacheFolder")
        Dim settingsInfo = AppState.SettingsForm.showSettingsForm(AdvantageCommonCode.Settings.SettingsSection.FilesFolder, Licencing.ProgramTab.None, Nothing)
        If settingsInfo.settingsChanged Then
            Dim newPath = AdvantageCommonCode.Settings.getValue("LocalCacheFolder")
            ' If the chosen folder is missing, nothing is copied, yet the setting still holds the
            ' new path read just above.
            If Not Directory.Exists(newPath) Then
                MessageBox.Show("Unable to copy files. " & newPath & " does not exist.", "Unable to Find Requested Directory", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            Cursor.Current = Cursors.WaitCursor
            FileDeployer.TransferFiles(originalPath, newPath)
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Works the same way as the local cache handler, but for the TempFilesFolder setting, and it
    ''' moves files with TransferFilesAlternate.
    ''' </summary>
    Private Sub DeleteOldLogs_Click(sender As Object, e As EventArgs) Handles SecondaryLocationButton.Click
        Dim originalPath = AdvantageCommonCode.Settings.getValue("TempFilesFolder")
        Dim settingsInfo = AppState.SettingsForm.showSettingsForm(AdvantageCommonCode.Settings.SettingsSection.TempFilesFolder, Licencing.ProgramTab.None, Nothing)

        If settingsInfo.settingsChanged Then
            Dim newPath = AdvantageCommonCode.Settings.getValue("TempFilesFolder")
            If Not Directory.Exists(newPath) Then
                MessageBox.Show("Unable to copy files. " & newPath & " does not exist.", "Unable to Find Requested Directory", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            Cursor.Current = Cursors.WaitCursor
            FileDeployer.TransferFilesAlternate(originalPath, newPath)
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub
End Class
