' Asks the user to confirm a test logon against a named database, then tries to log on and reports
' the outcome in a message box. ConfirmAndExecute handles the prompt and final messages and
' delegates the logon to RunWithErrorHandling. RunWithErrorHandling turns logon failures into
' False after reporting them, either as dialogs or as two log entries. The cursor is set to the
' wait cursor during logon and reset on every exit.
Imports AdvantageCommonCode

Friend Module ActionRunner

    ''' <summary>
    ''' Returns False when the user cancels, the logon fails or an exception escapes. The session is
    ''' always logged off in Finally, so this only tests that logon works.
    ''' </summary>
    Friend Function ConfirmAndExecute(ByVal databaseName As String, ByVal userName As String, ByVal password As String) As Boolean
        ' Cancel returns here, before the Try, so no logon is tried and LogOff in the Finally
        ' below does not run.
        If MessageBox.Show(ResourceStrings.GetString(-96061109) & databaseName & ResourceStrings.GetString(-96066820) & userName & ResourceStrings.GetString(-96066834), ResourceStrings.GetString(-96060951), MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.Cancel Then
            Return False
        End If

        Try
            ' Dialog mode never converts logLevelText, so an empty string is enough here. A False
            ' result means RunWithErrorHandling has already shown its own error dialog, so this
            ' method shows nothing more.
            If RunWithErrorHandling(ErrorDisplayMode.Dialog, databaseName, userName, password, String.Empty) Then
                MessageBox.Show(ResourceStrings.GetString(-96060988), ResourceStrings.GetString(-96060073), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Return False
            End If
        Catch ex As RecoverableException
            Cursor.Current = Cursors.Arrow
            ' A RecoverableException with an empty message is treated as a silent abort, and no
            ' dialog appears.
            If ex.Message <> String.Empty Then
                MessageBox.Show(ex.Message, ResourceStrings.GetString(-96061012), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return False
        Catch ex As Exception
            Cursor.Current = Cursors.Arrow
            MessageBox.Show(ResourceStrings.GetString(-96060160) & ex.GetType.Name & ResourceStrings.GetString(-96059915) & ex.Message, ResourceStrings.GetString(-96061012), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Finally
            Cursor.Current = Cursors.Arrow
            ' Runs after success and after every Return inside the Try, so the session opened by
            ' the logon test is not left open.
            ActSession.LogOff()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' In Log mode, logLevelText must hold an integer, which is cast to LogLevel for both log
    ''' calls. In Dialog mode the value is ignored.
    ''' </summary>
    Friend Function RunWithErrorHandling(ByVal mode As ErrorDisplayMode, ByVal databaseName As String, ByVal userName As String, ByVal password As String, ByVal logLevelText As String) As Boolean
        Try
            ' Each Catch resets the cursor before reporting, so error dialogs are not shown under
            ' the wait cursor.
            Cursor.Current = Cursors.WaitCursor
            ActSession.LogOn(userName, password, databaseName)
            Cursor.Current = Cursors.Arrow
        Catch ex As RecoverableException
            Cursor.Current = Cursors.Arrow
            If mode = ErrorDisplayMode.Log Then
                ' Writes a fixed heading entry, then a second entry that carries the exception
                ' message.
                ReportLogger.ShowErrorMessage(CType(CInt(logLevelText), LogLevel), ResourceStrings.GetString(-96061044), 3, 0, 0)
                ReportLogger.ShowErrorMessage(CType(CInt(logLevelText), LogLevel), ResourceStrings.GetString(-96061332) & ex.Message, 3, 0, 0)
            Else
                MessageBox.Show(ResourceStrings.GetString(-96061346) & ex.Message, ResourceStrings.GetString(-96061012), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return False
        Catch ex As Exception
            Cursor.Current = Cursors.Arrow
            If mode = ErrorDisplayMode.Log Then
                ReportLogger.ShowErrorMessage(CType(CInt(logLevelText), LogLevel), ResourceStrings.GetString(-96061205), 4, 0, 0)
                ' Adds the exception type name, so unexpected failures can be told apart from
                ' RecoverableException ones in the log.
                ReportLogger.ShowErrorMessage(CType(CInt(logLevelText), LogLevel), ResourceStrings.GetString(-96061332) & ex.GetType.Name & ResourceStrings.GetString(-95975528) & ex.Message, 4, 0, 0)
            Else
                MessageBox.Show(ResourceStrings.GetString(-96061251) & ex.GetType.Name & ResourceStrings.GetString(-95975528) & ex.Message, ResourceStrings.GetString(-96061012), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return False
        End Try

        Return True
    End Function

End Module
