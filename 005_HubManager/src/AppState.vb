Imports AdvantageCommonCode
Imports Newtonsoft.Json

''' <summary>
''' What the whole program shares once StartupChecks has run: its folders, the unlocked common
''' library, the JSON settings and the company being worked on.
''' </summary>
Friend NotInheritable Class AppState

    Friend Shared ReadOnly Instance As New AppState

    Friend Shared CurrentCompany As Company = Nothing
    Friend Shared MdiForm As AdvantageCommonCodeLibrary = Nothing
    Friend Shared SettingsForm As AdvantageCommonCodeLibrary = Nothing
    Friend Shared ReadOnly JsonSettings As New JsonSerializerSettings

    Friend Shared LicensedProductCode As String = String.Empty
    Friend Shared applicationFolder As String = String.Empty
    ''' <summary>The folder that holds the settings database.</summary>
    Friend Shared settingsDatabase As String = String.Empty
    ''' <summary>The settings database file.</summary>
    Friend Shared settingsDatabaseTemplate As String = String.Empty
    ''' <summary>The settings file of earlier versions, ported into the database once.</summary>
    Friend Shared settingsFileLegacy As String = String.Empty
    Friend Shared productHelper As Integer = 0

    Friend Shared ReadOnly Property jsonSerializerSettings As JsonSerializerSettings
        Get
            Return JsonSettings
        End Get
    End Property

    Private Sub New()
    End Sub

    ''' <summary>The index of the current company, or -1 when there is none.</summary>
    Friend Function GetCompanyId() As Integer
        If CurrentCompany Is Nothing Then Return -1
        Return CurrentCompany.GetCompanyId()
    End Function


End Class
