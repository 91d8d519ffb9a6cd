Imports AdvantageCommonCode

''' <summary>
''' What FrmMain needs before its window is usable: the program's folders, the unlocked common
''' library, the settings database and the licence.
''' </summary>
Friend Module StartupChecks

    ''' <summary>
    ''' Any failure is thrown on to FrmMain_Load, which reports it. Without a valid licence the
    ''' setup wizard opens on its licence page; cancelling it leaves the licence as it is.
    ''' </summary>
    Friend Sub RunStartupChecks()
        Dim productShortName As String = ResourceStrings.GetString(-95970370)

        AppState.applicationFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), productShortName)
        AppState.settingsDatabase = AppState.applicationFolder
        AppState.settingsDatabaseTemplate = System.IO.Path.Combine(AppState.settingsDatabase, productShortName & ".db")
        AppState.settingsFileLegacy = productShortName & ".xml"
        AppState.CurrentCompany = New Company
        AppState.CurrentCompany.SetCompanyId(0)

        ' Unlocks the common library; a wrong pass phrase throws ArgumentException.
        AppState.MdiForm = New AdvantageCommonCodeLibrary(ResourceStrings.GetString(-96060719))
        AppState.SettingsForm = AppState.MdiForm

        SettingsSeeder.LoadSettingsDatabase(AppState.Instance.GetCompanyId())

        ' The licence the setup wizard stored, encrypted with this machine's key.
        Dim storedLicence As String = Settings.getGlobalParameter(ResourceStrings.GetString(-96006244))
        If storedLicence <> String.Empty Then
            Licencing.Licence.setupLicence(StringCipher.DecryptString(storedLicence, False, True), productShortName, False, Nothing, True)
        End If

        If Not Licencing.Licence.checkLicence(Nothing, productShortName) Then
            Try
                LicenceSetupHelper.ShowSetupWizard(LicenceSetupHelper.TerminationReason.licenceScreen)
            Catch ex As RecoverableException
                'do nothing.
            End Try
        End If
    End Sub

End Module
