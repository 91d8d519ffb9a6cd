' Builds and styles WinForms controls: labels, buttons, check boxes, text boxes, grid columns and
' cells, and whole DataGridViews. BindLinkButton and OpenButtonLink share the buttonLinks
' dictionary: binding stores a button's link and attaches the click handler, and each click looks
' that link up and opens it. StyleGrid reads the module's two font sizes, and FitGridHeight sizes
' a grid from its rows once they are added. ColumnComparer orders grid rows by the text in one
' column.
Imports System.ComponentModel

Partial Module UiHelpers
    ''' <summary>
    ''' Point sizes used by StyleGrid; only the size and style of each font change, and the grid's
    ''' existing font family is kept.
    ''' </summary>
    Private headerFontSize As Single = 8.0F
    Private cellFontSize As Single = 8.0F
    ''' <summary>
    ''' Link opened by each bound button's click; stays Nothing until the first BindLinkButton call
    ''' and is shared by every bound button.
    ''' </summary>
    Private buttonLinks As Dictionary(Of Button, String) = Nothing

    Friend Sub BindLinkButton(ByRef button As Button, ByVal link As String)
        ' The handler is attached once per button, and binding the same button again replaces
        ' its stored link.
        RemoveHandler button.Click, AddressOf OpenButtonLink
        AddHandler button.Click, AddressOf OpenButtonLink
        ' Created on first use, so a click can only reach OpenButtonLink after this dictionary
        ' exists.
        If buttonLinks Is Nothing Then
            buttonLinks = New Dictionary(Of Button, String)
        End If
        If Not buttonLinks.ContainsKey(button) Then
            buttonLinks.Add(button, link)
        Else
            buttonLinks(button) = link
        End If
    End Sub

    ''' <summary>
    ''' Passes the clicked button's stored link to Process.Start, which opens it with the system's
    ''' default handler; any failure is shown to the user in an error message box with the exception
    ''' text appended, and is not rethrown.
    ''' </summary>
    Private Sub OpenButtonLink(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Process.Start(buttonLinks(CType(sender, Button)))
        Catch ex As Exception
            MessageBox.Show(ResourceStrings.GetString(-95964356) & ex.Message, ResourceStrings.GetString(-95964402), MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the header and cell fonts while keeping each font's family, fixes the header row at
    ''' 36 pixels with a dark gray background, and with fill set also docks the grid and locks it
    ''' against user edits and resizing.
    ''' </summary>
    Friend Sub StyleGrid(ByRef grid As DataGridView, ByVal fill As Boolean)
        Dim headerFont As Font = grid.ColumnHeadersDefaultCellStyle.Font
        Dim cellFont As Font = grid.DefaultCellStyle.Font
        Dim headerStyle As FontStyle = FontStyle.Bold
        Dim cellStyle As FontStyle = FontStyle.Regular
        Dim newHeaderFont As New Font(headerFont.FontFamily, headerFontSize, headerStyle)
        grid.ColumnHeadersDefaultCellStyle.Font = newHeaderFont
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        ' Header BackColor is only honoured when header visual styles are off, so the DarkGray
        ' background needs this line.
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersHeight = 36
        grid.ColumnHeadersDefaultCellStyle.BackColor = Color.DarkGray
        Dim newCellFont As New Font(cellFont.FontFamily, cellFontSize, cellStyle)
        grid.DefaultCellStyle.Font = newCellFont
        If fill Then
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
        ' Removes existing rows, so a grid restyled for reuse starts empty; its columns are left
        ' in place.
        grid.Rows.Clear()
    End Sub

    ''' <summary>
    ''' FillWeight sets a column's share of the width only when the grid uses the Fill column mode;
    ''' for example weights 100 and 50 split the width two-thirds and one-third.
    ''' </summary>
    Friend Function CreateTextColumn(ByVal headerText As String, ByVal fillWeight As Integer, ByVal isReadOnly As Boolean,
                                     ByVal sortMode As DataGridViewColumnSortMode, ByVal alignment As DataGridViewContentAlignment) As DataGridViewColumn
        Dim column As New DataGridViewTextBoxColumn() With {.HeaderText = headerText, .FillWeight = fillWeight, .ReadOnly = isReadOnly, .SortMode = sortMode}
        column.DefaultCellStyle.Alignment = alignment
        Return column
    End Function

    Friend Function CreateCheckBoxColumn(ByVal headerText As String, ByVal fillWeight As Integer, ByVal isReadOnly As Boolean,
                                         ByVal sortMode As DataGridViewColumnSortMode, ByVal alignment As DataGridViewContentAlignment) As DataGridViewColumn
        Dim column As New DataGridViewCheckBoxColumn() With {.HeaderText = headerText, .FillWeight = fillWeight, .ReadOnly = isReadOnly, .SortMode = sortMode}
        column.DefaultCellStyle.Alignment = alignment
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
    ''' A Nothing image becomes a blank 1x1 bitmap, so the cell shows nothing instead of the grid's
    ''' missing-image placeholder.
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

    ''' <summary>
    ''' Items are added before Value is set so that the value can be one of the list's entries;
    ''' items must not be Nothing, and duplicate entries are added as given.
    ''' </summary>
    Friend Function CreateComboCell(ByVal value As String, ByVal items As List(Of String)) As DataGridViewComboBoxCell
        Dim cell As New DataGridViewComboBoxCell()
        For Each item As String In items
            cell.Items.Add(item)
        Next
        cell.Value = value
        Return cell
    End Function

    ''' <summary>
    ''' Sets the height to the header height plus each row's preferred height; for example a
    ''' 36-pixel header and three 22-pixel rows give 102. With maxHeight 80 the grid is capped at 80
    ''' and gets a vertical scroll bar, while a maxHeight of zero or less means no cap.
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

    ''' <summary>
    ''' Heading label at 14.25 points with 20 pixels of top padding; the font family name comes from
    ''' ResourceStrings.
    ''' </summary>
    Friend Function CreateHeadingLabel(ByVal text As String, ByVal style As FontStyle) As Label
        Return New Label() With {.Font = New Font(ResourceStrings.GetString(-95970012), 14.25F, style), .Padding = New Padding(0, 20, 0, 0),
                                 .ForeColor = Color.Black, .AutoSize = True, .Text = text}
    End Function

    ''' <summary>
    ''' Same as CreateHeadingLabel except for the 8-point font size.
    ''' </summary>
    Friend Function CreateCaptionLabel(ByVal text As String, ByVal style As FontStyle) As Label
        Return New Label() With {.Font = New Font(ResourceStrings.GetString(-95970012), 8.0F, style), .Padding = New Padding(0, 20, 0, 0),
                                 .ForeColor = Color.Black, .AutoSize = True, .Text = text}
    End Function

    Friend Function CreateCheckBox(ByVal text As String) As CheckBox
        Return New CheckBox() With {.Font = New Font(ResourceStrings.GetString(-95970012), 9.75F, FontStyle.Regular), .Padding = New Padding(3, 3, 0, 0),
                                    .ForeColor = Color.Black, .AutoSize = True, .Text = text}
    End Function

    ''' <summary>
    ''' Commits a pending edit only when the current cell is dirty and in column index 2, so a
    ''' change there takes effect at once instead of when the cell loses focus; e is not read, and
    ''' grid must have a current cell.
    ''' </summary>
    Friend Sub CommitDirtyCheckBox(ByVal grid As DataGridView, ByVal e As EventArgs)
        If grid.CurrentCell.ColumnIndex = 2 AndAlso grid.IsCurrentCellDirty Then
            grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' With AutoSize on, 130 by 27 acts as the starting size and the button can grow to fit longer
    ''' text.
    ''' </summary>
    Friend Function CreateButton(ByVal text As String) As Button
        Return New Button() With {.Font = New Font(ResourceStrings.GetString(-95970012), 9.75F, FontStyle.Regular), .Cursor = Cursors.Hand,
                                  .ForeColor = Color.Black, .BackColor = SystemColors.Control, .AutoSize = True, .Padding = New Padding(0),
                                  .Margin = New Padding(3), .UseVisualStyleBackColor = False, .Size = New Size(130, 27), .Text = text}
    End Function

    Friend Function CreateTextBox(ByVal text As String, ByVal maxLength As Integer) As TextBox
        Return New TextBox() With {.Font = New Font(ResourceStrings.GetString(-95970012), 9.75F, FontStyle.Regular), .Cursor = Cursors.Hand,
                                   .ForeColor = Color.Black, .BackColor = SystemColors.Control, .AutoSize = True, .Padding = New Padding(0),
                                   .Margin = New Padding(3), .Text = text, .MaxLength = maxLength}
    End Function

    ''' <summary>
    ''' Replaces the label's text and keeps its right edge fixed. For example, Left 100 and Width 50
    ''' give a right edge of 150; if the new text widens the label to 80, Left becomes 70.
    ''' </summary>
    Friend Sub AppendLabelText(ByRef label As Label, ByVal text As String)
        Dim rightEdge As Integer = label.Left + label.Width
        label.Text = text
        label.Left = rightEdge - label.Width
    End Sub

    Partial Public NotInheritable Class ColumnComparer
        Implements IComparer

        Private sortOrderValue As Integer
        Private sortColumn As DataGridViewColumn

        ''' <summary>
        ''' Remembers the column to compare and passes 1 to SetSortOrder for Ascending, or -1 for
        ''' any other direction.
        ''' </summary>
        Public Sub New(ByVal column As DataGridViewColumn, ByVal direction As ListSortDirection)
            SetSortOrder(1)
            sortColumn = column
            If direction = ListSortDirection.Ascending Then
                SetSortOrder(1)
            Else
                SetSortOrder(-1)
            End If
        End Sub

        ''' <summary>
        ''' Compares the two rows' cell values in the sort column as strings after
        ''' GetComparableText, then multiplies the result by GetSortOrder().
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim firstRow As DataGridViewRow = CType(x, DataGridViewRow)
            Dim secondRow As DataGridViewRow = CType(y, DataGridViewRow)
            Return String.Compare(GetComparableText(CStr(firstRow.Cells(sortColumn.Index).Value)), GetComparableText(CStr(secondRow.Cells(sortColumn.Index).Value))) * GetSortOrder()
        End Function
    End Class
End Module
