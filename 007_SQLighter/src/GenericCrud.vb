' Maps typed record lists, and single-column JSON reads and writes, onto the row-oriented delete,
' insert, update and read calls inherited from Crud. The typed methods derive table name, columns,
' parameters and value rows from TableBlueprint(Of T). The Friend helpers take explicit table and
' column names and are what GenericInterrogation calls.
Imports Newtonsoft.Json

Public Class GenericCrud
    Inherits Crud

    Public Sub New(libraryDatabaseName As String, Optional companyNumber As Integer? = Nothing)
        MyBase.New(libraryDatabaseName, companyNumber)
    End Sub

    ''' <summary>
    ''' Deletes by the filtered subset of fields that TableBlueprint selects, not by every field,
    ''' with rows built for that same subset.
    ''' </summary>
    Public Overridable Function deleteGenericRecords(Of T)(records As List(Of T), Optional mutexName As String = Nothing) As List(Of CommandResult)
        Dim blueprint = New TableBlueprint(Of T)
        Dim results = deleteRecords(blueprint.GetTableName(), blueprint.GetFilteredFieldNames(), blueprint.GetFilteredValueRows(records), mutexName)
        Return results
    End Function
    Public Function insertGenericRecords(Of T)(records As List(Of T), Optional mutexName As String = Nothing) As List(Of CommandResult)
        Dim blueprint = New TableBlueprint(Of T)
        Dim results = insertRecords(blueprint.GetTableName(), blueprint.GetAllFieldNames(), blueprint.GetFieldValuesInRange(records, 0, 0), mutexName)
        Return results
    End Function
    ''' <summary>
    ''' Writes every field, using the parameters and rows built with False. The filtered fields,
    ''' with parameters and rows built with True, identify each row. Both row lists come from the
    ''' same records in the same order, so they pair up by index.
    ''' </summary>
    Public Function updateGenericRecords(Of T)(records As List(Of T), Optional mutexName As String = Nothing) As List(Of CommandResult)
        Dim blueprint = New TableBlueprint(Of T)
        Dim results = updateRecords(blueprint.GetTableName(),
                                   blueprint.GetAllFieldNames(),
                                   blueprint.CreateSqliteParameters(False),
                                   blueprint.GetFieldValueRows(records, False),
                                   blueprint.GetFilteredFieldNames(),
                                   blueprint.CreateSqliteParameters(True),
                                   blueprint.GetFieldValueRows(records, True),
                                   mutexName)
        Return results
    End Function
    ''' <summary>
    ''' Selects valueColumnName then idColumnName and names valueColumnName as the only filter
    ''' column, with an empty value list. GenericInterrogation passes its id column as
    ''' valueColumnName and its JSON column as idColumnName.
    ''' </summary>
    Friend Function ReadRecordsWhere(tableName As String, valueColumnName As String, idColumnName As String, fieldName As String) As DataTable
        Return readRecords(tableName,
                           New List(Of String) From {valueColumnName, idColumnName},
                           New List(Of String) From {valueColumnName},
                           New List(Of List(Of Object))(),
                           fieldName)
    End Function
    ''' <summary>
    ''' Same shape as ReadRecordsWhere, but with one value row holding id; with
    ''' GenericInterrogation's arguments it selects the row whose id column equals id.
    ''' </summary>
    Friend Function ReadRecordsWhereValue(tableName As String, valueColumnName As String, id As Integer, idColumnName As String, fieldName As String) As DataTable
        Return readRecords(tableName,
                           {valueColumnName, idColumnName}.ToList(),
                           {valueColumnName}.ToList(),
                           {{CObj(id)}.ToList()}.ToList(),
                           fieldName)
    End Function
    ''' <summary>
    ''' Sets valueColumnName to value on the row where idColumnName equals id; fieldName is
    ''' forwarded as the last argument, and GenericInterrogation passes Nothing.
    ''' </summary>
    Friend Function UpdateRecordWhere(tableName As String, idColumnName As String, id As Integer, valueColumnName As String, value As String, fieldName As String) As List(Of CommandResult)
        Return updateRecord(tableName,
                                   {valueColumnName}.ToList(),
                                   {CObj(value)}.ToList(),
                                   {idColumnName}.ToList(),
                                   {CObj(id)}.ToList(),
                                   fieldName)
    End Function
End Class
