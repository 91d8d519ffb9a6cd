<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmTransactionImporterMappingSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmTransactionImporterMappingSettings))
        Me.MainPanel = New System.Windows.Forms.Panel()
        Me.Row1Group = New System.Windows.Forms.GroupBox()
        Me.Row1Button = New System.Windows.Forms.Button()
        Me.Row1Label = New System.Windows.Forms.Label()
        Me.FooterPanel = New System.Windows.Forms.Panel()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.ButtonThemeClose = New System.Windows.Forms.Button()
        Me.HeaderPanel = New AdvantageControls.AdvantageHeaderPanel()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.Row2Group = New System.Windows.Forms.GroupBox()
        Me.Row2Button = New System.Windows.Forms.Button()
        Me.Row2Label = New System.Windows.Forms.Label()
        Me.Row3Group = New System.Windows.Forms.GroupBox()
        Me.Row3Button = New System.Windows.Forms.Button()
        Me.Row3Label = New System.Windows.Forms.Label()
        Me.Row4Group = New System.Windows.Forms.GroupBox()
        Me.Row4Button = New System.Windows.Forms.Button()
        Me.Row4Label = New System.Windows.Forms.Label()
        Me.Row5Group = New System.Windows.Forms.GroupBox()
        Me.Row5Button = New System.Windows.Forms.Button()
        Me.Row5Label = New System.Windows.Forms.Label()
        Me.Row6Group = New System.Windows.Forms.GroupBox()
        Me.Row6Button = New System.Windows.Forms.Button()
        Me.Row6Label = New System.Windows.Forms.Label()
        Me.Row7Group = New System.Windows.Forms.GroupBox()
        Me.Row7Button = New System.Windows.Forms.Button()
        Me.Row7Label = New System.Windows.Forms.Label()
        Me.Row8Group = New System.Windows.Forms.GroupBox()
        Me.Row8Button = New System.Windows.Forms.Button()
        Me.Row8Label = New System.Windows.Forms.Label()
        Me.Row9Group = New System.Windows.Forms.GroupBox()
        Me.Row9Button = New System.Windows.Forms.Button()
        Me.Row9Label = New System.Windows.Forms.Label()
        Me.Row10Group = New System.Windows.Forms.GroupBox()
        Me.Row10Button = New System.Windows.Forms.Button()
        Me.Row10Label = New System.Windows.Forms.Label()
        Me.MainPanel.SuspendLayout()
        Me.Row1Group.SuspendLayout()
        Me.FooterPanel.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        Me.Row2Group.SuspendLayout()
        Me.Row3Group.SuspendLayout()
        Me.Row4Group.SuspendLayout()
        Me.Row5Group.SuspendLayout()
        Me.Row6Group.SuspendLayout()
        Me.Row7Group.SuspendLayout()
        Me.Row8Group.SuspendLayout()
        Me.Row9Group.SuspendLayout()
        Me.Row10Group.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainPanel
        '
        Me.MainPanel.AutoScroll = True
        Me.MainPanel.AutoSize = True
        Me.MainPanel.Controls.Add(Me.Row10Group)
        Me.MainPanel.Controls.Add(Me.Row9Group)
        Me.MainPanel.Controls.Add(Me.Row8Group)
        Me.MainPanel.Controls.Add(Me.Row7Group)
        Me.MainPanel.Controls.Add(Me.Row6Group)
        Me.MainPanel.Controls.Add(Me.Row5Group)
        Me.MainPanel.Controls.Add(Me.Row4Group)
        Me.MainPanel.Controls.Add(Me.Row3Group)
        Me.MainPanel.Controls.Add(Me.Row2Group)
        Me.MainPanel.Controls.Add(Me.Row1Group)
        Me.MainPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainPanel.Location = New System.Drawing.Point(0, 80)
        Me.MainPanel.Name = ResourceStrings.GetString(-95969977)
        Me.MainPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.MainPanel.Size = New System.Drawing.Size(684, 588)
        Me.MainPanel.TabIndex = 13
        '
        'Row1Group
        '
        Me.Row1Group.Controls.Add(Me.Row1Button)
        Me.Row1Group.Controls.Add(Me.Row1Label)
        Me.Row1Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row1Group.Location = New System.Drawing.Point(10, 10)
        Me.Row1Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row1Group.Name = ResourceStrings.GetString(-95969902)
        Me.Row1Group.Size = New System.Drawing.Size(664, 57)
        Me.Row1Group.TabIndex = 19
        Me.Row1Group.TabStop = False
        '
        'Row1Button
        '
        Me.Row1Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row1Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row1Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row1Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row1Button.Location = New System.Drawing.Point(437, 15)
        Me.Row1Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row1Button.Name = ResourceStrings.GetString(-95963657)
        Me.Row1Button.Size = New System.Drawing.Size(209, 32)
        Me.Row1Button.TabIndex = 10
        Me.Row1Button.Text = ResourceStrings.GetString(-95963691)
        Me.Row1Button.UseVisualStyleBackColor = True
        '
        'Row1Label
        '
        Me.Row1Label.AutoSize = True
        Me.Row1Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row1Label.Location = New System.Drawing.Point(20, 23)
        Me.Row1Label.Name = ResourceStrings.GetString(-95970233)
        Me.Row1Label.Size = New System.Drawing.Size(191, 16)
        Me.Row1Label.TabIndex = 10
        Me.Row1Label.Text = ResourceStrings.GetString(-95963728)
        '
        'FooterPanel
        '
        Me.FooterPanel.BackColor = System.Drawing.Color.LightGray
        Me.FooterPanel.Controls.Add(Me.CancelButton)
        Me.FooterPanel.Controls.Add(Me.ButtonThemeClose)
        Me.FooterPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FooterPanel.Location = New System.Drawing.Point(0, 668)
        Me.FooterPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.FooterPanel.Name = ResourceStrings.GetString(-95970280)
        Me.FooterPanel.Size = New System.Drawing.Size(684, 64)
        Me.FooterPanel.TabIndex = 64
        '
        'CancelButton
        '
        Me.CancelButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.CancelButton.Location = New System.Drawing.Point(31, 16)
        Me.CancelButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CancelButton.Name = ResourceStrings.GetString(-95970299)
        Me.CancelButton.Size = New System.Drawing.Size(145, 32)
        Me.CancelButton.TabIndex = 7
        Me.CancelButton.Text = ResourceStrings.GetString(-95970060)
        Me.CancelButton.UseVisualStyleBackColor = True
        Me.CancelButton.Visible = False
        '
        'ButtonThemeClose
        '
        Me.ButtonThemeClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonThemeClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ButtonThemeClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonThemeClose.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.ButtonThemeClose.Location = New System.Drawing.Point(514, 16)
        Me.ButtonThemeClose.Margin = New System.Windows.Forms.Padding(4)
        Me.ButtonThemeClose.Name = ResourceStrings.GetString(-95970070)
        Me.ButtonThemeClose.Size = New System.Drawing.Size(145, 32)
        Me.ButtonThemeClose.TabIndex = 1
        Me.ButtonThemeClose.Text = ResourceStrings.GetString(-95970087)
        Me.ButtonThemeClose.UseVisualStyleBackColor = True
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Controls.Add(Me.TitleLabel)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.HeaderPanel.MinimumSize = New System.Drawing.Size(310, 80)
        Me.HeaderPanel.Name = ResourceStrings.GetString(-95970106)
        Me.HeaderPanel.Size = New System.Drawing.Size(684, 80)
        Me.HeaderPanel.TabIndex = 12
        '
        'TitleLabel
        '
        Me.TitleLabel.AutoSize = True
        Me.TitleLabel.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLabel.ForeColor = System.Drawing.Color.Black
        Me.TitleLabel.Location = New System.Drawing.Point(25, 18)
        Me.TitleLabel.Name = ResourceStrings.GetString(-95970142)
        Me.TitleLabel.Size = New System.Drawing.Size(462, 37)
        Me.TitleLabel.TabIndex = 1
        Me.TitleLabel.Text = ResourceStrings.GetString(-95963755)
        '
        'Row2Group
        '
        Me.Row2Group.Controls.Add(Me.Row2Button)
        Me.Row2Group.Controls.Add(Me.Row2Label)
        Me.Row2Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row2Group.Location = New System.Drawing.Point(10, 67)
        Me.Row2Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row2Group.Name = ResourceStrings.GetString(-95969289)
        Me.Row2Group.Size = New System.Drawing.Size(664, 57)
        Me.Row2Group.TabIndex = 22
        Me.Row2Group.TabStop = False
        '
        'Row2Button
        '
        Me.Row2Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row2Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row2Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row2Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row2Button.Location = New System.Drawing.Point(437, 15)
        Me.Row2Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row2Button.Name = ResourceStrings.GetString(-95964039)
        Me.Row2Button.Size = New System.Drawing.Size(209, 32)
        Me.Row2Button.TabIndex = 10
        Me.Row2Button.Text = ResourceStrings.GetString(-95964071)
        Me.Row2Button.UseVisualStyleBackColor = True
        '
        'Row2Label
        '
        Me.Row2Label.AutoSize = True
        Me.Row2Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row2Label.Location = New System.Drawing.Point(20, 23)
        Me.Row2Label.Name = ResourceStrings.GetString(-95969371)
        Me.Row2Label.Size = New System.Drawing.Size(204, 16)
        Me.Row2Label.TabIndex = 10
        Me.Row2Label.Text = ResourceStrings.GetString(-95964106)
        '
        'Row3Group
        '
        Me.Row3Group.Controls.Add(Me.Row3Button)
        Me.Row3Group.Controls.Add(Me.Row3Label)
        Me.Row3Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row3Group.Location = New System.Drawing.Point(10, 124)
        Me.Row3Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row3Group.Name = ResourceStrings.GetString(-95969996)
        Me.Row3Group.Size = New System.Drawing.Size(664, 57)
        Me.Row3Group.TabIndex = 23
        Me.Row3Group.TabStop = False
        '
        'Row3Button
        '
        Me.Row3Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row3Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row3Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row3Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row3Button.Location = New System.Drawing.Point(437, 15)
        Me.Row3Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row3Button.Name = ResourceStrings.GetString(-95964132)
        Me.Row3Button.Size = New System.Drawing.Size(209, 32)
        Me.Row3Button.TabIndex = 10
        Me.Row3Button.Text = ResourceStrings.GetString(-95963907)
        Me.Row3Button.UseVisualStyleBackColor = True
        '
        'Row3Label
        '
        Me.Row3Label.AutoSize = True
        Me.Row3Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row3Label.Location = New System.Drawing.Point(20, 23)
        Me.Row3Label.Name = ResourceStrings.GetString(-95969827)
        Me.Row3Label.Size = New System.Drawing.Size(178, 16)
        Me.Row3Label.TabIndex = 10
        Me.Row3Label.Text = ResourceStrings.GetString(-95963942)
        '
        'Row4Group
        '
        Me.Row4Group.Controls.Add(Me.Row4Button)
        Me.Row4Group.Controls.Add(Me.Row4Label)
        Me.Row4Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row4Group.Location = New System.Drawing.Point(10, 181)
        Me.Row4Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row4Group.Name = ResourceStrings.GetString(-95970170)
        Me.Row4Group.Size = New System.Drawing.Size(664, 57)
        Me.Row4Group.TabIndex = 24
        Me.Row4Group.TabStop = False
        '
        'Row4Button
        '
        Me.Row4Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row4Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row4Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row4Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row4Button.Location = New System.Drawing.Point(437, 15)
        Me.Row4Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row4Button.Name = ResourceStrings.GetString(-95963973)
        Me.Row4Button.Size = New System.Drawing.Size(209, 32)
        Me.Row4Button.TabIndex = 10
        Me.Row4Button.Text = ResourceStrings.GetString(-95964005)
        Me.Row4Button.UseVisualStyleBackColor = True
        '
        'Row4Label
        '
        Me.Row4Label.AutoSize = True
        Me.Row4Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row4Label.Location = New System.Drawing.Point(20, 23)
        Me.Row4Label.Name = ResourceStrings.GetString(-95969488)
        Me.Row4Label.Size = New System.Drawing.Size(165, 16)
        Me.Row4Label.TabIndex = 10
        Me.Row4Label.Text = ResourceStrings.GetString(-95963274)
        '
        'Row5Group
        '
        Me.Row5Group.Controls.Add(Me.Row5Button)
        Me.Row5Group.Controls.Add(Me.Row5Label)
        Me.Row5Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row5Group.Location = New System.Drawing.Point(10, 238)
        Me.Row5Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row5Group.Name = ResourceStrings.GetString(-95971900)
        Me.Row5Group.Size = New System.Drawing.Size(664, 57)
        Me.Row5Group.TabIndex = 25
        Me.Row5Group.TabStop = False
        '
        'Row5Button
        '
        Me.Row5Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row5Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row5Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row5Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row5Button.Location = New System.Drawing.Point(437, 15)
        Me.Row5Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row5Button.Name = ResourceStrings.GetString(-95963307)
        Me.Row5Button.Size = New System.Drawing.Size(209, 32)
        Me.Row5Button.TabIndex = 10
        Me.Row5Button.Text = ResourceStrings.GetString(-95963340)
        Me.Row5Button.UseVisualStyleBackColor = True
        '
        'Row5Label
        '
        Me.Row5Label.AutoSize = True
        Me.Row5Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row5Label.Location = New System.Drawing.Point(20, 23)
        Me.Row5Label.Name = ResourceStrings.GetString(-95971916)
        Me.Row5Label.Size = New System.Drawing.Size(154, 16)
        Me.Row5Label.TabIndex = 10
        Me.Row5Label.Text = ResourceStrings.GetString(-95963346)
        '
        'Row6Group
        '
        Me.Row6Group.Controls.Add(Me.Row6Button)
        Me.Row6Group.Controls.Add(Me.Row6Label)
        Me.Row6Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row6Group.Location = New System.Drawing.Point(10, 295)
        Me.Row6Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row6Group.Name = ResourceStrings.GetString(-95972033)
        Me.Row6Group.Size = New System.Drawing.Size(664, 57)
        Me.Row6Group.TabIndex = 26
        Me.Row6Group.TabStop = False
        '
        'Row6Button
        '
        Me.Row6Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row6Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row6Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row6Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row6Button.Location = New System.Drawing.Point(437, 15)
        Me.Row6Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row6Button.Name = ResourceStrings.GetString(-95963380)
        Me.Row6Button.Size = New System.Drawing.Size(209, 32)
        Me.Row6Button.TabIndex = 10
        Me.Row6Button.Text = ResourceStrings.GetString(-95963161)
        Me.Row6Button.UseVisualStyleBackColor = True
        '
        'Row6Label
        '
        Me.Row6Label.AutoSize = True
        Me.Row6Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row6Label.Location = New System.Drawing.Point(20, 23)
        Me.Row6Label.Name = ResourceStrings.GetString(-95972049)
        Me.Row6Label.Size = New System.Drawing.Size(186, 16)
        Me.Row6Label.TabIndex = 10
        Me.Row6Label.Text = ResourceStrings.GetString(-95963200)
        '
        'Row7Group
        '
        Me.Row7Group.Controls.Add(Me.Row7Button)
        Me.Row7Group.Controls.Add(Me.Row7Label)
        Me.Row7Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row7Group.Location = New System.Drawing.Point(10, 352)
        Me.Row7Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row7Group.Name = ResourceStrings.GetString(-95972097)
        Me.Row7Group.Size = New System.Drawing.Size(664, 57)
        Me.Row7Group.TabIndex = 27
        Me.Row7Group.TabStop = False
        '
        'Row7Button
        '
        Me.Row7Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row7Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row7Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row7Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row7Button.Location = New System.Drawing.Point(437, 15)
        Me.Row7Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row7Button.Name = ResourceStrings.GetString(-95963228)
        Me.Row7Button.Size = New System.Drawing.Size(209, 32)
        Me.Row7Button.TabIndex = 10
        Me.Row7Button.Text = ResourceStrings.GetString(-95963263)
        Me.Row7Button.UseVisualStyleBackColor = True
        '
        'Row7Label
        '
        Me.Row7Label.AutoSize = True
        Me.Row7Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row7Label.Location = New System.Drawing.Point(20, 23)
        Me.Row7Label.Name = ResourceStrings.GetString(-95972113)
        Me.Row7Label.Size = New System.Drawing.Size(148, 16)
        Me.Row7Label.TabIndex = 10
        Me.Row7Label.Text = ResourceStrings.GetString(-95963526)
        '
        'Row8Group
        '
        Me.Row8Group.Controls.Add(Me.Row8Button)
        Me.Row8Group.Controls.Add(Me.Row8Label)
        Me.Row8Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row8Group.Location = New System.Drawing.Point(10, 409)
        Me.Row8Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row8Group.Name = ResourceStrings.GetString(-95972270)
        Me.Row8Group.Size = New System.Drawing.Size(664, 57)
        Me.Row8Group.TabIndex = 28
        Me.Row8Group.TabStop = False
        '
        'Row8Button
        '
        Me.Row8Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row8Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row8Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row8Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row8Button.Location = New System.Drawing.Point(437, 15)
        Me.Row8Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row8Button.Name = ResourceStrings.GetString(-95963561)
        Me.Row8Button.Size = New System.Drawing.Size(209, 32)
        Me.Row8Button.TabIndex = 10
        Me.Row8Button.Text = ResourceStrings.GetString(-95963596)
        Me.Row8Button.UseVisualStyleBackColor = True
        '
        'Row8Label
        '
        Me.Row8Label.AutoSize = True
        Me.Row8Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row8Label.Location = New System.Drawing.Point(20, 23)
        Me.Row8Label.Name = ResourceStrings.GetString(-95972286)
        Me.Row8Label.Size = New System.Drawing.Size(198, 16)
        Me.Row8Label.TabIndex = 10
        Me.Row8Label.Text = ResourceStrings.GetString(-95963604)
        '
        'Row9Group
        '
        Me.Row9Group.Controls.Add(Me.Row9Button)
        Me.Row9Group.Controls.Add(Me.Row9Label)
        Me.Row9Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row9Group.Location = New System.Drawing.Point(10, 466)
        Me.Row9Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row9Group.Name = ResourceStrings.GetString(-95963406)
        Me.Row9Group.Size = New System.Drawing.Size(664, 57)
        Me.Row9Group.TabIndex = 29
        Me.Row9Group.TabStop = False
        '
        'Row9Button
        '
        Me.Row9Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row9Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row9Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row9Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row9Button.Location = New System.Drawing.Point(437, 15)
        Me.Row9Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row9Button.Name = ResourceStrings.GetString(-95963422)
        Me.Row9Button.Size = New System.Drawing.Size(209, 32)
        Me.Row9Button.TabIndex = 10
        Me.Row9Button.Text = ResourceStrings.GetString(-95963456)
        Me.Row9Button.UseVisualStyleBackColor = True
        '
        'Row9Label
        '
        Me.Row9Label.AutoSize = True
        Me.Row9Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row9Label.Location = New System.Drawing.Point(20, 23)
        Me.Row9Label.Name = ResourceStrings.GetString(-95970565)
        Me.Row9Label.Size = New System.Drawing.Size(156, 16)
        Me.Row9Label.TabIndex = 10
        Me.Row9Label.Text = ResourceStrings.GetString(-95963462)
        '
        'Row10Group
        '
        Me.Row10Group.Controls.Add(Me.Row10Button)
        Me.Row10Group.Controls.Add(Me.Row10Label)
        Me.Row10Group.Dock = System.Windows.Forms.DockStyle.Top
        Me.Row10Group.Location = New System.Drawing.Point(10, 523)
        Me.Row10Group.Margin = New System.Windows.Forms.Padding(10)
        Me.Row10Group.Name = ResourceStrings.GetString(-95963496)
        Me.Row10Group.Size = New System.Drawing.Size(664, 57)
        Me.Row10Group.TabIndex = 30
        Me.Row10Group.TabStop = False
        '
        'Row10Button
        '
        Me.Row10Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Row10Button.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Row10Button.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row10Button.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Row10Button.Location = New System.Drawing.Point(437, 15)
        Me.Row10Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Row10Button.Name = ResourceStrings.GetString(-95963511)
        Me.Row10Button.Size = New System.Drawing.Size(209, 32)
        Me.Row10Button.TabIndex = 10
        Me.Row10Button.Text = ResourceStrings.GetString(-95964823)
        Me.Row10Button.UseVisualStyleBackColor = True
        '
        'Row10Label
        '
        Me.Row10Label.AutoSize = True
        Me.Row10Label.Font = New System.Drawing.Font(ResourceStrings.GetString(-95970012), 9.75!)
        Me.Row10Label.Location = New System.Drawing.Point(20, 23)
        Me.Row10Label.Name = ResourceStrings.GetString(-95968982)
        Me.Row10Label.Size = New System.Drawing.Size(170, 16)
        Me.Row10Label.TabIndex = 10
        Me.Row10Label.Text = ResourceStrings.GetString(-95964859)
        '
        'FrmTransactionImporterMappingSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(684, 732)
        Me.Controls.Add(Me.MainPanel)
        Me.Controls.Add(Me.FooterPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Icon = CType(resources.GetObject(ResourceStrings.GetString(-95969682)), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(700, 400)
        Me.Name = ResourceStrings.GetString(-95964891)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = ResourceStrings.GetString(-95963755)
        Me.MainPanel.ResumeLayout(False)
        Me.Row1Group.ResumeLayout(False)
        Me.Row1Group.PerformLayout()
        Me.FooterPanel.ResumeLayout(False)
        Me.HeaderPanel.ResumeLayout(False)
        Me.HeaderPanel.PerformLayout()
        Me.Row2Group.ResumeLayout(False)
        Me.Row2Group.PerformLayout()
        Me.Row3Group.ResumeLayout(False)
        Me.Row3Group.PerformLayout()
        Me.Row4Group.ResumeLayout(False)
        Me.Row4Group.PerformLayout()
        Me.Row5Group.ResumeLayout(False)
        Me.Row5Group.PerformLayout()
        Me.Row6Group.ResumeLayout(False)
        Me.Row6Group.PerformLayout()
        Me.Row7Group.ResumeLayout(False)
        Me.Row7Group.PerformLayout()
        Me.Row8Group.ResumeLayout(False)
        Me.Row8Group.PerformLayout()
        Me.Row9Group.ResumeLayout(False)
        Me.Row9Group.PerformLayout()
        Me.Row10Group.ResumeLayout(False)
        Me.Row10Group.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HeaderPanel As AdvantageControls.AdvantageHeaderPanel
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Friend WithEvents Row1Button As System.Windows.Forms.Button
    Friend WithEvents Row1Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row1Label As System.Windows.Forms.Label
    Friend WithEvents FooterPanel As System.Windows.Forms.Panel
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ButtonThemeClose As System.Windows.Forms.Button
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents Row10Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row10Button As System.Windows.Forms.Button
    Friend WithEvents Row10Label As System.Windows.Forms.Label
    Friend WithEvents Row9Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row9Button As System.Windows.Forms.Button
    Friend WithEvents Row9Label As System.Windows.Forms.Label
    Friend WithEvents Row8Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row8Button As System.Windows.Forms.Button
    Friend WithEvents Row8Label As System.Windows.Forms.Label
    Friend WithEvents Row7Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row7Button As System.Windows.Forms.Button
    Friend WithEvents Row7Label As System.Windows.Forms.Label
    Friend WithEvents Row6Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row6Button As System.Windows.Forms.Button
    Friend WithEvents Row6Label As System.Windows.Forms.Label
    Friend WithEvents Row5Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row5Button As System.Windows.Forms.Button
    Friend WithEvents Row5Label As System.Windows.Forms.Label
    Friend WithEvents Row4Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row4Button As System.Windows.Forms.Button
    Friend WithEvents Row4Label As System.Windows.Forms.Label
    Friend WithEvents Row3Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row3Button As System.Windows.Forms.Button
    Friend WithEvents Row3Label As System.Windows.Forms.Label
    Friend WithEvents Row2Group As System.Windows.Forms.GroupBox
    Friend WithEvents Row2Button As System.Windows.Forms.Button
    Friend WithEvents Row2Label As System.Windows.Forms.Label
End Class
