''' <summary>
''' Texts, setting keys and markers shared by the settings form and the version check.
''' </summary>
Friend Module GlobalText
    ' Settings form: the texts of a BOOL parameter's choices (stored as typed, read case-insensitively)
    Friend Const TRUE_KEY As String = "True"
    Friend Const FALSE_KEY As String = "False"
    Friend Const SETTINGS_BROWSEBUTTON_TEXT As String = "..."
    Friend Const SETTINGS_BROWSEBUTTON_NAME_PREFIX As String = "browse_"
    Friend Const APP_TITLE_FOR_DIALOGUE As String = "Advantage Settings"
    Friend Const CONFIRM_CANCEL_SETTINGS As String = "Your changes have not been saved. Close without saving?"
    Friend Const SAVE_AS_SETTINGS As String = "Save settings profile as"
    Friend Const RESTORE_SETTINGS As String = "Load settings profile"
    Friend Const PROFILE_SETTINGS_DIALOG_FILTERS As String = "Settings profiles (*.xml)|*.xml|All files (*.*)|*.*"
    Friend Const ERROR_SERVER_CONN As String = "The server could not update the settings: "

    ' Version check: setting keys
    Friend Const AutoCheckForUpdates As String = "AutoCheckForUpdates"
    Friend Const LastAutoCheckMonth As String = "LastAutoCheckMonth"
    Friend Const LastAutoCheckYear As String = "LastAutoCheckYear"
    Friend Const SERVER_INSTALLER_DIRECTORY As String = "SERVER_INSTALLER_DIRECTORY"
    ' Version check: the placeholders of an installer name in the manifest, and their values
    Friend Const MANIFEST_VERSION_MARKER As String = "{version}"
    Friend Const MANIFEST_ARCH_MARKER As String = "{arch}"
    Friend Const BINARY_32_MARKER As String = "x86"
    Friend Const BINARY_64_MARKER As String = "x64"
    ' Version check: messages
    Friend Const GENERIC_SEARCHING_WAIT_MESSAGE As String = "Searching, please wait..."
    Friend Const SERVER_DOWN_OR_FIREWALLED As String = ""
    Friend Const SERVER_DOWN_OR_FIREWALLED_MESSAGE As String = "The update server could not be reached. It may be down, or a firewall may be blocking it."
    Friend Const VERSION_CHECK_ERROR_MESSAGE_TITLE As String = "Version check"
    Friend Const UNABLE_TO_CHECK_UPDATE As String = "Unable to check for an update."
    Friend Const DOWNLOADED_UPDATE_SUCCESSFULLY As String = "The update has been downloaded and will now be installed."
    Friend Const DOWNLOADED_UPDATE_TITLE As String = "Update downloaded"
    Friend Const UNABLE_TO_DOWNLOAD_UPDATE As String = "Unable to download the update: "
    Friend Const DOWNLOAD_UPDATE_ERROR_TITLE As String = "Update download failed"

    ''' <summary>The version of this library, as the update check reports it.</summary>
    Friend ReadOnly ProgramVersion As String = My.Application.Info.Version.ToString()
End Module

Friend Module GlobalDefaultsAC
    Friend Const FRM_SETTINGS_OK_TOOLTIP As String = "Save the settings"
End Module

''' <summary>Commands of the server messages.</summary>
Friend Module ClientServerOps
    Friend Const UPDATE_PARAMETERS As String = "SERVERUPDATESSETTINGS"
End Module

''' <summary>Descriptions of the operations the service reports as running.</summary>
Public Module OperationDescriptions
    Public Const BIL_TRANSACTION_PROCESS_INVOICES As String = "Bulk invoicing: processing invoices"
    Public Const PO_MANAGMENT_METRICS As String = "Purchase order management metrics"
End Module

''' <summary>Setting keys the service reads through this library.</summary>
Public Module settingList
    Public Const gridCache As String = "gridCache"
End Module

Namespace AdvantageFramework.Resources
    Friend Module SettingsStrings
        ''' <summary>The global parameter the registered log files are kept in.</summary>
        Friend Const CommonCodeRegisteredLogFilesList As String = "CommonCodeRegisteredLogFilesList"
    End Module
End Namespace
