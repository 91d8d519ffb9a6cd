<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLogs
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmLogs))
        Me.BottomPanel = New System.Windows.Forms.Panel()
        Me.OpenButton = New System.Windows.Forms.Button()
        Me.SendButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.LogGrid = New System.Windows.Forms.DataGridView()
        Me.GridPanel = New System.Windows.Forms.Panel()
        Me.TitleColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DetailColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DateColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PathColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.HeaderPanel = New AdvantageControls.AdvantageHeaderPanel()
        Me.BottomPanel.SuspendLayout()
        CType(Me.LogGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GridPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'BottomPanel
        '
        Me.BottomPanel.BackColor = System.Drawing.Color.LightGray
        Me.BottomPanel.Controls.Add(Me.OpenButton)
        Me.BottomPanel.Controls.Add(Me.SendButton)
        Me.BottomPanel.Controls.Add(Me.CloseButton)
        Me.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BottomPanel.Location = New System.Drawing.Point(0, 371)
        Me.BottomPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.BottomPanel.Name = "BottomPanel"
        Me.BottomPanel.Size = New System.Drawing.Size(648, 64)
        Me.BottomPanel.TabIndex = 64
        '
        'OpenButton
        '
        Me.OpenButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.OpenButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.OpenButton.Location = New System.Drawing.Point(31, 16)
        Me.OpenButton.Margin = New System.Windows.Forms.Padding(4)
        Me.OpenButton.Name = "OpenButton"
        Me.OpenButton.Size = New System.Drawing.Size(145, 32)
        Me.OpenButton.TabIndex = 7
        Me.OpenButton.Text = "Open"
        Me.OpenButton.UseVisualStyleBackColor = True
        '
        'SendButton
        '
        Me.SendButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SendButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.SendButton.Location = New System.Drawing.Point(184, 16)
        Me.SendButton.Margin = New System.Windows.Forms.Padding(4)
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(145, 32)
        Me.SendButton.TabIndex = 3
        Me.SendButton.Text = "EmailLog"
        Me.SendButton.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.CloseButton.Location = New System.Drawing.Point(478, 16)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(4)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(145, 32)
        Me.CloseButton.TabIndex = 1
        Me.CloseButton.Text = "Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'LogGrid
        '
        Me.LogGrid.AllowUserToAddRows = False
        Me.LogGrid.AllowUserToDeleteRows = False
        Me.LogGrid.AllowUserToResizeColumns = False
        Me.LogGrid.AllowUserToResizeRows = False
        Me.LogGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.LogGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.LogGrid.BackgroundColor = System.Drawing.Color.White
        Me.LogGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.LogGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.LogGrid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.LogGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.LogGrid.ColumnHeadersHeight = 36
        Me.LogGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.LogGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DateColumn, Me.PathColumn})
        Me.LogGrid.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LogGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LogGrid.Location = New System.Drawing.Point(0, 0)
        Me.LogGrid.Margin = New System.Windows.Forms.Padding(30)
        Me.LogGrid.MultiSelect = False
        Me.LogGrid.Name = "LogGrid"
        Me.LogGrid.RowHeadersVisible = False
        Me.LogGrid.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.LogGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.LogGrid.ShowEditingIcon = False
        Me.LogGrid.Size = New System.Drawing.Size(648, 291)
        Me.LogGrid.TabIndex = 65
        '
        'GridPanel
        '
        Me.GridPanel.Controls.Add(Me.LogGrid)
        Me.GridPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridPanel.Location = New System.Drawing.Point(0, 80)
        Me.GridPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.GridPanel.Name = "GridPanel"
        Me.GridPanel.Size = New System.Drawing.Size(648, 291)
        Me.GridPanel.TabIndex = 66
        '
        'TitleColumn
        '
        Me.TitleColumn.HeaderText = "Date"
        Me.TitleColumn.Name = "TitleColumn"
        Me.TitleColumn.Width = 241
        '
        'DetailColumn
        '
        Me.DetailColumn.FillWeight = 500.0!
        Me.DetailColumn.HeaderText = "Location"
        Me.DetailColumn.Name = "DetailColumn"
        Me.DetailColumn.ReadOnly = True
        Me.DetailColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DetailColumn.Width = 407
        '
        'DateColumn
        '
        Me.DateColumn.HeaderText = "Date"
        Me.DateColumn.Name = "DateColumn"
        '
        'PathColumn
        '
        Me.PathColumn.FillWeight = 500.0!
        Me.PathColumn.HeaderText = "Location"
        Me.PathColumn.Name = "PathColumn"
        Me.PathColumn.ReadOnly = True
        Me.PathColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.HeaderPanel.MinimumSize = New System.Drawing.Size(310, 80)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(648, 80)
        Me.HeaderPanel.TabIndex = 12
        '
        'FrmLogs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(648, 435)
        Me.Controls.Add(Me.GridPanel)
        Me.Controls.Add(Me.BottomPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(600, 400)
        Me.Name = "FrmLogs"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Advantage Logs"
        Me.BottomPanel.ResumeLayout(False)
        CType(Me.LogGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GridPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents HeaderPanel As AdvantageControls.AdvantageHeaderPanel
    Friend WithEvents BottomPanel As System.Windows.Forms.Panel
    Friend WithEvents OpenButton As System.Windows.Forms.Button
    Friend WithEvents SendButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents LogGrid As System.Windows.Forms.DataGridView
    Friend WithEvents DateColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PathColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GridPanel As System.Windows.Forms.Panel
    Friend WithEvents TitleColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DetailColumn As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
