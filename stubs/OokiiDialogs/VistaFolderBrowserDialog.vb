''' <summary>
''' Stand-in for Ookii.Dialogs.VistaFolderBrowserDialog (not served for net48): the members 001's
''' FrmSettings and 005's FrmSetupWizard call, handed to the framework's FolderBrowserDialog.
''' </summary>
Public Class VistaFolderBrowserDialog
    Public Property SelectedPath As String
    Public Property Description As String
    Public Property UseDescriptionForTitle As Boolean

    Public Function ShowDialog() As DialogResult
        Using dialog As New FolderBrowserDialog()
            dialog.SelectedPath = SelectedPath
            dialog.Description = Description
            Dim result As DialogResult = dialog.ShowDialog()
            If result = DialogResult.OK Then SelectedPath = dialog.SelectedPath
            Return result
        End Using
    End Function
End Class
