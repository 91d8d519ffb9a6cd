Imports System.Reflection
Imports AdvantageCommonCode

' The areas' tests share the settings store, the licence and the accounts session: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The settings store's password and the licence are behind hidden strings, so the tests
''' start behind them: an empty settings store is set up the way createEmptySettingsInstance does
''' after its password check, and the current licence is one with no module licensed.
''' </summary>
Friend Module TestSettings
    Private Const Any As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance

    Friend Sub NewSettings(folder As String, values As Dictionary(Of String, String))
        Dim store As Settings = DirectCast(Activator.CreateInstance(GetType(Settings), True), Settings)
        GetType(Settings).GetProperty("parameters", Any).SetValue(store, New Dictionary(Of String, Settings.Parameter))
        GetType(Settings).GetProperty("globalParameterValues", Any).SetValue(store, New Dictionary(Of String, String))
        GetType(Settings).GetField("settingsNameSpace", Any).SetValue(store, "adv")
        GetType(Settings).GetField("_settingsFileName", Any).SetValue(store, "settings.xml")
        GetType(Settings).Assembly.GetType("AdvantageCommonCode.DisplayDefaults").GetField("CurrentValue", Any).SetValue(Nothing, folder)
        GetType(Settings).GetField("currentSettings", Any).SetValue(Nothing, store)
        For Each kv In values
            Settings.addParameter(kv.Key, kv.Key, kv.Value, "", Settings.ParameterType.STR, False, False, Settings.SettingsSection.GLOBALS, False, Nothing)
        Next
        GetType(Licencing.Licence).GetField("theLicence", Any).SetValue(Nothing, New Licencing.Licence())
        UseEventLog()
    End Sub

    ''' <summary>
    ''' The program's code logs as it works; the service sets its event log in its constructor.
    ''' </summary>
    Friend Sub UseEventLog()
        If JsonSettings.GetEventLog() Is Nothing Then JsonSettings.setEventLog(New EventLog("Application", ".", "ZenneRo.Tests"))
    End Sub

    ''' <summary>
    ''' A store opened on an SQLite file behind its hidden connection string: the store object as
    ''' its constructor leaves it after a successful open, without running the hidden schema SQL.
    ''' </summary>
    Friend Function OpenStore(Of T As DatabaseBase)(dbFile As String) As T
        Dim store As T = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(T)), T)
        Dim conn As New System.Data.SQLite.SQLiteConnection("Data Source=" & dbFile)
        conn.Open()
        GetType(DatabaseBase).GetField("threadLock", Any).SetValue(store, New Object)
        GetType(DatabaseBase).GetField("SqliteConnection", Any).SetValue(store, conn)
        UseEventLog()
        Return store
    End Function
End Module
