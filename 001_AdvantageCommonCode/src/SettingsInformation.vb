''' <summary>
''' Carries three public Boolean flags, each False until a caller sets it.
''' </summary>
Public Class SettingsInformation

    Public accountsDisconnectionRequired As Boolean = False
    Public settingsChanged As Boolean = False
    Public settingsSaved As Boolean = False

End Class
