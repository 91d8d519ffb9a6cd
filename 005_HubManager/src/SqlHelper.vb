''' <summary>
''' Wraps SqlClient reads. ExecuteReader runs a SELECT and returns the reader. GetRecordValue and
''' GetRowValue read a column by name and turn DBNull into Nothing. ConvertNullParameters prepares
''' commands for execution. Column ordinals are cached in one module-wide dictionary keyed only by
''' column name. ClearOrdinalCache must therefore be called before reading a result set whose column
''' positions differ from the last one.
''' </summary>
Module SqlHelper

    ''' <summary>
    ''' Shared by every reader and query. The cache is only reset by ClearOrdinalCache.
    ''' </summary>
    Private ordinalCache As Dictionary(Of String, Integer) = Nothing

    Friend Sub ClearOrdinalCache()
        ordinalCache = Nothing
    End Sub

    Friend Function ExecuteReader(ByVal sqlConnectionInstance As System.Data.SqlClient.SqlConnection, ByVal sqlSelect As String) As SqlClient.SqlDataReader
        Dim sqlCommandInstance As New System.Data.SqlClient.SqlCommand(sqlSelect, sqlConnectionInstance)
        ' The connection must already be open. The caller owns the returned reader and must close
        ' it.
        Return sqlCommandInstance.ExecuteReader
    End Function

    Friend Function GetRecordValue(ByRef dataReader As SqlClient.SqlDataReader,
       ByVal dataRecord As IDataRecord, ByVal attributeEnum As String, ByVal valueType As Type) As Object
        Dim record As Object = Nothing
        ' Any failure, such as an unknown column name, is swallowed. A missing column and a NULL
        ' value both come back as Nothing.
        Try
            record = dataRecord(getOrdinal(dataReader, attributeEnum))
            If TypeOf record Is System.DBNull Then
                record = Nothing
            End If
        Catch
        End Try
        Return record
    End Function

    Friend Function GetRowValue(ByRef initialDataRow As DataRow, ByVal attributeEnum As String) As Object

        Dim record As Object = Nothing
        Try
            ' As in GetRecordValue, a bad column name yields Nothing instead of an exception.
            If Not IsDBNull(initialDataRow.Item(attributeEnum)) Then
                record = initialDataRow.Item(attributeEnum)
            End If
        Catch
        End Try

        Return record

    End Function

    ' If Data Reader is closed then this SELECT SQL execution method will not work
    Private Function getOrdinal(ByVal dataReader As SqlClient.SqlDataReader, ByVal attributeEnumName As String) As Integer
        If ordinalCache Is Nothing Then
            ordinalCache = New Dictionary(Of String, Integer)
        End If
        ' Only the first lookup of a name asks the reader. Later lookups reuse the stored ordinal,
        ' even on a different reader.
        If Not ordinalCache.ContainsKey(attributeEnumName) Then
            ordinalCache.Add(attributeEnumName, dataReader.GetOrdinal(attributeEnumName))
        End If
        Return ordinalCache(attributeEnumName)
    End Function

    Friend Sub ConvertNullParameters(ByRef cmd As System.Data.SqlClient.SqlCommand)
        For Each param As System.Data.SqlClient.SqlParameter In cmd.Parameters
            ' A parameter whose Value is Nothing is not sent as SQL NULL, so it is swapped for
            ' DBNull.Value.
            If param.Value Is Nothing Then
                param.Value = System.DBNull.Value
            End If
        Next
    End Sub
End Module
