Imports System.IO

''' <summary>
''' A company's start as the loader runs it: RunForCompany starts the company thread.
''' </summary>
<Collection("ZenneRo settings")>
Public Class StartTests

    Private Shared Function Logged() As List(Of EventLogEntry)
        If Not EventLog.Exists("StartTests") Then Return New List(Of EventLogEntry)
        Return New EventLog("StartTests").Entries.Cast(Of EventLogEntry)().ToList()
    End Function

    ''' <summary>
    ''' The thread's first step, SettingsBootstrap, opens the settings store with a hidden pass
    ''' phrase that the store refuses, and the licence behind it is read with a hidden cipher key,
    ''' so the thread cannot reach its licence gate (51010) and the test cannot start behind that
    ''' step inside the one method. What the gate guards holds all the same: the thread ends on its
    ''' own catch (51008), nothing behind the licence check starts (stores 51002, workers 51005,
    ''' listener 51006, mail 51007), its Shutdown stops nothing, and the process goes on.
    ''' </summary>
    <Fact>
    Public Sub UnlicensedCompanyStartEndsWithNothingStarted()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "areaA-start-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & folder)
        Dim previousLog As EventLog = JsonSettings.GetEventLog()
        Dim previousCompany As Company = Globals.CurrentCompany
        JsonSettings.setEventLog(New EventLog() With {.Log = "StartTests", .Source = "StartTests"})
        Try
            Dim company As New Company()
            company.SetId(1)
            Dim service As New CompanyService()
            service.RunForCompany(company)

            Dim entries As List(Of EventLogEntry) = Nothing
            For attempt As Integer = 1 To 100
                entries = Logged()
                If entries.Any(Function(e) e.InstanceId = 51008) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            service.Shutdown()
            entries = Logged()
            Dim ids As List(Of Long) = entries.Select(Function(e) e.InstanceId).ToList()

            Assert.Contains("AdvantageCommonCode.Settings..ctor", entries.Single(Function(e) e.InstanceId = 51008).Message)
            For Each laterStep As Long In {51009, 51010, 51002, 51005, 51006, 51007, 51011}
                Assert.DoesNotContain(laterStep, ids)
            Next
            Assert.Contains(51014L, ids)
        Finally
            Globals.Busy = False
            Globals.CurrentCompany = previousCompany
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            ' The other tests write through whatever log an earlier test left.
            JsonSettings.setEventLog(If(previousLog, New EventLog("Application", ".", "ZenneRo.Tests")))
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Behind the gate, a company with notifications on opens the shared event log database, which
    ''' must be there already: a missing file fails the step, as its callers expect, instead of
    ''' leaving a store with no connection.
    ''' </summary>
    <Fact>
    Public Sub TheNotificationStoreRefusesAMissingFile()
        Dim previousPath As String = JsonSettings.programDataPath
        JsonSettings.programDataPath = Path.Combine(Path.GetTempPath(), "areaA-notify-" & Guid.NewGuid().ToString("N"))
        TestSettings.UseEventLog()
        Try
            Assert.Throws(Of FileNotFoundException)(Function() New AdvantageRepository())
        Finally
            If Directory.Exists(JsonSettings.programDataPath) Then Directory.Delete(JsonSettings.programDataPath, True)
            JsonSettings.programDataPath = previousPath
        End Try
    End Sub

End Class
