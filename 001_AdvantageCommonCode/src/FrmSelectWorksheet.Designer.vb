<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSelectWorksheet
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
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSelectWorksheet))
        Me.BottomPanel = New System.Windows.Forms.Panel()
        Me.SelectButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.WorksheetGrid = New System.Windows.Forms.DataGridView()
        Me.SecondColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FirstColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.HeaderPanel = New AdvantageControls.AdvantageHeaderPanel()
        Me.BottomPanel.SuspendLayout()
        CType(Me.WorksheetGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BottomPanel
        '
        Me.BottomPanel.BackColor = System.Drawing.Color.LightGray
        Me.BottomPanel.Controls.Add(Me.SelectButton)
        Me.BottomPanel.Controls.Add(Me.CancelButton)
        Me.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BottomPanel.Location = New System.Drawing.Point(0, 371)
        Me.BottomPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.BottomPanel.Name = "AcpTopPanel"
        Me.BottomPanel.Size = New System.Drawing.Size(648, 64)
        Me.BottomPanel.TabIndex = 65
        '
        'SelectButton
        '
        Me.SelectButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SelectButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SelectButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SelectButton.Location = New System.Drawing.Point(325, 16)
        Me.SelectButton.Margin = New System.Windows.Forms.Padding(4)
        Me.SelectButton.Name = "btnClose"
        Me.SelectButton.Size = New System.Drawing.Size(145, 32)
        Me.SelectButton.TabIndex = 1
        Me.SelectButton.Text = "Open Worksheet"
        Me.SelectButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CancelButton.Location = New System.Drawing.Point(478, 16)
        Me.CancelButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(145, 32)
        Me.CancelButton.TabIndex = 2
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'WorksheetGrid
        '
        Me.WorksheetGrid.AllowUserToAddRows = False
        Me.WorksheetGrid.AllowUserToDeleteRows = False
        Me.WorksheetGrid.AllowUserToResizeColumns = False
        Me.WorksheetGrid.AllowUserToResizeRows = False
        Me.WorksheetGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.WorksheetGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.WorksheetGrid.BackgroundColor = System.Drawing.Color.White
        Me.WorksheetGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.WorksheetGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.WorksheetGrid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.WorksheetGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.WorksheetGrid.ColumnHeadersHeight = 36
        Me.WorksheetGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.WorksheetGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.FirstColumn})
        Me.WorksheetGrid.Cursor = System.Windows.Forms.Cursors.Hand
        Me.WorksheetGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WorksheetGrid.Location = New System.Drawing.Point(0, 80)
        Me.WorksheetGrid.Margin = New System.Windows.Forms.Padding(30)
        Me.WorksheetGrid.MultiSelect = False
        Me.WorksheetGrid.Name = "dgvTable"
        Me.WorksheetGrid.RowHeadersVisible = False
        Me.WorksheetGrid.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.WorksheetGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.WorksheetGrid.ShowEditingIcon = False
        Me.WorksheetGrid.Size = New System.Drawing.Size(648, 291)
        Me.WorksheetGrid.TabIndex = 3
        '
        'SecondColumn
        '
        Me.SecondColumn.FillWeight = 500.0!
        Me.SecondColumn.HeaderText = "Name"
        Me.SecondColumn.Name = "TableName"
        Me.SecondColumn.ReadOnly = True
        Me.SecondColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.SecondColumn.Width = 648
        '
        'FirstColumn
        '
        Me.FirstColumn.FillWeight = 500.0!
        Me.FirstColumn.HeaderText = "Name"
        Me.FirstColumn.Name = "DataGridViewTextBoxColumn2"
        Me.FirstColumn.ReadOnly = True
        Me.FirstColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.HeaderPanel.MinimumSize = New System.Drawing.Size(310, 80)
        Me.HeaderPanel.Name = "AcpHeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(648, 80)
        Me.HeaderPanel.TabIndex = 13
        '
        'FrmSelectWorksheet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(648, 435)
        Me.Controls.Add(Me.WorksheetGrid)
        Me.Controls.Add(Me.BottomPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(600, 400)
        Me.Name = "FrmSelectWorksheet"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select a worksheet"
        Me.BottomPanel.ResumeLayout(False)
        CType(Me.WorksheetGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents HeaderPanel As AdvantageControls.AdvantageHeaderPanel
    Friend WithEvents BottomPanel As Panel
    Friend WithEvents SelectButton As Button
    Friend Shadows WithEvents CancelButton As Button
    Friend WithEvents WorksheetGrid As DataGridView
    Friend WithEvents FirstColumn As DataGridViewTextBoxColumn
    Friend WithEvents SecondColumn As DataGridViewTextBoxColumn
End Class
