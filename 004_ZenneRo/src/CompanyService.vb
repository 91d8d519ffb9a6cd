' Starts one company's server services on a background thread. The thread loads settings and data,
' checks the licence and the company limit, and may wait for earlier companies. It then starts
' background services, messaging and email sending, and Shutdown stops them again. The shared
' _activeInstance is the instance through which companies record entries and check readiness
' through Globals.Logger. _runningCompanies lets company 0 pass settings changes to each
' registered instance. bNewInstance is set only once startup passes the licence checks, and
' Shutdown and HandleMessage act only when it is set.
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing

Public Class CompanyService
    Inherits MarshalByRefObject

    Private WithEvents eventLog1 As EventLog
    Private bNewInstance As Boolean = False

#Region "Events"
#Region "Members"
#Region "Methods"
    Public Overrides Function InitializeLifetimeService() As Object
        'Setting the lease time to null means this object will last forever.
        'What it actually means is that these objects are tied to the lifetime of the appdomain.
        Return Nothing
    End Function

    ''' <summary>
    ''' The company is stored in the shared Globals before the thread starts, so StartUpThread and
    ''' everything it calls read this company. The call returns at once and startup carries on
    ''' asynchronously.
    ''' </summary>
    Friend Sub RunForCompany(ByVal cmp As Company)
        Globals.CurrentCompany = cmp

        Dim thread As New Threading.Thread(AddressOf StartUpThread)
        thread.Start()
    End Sub
    Private Sub NewCompanyThread()
        ' Startup waits only when the licence allows operation 96 and the company id is 5 or more.
        ' Otherwise it falls straight through.
        If (Licence.getLicence() IsNot Nothing AndAlso Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(96, OperationId)))) AndAlso Globals.CurrentCompany.GetId() >= 5 Then
            'Checking all prior are running or not if not running waiting  Indefinitely in here. 

            Dim blnSuccess As Boolean = False

            Do
                blnSuccess = True

                ' Each company waits on the whole block of five ids before its own block. For id
                ' 7, endPoint = (7\5)*5 = 5 and ids 0 to 4 are checked. For id 10 or 12, ids 5 to
                ' 9 are checked.
                Dim endPoint As Integer = (Globals.CurrentCompany.GetId() \ 5) * 5
                Dim startPoint As Integer = endPoint - 5
                For i As Integer = startPoint To endPoint - 1

                    ' The first id that is not ready ends the scan. The whole block is then
                    ' checked again after the sleep, with no timeout.
                    If Not _activeInstance.IsCompanyReady(i) Then
                        blnSuccess = False
                        Exit For
                    End If
                Next

                If Not blnSuccess Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Waiting for earlier service running status. Id Given was:" & Globals.CurrentCompany.GetId(), 5004, 0, 0)
                    ' The wait is one minute between checks.
                    Threading.Thread.Sleep(60000)
                End If
            Loop Until blnSuccess = True

        End If

    End Sub
    ''' <summary>
    ''' The instance is kept in a shared field, so every instance in the appdomain reaches it. The
    ''' PDF handler is also given it.
    ''' </summary>
    Friend Sub SetActiveInstance(ByRef pcompanyService As CompanyService)
        _activeInstance = pcompanyService

        ServerPdfHandler.SetCompanyService(pcompanyService)
    End Sub
    ''' <summary>
    ''' Duplicates are not checked, so an instance registered twice gets each broadcast twice.
    ''' </summary>
    Friend Sub RegisterInstance(ByRef pcompanyService As CompanyService)

        If _runningCompanies Is Nothing Then
            _runningCompanies = New List(Of CompanyService)
        End If

        _runningCompanies.Add(pcompanyService)

    End Sub
    Private Sub StartUpThread()
        Try
            SettingsBootstrap.InitializeSettings(Globals.CurrentCompany.GetId())

            CreateEventSource()

            ' These stay Nothing while data is prepared and loaded, until the licence read below
            ' sets them.
            JsonSettings.CurrentLicence = Nothing
            JsonSettings.CurrentUser = Nothing

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54280057), 51003, 0, 0)
            DataSetup.PrepareData()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54279977), 51004, 0, 0)
            DataSetup.LoadData()

            'We need to know what the company is licenced for - just a quick check as we start up.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54272230), 51009, 0, 0)
            Dim licenceKey As String = Settings.getGlobalParameter(StringTable.GetString(-54272155))
            ' Only an empty string or four asterisks is logged, never the key itself.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Licence Key value Is: " & If(String.IsNullOrEmpty(licenceKey), "", "****"), 0, 0, 0)

            Licence.setupLicence(CipherHelper.DecryptString(licenceKey, False, True), StringTable.GetString(-54272079), False, Nothing, False)
            If Licence.getLicence() Is Nothing Then
                'No licence
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54272086), 0, 0, 0)
            Else
                If Licence.getLicence().company = "Example Dev Team" Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54272007), 0, 0, 0)
                End If
            End If

            JsonSettings.CurrentLicence = Licence.getLicence()
            JsonSettings.CurrentUser = Licence.getUser()
            'Now check if this licence is active.
            If JsonSettings.CurrentLicence Is Nothing OrElse JsonSettings.CurrentUser Is Nothing OrElse JsonSettings.CurrentLicence.expiryDate < New Date(Now.Year, Now.Month, Now.Day) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54272453), 51010, 0, 0)
                Exit Sub
            Else
                ' A licence with id 1 runs only on a machine named DEMO-SERVER. Any exception here
                ' is swallowed and startup continues.
                If JsonSettings.CurrentLicence.id = 1 Then
                    Try
                        If Environment.MachineName <> "DEMO-SERVER" Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54272414), 51016, 0, 0)
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try
                End If

                ' Company ids count from 0, so a licence for 3 companies allows ids 0, 1 and 2. Id
                ' 3 gives 3 <= 3 and stops here.
                If JsonSettings.CurrentLicence.companies <= Globals.CurrentCompany.GetId() Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54272372), 51015, 0, 0)


                    ' A company over the limit still records an entry through the active instance
                    ' when operation 96 is licensed. It starts no services and leaves bNewInstance
                    ' False.
                    If Globals.CurrentCompany.GetId() > 0 Then
                        If Licence.getLicence() IsNot Nothing AndAlso Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(96, OperationId))) Then
                            _activeInstance.AddCompanyEntry(Globals.CurrentCompany.GetId())
                        End If
                    End If

                    Exit Sub
                End If

                'Check all prior services are running or not
                NewCompanyThread()

            End If
            ' This is set only after every licence check has passed. A later failure still leaves
            ' it True, so Shutdown will try to stop whatever did start.
            bNewInstance = True
            'Only run the code if we know this instance is licenced to run.
            JsonSettings.commonCodeLibrary = New AdvantageCommonCodeLibrary("UserCode")

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54272732), 51002, 0, 0)
            StartupCoordinator.Initialize()
            Notifications.NoOp(0)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54272663), 51005, 0, 0)
            ' Licence tasks are applied before the background services start.
            BackgroundServiceManagement.ApplyLicenceTasks(0)
            BackgroundServiceManagement.StartServices(0)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54272591), 51006, 0, 0)
            ' The listening value is a numeric setting whose key carries a per-company suffix.
            ServerMessaging.StartListening(Settings.getNumericValue(StringTable.GetString(-54309301) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())))

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54272639), 51007, 0, 0)
            EmailDispatcher.StartSending(0)
        Catch ex As Exception
            ' Any startup failure is logged with the full exception and ends the thread. Nothing
            ' is retried.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54272562) & ex.ToString, 51008, 0, 0)


        End Try
    End Sub
    ''' <summary>
    ''' Each company gets its own event source and log, named by appending the company id. The
    ''' EventLog is then handed to JsonSettings with canGenerateLogs turned off.
    ''' </summary>
    Private Sub CreateEventSource()
        eventLog1 = New System.Diagnostics.EventLog
        CType(eventLog1, System.ComponentModel.ISupportInitialize).BeginInit()

        eventLog1.Log = StringTable.GetString(-54273016)
        CType(eventLog1, System.ComponentModel.ISupportInitialize).EndInit()

        ' Create the source, if it does not already exist.
        If Not System.Diagnostics.EventLog.SourceExists(StringTable.GetString(-54272902) & Globals.CurrentCompany.GetId()) Then
            System.Diagnostics.EventLog.CreateEventSource(StringTable.GetString(-54272902) & Globals.CurrentCompany.GetId(), StringTable.GetString(-54272921) & Globals.CurrentCompany.GetId())
        End If

        eventLog1.Source = StringTable.GetString(-54272902) & Globals.CurrentCompany.GetId()
        eventLog1.Log = StringTable.GetString(-54272921) & Globals.CurrentCompany.GetId()

        JsonSettings.setEventLog(eventLog1)
        JsonSettings.canGenerateLogs = False


    End Sub
    Friend Sub Shutdown()
        ' Busy is set even when startup never passed the licence checks.
        Globals.Busy = True
        ' Each stop step has its own Try, so a failure in one still lets the next run. The order
        ' is services, then coordinator, then messaging.
        If bNewInstance Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54272942), 51011, 0, 0)

            Try
                BackgroundServiceManagement.StopServices()

            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54272866) & ex.ToString, 51019, 0, 0)
            End Try

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54272810), 51012, 0, 0)
            Try
                StartupCoordinator.GetInstance().Shutdown()
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54273249) & ex.ToString, 51017, 0, 0)
            End Try

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54273193), 51013, 0, 0)
            Try
                ServerMessaging.StopListening()
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54273128) & ex.ToString, 51018, 0, 0)
            End Try


        End If


        ' This final log is always written, whether or not anything was started.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54273060), 51014, 0, 0)
    End Sub
    Friend Function RenderPdf(HTML As String, methodStorage As String, title As String, pdfSettings As PdfSettings, ByVal companyId As Integer) As Byte()
        Return ServerPdfHandler.ConvertHtmlToPdf(HTML, methodStorage, title, pdfSettings, companyId)
    End Function
    ''' <summary>
    ''' The broadcast happens only when the current company is 0. Each registered instance ignores
    ''' the message unless its own startup completed.
    ''' </summary>
    Friend Shared Sub BroadcastMessage(sChange As String)
        If Globals.CurrentCompany.GetId() = 0 AndAlso _runningCompanies IsNot Nothing Then
            For Each runningCompany As CompanyService In _runningCompanies
                runningCompany.HandleMessage(sChange)
            Next
        End If
    End Sub
    Friend Sub HandleMessage(sChange As String)
        If bNewInstance Then
            ContextCleanup.SyncSettingsChange(sChange)
        End If
    End Sub
    Friend Shared Sub ProcessPending()
        ' This runs when there is no licence at all, or when operation 96 is licensed. Only a
        ' licence without that operation skips it.
        If Licence.getLicence() Is Nothing OrElse Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(96, OperationId))) Then
            ' Company 0 logs itself in and starts the portal. Any other company is scheduled
            ' through the active instance.
            If Globals.CurrentCompany.GetId() = 0 Then
                Globals.Logger.PortalLogin(Globals.CurrentCompany.GetId())
                Globals.Logger.PortalStart()
            Else
                _activeInstance.ScheduleCompany(Globals.CurrentCompany.GetId())
            End If
        End If
    End Sub
    Friend Sub ScheduleCompany(companyId As Integer)
        AddCompanyEntry(companyId)
        Globals.Logger.PortalLoad()
    End Sub
    Friend Sub AddCompanyEntry(companyId As Integer)
        If canAccessWebTables() Then
            Globals.Logger.PortalLogin(companyId)
        End If
    End Sub
    ''' <summary>
    ''' It returns False when the logger never appears, which keeps NewCompanyThread waiting.
    ''' </summary>
    Friend Function IsCompanyReady(companyId As Integer) As Boolean
        If Not canAccessWebTables() Then
            Return False
        Else
            Return Globals.Logger.IsCompanyRunning(companyId)
        End If
    End Function
    ''' <summary>
    ''' This returns True as soon as the logger exists, with no sleep if it already does. Otherwise
    ''' it polls every 5 s and gives up after the 11th sleep, about 55 s.
    ''' </summary>
    Private Function canAccessWebTables() As Boolean
        Dim counter As Integer = 0
        Do While Globals.Logger Is Nothing
            Threading.Thread.Sleep(5000)
            counter += 1
            If counter > 10 Then
                Return False
            End If
        Loop

        Return True
    End Function
#End Region
#End Region
#Region "Instance"
#Region "Members"
    Friend Shared _activeInstance As CompanyService = Nothing
    Shared _runningCompanies As List(Of CompanyService) = Nothing
#End Region
#End Region
#End Region
End Class
