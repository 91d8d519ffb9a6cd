''' <summary>
''' Compares two AccessTable snapshots, apple as the base and orange as the table compared against
''' it, and builds the list of DatabaseChange objects once in the constructor, so tableChanges is
''' fixed after construction. getTableChanges collects row-count, column presence, column type and
''' cell value differences in that order, and array cell values go through getArrayChanges. Each
''' DatabaseChange is created with Me while _columnName, _rowNumber and _arrayItemNo hold the
''' position being compared, and every pass clears those fields when it ends. Where a change carries
''' a value, it is orange's.
''' </summary>
Public Class TableCompare

#Region "Members"

    Private ReadOnly appleTable As AccessTable
    Private ReadOnly orangeTable As AccessTable

    Private Shared ReadOnly appleLockObj As Object = New Object
    Private Shared ReadOnly orangeLockObj As Object = New Object

    Private Shared exceptions As Object = New List(Of Exception)
    Private ReadOnly _tableChanges As List(Of DatabaseChange)
    Private ReadOnly _tableName As String

    ''' <summary>
    ''' Position fields written during the comparison passes and reset to Nothing after each pass,
    ''' so the matching properties are only set while a change is being created.
    ''' </summary>
    Private _rowNumber As Integer?
    Private _columnName As String
    Private _arrayItemNo As Integer?

#End Region

#Region "Public Properties"

    Public ReadOnly Property tableChanges() As List(Of DatabaseChange)
        Get
            Return _tableChanges
        End Get
    End Property

    Public ReadOnly Property tableName() As String
        Get
            Return _tableName
        End Get
    End Property

    Public ReadOnly Property rowNumber() As Integer?
        Get
            Return _rowNumber
        End Get
    End Property

    Public ReadOnly Property columnName() As String
        Get
            Return _columnName
        End Get
    End Property

    Public ReadOnly Property arrayItemNo() As Integer?
        Get
            Return _arrayItemNo
        End Get
    End Property

#End Region

#Region "Constructor And Initialiser"

    Public Sub New(ByVal appleTable As AccessTable, ByVal orangeTable As AccessTable)
        Me.appleTable = appleTable
        Me.orangeTable = orangeTable
        _tableName = appleTable.name
        ' Runs last so both tables and _tableName are assigned before any DatabaseChange is built
        ' with Me.
        _tableChanges = getTableChanges()
    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Columns are paired by name; a column missing from orange is skipped, as getColumnChanges
    ''' reports it. Each change carries orange's type.
    ''' </summary>
    Private Function getColumnDataTypeChanges() As List(Of DatabaseChange)

        Dim tableChanges As List(Of DatabaseChange) = New List(Of DatabaseChange)

        For i As Integer = 0 To appleTable.columnsSchema.Rows.Count - 1
            _columnName = appleTable.columnsSchema(i).Item(CType(AccessTable.schemaFields.ColumnName, Integer)).ToString
            Dim sorObjType As String = appleTable.columnsSchema(i).Item(CType(AccessTable.schemaFields.ColDataType, Integer)).ToString
            If Not orangeTable.columnNames.Contains(_columnName) Then Continue For
            ' The orange type is read from the schema row whose index matches the name's position
            ' in orange's columnNames, so columnNames and columnsSchema must list columns in the
            ' same order.
            Dim destObjType As String = orangeTable.columnsSchema(orangeTable.columnNames.IndexOf(_columnName)).Item(CType(AccessTable.schemaFields.ColDataType, Integer)).ToString
            If sorObjType <> destObjType Then
                Dim newDatabaseChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.ColumnDataTypeAmended, Me, destObjType)
                tableChanges.Add(newDatabaseChange)
            End If
        Next

        ' Cleared so columnName does not report the last column checked once this pass is over.
        _columnName = Nothing
        Return tableChanges

    End Function

    Private Function getColumnChanges() As List(Of DatabaseChange)

        Dim columnChanges As List(Of DatabaseChange) = New List(Of DatabaseChange)

        ' Deleted columns are names in apple absent from orange and added columns the reverse;
        ' e.g. apple {A, B} and orange {B, C} give ColumnDeleted for A, then ColumnAdded for C.
        Dim deletedColumns As List(Of String) = appleTable.columnNames.Where(
            Function(c) Not orangeTable.columnNames.Any(
                Function(c2) c2 = c)
            ).ToList

        Dim addedColumns As List(Of String) = orangeTable.columnNames.Where(
            Function(c) Not appleTable.columnNames.Any(
                Function(c2) c2 = c)
            ).ToList

        For Each columnName As String In deletedColumns
            ' Set before the change is constructed so columnName names the column being reported
            ' while Me is passed in.
            _columnName = columnName
            Dim newChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.ColumnDeleted, Me, Nothing)
            columnChanges.Add(newChange)
        Next

        For Each columnName As String In addedColumns
            _columnName = columnName
            Dim newChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.ColumnAdded, Me, Nothing)
            columnChanges.Add(newChange)
        Next

        _columnName = Nothing
        Return columnChanges

    End Function

    Private Function getRowChanges() As List(Of DatabaseChange)

        Dim rowChanges As New List(Of DatabaseChange)

        ' Only the row counts are compared, giving at most one change and no row number; e.g. 10
        ' apple rows and 12 orange rows give a single RowAdded.
        If appleTable.data.Rows.Count < orangeTable.data.Rows.Count Then
            Dim newChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.RowAdded, Me, Nothing)
            rowChanges.Add(newChange)
        ElseIf appleTable.data.Rows.Count > orangeTable.data.Rows.Count Then
            Dim newChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.RowDeleted, Me, Nothing)
            rowChanges.Add(newChange)
        End If

        Return rowChanges

    End Function

    ''' <summary>
    ''' Rows are paired by index up to the shorter table and cells are read by column name; a column
    ''' missing from orange is skipped. _rowNumber is the loop counter, so rowNumber shows the
    ''' current row while changes are built.
    ''' </summary>
    Private Function getDataValueChanges() As List(Of DatabaseChange)
        Dim dataChanges As New List(Of DatabaseChange)

        For Each appleRow In appleTable.columnsSchema.Rows
            _columnName = appleRow(CType(AccessTable.schemaFields.ColumnName, Integer)).ToString
            ' The upper bound is the shorter row count, or 0 when orange lacks the column, so the
            ' loop then runs zero times; e.g. 5 apple rows and 3 orange rows compare rows 0 to 2
            ' only.
            For _rowNumber = 0 To If(orangeTable.columnNames.Contains(columnName), Math.Min(appleTable.data.Rows.Count, orangeTable.data.Rows.Count), 0) - 1
                Dim appleValue = appleTable.data(rowNumber.Value).Item(columnName)
                Dim orangeValue = orangeTable.data(rowNumber.Value).Item(columnName)
                Dim changes As List(Of DatabaseChange) = getEntireAttributeChanges(appleValue, orangeValue)
                dataChanges.AddRange(changes)
            Next
            _columnName = Nothing
            ' Both position fields are reset per column so a later pass or caller never sees a
            ' stale row.
            _rowNumber = Nothing
        Next

        Return dataChanges
    End Function

    Private Function getArrayChanges(Of T)(ByVal appleValue As T(), ByVal orangeValue As T()) As List(Of DatabaseChange)

        Dim arrayChanges As New List(Of DatabaseChange)

        ' Differing lengths give one added or deleted change with no index; only equal-length
        ' arrays are compared item by item.
        If appleValue.Length > orangeValue.Length Then
            '   array item deleted
            Dim arrayChange = New DatabaseChange(DatabaseChange.DatabaseChangeType.ArrayItemDeleted, Me, Nothing)
            arrayChanges.Add(arrayChange)
        ElseIf appleValue.Length < orangeValue.Length Then
            '   array item added
            Dim arrayChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.ArrayItemAdded, Me, Nothing)
            arrayChanges.Add(arrayChange)
        Else
            For _arrayItemNo = 0 To appleValue.Length - 1
                ' Items are paired by index with Equals; e.g. {1, 2, 3} against {1, 5, 3} gives
                ' one ArrayItemAmended built while _arrayItemNo is 1, carrying "5".
                If Not appleValue(_arrayItemNo).Equals(orangeValue(_arrayItemNo)) Then
                    'array item amended
                    Dim arrayChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.ArrayItemAmended, Me, orangeValue(_arrayItemNo).ToString)
                    arrayChanges.Add(arrayChange)
                End If
            Next
            ' Reset so arrayItemNo is Nothing for later value changes that are not array items.
            _arrayItemNo = Nothing
        End If

        Return arrayChanges

    End Function

    Private Function getTableChanges() As List(Of DatabaseChange)
        Dim tableChanges As List(Of DatabaseChange) = New List(Of DatabaseChange)

        ' The four passes are independent, but their results are appended in this order: rows,
        ' columns, column types, then cell values.
        Dim rowChanges As List(Of DatabaseChange) = getRowChanges()
        Dim columnChanges As List(Of DatabaseChange) = getColumnChanges()
        Dim columnDataTypeChanges As List(Of DatabaseChange) = getColumnDataTypeChanges()
        Dim dataChanges As List(Of DatabaseChange) = getDataValueChanges()

        tableChanges.AddRange(rowChanges)
        tableChanges.AddRange(columnChanges)
        tableChanges.AddRange(columnDataTypeChanges)
        tableChanges.AddRange(dataChanges)

        Return tableChanges
    End Function

    Private Function getEntireAttributeChanges(ByVal appleValue As Object, ByVal orangeValue As Object) As List(Of DatabaseChange)

        Dim attributeChanges As New List(Of DatabaseChange)

        ' Only DBNull counts as empty here; a cell read from a DataTable holds DBNull rather than
        ' Nothing.
        Dim appleValueIsNothing As Boolean = IsDBNull(appleValue)
        Dim orangeValueIsNothing As Boolean = IsDBNull(orangeValue)

        If appleValueIsNothing AndAlso orangeValueIsNothing Then

            '   ignore...

        ElseIf appleValueIsNothing AndAlso Not orangeValueIsNothing OrElse Not appleValueIsNothing And orangeValueIsNothing Then

            ' Exactly one side is DBNull, so the change carries orange's value as is, DBNull
            ' included, not its string form.
            Dim newChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.ValueAmended, Me, orangeValue)
            attributeChanges.Add(newChange)

        ElseIf appleValue.GetType.IsArray Then

            ' Only apple's type is checked for being an array; orange is passed on as is and
            ' getArrayChanges compares the two by length first.
            Dim listOfChanges As Object = getArrayChanges(appleValue, orangeValue)
            attributeChanges.AddRange(listOfChanges)

        Else
            ' The values are compared with late-bound <> on Object, and the amended value is
            ' stored as orange's string form.
            If appleValue <> orangeValue Then
                Dim item As New DatabaseChange(DatabaseChange.DatabaseChangeType.ValueAmended, Me, orangeValue.ToString)
                attributeChanges.Add(item)
            End If
        End If

        Return attributeChanges

    End Function

#End Region

End Class
