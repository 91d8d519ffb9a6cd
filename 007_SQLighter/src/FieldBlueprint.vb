''' <summary>
''' Describes one database column of a record type: its name, its .NET type and whether it is the
''' primary key, while each subclass decides how a record's value is read through
''' calculateFieldValue. CreateSqliteParameter turns that value into a named SQLite parameter, and
''' getSqliteType with getSqliteFieldCreationText turn the .NET type into SQLite column text using
''' LighterSettings.sqliteTypesByVisualBasicType.
''' </summary>
Public MustInherit Class FieldBlueprint

    Protected ReadOnly _fieldName As String
    Protected ReadOnly _fieldType As Type
    Protected ReadOnly _isPrimaryKey As Boolean

    Friend Function GetFieldName() As String
        Return _fieldName
    End Function

    Friend Function IsPrimaryKey() As Boolean
        Return _isPrimaryKey
    End Function

    Friend Function CreateSqliteParameter(Of T)(record As T, forUpdate As Boolean, parameterNamePrefix As String) As SQLite.SQLiteParameter
        Dim sQLiteParameter As SQLite.SQLiteParameter = Nothing
        If Not forUpdate OrElse _isPrimaryKey Then
            sQLiteParameter = New SQLite.SQLiteParameter(parameterNamePrefix & _fieldName, calculateFieldValue(record))
        End If
        Return sQLiteParameter
    End Function

    Protected Function getSqliteType() As String
        Dim sqliteType As String = Nothing
        ' Every enum has BaseType System.Enum, so any enum maps to INTEGER before the lookup;
        ' BaseType is Nothing for Object and interfaces, hence the null check.
        If _fieldType.BaseType IsNot Nothing Then
            If _fieldType.BaseType.Name = "Enum" Then
                sqliteType = "INTEGER"
            End If
        End If
        If sqliteType Is Nothing Then
            ' The lookup key is the short type Name, e.g. "Int32" for Integer; a type with no
            ' entry throws instead of producing an untyped column.
            If Not LighterSettings.sqliteTypesByVisualBasicType.TryGetValue(_fieldType.Name, sqliteType) Then
                Throw New NotImplementedException("unsupported VB type for SQLite DB column: " & _fieldType.Name & " -> Add it to FieldBlueprint.sqliteTypesByVisualBasicType() ")
            End If
        End If
        Return sqliteType
    End Function

    ''' <summary>
    ''' Produces the field name, a space, then the SQLite type; subclasses may override this text.
    ''' </summary>
    Protected Friend Overridable Function getSqliteFieldCreationText() As String
        Return _fieldName & " " & getSqliteType()
    End Function

    Public Overrides Function ToString() As String
        Return _fieldName
    End Function


    Friend Sub New(fieldName As String, fieldType As Type, Optional primaryKey As Boolean = False)
        _fieldName = fieldName
        _fieldType = fieldType
        _isPrimaryKey = primaryKey
    End Sub
    ''' <summary>
    ''' Called by CreateSqliteParameter to get the value stored for this column from one record.
    ''' </summary>
    Protected Friend MustOverride Function calculateFieldValue(Of T)(ByVal record As T) As Object
End Class
