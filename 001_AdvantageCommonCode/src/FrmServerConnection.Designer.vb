<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmServerConnection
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmServerConnection))
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.CaptionLabel = New System.Windows.Forms.Label()
        Me.MessagePanel = New System.Windows.Forms.Panel()
        Me.ErrorLabel = New System.Windows.Forms.Label()
        Me.ConnectionPanel = New System.Windows.Forms.Panel()
        Me.SessionLink = New System.Windows.Forms.LinkLabel()
        Me.InstructionLabel = New System.Windows.Forms.Label()
        Me.HelpLink = New System.Windows.Forms.LinkLabel()
        Me.DatabaseLabel = New System.Windows.Forms.Label()
        Me.ServerLink = New System.Windows.Forms.LinkLabel()
        Me.ServerLabel = New System.Windows.Forms.Label()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.TestButton = New System.Windows.Forms.Button()
        Me.SettingsButton = New System.Windows.Forms.Button()
        Me.ConnectButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.HeaderPanel = New AdvantageControls.AdvantageHeaderPanel()
        Me.MessagePanel.SuspendLayout()
        Me.ConnectionPanel.SuspendLayout()
        Me.ButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'TitleLabel
        '
        Me.TitleLabel.AutoSize = True
        Me.TitleLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLabel.Location = New System.Drawing.Point(16, 17)
        Me.TitleLabel.Name = "Label2"
        Me.TitleLabel.Size = New System.Drawing.Size(532, 42)
        Me.TitleLabel.TabIndex = 35
        Me.TitleLabel.Text = "An internet connection is needed to connect to the Advantage licence server with t" & _
    "his activation."
        '
        'CaptionLabel
        '
        Me.CaptionLabel.AutoSize = True
        Me.CaptionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CaptionLabel.Location = New System.Drawing.Point(142, 14)
        Me.CaptionLabel.Name = "Label6"
        Me.CaptionLabel.Size = New System.Drawing.Size(369, 24)
        Me.CaptionLabel.TabIndex = 41
        Me.CaptionLabel.Text = "Connecting to Advantage Server"
        Me.CaptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'MessagePanel
        '
        Me.MessagePanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MessagePanel.Controls.Add(Me.ErrorLabel)
        Me.MessagePanel.Controls.Add(Me.CaptionLabel)
        Me.MessagePanel.Location = New System.Drawing.Point(0, 111)
        Me.MessagePanel.Name = "Panel1"
        Me.MessagePanel.Size = New System.Drawing.Size(664, 139)
        Me.MessagePanel.TabIndex = 42
        '
        'ErrorLabel
        '
        Me.ErrorLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.75!, System.Drawing.FontStyle.Bold)
        Me.ErrorLabel.ForeColor = System.Drawing.Color.Red
        Me.ErrorLabel.Location = New System.Drawing.Point(42, 49)
        Me.ErrorLabel.Name = "lblConnected"
        Me.ErrorLabel.Size = New System.Drawing.Size(580, 90)
        Me.ErrorLabel.TabIndex = 42
        Me.ErrorLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ConnectionPanel
        '
        Me.ConnectionPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ConnectionPanel.Controls.Add(Me.SessionLink)
        Me.ConnectionPanel.Controls.Add(Me.InstructionLabel)
        Me.ConnectionPanel.Controls.Add(Me.HelpLink)
        Me.ConnectionPanel.Controls.Add(Me.DatabaseLabel)
        Me.ConnectionPanel.Controls.Add(Me.ServerLink)
        Me.ConnectionPanel.Controls.Add(Me.ServerLabel)
        Me.ConnectionPanel.Controls.Add(Me.TitleLabel)
        Me.ConnectionPanel.Location = New System.Drawing.Point(41, 256)
        Me.ConnectionPanel.Name = "Panel2"
        Me.ConnectionPanel.Size = New System.Drawing.Size(581, 163)
        Me.ConnectionPanel.TabIndex = 43
        '
        'SessionLink
        '
        Me.SessionLink.AutoSize = True
        Me.SessionLink.Location = New System.Drawing.Point(321, 98)
        Me.SessionLink.Name = "lblFreeDaysRemaining"
        Me.SessionLink.Size = New System.Drawing.Size(193, 13)
        Me.SessionLink.TabIndex = 41
        Me.SessionLink.TabStop = True
        Me.SessionLink.Text = "Days free remaining this calander month"
        '
        'InstructionLabel
        '
        Me.InstructionLabel.AutoSize = True
        Me.InstructionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InstructionLabel.Location = New System.Drawing.Point(16, 98)
        Me.InstructionLabel.Name = "Label4"
        Me.InstructionLabel.Size = New System.Drawing.Size(307, 14)
        Me.InstructionLabel.TabIndex = 40
        Me.InstructionLabel.Text = "Days left to download the niche sizing updates"
        '
        'HelpLink
        '
        Me.HelpLink.AutoSize = True
        Me.HelpLink.Location = New System.Drawing.Point(228, 125)
        Me.HelpLink.Name = "lblSupportEndDate"
        Me.HelpLink.Size = New System.Drawing.Size(294, 13)
        Me.HelpLink.TabIndex = 39
        Me.HelpLink.TabStop = True
        Me.HelpLink.Text = "Local Version Build Date:            30 April 2014"
        '
        'DatabaseLabel
        '
        Me.DatabaseLabel.AutoSize = True
        Me.DatabaseLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatabaseLabel.Location = New System.Drawing.Point(16, 125)
        Me.DatabaseLabel.Name = "Label3"
        Me.DatabaseLabel.Size = New System.Drawing.Size(216, 14)
        Me.DatabaseLabel.TabIndex = 38
        Me.DatabaseLabel.Text = "Date that support ended for this build: "
        '
        'ServerLink
        '
        Me.ServerLink.AutoSize = True
        Me.ServerLink.Location = New System.Drawing.Point(199, 70)
        Me.ServerLink.Name = "lblExpiryDate"
        Me.ServerLink.Size = New System.Drawing.Size(271, 13)
        Me.ServerLink.TabIndex = 37
        Me.ServerLink.TabStop = True
        Me.ServerLink.Text = "Licence Expiry Date:                 2020/01/31 05:40 pm"
        '
        'ServerLabel
        '
        Me.ServerLabel.AutoSize = True
        Me.ServerLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServerLabel.Location = New System.Drawing.Point(16, 70)
        Me.ServerLabel.Name = "Label1"
        Me.ServerLabel.Size = New System.Drawing.Size(186, 14)
        Me.ServerLabel.TabIndex = 36
        Me.ServerLabel.Text = "Date that licence will be disabled:"
        '
        'ButtonPanel
        '
        Me.ButtonPanel.BackColor = System.Drawing.Color.LightGray
        Me.ButtonPanel.Controls.Add(Me.TestButton)
        Me.ButtonPanel.Controls.Add(Me.SettingsButton)
        Me.ButtonPanel.Controls.Add(Me.ConnectButton)
        Me.ButtonPanel.Controls.Add(Me.CancelButton)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 426)
        Me.ButtonPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.ButtonPanel.Name = "Panel3"
        Me.ButtonPanel.Size = New System.Drawing.Size(664, 64)
        Me.ButtonPanel.TabIndex = 64
        '
        'TestButton
        '
        Me.TestButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.TestButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.TestButton.Location = New System.Drawing.Point(339, 16)
        Me.TestButton.Margin = New System.Windows.Forms.Padding(4)
        Me.TestButton.Name = "btnUpdatePassword"
        Me.TestButton.Size = New System.Drawing.Size(145, 32)
        Me.TestButton.TabIndex = 8
        Me.TestButton.Text = "Update Password"
        Me.TestButton.UseVisualStyleBackColor = True
        '
        'SettingsButton
        '
        Me.SettingsButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SettingsButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SettingsButton.Image = Resources2.GetImage()
        Me.SettingsButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.SettingsButton.Location = New System.Drawing.Point(31, 16)
        Me.SettingsButton.Margin = New System.Windows.Forms.Padding(4)
        Me.SettingsButton.Name = "btnConnect"
        Me.SettingsButton.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.SettingsButton.Size = New System.Drawing.Size(145, 32)
        Me.SettingsButton.TabIndex = 7
        Me.SettingsButton.Text = "Reconnect"
        Me.SettingsButton.UseVisualStyleBackColor = True
        '
        'ConnectButton
        '
        Me.ConnectButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ConnectButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.ConnectButton.Location = New System.Drawing.Point(184, 16)
        Me.ConnectButton.Margin = New System.Windows.Forms.Padding(4)
        Me.ConnectButton.Name = "btnCancel"
        Me.ConnectButton.Size = New System.Drawing.Size(145, 32)
        Me.ConnectButton.TabIndex = 3
        Me.ConnectButton.Text = "Use Offline"
        Me.ConnectButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CancelButton.Location = New System.Drawing.Point(494, 16)
        Me.CancelButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CancelButton.Name = "btnChangePassword"
        Me.CancelButton.Size = New System.Drawing.Size(145, 32)
        Me.CancelButton.TabIndex = 1
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.HeaderPanel.MinimumSize = New System.Drawing.Size(310, 111)
        Me.HeaderPanel.Name = "AdvantageHeaderPanel1"
        Me.HeaderPanel.Size = New System.Drawing.Size(664, 111)
        Me.HeaderPanel.TabIndex = 39
        '
        'FrmServerConnection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(664, 490)
        Me.Controls.Add(Me.ButtonPanel)
        Me.Controls.Add(Me.ConnectionPanel)
        Me.Controls.Add(Me.MessagePanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(680, 529)
        Me.Name = "FrmServerConnection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Install/Change Your Advantage Password"
        Me.MessagePanel.ResumeLayout(False)
        Me.MessagePanel.PerformLayout()
        Me.ConnectionPanel.ResumeLayout(False)
        Me.ConnectionPanel.PerformLayout()
        Me.ButtonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderPanel As AdvantageControls.AdvantageHeaderPanel
    Friend WithEvents CaptionLabel As System.Windows.Forms.Label
    Friend WithEvents MessagePanel As System.Windows.Forms.Panel
    Friend WithEvents ConnectionPanel As System.Windows.Forms.Panel
    Friend WithEvents SessionLink As System.Windows.Forms.LinkLabel
    Friend WithEvents InstructionLabel As System.Windows.Forms.Label
    Friend WithEvents HelpLink As System.Windows.Forms.LinkLabel
    Friend WithEvents DatabaseLabel As System.Windows.Forms.Label
    Friend WithEvents ServerLink As System.Windows.Forms.LinkLabel
    Friend WithEvents ServerLabel As System.Windows.Forms.Label
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents SettingsButton As System.Windows.Forms.Button
    Friend WithEvents ConnectButton As System.Windows.Forms.Button
    Friend WithEvents TestButton As System.Windows.Forms.Button
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ErrorLabel As System.Windows.Forms.Label
End Class
