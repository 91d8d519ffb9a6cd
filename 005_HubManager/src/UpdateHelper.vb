Imports AdvantageCommonCode
Imports HubManager.Constants

Module UpdateHelper

  ''' <summary>
  ''' Because this field is WithEvents, assigning a new downloader detaches the handlers below from
  ''' the previous instance and attaches them to the new one.
  ''' </summary>
  Private WithEvents _downloader As FileDownloader

#Region " Public Methods "

  ''' <summary>
  ''' When the user cancels the prompt showing dataPath and userName, returns False before touching
  ''' the connection. Otherwise initialises the accounts and returns True only when that call
  ''' completes without an exception.
  ''' </summary>
  Friend Function ConfirmAndImport(ByVal kind As ConnectionType,
                                   ByVal dataPath As String,
                                   ByVal userName As String,
                                   ByVal password As String) As Boolean

    If MessageBox.Show(ResourceStrings.GetString(-96066990) & dataPath & ResourceStrings.GetString(-96066820) & userName & ResourceStrings.GetString(-96066834), ResourceStrings.GetString(-95957639), MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk) = DialogResult.Cancel Then
      Return False
    End If

    Try
      SageConnection.InitialiseAccounts(kind, dataPath, userName, password, False, 0, 0, False)
      MessageBox.Show(ResourceStrings.GetString(-96066941), ResourceStrings.GetString(-96060073), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    Catch ex As DetailedRecoverableException
      ' A failure that carries detail offers a download built from that detail instead of showing
      ' an error text.
      ShowDownloadPrompt(ex.Detail)
      Return False
    Catch ex As RecoverableException
      Cursor.Current = Cursors.Arrow
      ' An empty message suppresses the dialog, so the method returns False silently.
      If ex.Message <> String.Empty Then
        MessageBox.Show(ex.Message, ResourceStrings.GetString(-96060108), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      End If
      Return False
    Catch ex As Exception
      Cursor.Current = Cursors.Arrow
      MessageBox.Show(ResourceStrings.GetString(-96060160) & ex.GetType().Name & ResourceStrings.GetString(-96059915) & ex.Message, ResourceStrings.GetString(-96060108), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Return False
    Finally
      ' Runs after success and after every caught failure, restoring the cursor and resetting the
      ' connection, but not after the early cancel return above.
      Cursor.Current = Cursors.Arrow
      SageConnection.ResetConnection(False, True, False)
    End Try

    Return True

  End Function

  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Guides the user through the use of SDO and, if successful, performs 
  ''' their immediate activation.
  ''' </summary>
  ''' <returns>Boolean (true or false) indicating if Activation was
  ''' successfully completed or not.</returns>
  ''' -----------------------------------------------------------------------
  Friend Function ShowRegistrationDialog() As Boolean

    Dim oFrmRegisterSDO As FrmRegisterSdo

    oFrmRegisterSDO = New FrmRegisterSdo

    ' The form icon is replaced for only one licensed product code.
    If AppState.LicensedProductCode = "SDO" Then
      oFrmRegisterSDO.Icon = ImageResources.GetAppIcon()
    End If

    oFrmRegisterSDO.ShowDialog()

    ' The dialog's result is ignored; the return value comes only from the engine's Activate call.
    Return SageConnection.GetAccountsEngine().Activate()

  End Function

  ''' <summary>
  ''' Returns whether at least one record qualifies, not a count. Members are reached through late
  ''' binding with CallByName and Object calls, using names from resource strings. A record
  ''' qualifies when one field equals 0 and another field differs from a stored setting value.
  ''' </summary>
  Friend Function CountCheckedItems() As Boolean

    Dim nFoundCount As Integer = 0

    Dim objAppEnum As Object

    objAppEnum = CallByName(SageConnection.GetSessionHandle(False, False), ResourceStrings.GetString(-96059706), CallType.Get, ResourceStrings.GetString(-96059727))

    CallByName(objAppEnum, ResourceStrings.GetString(-96059743), CallType.Method, 0)
    ' Visits records by position from 1 to RecordCount; an empty set gives False.
    For nCount As Integer = 1 To objAppEnum.RecordCount
      objAppEnum.GoToRecord(nCount)

      If objAppEnum.fields.fieldbyname(ResourceStrings.GetString(-96059761)).value = 0 AndAlso _
      Not objAppEnum.fields.fieldbyname(ResourceStrings.GetString(-96061088)).value = Settings.getValue(ResourceStrings.GetString(-96073883)) Then
        nFoundCount += 1
      End If
    Next

    objAppEnum.Dispose()
    objAppEnum = Nothing

    Return nFoundCount > 0

  End Function

  Friend Function AddPrefix(ByVal value As String) As String
    Return ResourceStrings.GetString(-96061091) & value
  End Function

#End Region

#Region " Private Methods "

  Private Sub ShowDownloadPrompt(ByVal detail As String)

    ' Yes starts a download, without progress reporting, from an address built around detail; No
    ' shows a message instead.
    If MessageBox.Show(ResourceStrings.GetString(-96059946), ResourceStrings.GetString(-96060373), MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk) = DialogResult.Yes Then
      StartDownload(ResourceStrings.GetString(-96060172) & detail & ResourceStrings.GetString(-96060255), False)
      Return
    End If

    MessageBox.Show(ResourceStrings.GetString(-96060243), ResourceStrings.GetString(-96059443), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

  End Sub

  Private Sub StartDownload(ByVal url As String, ByVal supportsProgress As Boolean)

    ' Each call replaces the downloader, clears its file list and queues a single file for the
    ' directory named by a setting, then starts it.
    _downloader = New FileDownloader(False)
    _downloader.Files.Clear()
    _downloader.LocalDirectory = Settings.getValue(ResourceStrings.GetString(-95973415))
    _downloader.Files.Add(New FileDownloader.FileInfo(url))
    _downloader.SupportsProgress = supportsProgress
    _downloader.Start()

  End Sub

  Private Sub Downloader_ProgressChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _downloader.ProgressChanged
  End Sub

  Private Sub Downloader_Completed(ByVal sender As Object, ByVal e As EventArgs) Handles _downloader.Completed

    MessageBox.Show(ResourceStrings.GetString(-96059494), ResourceStrings.GetString(-96059890), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    ' Opens the downloaded file by joining the directory setting that StartDownload used, a
    ' resource string and the first queued file's name.
    Process.Start(Settings.getValue(ResourceStrings.GetString(-95973415)) & ResourceStrings.GetString(-96008086) & _downloader.Files(0).Name)

  End Sub

#End Region

End Module
