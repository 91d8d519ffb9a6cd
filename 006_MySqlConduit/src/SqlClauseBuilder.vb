' Builds SQL statement text from templates fetched from ResourceStrings and creates matching
' MySqlParameter objects. The statement builders format only table names, column names and
' parameter placeholders into the templates, and row values never enter the SQL text. Delete,
' select and update get their condition text from BuildRowValues, which names each parameter with
' the same prefix that CreateParameterRows uses. Insert and replace use a different prefix, so
' CreateParameters must be given that same prefix for the values to bind.
Imports System.Text
Imports MySql.Data.MySqlClient

Module SqlClauseBuilder
    ''' <summary>
    ''' Prefixes the text of each element in the list and joins the results.
    ''' </summary>
    ''' <typeparam name="T">The type of elements in the list.</typeparam>
    ''' <param name="items">The list of elements.</param>
    ''' <param name="prefix">The prefix to be added to each element in the list.</param>
    Friend Function JoinPrefixedNames(Of T)(items As List(Of T), prefix As String) As String
        ' Each item's ToString supplies its text, so a Nothing item throws NullReferenceException.
        ' Example: items "id" and "name" with prefix p become "pid" and "pname" before
        ' ToDelimitedBatch joins them.
        Return items.[Select](Function(item) prefix + item.ToString()).ToList.ToDelimitedBatch()
    End Function

    Friend Function BuildDeleteStatement(tableName As String, columns As List(Of String), rows As List(Of List(Of Object))) As String
        Dim values As String = SqlClauseBuilder.BuildRowValues(columns, rows)
        Return [String].Format(ResourceStrings.GetString(1875469935), tableName, values)
    End Function

    Friend Function BuildEqualityCondition(column As String, value As String) As String
        ' column is passed as both argument 0 and argument 2, so the template can place the column
        ' name twice around value at index 1.
        Return [String].Format(ResourceStrings.GetString(1875469888), column, value, column)
    End Function

    Friend Function BuildSetList(columns As List(Of String), value As String) As String
        ' Every column gets the same value string, so each condition in the list carries the same
        ' placeholder text.
        Return columns.[Select](Function(column) SqlClauseBuilder.BuildEqualityCondition(column, value)).ToList.ToDelimitedBatch()
    End Function

    Friend Function BuildInsertStatement(tableName As String, columns As List(Of String)) As String

        Dim item As String = columns.ToDelimitedBatch()

        ' Placeholders are the column names with the prefix from resource 1875472840, in the same
        ' order as the column list in item.
        Dim fieldParam As String = SqlClauseBuilder.JoinPrefixedNames(Of String)(columns, ResourceStrings.GetString(1875472840))
        Return [String].Format(ResourceStrings.GetString(1875469907), tableName, item, fieldParam)
    End Function

    Friend Function BuildReplaceStatement(tableName As String, columns As List(Of String)) As String

        Dim columnList As String = columns.ToDelimitedBatch()
        ' Built the same way as in BuildInsertStatement; only the template differs.
        Dim parameterList As String = SqlClauseBuilder.JoinPrefixedNames(Of String)(columns, ResourceStrings.GetString(1875472840))
        Return [String].Format(ResourceStrings.GetString(1875469828), tableName, columnList, parameterList)
    End Function

    Friend Function BuildRowValues(columns As List(Of String), rows As List(Of List(Of Object))) As String

        Dim part As [String]
        Dim builder As New StringBuilder()

        Dim isFirst As [Boolean]

        ' Row contents are never read. rows only decides whether any text is produced, and when
        ' ContainsData is False the result is the empty string.
        If rows.ContainsData() Then
            isFirst = True
            For Each column As String In columns
                part = [String].Empty
                ' The first condition gets the VALUES lead-in and each later one a comma. Example:
                ' columns a and b give " VALUES " + condition(a) + ", " + condition(b).
                If isFirst Then
                    part = " VALUES " + SqlClauseBuilder.BuildEqualityCondition(column, ResourceStrings.GetString(1875473033))
                    isFirst = False
                Else
                    part = ", " + SqlClauseBuilder.BuildEqualityCondition(column, ResourceStrings.GetString(1875473033))
                End If

                builder.Append(part)

            Next
        End If

        Return builder.ToString()
    End Function

    Friend Function BuildSelectStatement(tableName As String, selectColumns As List(Of String), columns As List(Of String), rows As List(Of List(Of Object))) As String

        Dim selection As [String] = ResourceStrings.GetString(1875470272)
        ' When no columns are selected, the selection falls back to the resource string 1875470272
        ' instead of an empty list.
        If selectColumns.ContainsData() Then
            selection = selectColumns.ToDelimitedBatch
        End If

        Dim item As String = SqlClauseBuilder.BuildRowValues(columns, rows)

        Return [String].Format(ResourceStrings.GetString(1875470280), selection, tableName, item)
    End Function

    Friend Function CreateParameters(columns As List(Of String), prefix As String) As List(Of MySqlParameter)

        Dim parameters As New List(Of MySqlParameter)

        ' Creates the parameters in column order, named prefix plus column and with no value set,
        ' so the caller fills in Value afterwards.
        For i As Integer = 0 To columns.Count - 1 Step 1
            Dim parameter As New MySqlParameter()
            parameter.ParameterName = (prefix + columns(i))
            parameters.Add(parameter)
        Next

        Return parameters

    End Function

    Friend Function BuildUpdateStatement(tableName As String, setColumns As List(Of String), whereColumns As List(Of String)) As String
        Dim pairs As String = SqlClauseBuilder.BuildSetList(setColumns, ResourceStrings.GetString(1875472796))

        ' BuildRowValues reads nothing from rows except through its ContainsData check. Only the
        ' shape of this one-row list, holding a single new Object, matters here.
        Dim values As String = SqlClauseBuilder.BuildRowValues(whereColumns, (New List(Of Object)() {(New Object() {New Object()}).ToList()}).ToList())
        Return [String].Format(ResourceStrings.GetString(1875470253), tableName, pairs, values)
    End Function

    Friend Function CreateParameterRows(columns As List(Of String), rows As List(Of List(Of Object))) As List(Of List(Of MySqlParameter))
        Dim parameterRows As New List(Of List(Of MySqlParameter))

        For Each row As List(Of Object) In rows
            Dim parameters As New List(Of MySqlParameter)
            ' Values are taken from row by column position. A row shorter than columns throws
            ' ArgumentOutOfRangeException, and extra values are ignored. Example: columns a and b
            ' with rows {1, 2} and {3, 4} give two lists of two parameters each, the first list
            ' binding 1 and 2.
            For i As Integer = 0 To columns.Count - 1 Step 1

                Dim column As String = columns(i)
                Dim value As Object = row(i)

                Dim parameter As New MySqlParameter()

                ' Uses the same prefix that BuildRowValues puts into its conditions, so these
                ' names match the placeholders in select, delete and update conditions.
                parameter.ParameterName = ResourceStrings.GetString(1875473033) + column
                parameter.Value = value
                parameters.Add(parameter)
            Next
            parameterRows.Add(parameters)
        Next

        Return parameterRows
    End Function

End Module
