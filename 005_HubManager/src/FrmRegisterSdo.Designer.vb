<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmRegisterSdo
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmRegisterSdo))
        Me.InstructionLabel = New System.Windows.Forms.Label
        Me.NoticeLabel = New System.Windows.Forms.Label
        Me.InputGroup = New System.Windows.Forms.GroupBox
        Me.CancelButton = New System.Windows.Forms.Button
        Me.OkButton = New System.Windows.Forms.Button
        Me.CodeBox = New System.Windows.Forms.TextBox
        Me.SdoNumberBox = New System.Windows.Forms.TextBox
        Me.CodeLabel = New System.Windows.Forms.Label
        Me.SdoNumberLabel = New System.Windows.Forms.Label
        Me.HintLabel = New System.Windows.Forms.Label
        Me.InputGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'InstructionLabel
        '
        Me.InstructionLabel.AutoSize = True
        Me.InstructionLabel.Location = New System.Drawing.Point(12, 9)
        Me.InstructionLabel.MaximumSize = New System.Drawing.Size(0, 100)
        Me.InstructionLabel.MinimumSize = New System.Drawing.Size(0, 50)
        Me.InstructionLabel.Name = "Label1"
        Me.InstructionLabel.Size = New System.Drawing.Size(434, 50)
        Me.InstructionLabel.TabIndex = 0
        Me.InstructionLabel.Text = resources.GetString("Label1.Text")
        '
        'NoticeLabel
        '
        Me.NoticeLabel.AutoSize = True
        Me.NoticeLabel.Location = New System.Drawing.Point(12, 59)
        Me.NoticeLabel.Name = "Label2"
        Me.NoticeLabel.Size = New System.Drawing.Size(408, 104)
        Me.NoticeLabel.TabIndex = 0
        Me.NoticeLabel.Text = resources.GetString("Label2.Text")
        '
        'InputGroup
        '
        Me.InputGroup.Controls.Add(Me.CancelButton)
        Me.InputGroup.Controls.Add(Me.OkButton)
        Me.InputGroup.Controls.Add(Me.CodeBox)
        Me.InputGroup.Controls.Add(Me.SdoNumberBox)
        Me.InputGroup.Controls.Add(Me.CodeLabel)
        Me.InputGroup.Controls.Add(Me.SdoNumberLabel)
        Me.InputGroup.Controls.Add(Me.HintLabel)
        Me.InputGroup.Location = New System.Drawing.Point(17, 176)
        Me.InputGroup.Name = "GroupBox1"
        Me.InputGroup.Size = New System.Drawing.Size(423, 167)
        Me.InputGroup.TabIndex = 0
        Me.InputGroup.TabStop = False
        Me.InputGroup.Text = " Register Setup Data Only (SDO) Table "
        '
        'CancelButton
        '
        Me.CancelButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(35, 126)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(131, 25)
        Me.CancelButton.TabIndex = 4
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Me.OkButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OkButton.Location = New System.Drawing.Point(238, 126)
        Me.OkButton.Name = "OkayButton"
        Me.OkButton.Size = New System.Drawing.Size(131, 25)
        Me.OkButton.TabIndex = 3
        Me.OkButton.Text = "Register"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'CodeBox
        '
        Me.CodeBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.CodeBox.Location = New System.Drawing.Point(190, 88)
        Me.CodeBox.MaxLength = 7
        Me.CodeBox.Name = "txtConfirm"
        Me.CodeBox.Size = New System.Drawing.Size(131, 20)
        Me.CodeBox.TabIndex = 2
        '
        'SdoNumberBox
        '
        Me.SdoNumberBox.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.SdoNumberBox.Location = New System.Drawing.Point(190, 54)
        Me.SdoNumberBox.MaxLength = 7
        Me.SdoNumberBox.Name = "txtSDO"
        Me.SdoNumberBox.Size = New System.Drawing.Size(131, 20)
        Me.SdoNumberBox.TabIndex = 1
        '
        'CodeLabel
        '
        Me.CodeLabel.AutoSize = True
        Me.CodeLabel.Location = New System.Drawing.Point(76, 91)
        Me.CodeLabel.Name = "Label4"
        Me.CodeLabel.Size = New System.Drawing.Size(77, 13)
        Me.CodeLabel.TabIndex = 2
        Me.CodeLabel.Text = "Confirm SDO:"
        '
        'SdoNumberLabel
        '
        Me.SdoNumberLabel.AutoSize = True
        Me.SdoNumberLabel.Location = New System.Drawing.Point(76, 57)
        Me.SdoNumberLabel.Name = "Label5"
        Me.SdoNumberLabel.Size = New System.Drawing.Size(74, 13)
        Me.SdoNumberLabel.TabIndex = 1
        Me.SdoNumberLabel.Text = "Enter SDO #:"
        '
        'HintLabel
        '
        Me.HintLabel.AutoSize = True
        Me.HintLabel.Location = New System.Drawing.Point(20, 21)
        Me.HintLabel.Name = "Label7"
        Me.HintLabel.Size = New System.Drawing.Size(375, 13)
        Me.HintLabel.TabIndex = 0
        Me.HintLabel.Text = "Please fill out the information below to register the setup data only (SDO) table" & _
            "."
        '
        'FrmRegisterSdo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(452, 355)
        Me.Controls.Add(Me.InputGroup)
        Me.Controls.Add(Me.NoticeLabel)
        Me.Controls.Add(Me.InstructionLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmRegisterSdo"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Register Setup Data Only Table"
        Me.InputGroup.ResumeLayout(False)
        Me.InputGroup.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents InstructionLabel As System.Windows.Forms.Label
    Friend WithEvents NoticeLabel As System.Windows.Forms.Label
    Friend WithEvents InputGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SdoNumberBox As System.Windows.Forms.TextBox
    Friend WithEvents CodeLabel As System.Windows.Forms.Label
    Friend WithEvents SdoNumberLabel As System.Windows.Forms.Label
    Friend WithEvents HintLabel As System.Windows.Forms.Label
    Friend WithEvents CodeBox As System.Windows.Forms.TextBox
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
End Class
