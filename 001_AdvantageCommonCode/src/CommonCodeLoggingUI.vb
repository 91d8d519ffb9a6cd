' Keeps a most-recent-first list of registered log file paths, capped at ten entries, and saves it
' as JSON through Settings whenever it changes. setupRegisteredLogFileList rebuilds the list from
' a stored JSON array. registerLogFile and unregisterLogFile edit the list, then call
' serializeLogFileList before saving.
Imports System.Data.OleDb
Imports CsvHelper
Imports System.Reflection
Imports System.Data.SqlClient
Imports SQLighter

Public Module CommonCodeLoggingUI
    Public logFiles As New List(Of String)

    Public Sub registerLogFile(logFilePath As String)
        If Not CommonCodeLoggingUI.logFiles.Contains(logFilePath) Then
            ' New paths go to the front, so the oldest sit at index 10 onward. For example,
            ' inserting an eleventh path removes the entry at index 10.
            CommonCodeLoggingUI.logFiles.Insert(0, logFilePath)
            Dim count As Integer = 0
            While CommonCodeLoggingUI.logFiles.Count > 10 And count < 1000
                CommonCodeLoggingUI.logFiles.RemoveAt(10)
                count += 1
            End While
            Settings.setGlobalParameter(AdvantageFramework.Resources.SettingsStrings.CommonCodeRegisteredLogFilesList, CommonCodeLoggingUI.serializeLogFileList())
            Settings.saveSettings()
        End If
    End Sub
    Public Sub unregisterLogFile(logFilePath)
        If CommonCodeLoggingUI.logFiles.Contains(logFilePath) Then
            CommonCodeLoggingUI.logFiles.Remove(logFilePath)
            Settings.setGlobalParameter(AdvantageFramework.Resources.SettingsStrings.CommonCodeRegisteredLogFilesList, CommonCodeLoggingUI.serializeLogFileList())
            Settings.saveSettings()
        End If
    End Sub

    Public Sub setupRegisteredLogFileList(logFileList As String)
        Dim array As Newtonsoft.Json.Linq.JArray = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(logFileList, DisplayDefaults.JsonSettings), Newtonsoft.Json.Linq.JArray)
        If array IsNot Nothing Then
            CommonCodeLoggingUI.logFiles = array.ToObject(Of List(Of String))()
        End If
        ' Keeps logFiles non-null so that later Contains and Insert calls do not fail.
        If CommonCodeLoggingUI.logFiles Is Nothing Then
            CommonCodeLoggingUI.logFiles = New List(Of String)
        End If
    End Sub

    Friend Function serializeLogFileList() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(CommonCodeLoggingUI.logFiles, DisplayDefaults.JsonSettings)
    End Function
End Module
