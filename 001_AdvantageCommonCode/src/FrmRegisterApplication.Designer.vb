<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmRegisterApplication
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmRegisterApplication))
        Me.EmailLabel = New System.Windows.Forms.Label()
        Me.ContentPanel = New System.Windows.Forms.Panel()
        Me.NoteLabel = New System.Windows.Forms.Label()
        Me.ExistingAccountRadio = New System.Windows.Forms.RadioButton()
        Me.NewAccountRadio = New System.Windows.Forms.RadioButton()
        Me.ConfirmPasswordLabel = New System.Windows.Forms.Label()
        Me.PasswordLabel = New System.Windows.Forms.Label()
        Me.PasswordConfirmBox = New System.Windows.Forms.TextBox()
        Me.PasswordBox = New System.Windows.Forms.TextBox()
        Me.SurnameStarLabel = New System.Windows.Forms.Label()
        Me.FirstNameStarLabel = New System.Windows.Forms.Label()
        Me.FirstNameLabel = New System.Windows.Forms.Label()
        Me.FirstNameBox = New System.Windows.Forms.TextBox()
        Me.SurnameLabel = New System.Windows.Forms.Label()
        Me.SurnameBox = New System.Windows.Forms.TextBox()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.IntroLabel = New System.Windows.Forms.Label()
        Me.ConfirmEmailLabel = New System.Windows.Forms.Label()
        Me.ConfirmEmailBox = New System.Windows.Forms.TextBox()
        Me.EmailBox = New System.Windows.Forms.TextBox()
        Me.ContentPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'EmailLabel
        '
        Me.EmailLabel.AutoSize = True
        Me.EmailLabel.Location = New System.Drawing.Point(85, 170)
        Me.EmailLabel.Name = "lblTitle"
        Me.EmailLabel.Size = New System.Drawing.Size(79, 13)
        Me.EmailLabel.TabIndex = 4
        Me.EmailLabel.Text = "Product Name:"
        '
        'ContentPanel
        '
        Me.ContentPanel.Controls.Add(Me.NoteLabel)
        Me.ContentPanel.Controls.Add(Me.ExistingAccountRadio)
        Me.ContentPanel.Controls.Add(Me.NewAccountRadio)
        Me.ContentPanel.Controls.Add(Me.ConfirmPasswordLabel)
        Me.ContentPanel.Controls.Add(Me.PasswordLabel)
        Me.ContentPanel.Controls.Add(Me.PasswordConfirmBox)
        Me.ContentPanel.Controls.Add(Me.PasswordBox)
        Me.ContentPanel.Controls.Add(Me.SurnameStarLabel)
        Me.ContentPanel.Controls.Add(Me.FirstNameStarLabel)
        Me.ContentPanel.Controls.Add(Me.FirstNameLabel)
        Me.ContentPanel.Controls.Add(Me.FirstNameBox)
        Me.ContentPanel.Controls.Add(Me.SurnameLabel)
        Me.ContentPanel.Controls.Add(Me.SurnameBox)
        Me.ContentPanel.Controls.Add(Me.CancelButton)
        Me.ContentPanel.Controls.Add(Me.OkButton)
        Me.ContentPanel.Controls.Add(Me.IntroLabel)
        Me.ContentPanel.Controls.Add(Me.ConfirmEmailLabel)
        Me.ContentPanel.Controls.Add(Me.EmailLabel)
        Me.ContentPanel.Controls.Add(Me.ConfirmEmailBox)
        Me.ContentPanel.Controls.Add(Me.EmailBox)
        Me.ContentPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentPanel.Location = New System.Drawing.Point(0, 0)
        Me.ContentPanel.Name = "pnlCM"
        Me.ContentPanel.Size = New System.Drawing.Size(487, 363)
        Me.ContentPanel.TabIndex = 1
        '
        'NoteLabel
        '
        Me.NoteLabel.Location = New System.Drawing.Point(22, 43)
        Me.NoteLabel.Name = "Label1"
        Me.NoteLabel.Size = New System.Drawing.Size(440, 29)
        Me.NoteLabel.TabIndex = 21
        Me.NoteLabel.Text = "Only one additional site is included in your licence so normally this message wil" & _
    "l only appear once."
        Me.NoteLabel.Visible = False
        '
        'ExistingAccountRadio
        '
        Me.ExistingAccountRadio.AutoSize = True
        Me.ExistingAccountRadio.Location = New System.Drawing.Point(251, 63)
        Me.ExistingAccountRadio.Name = "rdbExisting"
        Me.ExistingAccountRadio.Size = New System.Drawing.Size(138, 17)
        Me.ExistingAccountRadio.TabIndex = 2
        Me.ExistingAccountRadio.Text = "Use Existing Account"
        Me.ExistingAccountRadio.UseVisualStyleBackColor = True
        '
        'NewAccountRadio
        '
        Me.NewAccountRadio.AutoSize = True
        Me.NewAccountRadio.Checked = True
        Me.NewAccountRadio.Location = New System.Drawing.Point(64, 63)
        Me.NewAccountRadio.Name = "rdbCreate"
        Me.NewAccountRadio.Size = New System.Drawing.Size(154, 17)
        Me.NewAccountRadio.TabIndex = 1
        Me.NewAccountRadio.TabStop = True
        Me.NewAccountRadio.Text = "Create New Account"
        Me.NewAccountRadio.UseVisualStyleBackColor = True
        '
        'ConfirmPasswordLabel
        '
        Me.ConfirmPasswordLabel.AutoSize = True
        Me.ConfirmPasswordLabel.Location = New System.Drawing.Point(61, 266)
        Me.ConfirmPasswordLabel.Name = "Label4"
        Me.ConfirmPasswordLabel.Size = New System.Drawing.Size(103, 13)
        Me.ConfirmPasswordLabel.TabIndex = 20
        Me.ConfirmPasswordLabel.Text = "Confirm Password:"
        '
        'PasswordLabel
        '
        Me.PasswordLabel.AutoSize = True
        Me.PasswordLabel.Location = New System.Drawing.Point(104, 234)
        Me.PasswordLabel.Name = "lblMandatory"
        Me.PasswordLabel.Size = New System.Drawing.Size(60, 13)
        Me.PasswordLabel.TabIndex = 18
        Me.PasswordLabel.Text = "Password:"
        '
        'PasswordConfirmBox
        '
        Me.PasswordConfirmBox.Location = New System.Drawing.Point(180, 263)
        Me.PasswordConfirmBox.Name = "txtFName"
        Me.PasswordConfirmBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordConfirmBox.Size = New System.Drawing.Size(231, 20)
        Me.PasswordConfirmBox.TabIndex = 8
        '
        'PasswordBox
        '
        Me.PasswordBox.Location = New System.Drawing.Point(180, 231)
        Me.PasswordBox.Name = "lblPwd2"
        Me.PasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordBox.Size = New System.Drawing.Size(231, 20)
        Me.PasswordBox.TabIndex = 7
        '
        'SurnameStarLabel
        '
        Me.SurnameStarLabel.AutoSize = True
        Me.SurnameStarLabel.Location = New System.Drawing.Point(153, 138)
        Me.SurnameStarLabel.Name = "lblPwd1"
        Me.SurnameStarLabel.Size = New System.Drawing.Size(11, 13)
        Me.SurnameStarLabel.TabIndex = 16
        Me.SurnameStarLabel.Text = "*"
        Me.SurnameStarLabel.Visible = False
        '
        'FirstNameStarLabel
        '
        Me.FirstNameStarLabel.AutoSize = True
        Me.FirstNameStarLabel.Location = New System.Drawing.Point(153, 106)
        Me.FirstNameStarLabel.Name = "txtSName"
        Me.FirstNameStarLabel.Size = New System.Drawing.Size(11, 13)
        Me.FirstNameStarLabel.TabIndex = 15
        Me.FirstNameStarLabel.Text = "*"
        Me.FirstNameStarLabel.Visible = False
        '
        'FirstNameLabel
        '
        Me.FirstNameLabel.AutoSize = True
        Me.FirstNameLabel.Location = New System.Drawing.Point(102, 106)
        Me.FirstNameLabel.Name = "lblSName"
        Me.FirstNameLabel.Size = New System.Drawing.Size(55, 13)
        Me.FirstNameLabel.TabIndex = 14
        Me.FirstNameLabel.Text = "First Name:"
        '
        'FirstNameBox
        '
        Me.FirstNameBox.Location = New System.Drawing.Point(180, 103)
        Me.FirstNameBox.Name = "txtEmail"
        Me.FirstNameBox.Size = New System.Drawing.Size(231, 20)
        Me.FirstNameBox.TabIndex = 3
        '
        'SurnameLabel
        '
        Me.SurnameLabel.AutoSize = True
        Me.SurnameLabel.Location = New System.Drawing.Point(108, 138)
        Me.SurnameLabel.Name = "lblEmail"
        Me.SurnameLabel.Size = New System.Drawing.Size(49, 13)
        Me.SurnameLabel.TabIndex = 12
        Me.SurnameLabel.Text = "Surname:"
        '
        'SurnameBox
        '
        Me.SurnameBox.Location = New System.Drawing.Point(180, 135)
        Me.SurnameBox.Name = "txtPassword2"
        Me.SurnameBox.Size = New System.Drawing.Size(231, 20)
        Me.SurnameBox.TabIndex = 4
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(231, 311)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 10
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OkButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OkButton.Location = New System.Drawing.Point(321, 311)
        Me.OkButton.Name = "btnOK"
        Me.OkButton.Size = New System.Drawing.Size(90, 23)
        Me.OkButton.TabIndex = 9
        Me.OkButton.Text = "Register"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'IntroLabel
        '
        Me.IntroLabel.Location = New System.Drawing.Point(22, 13)
        Me.IntroLabel.Name = "lblError"
        Me.IntroLabel.Size = New System.Drawing.Size(440, 30)
        Me.IntroLabel.TabIndex = 6
        '
        'ConfirmEmailLabel
        '
        Me.ConfirmEmailLabel.AutoSize = True
        Me.ConfirmEmailLabel.Location = New System.Drawing.Point(42, 202)
        Me.ConfirmEmailLabel.Name = "lblEmail2"
        Me.ConfirmEmailLabel.Size = New System.Drawing.Size(122, 13)
        Me.ConfirmEmailLabel.TabIndex = 5
        Me.ConfirmEmailLabel.Text = "Confirm Email Address:"
        '
        'ConfirmEmailBox
        '
        Me.ConfirmEmailBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Lower
        Me.ConfirmEmailBox.Location = New System.Drawing.Point(180, 199)
        Me.ConfirmEmailBox.Name = "txtEmail2"
        Me.ConfirmEmailBox.Size = New System.Drawing.Size(231, 20)
        Me.ConfirmEmailBox.TabIndex = 6
        '
        'EmailBox
        '
        Me.EmailBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Lower
        Me.EmailBox.Location = New System.Drawing.Point(180, 167)
        Me.EmailBox.Name = "txtEmailAddress"
        Me.EmailBox.Size = New System.Drawing.Size(231, 20)
        Me.EmailBox.TabIndex = 5
        '
        'FrmRegisterApplication
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(487, 363)
        Me.Controls.Add(Me.ContentPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(503, 402)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(503, 164)
        Me.Name = "FrmRegisterApplication"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Register Application"
        Me.ContentPanel.ResumeLayout(False)
        Me.ContentPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents EmailLabel As System.Windows.Forms.Label
    Friend WithEvents ContentPanel As System.Windows.Forms.Panel
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents IntroLabel As System.Windows.Forms.Label
    Friend WithEvents ConfirmEmailLabel As System.Windows.Forms.Label
    Friend WithEvents ConfirmEmailBox As System.Windows.Forms.TextBox
    Friend WithEvents EmailBox As System.Windows.Forms.TextBox
    Friend WithEvents FirstNameLabel As System.Windows.Forms.Label
    Friend WithEvents FirstNameBox As System.Windows.Forms.TextBox
    Friend WithEvents SurnameLabel As System.Windows.Forms.Label
    Friend WithEvents SurnameBox As System.Windows.Forms.TextBox
    Friend WithEvents SurnameStarLabel As System.Windows.Forms.Label
    Friend WithEvents FirstNameStarLabel As System.Windows.Forms.Label
    Friend WithEvents ConfirmPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents PasswordConfirmBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents ExistingAccountRadio As System.Windows.Forms.RadioButton
    Friend WithEvents NewAccountRadio As System.Windows.Forms.RadioButton
    Friend WithEvents NoteLabel As System.Windows.Forms.Label
End Class
