' Startup maintenance helpers: one opens the data cache maintenance dialog, and two others delete
' per-company files for each licensed company index and then start a service named by a resource
' string. RunLicenceChecks stops that service first and may also launch a remote admin tool.
' CleanCompanyFiles gates on FileDeployer.CheckLicence and deletes a file with a different suffix
' for each company. The failures these routines detect are reported through message boxes.
Imports Microsoft.Win32

Module StartupTasks

    Friend Sub ShowDataCacheMaintenance()

        ' The form is shown modally, so this returns only after the user closes it.
        With New HubManager.FrmDataCacheMaintenance

            .ShowDialog()

        End With

    End Sub

    ''' <summary>
    ''' Nothing else runs if the service cannot be stopped or no licence is returned. Otherwise the
    ''' cached company files are deleted first, then the admin tool is launched and the service is
    ''' started.
    ''' </summary>
    Friend Sub RunLicenceChecks()

        Dim i As Integer = 0

        If CommonHelpers.TryStopService(ResourceStrings.GetString(-96007828)) = False Then

            MessageBox.Show(ResourceStrings.GetString(-96007863), ResourceStrings.GetString(-96007736), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Else

            If AdvantageCommonCode.Licencing.Licence.getLicence() Is Nothing Then

                MessageBox.Show(ResourceStrings.GetString(-96007766), ResourceStrings.GetString(-96006236), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            Else

                'only do this for companies that are licensed
                For i = 0 To AdvantageCommonCode.Licencing.Licence.getLicence().companies - 1

                    ' File names are built from a settings value plus the zero-based company
                    ' index. A licence for 3 companies checks indexes 0, 1 and 2, and a count of
                    ' zero skips the loop entirely.
                    Dim companiesFileName As String = (AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96007793)) + ResourceStrings.GetString(-96008086) + CStr(i) + ResourceStrings.GetString(-96008110))

                    If System.IO.File.Exists(companiesFileName) Then

                        Dim error_message As String = Nothing

                        Try

                            System.IO.File.Delete(companiesFileName)

                        Catch ex As Exception

                            error_message = ResourceStrings.GetString(-96008125) + ex.Message

                        End Try

                        ' Existence is checked again rather than relying on the catch, so the
                        ' message appears whenever the file survives. When Delete did not throw,
                        ' error_message stays Nothing and adds no text to the message.
                        If System.IO.File.Exists(companiesFileName) = True Then

                            MessageBox.Show(ResourceStrings.GetString(-96008189) + companiesFileName + ResourceStrings.GetString(-96007953) + error_message, ResourceStrings.GetString(-96008059), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                        End If

                    End If

                Next

                ' The admin tool is launched only when the licence permits the RemoteAdmin
                ' operation. The service start below runs either way.
                If (AdvantageCommonCode.Licencing.Licence.getLicence().isOperationLicensed(AdvantageCommonCode.Licencing.Operation.getOperationById(AdvantageCommonCode.Licencing.OperationId.RemoteAdmin))) Then

                    Try

                        ' The install location is read from the 32-bit registry view of
                        ' LocalMachine. The executable path and the argument string are assembled
                        ' from resource text and three settings values.
                        Dim InstallLocation As String = CommonHelpers.ReadRegistryValue(RegistryHive.LocalMachine, RegistryView.Registry32, ResourceStrings.GetString(-96007317), ResourceStrings.GetString(-96007389))
                        Dim RemoteAdmin As String = ResourceStrings.GetString(-96007406) + InstallLocation + ResourceStrings.GetString(-96007398)
                        Dim StartInfo As String = ResourceStrings.GetString(-96007180) + AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96007198)) + ResourceStrings.GetString(-96007212) + AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96007229)) + ResourceStrings.GetString(-96007245) + AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96007259)) + ResourceStrings.GetString(-96007267)

                        Process.Start(RemoteAdmin, StartInfo)

                    Catch ex As Exception

                        ' Any failure in the registry lookup or the launch is shown with the full
                        ' exception text and does not prevent the service start.
                        MessageBox.Show(ResourceStrings.GetString(-96007556) + ex.ToString, ResourceStrings.GetString(-96007517), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    End Try

                End If

                CommonHelpers.StartService(ResourceStrings.GetString(-96007828))

            End If

        End If

    End Sub

    Friend Sub CleanCompanyFiles()

        Try

            ' A RecoverableException from the licence check exits at once, leaving the files
            ' untouched and the service not started. Other exceptions propagate to the caller.
            FileDeployer.CheckLicence()

        Catch recoverable_exception As AdvantageCommonCode.RecoverableException

            Exit Sub

        End Try

        Dim i As Integer

        ' This is the same per-company loop as in RunLicenceChecks, but with a different file
        ' suffix. Unlike that routine, no service stop is attempted before deleting.
        For i = 0 To AdvantageCommonCode.Licencing.Licence.getLicence().companies - 1

            Dim DataCacheFilePath As String = (AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-96007793)) + ResourceStrings.GetString(-96008086) + CStr(i) + ResourceStrings.GetString(-96007542))

            If System.IO.File.Exists(DataCacheFilePath) = True Then

                Dim error_message As String = Nothing

                Try

                    System.IO.File.Delete(DataCacheFilePath)

                Catch ex As Exception

                    error_message = ResourceStrings.GetString(-96008125) + ex.Message

                End Try

                ' As in RunLicenceChecks, it is the file's survival, not the catch, that triggers
                ' the message.
                If System.IO.File.Exists(DataCacheFilePath) = True Then

                    MessageBox.Show(ResourceStrings.GetString(-96008840) + DataCacheFilePath + ResourceStrings.GetString(-96007953) + error_message, ResourceStrings.GetString(-96008885), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            End If

        Next

        ' This is reached whenever the licence check passed, regardless of any delete failures
        ' above.
        CommonHelpers.StartService(ResourceStrings.GetString(-96007828))

    End Sub

End Module
