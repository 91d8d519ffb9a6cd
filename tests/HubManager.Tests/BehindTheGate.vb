Imports System.Reflection
Imports AdvantageCommonCode

''' <summary>
''' The common library's pass phrase is a hidden string, so these tests start behind its gate:
''' they set the activation flag the gate sets, an empty settings store in a folder of their own
''' (filled by the program's SettingsSeeder.RegisterAllSettings), and a licence of their own.
''' Disposing it locks the gate again.
''' </summary>
Friend NotInheritable Class BehindTheGate
    Implements IDisposable
    ''' <summary>
    ''' Covers every member kind, because the fields and properties reached below may be private,
    ''' shared or instance.
    ''' </summary>
    Private Const Any As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance

    ''' <summary>
    ''' Each operation passed becomes a licensed module expiring in 30 days; when none are passed,
    ''' no module is added.
    ''' </summary>
    Friend Sub New(ParamArray licensedOperations As Licencing.OperationId())
        SetAllowed(True)
        ' The MDI form and the settings form both point at one instance, made through its
        ' non-public constructor.
        AppState.MdiForm = DirectCast(Activator.CreateInstance(GetType(AdvantageCommonCodeLibrary), True), AdvantageCommonCodeLibrary)
        AppState.SettingsForm = AppState.MdiForm

        ' The settings object is made through its non-public constructor. It is then given empty
        ' parameter and value dictionaries and a file name.
        Dim settings As Settings = DirectCast(Activator.CreateInstance(GetType(Settings), True), Settings)
        SetField(settings, "parameters", New Dictionary(Of String, Settings.Parameter))
        SetField(settings, "globalParameterValues", New Dictionary(Of String, String))
        SetField(settings, "_settingsFileName", "settings.xml")
        GetType(Settings).Assembly.GetType("AdvantageCommonCode.DisplayDefaults").GetField("CurrentValue", Any).SetValue(Nothing, Dialogs.NewFolder())
        ' It is installed as current only after its fields are set; passing no target writes the
        ' shared member.
        SetField(Nothing, "currentSettings", settings)
        AppState.settingsDatabase = Dialogs.NewFolder()
        AppState.applicationFolder = AppState.settingsDatabase
        ' Registration runs last, once the settings store and both folders above are in place.
        SettingsSeeder.RegisterAllSettings()

        Dim licence As New Licencing.Licence With {.company = "Test Ltd", .companies = 1, .expiryDate = Date.Today.AddDays(30)}
        For Each id As Licencing.OperationId In licensedOperations
            licence.licencedModules.Add(New Licencing.LicencedModule With {.id = id, .name = id.ToString(), .expiryDate = Date.Today.AddDays(30)})
        Next
        SetLicence(licence, New Licencing.User With {.name = "Test User", .emailAddress = "user@test.invalid"})
    End Sub

    ''' <summary>
    ''' Locks the gate, drops the current settings, licence and user, and clears both form
    ''' references. The temporary folders stay on disk.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SetAllowed(False)
        SetField(Nothing, "currentSettings", Nothing)
        SetLicence(Nothing, Nothing)
        AppState.MdiForm = Nothing
        AppState.SettingsForm = Nothing
    End Sub

    Private Shared Sub SetAllowed(allow As Boolean)
        GetType(AdvantageCommonCodeLibrary).Assembly.GetType("AdvantageCommonCode.ActivationModule").GetField("allow", Any).SetValue(Nothing, allow)
    End Sub

    Private Shared Sub SetLicence(licence As Licencing.Licence, user As Licencing.User)
        GetType(Licencing.Licence).GetField("theLicence", Any).SetValue(Nothing, licence)
        GetType(Licencing.Licence).GetField("theUser", Any).SetValue(Nothing, user)
    End Sub

    ''' <summary>
    ''' Tries a field first and falls back to a property of the same name on Settings. A name that
    ''' is neither makes GetProperty return Nothing, and the SetValue call then throws.
    ''' </summary>
    Private Shared Sub SetField(target As Object, name As String, value As Object)
        Dim field As FieldInfo = GetType(Settings).GetField(name, Any)
        If field IsNot Nothing Then
            field.SetValue(target, value)
        Else
            GetType(Settings).GetProperty(name, Any).SetValue(target, value)
        End If
    End Sub

End Class
