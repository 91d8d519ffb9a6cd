''' <summary>
''' Holds shared references to the main form, its progress bar and its status label, and offers two
''' UI helpers. UpdateProgress writes to the bar, label and form passed in when all three are
''' non-null; otherwise it falls back to the shared controls if MainForm is set, and does nothing if
''' neither applies. LaunchProcess starts a program and shows a warning box instead of throwing on
''' failure.
''' </summary>
Friend Module MainWindowHelper

    Friend MainForm As Form = Nothing
    Friend MainProgressBar As ProgressBar = Nothing
    Friend StatusLabel As ToolStripStatusLabel = Nothing

    Friend Sub UpdateProgress(value As Integer, message As String, ByRef bar As ProgressBar, ByRef lbl As Label, owner As Form)
        If Not (bar Is Nothing Or lbl Is Nothing Or owner Is Nothing) Then
            bar.Value = value
            lbl.Text = message
            owner.Refresh()
        ElseIf MainForm IsNot Nothing Then
            MainProgressBar.Value = value
            StatusLabel.Text = message
            MainForm.Refresh()
        End If
    End Sub

    Friend Sub LaunchProcess(displayName As String, fileName As String, arguments As String)
        Try
            Process.Start(fileName, arguments)
        Catch ex As Exception
            MessageBox.Show(StringResolver.ResolveString(-721958487) & displayName & StringResolver.ResolveString(-721958511) & ex.Message & StringResolver.ResolveString(-721958539), StringResolver.ResolveString(-721958649), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

End Module
