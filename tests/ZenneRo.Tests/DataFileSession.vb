Imports System.Reflection

''' <summary>
''' The product version normally comes from the first byte of a marker file whose name and settings
''' key are hidden; the tests start behind that read and give the session the version directly.
''' </summary>
Friend Module DataFileSession

    Friend Sub UseProductCode(code As Integer)
        Dim session As New SageAccountsSession()
        GetType(SageAccountsSession).GetField("productYear", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(session, code)
        GetType(SageAccountsSession).GetField("_instance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, session)
    End Sub

    Friend Function NewDataFolder() As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "areab-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        ' RecordFile takes its temp folder from the settings store.
        TestSettings.NewSettings(folder, New Dictionary(Of String, String) From {{StringTable.GetString(-54407179), folder}})
        Return folder
    End Function

End Module
