<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDataCacheMaintenance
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmDataCacheMaintenance))
        Me.ContentPanel = New System.Windows.Forms.Panel()
        Me.ClearAllGroup = New System.Windows.Forms.GroupBox()
        Me.ClearAllButton = New System.Windows.Forms.Button()
        Me.ClearAllLabel = New System.Windows.Forms.Label()
        Me.RefreshGroup = New System.Windows.Forms.GroupBox()
        Me.RefreshButton = New System.Windows.Forms.Button()
        Me.RefreshLabel = New System.Windows.Forms.Label()
        Me.FooterPanel = New System.Windows.Forms.Panel()
        Me.HiddenCancelButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.HeaderPanel = New AdvantageControls.AdvantageHeaderPanel()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.PrimaryLocationGroup = New System.Windows.Forms.GroupBox()
        Me.PrimaryLocationButton = New System.Windows.Forms.Button()
        Me.PrimaryLocationLabel = New System.Windows.Forms.Label()
        Me.SecondaryLocationGroup = New System.Windows.Forms.GroupBox()
        Me.SecondaryLocationButton = New System.Windows.Forms.Button()
        Me.SecondaryLocationLabel = New System.Windows.Forms.Label()
        Me.ContentPanel.SuspendLayout()
        Me.ClearAllGroup.SuspendLayout()
        Me.RefreshGroup.SuspendLayout()
        Me.FooterPanel.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        Me.PrimaryLocationGroup.SuspendLayout()
        Me.SecondaryLocationGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContentPanel
        '
        Me.ContentPanel.AutoScroll = True
        Me.ContentPanel.AutoSize = True
        Me.ContentPanel.Controls.Add(Me.SecondaryLocationGroup)
        Me.ContentPanel.Controls.Add(Me.PrimaryLocationGroup)
        Me.ContentPanel.Controls.Add(Me.ClearAllGroup)
        Me.ContentPanel.Controls.Add(Me.RefreshGroup)
        Me.ContentPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentPanel.Location = New System.Drawing.Point(0, 80)
        Me.ContentPanel.Name = "ScrollContainerPanel"
        Me.ContentPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.ContentPanel.Size = New System.Drawing.Size(684, 453)
        Me.ContentPanel.TabIndex = 13
        '
        'ClearAllGroup
        '
        Me.ClearAllGroup.Controls.Add(Me.ClearAllButton)
        Me.ClearAllGroup.Controls.Add(Me.ClearAllLabel)
        Me.ClearAllGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.ClearAllGroup.Location = New System.Drawing.Point(10, 67)
        Me.ClearAllGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.ClearAllGroup.Name = "GroupBox2"
        Me.ClearAllGroup.Size = New System.Drawing.Size(664, 57)
        Me.ClearAllGroup.TabIndex = 20
        Me.ClearAllGroup.TabStop = False
        '
        'ClearAllButton
        '
        Me.ClearAllButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ClearAllButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ClearAllButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.ClearAllButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ClearAllButton.Location = New System.Drawing.Point(437, 15)
        Me.ClearAllButton.Margin = New System.Windows.Forms.Padding(4)
        Me.ClearAllButton.Name = "DeleteLocationCacheAndClose"
        Me.ClearAllButton.Size = New System.Drawing.Size(209, 32)
        Me.ClearAllButton.TabIndex = 10
        Me.ClearAllButton.Text = "Clear Cache and Restart Program"
        Me.ClearAllButton.UseVisualStyleBackColor = True
        '
        'ClearAllLabel
        '
        Me.ClearAllLabel.AutoSize = True
        Me.ClearAllLabel.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.ClearAllLabel.Location = New System.Drawing.Point(20, 23)
        Me.ClearAllLabel.Name = "Label2"
        Me.ClearAllLabel.Size = New System.Drawing.Size(210, 16)
        Me.ClearAllLabel.TabIndex = 10
        Me.ClearAllLabel.Text = "Clear HubManager's internal caches."
        '
        'RefreshGroup
        '
        Me.RefreshGroup.Controls.Add(Me.RefreshButton)
        Me.RefreshGroup.Controls.Add(Me.RefreshLabel)
        Me.RefreshGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.RefreshGroup.Location = New System.Drawing.Point(10, 10)
        Me.RefreshGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.RefreshGroup.Name = "GroupBox1"
        Me.RefreshGroup.Size = New System.Drawing.Size(664, 57)
        Me.RefreshGroup.TabIndex = 19
        Me.RefreshGroup.TabStop = False
        '
        'RefreshButton
        '
        Me.RefreshButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RefreshButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.RefreshButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.RefreshButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.RefreshButton.Location = New System.Drawing.Point(437, 15)
        Me.RefreshButton.Margin = New System.Windows.Forms.Padding(4)
        Me.RefreshButton.Name = "DeleteAllLocationsCacheAndClose"
        Me.RefreshButton.Size = New System.Drawing.Size(209, 32)
        Me.RefreshButton.TabIndex = 10
        Me.RefreshButton.Text = "Clear Cache and Close"
        Me.RefreshButton.UseVisualStyleBackColor = True
        '
        'RefreshLabel
        '
        Me.RefreshLabel.AutoSize = True
        Me.RefreshLabel.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.RefreshLabel.Location = New System.Drawing.Point(20, 23)
        Me.RefreshLabel.Name = "Label4"
        Me.RefreshLabel.Size = New System.Drawing.Size(182, 16)
        Me.RefreshLabel.TabIndex = 10
        Me.RefreshLabel.Text = "Clear cached location data."
        '
        'FooterPanel
        '
        Me.FooterPanel.BackColor = System.Drawing.Color.LightGray
        Me.FooterPanel.Controls.Add(Me.HiddenCancelButton)
        Me.FooterPanel.Controls.Add(Me.CloseButton)
        Me.FooterPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FooterPanel.Location = New System.Drawing.Point(0, 533)
        Me.FooterPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.FooterPanel.Name = "BottomPanel"
        Me.FooterPanel.Size = New System.Drawing.Size(684, 64)
        Me.FooterPanel.TabIndex = 64
        '
        'HiddenCancelButton
        '
        Me.HiddenCancelButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HiddenCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.HiddenCancelButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.HiddenCancelButton.Location = New System.Drawing.Point(31, 16)
        Me.HiddenCancelButton.Margin = New System.Windows.Forms.Padding(4)
        Me.HiddenCancelButton.Name = "CancelButton"
        Me.HiddenCancelButton.Size = New System.Drawing.Size(145, 32)
        Me.HiddenCancelButton.TabIndex = 7
        Me.HiddenCancelButton.Text = "Cancel"
        Me.HiddenCancelButton.UseVisualStyleBackColor = True
        Me.HiddenCancelButton.Visible = False
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CloseButton.Location = New System.Drawing.Point(514, 16)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(145, 32)
        Me.CloseButton.TabIndex = 1
        Me.CloseButton.Text = "Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Controls.Add(Me.TitleLabel)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.HeaderPanel.MinimumSize = New System.Drawing.Size(310, 80)
        Me.HeaderPanel.Name = "AdvantageHeaderPanel1"
        Me.HeaderPanel.Size = New System.Drawing.Size(684, 80)
        Me.HeaderPanel.TabIndex = 12
        '
        'TitleLabel
        '
        Me.TitleLabel.AutoSize = True
        Me.TitleLabel.Font = New System.Drawing.Font("Segoe UI", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLabel.ForeColor = System.Drawing.Color.Black
        Me.TitleLabel.Location = New System.Drawing.Point(25, 18)
        Me.TitleLabel.Name = "Label1"
        Me.TitleLabel.Size = New System.Drawing.Size(293, 37)
        Me.TitleLabel.TabIndex = 1
        Me.TitleLabel.Text = "Cache Maintenance"
        '
        'PrimaryLocationGroup
        '
        Me.PrimaryLocationGroup.Controls.Add(Me.PrimaryLocationButton)
        Me.PrimaryLocationGroup.Controls.Add(Me.PrimaryLocationLabel)
        Me.PrimaryLocationGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.PrimaryLocationGroup.Location = New System.Drawing.Point(10, 124)
        Me.PrimaryLocationGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.PrimaryLocationGroup.Name = "GroupBox3"
        Me.PrimaryLocationGroup.Size = New System.Drawing.Size(664, 57)
        Me.PrimaryLocationGroup.TabIndex = 21
        Me.PrimaryLocationGroup.TabStop = False
        '
        'PrimaryLocationButton
        '
        Me.PrimaryLocationButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PrimaryLocationButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PrimaryLocationButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.PrimaryLocationButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.PrimaryLocationButton.Location = New System.Drawing.Point(437, 15)
        Me.PrimaryLocationButton.Margin = New System.Windows.Forms.Padding(4)
        Me.PrimaryLocationButton.Name = "ChangeLocalCacheFolder"
        Me.PrimaryLocationButton.Size = New System.Drawing.Size(209, 32)
        Me.PrimaryLocationButton.TabIndex = 10
        Me.PrimaryLocationButton.Text = "Modify Cache Folder"
        Me.PrimaryLocationButton.UseVisualStyleBackColor = True
        '
        'PrimaryLocationLabel
        '
        Me.PrimaryLocationLabel.AutoSize = True
        Me.PrimaryLocationLabel.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.PrimaryLocationLabel.Location = New System.Drawing.Point(20, 23)
        Me.PrimaryLocationLabel.Name = "Label3"
        Me.PrimaryLocationLabel.Size = New System.Drawing.Size(317, 16)
        Me.PrimaryLocationLabel.TabIndex = 10
        Me.PrimaryLocationLabel.Text = "Change cache folder. (Will restart HubManager.)"
        '
        'SecondaryLocationGroup
        '
        Me.SecondaryLocationGroup.Controls.Add(Me.SecondaryLocationButton)
        Me.SecondaryLocationGroup.Controls.Add(Me.SecondaryLocationLabel)
        Me.SecondaryLocationGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.SecondaryLocationGroup.Location = New System.Drawing.Point(10, 181)
        Me.SecondaryLocationGroup.Margin = New System.Windows.Forms.Padding(10)
        Me.SecondaryLocationGroup.Name = "GroupBox5"
        Me.SecondaryLocationGroup.Size = New System.Drawing.Size(664, 57)
        Me.SecondaryLocationGroup.TabIndex = 22
        Me.SecondaryLocationGroup.TabStop = False
        '
        'SecondaryLocationButton
        '
        Me.SecondaryLocationButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SecondaryLocationButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SecondaryLocationButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SecondaryLocationButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.SecondaryLocationButton.Location = New System.Drawing.Point(437, 15)
        Me.SecondaryLocationButton.Margin = New System.Windows.Forms.Padding(4)
        Me.SecondaryLocationButton.Name = "DeleteOldSavedFiles"
        Me.SecondaryLocationButton.Size = New System.Drawing.Size(209, 32)
        Me.SecondaryLocationButton.TabIndex = 10
        Me.SecondaryLocationButton.Text = "Clear Saved Files"
        Me.SecondaryLocationButton.UseVisualStyleBackColor = True
        '
        'SecondaryLocationLabel
        '
        Me.SecondaryLocationLabel.AutoSize = True
        Me.SecondaryLocationLabel.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SecondaryLocationLabel.Location = New System.Drawing.Point(20, 23)
        Me.SecondaryLocationLabel.Name = "Label7"
        Me.SecondaryLocationLabel.Size = New System.Drawing.Size(327, 16)
        Me.SecondaryLocationLabel.TabIndex = 10
        Me.SecondaryLocationLabel.Text = "Clear old saved logs (over 1 month old) and old reports."
        '
        'FrmDataCacheMaintenance
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(684, 597)
        Me.Controls.Add(Me.ContentPanel)
        Me.Controls.Add(Me.FooterPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(700, 400)
        Me.Name = "FrmDataCacheMaintenance"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Cache Maintenance"
        Me.ContentPanel.ResumeLayout(False)
        Me.ClearAllGroup.ResumeLayout(False)
        Me.ClearAllGroup.PerformLayout()
        Me.RefreshGroup.ResumeLayout(False)
        Me.RefreshGroup.PerformLayout()
        Me.FooterPanel.ResumeLayout(False)
        Me.HeaderPanel.ResumeLayout(False)
        Me.HeaderPanel.PerformLayout()
        Me.PrimaryLocationGroup.ResumeLayout(False)
        Me.PrimaryLocationGroup.PerformLayout()
        Me.SecondaryLocationGroup.ResumeLayout(False)
        Me.SecondaryLocationGroup.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HeaderPanel As AdvantageControls.AdvantageHeaderPanel
    Friend WithEvents ContentPanel As System.Windows.Forms.Panel
    Friend WithEvents ClearAllButton As System.Windows.Forms.Button
    Friend WithEvents ClearAllGroup As System.Windows.Forms.GroupBox
    Friend WithEvents ClearAllLabel As System.Windows.Forms.Label
    Friend WithEvents RefreshGroup As System.Windows.Forms.GroupBox
    Friend WithEvents FooterPanel As System.Windows.Forms.Panel
    Friend WithEvents HiddenCancelButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents PrimaryLocationGroup As System.Windows.Forms.GroupBox
    Friend WithEvents PrimaryLocationButton As System.Windows.Forms.Button
    Friend WithEvents PrimaryLocationLabel As System.Windows.Forms.Label
    Friend WithEvents SecondaryLocationGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SecondaryLocationButton As System.Windows.Forms.Button
    Friend WithEvents SecondaryLocationLabel As System.Windows.Forms.Label
    Friend WithEvents RefreshButton As Button
    Friend WithEvents RefreshLabel As Label
End Class
