Namespace My

    ''' <summary>
    ''' My.Settings: the same settings object that SettingsHolder.AppSettings publishes.
    ''' </summary>
    <HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As MySettings
            Get
                Return SettingsHolder.AppSettings
            End Get
        End Property

    End Module

End Namespace
