<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSetupWizard
    Inherits AdvantageControls.FrmAdvantageBaseForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSetupWizard))
        Me.Wizard = New AdvantageCommonCodeCSharp.Controls.Wizard()
        Me.WelcomePage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.FinishPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.ProgressPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.ProgressResultLabel = New System.Windows.Forms.Label()
        Me.ProgressCaptionLabel = New System.Windows.Forms.Label()
        Me.ProgressPageBar = New System.Windows.Forms.ProgressBar()
        Me.CreateDatabasePage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.CreateDatabaseResultLabel = New System.Windows.Forms.Label()
        Me.CreateDatabaseCaptionLabel = New System.Windows.Forms.Label()
        Me.CreateDatabaseProgress = New System.Windows.Forms.ProgressBar()
        Me.ServicePage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.ServiceResultLabel = New System.Windows.Forms.Label()
        Me.ServiceCaptionLabel = New System.Windows.Forms.Label()
        Me.ServiceProgress = New System.Windows.Forms.ProgressBar()
        Me.LicencePage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.LicenceInfoLabel = New System.Windows.Forms.Label()
        Me.LicenceEmailPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.LicenceEmailResultLabel = New System.Windows.Forms.Label()
        Me.LicenceEmailCaptionLabel = New System.Windows.Forms.Label()
        Me.LicenceEmailProgress = New System.Windows.Forms.ProgressBar()
        Me.DatabaseSetupPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.DatabaseTypeLabel = New System.Windows.Forms.Label()
        Me.TrustedAuthRadio = New System.Windows.Forms.RadioButton()
        Me.SqlAuthRadio = New System.Windows.Forms.RadioButton()
        Me.AdvancedOptionsCheck = New System.Windows.Forms.CheckBox()
        Me.DataSourceLabel = New System.Windows.Forms.Label()
        Me.AdvancedLabel = New System.Windows.Forms.Label()
        Me.AdvancedPasswordBox = New System.Windows.Forms.TextBox()
        Me.ServerLabel = New System.Windows.Forms.Label()
        Me.DatabaseSetupPasswordBox = New System.Windows.Forms.TextBox()
        Me.DatabaseNameLabel = New System.Windows.Forms.Label()
        Me.DatabaseNameBox = New System.Windows.Forms.TextBox()
        Me.HostLabel = New System.Windows.Forms.Label()
        Me.HostBox = New System.Windows.Forms.TextBox()
        Me.AdminLabel = New System.Windows.Forms.Label()
        Me.LoginNameLabel = New System.Windows.Forms.Label()
        Me.LoginNameBox = New System.Windows.Forms.TextBox()
        Me.PasswordLabel = New System.Windows.Forms.Label()
        Me.PasswordBox = New System.Windows.Forms.TextBox()
        Me.PortPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.PortDescriptionLabel = New System.Windows.Forms.Label()
        Me.PortLabel = New System.Windows.Forms.Label()
        Me.PortBox = New System.Windows.Forms.TextBox()
        Me.ServerCredentialsPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.ServerAddressLabel = New System.Windows.Forms.Label()
        Me.ServerPasswordLabel = New System.Windows.Forms.Label()
        Me.ServerPasswordBox = New System.Windows.Forms.TextBox()
        Me.ServerUserLabel = New System.Windows.Forms.Label()
        Me.ServerUserBox = New System.Windows.Forms.TextBox()
        Me.LicenceFilePage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.LicenceAdvanceButton = New System.Windows.Forms.Button()
        Me.BrowseLicenceButton = New System.Windows.Forms.Button()
        Me.LicenceFileLabel = New System.Windows.Forms.Label()
        Me.LicenceFileBox = New System.Windows.Forms.TextBox()
        Me.UserCredentialsPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.CredentialsIntroLabel = New System.Windows.Forms.Label()
        Me.CredentialsUserLabel = New System.Windows.Forms.Label()
        Me.UserCredentialsPasswordBox = New System.Windows.Forms.TextBox()
        Me.UserCredentialsPasswordLabel = New System.Windows.Forms.Label()
        Me.CredentialsUserBox = New System.Windows.Forms.TextBox()
        Me.DataFolderPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.SkipButton = New System.Windows.Forms.Button()
        Me.DataFolderSizeLabel = New System.Windows.Forms.Label()
        Me.DataFolderStatusLabel = New System.Windows.Forms.Label()
        Me.DataFolderHintLabel = New System.Windows.Forms.Label()
        Me.DataFolderLabel = New System.Windows.Forms.Label()
        Me.BrowseDataFolderButton = New System.Windows.Forms.Button()
        Me.DataFolderTextLabel = New System.Windows.Forms.Label()
        Me.DataFolderBox = New System.Windows.Forms.TextBox()
        Me.CredentialsPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.ConnectionHeaderLabel = New System.Windows.Forms.Label()
        Me.ConfirmLabel = New System.Windows.Forms.Label()
        Me.CredentialsPasswordBox = New System.Windows.Forms.TextBox()
        Me.UserLabel = New System.Windows.Forms.Label()
        Me.UserBox = New System.Windows.Forms.TextBox()
        Me.InstallPathPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.HintLabel = New System.Windows.Forms.Label()
        Me.NameLabel = New System.Windows.Forms.Label()
        Me.BrowseFolderButton = New System.Windows.Forms.Button()
        Me.AdvanceButton = New System.Windows.Forms.Button()
        Me.FolderStatusLabel = New System.Windows.Forms.Label()
        Me.FolderDetailLabel = New System.Windows.Forms.Label()
        Me.FolderLabel = New System.Windows.Forms.Label()
        Me.FolderBox = New System.Windows.Forms.TextBox()
        Me.LoginPage = New AdvantageCommonCodeCSharp.Controls.WizardPage()
        Me.ExtraLabel = New System.Windows.Forms.Label()
        Me.ExtraBox = New System.Windows.Forms.TextBox()
        Me.UpperLabel = New System.Windows.Forms.Label()
        Me.UpperBox = New System.Windows.Forms.TextBox()
        Me.AdvancedCheck = New System.Windows.Forms.CheckBox()
        Me.LoginPasswordLabel = New System.Windows.Forms.Label()
        Me.LoginPasswordBox = New System.Windows.Forms.TextBox()
        Me.LoginLabel = New System.Windows.Forms.Label()
        Me.LoginBox = New System.Windows.Forms.TextBox()
        Me.Worker = New System.ComponentModel.BackgroundWorker()
        Me.Wizard.SuspendLayout()
        Me.ProgressPage.SuspendLayout()
        Me.CreateDatabasePage.SuspendLayout()
        Me.ServicePage.SuspendLayout()
        Me.LicencePage.SuspendLayout()
        Me.LicenceEmailPage.SuspendLayout()
        Me.DatabaseSetupPage.SuspendLayout()
        Me.PortPage.SuspendLayout()
        Me.ServerCredentialsPage.SuspendLayout()
        Me.LicenceFilePage.SuspendLayout()
        Me.UserCredentialsPage.SuspendLayout()
        Me.DataFolderPage.SuspendLayout()
        Me.CredentialsPage.SuspendLayout()
        Me.InstallPathPage.SuspendLayout()
        Me.LoginPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'Wizard
        '
        Me.Wizard.BackColor = System.Drawing.SystemColors.Control
        Me.Wizard.Controls.Add(Me.DatabaseSetupPage)
        Me.Wizard.Controls.Add(Me.PortPage)
        Me.Wizard.Controls.Add(Me.ServerCredentialsPage)
        Me.Wizard.Controls.Add(Me.LicenceFilePage)
        Me.Wizard.Controls.Add(Me.UserCredentialsPage)
        Me.Wizard.Controls.Add(Me.DataFolderPage)
        Me.Wizard.Controls.Add(Me.CredentialsPage)
        Me.Wizard.Controls.Add(Me.InstallPathPage)
        Me.Wizard.Controls.Add(Me.LoginPage)
        Me.Wizard.Controls.Add(Me.WelcomePage)
        Me.Wizard.Controls.Add(Me.FinishPage)
        Me.Wizard.Controls.Add(Me.ProgressPage)
        Me.Wizard.Controls.Add(Me.CreateDatabasePage)
        Me.Wizard.Controls.Add(Me.ServicePage)
        Me.Wizard.Controls.Add(Me.LicencePage)
        Me.Wizard.Controls.Add(Me.LicenceEmailPage)
        Me.Wizard.HeaderImage = CType(resources.GetObject(ResourceStrings.GetString(-95973138)), System.Drawing.Image)
        Me.Wizard.Location = New System.Drawing.Point(0, 0)
        Me.Wizard.Name = ResourceStrings.GetString(-95973172)
        Me.Wizard.Pages.AddRange(New AdvantageCommonCodeCSharp.Controls.WizardPage() {Me.WelcomePage, Me.LoginPage, Me.InstallPathPage, Me.CredentialsPage, Me.DataFolderPage, Me.UserCredentialsPage, Me.LicenceFilePage, Me.ServerCredentialsPage, Me.PortPage, Me.DatabaseSetupPage, Me.LicenceEmailPage, Me.LicencePage, Me.ServicePage, Me.CreateDatabasePage, Me.ProgressPage, Me.FinishPage})
        Me.Wizard.Size = New System.Drawing.Size(466, 366)
        Me.Wizard.TabIndex = 0
        Me.Wizard.WelcomeImage = CType(resources.GetObject(ResourceStrings.GetString(-95973186)), System.Drawing.Image)
        '
        'WelcomePage
        '
        Me.WelcomePage.Description = ResourceStrings.GetString(-95973219)
        Me.WelcomePage.Location = New System.Drawing.Point(0, 0)
        Me.WelcomePage.Name = ResourceStrings.GetString(-95972514)
        Me.WelcomePage.Size = New System.Drawing.Size(466, 318)
        Me.WelcomePage.Style = AdvantageCommonCodeCSharp.Controls.WizardPageStyle.Welcome
        Me.WelcomePage.TabIndex = 10
        Me.WelcomePage.Title = ResourceStrings.GetString(-95972560)
        '
        'FinishPage
        '
        Me.FinishPage.Description = ResourceStrings.GetString(-95972599)
        Me.FinishPage.Location = New System.Drawing.Point(0, 0)
        Me.FinishPage.Name = ResourceStrings.GetString(-95972743)
        Me.FinishPage.Size = New System.Drawing.Size(466, 318)
        Me.FinishPage.Style = AdvantageCommonCodeCSharp.Controls.WizardPageStyle.Finish
        Me.FinishPage.TabIndex = 12
        Me.FinishPage.Title = ResourceStrings.GetString(-95972758)
        '
        'ProgressPage
        '
        Me.ProgressPage.Controls.Add(Me.ProgressResultLabel)
        Me.ProgressPage.Controls.Add(Me.ProgressCaptionLabel)
        Me.ProgressPage.Controls.Add(Me.ProgressPageBar)
        Me.ProgressPage.Description = ResourceStrings.GetString(-95972794)
        Me.ProgressPage.Location = New System.Drawing.Point(0, 0)
        Me.ProgressPage.Name = ResourceStrings.GetString(-95972835)
        Me.ProgressPage.Size = New System.Drawing.Size(428, 208)
        Me.ProgressPage.TabIndex = 16
        Me.ProgressPage.Title = ResourceStrings.GetString(-95972618)
        '
        'ProgressResultLabel
        '
        Me.ProgressResultLabel.ForeColor = System.Drawing.Color.Red
        Me.ProgressResultLabel.Location = New System.Drawing.Point(19, 158)
        Me.ProgressResultLabel.Name = ResourceStrings.GetString(-95972625)
        Me.ProgressResultLabel.Size = New System.Drawing.Size(432, 16)
        Me.ProgressResultLabel.TabIndex = 11
        '
        'ProgressCaptionLabel
        '
        Me.ProgressCaptionLabel.Location = New System.Drawing.Point(19, 83)
        Me.ProgressCaptionLabel.Name = ResourceStrings.GetString(-95972658)
        Me.ProgressCaptionLabel.Size = New System.Drawing.Size(373, 16)
        Me.ProgressCaptionLabel.TabIndex = 10
        Me.ProgressCaptionLabel.Text = ResourceStrings.GetString(-95972690)
        '
        'ProgressPageBar
        '
        Me.ProgressPageBar.Location = New System.Drawing.Point(15, 103)
        Me.ProgressPageBar.Name = ResourceStrings.GetString(-95965828)
        Me.ProgressPageBar.Size = New System.Drawing.Size(436, 20)
        Me.ProgressPageBar.Step = 5
        Me.ProgressPageBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressPageBar.TabIndex = 9
        '
        'CreateDatabasePage
        '
        Me.CreateDatabasePage.Controls.Add(Me.CreateDatabaseResultLabel)
        Me.CreateDatabasePage.Controls.Add(Me.CreateDatabaseCaptionLabel)
        Me.CreateDatabasePage.Controls.Add(Me.CreateDatabaseProgress)
        Me.CreateDatabasePage.Description = ResourceStrings.GetString(-95965862)
        Me.CreateDatabasePage.Location = New System.Drawing.Point(0, 0)
        Me.CreateDatabasePage.Name = ResourceStrings.GetString(-95965702)
        Me.CreateDatabasePage.Size = New System.Drawing.Size(428, 208)
        Me.CreateDatabasePage.TabIndex = 19
        Me.CreateDatabasePage.Title = ResourceStrings.GetString(-95965743)
        '
        'CreateDatabaseResultLabel
        '
        Me.CreateDatabaseResultLabel.ForeColor = System.Drawing.Color.Red
        Me.CreateDatabaseResultLabel.Location = New System.Drawing.Point(19, 158)
        Me.CreateDatabaseResultLabel.Name = ResourceStrings.GetString(-95965754)
        Me.CreateDatabaseResultLabel.Size = New System.Drawing.Size(432, 16)
        Me.CreateDatabaseResultLabel.TabIndex = 4
        '
        'CreateDatabaseCaptionLabel
        '
        Me.CreateDatabaseCaptionLabel.Location = New System.Drawing.Point(19, 83)
        Me.CreateDatabaseCaptionLabel.Name = ResourceStrings.GetString(-95965790)
        Me.CreateDatabaseCaptionLabel.Size = New System.Drawing.Size(373, 16)
        Me.CreateDatabaseCaptionLabel.TabIndex = 3
        Me.CreateDatabaseCaptionLabel.Text = ResourceStrings.GetString(-95965802)
        '
        'CreateDatabaseProgress
        '
        Me.CreateDatabaseProgress.Location = New System.Drawing.Point(15, 103)
        Me.CreateDatabaseProgress.Name = ResourceStrings.GetString(-95966124)
        Me.CreateDatabaseProgress.Size = New System.Drawing.Size(436, 20)
        Me.CreateDatabaseProgress.Step = 5
        Me.CreateDatabaseProgress.TabIndex = 2
        '
        'ServicePage
        '
        Me.ServicePage.Controls.Add(Me.ServiceResultLabel)
        Me.ServicePage.Controls.Add(Me.ServiceCaptionLabel)
        Me.ServicePage.Controls.Add(Me.ServiceProgress)
        Me.ServicePage.Description = ResourceStrings.GetString(-95966159)
        Me.ServicePage.Location = New System.Drawing.Point(0, 0)
        Me.ServicePage.Name = ResourceStrings.GetString(-95966202)
        Me.ServicePage.Size = New System.Drawing.Size(428, 208)
        Me.ServicePage.TabIndex = 20
        Me.ServicePage.Title = ResourceStrings.GetString(-95965956)
        '
        'ServiceResultLabel
        '
        Me.ServiceResultLabel.ForeColor = System.Drawing.Color.Red
        Me.ServiceResultLabel.Location = New System.Drawing.Point(19, 158)
        Me.ServiceResultLabel.Name = ResourceStrings.GetString(-95965969)
        Me.ServiceResultLabel.Size = New System.Drawing.Size(432, 16)
        Me.ServiceResultLabel.TabIndex = 8
        '
        'ServiceCaptionLabel
        '
        Me.ServiceCaptionLabel.Location = New System.Drawing.Point(19, 83)
        Me.ServiceCaptionLabel.Name = ResourceStrings.GetString(-95966006)
        Me.ServiceCaptionLabel.Size = New System.Drawing.Size(373, 16)
        Me.ServiceCaptionLabel.TabIndex = 7
        Me.ServiceCaptionLabel.Text = ResourceStrings.GetString(-95966042)
        '
        'ServiceProgress
        '
        Me.ServiceProgress.Location = New System.Drawing.Point(15, 103)
        Me.ServiceProgress.Name = ResourceStrings.GetString(-95965325)
        Me.ServiceProgress.Size = New System.Drawing.Size(436, 20)
        Me.ServiceProgress.Step = 5
        Me.ServiceProgress.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ServiceProgress.TabIndex = 6
        '
        'LicencePage
        '
        Me.LicencePage.Controls.Add(Me.LicenceInfoLabel)
        Me.LicencePage.Description = ResourceStrings.GetString(-95965331)
        Me.LicencePage.Location = New System.Drawing.Point(0, 0)
        Me.LicencePage.Name = ResourceStrings.GetString(-95965423)
        Me.LicencePage.Size = New System.Drawing.Size(428, 208)
        Me.LicencePage.TabIndex = 15
        Me.LicencePage.Title = ResourceStrings.GetString(-95965430)
        '
        'LicenceInfoLabel
        '
        Me.LicenceInfoLabel.Location = New System.Drawing.Point(19, 83)
        Me.LicenceInfoLabel.Name = ResourceStrings.GetString(-95965208)
        Me.LicenceInfoLabel.Size = New System.Drawing.Size(435, 168)
        Me.LicenceInfoLabel.TabIndex = 5
        Me.LicenceInfoLabel.Text = ResourceStrings.GetString(-95965234)
        '
        'LicenceEmailPage
        '
        Me.LicenceEmailPage.Controls.Add(Me.LicenceEmailResultLabel)
        Me.LicenceEmailPage.Controls.Add(Me.LicenceEmailCaptionLabel)
        Me.LicenceEmailPage.Controls.Add(Me.LicenceEmailProgress)
        Me.LicenceEmailPage.Description = ResourceStrings.GetString(-95965673)
        Me.LicenceEmailPage.Location = New System.Drawing.Point(0, 0)
        Me.LicenceEmailPage.Name = ResourceStrings.GetString(-95965459)
        Me.LicenceEmailPage.Size = New System.Drawing.Size(428, 208)
        Me.LicenceEmailPage.TabIndex = 21
        Me.LicenceEmailPage.Title = ResourceStrings.GetString(-95965495)
        '
        'LicenceEmailResultLabel
        '
        Me.LicenceEmailResultLabel.ForeColor = System.Drawing.Color.Red
        Me.LicenceEmailResultLabel.Location = New System.Drawing.Point(19, 158)
        Me.LicenceEmailResultLabel.Name = ResourceStrings.GetString(-95965528)
        Me.LicenceEmailResultLabel.Size = New System.Drawing.Size(432, 56)
        Me.LicenceEmailResultLabel.TabIndex = 13
        '
        'LicenceEmailCaptionLabel
        '
        Me.LicenceEmailCaptionLabel.Location = New System.Drawing.Point(19, 84)
        Me.LicenceEmailCaptionLabel.Name = ResourceStrings.GetString(-95965563)
        Me.LicenceEmailCaptionLabel.Size = New System.Drawing.Size(373, 16)
        Me.LicenceEmailCaptionLabel.TabIndex = 12
        Me.LicenceEmailCaptionLabel.Text = ResourceStrings.GetString(-95966849)
        '
        'LicenceEmailProgress
        '
        Me.LicenceEmailProgress.Location = New System.Drawing.Point(15, 104)
        Me.LicenceEmailProgress.Name = ResourceStrings.GetString(-95966927)
        Me.LicenceEmailProgress.Size = New System.Drawing.Size(436, 20)
        Me.LicenceEmailProgress.Step = 5
        Me.LicenceEmailProgress.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.LicenceEmailProgress.TabIndex = 11
        '
        'DatabaseSetupPage
        '
        Me.DatabaseSetupPage.Controls.Add(Me.DatabaseTypeLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.TrustedAuthRadio)
        Me.DatabaseSetupPage.Controls.Add(Me.SqlAuthRadio)
        Me.DatabaseSetupPage.Controls.Add(Me.AdvancedOptionsCheck)
        Me.DatabaseSetupPage.Controls.Add(Me.DataSourceLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.AdvancedLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.AdvancedPasswordBox)
        Me.DatabaseSetupPage.Controls.Add(Me.ServerLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.DatabaseSetupPasswordBox)
        Me.DatabaseSetupPage.Controls.Add(Me.DatabaseNameLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.DatabaseNameBox)
        Me.DatabaseSetupPage.Controls.Add(Me.HostLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.HostBox)
        Me.DatabaseSetupPage.Controls.Add(Me.AdminLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.LoginNameLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.LoginNameBox)
        Me.DatabaseSetupPage.Controls.Add(Me.PasswordLabel)
        Me.DatabaseSetupPage.Controls.Add(Me.PasswordBox)
        Me.DatabaseSetupPage.Description = ResourceStrings.GetString(-95966931)
        Me.DatabaseSetupPage.Location = New System.Drawing.Point(0, 0)
        Me.DatabaseSetupPage.Name = ResourceStrings.GetString(-95966743)
        Me.DatabaseSetupPage.Size = New System.Drawing.Size(466, 318)
        Me.DatabaseSetupPage.TabIndex = 14
        Me.DatabaseSetupPage.Title = ResourceStrings.GetString(-95966778)
        '
        'DatabaseTypeLabel
        '
        Me.DatabaseTypeLabel.AutoSize = True
        Me.DatabaseTypeLabel.Location = New System.Drawing.Point(61, 105)
        Me.DatabaseTypeLabel.Name = ResourceStrings.GetString(-95969371)
        Me.DatabaseTypeLabel.Size = New System.Drawing.Size(117, 13)
        Me.DatabaseTypeLabel.TabIndex = 48
        Me.DatabaseTypeLabel.Text = ResourceStrings.GetString(-95966816)
        '
        'TrustedAuthRadio
        '
        Me.TrustedAuthRadio.AutoSize = True
        Me.TrustedAuthRadio.Location = New System.Drawing.Point(260, 103)
        Me.TrustedAuthRadio.Name = ResourceStrings.GetString(-95966819)
        Me.TrustedAuthRadio.Size = New System.Drawing.Size(69, 17)
        Me.TrustedAuthRadio.TabIndex = 47
        Me.TrustedAuthRadio.TabStop = True
        Me.TrustedAuthRadio.Text = ResourceStrings.GetString(-96002582)
        Me.TrustedAuthRadio.UseVisualStyleBackColor = True
        '
        'SqlAuthRadio
        '
        Me.SqlAuthRadio.AutoSize = True
        Me.SqlAuthRadio.Location = New System.Drawing.Point(195, 103)
        Me.SqlAuthRadio.Name = ResourceStrings.GetString(-95966834)
        Me.SqlAuthRadio.Size = New System.Drawing.Size(55, 17)
        Me.SqlAuthRadio.TabIndex = 46
        Me.SqlAuthRadio.TabStop = True
        Me.SqlAuthRadio.Text = ResourceStrings.GetString(-95967109)
        Me.SqlAuthRadio.UseVisualStyleBackColor = True
        '
        'AdvancedOptionsCheck
        '
        Me.AdvancedOptionsCheck.AutoSize = True
        Me.AdvancedOptionsCheck.Location = New System.Drawing.Point(195, 285)
        Me.AdvancedOptionsCheck.Name = ResourceStrings.GetString(-95967130)
        Me.AdvancedOptionsCheck.Size = New System.Drawing.Size(15, 14)
        Me.AdvancedOptionsCheck.TabIndex = 45
        Me.AdvancedOptionsCheck.UseVisualStyleBackColor = True
        '
        'DataSourceLabel
        '
        Me.DataSourceLabel.AutoSize = True
        Me.DataSourceLabel.Location = New System.Drawing.Point(22, 73)
        Me.DataSourceLabel.Name = ResourceStrings.GetString(-95972113)
        Me.DataSourceLabel.Size = New System.Drawing.Size(383, 13)
        Me.DataSourceLabel.TabIndex = 44
        Me.DataSourceLabel.Text = ResourceStrings.GetString(-95967146)
        '
        'AdvancedLabel
        '
        Me.AdvancedLabel.AutoSize = True
        Me.AdvancedLabel.Location = New System.Drawing.Point(81, 259)
        Me.AdvancedLabel.Name = ResourceStrings.GetString(-95970142)
        Me.AdvancedLabel.Size = New System.Drawing.Size(97, 13)
        Me.AdvancedLabel.TabIndex = 42
        Me.AdvancedLabel.Text = ResourceStrings.GetString(-95966992)
        '
        'AdvancedPasswordBox
        '
        Me.AdvancedPasswordBox.Location = New System.Drawing.Point(195, 256)
        Me.AdvancedPasswordBox.MaxLength = 255
        Me.AdvancedPasswordBox.Name = ResourceStrings.GetString(-95966999)
        Me.AdvancedPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.AdvancedPasswordBox.Size = New System.Drawing.Size(173, 20)
        Me.AdvancedPasswordBox.TabIndex = 43
        '
        'ServerLabel
        '
        Me.ServerLabel.AutoSize = True
        Me.ServerLabel.Location = New System.Drawing.Point(118, 233)
        Me.ServerLabel.Name = ResourceStrings.GetString(-95970233)
        Me.ServerLabel.Size = New System.Drawing.Size(60, 13)
        Me.ServerLabel.TabIndex = 40
        Me.ServerLabel.Text = ResourceStrings.GetString(-95967034)
        '
        'DatabaseSetupPasswordBox
        '
        Me.DatabaseSetupPasswordBox.Location = New System.Drawing.Point(195, 230)
        Me.DatabaseSetupPasswordBox.MaxLength = 255
        Me.DatabaseSetupPasswordBox.Name = ResourceStrings.GetString(-95967049)
        Me.DatabaseSetupPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.DatabaseSetupPasswordBox.Size = New System.Drawing.Size(173, 20)
        Me.DatabaseSetupPasswordBox.TabIndex = 41
        '
        'DatabaseNameLabel
        '
        Me.DatabaseNameLabel.AutoSize = True
        Me.DatabaseNameLabel.Location = New System.Drawing.Point(92, 207)
        Me.DatabaseNameLabel.Name = ResourceStrings.GetString(-95972049)
        Me.DatabaseNameLabel.Size = New System.Drawing.Size(86, 13)
        Me.DatabaseNameLabel.TabIndex = 38
        Me.DatabaseNameLabel.Text = ResourceStrings.GetString(-95967059)
        '
        'DatabaseNameBox
        '
        Me.DatabaseNameBox.Location = New System.Drawing.Point(195, 204)
        Me.DatabaseNameBox.MaxLength = 255
        Me.DatabaseNameBox.Name = ResourceStrings.GetString(-95967102)
        Me.DatabaseNameBox.Size = New System.Drawing.Size(173, 20)
        Me.DatabaseNameBox.TabIndex = 39
        '
        'HostLabel
        '
        Me.HostLabel.AutoSize = True
        Me.HostLabel.Location = New System.Drawing.Point(81, 129)
        Me.HostLabel.Name = ResourceStrings.GetString(-95971916)
        Me.HostLabel.Size = New System.Drawing.Size(97, 13)
        Me.HostLabel.TabIndex = 36
        Me.HostLabel.Text = ResourceStrings.GetString(-95966345)
        '
        'HostBox
        '
        Me.HostBox.Location = New System.Drawing.Point(195, 126)
        Me.HostBox.MaxLength = 255
        Me.HostBox.Name = ResourceStrings.GetString(-95966384)
        Me.HostBox.Size = New System.Drawing.Size(173, 20)
        Me.HostBox.TabIndex = 37
        '
        'AdminLabel
        '
        Me.AdminLabel.AutoSize = True
        Me.AdminLabel.Location = New System.Drawing.Point(104, 286)
        Me.AdminLabel.Name = ResourceStrings.GetString(-95966390)
        Me.AdminLabel.Size = New System.Drawing.Size(74, 13)
        Me.AdminLabel.TabIndex = 34
        Me.AdminLabel.Text = ResourceStrings.GetString(-95966406)
        '
        'LoginNameLabel
        '
        Me.LoginNameLabel.AutoSize = True
        Me.LoginNameLabel.Location = New System.Drawing.Point(113, 155)
        Me.LoginNameLabel.Name = ResourceStrings.GetString(-95969488)
        Me.LoginNameLabel.Size = New System.Drawing.Size(65, 13)
        Me.LoginNameLabel.TabIndex = 32
        Me.LoginNameLabel.Text = ResourceStrings.GetString(-95966420)
        '
        'LoginNameBox
        '
        Me.LoginNameBox.Location = New System.Drawing.Point(195, 152)
        Me.LoginNameBox.MaxLength = 255
        Me.LoginNameBox.Name = ResourceStrings.GetString(-95966434)
        Me.LoginNameBox.Size = New System.Drawing.Size(173, 20)
        Me.LoginNameBox.TabIndex = 33
        '
        'PasswordLabel
        '
        Me.PasswordLabel.AutoSize = True
        Me.PasswordLabel.Location = New System.Drawing.Point(102, 182)
        Me.PasswordLabel.Name = ResourceStrings.GetString(-95969827)
        Me.PasswordLabel.Size = New System.Drawing.Size(76, 13)
        Me.PasswordLabel.TabIndex = 30
        Me.PasswordLabel.Text = ResourceStrings.GetString(-95966224)
        '
        'PasswordBox
        '
        Me.PasswordBox.Location = New System.Drawing.Point(195, 179)
        Me.PasswordBox.MaxLength = 255
        Me.PasswordBox.Name = ResourceStrings.GetString(-95966236)
        Me.PasswordBox.Size = New System.Drawing.Size(173, 20)
        Me.PasswordBox.TabIndex = 31
        '
        'PortPage
        '
        Me.PortPage.Controls.Add(Me.PortDescriptionLabel)
        Me.PortPage.Controls.Add(Me.PortLabel)
        Me.PortPage.Controls.Add(Me.PortBox)
        Me.PortPage.Description = ResourceStrings.GetString(-95966248)
        Me.PortPage.Location = New System.Drawing.Point(0, 0)
        Me.PortPage.Name = ResourceStrings.GetString(-95966327)
        Me.PortPage.Size = New System.Drawing.Size(466, 318)
        Me.PortPage.TabIndex = 18
        Me.PortPage.Title = ResourceStrings.GetString(-95966597)
        '
        'PortDescriptionLabel
        '
        Me.PortDescriptionLabel.AutoSize = True
        Me.PortDescriptionLabel.Location = New System.Drawing.Point(38, 87)
        Me.PortDescriptionLabel.Name = ResourceStrings.GetString(-95966628)
        Me.PortDescriptionLabel.Size = New System.Drawing.Size(393, 52)
        Me.PortDescriptionLabel.TabIndex = 30
        Me.PortDescriptionLabel.Text = ResourceStrings.GetString(-95966670)
        '
        'PortLabel
        '
        Me.PortLabel.AutoSize = True
        Me.PortLabel.Location = New System.Drawing.Point(122, 154)
        Me.PortLabel.Name = ResourceStrings.GetString(-95966592)
        Me.PortLabel.Size = New System.Drawing.Size(56, 13)
        Me.PortLabel.TabIndex = 28
        Me.PortLabel.Text = ResourceStrings.GetString(-95967887)
        '
        'PortBox
        '
        Me.PortBox.Location = New System.Drawing.Point(195, 151)
        Me.PortBox.MaxLength = 255
        Me.PortBox.Name = ResourceStrings.GetString(-95967902)
        Me.PortBox.Size = New System.Drawing.Size(173, 20)
        Me.PortBox.TabIndex = 29
        '
        'ServerCredentialsPage
        '
        Me.ServerCredentialsPage.Controls.Add(Me.ServerAddressLabel)
        Me.ServerCredentialsPage.Controls.Add(Me.ServerPasswordLabel)
        Me.ServerCredentialsPage.Controls.Add(Me.ServerPasswordBox)
        Me.ServerCredentialsPage.Controls.Add(Me.ServerUserLabel)
        Me.ServerCredentialsPage.Controls.Add(Me.ServerUserBox)
        Me.ServerCredentialsPage.Description = ResourceStrings.GetString(-95967917)
        Me.ServerCredentialsPage.Location = New System.Drawing.Point(0, 0)
        Me.ServerCredentialsPage.Name = ResourceStrings.GetString(-95967981)
        Me.ServerCredentialsPage.Size = New System.Drawing.Size(466, 318)
        Me.ServerCredentialsPage.TabIndex = 25
        Me.ServerCredentialsPage.Title = ResourceStrings.GetString(-95967989)
        '
        'ServerAddressLabel
        '
        Me.ServerAddressLabel.AutoSize = True
        Me.ServerAddressLabel.Location = New System.Drawing.Point(21, 80)
        Me.ServerAddressLabel.Name = ResourceStrings.GetString(-95967767)
        Me.ServerAddressLabel.Size = New System.Drawing.Size(299, 13)
        Me.ServerAddressLabel.TabIndex = 37
        Me.ServerAddressLabel.Text = ResourceStrings.GetString(-95967785)
        '
        'ServerPasswordLabel
        '
        Me.ServerPasswordLabel.AutoSize = True
        Me.ServerPasswordLabel.Location = New System.Drawing.Point(104, 189)
        Me.ServerPasswordLabel.Name = ResourceStrings.GetString(-95967872)
        Me.ServerPasswordLabel.Size = New System.Drawing.Size(60, 13)
        Me.ServerPasswordLabel.TabIndex = 35
        Me.ServerPasswordLabel.Text = ResourceStrings.GetString(-95967034)
        '
        'ServerPasswordBox
        '
        Me.ServerPasswordBox.Location = New System.Drawing.Point(178, 186)
        Me.ServerPasswordBox.MaxLength = 255
        Me.ServerPasswordBox.Name = ResourceStrings.GetString(-95967858)
        Me.ServerPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.ServerPasswordBox.Size = New System.Drawing.Size(173, 20)
        Me.ServerPasswordBox.TabIndex = 36
        '
        'ServerUserLabel
        '
        Me.ServerUserLabel.AutoSize = True
        Me.ServerUserLabel.Location = New System.Drawing.Point(102, 147)
        Me.ServerUserLabel.Name = ResourceStrings.GetString(-95968157)
        Me.ServerUserLabel.Size = New System.Drawing.Size(62, 13)
        Me.ServerUserLabel.TabIndex = 33
        Me.ServerUserLabel.Text = ResourceStrings.GetString(-95968175)
        '
        'ServerUserBox
        '
        Me.ServerUserBox.Location = New System.Drawing.Point(178, 144)
        Me.ServerUserBox.MaxLength = 255
        Me.ServerUserBox.Name = ResourceStrings.GetString(-95968190)
        Me.ServerUserBox.Size = New System.Drawing.Size(173, 20)
        Me.ServerUserBox.TabIndex = 34
        '
        'LicenceFilePage
        '
        Me.LicenceFilePage.Controls.Add(Me.LicenceAdvanceButton)
        Me.LicenceFilePage.Controls.Add(Me.BrowseLicenceButton)
        Me.LicenceFilePage.Controls.Add(Me.LicenceFileLabel)
        Me.LicenceFilePage.Controls.Add(Me.LicenceFileBox)
        Me.LicenceFilePage.Description = ResourceStrings.GetString(-95968201)
        Me.LicenceFilePage.Location = New System.Drawing.Point(0, 0)
        Me.LicenceFilePage.Name = ResourceStrings.GetString(-95968226)
        Me.LicenceFilePage.Size = New System.Drawing.Size(466, 318)
        Me.LicenceFilePage.TabIndex = 24
        Me.LicenceFilePage.Title = ResourceStrings.GetString(-95968006)
        '
        'LicenceAdvanceButton
        '
        Me.LicenceAdvanceButton.Location = New System.Drawing.Point(298, 259)
        Me.LicenceAdvanceButton.Name = ResourceStrings.GetString(-95968017)
        Me.LicenceAdvanceButton.Size = New System.Drawing.Size(73, 23)
        Me.LicenceAdvanceButton.TabIndex = 37
        Me.LicenceAdvanceButton.Text = ResourceStrings.GetString(-95968064)
        Me.LicenceAdvanceButton.UseVisualStyleBackColor = True
        '
        'BrowseLicenceButton
        '
        Me.BrowseLicenceButton.Location = New System.Drawing.Point(425, 93)
        Me.BrowseLicenceButton.Name = ResourceStrings.GetString(-95968050)
        Me.BrowseLicenceButton.Size = New System.Drawing.Size(28, 23)
        Me.BrowseLicenceButton.TabIndex = 34
        Me.BrowseLicenceButton.Text = ResourceStrings.GetString(-95968084)
        Me.BrowseLicenceButton.UseVisualStyleBackColor = True
        '
        'LicenceFileLabel
        '
        Me.LicenceFileLabel.AutoSize = True
        Me.LicenceFileLabel.Location = New System.Drawing.Point(38, 98)
        Me.LicenceFileLabel.Name = ResourceStrings.GetString(-95968106)
        Me.LicenceFileLabel.Size = New System.Drawing.Size(61, 13)
        Me.LicenceFileLabel.TabIndex = 32
        Me.LicenceFileLabel.Text = ResourceStrings.GetString(-95968124)
        '
        'LicenceFileBox
        '
        Me.LicenceFileBox.Location = New System.Drawing.Point(114, 95)
        Me.LicenceFileBox.MaxLength = 255
        Me.LicenceFileBox.Name = ResourceStrings.GetString(-95967370)
        Me.LicenceFileBox.Size = New System.Drawing.Size(305, 20)
        Me.LicenceFileBox.TabIndex = 33
        '
        'UserCredentialsPage
        '
        Me.UserCredentialsPage.Controls.Add(Me.CredentialsIntroLabel)
        Me.UserCredentialsPage.Controls.Add(Me.CredentialsUserLabel)
        Me.UserCredentialsPage.Controls.Add(Me.UserCredentialsPasswordBox)
        Me.UserCredentialsPage.Controls.Add(Me.UserCredentialsPasswordLabel)
        Me.UserCredentialsPage.Controls.Add(Me.CredentialsUserBox)
        Me.UserCredentialsPage.Description = ResourceStrings.GetString(-95967381)
        Me.UserCredentialsPage.Location = New System.Drawing.Point(0, 0)
        Me.UserCredentialsPage.Name = ResourceStrings.GetString(-95967469)
        Me.UserCredentialsPage.Size = New System.Drawing.Size(466, 318)
        Me.UserCredentialsPage.TabIndex = 23
        Me.UserCredentialsPage.Title = ResourceStrings.GetString(-95967245)
        '
        'CredentialsIntroLabel
        '
        Me.CredentialsIntroLabel.AutoSize = True
        Me.CredentialsIntroLabel.Location = New System.Drawing.Point(21, 80)
        Me.CredentialsIntroLabel.Name = ResourceStrings.GetString(-95967271)
        Me.CredentialsIntroLabel.Size = New System.Drawing.Size(339, 13)
        Me.CredentialsIntroLabel.TabIndex = 32
        Me.CredentialsIntroLabel.Text = ResourceStrings.GetString(-95967289)
        '
        'CredentialsUserLabel
        '
        Me.CredentialsUserLabel.AutoSize = True
        Me.CredentialsUserLabel.Location = New System.Drawing.Point(104, 189)
        Me.CredentialsUserLabel.Name = ResourceStrings.GetString(-95967624)
        Me.CredentialsUserLabel.Size = New System.Drawing.Size(60, 13)
        Me.CredentialsUserLabel.TabIndex = 30
        Me.CredentialsUserLabel.Text = ResourceStrings.GetString(-95967034)
        '
        'UserCredentialsPasswordBox
        '
        Me.UserCredentialsPasswordBox.Location = New System.Drawing.Point(178, 186)
        Me.UserCredentialsPasswordBox.MaxLength = 255
        Me.UserCredentialsPasswordBox.Name = ResourceStrings.GetString(-95967642)
        Me.UserCredentialsPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.UserCredentialsPasswordBox.Size = New System.Drawing.Size(173, 20)
        Me.UserCredentialsPasswordBox.TabIndex = 31
        '
        'UserCredentialsPasswordLabel
        '
        Me.UserCredentialsPasswordLabel.AutoSize = True
        Me.UserCredentialsPasswordLabel.Location = New System.Drawing.Point(102, 147)
        Me.UserCredentialsPasswordLabel.Name = ResourceStrings.GetString(-95967649)
        Me.UserCredentialsPasswordLabel.Size = New System.Drawing.Size(62, 13)
        Me.UserCredentialsPasswordLabel.TabIndex = 28
        Me.UserCredentialsPasswordLabel.Text = ResourceStrings.GetString(-95968175)
        '
        'CredentialsUserBox
        '
        Me.CredentialsUserBox.Location = New System.Drawing.Point(178, 144)
        Me.CredentialsUserBox.MaxLength = 255
        Me.CredentialsUserBox.Name = ResourceStrings.GetString(-95967667)
        Me.CredentialsUserBox.Size = New System.Drawing.Size(173, 20)
        Me.CredentialsUserBox.TabIndex = 29
        '
        'DataFolderPage
        '
        Me.DataFolderPage.Controls.Add(Me.SkipButton)
        Me.DataFolderPage.Controls.Add(Me.DataFolderSizeLabel)
        Me.DataFolderPage.Controls.Add(Me.DataFolderStatusLabel)
        Me.DataFolderPage.Controls.Add(Me.DataFolderHintLabel)
        Me.DataFolderPage.Controls.Add(Me.DataFolderLabel)
        Me.DataFolderPage.Controls.Add(Me.BrowseDataFolderButton)
        Me.DataFolderPage.Controls.Add(Me.DataFolderTextLabel)
        Me.DataFolderPage.Controls.Add(Me.DataFolderBox)
        Me.DataFolderPage.Description = ResourceStrings.GetString(-95967706)
        Me.DataFolderPage.Location = New System.Drawing.Point(0, 0)
        Me.DataFolderPage.Name = ResourceStrings.GetString(-95967491)
        Me.DataFolderPage.Size = New System.Drawing.Size(466, 318)
        Me.DataFolderPage.TabIndex = 22
        Me.DataFolderPage.Title = ResourceStrings.GetString(-95967551)
        '
        'SkipButton
        '
        Me.SkipButton.Location = New System.Drawing.Point(298, 259)
        Me.SkipButton.Name = ResourceStrings.GetString(-95967554)
        Me.SkipButton.Size = New System.Drawing.Size(73, 23)
        Me.SkipButton.TabIndex = 36
        Me.SkipButton.Text = ResourceStrings.GetString(-95968064)
        Me.SkipButton.UseVisualStyleBackColor = True
        '
        'DataFolderSizeLabel
        '
        Me.DataFolderSizeLabel.AutoSize = True
        Me.DataFolderSizeLabel.Location = New System.Drawing.Point(111, 137)
        Me.DataFolderSizeLabel.Name = ResourceStrings.GetString(-95967597)
        Me.DataFolderSizeLabel.Size = New System.Drawing.Size(0, 13)
        Me.DataFolderSizeLabel.TabIndex = 35
        Me.DataFolderSizeLabel.UseMnemonic = False
        '
        'DataFolderStatusLabel
        '
        Me.DataFolderStatusLabel.AutoSize = True
        Me.DataFolderStatusLabel.Location = New System.Drawing.Point(111, 164)
        Me.DataFolderStatusLabel.Name = ResourceStrings.GetString(-95967601)
        Me.DataFolderStatusLabel.Size = New System.Drawing.Size(0, 13)
        Me.DataFolderStatusLabel.TabIndex = 34
        '
        'DataFolderHintLabel
        '
        Me.DataFolderHintLabel.AutoSize = True
        Me.DataFolderHintLabel.Location = New System.Drawing.Point(57, 164)
        Me.DataFolderHintLabel.Name = ResourceStrings.GetString(-95972286)
        Me.DataFolderHintLabel.Size = New System.Drawing.Size(42, 13)
        Me.DataFolderHintLabel.TabIndex = 33
        Me.DataFolderHintLabel.Text = ResourceStrings.GetString(-95968921)
        '
        'DataFolderLabel
        '
        Me.DataFolderLabel.AutoSize = True
        Me.DataFolderLabel.Location = New System.Drawing.Point(19, 137)
        Me.DataFolderLabel.Name = ResourceStrings.GetString(-95970565)
        Me.DataFolderLabel.Size = New System.Drawing.Size(80, 13)
        Me.DataFolderLabel.TabIndex = 32
        Me.DataFolderLabel.Text = ResourceStrings.GetString(-95968939)
        '
        'BrowseDataFolderButton
        '
        Me.BrowseDataFolderButton.Location = New System.Drawing.Point(425, 93)
        Me.BrowseDataFolderButton.Name = ResourceStrings.GetString(-95968952)
        Me.BrowseDataFolderButton.Size = New System.Drawing.Size(28, 23)
        Me.BrowseDataFolderButton.TabIndex = 31
        Me.BrowseDataFolderButton.Text = ResourceStrings.GetString(-95968084)
        Me.BrowseDataFolderButton.UseVisualStyleBackColor = True
        '
        'DataFolderTextLabel
        '
        Me.DataFolderTextLabel.AutoSize = True
        Me.DataFolderTextLabel.Location = New System.Drawing.Point(38, 98)
        Me.DataFolderTextLabel.Name = ResourceStrings.GetString(-95968982)
        Me.DataFolderTextLabel.Size = New System.Drawing.Size(61, 13)
        Me.DataFolderTextLabel.TabIndex = 29
        Me.DataFolderTextLabel.Text = ResourceStrings.GetString(-95968124)
        '
        'DataFolderBox
        '
        Me.DataFolderBox.Location = New System.Drawing.Point(114, 95)
        Me.DataFolderBox.MaxLength = 255
        Me.DataFolderBox.Name = ResourceStrings.GetString(-95969000)
        Me.DataFolderBox.Size = New System.Drawing.Size(305, 20)
        Me.DataFolderBox.TabIndex = 30
        '
        'CredentialsPage
        '
        Me.CredentialsPage.Controls.Add(Me.ConnectionHeaderLabel)
        Me.CredentialsPage.Controls.Add(Me.ConfirmLabel)
        Me.CredentialsPage.Controls.Add(Me.CredentialsPasswordBox)
        Me.CredentialsPage.Controls.Add(Me.UserLabel)
        Me.CredentialsPage.Controls.Add(Me.UserBox)
        Me.CredentialsPage.Description = ResourceStrings.GetString(-95968783)
        Me.CredentialsPage.Location = New System.Drawing.Point(0, 0)
        Me.CredentialsPage.Name = ResourceStrings.GetString(-95968838)
        Me.CredentialsPage.Size = New System.Drawing.Size(466, 318)
        Me.CredentialsPage.TabIndex = 17
        Me.CredentialsPage.Title = ResourceStrings.GetString(-95968869)
        '
        'ConnectionHeaderLabel
        '
        Me.ConnectionHeaderLabel.AutoSize = True
        Me.ConnectionHeaderLabel.Location = New System.Drawing.Point(21, 80)
        Me.ConnectionHeaderLabel.Name = ResourceStrings.GetString(-95969182)
        Me.ConnectionHeaderLabel.Size = New System.Drawing.Size(391, 39)
        Me.ConnectionHeaderLabel.TabIndex = 27
        Me.ConnectionHeaderLabel.Text = ResourceStrings.GetString(-95969191)
        '
        'ConfirmLabel
        '
        Me.ConfirmLabel.AutoSize = True
        Me.ConfirmLabel.Location = New System.Drawing.Point(104, 189)
        Me.ConfirmLabel.Name = ResourceStrings.GetString(-95969098)
        Me.ConfirmLabel.Size = New System.Drawing.Size(60, 13)
        Me.ConfirmLabel.TabIndex = 25
        Me.ConfirmLabel.Text = ResourceStrings.GetString(-95967034)
        '
        'CredentialsPasswordBox
        '
        Me.CredentialsPasswordBox.Location = New System.Drawing.Point(178, 186)
        Me.CredentialsPasswordBox.MaxLength = 255
        Me.CredentialsPasswordBox.Name = ResourceStrings.GetString(-95969109)
        Me.CredentialsPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.CredentialsPasswordBox.Size = New System.Drawing.Size(173, 20)
        Me.CredentialsPasswordBox.TabIndex = 26
        '
        'UserLabel
        '
        Me.UserLabel.AutoSize = True
        Me.UserLabel.Location = New System.Drawing.Point(102, 147)
        Me.UserLabel.Name = ResourceStrings.GetString(-95969152)
        Me.UserLabel.Size = New System.Drawing.Size(62, 13)
        Me.UserLabel.TabIndex = 23
        Me.UserLabel.Text = ResourceStrings.GetString(-95968175)
        '
        'UserBox
        '
        Me.UserBox.Location = New System.Drawing.Point(178, 144)
        Me.UserBox.MaxLength = 255
        Me.UserBox.Name = ResourceStrings.GetString(-95968395)
        Me.UserBox.Size = New System.Drawing.Size(173, 20)
        Me.UserBox.TabIndex = 24
        '
        'InstallPathPage
        '
        Me.InstallPathPage.Controls.Add(Me.HintLabel)
        Me.InstallPathPage.Controls.Add(Me.NameLabel)
        Me.InstallPathPage.Controls.Add(Me.BrowseFolderButton)
        Me.InstallPathPage.Controls.Add(Me.AdvanceButton)
        Me.InstallPathPage.Controls.Add(Me.FolderStatusLabel)
        Me.InstallPathPage.Controls.Add(Me.FolderDetailLabel)
        Me.InstallPathPage.Controls.Add(Me.FolderLabel)
        Me.InstallPathPage.Controls.Add(Me.FolderBox)
        Me.InstallPathPage.Description = ResourceStrings.GetString(-95968409)
        Me.InstallPathPage.Location = New System.Drawing.Point(0, 0)
        Me.InstallPathPage.Name = ResourceStrings.GetString(-95968449)
        Me.InstallPathPage.Size = New System.Drawing.Size(466, 318)
        Me.InstallPathPage.TabIndex = 13
        Me.InstallPathPage.Title = ResourceStrings.GetString(-95968508)
        '
        'HintLabel
        '
        Me.HintLabel.AutoSize = True
        Me.HintLabel.Location = New System.Drawing.Point(57, 164)
        Me.HintLabel.Name = ResourceStrings.GetString(-95968286)
        Me.HintLabel.Size = New System.Drawing.Size(42, 13)
        Me.HintLabel.TabIndex = 28
        Me.HintLabel.Text = ResourceStrings.GetString(-95968921)
        '
        'NameLabel
        '
        Me.NameLabel.AutoSize = True
        Me.NameLabel.Location = New System.Drawing.Point(19, 137)
        Me.NameLabel.Name = ResourceStrings.GetString(-95968296)
        Me.NameLabel.Size = New System.Drawing.Size(80, 13)
        Me.NameLabel.TabIndex = 27
        Me.NameLabel.Text = ResourceStrings.GetString(-95968939)
        '
        'BrowseFolderButton
        '
        Me.BrowseFolderButton.Location = New System.Drawing.Point(425, 93)
        Me.BrowseFolderButton.Name = ResourceStrings.GetString(-95968311)
        Me.BrowseFolderButton.Size = New System.Drawing.Size(28, 23)
        Me.BrowseFolderButton.TabIndex = 26
        Me.BrowseFolderButton.Text = ResourceStrings.GetString(-95968084)
        Me.BrowseFolderButton.UseVisualStyleBackColor = True
        '
        'AdvanceButton
        '
        Me.AdvanceButton.Location = New System.Drawing.Point(298, 259)
        Me.AdvanceButton.Name = ResourceStrings.GetString(-95968348)
        Me.AdvanceButton.Size = New System.Drawing.Size(73, 23)
        Me.AdvanceButton.TabIndex = 25
        Me.AdvanceButton.Text = ResourceStrings.GetString(-95968064)
        Me.AdvanceButton.UseVisualStyleBackColor = True
        '
        'FolderStatusLabel
        '
        Me.FolderStatusLabel.AutoSize = True
        Me.FolderStatusLabel.Location = New System.Drawing.Point(111, 164)
        Me.FolderStatusLabel.Name = ResourceStrings.GetString(-95968366)
        Me.FolderStatusLabel.Size = New System.Drawing.Size(0, 13)
        Me.FolderStatusLabel.TabIndex = 24
        '
        'FolderDetailLabel
        '
        Me.FolderDetailLabel.AutoSize = True
        Me.FolderDetailLabel.Location = New System.Drawing.Point(111, 137)
        Me.FolderDetailLabel.Name = ResourceStrings.GetString(-95968381)
        Me.FolderDetailLabel.Size = New System.Drawing.Size(0, 13)
        Me.FolderDetailLabel.TabIndex = 23
        Me.FolderDetailLabel.UseMnemonic = False
        '
        'FolderLabel
        '
        Me.FolderLabel.AutoSize = True
        Me.FolderLabel.Location = New System.Drawing.Point(38, 98)
        Me.FolderLabel.Name = ResourceStrings.GetString(-95968648)
        Me.FolderLabel.Size = New System.Drawing.Size(61, 13)
        Me.FolderLabel.TabIndex = 21
        Me.FolderLabel.Text = ResourceStrings.GetString(-95968124)
        '
        'FolderBox
        '
        Me.FolderBox.Location = New System.Drawing.Point(114, 95)
        Me.FolderBox.MaxLength = 255
        Me.FolderBox.Name = ResourceStrings.GetString(-95968662)
        Me.FolderBox.Size = New System.Drawing.Size(305, 20)
        Me.FolderBox.TabIndex = 22
        '
        'LoginPage
        '
        Me.LoginPage.Controls.Add(Me.ExtraLabel)
        Me.LoginPage.Controls.Add(Me.ExtraBox)
        Me.LoginPage.Controls.Add(Me.UpperLabel)
        Me.LoginPage.Controls.Add(Me.UpperBox)
        Me.LoginPage.Controls.Add(Me.AdvancedCheck)
        Me.LoginPage.Controls.Add(Me.LoginPasswordLabel)
        Me.LoginPage.Controls.Add(Me.LoginPasswordBox)
        Me.LoginPage.Controls.Add(Me.LoginLabel)
        Me.LoginPage.Controls.Add(Me.LoginBox)
        Me.LoginPage.Description = ResourceStrings.GetString(-95968676)
        Me.LoginPage.Location = New System.Drawing.Point(0, 0)
        Me.LoginPage.Name = ResourceStrings.GetString(-95968752)
        Me.LoginPage.Size = New System.Drawing.Size(466, 318)
        Me.LoginPage.TabIndex = 11
        Me.LoginPage.Title = ResourceStrings.GetString(-95968766)
        '
        'ExtraLabel
        '
        Me.ExtraLabel.AutoSize = True
        Me.ExtraLabel.Location = New System.Drawing.Point(61, 243)
        Me.ExtraLabel.Name = ResourceStrings.GetString(-95968753)
        Me.ExtraLabel.Size = New System.Drawing.Size(88, 13)
        Me.ExtraLabel.TabIndex = 28
        Me.ExtraLabel.Text = ResourceStrings.GetString(-95968537)
        Me.ExtraLabel.Visible = False
        '
        'ExtraBox
        '
        Me.ExtraBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Lower
        Me.ExtraBox.Location = New System.Drawing.Point(165, 240)
        Me.ExtraBox.MaxLength = 8
        Me.ExtraBox.Name = ResourceStrings.GetString(-95968545)
        Me.ExtraBox.Size = New System.Drawing.Size(231, 20)
        Me.ExtraBox.TabIndex = 27
        Me.ExtraBox.Visible = False
        '
        'UpperLabel
        '
        Me.UpperLabel.AutoSize = True
        Me.UpperLabel.Location = New System.Drawing.Point(75, 203)
        Me.UpperLabel.Name = ResourceStrings.GetString(-95968585)
        Me.UpperLabel.Size = New System.Drawing.Size(74, 13)
        Me.UpperLabel.TabIndex = 25
        Me.UpperLabel.Text = ResourceStrings.GetString(-95968596)
        Me.UpperLabel.Visible = False
        '
        'UpperBox
        '
        Me.UpperBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.UpperBox.Location = New System.Drawing.Point(165, 200)
        Me.UpperBox.MaxLength = 2
        Me.UpperBox.Name = ResourceStrings.GetString(-95968639)
        Me.UpperBox.Size = New System.Drawing.Size(231, 20)
        Me.UpperBox.TabIndex = 26
        Me.UpperBox.Visible = False
        '
        'AdvancedCheck
        '
        Me.AdvancedCheck.AutoSize = True
        Me.AdvancedCheck.Location = New System.Drawing.Point(165, 171)
        Me.AdvancedCheck.Name = ResourceStrings.GetString(-95961738)
        Me.AdvancedCheck.Size = New System.Drawing.Size(188, 17)
        Me.AdvancedCheck.TabIndex = 24
        Me.AdvancedCheck.Text = ResourceStrings.GetString(-95961745)
        Me.AdvancedCheck.UseVisualStyleBackColor = True
        '
        'LoginPasswordLabel
        '
        Me.LoginPasswordLabel.AutoSize = True
        Me.LoginPasswordLabel.Location = New System.Drawing.Point(89, 138)
        Me.LoginPasswordLabel.Name = ResourceStrings.GetString(-95961802)
        Me.LoginPasswordLabel.Size = New System.Drawing.Size(60, 13)
        Me.LoginPasswordLabel.TabIndex = 22
        Me.LoginPasswordLabel.Text = ResourceStrings.GetString(-95967034)
        '
        'LoginPasswordBox
        '
        Me.LoginPasswordBox.Location = New System.Drawing.Point(165, 135)
        Me.LoginPasswordBox.MaxLength = 255
        Me.LoginPasswordBox.Name = ResourceStrings.GetString(-95961816)
        Me.LoginPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.LoginPasswordBox.Size = New System.Drawing.Size(231, 20)
        Me.LoginPasswordBox.TabIndex = 21
        '
        'LoginLabel
        '
        Me.LoginLabel.AutoSize = True
        Me.LoginLabel.Location = New System.Drawing.Point(70, 98)
        Me.LoginLabel.Name = ResourceStrings.GetString(-95961830)
        Me.LoginLabel.Size = New System.Drawing.Size(79, 13)
        Me.LoginLabel.TabIndex = 19
        Me.LoginLabel.Text = ResourceStrings.GetString(-95961616)
        '
        'LoginBox
        '
        Me.LoginBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Lower
        Me.LoginBox.Location = New System.Drawing.Point(165, 95)
        Me.LoginBox.MaxLength = 255
        Me.LoginBox.Name = ResourceStrings.GetString(-95961626)
        Me.LoginBox.Size = New System.Drawing.Size(231, 20)
        Me.LoginBox.TabIndex = 20
        '
        'FrmSetupWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(466, 366)
        Me.Controls.Add(Me.Wizard)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject(ResourceStrings.GetString(-95969682)), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = ResourceStrings.GetString(-95961636)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = ResourceStrings.GetString(-95961679)
        Me.Wizard.ResumeLayout(False)
        Me.ProgressPage.ResumeLayout(False)
        Me.CreateDatabasePage.ResumeLayout(False)
        Me.ServicePage.ResumeLayout(False)
        Me.LicencePage.ResumeLayout(False)
        Me.LicenceEmailPage.ResumeLayout(False)
        Me.DatabaseSetupPage.ResumeLayout(False)
        Me.DatabaseSetupPage.PerformLayout()
        Me.PortPage.ResumeLayout(False)
        Me.PortPage.PerformLayout()
        Me.ServerCredentialsPage.ResumeLayout(False)
        Me.ServerCredentialsPage.PerformLayout()
        Me.LicenceFilePage.ResumeLayout(False)
        Me.LicenceFilePage.PerformLayout()
        Me.UserCredentialsPage.ResumeLayout(False)
        Me.UserCredentialsPage.PerformLayout()
        Me.DataFolderPage.ResumeLayout(False)
        Me.DataFolderPage.PerformLayout()
        Me.CredentialsPage.ResumeLayout(False)
        Me.CredentialsPage.PerformLayout()
        Me.InstallPathPage.ResumeLayout(False)
        Me.InstallPathPage.PerformLayout()
        Me.LoginPage.ResumeLayout(False)
        Me.LoginPage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Wizard As AdvantageCommonCodeCSharp.Controls.Wizard
    Friend WithEvents FinishPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents LoginPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents WelcomePage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents LoginPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents LoginPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents LoginLabel As System.Windows.Forms.Label
    Friend WithEvents LoginBox As System.Windows.Forms.TextBox
    Friend WithEvents ExtraLabel As System.Windows.Forms.Label
    Friend WithEvents ExtraBox As System.Windows.Forms.TextBox
    Friend WithEvents UpperLabel As System.Windows.Forms.Label
    Friend WithEvents UpperBox As System.Windows.Forms.TextBox
    Friend WithEvents AdvancedCheck As System.Windows.Forms.CheckBox
    Friend WithEvents InstallPathPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents DatabaseSetupPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents LicencePage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents ProgressPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents FolderLabel As System.Windows.Forms.Label
    Friend WithEvents FolderBox As System.Windows.Forms.TextBox
    Friend WithEvents CredentialsPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents FolderStatusLabel As System.Windows.Forms.Label
    Friend WithEvents FolderDetailLabel As System.Windows.Forms.Label
    Friend WithEvents AdvanceButton As System.Windows.Forms.Button
    Friend WithEvents HintLabel As System.Windows.Forms.Label
    Friend WithEvents NameLabel As System.Windows.Forms.Label
    Friend WithEvents BrowseFolderButton As System.Windows.Forms.Button
    Friend WithEvents ConnectionHeaderLabel As System.Windows.Forms.Label
    Friend WithEvents ConfirmLabel As System.Windows.Forms.Label
    Friend WithEvents CredentialsPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents UserLabel As System.Windows.Forms.Label
    Friend WithEvents UserBox As System.Windows.Forms.TextBox
    Friend WithEvents PortPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents PortDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents PortLabel As System.Windows.Forms.Label
    Friend WithEvents PortBox As System.Windows.Forms.TextBox
    Friend WithEvents CreateDatabasePage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Private WithEvents CreateDatabaseCaptionLabel As System.Windows.Forms.Label
    Private WithEvents CreateDatabaseProgress As System.Windows.Forms.ProgressBar
    Private WithEvents CreateDatabaseResultLabel As System.Windows.Forms.Label
    Friend WithEvents ServicePage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Private WithEvents ServiceCaptionLabel As System.Windows.Forms.Label
    Private WithEvents ServiceProgress As System.Windows.Forms.ProgressBar
    Private WithEvents LicenceInfoLabel As System.Windows.Forms.Label
    Friend WithEvents Worker As System.ComponentModel.BackgroundWorker
    Private WithEvents ServiceResultLabel As System.Windows.Forms.Label
    Private WithEvents ProgressResultLabel As System.Windows.Forms.Label
    Private WithEvents ProgressCaptionLabel As System.Windows.Forms.Label
    Private WithEvents ProgressPageBar As System.Windows.Forms.ProgressBar
    Friend WithEvents AdvancedOptionsCheck As System.Windows.Forms.CheckBox
    Friend WithEvents DataSourceLabel As System.Windows.Forms.Label
    Friend WithEvents AdvancedLabel As System.Windows.Forms.Label
    Friend WithEvents AdvancedPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents ServerLabel As System.Windows.Forms.Label
    Friend WithEvents DatabaseSetupPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents DatabaseNameLabel As System.Windows.Forms.Label
    Friend WithEvents DatabaseNameBox As System.Windows.Forms.TextBox
    Friend WithEvents HostLabel As System.Windows.Forms.Label
    Friend WithEvents HostBox As System.Windows.Forms.TextBox
    Friend WithEvents AdminLabel As System.Windows.Forms.Label
    Friend WithEvents LoginNameLabel As System.Windows.Forms.Label
    Friend WithEvents LoginNameBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents PasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents LicenceEmailPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Private WithEvents LicenceEmailCaptionLabel As System.Windows.Forms.Label
    Private WithEvents LicenceEmailProgress As System.Windows.Forms.ProgressBar
    Private WithEvents LicenceEmailResultLabel As System.Windows.Forms.Label
    Friend WithEvents DataFolderPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents DataFolderSizeLabel As System.Windows.Forms.Label
    Friend WithEvents DataFolderStatusLabel As System.Windows.Forms.Label
    Friend WithEvents DataFolderHintLabel As System.Windows.Forms.Label
    Friend WithEvents DataFolderLabel As System.Windows.Forms.Label
    Friend WithEvents BrowseDataFolderButton As System.Windows.Forms.Button
    Friend WithEvents DataFolderTextLabel As System.Windows.Forms.Label
    Friend WithEvents DataFolderBox As System.Windows.Forms.TextBox
    Friend WithEvents UserCredentialsPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents CredentialsIntroLabel As System.Windows.Forms.Label
    Friend WithEvents CredentialsUserLabel As System.Windows.Forms.Label
    Friend WithEvents UserCredentialsPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents UserCredentialsPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents CredentialsUserBox As System.Windows.Forms.TextBox
    Friend WithEvents SkipButton As System.Windows.Forms.Button
    Friend WithEvents ServerCredentialsPage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents LicenceFilePage As AdvantageCommonCodeCSharp.Controls.WizardPage
    Friend WithEvents LicenceAdvanceButton As System.Windows.Forms.Button
    Friend WithEvents BrowseLicenceButton As System.Windows.Forms.Button
    Friend WithEvents LicenceFileLabel As System.Windows.Forms.Label
    Friend WithEvents LicenceFileBox As System.Windows.Forms.TextBox
    Friend WithEvents ServerAddressLabel As System.Windows.Forms.Label
    Friend WithEvents ServerPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents ServerPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents ServerUserLabel As System.Windows.Forms.Label
    Friend WithEvents ServerUserBox As System.Windows.Forms.TextBox
    Friend WithEvents DatabaseTypeLabel As System.Windows.Forms.Label
    Friend WithEvents TrustedAuthRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SqlAuthRadio As System.Windows.Forms.RadioButton

End Class
