''' <summary>
''' Builds a query from a table name, chosen columns and filter clauses, runs it over an ADODB
''' connection opened with values from SageAccountsSession, and exposes the result row by row. Calls
''' must come in order: AddSelectColumn at least once, any AddFilter calls, then BuildAndExecute.
''' After that, IsAtEnd, GetFieldValue and AdvanceRecord run in a loop, and CloseAll comes last.
''' </summary>
Friend NotInheritable Class RecordsetReader
    Private connection As ADODB.Connection = Nothing
    Private recordset As ADODB.Recordset = Nothing
    Private tableName As String = Nothing
    Private filterFields As List(Of String) = Nothing
    Private filterClauses As List(Of String) = Nothing
    ''' <summary>
    ''' This stays Nothing until the first AddSelectColumn, and BuildAndExecute reads its Count, so
    ''' building with no columns fails.
    ''' </summary>
    Private selectColumns As List(Of String) = Nothing

    Friend Sub New(tableName As String)
        Me.tableName = tableName
        filterFields = New List(Of String)
        filterClauses = New List(Of String)
    End Sub

    Friend Sub AddSelectColumn(column As String)
        If selectColumns Is Nothing Then
            selectColumns = New List(Of String)
        End If
        selectColumns.Add(column)
    End Sub

    Friend Sub AddFilter(field As String, clause As String)
        filterFields.Add(field)
        filterClauses.Add(clause)
    End Sub

    Friend Sub BuildAndExecute()
        OpenConnection()
        Dim sb As New System.Text.StringBuilder(StringTable.GetString(-54267990))
        Dim query As String
        ' Columns are joined with commas and no trailing comma; for example, columns A and B give
        ' A,B.
        For i As Integer = 0 To selectColumns.Count - 1
            If i > 0 Then
                sb.Append(","c)
            End If
            sb.Append(selectColumns(i))
        Next
        sb.Append(StringTable.GetString(-54268008) & tableName)
        ' Clauses are added in the order AddFilter received them, each with the same fixed prefix.
        For Each clause As String In filterClauses
            sb.Append(StringTable.GetString(-54301985) & clause)
        Next
        query = sb.ToString()
        Try
            recordset = connection.Execute(query)
        Catch ex As Exception
            Debugger.Break()
            Throw
        End Try
    End Sub

    Friend Sub OpenConnection()
        ' Each call creates a fresh connection object and stores it in the field.
        connection = New ADODB.Connection
        Dim userName As String
        Dim connStr As String
        Dim productCode As Integer = SageAccountsSession.GetProductCode()
        Dim dataPath As String = SageAccountsSession.ReadCurrentSettingsKey()
        userName = SageAccountsSession.ReadProductSettingsKey()
        Dim password As String = SageAccountsSession.ReadLegacySettingsKey()
        ' The connection string carries only the product code and data path; the user name and
        ' password are passed separately to Open.
        connStr = StringTable.GetString(-54421175) & productCode & StringTable.GetString(-54421068) & dataPath
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54421085), 0, 0, 0)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54421022) & connStr, 0, 0, 0)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54421042) & userName, 0, 0, 0)
        Try
            connection.Open(connStr, userName, password)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54421453) & ex.ToString(), 0, 0, 0)
            ' The failure is logged and rethrown, so BuildAndExecute stops before any query is
            ' built.
            Throw
        End Try
    End Sub

    Friend Function IsAtEnd() As Boolean
        Return recordset.EOF
    End Function

    Friend Function GetFieldValue(fieldName As String) As Object
        Dim value As Object = recordset.Fields(fieldName).Value
        ' Database nulls come back as Nothing, so callers check a single value for missing data.
        If IsDBNull(value) Then
            value = Nothing
        End If
        Return value
    End Function

    Friend Sub AdvanceRecord()
        recordset.MoveNext()
    End Sub

    ''' <summary>
    ''' Closes the recordset before its connection. The recordset is skipped if BuildAndExecute never
    ''' produced one.
    ''' </summary>
    Friend Sub CloseAll()
        If recordset IsNot Nothing Then
            recordset.Close()
        End If
        connection.Close()
    End Sub
End Class
