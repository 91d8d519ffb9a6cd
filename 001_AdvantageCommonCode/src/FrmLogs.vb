' Lists the registered log files in a grid and lets the user open or upload one. RefreshLogView
' fills the grid through LoadLogFiles, which passes each path in CommonCodeLoggingUI.logFiles to
' AddLogRow. AddLogRow unregisters a file that no longer exists and skips it. Each row keeps the
' date in cell 0 and the full path in cell 1, and the open and upload handlers read the path from
' cell 1. The upload button is hidden when the licence id is 0.
Imports System.IO
Imports AdvantageCommonCode.LOGGING

Public Class FrmLogs

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend Sub RefreshLogView()
        'Get Logs
        LoadLogFiles()
        'Disable Email button if offline
        If Licencing.Licence.getLicence().id = 0 Then
            SendButton.Hide()
        End If
    End Sub

    Friend Sub LoadLogFiles()
        'Setup Columns
        GridHelpers.StyleGrid(LogGrid, False)
        'Populate the grid
        Dim i As Integer = 0
        ' i moves on only after a row is added. After a RecoverableException the same index is
        ' read again, so the loop advances only once the failing entry has left logFiles.
        While CommonCodeLoggingUI.logFiles.Count > i
            Try
                AddLogRow(CommonCodeLoggingUI.logFiles(i), i)
                i += 1
            Catch exp As RecoverableException
                'Do Nothing
            End Try
        End While
    End Sub

    Friend Sub AddLogRow(filePath As String, rowNumber As Integer)
        'Get File Details
        Dim logFile As New FileInfo(filePath)
        ' The entry is unregistered before throwing so that LoadLogFiles can continue past it.
        If Not logFile.Exists Then
            CommonCodeLoggingUI.unregisterLogFile(filePath)
            Throw New RecoverableException("File doesn't exist can't find Log File")
        End If
        Dim logRow As New DataGridViewRow
        ' The name must split into at least three dash-separated parts. For example,
        ' AdvantageLogFile-A-B-C gives "C/B/A".
        Dim d() As String = logFile.Name.Replace("AdvantageLogFile-", String.Empty).Split("-"c)
        Dim dateString As String = d(2) & "/" & d(1) & "/" & d(0)
        logRow.Cells.Add(GridHelpers.CreateTextCell(dateString))
        logRow.Cells.Add(GridHelpers.CreateTextCell(logFile.FullName))
        LogGrid.Rows.Add(logRow)
    End Sub

    Private Function getlogType(Text As String) As AppLogger.LogLevel
        ' The prefixes are tested from most to least severe, and NONE is returned when none of
        ' them match.
        If Text.StartsWith(AppLogger.LogLevel.SEVERE.ToString()) Then
            Return AppLogger.LogLevel.SEVERE
        ElseIf Text.StartsWith(AppLogger.LogLevel.ERROR.ToString()) Then
            Return AppLogger.LogLevel.ERROR
        ElseIf Text.StartsWith(AppLogger.LogLevel.WARNING.ToString()) Then
            Return AppLogger.LogLevel.WARNING
        ElseIf Text.StartsWith(AppLogger.LogLevel.INFO.ToString()) Then
            Return AppLogger.LogLevel.INFO
        ElseIf Text.StartsWith(AppLogger.LogLevel.TRACE.ToString()) Then
            Return AppLogger.LogLevel.TRACE
        Else
            Return AppLogger.LogLevel.NONE
        End If
    End Function

    Private Sub openLog(sender As Object, e As EventArgs) Handles OpenButton.Click
        ' The handler acts only when exactly one row is selected.
        If LogGrid.SelectedRows.Count = 1 Then
            open(CStr(LogGrid.SelectedRows(0).Cells(1).Value))
        End If
    End Sub

    Private Sub doubleClickLog(sender As Object, e As DataGridViewCellMouseEventArgs) Handles LogGrid.CellMouseDoubleClick
        ' Indexes of -1 come from header clicks and are ignored.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            open(CStr(LogGrid.Rows(e.RowIndex).Cells(1).Value))
        End If
    End Sub

    Private Sub open(filePath As String)
        Process.Start(filePath)
    End Sub

    Private Sub emailLogFile(sender As Object, e As EventArgs) Handles SendButton.Click
        If LogGrid.SelectedRows.Count = 1 Then
            Cursor.Current = Cursors.WaitCursor
            Try
                Using client As Net.WebClient = New Net.WebClient()
                    client.Encoding = System.Text.Encoding.UTF8
                    ' The licence id and the user's name and email travel as query string values
                    ' on the upload request.
                    client.Headers.Add("Content-Type", "binary/octet-stream")
                    Dim q As New Specialized.NameValueCollection
                    q.Add("licence", CStr(Licencing.Licence.getLicence().id))
                    q.Add("name", Licencing.Licence.getUser().name)
                    q.Add("email", Licencing.Licence.getUser().emailAddress)
                    client.QueryString = q
                    Dim result As Byte() = client.UploadFile("https://cp.vendor.example/advantage/advantage/apps/API/upload_log.php", CStr(LogGrid.SelectedRows(0).Cells(1).Value))
                    Dim sb = New System.Text.StringBuilder()
                    For Each b As Byte In result
                        sb.Append(Chr(b))
                    Next
                End Using
                ' The cursor is reset on both the success path and the failure path.
                Cursor.Current = Cursors.Arrow

                MessageBox.Show("The log file has been uploaded", "Log File Uploaded", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                Cursor.Current = Cursors.Arrow

                Dim msg As String = ex.Message
                ' The exception message is appended directly after the fixed text.
                MessageBox.Show("Unable to upload the log file." & msg, "Error Uploading Log File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
    End Sub

End Class
