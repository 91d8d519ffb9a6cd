Friend Module LogViewerModule
  Dim log As FrmLogs = Nothing
  Friend Sub ShowLogs(ByRef library As AdvantageCommonCodeLibrary)

    If library Is Nothing OrElse Not library.isValid() Then
      Throw New FatalException(ResourceStrings.GetString(852984789))
    End If


    log = New FrmLogs
    log.RefreshLogView()
    log.ShowDialog()
  End Sub

End Module
