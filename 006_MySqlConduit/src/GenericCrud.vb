Imports MySql.Data.MySqlClient

''' <summary>
''' A Crud on a library database that reads and writes whole records: the table is named after
''' the record's class, and each public property is a column (see TableBlueprint).
''' </summary>
Public Class GenericCrud
    Inherits Crud

    Public Sub New(serverAddress As String, portNumber As Integer, password As String, libraryDatabaseName As String, Optional companyNumber As Integer? = Nothing)
        MyBase.New(serverAddress, portNumber, password, libraryDatabaseName, companyNumber)
    End Sub

    ''' <summary>
    ''' Inserts each record, replacing any row with the same key.
    ''' </summary>
    Public Function replaceGenericRecords(Of T As Class)(records As List(Of T), Optional mutexName As String = Nothing) As Integer
        Dim blueprint As New TableBlueprint(Of T)
        Return replaceRecords(blueprint.GetTableName(), blueprint.GetAllFieldNames(), blueprint.GetRecordValues(records, 0, 0), mutexName)
    End Function

    ''' <summary>
    ''' Sets every column of the rows whose primary key matches a record's.
    ''' </summary>
    Public Function updateGenericRecords(Of T As Class)(records As List(Of T), Optional mutexName As String = Nothing) As Integer
        Dim blueprint As New TableBlueprint(Of T)
        Return updateRecords(blueprint.GetTableName(),
                             blueprint.GetAllFieldNames(),
                             blueprint.CreateParameters(),
                             blueprint.GetRowValues(records, True, False),
                             blueprint.GetPrimaryKeyNames(),
                             blueprint.CreatePrimaryKeyParameters(),
                             blueprint.GetAllValues(records),
                             mutexName)
    End Function
End Class
