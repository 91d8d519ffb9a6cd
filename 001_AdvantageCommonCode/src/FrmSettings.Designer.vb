<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSettings))
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.LoadProfileButton = New System.Windows.Forms.Button()
        Me.SaveProfileButton = New System.Windows.Forms.Button()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.SettingsPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.HeaderPanel = New AdvantageControls.AdvantageHeaderPanel()
        Me.ButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonPanel
        '
        Me.ButtonPanel.BackColor = System.Drawing.Color.LightGray
        Me.ButtonPanel.Controls.Add(Me.LoadProfileButton)
        Me.ButtonPanel.Controls.Add(Me.SaveProfileButton)
        Me.ButtonPanel.Controls.Add(Me.StatusLabel)
        Me.ButtonPanel.Controls.Add(Me.SaveButton)
        Me.ButtonPanel.Controls.Add(Me.CancelButton)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 477)
        Me.ButtonPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.ButtonPanel.Name = "m_ButtonPanel"
        Me.ButtonPanel.Size = New System.Drawing.Size(778, 64)
        Me.ButtonPanel.TabIndex = 64
        '
        'LoadProfileButton
        '
        Me.LoadProfileButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LoadProfileButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.LoadProfileButton.Location = New System.Drawing.Point(142, 16)
        Me.LoadProfileButton.Name = "btnLoadProfile"
        Me.LoadProfileButton.Size = New System.Drawing.Size(105, 32)
        Me.LoadProfileButton.TabIndex = 11
        Me.LoadProfileButton.Text = "Load Profile"
        Me.LoadProfileButton.UseVisualStyleBackColor = True
        '
        'SaveProfileButton
        '
        Me.SaveProfileButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SaveProfileButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.SaveProfileButton.Location = New System.Drawing.Point(31, 16)
        Me.SaveProfileButton.Name = "btnSaveProfile"
        Me.SaveProfileButton.Size = New System.Drawing.Size(105, 32)
        Me.SaveProfileButton.TabIndex = 10
        Me.SaveProfileButton.Text = "Save Profile"
        Me.SaveProfileButton.UseVisualStyleBackColor = True
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.StatusLabel.Location = New System.Drawing.Point(285, 24)
        Me.StatusLabel.Name = "lblError"
        Me.StatusLabel.Size = New System.Drawing.Size(107, 16)
        Me.StatusLabel.TabIndex = 9
        Me.StatusLabel.Text = "lblError"
        '
        'SaveButton
        '
        Me.SaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SaveButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.SaveButton.Location = New System.Drawing.Point(608, 16)
        Me.SaveButton.Name = "btnOK"
        Me.SaveButton.Size = New System.Drawing.Size(145, 32)
        Me.SaveButton.TabIndex = 8
        Me.SaveButton.Text = "OK"
        Me.SaveButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.CancelButton.Location = New System.Drawing.Point(456, 16)
        Me.CancelButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(145, 32)
        Me.CancelButton.TabIndex = 1
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'SettingsPanel
        '
        Me.SettingsPanel.AutoScroll = True
        Me.SettingsPanel.AutoSize = True
        Me.SettingsPanel.BackColor = System.Drawing.Color.White
        Me.SettingsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SettingsPanel.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.SettingsPanel.Location = New System.Drawing.Point(0, 111)
        Me.SettingsPanel.Name = "flParams"
        Me.SettingsPanel.Size = New System.Drawing.Size(778, 366)
        Me.SettingsPanel.TabIndex = 65
        Me.SettingsPanel.WrapContents = False
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.HeaderPanel.MinimumSize = New System.Drawing.Size(310, 111)
        Me.HeaderPanel.Name = "AdvantageHeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(778, 111)
        Me.HeaderPanel.TabIndex = 12
        '
        'FrmSettings
        '
        Me.AcceptButton = Me.SaveButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(778, 541)
        Me.Controls.Add(Me.SettingsPanel)
        Me.Controls.Add(Me.ButtonPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(794, 580)
        Me.Name = "FrmSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
        Me.ButtonPanel.ResumeLayout(False)
        Me.ButtonPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents HeaderPanel As AdvantageControls.AdvantageHeaderPanel
    Friend WithEvents ButtonPanel As Panel
    Friend Shadows WithEvents CancelButton As Button
    Friend WithEvents SaveButton As Button
    Friend WithEvents LoadProfileButton As Button
    Friend WithEvents SaveProfileButton As Button
    Friend WithEvents StatusLabel As Label
    Friend WithEvents SettingsPanel As FlowLayoutPanel
End Class
