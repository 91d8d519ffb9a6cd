Imports AdvantageCommonCodeCSharp.Controls

Partial Public Class FrmSetupWizard

    ' The controls and pages LicenceSetupHelper.ShowSetupWizard fills in or removes.
    Friend Function GetWizard() As Wizard
        ' Hands out the form's own Wizard control, so pages added or removed through it change
        ' this form.
        Return Wizard
    End Function

    ''' <summary>
    ''' Hands out the LoginBox control itself; callers read or set its text directly.
    ''' </summary>
    Friend Function GetLoginBox() As TextBox
        Return LoginBox
    End Function

    Friend Function GetLoginPasswordBox() As TextBox
        Return LoginPasswordBox
    End Function

    Friend Function GetAdvancedCheck() As CheckBox
        Return AdvancedCheck
    End Function

    Friend Function GetUpperBox() As TextBox
        Return UpperBox
    End Function

    ''' <summary>
    ''' Despite its name, this hands out ExtraBox, which is a TextBox.
    ''' </summary>
    Friend Function getButtonLogin() As TextBox
        Return ExtraBox
    End Function

    ''' <summary>
    ''' Each page getter returns the WizardPage held by this form, so the caller can fill the page
    ''' in or take it out of the wizard.
    ''' </summary>
    Friend Function GetLoginPage() As WizardPage
        Return LoginPage
    End Function

    Friend Function GetInstallPathPage() As WizardPage
        Return InstallPathPage
    End Function

    Friend Function GetCredentialsPage() As WizardPage
        Return CredentialsPage
    End Function

    Friend Function GetDataFolderPage() As WizardPage
        Return DataFolderPage
    End Function

    ''' <summary>
    ''' Despite its name, this hands out UserCredentialsPage.
    ''' </summary>
    Friend Function getTabPageBackupOrRestoreDB() As WizardPage
        Return UserCredentialsPage
    End Function

    Friend Function GetLicenceFilePage() As WizardPage
        Return LicenceFilePage
    End Function

    ''' <summary>
    ''' Despite its name, this hands out ServerCredentialsPage.
    ''' </summary>
    Friend Function getTabPageDownloadJava() As WizardPage
        Return ServerCredentialsPage
    End Function

    Friend Function GetPortPage() As WizardPage
        Return PortPage
    End Function

    Friend Function GetDatabaseSetupPage() As WizardPage
        Return DatabaseSetupPage
    End Function

    Friend Function GetLicenceEmailPage() As WizardPage
        Return LicenceEmailPage
    End Function

    Friend Function GetCreateDatabasePage() As WizardPage
        Return CreateDatabasePage
    End Function

    Partial Friend NotInheritable Class SetupSettings

        ''' <summary>
        ''' Each getter in SetupSettings returns its backing field, and each setter overwrites that
        ''' field without any check.
        ''' </summary>
        Friend Function GetMode() As String
            Return _mode
        End Function

        Friend Sub SetMode(value As String)
            _mode = value
        End Sub

        Friend Function GetServer() As String
            Return _server
        End Function

        Friend Sub SetServer(value As String)
            _server = value
        End Sub

        Friend Function GetPort() As Integer
            Return _port
        End Function

        ''' <summary>
        ''' Any integer is kept, including zero or a negative number; nothing here checks the port
        ''' range.
        ''' </summary>
        Friend Sub SetPort(value As Integer)
            _port = value
        End Sub

        Friend Function GetFromAddress() As String
            Return _fromAddress
        End Function

        Friend Sub SetFromAddress(value As String)
            _fromAddress = value
        End Sub

        Friend Function GetUserName() As String
            Return _userName
        End Function

        Friend Sub SetUserName(value As String)
            _userName = value
        End Sub

        Friend Function GetPassword() As String
            Return _password
        End Function

        ''' <summary>
        ''' The password and its confirmation are kept in separate fields, and nothing in this class
        ''' compares them.
        ''' </summary>
        Friend Sub SetPassword(value As String)
            _password = value
        End Sub

        Friend Function GetConfirmPassword() As String
            Return _confirmPassword
        End Function

        Friend Sub SetConfirmPassword(value As String)
            _confirmPassword = value
        End Sub

        Friend Function GetUseSsl() As Boolean
            Return _useSsl
        End Function

        ''' <summary>
        ''' Holds the SSL choice only; this class does nothing with it.
        ''' </summary>
        Friend Sub SetUseSsl(value As Boolean)
            _useSsl = value
        End Sub

        Friend Function GetTimeout() As Integer
            Return _timeout
        End Function

        ''' <summary>
        ''' The timeout is stored exactly as given; nothing here checks its range.
        ''' </summary>
        Friend Sub SetTimeout(value As Integer)
            _timeout = value
        End Sub

        Friend Function GetRetries() As Integer
            Return _retries
        End Function

        ''' <summary>
        ''' Retries are stored as given, with no lower or upper limit.
        ''' </summary>
        Friend Sub SetRetries(value As Integer)
            _retries = value
        End Sub

    End Class

End Class
