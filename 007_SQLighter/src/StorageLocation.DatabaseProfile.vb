Partial Module StorageLocation
    Partial Public NotInheritable Class DatabaseProfile
        ''' <summary>
        ''' The profile of a library database name such as "library" or "settings.s3db": the name
        ''' without its extension, keyed in the profile table by the whole name.
        ''' </summary>
        Public Shared Function fromLibraryDatabaseName(libraryDatabaseName As String) As DatabaseProfile
            Dim extension As String = IO.Path.GetExtension(libraryDatabaseName)
            If extension = String.Empty Then
                Return New DatabaseProfile(libraryDatabaseName, libraryDatabaseName)
            End If
            Return New DatabaseProfile(IO.Path.GetFileNameWithoutExtension(libraryDatabaseName), libraryDatabaseName, extension)
        End Function

        ''' <summary>
        ''' The folder of the databases: the storage path that DataCacheCrud.setup sets.
        ''' </summary>
        Public Function getParsedDirectory() As String
            Return GetPath()
        End Function

        ''' <summary>
        ''' The file name; a company's database carries its two-digit company number.
        ''' </summary>
        Public Function getParsedDatabaseName(companyNumber As Integer?) As String
            Return _name & If(companyNumber.HasValue, companyNumber.Value.ToString("00"), String.Empty) & _extension
        End Function

        Public Function getDatabaseName() As String
            Return _name
        End Function

        ''' <summary>
        ''' The JSON column of a table, as the profile lists it.
        ''' </summary>
        Public Function getFieldNameFromtableName(tableName As String) As String
            Dim fieldName As String = Nothing
            _fields.TryGetValue(tableName, fieldName)
            Return fieldName
        End Function
    End Class
End Module
