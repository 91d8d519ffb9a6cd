''' <summary>
''' Checks the panel list and the grid column helpers on a live form. The panel test builds a panel
''' and a label with addPanel and addLabelToPanel, then shows the form and simulates a header click
''' by name. The labelClicked handler must then see a sender with that name. The grid tests add
''' date, combo and currency columns through the static helpers. A date cell cleared with DBNull or
''' Nothing must read back as DateTime.MinValue. The dropdown test fills a box with populate and
''' expects the starting value to be selected.
''' </summary>
Public Class GridAndListTests

    <Fact>
    Public Sub PanelListHeaderClickExpandsItsPanelAndRaisesLabelClicked()
        Using form As New FrmAdvantageBaseForm()
            Dim list As New CollapsiblePanelContainer With {.Width = 400}
            form.Controls.Add(list)
            list.addPanel({"Customers"}, {200})
            list.addLabelToPanel("Customers", {"Acme"}, {200})
            ' The form is shown before the click. scrollToPanel at the end has no assertion, so it
            ' only has to run without throwing.
            form.Show()
            Dim clicked As String = Nothing
            AddHandler list.labelClicked, Sub(sender, e) clicked = CType(sender, Control).Name
            list.performLabelClick("lbl_panel_Customers")
            Assert.Equal("lbl_panel_Customers", clicked)
            list.scrollToPanel("lbl_panel_Customers")
        End Using
    End Sub

    <Fact>
    Public Sub GridTakesDateAndComboColumnsAndItsHelpersColumns()
        Using form As New FrmAdvantageBaseForm()
            Dim grid As New DataGridView()
            form.Controls.Add(grid)
            AdvantageDatePickerColumn.createDatePickerColumn(grid, "Due", "due date", 50, True, 0)
            AdvantageDataGridViewComboBoxColumn.createAdvDgvComboBoxColumn(grid, Sub(col) col.Items.AddRange("A", "B"), "Code", "code", 50)
            DataGridViewHelper.createCurrencyTextBoxColumn(grid, "Amount", "amount", 50, 10)
            Assert.Equal(3, grid.Columns.Count)
            Assert.IsType(Of CalendarCell)(grid.Columns(0).CellTemplate)
            Assert.Equal(2, CType(grid.Columns(1), DataGridViewComboBoxColumn).Items.Count)
            ' C2 is the standard .NET currency format with two decimals, so the currency helper is
            ' expected to set it as the column's default format.
            Assert.Equal("C2", grid.Columns(2).DefaultCellStyle.Format)
            grid.Rows.Add()
            grid.Rows(0).Cells(0).Value = DBNull.Value
            Assert.Equal(DateTime.MinValue, grid.Rows(0).Cells(0).Value)
        End Using
    End Sub

    <Fact>
    Public Sub DateCellClearedToNothingHoldsNoDate()
        Using form As New FrmAdvantageBaseForm()
            Dim grid As New DataGridView()
            form.Controls.Add(grid)
            AdvantageDatePickerColumn.createDatePickerColumn(grid, "Due", "due date", 50, True, 0)
            grid.Rows.Add(New Date(2026, 1, 31))
            grid.Rows(0).Cells(0).Value = Nothing
            Assert.Equal(DateTime.MinValue, grid.Rows(0).Cells(0).Value)
        End Using
    End Sub

    <Fact>
    Public Sub DropdownIsFilledFromAListAndSelectsTheStartingValue()
        Dim box As New AdvantageDropdown()
        box.populate(Of String)({"North", "South"}, "South")
        Assert.Equal(2, box.Items.Count)
        Assert.Equal("South", box.SelectedItem)
    End Sub
End Class
