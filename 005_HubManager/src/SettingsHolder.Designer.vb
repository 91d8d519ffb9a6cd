<HideModuleName()> _
<DebuggerNonUserCode()> _
Friend Module SettingsHolder

    <Global.System.ComponentModel.Design.HelpKeyword("My.Settings")> _
    Friend ReadOnly Property AppSettings() As My.MySettings
        Get
            Return My.MySettings.Default
        End Get
    End Property

End Module
