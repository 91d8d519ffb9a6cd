' A dialog that shows a string-to-string mapping as a two-column key/value grid and returns the
' edited result. The caller fills it with LoadMappings, may set the uppercase flag with
' SetUppercaseValues, and then reads the rows back with GetMappings. The flag in
' _preferNumericFledMapping uppercases values both when they are read back and when reset rows are
' added.
Imports AdvantageControls

Public Class FrmTransactionImporterMappingSettingsForSingleField
    Private mMappings As Dictionary(Of String, String) = Nothing
    Private _preferNumericFledMapping As Boolean
    
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub FrmTransactionImporterMappingSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Friend Sub SetTitle(importFileName As String)
        Me.TitleLabel.Text = "Mapping Settings " + importFileName
    End Sub

    Friend Sub LoadMappings(mappings As Dictionary(Of String, String))
        ' The grid is filled from this dictionary, so its enumeration order decides the row order.
        mMappings = mappings

        Dim table As DataGridView = Me.MappingGrid
        UiHelpers.StyleGrid(table, False)
        Me.MappingGrid = table
        
        For Each kvp In mMappings
            Dim row As New DataGridViewRow
            row.Cells.Add(UiHelpers.CreateTextCell(kvp.Key))
            row.Cells.Add(UiHelpers.CreateTextCell(kvp.Value))
            row.Tag = kvp
            MappingGrid.Rows.Add(row)
        Next
    End Sub
    
    Friend Sub SetUppercaseValues(aPreferNumericFledMapping As Boolean)
        _preferNumericFledMapping = aPreferNumericFledMapping
    End Sub
    
    Friend Function GetMappings() As Dictionary(Of String, String)
        Dim result As SortedDictionary(Of String, String) = New SortedDictionary(Of String, String)
        For Each row As DataGridViewRow In MappingGrid.Rows
            Dim key As String = CStr(row.Cells(0).Value)
            Dim val As String = CStr(row.Cells(1).Value)
            ' Rows whose key or value is Nothing are skipped, such as a row with a blank cell.
            If key Is Nothing OrElse val Is Nothing Then
                Continue For
            End If
    
            ' The flag changes only the returned values, never the cells shown in the grid.
            If _preferNumericFledMapping Then
                val = UCase(val)
            End If
            
            ' When keys repeat, the first row wins: rows ("A","x") then ("A","y") give A→x.
            If result.ContainsKey(key) Then
                Continue For
            End If
    
            result(key) = val
        Next
        Return result.ToDictionary(Function(e) e.Key, Function(e) e.Value)
    End Function

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Close()
    End Sub

    Private Sub ResetButton_Click(sender As Object, e As EventArgs) Handles ResetButton.Click
        ' Rows are appended after the existing ones, so GetMappings keeps the earlier rows for any
        ' repeated key.
        For Each kvp In GetMatchFieldMapping()
            Dim key As String = kvp.Key
            Dim val As String = kvp.Value
            If key Is Nothing OrElse val Is Nothing Then
                Continue For
            End If

            If _preferNumericFledMapping Then
                val = UCase(val)
            End If

            Dim row As New DataGridViewRow
            row.Cells.Add(UiHelpers.CreateTextCell(key))
            row.Cells.Add(UiHelpers.CreateTextCell(val))
            row.Tag = New KeyValuePair(Of String, String)(key, val)
            MappingGrid.Rows.Add(row)
        Next
    End Sub
End Class
