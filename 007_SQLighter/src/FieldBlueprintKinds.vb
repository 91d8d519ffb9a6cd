' Supplies three kinds of column on top of FieldBlueprint, differing only in how
' calculateFieldValue gets a value: one invokes a method on the record, one reads a property
' through reflection, and one is an Integer column that returns a new Object instead of record
' data. Each passes name, type and primary-key flag to the base constructor, which
' CreateSqliteParameter and getSqliteType later read.
Imports System.Reflection

Friend NotInheritable Class MethodFieldBlueprint
    Inherits SQLighter.FieldBlueprint

    Private ReadOnly _method As MethodInfo

    Friend Sub New(name As String, fieldType As Type, method As MethodInfo, Optional primaryKey As Boolean = False)
        MyBase.New(name, fieldType, primaryKey)
        _method = method
    End Sub

    Protected Friend Overrides Function calculateFieldValue(Of T)(record As T) As Object
        ' Passing Nothing as the argument list means the method must take no parameters; an
        ' instance method needs a non-null record, and an exception thrown inside it arrives
        ' wrapped in TargetInvocationException.
        Return _method.Invoke(record, Nothing)
    End Function
End Class

Friend NotInheritable Class PropertyFieldBlueprint
    Inherits SQLighter.FieldBlueprint

    Private ReadOnly _property As PropertyInfo

    Protected Friend Sub New(name As String, fieldType As Type, prop As PropertyInfo, Optional primaryKey As Boolean = False)
        MyBase.New(name, fieldType, primaryKey)
        _property = prop
    End Sub

    Protected Friend Overrides Function calculateFieldValue(Of T)(record As T) As Object
        ' Nothing as index arguments means a non-indexed property is expected; the boxed value
        ' becomes the parameter value.
        Return _property.GetValue(record, Nothing)
    End Function
End Class

Friend NotInheritable Class PrimaryKeyBlueprint
    Inherits SQLighter.FieldBlueprint

    Friend Sub New(name As String, Optional primaryKey As Boolean = False)
        ' The type is fixed to Integer, so getSqliteType always looks up Integer's type name for
        ' this column.
        MyBase.New(name, GetType(Integer), primaryKey)
    End Sub

    Protected Friend Overrides Function calculateFieldValue(Of T)(record As T) As Object
        Return New Object
    End Function

    Protected Friend Overrides Function getSqliteFieldCreationText() As String
        Return _fieldName & "" & getSqliteType() & ""
    End Function
End Class
