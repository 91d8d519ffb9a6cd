''' <summary>
''' Exposes the default My.MySettings instance to this assembly as AppSettings.
''' </summary>
<HideModuleName(), DebuggerNonUserCode()>
Friend Module SettingsAccessor

  <System.ComponentModel.Design.HelpKeyword("My.Settings")>
  Friend ReadOnly Property AppSettings() As My.MySettings
    Get
      Return My.MySettings.Default
    End Get
  End Property

End Module
