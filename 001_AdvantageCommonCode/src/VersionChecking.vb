Imports System.Environment
Imports System.IO
Imports System.Net
Public Class VersionNotSupportedException
    Inherits RecoverableException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New()
        MyBase.New(String.Empty)
    End Sub

End Class

Public Module VersionChecking
    Private WithEvents downloader As FileDownloader

#Region "Autocheck"

    Public Sub autoCheckForUpdate(ByVal productShortName As String, ByVal productVersion As String, ByVal inMultiUserMode As Boolean)
        'if we're in multiuser mode then we aren't going to autodownload an update as we could be keeping multiple
        ' PCs in sync and with devs on multiple versions this would be a really bad idea!
        If getBooleanValue(AutoCheckForUpdates) = True And (inMultiUserMode = False) Then

            Dim lastTime As Int32 = getNumericValue(LastAutoCheckMonth)

            Dim lastYear As Int32 = getNumericValue(LastAutoCheckYear)

            If lastTime <> Now.Month Or lastYear <> Now.Year Then

                Try
                    'check for updates
                    With FetchLatestVersion(productShortName, productVersion, False, Nothing)
                        If (.updateAvailable = True) Then
                            ConfirmAndInstallUpdate(.theVersion, True, Licencing.Licence.getProductName(productShortName), Nothing, Nothing, True)
                        End If
                    End With

                    'save the time in the settings to prevent recheck  
                    setValue(LastAutoCheckMonth, Now.Month)
                    setValue(LastAutoCheckYear, Now.Year)
                    saveSettings()
                Catch ex As RecoverableException
                    'if the check fails just swallow the exception as the autocheck is merely a convenience
                End Try
            End If
        End If
    End Sub

#End Region

#Region "Git version checking"

    Friend NotInheritable Class UpdateCheckResult
        Public Property json As String = String.Empty
        Public Property theVersion As JsonManipulation.LatestVersion = New JsonManipulation.LatestVersion
        Public Property updateAvailable As Boolean = False
    End Class

    Friend Function FetchLatestVersion(ByVal productShortName As String, ByVal productVersion As String, ByVal displayErrors As Boolean, ByRef ui As FrmAbout) As UpdateCheckResult
        Dim rd As New UpdateCheckResult

        If displayErrors Then
            ui.LatestVersionLabel.ForeColor = Drawing.Color.Black
            ui.LatestVersionLabel.Text = GENERIC_SEARCHING_WAIT_MESSAGE

            'inform the user searching has commenced
            Cursor.Current = Cursors.WaitCursor
        End If

        Dim json As String = WebRequestHelper.SendEncodedQuery(JsonManipulation.SerializeProductRequest(productShortName))

        rd.theVersion = JsonManipulation.ParseLatestVersion(json)

        Dim remoteVersion As String = rd.theVersion.latestVersion

        'is there a newer version?
        If remoteVersion = String.Empty Then
            'no version found!
            Cursor.Current = Cursors.Arrow
            AppLogger.Log(AppLogger.LogLevel.TRACE, "Unable to obtain version check ", 0, 0, 0)
            AppLogger.Log(AppLogger.LogLevel.TRACE, "online.  Returned data: " & json, 0, 0, 0)

            If displayErrors Then
                'if this is an unthreaded call then display the unable to update message to the user.
                If json = SERVER_DOWN_OR_FIREWALLED Then
                    System.Windows.Forms.MessageBox.Show(SERVER_DOWN_OR_FIREWALLED_MESSAGE, VERSION_CHECK_ERROR_MESSAGE_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    System.Windows.Forms.MessageBox.Show(UNABLE_TO_CHECK_UPDATE, VERSION_CHECK_ERROR_MESSAGE_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                ui.LatestVersionLabel.Text = String.Empty
            End If

            'the call has failed so throw a recoverable error so the calling code, then this can skip the activation step if it's part of that.
            Throw New RecoverableException
        End If

        'do we want to update?
        If (productVersion <> remoteVersion) Then
            'a new version is available
            rd.updateAvailable = True
        End If

        If displayErrors Then
            Cursor.Current = Cursors.Arrow
            ui.LatestVersionLabel.Text = String.Empty
        End If

        Return rd
    End Function

    Friend Function ConfirmAndInstallUpdate(ByVal theVersion As JsonManipulation.LatestVersion, ByVal quietInstall As Boolean, ByVal productShortName As String, ByVal title As String, ByVal text As String, ByVal closeApp As Boolean) As Boolean
        'construct the title and text displayed to the user asking if they want to download the update.
        Dim autoCheckTitle As String = "An update for " & productShortName & " is available"
        If title IsNot Nothing Then
            autoCheckTitle = title
        End If

        Dim autoCheckText As String = "A new version of " & theVersion.latestVersion & " is available." & vbCrLf & vbCrLf & "Do you wish to download this update?"
        If text IsNot Nothing Then
            autoCheckText = text
        End If

        If System.Windows.Forms.MessageBox.Show(autoCheckText, autoCheckTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            Try
                Dim f As String = theVersion.filename.Replace(MANIFEST_VERSION_MARKER, theVersion.latestVersion)
                If Environment.Is64BitProcess Then
                    f = f.Replace(MANIFEST_ARCH_MARKER, BINARY_64_MARKER)
                Else
                    f = f.Replace(MANIFEST_ARCH_MARKER, BINARY_32_MARKER)
                End If
                downloadUpdate("https://updates.example/downloads/", f, quietInstall)

                If closeApp Then
                    'the download has been succesful, we need to exit the current application so we can install it
                    ' now we will exit the current code so the update can be installed.
                    Application.Exit()
                End If
            Catch e As RecoverableException
                'if there's a problem with the download then we shouldn't abort the login process, so swallow the exception and continue...
            End Try
            Return True
        End If

        'user doesn't want to perform the update now so just return false
        Return False
    End Function

    Private Sub downloadUpdate(ByVal theURL As String, ByVal filename As String, ByVal quietInstall As Boolean)
        Dim pd As FrmProgress = Nothing

        If quietInstall Then
            pd = New FrmProgress
            pd.GetProgressBar().Value = 0
            pd.Show()
        End If

        Dim fileSize As Int32
        Dim bufferSize As Int32 = 1024 * 1024
        Dim chunkSize As Int32

        Dim theCompleteURL As String = theURL & filename

        fileSize = getFileSize(theCompleteURL)

        If fileSize > bufferSize Then
            chunkSize = bufferSize
        ElseIf fileSize > 0 Then
            chunkSize = fileSize
        Else
            chunkSize = bufferSize
            If quietInstall Then
                pd.GetProgressBar().Style = ProgressBarStyle.Marquee
            End If
        End If

        Dim filename_ As String = getValue(SERVER_INSTALLER_DIRECTORY) & "\" & filename

        Try
            If Not isWithinDirectory(getValue(SERVER_INSTALLER_DIRECTORY), filename_) Then
                Throw New IOException(filename)
            End If

            Using myWebRequest As New WebClient()
                Using responseStream As Stream = myWebRequest.OpenRead(theCompleteURL)
                    Using reader As BinaryReader = New BinaryReader(responseStream)
                        Using outputFile As FileStream = New FileStream(filename_, FileMode.Create)
                            Using writer As BinaryWriter = New BinaryWriter(outputFile)
                                Dim totalBytesRead As Integer = 0
                                Dim bytesRead As Integer = 0

                                Do
                                    Dim data As Byte() = reader.ReadBytes(chunkSize)

                                    writer.Write(data)
                                    bytesRead = data.Length
                                    totalBytesRead += bytesRead

                                    If quietInstall AndAlso fileSize > 0 Then
                                        Dim percentageComplete As Int32 = (totalBytesRead / fileSize) * 100
                                        pd.UpdateProgress(percentageComplete) 'updates the fprogress bar
                                    End If

                                Loop While bytesRead > 0
                            End Using
                        End Using
                    End Using
                End Using
            End Using

            If quietInstall Then
                pd.HideProgress()
            End If

            MessageBox.Show(DOWNLOADED_UPDATE_SUCCESSFULLY, DOWNLOADED_UPDATE_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Process.Start(filename_)
        Catch e As Exception
            MessageBox.Show(UNABLE_TO_DOWNLOAD_UPDATE & e.Message, DOWNLOAD_UPDATE_ERROR_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New RecoverableException(DOWNLOAD_UPDATE_ERROR_TITLE)
        Finally
            If quietInstall Then
                'tidy up the progress bar
                pd.HideProgress()
                pd = Nothing
            End If
        End Try
    End Sub

    Private Function isWithinDirectory(ByVal baseDirectory As String, ByVal candidatePath As String) As Boolean
        Dim basePath As String = Path.GetFullPath(baseDirectory & "\")
        Dim fullPath As String = Path.GetFullPath(candidatePath)
        Return fullPath.Length > basePath.Length AndAlso fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function getFileSize(ByVal theCompleteURL As String) As Int32
        Dim downloadRequest As System.Net.WebRequest
        downloadRequest = System.Net.WebRequest.Create(theCompleteURL)
        downloadRequest.Method = "HEAD"
        Dim length As Int32 = -1

        ' Get length
        Try
            Using response As System.Net.WebResponse = downloadRequest.GetResponse()
                Int32.TryParse(response.Headers.Get("Content-Length"), length)
            End Using
        Catch ex As WebException
            'length unknown, the progress bar falls back to marquee
        End Try

        Return length
    End Function

#End Region

#Region "Fileupdate"

    Private Sub downloadUpdate(ByVal downloadSourceFullPath As String, ByVal quietInstall As Boolean)
        downloader = New FileDownloader(False)

        downloader.Files.Clear()
        downloader.LocalDirectory = getValue(SERVER_INSTALLER_DIRECTORY)
        downloader.Files.Add(New FileDownloader.FileInfo(downloadSourceFullPath))
        downloader.SupportsProgress = quietInstall

        downloader.Start()
    End Sub

    Private Sub downloader_ProgressChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.ProgressChanged
    End Sub

    Private Sub downloader_Completed(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.Completed
        MessageBox.Show(DOWNLOADED_UPDATE_SUCCESSFULLY, DOWNLOADED_UPDATE_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Process.Start(getValue(SERVER_INSTALLER_DIRECTORY) & "\" & downloader.Files(0).Name)
        Application.Exit()
    End Sub

#End Region

End Module
