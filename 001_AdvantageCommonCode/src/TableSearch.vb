''' <summary>
''' Finds columns or cells in an AccessTable, either in one step through the search constructor,
''' which stores the result in matches, or by calling the public search functions after the
''' single-argument constructor. The three field searches test column names only and report each hit
''' as a CellLocation with row -1. searchForValue scans the loaded row data, limited to columns
''' whose schema type maps to the exact .NET type of the value sought, and reports table, column and
''' row index. Row data is loaded from the table's connection only by the single-argument
''' constructor and for Value searches.
''' </summary>
Public Class TableSearch

#Region "Enums"

    ''' <summary>
    ''' Codes cast from the schema's ColDataType field; columnDataTypesVSObjectTypes maps every code
    ''' here except None to a .NET type.
    ''' </summary>
    Private Enum DataTypeCode
        None = 0
        ShortType = 2
        IntegerType = 3
        DecimalType = 5
        DateTimeType = 7
        BooleanType = 11
        DoubleType = 17
        ByteArrayType = 128
        StringType = 130
    End Enum

#End Region

#Region "Members"

    Private ReadOnly table As AccessTable
    ''' <summary>
    ''' Stays Nothing for the field searches run from the search constructor, since those read
    ''' column names only.
    ''' </summary>
    Private ReadOnly tableData As DataTable
    Private ReadOnly _matches As List(Of CellLocation)
    Private Shared ReadOnly columnDataTypesVSObjectTypes As Dictionary(Of DataTypeCode, Type) =
        New Dictionary(Of DataTypeCode, Type) From {
            {DataTypeCode.IntegerType, GetType(Integer)},
            {DataTypeCode.ShortType, GetType(Short)},
            {DataTypeCode.DecimalType, GetType(Decimal)},
            {DataTypeCode.DateTimeType, GetType(DateTime)},
            {DataTypeCode.BooleanType, GetType(Boolean)},
            {DataTypeCode.DoubleType, GetType(Double)},
            {DataTypeCode.ByteArrayType, GetType(Byte())},
            {DataTypeCode.StringType, GetType(String)}
        }

#End Region

#Region "Constructor & Initialiser"

    Public Sub New(ByVal table As AccessTable, ByVal searchType As SearchType, ByVal searchValue As Object, Optional ByVal columnNameToSearch As String = "")
        Me.table = table
        Select Case searchType
            Case searchType.Value
                ' Row data is loaded here, before searchForValue runs, because only value searches
                ' read cells.
                tableData = Me.table.connection.getTable(Me.table.Name)
                _matches = searchForValue(searchValue, columnNameToSearch)
            Case searchType.ExactMatchField
                _matches = searchField(CType(searchValue, String), columnNameToSearch.ToString)
            Case searchType.PartialMatchField
                _matches = searchInField(CType(searchValue, String), columnNameToSearch.ToString)
            Case searchType.RegexMatchField
                _matches = searchFieldWithRegex(CType(searchValue, String), columnNameToSearch.ToString)
            Case Else
                Throw New NotImplementedException
        End Select
    End Sub

    ''' <summary>
    ''' Loads row data but runs no search, so matches stays Nothing and callers use the public
    ''' search functions directly.
    ''' </summary>
    Public Sub New(ByVal table As AccessTable)
        Me.table = table
        Me.tableData = Me.table.connection.getTable(Me.table.Name)
    End Sub

#End Region

#Region "Public Properties"

    Public ReadOnly Property matches() As List(Of CellLocation)
        Get
            Return _matches
        End Get
    End Property

#End Region

#Region "Public Functions"

    Public Function searchField(ByVal columnNameToFind As String, Optional ByVal columnNameToSearch As String = "") As List(Of CellLocation)
        Dim foundColumns As New List(Of CellLocation)
        For Each columnName In table.columnNames
            ' An empty columnNameToSearch considers every column; otherwise only the column with
            ' that exact name is tested.
            If columnNameToSearch = String.Empty OrElse columnNameToSearch = columnName Then
                If columnName = columnNameToFind Then
                    ' Field searches match column names, not cells, so the row in each
                    ' CellLocation is -1.
                    Dim location As New CellLocation(table.Name, columnName, -1)
                    foundColumns.Add(location)
                End If
            End If

        Next
        Return foundColumns
    End Function

    Public Function searchInField(ByVal textToFindInField As String, Optional ByVal columnNameToSearch As String = "") As List(Of CellLocation)
        Dim foundColumns As New List(Of CellLocation)
        For Each columnName In table.columnNames
            If columnNameToSearch = String.Empty OrElse columnNameToSearch = columnName Then
                ' String.IndexOf returns 0 for empty text, so an empty textToFindInField matches
                ' every column considered.
                If columnName.IndexOf(textToFindInField) > -1 Then
                    Dim location As New CellLocation(table.Name, columnName, -1)
                    foundColumns.Add(location)
                End If
            End If

        Next

        Return foundColumns
    End Function

    Public Function searchFieldWithRegex(ByVal columnNameRegexPattern As String, Optional ByVal columnNameToSearch As String = "") As List(Of CellLocation)
        Dim foundColumns As New List(Of CellLocation)
        ' Matching ignores case, so a pattern such as "id" also matches a column named "ID".
        Dim myRegex As System.Text.RegularExpressions.Regex =
            New System.Text.RegularExpressions.Regex(columnNameRegexPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        For Each columnName In table.columnNames
            If columnNameToSearch = String.Empty OrElse columnNameToSearch = columnName Then
                If myRegex.IsMatch(columnName) Then
                    Dim location As New CellLocation(table.Name, columnName, -1)
                    foundColumns.Add(location)
                End If
            End If
        Next

        Return foundColumns

    End Function

    Public Function searchForValue(ByVal valueToFind As Object, Optional ByVal columnNameToSearch As String = "") As List(Of CellLocation)
        Dim matches As New List(Of CellLocation)
        For Each row As DataRow In table.columnsSchema.Rows
            Dim columnType As Object = row.Item(CType(AccessTable.schemaFields.ColDataType, Integer))
            ' A type code with no entry in the dictionary, None included, makes this lookup throw
            ' KeyNotFoundException.
            Dim rowObjectType As Type = columnDataTypesVSObjectTypes(CType(columnType, DataTypeCode))
            ' Types must match exactly, so an Integer 5 skips a Short column; a Nothing value
            ' searches every column.
            If valueToFind Is Nothing OrElse valueToFind.GetType Is rowObjectType Then    '   is the value to find of the same data type as the column.
                Dim colName = row.Item(CType(AccessTable.schemaFields.ColumnName, Integer))
                If columnNameToSearch = String.Empty OrElse columnNameToSearch = colName Then
                    For rowNo As Integer = 0 To tableData.Rows.Count - 1
                        Dim val As Object = tableData.Rows(rowNo).Item(colName)
                        ' Searching for Nothing finds DBNull cells, since table data holds DBNull
                        ' rather than Nothing.
                        If IsDBNull(val) AndAlso valueToFind Is Nothing Then
                            Dim location As New CellLocation(table.Name, CType(colName, String), rowNo)
                            matches.Add(location)
                        ElseIf valueToFind IsNot Nothing AndAlso Not IsDBNull(val) AndAlso Not columnType = DataTypeCode.ByteArrayType AndAlso val = valueToFind Then '   account for a null value in the table 
                            ' Non-null values match only non-null cells in columns that are not
                            ' byte arrays, compared with late-bound =.
                            Dim location As New CellLocation(table.Name, CType(colName, String), rowNo)
                            matches.Add(location)
                        End If
                    Next
                End If
            End If
        Next

        Return matches
    End Function

#End Region

End Class
