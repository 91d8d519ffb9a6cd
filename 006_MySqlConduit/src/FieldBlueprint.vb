''' <summary>
''' Describes one column of a table built from a class: its name, .NET type and primary key flag.
''' Subclasses define how the column value is read from a record.
''' </summary>
Public MustInherit Class FieldBlueprint

    Protected ReadOnly _fieldName As String
    Protected ReadOnly _fieldType As Type
    Protected ReadOnly _isPrimaryKey As Boolean

    ''' <summary>
    ''' parameterName is taken for the callers' sake; the parameter names are built from the field
    ''' name by TableBlueprint.
    ''' </summary>
    Friend Sub New(fieldName As String, fieldType As Type, parameterName As String, Optional isPrimaryKey As Boolean = False)
        _fieldName = fieldName
        _fieldType = fieldType
        _isPrimaryKey = isPrimaryKey
    End Sub

    ''' <summary>
    ''' True if the field is part of the primary key.
    ''' </summary>
    Friend Function IsPrimaryKey() As Boolean
        Return _isPrimaryKey
    End Function

    ''' <summary>
    ''' The column name.
    ''' </summary>
    Friend Function GetFieldName() As String
        Return _fieldName
    End Function

    ''' <summary>
    ''' No field takes its value from the server: the default key is sent as NULL, which its
    ''' AUTO_INCREMENT numbers. So every field is in the value lists and they line up with the
    ''' field names.
    ''' </summary>
    Friend ReadOnly Property isAutonumber As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Any enum maps as Integer. Other types are looked up by their short Name; an unmapped type
    ''' throws before any SQL is sent, as TableCreation.addField does.
    ''' </summary>
    Protected Function getSqlType() As String
        Dim typeName As String = If(_fieldType.IsEnum, GetType(Integer).Name, _fieldType.Name)
        Dim sqlType As String = Nothing
        If Not QueryMetadata.GetSqlTypeMap().TryGetValue(typeName, sqlType) Then
            Throw New NotImplementedException(ResourceStrings.bp(1875474899) & typeName & ResourceStrings.bp(1875474869))
        End If
        Return sqlType
    End Function

    ''' <summary>
    ''' The column name, a space and the mapped MySQL type.
    ''' </summary>
    Protected Friend Overridable Function getSqlFieldCreationText() As String
        Return _fieldName & " " & getSqlType()
    End Function

    Public Overrides Function ToString() As String
        Return _fieldName
    End Function

    Protected Friend MustOverride Function calculateFieldValue(Of T As Class)(entity As T) As Object
End Class

''' <summary>
''' The key column added to a table that has no key fields of its own: an Integer numbered by
''' the server.
''' </summary>
Friend NotInheritable Class PrimaryKeyBlueprint
    Inherits FieldBlueprint

    Friend Sub New(fieldName As String, parameterName As String, Optional isPrimaryKey As Boolean = False)
        MyBase.New(fieldName, GetType(Integer), parameterName, isPrimaryKey)
    End Sub

    ''' <summary>
    ''' The value never comes from the record: NULL lets AUTO_INCREMENT number the row.
    ''' </summary>
    Protected Friend Overrides Function calculateFieldValue(Of T As Class)(entity As T) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Such a table gets no PRIMARY KEY clause (TableBlueprint.getSqlPrimaryKeyText), so the key
    ''' is declared on the column.
    ''' </summary>
    Protected Friend Overrides Function getSqlFieldCreationText() As String
        Return MyBase.getSqlFieldCreationText() & " AUTO_INCREMENT PRIMARY KEY"
    End Function
End Class
