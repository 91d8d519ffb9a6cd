' Starts the application base: names the main thread, loads settings, sets up and checks the
' licence, then builds one CompanyService per active company, each in its own AppDomain.
' Initialize runs this sequence and fills the module-level CompanyServices list, which Shutdown
' later walks. Company 0 is the anchor: every other company's service is linked to it, so it has
' to load first, and the ascending id order of LoadCompanies gives that.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Threading
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports Ionic.Zip
Imports System.Reflection


Module CompanyServiceLoader

    ''' <summary>
    ''' Stays Nothing until LoadCompanyServices runs, then holds only the services that loaded
    ''' without error, in ascending company id order.
    ''' </summary>
    Private CompanyServices As List(Of CompanyService) = Nothing

    Friend Sub Initialize()
        'Send Debug Event - Code Name Event Id 5000
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Starting Base Code", 5000, 5, 0)

        ' Only an unnamed thread gets renamed; a thread that already has a name keeps it, and only
        ' a warning is logged.
        If Thread.CurrentThread.Name = vbNullString Then
            Thread.CurrentThread.Name = "Main Thread Application Base Code"
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Changing Thread Name from  " & Thread.CurrentThread.Name & " to Main Thread Application Base Code", 0, 0, 0)
        End If

        SettingsBootstrap.InitializeSettings(0)

        Licence.setupLicence(CipherHelper.DecryptString(Settings.getGlobalParameter("LicencingServer"), False, True), StringTable.GetString(-54272079), False, Nothing, False)

        ' Any failure of the download is swallowed, so startup always goes on to checkLicence.
        Try
            Licence.downloadLatestLicence(Licence.getUser().emailAddress, Licence.getUser().password, Nothing, StringTable.GetString(-54272079), True, True)
        Catch
        End Try

        'Check Licence
        Licence.checkLicence(Nothing, StringTable.GetString(-54272079))

        'Update Licence Server information
        Licence.updateServerNameOnLicence(StringTable.GetString(-54272079))

        'Load Companies
        LoadCompanyServices()

        'Send Debug Event - Code Name Event Id 5001
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Base Code Successful", 5001, 5, 0)
    End Sub


    Private Sub LoadCompanyServices()
        MoveDataSources()

        Dim Companies = LoadCompanies()
        CompanyServices = New List(Of CompanyService)
        Dim previousCompany As CompanyService = Nothing

        ' Company 0, when active, comes first and becomes previousCompany for every later company.
        ' Example: with active ids 0, 3 and 7, both 3 and 7 are linked to company 0's service. If
        ' company 0 is inactive or fails to load, previousCompany stays Nothing and both 3 and 7
        ' are rejected.
        For Each c In Companies
            Dim companyservice As CompanyService = LoadCompanyService(c, previousCompany)

            If companyservice IsNot Nothing Then
                CompanyServices.Add(companyservice)
            End If

            If c.GetId() = 0 Then previousCompany = companyservice
        Next

    End Sub

    Private Sub MoveDataSources()

        ' Each rename happens only while the new name is still free, so an existing target is
        ' never overwritten. File names are appended to programDataPath with no separator added.
        If File.Exists(JsonSettings.programDataPath + "DebugLog.db") And Not File.Exists(JsonSettings.programDataPath + "EventLogData.db") Then
            File.Move(JsonSettings.programDataPath + "DebugLog.db", JsonSettings.programDataPath + "EventLogData.db")
        End If

        If File.Exists(JsonSettings.programDataPath + "HistoryData.db") And Not File.Exists(JsonSettings.programDataPath + "licence.db") Then
            File.Move(JsonSettings.programDataPath + "HistoryData.db", JsonSettings.programDataPath + "licence.db")
        End If
    End Sub

    Private Function LoadCompanyService(c As Company, ByRef previousCompany As CompanyService) As CompanyService
        Dim companyDomain As AppDomain = Nothing


        Try
            'Send Debug Event - Starting Sub Program Event Id 5005
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.None, "Loading Company app Domain for: " & c.GetId(), 5005, 0, 0)
            ' Each company gets its own AppDomain with the current domain's evidence, base
            ' directory and search path, so the same assemblies resolve inside it.
            companyDomain = AppDomain.CreateDomain("Company " & c.GetId(), AppDomain.CurrentDomain.Evidence, AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.RelativeSearchPath, False)
            'Send Debug Event - Starting Sub Program Event Id 5006
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.None, "Loading Company Program for: " & c.GetId(), 5006, 0, 0)
            Dim service = CType(companyDomain.CreateInstanceAndUnwrap(GetType(CompanyService).Assembly.FullName, GetType(CompanyService).FullName), CompanyService)

            ' Any company other than 0 is linked both ways to company 0's service before it runs:
            ' first it is given previousCompany, then it is registered with it. Without company 0,
            ' the new domain is unloaded and Nothing is returned.
            If c.GetId() <> 0 Then
                If previousCompany Is Nothing Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Company0 not loaded!: ", 5007, 0, 0)
                    AppDomain.Unload(companyDomain)
                    Return Nothing
                End If
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.None, "Running Process 1: " & c.GetId(), 5008, 0, 0)
                service.SetActiveInstance(previousCompany)

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.None, "Finishing Process 1: " & c.GetId(), 5009, 0, 0)
                previousCompany.RegisterInstance(service)
            End If

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.None, "Running Process 2: " & c.GetId(), 5010, 0, 0)
            service.RunForCompany(c)
            Return service

        Catch ex As Exception
            ' On any failure the partly built domain is unloaded, with unload errors ignored, and
            ' Nothing is returned so the caller leaves this company out.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Loading Company Process Failed for " & c.GetId() & ": " & ex.ToString(), 5011, 0, 0)
            If companyDomain IsNot Nothing Then
                Try
                    AppDomain.Unload(companyDomain)
                Catch
                End Try
            End If
        End Try


        Return Nothing
    End Function

    Private Function LoadCompanies() As List(Of Company)
        Dim companies As New List(Of Company)
        ' Company 0 reads the bare keys such as "IsActive"; the others add the registered key suffix.
        For i = 0 To 59
            ' Scans ids 0 to 59, so at most 60 companies load, and inactive ids leave gaps.
            Dim companynum As String = CompanySettings.BuildKeySuffix(i)

            If Settings.getBooleanValue("IsActive" & companynum) Then
                Dim cp = New Company()

                cp.SetId(i)
                cp.SetDataPath(Settings.getValue("UserName" & companynum))
                ' CInt throws on a non-numeric LicencingID value. Nothing here catches that
                ' exception, so it passes out of LoadCompanies.
                cp.SetTcpPort(CInt(Settings.getValue("LicencingID" & companynum)))
                companies.Add(cp)
            End If
        Next


        Return companies
    End Function

    ''' <summary>
    ''' The Conditional attribute removes every call to this method from builds that lack the DEBUG
    ''' symbol.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")> _
    Private Sub LaunchDebugger()
        ' Note: If the JIT debugging system has not already been set 
        ' up you will be provided with an option to select a debugger 
        ' at this point.

        Try
            If System.Diagnostics.Debugger.IsAttached = False Then
                System.Diagnostics.Debugger.Launch()
            End If
            System.Diagnostics.Debugger.Break()
        Catch
            'Suppress all Errors
        End Try
    End Sub

    Friend Sub Shutdown()
        'Send Debug Event - Finishing Sub Program Event Id 5002
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Starting Stopping Program", 5002, 5, 0)
        ' Stops services in load order; companies that failed to load were never added, so they
        ' are not touched here.
        For Each C In CompanyServices
            C.Shutdown()
        Next

        'Send Debug Event - Finished Stopping Program Event Id 5003
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Stopped Program", 5003, 5, 0)
    End Sub

    Public NotInheritable Class ServiceSlot
        Private companyID As Integer
        Private loginName As String
    End Class


End Module
