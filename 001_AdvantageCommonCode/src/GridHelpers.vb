Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Friend Module GridHelpers
#Region "Decs"
    ''' <summary>
    ''' Font size for the datagridview table header
    ''' </summary>
    Private Header_Font_Size As Single = 8.0

    ''' <summary>
    ''' Font size for the datagridview table body
    ''' </summary>
    Private Body_Font_Size As Single = 8.0

    ''' <summary>
    ''' Maintains a record of the ALL label buttons and their associated hyperlinks by using the
    ''' Button as the key and the hyperlink string as the value.
    ''' </summary>
    Private Btn_Links As Dictionary(Of Button, String) = Nothing

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Makes the specified button open the specified hyperlink when clicked.
    ''' </summary>
    Friend Sub BindLinkButton(ByRef button As Button, ByVal link As String)
        AddHandler button.Click, AddressOf LinkButton_Click
        If Btn_Links Is Nothing Then
            Btn_Links = New Dictionary(Of Button, String)()
        End If
        If Not Btn_Links.ContainsKey(button) Then
            Btn_Links.Add(button, link)
        End If
    End Sub

    ''' <summary>
    ''' Opens the hyperlink associated with the clicked button.
    ''' </summary>
    Private Sub LinkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Process.Start(Btn_Links(CType(sender, Button)))
        Catch ex As Exception
            MessageBox.Show(ResourceStrings.GetString(852989299) & ex.Message, ResourceStrings.GetString(852989189), MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the standard fonts and styles to a datagridview and clears its rows.
    ''' </summary>
    Friend Sub StyleGrid(ByRef grid As DataGridView, ByVal fullStyle As Boolean)
        Dim headerFont As Font = grid.ColumnHeadersDefaultCellStyle.Font
        Dim bodyFont As Font = grid.DefaultCellStyle.Font
        Dim headerStyle As FontStyle = FontStyle.Bold
        Dim bodyStyle As FontStyle = FontStyle.Regular
        Dim newHeaderFont As New Font(headerFont.FontFamily, Header_Font_Size, headerStyle)
        grid.ColumnHeadersDefaultCellStyle.Font = newHeaderFont
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersHeight = 36
        grid.ColumnHeadersDefaultCellStyle.BackColor = Color.DarkGray
        Dim newBodyFont As New Font(bodyFont.FontFamily, Body_Font_Size, bodyStyle)
        grid.DefaultCellStyle.Font = newBodyFont
        If fullStyle Then
            grid.Dock = DockStyle.Fill
            grid.AutoSize = True
            grid.EnableHeadersVisualStyles = False
            grid.AllowUserToAddRows = False
            grid.AllowUserToDeleteRows = False
            grid.AllowUserToResizeColumns = False
            grid.AllowUserToResizeRows = False
            grid.RowHeadersVisible = False
            grid.BackgroundColor = Color.White
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
            grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            grid.ShowEditingIcon = False
            grid.BorderStyle = BorderStyle.None
        End If
        grid.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Creates a text column.
    ''' </summary>
    Friend Function CreateTextColumn(ByVal header As String, ByVal weight As Integer, ByVal isReadOnly As Boolean, ByVal sortMode As DataGridViewColumnSortMode, ByVal alignment As DataGridViewContentAlignment) As DataGridViewColumn
        Dim column As New DataGridViewTextBoxColumn()
        With column
            .HeaderText = header
            .FillWeight = weight
            .ReadOnly = isReadOnly
            .SortMode = sortMode
            .DefaultCellStyle.Alignment = alignment
        End With
        Return column
    End Function

    ''' <summary>
    ''' Creates a check box column.
    ''' </summary>
    Friend Function CreateCheckBoxColumn(ByVal header As String, ByVal weight As Integer, ByVal isReadOnly As Boolean, ByVal sortMode As DataGridViewColumnSortMode, ByVal alignment As DataGridViewContentAlignment) As DataGridViewColumn
        Dim column As New DataGridViewCheckBoxColumn()
        With column
            .HeaderText = header
            .FillWeight = weight
            .ReadOnly = isReadOnly
            .SortMode = sortMode
            .DefaultCellStyle.Alignment = alignment
        End With
        Return column
    End Function

    Friend Function CreateCheckBoxCell(ByVal value As Object) As DataGridViewCheckBoxCell
        Return New DataGridViewCheckBoxCell() With {.Value = value}
    End Function

    Friend Function CreateTextCell(ByVal value As Object) As DataGridViewTextBoxCell
        Return New DataGridViewTextBoxCell() With {.Value = value}
    End Function

    Friend Function CreateLinkCell(ByVal value As String) As DataGridViewLinkCell
        Return New DataGridViewLinkCell() With {.Value = value}
    End Function

    ''' <summary>
    ''' Creates an image cell, using an empty 1x1 bitmap when no image is given.
    ''' </summary>
    Friend Function CreateImageCell(ByVal image As Bitmap) As DataGridViewImageCell
        Dim cell As New DataGridViewImageCell()
        If image Is Nothing Then
            cell.Value = New Bitmap(1, 1)
        Else
            cell.Value = image
        End If
        Return cell
    End Function

    Friend Function CreateComboCell(ByVal value As String, ByVal items As List(Of String)) As DataGridViewComboBoxCell
        Dim cell As New DataGridViewComboBoxCell()
        For Each item As String In items
            cell.Items.Add(item)
        Next
        cell.Value = value
        Return cell
    End Function

    ''' <summary>
    ''' Sizes the grid to fit its rows, limited to the maximum height when it is above zero.
    ''' </summary>
    Friend Sub FitGridHeight(ByRef grid As DataGridView, ByVal maxHeight As Integer)
        Dim headerHeight As Integer = grid.ColumnHeadersHeight
        Dim rowsHeight As Integer = 0
        For Each row As DataGridViewRow In grid.Rows
            rowsHeight += row.GetPreferredHeight(row.Index, DataGridViewAutoSizeRowMode.AllCellsExceptHeader, True)
        Next
        grid.Height = headerHeight + rowsHeight
        If maxHeight > 0 AndAlso grid.Height > maxHeight Then
            grid.Height = maxHeight
            grid.ScrollBars = ScrollBars.Vertical
        End If
    End Sub

    Friend Function CreateTitleLabel(ByVal text As String, ByVal style As FontStyle) As Label
        Return New Label() With {.Font = New Font(ResourceStrings.GetString(852987960), 14.25F, style), .Padding = New Padding(0, 20, 0, 0), .ForeColor = Color.Black, .AutoSize = True, .Text = text}
    End Function

    Friend Function CreateLabel(ByVal text As String, ByVal style As FontStyle) As Label
        Return New Label() With {.Font = New Font(ResourceStrings.GetString(852987960), 8.0F, style), .Padding = New Padding(0, 20, 0, 0), .ForeColor = Color.Black, .AutoSize = True, .Text = text}
    End Function

    Friend Function CreateCheckBox(ByVal text As String) As CheckBox
        Return New CheckBox() With {.Font = New Font(ResourceStrings.GetString(852987960), 9.75F, FontStyle.Regular), .Padding = New Padding(3, 3, 0, 0), .ForeColor = Color.Black, .AutoSize = True, .Text = text}
    End Function

    ''' <summary>
    ''' Commits a pending edit of the third column as soon as the cell becomes dirty.
    ''' </summary>
    Friend Sub CommitDirtyCell(ByVal grid As DataGridView, ByVal e As EventArgs)
        If grid.CurrentCell.ColumnIndex = 2 AndAlso grid.IsCurrentCellDirty Then
            grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Friend Function CreateButton(ByVal text As String) As Button
        Return New Button() With {.Font = New Font(ResourceStrings.GetString(852987960), 9.75F, FontStyle.Regular), .Cursor = Cursors.Hand, .ForeColor = Color.Black, .BackColor = SystemColors.Control, .AutoSize = True, .Padding = New Padding(0), .Margin = New Padding(3), .UseVisualStyleBackColor = False, .Size = New Size(130, 27), .Text = text}
    End Function

    Friend Function CreateTextBox(ByVal text As String, ByVal maxLength As Integer) As TextBox
        Return New TextBox() With {.Font = New Font(ResourceStrings.GetString(852987960), 9.75F, FontStyle.Regular), .Cursor = Cursors.Hand, .ForeColor = Color.Black, .BackColor = SystemColors.Control, .AutoSize = True, .Padding = New Padding(0), .Margin = New Padding(3), .Text = text, .MaxLength = maxLength}
    End Function

    ''' <summary>
    ''' Sets the label text while keeping its right edge in place.
    ''' </summary>
    Friend Sub SetLabelTextKeepRight(ByRef label As Label, ByVal text As String)
        Dim rightEdge As Integer = label.Left + label.Width
        label.Text = text
        label.Left = rightEdge - label.Width
    End Sub

#End Region

    ''' <summary>
    ''' Compares datagridview rows by the text of a column in the given direction.
    ''' </summary>
    Partial Public NotInheritable Class RowSortComparer
        Implements IComparer

        Private _sortOrder As Integer
        Private _sortColumn As DataGridViewColumn

        Public Sub New(ByVal column As DataGridViewColumn, ByVal direction As ListSortDirection)
            SetSortOrder(1)
            _sortColumn = column
            If direction = ListSortDirection.Ascending Then
                SetSortOrder(1)
            Else
                SetSortOrder(-1)
            End If
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim rowX As DataGridViewRow = CType(x, DataGridViewRow)
            Dim rowY As DataGridViewRow = CType(y, DataGridViewRow)
            Return String.Compare(TextOrEmpty(CStr(rowX.Cells(_sortColumn.Index).Value)), TextOrEmpty(CStr(rowY.Cells(_sortColumn.Index).Value))) * GetSortOrder()
        End Function

        ' Sets the direction: 1 ascending, -1 descending
        Private Sub SetSortOrder(ByVal sortOrder As Integer)
            _sortOrder = sortOrder
        End Sub

        ' The text a cell is compared by; an empty cell compares as empty text
        Private Function TextOrEmpty(ByVal cellText As String) As String
            Return If(cellText, String.Empty)
        End Function

        Private Function GetSortOrder() As Integer
            Return _sortOrder
        End Function
    End Class
End Module
