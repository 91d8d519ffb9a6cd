Imports System.IO

''' <summary>
''' Moves files that match a search pattern from one folder to another while a service is stopped.
''' Each entry point first runs CheckLicence, which stops the service and checks that a licence
''' exists. If either step fails, CheckLicence warns the user and throws RecoverableException; the
''' entry points catch it and return, so nothing is moved and the service is not restarted.
''' Otherwise MoveFiles copies and then deletes each file, and the service is started again. The two
''' entry points differ only in the search pattern they pass.
''' </summary>
Friend NotInheritable Class FileDeployer

    ' Check that the service could be stopped and a licence is present
    Friend Shared Sub CheckLicence()
        If Not CommonHelpers.TryStopService(ResourceStrings.GetString(-96007828)) Then
            MessageBox.Show(ResourceStrings.GetString(-96007863), ResourceStrings.GetString(-96007736), _
             MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Throw New AdvantageCommonCode.RecoverableException()
        End If
        ' This check runs only after the service stop has succeeded, so if no licence is found the
        ' service stays stopped, because both callers return without restarting it.
        If AdvantageCommonCode.Licencing.Licence.getLicence() Is Nothing Then
            MessageBox.Show(ResourceStrings.GetString(-96007766), ResourceStrings.GetString(-96006236), _
             MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Throw New AdvantageCommonCode.RecoverableException()
        End If
    End Sub

    Friend Shared Sub TransferFiles(ByVal sourcePath As String, ByVal targetPath As String)
        Try
            CheckLicence()
        Catch ex As AdvantageCommonCode.RecoverableException
            Return
        End Try
        MoveFiles(sourcePath, targetPath, ResourceStrings.GetString(-96029823), True)
        CommonHelpers.StartService(ResourceStrings.GetString(-96007828))
    End Sub

    Friend Shared Sub TransferFilesAlternate(ByVal sourcePath As String, ByVal targetPath As String)
        Try
            CheckLicence()
        Catch ex As AdvantageCommonCode.RecoverableException
            Return
        End Try
        MoveFiles(sourcePath, targetPath, ResourceStrings.GetString(-96029810), True)
        CommonHelpers.StartService(ResourceStrings.GetString(-96007828))
    End Sub

    ' Copy each matching file to the target folder, then delete the original
    Private Shared Sub MoveFiles(ByVal sourcePath As String, ByVal targetPath As String, _
     ByVal searchPattern As String, ByVal overwrite As Boolean)
        Dim file As FileInfo
        Dim targetDir As DirectoryInfo
        Dim files As List(Of FileInfo)
        Dim sourceDir As New DirectoryInfo(sourcePath)
        targetDir = New DirectoryInfo(targetPath)
        files = New List(Of FileInfo)
        ' The file list is taken before the target folder is created. GetFiles throws if the
        ' source folder is missing, and that exception is not caught here.
        files.AddRange(sourceDir.GetFiles(searchPattern))
        If Not targetDir.Exists Then
            targetDir.Create()
        End If
        For Each file In files
            Try
                ' The copy, with overwrite, comes before the delete, so a failed copy leaves the
                ' source file untouched and the loop moves on to the next file.
                file.CopyTo(targetDir.FullName & ResourceStrings.GetString(-96008086) & file.Name, overwrite)
                Try
                    ' If only the delete fails, the file is left in both folders and the user is
                    ' told.
                    file.Delete()
                Catch deleteEx As System.Exception
                    MessageBox.Show(ResourceStrings.GetString(-96030088) & file.Name & _
                     ResourceStrings.GetString(-96030170) & deleteEx.Message, _
                     ResourceStrings.GetString(-96030208), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try
            Catch copyEx As System.Exception
                MessageBox.Show(ResourceStrings.GetString(-96029957) & file.Name & _
                 ResourceStrings.GetString(-96030170) & copyEx.Message, _
                 ResourceStrings.GetString(-96029994), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        Next
    End Sub

End Class
