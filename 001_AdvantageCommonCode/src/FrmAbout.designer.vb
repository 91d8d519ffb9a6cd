<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmAbout
    Inherits AdvantageControls.FrmAdvantageBaseForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmAbout))
        Me.LinksGroupBox = New System.Windows.Forms.GroupBox()
        Me.RefreshButton = New System.Windows.Forms.Button()
        Me.WebsiteLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.HomepageLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.CopyrightLabel = New System.Windows.Forms.Label()
        Me.ProductNameLabel = New System.Windows.Forms.Label()
        Me.LicenceButton = New System.Windows.Forms.Button()
        Me.VersionGroupBox = New System.Windows.Forms.GroupBox()
        Me.LatestVersionLabel = New System.Windows.Forms.Label()
        Me.VersionLabel = New System.Windows.Forms.Label()
        Me.VersionCaptionLabel = New System.Windows.Forms.Label()
        Me.CheckUpdateButton = New System.Windows.Forms.Button()
        Me.ExpiryDateLabel = New System.Windows.Forms.Label()
        Me.ExpiryCaptionLabel = New System.Windows.Forms.Label()
        Me.UserNameLabel = New System.Windows.Forms.Label()
        Me.CompanyLabel = New System.Windows.Forms.Label()
        Me.CompanyCaptionLabel = New System.Windows.Forms.Label()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.LicenceGroupBox = New System.Windows.Forms.GroupBox()
        Me.LicenceStatusLabel = New System.Windows.Forms.Label()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.ContentPanel = New System.Windows.Forms.Panel()
        Me.HeaderPanel = New AdvantageControls.AdvantageHeaderPanel()
        Me.LinksGroupBox.SuspendLayout()
        Me.VersionGroupBox.SuspendLayout()
        Me.LicenceGroupBox.SuspendLayout()
        Me.ButtonPanel.SuspendLayout()
        Me.ContentPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'LinksGroupBox
        '
        Me.LinksGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LinksGroupBox.Controls.Add(Me.RefreshButton)
        Me.LinksGroupBox.Controls.Add(Me.WebsiteLinkLabel)
        Me.LinksGroupBox.Controls.Add(Me.HomepageLinkLabel)
        Me.LinksGroupBox.Controls.Add(Me.CopyrightLabel)
        Me.LinksGroupBox.Controls.Add(Me.ProductNameLabel)
        Me.LinksGroupBox.Location = New System.Drawing.Point(31, 370)
        Me.LinksGroupBox.Margin = New System.Windows.Forms.Padding(4)
        Me.LinksGroupBox.Name = "versionBox"
        Me.LinksGroupBox.Padding = New System.Windows.Forms.Padding(4)
        Me.LinksGroupBox.Size = New System.Drawing.Size(608, 140)
        Me.LinksGroupBox.TabIndex = 10
        Me.LinksGroupBox.TabStop = False
        Me.LinksGroupBox.Text = "Check for Updates"
        '
        'RefreshButton
        '
        Me.RefreshButton.BackColor = System.Drawing.Color.Transparent
        Me.RefreshButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.RefreshButton.FlatAppearance.BorderSize = 0
        Me.RefreshButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.RefreshButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.RefreshButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RefreshButton.Image = CType(Resources2.GetBitmap(), System.Drawing.Image)
        Me.RefreshButton.Location = New System.Drawing.Point(8, 29)
        Me.RefreshButton.Margin = New System.Windows.Forms.Padding(4)
        Me.RefreshButton.Name = "btnCheckForNewVersion"
        Me.RefreshButton.Size = New System.Drawing.Size(38, 35)
        Me.RefreshButton.TabIndex = 14
        Me.RefreshButton.UseVisualStyleBackColor = False
        '
        'WebsiteLinkLabel
        '
        Me.WebsiteLinkLabel.AutoSize = True
        Me.WebsiteLinkLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.WebsiteLinkLabel.Location = New System.Drawing.Point(54, 107)
        Me.WebsiteLinkLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.WebsiteLinkLabel.Name = "visitAdvantageWithGroupWebsiteLinkLabel"
        Me.WebsiteLinkLabel.Size = New System.Drawing.Size(266, 16)
        Me.WebsiteLinkLabel.TabIndex = 6
        Me.WebsiteLinkLabel.TabStop = True
        Me.WebsiteLinkLabel.Text = "http://www.vendor.example/updates"
        '
        'HomepageLinkLabel
        '
        Me.HomepageLinkLabel.AutoSize = True
        Me.HomepageLinkLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HomepageLinkLabel.Location = New System.Drawing.Point(54, 48)
        Me.HomepageLinkLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.HomepageLinkLabel.Name = "visitAdvantageWebsiteLnkLbl"
        Me.HomepageLinkLabel.Size = New System.Drawing.Size(504, 16)
        Me.HomepageLinkLabel.TabIndex = 5
        Me.HomepageLinkLabel.TabStop = True
        Me.HomepageLinkLabel.Text = "More information on Advantage (inc. list of updates): http://www.vendor.example" & _
    "/updates"
        '
        'CopyrightLabel
        '
        Me.CopyrightLabel.AutoSize = True
        Me.CopyrightLabel.Location = New System.Drawing.Point(54, 91)
        Me.CopyrightLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.CopyrightLabel.Name = "getTheLatestVersionOfAdvantageLinkLabel"
        Me.CopyrightLabel.Size = New System.Drawing.Size(118, 16)
        Me.CopyrightLabel.TabIndex = 4
        Me.CopyrightLabel.Text = "Click to update now.."
        '
        'ProductNameLabel
        '
        Me.ProductNameLabel.AutoSize = True
        Me.ProductNameLabel.Location = New System.Drawing.Point(54, 32)
        Me.ProductNameLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ProductNameLabel.Name = "legalCopyrightLabel"
        Me.ProductNameLabel.Size = New System.Drawing.Size(250, 16)
        Me.ProductNameLabel.TabIndex = 3
        Me.ProductNameLabel.Text = "Copyright © 2008-2022 Vendor Software"
        '
        'LicenceButton
        '
        Me.LicenceButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LicenceButton.Font = New System.Drawing.Font("Microsoft Tai Le", 9.75!)
        Me.LicenceButton.Location = New System.Drawing.Point(184, 16)
        Me.LicenceButton.Margin = New System.Windows.Forms.Padding(4)
        Me.LicenceButton.Name = "btnRegister"
        Me.LicenceButton.Size = New System.Drawing.Size(145, 32)
        Me.LicenceButton.TabIndex = 3
        Me.LicenceButton.Text = "Register Licence"
        Me.LicenceButton.UseVisualStyleBackColor = True
        '
        'VersionGroupBox
        '
        Me.VersionGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.VersionGroupBox.Controls.Add(Me.LatestVersionLabel)
        Me.VersionGroupBox.Controls.Add(Me.VersionLabel)
        Me.VersionGroupBox.Controls.Add(Me.VersionCaptionLabel)
        Me.VersionGroupBox.Location = New System.Drawing.Point(31, 129)
        Me.VersionGroupBox.Margin = New System.Windows.Forms.Padding(4)
        Me.VersionGroupBox.Name = "licenceDetailsGroupBox"
        Me.VersionGroupBox.Padding = New System.Windows.Forms.Padding(4)
        Me.VersionGroupBox.Size = New System.Drawing.Size(608, 64)
        Me.VersionGroupBox.TabIndex = 8
        Me.VersionGroupBox.TabStop = False
        Me.VersionGroupBox.Text = "Application Version"
        '
        'LatestVersionLabel
        '
        Me.LatestVersionLabel.AutoSize = True
        Me.LatestVersionLabel.Location = New System.Drawing.Point(291, 32)
        Me.LatestVersionLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LatestVersionLabel.Name = "latestVersionLabel"
        Me.LatestVersionLabel.Size = New System.Drawing.Size(0, 16)
        Me.LatestVersionLabel.TabIndex = 10
        '
        'VersionLabel
        '
        Me.VersionLabel.AutoSize = True
        Me.VersionLabel.Location = New System.Drawing.Point(206, 32)
        Me.VersionLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.VersionLabel.Name = "currentVersionLabel"
        Me.VersionLabel.Size = New System.Drawing.Size(35, 16)
        Me.VersionLabel.TabIndex = 5
        Me.VersionLabel.Text = "1.0.0"
        '
        'VersionCaptionLabel
        '
        Me.VersionCaptionLabel.AutoSize = True
        Me.VersionCaptionLabel.Location = New System.Drawing.Point(108, 32)
        Me.VersionCaptionLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.VersionCaptionLabel.Name = "lblAdvantageVersion"
        Me.VersionCaptionLabel.Size = New System.Drawing.Size(57, 16)
        Me.VersionCaptionLabel.TabIndex = 3
        Me.VersionCaptionLabel.Text = "Advantage"
        '
        'CheckUpdateButton
        '
        Me.CheckUpdateButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CheckUpdateButton.Font = New System.Drawing.Font("Microsoft Tai Le", 9.75!)
        Me.CheckUpdateButton.Location = New System.Drawing.Point(31, 16)
        Me.CheckUpdateButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CheckUpdateButton.Name = "checkForUpdateButton"
        Me.CheckUpdateButton.Size = New System.Drawing.Size(145, 32)
        Me.CheckUpdateButton.TabIndex = 7
        Me.CheckUpdateButton.Text = "Check For Update"
        Me.CheckUpdateButton.UseVisualStyleBackColor = True
        '
        'ExpiryDateLabel
        '
        Me.ExpiryDateLabel.AutoSize = True
        Me.ExpiryDateLabel.Location = New System.Drawing.Point(213, 98)
        Me.ExpiryDateLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ExpiryDateLabel.Name = "releaseDateLabel"
        Me.ExpiryDateLabel.Size = New System.Drawing.Size(0, 16)
        Me.ExpiryDateLabel.TabIndex = 9
        '
        'ExpiryCaptionLabel
        '
        Me.ExpiryCaptionLabel.AutoSize = True
        Me.ExpiryCaptionLabel.Location = New System.Drawing.Point(60, 98)
        Me.ExpiryCaptionLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ExpiryCaptionLabel.Name = "expiryDateLabel"
        Me.ExpiryCaptionLabel.Size = New System.Drawing.Size(105, 16)
        Me.ExpiryCaptionLabel.TabIndex = 8
        Me.ExpiryCaptionLabel.Text = "Licence Expires:"
        '
        'UserNameLabel
        '
        Me.UserNameLabel.AutoSize = True
        Me.UserNameLabel.Location = New System.Drawing.Point(213, 55)
        Me.UserNameLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.UserNameLabel.Name = "licenceToLabel"
        Me.UserNameLabel.Size = New System.Drawing.Size(0, 16)
        Me.UserNameLabel.TabIndex = 7
        '
        'CompanyLabel
        '
        Me.CompanyLabel.AutoSize = True
        Me.CompanyLabel.Location = New System.Drawing.Point(213, 28)
        Me.CompanyLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.CompanyLabel.Name = "userLabel"
        Me.CompanyLabel.Size = New System.Drawing.Size(0, 16)
        Me.CompanyLabel.TabIndex = 6
        '
        'CompanyCaptionLabel
        '
        Me.CompanyCaptionLabel.AutoSize = True
        Me.CompanyCaptionLabel.Location = New System.Drawing.Point(85, 28)
        Me.CompanyCaptionLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.CompanyCaptionLabel.Name = "companyLabel"
        Me.CompanyCaptionLabel.Size = New System.Drawing.Size(80, 16)
        Me.CompanyCaptionLabel.TabIndex = 4
        Me.CompanyCaptionLabel.Text = "Company:"
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Font = New System.Drawing.Font("Microsoft Tai Le", 9.75!)
        Me.CloseButton.Location = New System.Drawing.Point(494, 16)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CloseButton.Name = "OKButton"
        Me.CloseButton.Size = New System.Drawing.Size(145, 32)
        Me.CloseButton.TabIndex = 1
        Me.CloseButton.Text = "OK"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'LicenceGroupBox
        '
        Me.LicenceGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LicenceGroupBox.Controls.Add(Me.LicenceStatusLabel)
        Me.LicenceGroupBox.Controls.Add(Me.CompanyCaptionLabel)
        Me.LicenceGroupBox.Controls.Add(Me.UserNameLabel)
        Me.LicenceGroupBox.Controls.Add(Me.ExpiryDateLabel)
        Me.LicenceGroupBox.Controls.Add(Me.CompanyLabel)
        Me.LicenceGroupBox.Controls.Add(Me.ExpiryCaptionLabel)
        Me.LicenceGroupBox.Location = New System.Drawing.Point(31, 213)
        Me.LicenceGroupBox.Margin = New System.Windows.Forms.Padding(4)
        Me.LicenceGroupBox.Name = "userDetailsGroupBox"
        Me.LicenceGroupBox.Padding = New System.Windows.Forms.Padding(4)
        Me.LicenceGroupBox.Size = New System.Drawing.Size(608, 133)
        Me.LicenceGroupBox.TabIndex = 9
        Me.LicenceGroupBox.TabStop = False
        Me.LicenceGroupBox.Text = "Licence Details"
        '
        'LicenceStatusLabel
        '
        Me.LicenceStatusLabel.AutoSize = True
        Me.LicenceStatusLabel.Location = New System.Drawing.Point(291, 98)
        Me.LicenceStatusLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LicenceStatusLabel.Name = "licenceStatusLabel"
        Me.LicenceStatusLabel.Size = New System.Drawing.Size(0, 16)
        Me.LicenceStatusLabel.TabIndex = 10
        '
        'ButtonPanel
        '
        Me.ButtonPanel.BackColor = System.Drawing.Color.LightGray
        Me.ButtonPanel.Controls.Add(Me.CheckUpdateButton)
        Me.ButtonPanel.Controls.Add(Me.LicenceButton)
        Me.ButtonPanel.Controls.Add(Me.CloseButton)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 535)
        Me.ButtonPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.ButtonPanel.Name = "bottomPanel"
        Me.ButtonPanel.Size = New System.Drawing.Size(664, 64)
        Me.ButtonPanel.TabIndex = 63
        '
        'ContentPanel
        '
        Me.ContentPanel.AutoScroll = True
        Me.ContentPanel.Controls.Add(Me.HeaderPanel)
        Me.ContentPanel.Controls.Add(Me.VersionGroupBox)
        Me.ContentPanel.Controls.Add(Me.LicenceGroupBox)
        Me.ContentPanel.Controls.Add(Me.LinksGroupBox)
        Me.ContentPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentPanel.Font = New System.Drawing.Font("Microsoft Tai Le", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ContentPanel.Location = New System.Drawing.Point(0, 0)
        Me.ContentPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.ContentPanel.Name = "mainFormPanel"
        Me.ContentPanel.Size = New System.Drawing.Size(664, 535)
        Me.ContentPanel.TabIndex = 64
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.HeaderPanel.MinimumSize = New System.Drawing.Size(310, 111)
        Me.HeaderPanel.Name = "headerPnl"
        Me.HeaderPanel.Size = New System.Drawing.Size(664, 111)
        Me.HeaderPanel.TabIndex = 11
        '
        'FrmAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(664, 599)
        Me.Controls.Add(Me.ContentPanel)
        Me.Controls.Add(Me.ButtonPanel)
        Me.Font = New System.Drawing.Font("Microsoft Tai Le", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "FrmAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
        Me.LinksGroupBox.ResumeLayout(False)
        Me.LinksGroupBox.PerformLayout()
        Me.VersionGroupBox.ResumeLayout(False)
        Me.VersionGroupBox.PerformLayout()
        Me.LicenceGroupBox.ResumeLayout(False)
        Me.LicenceGroupBox.PerformLayout()
        Me.ButtonPanel.ResumeLayout(False)
        Me.ContentPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LinksGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents WebsiteLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents HomepageLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents CopyrightLabel As System.Windows.Forms.Label
    Friend WithEvents ProductNameLabel As System.Windows.Forms.Label
    Friend WithEvents LicenceButton As System.Windows.Forms.Button
    Friend WithEvents VersionGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents LatestVersionLabel As System.Windows.Forms.Label
    Friend WithEvents CheckUpdateButton As System.Windows.Forms.Button
    Friend WithEvents ExpiryDateLabel As System.Windows.Forms.Label
    Friend WithEvents ExpiryCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents UserNameLabel As System.Windows.Forms.Label
    Friend WithEvents CompanyLabel As System.Windows.Forms.Label
    Friend WithEvents VersionLabel As System.Windows.Forms.Label
    Friend WithEvents VersionCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents CompanyCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents RefreshButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents LicenceGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents LicenceStatusLabel As System.Windows.Forms.Label
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents ContentPanel As System.Windows.Forms.Panel
    Friend WithEvents HeaderPanel As AdvantageControls.AdvantageHeaderPanel
End Class
