Imports AdvantageCommonCode

Friend Module DialogHelper

    ''' <summary>
    ''' Asks the user to confirm the payroll folder and user, then reads the payroll company there.
    ''' Returns False when the user cancels or the folder cannot be read.
    ''' </summary>
    Friend Function ConfirmAndSave(ByVal dataPath As String, ByVal userName As String, ByVal password As String) As Boolean
        If MessageBox.Show(ResourceStrings.GetString(-96066990) & dataPath & ResourceStrings.GetString(-96066820) & userName & ResourceStrings.GetString(-96066834), ResourceStrings.GetString(-95957639), MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk) = DialogResult.Cancel Then
            Return False
        End If

        Try
            Cursor.Current = Cursors.WaitCursor
            PayrollDataAccess.GetCombinedRowText(dataPath)
            MessageBox.Show(ResourceStrings.GetString(-96066941), ResourceStrings.GetString(-96060073), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Catch ex As Exception
            MessageBox.Show(ResourceStrings.GetString(-96060160) & ex.GetType().Name & ResourceStrings.GetString(-96059915) & ex.Message, ResourceStrings.GetString(-96060108), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Finally
            Cursor.Current = Cursors.Arrow
        End Try

        Return True
    End Function

End Module
