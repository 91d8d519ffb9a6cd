Imports System.IO
Imports System.Windows.Forms

Friend Module UiHelpers

#Region "Declarations"
    ''' <summary>
    ''' The application main form
    ''' </summary>
    Friend _mainForm As Form = Nothing

    ''' <summary>
    ''' The progress bar of the application main form
    ''' </summary>
    Friend _progressBar As ProgressBar = Nothing

    ''' <summary>
    ''' The status label of the application main form
    ''' </summary>
    Friend _statusLabel As ToolStripStatusLabel = Nothing

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Updates a progress bar and its status text
    ''' </summary>
    ''' <param name="value">The value of the progress bar</param>
    ''' <param name="text">The text to display</param>
    ''' <param name="progress_bar">The progress bar control to manipulate</param>
    ''' <param name="status_label">The status label to manipulate</param>
    ''' <param name="source_form">The form to refresh</param>
    ''' <remarks>
    ''' </remarks>
    Friend Sub UpdateProgress(ByVal value As Integer,
                             ByVal text As String,
                             ByRef progress_bar As ProgressBar,
                                ByRef status_label As Label,
                             ByVal source_form As Form)

        ''' If the form and progress bar were passed to the function, just refresh them
        If (progress_bar Is Nothing) = False And (status_label Is Nothing) = False _
        And (source_form Is Nothing) = False Then
            progress_bar.Value = value
            status_label.Text = text

            source_form.Refresh()

        Else
            ''' Report the progress in the system status.
            If Not _mainForm Is Nothing Then
                _progressBar.Value = value
                _statusLabel.Text = text

                _mainForm.Refresh()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts the specified process. If it cannot be started, a message box informs the user.
    ''' </summary>
    ''' <param name="href">The path or URL of the item shown to the user</param>
    ''' <param name="filename">The filename of the file that the process should execute</param>
    ''' <param name="arguments">The arguments passed to the process</param>
    Friend Sub StartProcessSafely(ByVal href As String, ByVal filename As String, ByVal arguments As String)
        Try
            ''' Try running the specified process with the arguments to accompany it.
            Process.Start(filename, arguments)

        Catch ex As Exception

            ''' If a process of any sort encounters an error, inform the user.
            MessageBox.Show("The '" + href + "' item could not be opened because the process is Not responding Or otherwise encountered an error. Error Message:
                            " + ex.Message + ". Please refer to the error log file for more information on how to rectify this issue.", "PROCESS ERROR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

#End Region

End Module
