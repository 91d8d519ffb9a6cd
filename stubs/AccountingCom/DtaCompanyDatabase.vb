''' <summary>
''' Stand-in for the accounting package's company database COM object that the fixed-asset store
''' (003 DtaFileStore, through its CompanyData module) opens. It holds each table's records as field
''' name/value rows. The store reaches the tables, fields and record moves only by CallByName under
''' hidden member names, so none of those members can be named here.
''' </summary>
Public Class DtaCompanyDatabase

    Public ReadOnly Property Tables As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)

End Class

''' <summary>
''' Stand-in for a filtered table of the company database: the records of one table whose fields
''' hold every value of the filter.
''' </summary>
Public Class DtaFilteredTable

    Private ReadOnly records As List(Of Dictionary(Of String, Object))

    Public Sub New(database As DtaCompanyDatabase, tableName As String, filter As Dictionary(Of String, String))
        Dim rows As List(Of Dictionary(Of String, Object)) = Nothing
        If Not database.Tables.TryGetValue(tableName, rows) Then
            rows = New List(Of Dictionary(Of String, Object))
        End If
        records = rows.Where(Function(row) filter.All(Function(f) row.ContainsKey(f.Key) AndAlso CStr(row(f.Key)) = f.Value)).ToList()
    End Sub

    ''' <summary>
    ''' The matching records. The recordset's own members are reached by hidden names.
    ''' </summary>
    Public Function getRecordset() As Object
        Return records
    End Function

End Class
