<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.ContentPanel = New System.Windows.Forms.Panel()
        Me.RefreshGroup = New System.Windows.Forms.GroupBox()
        Me.RefreshLabel = New System.Windows.Forms.Label()
        Me.RefreshButton = New System.Windows.Forms.Button()
        Me.ResetGroup = New System.Windows.Forms.GroupBox()
        Me.ResetButton = New System.Windows.Forms.Button()
        Me.ResetLabel = New System.Windows.Forms.Label()
        Me.HelpGroup = New System.Windows.Forms.GroupBox()
        Me.HelpLabel = New System.Windows.Forms.Label()
        Me.HelpButton = New System.Windows.Forms.Button()
        Me.WebsiteGroup = New System.Windows.Forms.GroupBox()
        Me.WebsiteLabel = New System.Windows.Forms.Label()
        Me.WebsiteButton = New System.Windows.Forms.Button()
        Me.OperationSixteenGroup = New System.Windows.Forms.GroupBox()
        Me.OperationSixteenLabel = New System.Windows.Forms.Label()
        Me.OperationSixteenButton = New System.Windows.Forms.Button()
        Me.OperationEightGroup = New System.Windows.Forms.GroupBox()
        Me.OperationEightLabel = New System.Windows.Forms.Label()
        Me.OperationEightButton = New System.Windows.Forms.Button()
        Me.OperationTwoGroup = New System.Windows.Forms.GroupBox()
        Me.OperationTwoLabel = New System.Windows.Forms.Label()
        Me.OperationTwoButton = New System.Windows.Forms.Button()
        Me.OperationFourGroup = New System.Windows.Forms.GroupBox()
        Me.OperationFourLabel = New System.Windows.Forms.Label()
        Me.OperationFourButton = New System.Windows.Forms.Button()
        Me.SettingsGroup = New System.Windows.Forms.GroupBox()
        Me.SettingsLabel = New System.Windows.Forms.Label()
        Me.SettingsButton = New System.Windows.Forms.Button()
        Me.FooterPanel = New System.Windows.Forms.Panel()
        Me.OperationOneButton = New System.Windows.Forms.Button()
        Me.AboutButton = New System.Windows.Forms.Button()
        Me.ExitButton = New System.Windows.Forms.Button()
        Me.HeaderPanel = New AdvantageControls.AdvantageHeaderPanel()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.ContentPanel.SuspendLayout()
        Me.RefreshGroup.SuspendLayout()
        Me.ResetGroup.SuspendLayout()
        Me.HelpGroup.SuspendLayout()
        Me.WebsiteGroup.SuspendLayout()
        Me.OperationSixteenGroup.SuspendLayout()
        Me.OperationEightGroup.SuspendLayout()
        Me.OperationTwoGroup.SuspendLayout()
        Me.OperationFourGroup.SuspendLayout()
        Me.SettingsGroup.SuspendLayout()
        Me.FooterPanel.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContentPanel
        '
        Me.ContentPanel.AutoScroll = True
        Me.ContentPanel.AutoSize = True
        Me.ContentPanel.Controls.Add(Me.RefreshGroup)
        Me.ContentPanel.Controls.Add(Me.ResetGroup)
        Me.ContentPanel.Controls.Add(Me.HelpGroup)
        Me.ContentPanel.Controls.Add(Me.WebsiteGroup)
        Me.ContentPanel.Controls.Add(Me.OperationSixteenGroup)
        Me.ContentPanel.Controls.Add(Me.OperationEightGroup)
        Me.ContentPanel.Controls.Add(Me.OperationTwoGroup)
        Me.ContentPanel.Controls.Add(Me.OperationFourGroup)
        Me.ContentPanel.Controls.Add(Me.SettingsGroup)
        Me.ContentPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentPanel.Location = New System.Drawing.Point(0, 80)
        Me.ContentPanel.Name = "ContentPanel"
        Me.ContentPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.ContentPanel.Size = New System.Drawing.Size(713, 618)
        Me.ContentPanel.TabIndex = 13
        '
        'RefreshGroup
        '
        Me.RefreshGroup.Controls.Add(Me.RefreshLabel)
        Me.RefreshGroup.Controls.Add(Me.RefreshButton)
        Me.RefreshGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.RefreshGroup.Location = New System.Drawing.Point(10, 466)
        Me.RefreshGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.RefreshGroup.Name = "RefreshGroup"
        Me.RefreshGroup.Size = New System.Drawing.Size(693, 57)
        Me.RefreshGroup.TabIndex = 9
        Me.RefreshGroup.TabStop = False
        '
        'RefreshLabel
        '
        Me.RefreshLabel.AutoSize = True
        Me.RefreshLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.RefreshLabel.Location = New System.Drawing.Point(20, 23)
        Me.RefreshLabel.Name = "RefreshLabel"
        Me.RefreshLabel.Size = New System.Drawing.Size(313, 16)
        Me.RefreshLabel.TabIndex = 10
        Me.RefreshLabel.Text = ResourceStrings.GetString(-95970583)
        '
        'RefreshButton
        '
        Me.RefreshButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RefreshButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.RefreshButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.RefreshButton.Image = CType(ImageResources.GetWarningBitmap(), System.Drawing.Image)
        Me.RefreshButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.RefreshButton.Location = New System.Drawing.Point(466, 15)
        Me.RefreshButton.Margin = New System.Windows.Forms.Padding(4)
        Me.RefreshButton.Name = "RefreshButton"
        Me.RefreshButton.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.RefreshButton.Size = New System.Drawing.Size(209, 32)
        Me.RefreshButton.TabIndex = 9
        Me.RefreshButton.Text = ResourceStrings.GetString(-95970686)
        Me.RefreshButton.UseVisualStyleBackColor = True
        '
        'ResetGroup
        '
        Me.ResetGroup.Controls.Add(Me.ResetButton)
        Me.ResetGroup.Controls.Add(Me.ResetLabel)
        Me.ResetGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.ResetGroup.Location = New System.Drawing.Point(10, 409)
        Me.ResetGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.ResetGroup.Name = "ResetGroup"
        Me.ResetGroup.Size = New System.Drawing.Size(693, 57)
        Me.ResetGroup.TabIndex = 8
        Me.ResetGroup.TabStop = False
        '
        'ResetButton
        '
        Me.ResetButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ResetButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ResetButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.ResetButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ResetButton.Location = New System.Drawing.Point(466, 15)
        Me.ResetButton.Margin = New System.Windows.Forms.Padding(4)
        Me.ResetButton.Name = "ResetButton"
        Me.ResetButton.Size = New System.Drawing.Size(209, 32)
        Me.ResetButton.TabIndex = 16
        Me.ResetButton.Text = ResourceStrings.GetString(-95972010)
        Me.ResetButton.UseVisualStyleBackColor = True
        '
        'ResetLabel
        '
        Me.ResetLabel.AutoSize = True
        Me.ResetLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.ResetLabel.Location = New System.Drawing.Point(20, 23)
        Me.ResetLabel.Name = "ResetLabel"
        Me.ResetLabel.Size = New System.Drawing.Size(74, 16)
        Me.ResetLabel.TabIndex = 10
        Me.ResetLabel.Text = ResourceStrings.GetString(-95972018)
        '
        'HelpGroup
        '
        Me.HelpGroup.Controls.Add(Me.HelpLabel)
        Me.HelpGroup.Controls.Add(Me.HelpButton)
        Me.HelpGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.HelpGroup.Location = New System.Drawing.Point(10, 352)
        Me.HelpGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.HelpGroup.Name = "HelpGroup"
        Me.HelpGroup.Size = New System.Drawing.Size(693, 57)
        Me.HelpGroup.TabIndex = 7
        Me.HelpGroup.TabStop = False
        Me.HelpGroup.Visible = False
        '
        'HelpLabel
        '
        Me.HelpLabel.AutoSize = True
        Me.HelpLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.HelpLabel.Location = New System.Drawing.Point(20, 23)
        Me.HelpLabel.Name = "HelpLabel"
        Me.HelpLabel.Size = New System.Drawing.Size(156, 16)
        Me.HelpLabel.TabIndex = 10
        Me.HelpLabel.Text = ResourceStrings.GetString(-95972068)
        '
        'HelpButton
        '
        Me.HelpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HelpButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HelpButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.HelpButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.HelpButton.Location = New System.Drawing.Point(466, 15)
        Me.HelpButton.Margin = New System.Windows.Forms.Padding(4)
        Me.HelpButton.Name = "HelpButton"
        Me.HelpButton.Size = New System.Drawing.Size(209, 32)
        Me.HelpButton.TabIndex = 15
        Me.HelpButton.Text = ResourceStrings.GetString(-95971888)
        Me.HelpButton.UseVisualStyleBackColor = True
        '
        'WebsiteGroup
        '
        Me.WebsiteGroup.Controls.Add(Me.WebsiteLabel)
        Me.WebsiteGroup.Controls.Add(Me.WebsiteButton)
        Me.WebsiteGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.WebsiteGroup.Location = New System.Drawing.Point(10, 295)
        Me.WebsiteGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.WebsiteGroup.Name = "WebsiteGroup"
        Me.WebsiteGroup.Size = New System.Drawing.Size(693, 57)
        Me.WebsiteGroup.TabIndex = 6
        Me.WebsiteGroup.TabStop = False
        '
        'WebsiteLabel
        '
        Me.WebsiteLabel.AutoSize = True
        Me.WebsiteLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.WebsiteLabel.Location = New System.Drawing.Point(20, 23)
        Me.WebsiteLabel.Name = "WebsiteLabel"
        Me.WebsiteLabel.Size = New System.Drawing.Size(246, 16)
        Me.WebsiteLabel.TabIndex = 10
        Me.WebsiteLabel.Text = ResourceStrings.GetString(-95971935)
        '
        'WebsiteButton
        '
        Me.WebsiteButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WebsiteButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.WebsiteButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.WebsiteButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.WebsiteButton.Location = New System.Drawing.Point(466, 15)
        Me.WebsiteButton.Margin = New System.Windows.Forms.Padding(4)
        Me.WebsiteButton.Name = "WebsiteButton"
        Me.WebsiteButton.Size = New System.Drawing.Size(209, 32)
        Me.WebsiteButton.TabIndex = 14
        Me.WebsiteButton.Text = ResourceStrings.GetString(-95972254)
        Me.WebsiteButton.UseVisualStyleBackColor = True
        '
        'OperationSixteenGroup
        '
        Me.OperationSixteenGroup.Controls.Add(Me.OperationSixteenLabel)
        Me.OperationSixteenGroup.Controls.Add(Me.OperationSixteenButton)
        Me.OperationSixteenGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.OperationSixteenGroup.Location = New System.Drawing.Point(10, 238)
        Me.OperationSixteenGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.OperationSixteenGroup.Name = "OperationSixteenGroup"
        Me.OperationSixteenGroup.Size = New System.Drawing.Size(693, 57)
        Me.OperationSixteenGroup.TabIndex = 5
        Me.OperationSixteenGroup.TabStop = False
        '
        'OperationSixteenLabel
        '
        Me.OperationSixteenLabel.AutoSize = True
        Me.OperationSixteenLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationSixteenLabel.Location = New System.Drawing.Point(20, 23)
        Me.OperationSixteenLabel.Name = "OperationSixteenLabel"
        Me.OperationSixteenLabel.Size = New System.Drawing.Size(168, 16)
        Me.OperationSixteenLabel.TabIndex = 10
        Me.OperationSixteenLabel.Text = ResourceStrings.GetString(-95972273)
        '
        'OperationSixteenButton
        '
        Me.OperationSixteenButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OperationSixteenButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OperationSixteenButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationSixteenButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.OperationSixteenButton.Location = New System.Drawing.Point(466, 15)
        Me.OperationSixteenButton.Margin = New System.Windows.Forms.Padding(4)
        Me.OperationSixteenButton.Name = "OperationSixteenButton"
        Me.OperationSixteenButton.Size = New System.Drawing.Size(209, 32)
        Me.OperationSixteenButton.TabIndex = 13
        Me.OperationSixteenButton.Text = ResourceStrings.GetString(-95972344)
        Me.OperationSixteenButton.UseVisualStyleBackColor = True
        '
        'OperationEightGroup
        '
        Me.OperationEightGroup.Controls.Add(Me.OperationEightLabel)
        Me.OperationEightGroup.Controls.Add(Me.OperationEightButton)
        Me.OperationEightGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.OperationEightGroup.Location = New System.Drawing.Point(10, 181)
        Me.OperationEightGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.OperationEightGroup.Name = "OperationEightGroup"
        Me.OperationEightGroup.Size = New System.Drawing.Size(693, 57)
        Me.OperationEightGroup.TabIndex = 4
        Me.OperationEightGroup.TabStop = False
        '
        'OperationEightLabel
        '
        Me.OperationEightLabel.AutoSize = True
        Me.OperationEightLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationEightLabel.Location = New System.Drawing.Point(20, 23)
        Me.OperationEightLabel.Name = "OperationEightLabel"
        Me.OperationEightLabel.Size = New System.Drawing.Size(224, 16)
        Me.OperationEightLabel.TabIndex = 10
        Me.OperationEightLabel.Text = ResourceStrings.GetString(-95972132)
        '
        'OperationEightButton
        '
        Me.OperationEightButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OperationEightButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OperationEightButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationEightButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.OperationEightButton.Location = New System.Drawing.Point(466, 15)
        Me.OperationEightButton.Margin = New System.Windows.Forms.Padding(4)
        Me.OperationEightButton.Name = "OperationEightButton"
        Me.OperationEightButton.Size = New System.Drawing.Size(209, 32)
        Me.OperationEightButton.TabIndex = 12
        Me.OperationEightButton.Text = ResourceStrings.GetString(-95972219)
        Me.OperationEightButton.UseVisualStyleBackColor = True
        '
        'OperationTwoGroup
        '
        Me.OperationTwoGroup.Controls.Add(Me.OperationTwoLabel)
        Me.OperationTwoGroup.Controls.Add(Me.OperationTwoButton)
        Me.OperationTwoGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.OperationTwoGroup.Location = New System.Drawing.Point(10, 124)
        Me.OperationTwoGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.OperationTwoGroup.Name = "OperationTwoGroup"
        Me.OperationTwoGroup.Size = New System.Drawing.Size(693, 57)
        Me.OperationTwoGroup.TabIndex = 3
        Me.OperationTwoGroup.TabStop = False
        '
        'OperationTwoLabel
        '
        Me.OperationTwoLabel.AutoSize = True
        Me.OperationTwoLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationTwoLabel.Location = New System.Drawing.Point(20, 23)
        Me.OperationTwoLabel.Name = "OperationTwoLabel"
        Me.OperationTwoLabel.Size = New System.Drawing.Size(237, 16)
        Me.OperationTwoLabel.TabIndex = 10
        Me.OperationTwoLabel.Text = ResourceStrings.GetString(-95971484)
        '
        'OperationTwoButton
        '
        Me.OperationTwoButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OperationTwoButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OperationTwoButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationTwoButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.OperationTwoButton.Location = New System.Drawing.Point(466, 15)
        Me.OperationTwoButton.Margin = New System.Windows.Forms.Padding(4)
        Me.OperationTwoButton.Name = "OperationTwoButton"
        Me.OperationTwoButton.Size = New System.Drawing.Size(209, 32)
        Me.OperationTwoButton.TabIndex = 11
        Me.OperationTwoButton.Text = ResourceStrings.GetString(-95971537)
        Me.OperationTwoButton.UseVisualStyleBackColor = True
        '
        'OperationFourGroup
        '
        Me.OperationFourGroup.Controls.Add(Me.OperationFourLabel)
        Me.OperationFourGroup.Controls.Add(Me.OperationFourButton)
        Me.OperationFourGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.OperationFourGroup.Location = New System.Drawing.Point(10, 67)
        Me.OperationFourGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.OperationFourGroup.Name = "OperationFourGroup"
        Me.OperationFourGroup.Size = New System.Drawing.Size(693, 57)
        Me.OperationFourGroup.TabIndex = 2
        Me.OperationFourGroup.TabStop = False
        '
        'OperationFourLabel
        '
        Me.OperationFourLabel.AutoSize = True
        Me.OperationFourLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationFourLabel.Location = New System.Drawing.Point(20, 23)
        Me.OperationFourLabel.Name = "OperationFourLabel"
        Me.OperationFourLabel.Size = New System.Drawing.Size(145, 16)
        Me.OperationFourLabel.TabIndex = 10
        Me.OperationFourLabel.Text = ResourceStrings.GetString(-95971569)
        '
        'OperationFourButton
        '
        Me.OperationFourButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OperationFourButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OperationFourButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationFourButton.Image = CType(ImageResources.GetWarningBitmap(), System.Drawing.Image)
        Me.OperationFourButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.OperationFourButton.Location = New System.Drawing.Point(466, 15)
        Me.OperationFourButton.Margin = New System.Windows.Forms.Padding(4)
        Me.OperationFourButton.Name = "OperationFourButton"
        Me.OperationFourButton.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.OperationFourButton.Size = New System.Drawing.Size(209, 32)
        Me.OperationFourButton.TabIndex = 10
        Me.OperationFourButton.Text = ResourceStrings.GetString(-95971382)
        Me.OperationFourButton.UseVisualStyleBackColor = True
        '
        'SettingsGroup
        '
        Me.SettingsGroup.Controls.Add(Me.SettingsLabel)
        Me.SettingsGroup.Controls.Add(Me.SettingsButton)
        Me.SettingsGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.SettingsGroup.Location = New System.Drawing.Point(10, 10)
        Me.SettingsGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.SettingsGroup.Name = "SettingsGroup"
        Me.SettingsGroup.Size = New System.Drawing.Size(693, 57)
        Me.SettingsGroup.TabIndex = 1
        Me.SettingsGroup.TabStop = False
        '
        'SettingsLabel
        '
        Me.SettingsLabel.AutoSize = True
        Me.SettingsLabel.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.SettingsLabel.Location = New System.Drawing.Point(20, 23)
        Me.SettingsLabel.Name = "SettingsLabel"
        Me.SettingsLabel.Size = New System.Drawing.Size(142, 16)
        Me.SettingsLabel.TabIndex = 10
        Me.SettingsLabel.Text = ResourceStrings.GetString(-95971419)
        '
        'SettingsButton
        '
        Me.SettingsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SettingsButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SettingsButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.SettingsButton.Image = CType(ImageResources.GetWarningBitmap(), System.Drawing.Image)
        Me.SettingsButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.SettingsButton.Location = New System.Drawing.Point(466, 15)
        Me.SettingsButton.Margin = New System.Windows.Forms.Padding(4)
        Me.SettingsButton.Name = "SettingsButton"
        Me.SettingsButton.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.SettingsButton.Size = New System.Drawing.Size(209, 32)
        Me.SettingsButton.TabIndex = 9
        Me.SettingsButton.Text = ResourceStrings.GetString(-95971718)
        Me.SettingsButton.UseVisualStyleBackColor = True
        '
        'FooterPanel
        '
        Me.FooterPanel.BackColor = System.Drawing.Color.LightGray
        Me.FooterPanel.Controls.Add(Me.OperationOneButton)
        Me.FooterPanel.Controls.Add(Me.AboutButton)
        Me.FooterPanel.Controls.Add(Me.ExitButton)
        Me.FooterPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FooterPanel.Location = New System.Drawing.Point(0, 698)
        Me.FooterPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.FooterPanel.Name = "FooterPanel"
        Me.FooterPanel.Size = New System.Drawing.Size(713, 64)
        Me.FooterPanel.TabIndex = 64
        '
        'OperationOneButton
        '
        Me.OperationOneButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OperationOneButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OperationOneButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.OperationOneButton.Location = New System.Drawing.Point(184, 16)
        Me.OperationOneButton.Margin = New System.Windows.Forms.Padding(4)
        Me.OperationOneButton.Name = "OperationOneButton"
        Me.OperationOneButton.Size = New System.Drawing.Size(145, 32)
        Me.OperationOneButton.TabIndex = 21
        Me.OperationOneButton.Text = ResourceStrings.GetString(-95971789)
        Me.OperationOneButton.UseVisualStyleBackColor = True
        Me.OperationOneButton.Visible = False
        '
        'AboutButton
        '
        Me.AboutButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.AboutButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AboutButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.AboutButton.Location = New System.Drawing.Point(31, 16)
        Me.AboutButton.Margin = New System.Windows.Forms.Padding(4)
        Me.AboutButton.Name = "AboutButton"
        Me.AboutButton.Size = New System.Drawing.Size(145, 32)
        Me.AboutButton.TabIndex = 20
        Me.AboutButton.Text = ResourceStrings.GetString(-95970060)
        Me.AboutButton.UseVisualStyleBackColor = True
        '
        'ExitButton
        '
        Me.ExitButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExitButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ExitButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ExitButton.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.ExitButton.Location = New System.Drawing.Point(543, 16)
        Me.ExitButton.Margin = New System.Windows.Forms.Padding(4)
        Me.ExitButton.Name = "ExitButton"
        Me.ExitButton.Size = New System.Drawing.Size(145, 32)
        Me.ExitButton.TabIndex = 23
        Me.ExitButton.Text = ResourceStrings.GetString(-95970087)
        Me.ExitButton.UseVisualStyleBackColor = True
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Controls.Add(Me.TitleLabel)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.HeaderPanel.MinimumSize = New System.Drawing.Size(310, 80)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(713, 80)
        Me.HeaderPanel.TabIndex = 12
        '
        'TitleLabel
        '
        Me.TitleLabel.AutoSize = True
        Me.TitleLabel.Font = New System.Drawing.Font("Arial", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLabel.ForeColor = System.Drawing.Color.Black
        Me.TitleLabel.Location = New System.Drawing.Point(25, 18)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(222, 37)
        Me.TitleLabel.TabIndex = 1
        Me.TitleLabel.Text = "Hub Manager"
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(713, 762)
        Me.Controls.Add(Me.ContentPanel)
        Me.Controls.Add(Me.FooterPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(700, 400)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "HubManager"
        Me.ContentPanel.ResumeLayout(False)
        Me.RefreshGroup.ResumeLayout(False)
        Me.RefreshGroup.PerformLayout()
        Me.ResetGroup.ResumeLayout(False)
        Me.ResetGroup.PerformLayout()
        Me.HelpGroup.ResumeLayout(False)
        Me.HelpGroup.PerformLayout()
        Me.WebsiteGroup.ResumeLayout(False)
        Me.WebsiteGroup.PerformLayout()
        Me.OperationSixteenGroup.ResumeLayout(False)
        Me.OperationSixteenGroup.PerformLayout()
        Me.OperationEightGroup.ResumeLayout(False)
        Me.OperationEightGroup.PerformLayout()
        Me.OperationTwoGroup.ResumeLayout(False)
        Me.OperationTwoGroup.PerformLayout()
        Me.OperationFourGroup.ResumeLayout(False)
        Me.OperationFourGroup.PerformLayout()
        Me.SettingsGroup.ResumeLayout(False)
        Me.SettingsGroup.PerformLayout()
        Me.FooterPanel.ResumeLayout(False)
        Me.HeaderPanel.ResumeLayout(False)
        Me.HeaderPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HeaderPanel As AdvantageControls.AdvantageHeaderPanel
    Friend WithEvents ContentPanel As System.Windows.Forms.Panel
    Friend WithEvents SettingsButton As System.Windows.Forms.Button
    Friend WithEvents WebsiteButton As System.Windows.Forms.Button
    Friend WithEvents OperationTwoButton As System.Windows.Forms.Button
    Friend WithEvents OperationFourButton As System.Windows.Forms.Button
    Friend WithEvents HelpButton As System.Windows.Forms.Button
    Friend WithEvents ResetButton As System.Windows.Forms.Button
    Friend WithEvents ResetGroup As System.Windows.Forms.GroupBox
    Friend WithEvents ResetLabel As System.Windows.Forms.Label
    Friend WithEvents HelpGroup As System.Windows.Forms.GroupBox
    Friend WithEvents HelpLabel As System.Windows.Forms.Label
    Friend WithEvents WebsiteGroup As System.Windows.Forms.GroupBox
    Friend WithEvents WebsiteLabel As System.Windows.Forms.Label
    Friend WithEvents OperationTwoGroup As System.Windows.Forms.GroupBox
    Friend WithEvents OperationTwoLabel As System.Windows.Forms.Label
    Friend WithEvents OperationFourGroup As System.Windows.Forms.GroupBox
    Friend WithEvents OperationFourLabel As System.Windows.Forms.Label
    Friend WithEvents SettingsGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SettingsLabel As System.Windows.Forms.Label
    Friend WithEvents FooterPanel As System.Windows.Forms.Panel
    Friend WithEvents AboutButton As System.Windows.Forms.Button
    Friend WithEvents ExitButton As System.Windows.Forms.Button
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents OperationOneButton As System.Windows.Forms.Button
    Friend WithEvents OperationEightGroup As System.Windows.Forms.GroupBox
    Friend WithEvents OperationEightLabel As System.Windows.Forms.Label
    Friend WithEvents OperationEightButton As System.Windows.Forms.Button
    Friend WithEvents OperationSixteenGroup As System.Windows.Forms.GroupBox
    Friend WithEvents OperationSixteenLabel As System.Windows.Forms.Label
    Friend WithEvents OperationSixteenButton As System.Windows.Forms.Button
    Friend WithEvents RefreshGroup As System.Windows.Forms.GroupBox
    Friend WithEvents RefreshLabel As System.Windows.Forms.Label
    Friend WithEvents RefreshButton As System.Windows.Forms.Button


End Class
