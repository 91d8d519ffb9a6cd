Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The library's pass phrase is a hidden string, so the tests start behind its gate: they set the
''' activation flag the gate sets, and build the settings the way createEmptySettingsInstance does
''' after its password check. Friend members are reached by reflection.
''' </summary>
Friend Module BehindTheGate
    Private ReadOnly library As Assembly = GetType(AdvantageCommonCodeLibrary).Assembly
    Private Const Any As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance

    Friend Function Unlocked() As AdvantageCommonCodeLibrary
        library.GetType("AdvantageCommonCode.ActivationModule").GetField("allow", Any).SetValue(Nothing, True)
        Return DirectCast(Activator.CreateInstance(GetType(AdvantageCommonCodeLibrary), True), AdvantageCommonCodeLibrary)
    End Function

    ''' <summary>An empty settings store in folder (XML file mode, or SQLite mode).</summary>
    Friend Sub NewSettings(folder As String, fileName As String, Optional sqlite As Boolean = False)
        Dim settings As Settings = DirectCast(Activator.CreateInstance(GetType(Settings), True), Settings)
        SetMember(settings, "parameters", New Dictionary(Of String, Settings.Parameter))
        SetMember(settings, "globalParameterValues", New Dictionary(Of String, String))
        SetMember(settings, "settingsNameSpace", "adv")
        SetMember(settings, "_settingsFileName", fileName)
        If sqlite Then SetMember(settings, "currentStorageMode", 2)
        library.GetType("AdvantageCommonCode.DisplayDefaults").GetField("CurrentValue", Any).SetValue(Nothing, folder)
        SetMember(Nothing, "currentSettings", settings)
    End Sub

    Friend Sub NoSettings()
        SetMember(Nothing, "currentSettings", Nothing)
    End Sub

    Private Sub SetMember(target As Settings, name As String, value As Object)
        Dim field As FieldInfo = GetType(Settings).GetField(name, Any)
        If field IsNot Nothing Then
            field.SetValue(target, If(field.FieldType.IsEnum, [Enum].ToObject(field.FieldType, value), value))
        Else
            GetType(Settings).GetProperty(name, Any).SetValue(target, value)
        End If
    End Sub

    Friend Function CallFriend(typeName As String, method As String, ParamArray args As Object()) As Object
        Try
            Return library.GetType("AdvantageCommonCode." & typeName).GetMethod(method, Any).Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Friend Function CallFriendOn(target As Object, method As String, ParamArray args As Object()) As Object
        Try
            Return target.GetType().GetMethod(method, Any).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Closes the modal dialog a call is about to show, once it is up.</summary>
    Friend Sub CloseDialogsSoon()
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If form.Modal Then form.Close()
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Friend Function TempFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "acc-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
