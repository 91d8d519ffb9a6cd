''' <summary>
''' Checks the library handle, then shows a new log form modally after refreshing its view. The form
''' is disposed once the dialog closes, or if refreshing or showing it throws.
''' </summary>
Friend Module LogViewerModule
  Dim log As FrmLogs = Nothing
  Friend Sub ShowLogs(ByRef library As AdvantageCommonCodeLibrary)

    If library Is Nothing OrElse Not library.isValid() Then
      Throw New FatalException(ResourceStrings.GetString(852984789))
    End If


    log = New FrmLogs
    Try
      log.RefreshLogView()
      log.ShowDialog()
    Finally
      log.Dispose()
    End Try
  End Sub

End Module
