' Loads objects of type T stored as JSON in one column of a table, keyed by an integer id column.
' It reads, filters or changes their properties by name through reflection. The full constructor
' resolves the JSON column from the table name and opens a GenericCrud; reads go through
' GenericCrud's ReadRecordsWhere helpers and come back through DeserializeFirstRow or
' RowsToDictionary. Values given as Object are converted to the property's type with CTypeDynamic
' before being compared or assigned. Only UpdateRecordProperty writes a changed record back to the
' table.
Imports System.Reflection
Imports Newtonsoft.Json

Public Class GenericInterrogation(Of T)
    ''' <summary>
    ''' Stays Nothing after the parameterless constructor, so every method that reads or writes the
    ''' table needs the full constructor.
    ''' </summary>
    Friend _genericCrud As GenericCrud
    Private _tableName As String
    Private _idFieldName As String
    Private _fieldName As String

    Friend Sub New(libraryDatabaseName As String, companyNumber As Integer, tableName As String, Optional idFieldName As String = "id")
        _tableName = tableName
        _idFieldName = idFieldName
        Dim parsedInfo = StorageLocation.DatabaseProfile.fromLibraryDatabaseName(libraryDatabaseName)
        _fieldName = parsedInfo.getFieldNameFromtableName(tableName)
        _genericCrud = New GenericCrud(libraryDatabaseName, companyNumber)
    End Sub

    ''' <summary>
    ''' Leaves every field Nothing; SetPropertyValue, SetPropertyInRecords and the Shared helpers do
    ''' not use the fields and so still work.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' a new instance of GenericInterrogation should be created just for updating the attribute
    ''' </summary>
    ''' <param name="attributeName"></param>
    ''' <param name="newValue"></param>
    Friend Sub SetPropertyValue(record As T, attributeName As String, newValue As Object)
        ' An unknown attributeName makes GetProperty return Nothing, so the next line throws
        ' NullReferenceException instead of the cast message below.
        Dim propertyInfo As PropertyInfo = record.GetType().GetProperty(attributeName)
        Dim propertyType As Type = propertyInfo.PropertyType
        Try
            Dim newValueAsObjectType = CTypeDynamic(newValue, propertyType)
            ' Late-bound comparison: a property holding 5 and a newValue of "5" convert to 5,
            ' compare equal, and no set happens. The change stays on this object and is not
            ' written to the table.
            If newValueAsObjectType <> propertyInfo.GetValue(record, Nothing) Then
                propertyInfo.SetValue(record, newValueAsObjectType, Nothing)
            End If
        Catch ex As InvalidCastException
            Throw New InvalidCastException("Unable to convert " & newValue.ToString() & " to " & newValue.GetType().Name & " to store in a " & propertyType.Name)
        End Try
    End Sub

    Friend Sub SetPropertyInRecords(records As Dictionary(Of Integer, T), attributeName As String, newValue As Object)
        If records.Count > 0 Then
            ' The property is looked up on the first record's runtime type and reused for all
            ' records, and the value is converted once before the loop.
            Dim propertyInfo As PropertyInfo = records.Values(0).GetType().GetProperty(attributeName)
            Dim propertyType As Type = propertyInfo.PropertyType
            Try
                Dim newValueAsObjectType = CTypeDynamic(newValue, propertyType)
                For Each record In records.Values
                    If newValueAsObjectType <> propertyInfo.GetValue(record, Nothing) Then
                        propertyInfo.SetValue(record, newValueAsObjectType, Nothing)
                    End If
                Next
            Catch ex As InvalidCastException
                Throw New InvalidCastException("Unable to convert " & newValue.ToString() & " to " & newValue.GetType().Name & " to store in a " & propertyType.Name)
            End Try
        End If
    End Sub
    Friend Function GetRecordById(id As Integer) As T
        ' Reads only the row whose id column equals id; an unknown id surfaces as the
        ' IndexOutOfRangeException from DeserializeFirstRow.
        Return DeserializeFirstRow(_genericCrud.ReadRecordsWhereValue(_tableName, _idFieldName, id, _fieldName, Nothing), _idFieldName, _fieldName)
    End Function
    Friend Sub SetPropertyForAllRecords(columnName As String, value As Object)
        ' Loads every row; the new value is set only on these freshly deserialized objects.
        Dim records = RowsToDictionary(_genericCrud.ReadRecordsWhere(_tableName, _idFieldName, _fieldName, Nothing), _idFieldName, _fieldName)
        SetPropertyInRecords(records, columnName, value)
    End Sub

    Friend Shared Function DeserializeFirstRow(dataTable As DataTable, idFieldName As String, fieldName As String) As T
        Try
            ' Rows(0) on an empty table throws IndexOutOfRangeException, rethrown with a clearer
            ' message. The cell is an Object bound late to the string overload, and idFieldName is
            ' not read here.
            Return JsonConvert.DeserializeObject(Of T)(dataTable.Rows(0).Item(fieldName), LighterSettings._jsonSerializerSettings)
        Catch ex As IndexOutOfRangeException
            Throw New IndexOutOfRangeException("The object with the specified id doesn't exist.")
        Catch ex As JsonSerializationException
            Throw New JsonSerializationException("Json deserialization failed for the object located at: " & GetType(T).ToString())
        End Try
    End Function
    Friend Shared Function RowsToDictionary(dataTable As DataTable, idFieldName As String, fieldName As String) As Dictionary(Of Integer, T)
        Dim output As New Dictionary(Of Integer, T)

        For Each row As DataRow In dataTable.Rows
            Dim jsonDeserialize As T = Nothing
            Try
                ' Uses the same serializer settings that UpdateRecordProperty serializes with, so
                ' round trips keep one format.
                jsonDeserialize = JsonConvert.DeserializeObject(Of T)(row(fieldName), LighterSettings._jsonSerializerSettings)
            Catch ex As JsonSerializationException
                Throw New JsonSerializationException("Json deserialization failed for the object located at: " & GetType(T).ToString() & " in the column: ")
            End Try
            ' The id cell is converted to Integer late-bound; two rows with the same id make Add
            ' throw ArgumentException.
            output.Add(row(idFieldName), jsonDeserialize)
        Next

        Return output
    End Function

    Friend Function LoadFilteredRecords(attributeName As String, value As Object) As Dictionary(Of Integer, T)
        ' Filtering happens in memory after every row is loaded and deserialized.
        Dim records = RowsToDictionary(_genericCrud.ReadRecordsWhere(_tableName, _idFieldName, _fieldName, Nothing), _idFieldName, _fieldName)
        Return getRecordsByAttribute(records, attributeName, value)
    End Function
    Private Function getRecordsByAttribute(records As Dictionary(Of Integer, T), attributeName As String, value As Object) As Dictionary(Of Integer, T)
        Dim output As New Dictionary(Of Integer, T)
        Dim record As T

        If records.Count > 0 Then
            Dim propertyInfo As PropertyInfo = records.Values(0).GetType().GetProperty(attributeName)
            Dim propertyType As Type = propertyInfo.PropertyType
            Try
                ' Example: a value of "3" for an Integer property becomes 3, and only records
                ' whose property equals 3 are kept under their original ids; no records gives an
                ' empty result.
                Dim newValueAsObjectType = CTypeDynamic(value, propertyType)
                For Each id In records.Keys
                    record = records(id)
                    If newValueAsObjectType = propertyInfo.GetValue(record, Nothing) Then
                        output.Add(id, record)
                    End If
                Next
            Catch ex As InvalidCastException
                Throw New InvalidCastException("Unable to convert " & value.ToString() & " to " & value.GetType().Name & " to store in a " & propertyType.Name)
            End Try
        End If

        Return output
    End Function
    Friend Sub UpdateRecordProperty(id As Integer, attributeName As String, newValue As Object)
        ' Throws before any write if the id is missing. Unlike SetPropertyValue it assigns without
        ' comparing, then re-serializes the whole object and writes it to the JSON column of that
        ' id.
        Dim record = GetRecordById(id)
        Dim propertyInfo As PropertyInfo = record.GetType().GetProperty(attributeName)
        Dim propertyType As Type = propertyInfo.PropertyType
        Try
            Dim newValueAsObjectType = CTypeDynamic(newValue, propertyType)
            propertyInfo.SetValue(record, newValueAsObjectType, Nothing)
        Catch ex As InvalidCastException
            Throw New InvalidCastException("Unable to convert " & newValue.ToString() & " to " & newValue.GetType().Name & " to store in a " & propertyType.Name)
        End Try
        Dim serializedRecord = JsonConvert.SerializeObject(record, LighterSettings._jsonSerializerSettings)
        _genericCrud.UpdateRecordWhere(_tableName, _idFieldName, id, _fieldName, serializedRecord, Nothing)
    End Sub
End Class
