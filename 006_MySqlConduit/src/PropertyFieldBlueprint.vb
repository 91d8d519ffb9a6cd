Imports System.Reflection

''' <summary>
''' Represents a <see cref="FieldBlueprint">FieldBlueprint</see> the value of which is determined by a
''' <see cref="PropertyInfo">PropertyInfo</see> object.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class PropertyFieldBlueprint : Inherits FieldBlueprint
    ''' <summary>
    ''' The <see cref="PropertyInfo">PropertyInfo</see> object the GetValue() method of which will provide 
    ''' the <see cref="FieldBlueprint">FieldBlueprint</see>'s value that will ultimately be calculated.
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _property As PropertyInfo

    ''' <summary>
    ''' Creates a new instance of the <see cref="PropertyFieldBlueprint">PropertyFieldBlueprint</see>
    ''' class.
    ''' </summary>
    ''' <param name="fieldName">The name of the field in whatever database structure it will be mapped to.</param>
    ''' <param name="fieldType">The data type to cast the property to.</param>
    ''' <param name="propertyInfo">The <see cref="PropertyInfo">PropertyInfo</see> object which will provide the value
    ''' of the <see cref="PropertyFieldBlueprint">PropertyFieldBlueprint</see>.</param>
    ''' <param name="parameterName">The name of the parameter of the column.</param>
    ''' <param name="isPrimaryKey">True if the property is the primary key, false otherwise.</param>
    Protected Friend Sub New(fieldName As String, fieldType As Type, propertyInfo As PropertyInfo, parameterName As String, Optional isPrimaryKey As Boolean = False)
        MyBase.New(fieldName, fieldType, parameterName, isPrimaryKey)

        ' This is not checked for Nothing. A missing property fails only later, when a value is
        ' calculated, with NullReferenceException.
        Me._property = propertyInfo
    End Sub

    ''' <summary>
    ''' Returns the value calculated by the <see cref="PropertyInfo">PropertyInfo</see>'s GetValue() method.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="entity">the object on which the method GetValue() method of the
    ''' <see cref="PropertyInfo">PropertyInfo</see> object is invoked upon in order to calculate the
    ''' <see cref="PropertyFieldBlueprint">PropertyFieldBlueprint</see>'s value.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Overrides Function calculateFieldValue(Of T As Class)(entity As T) As [Object]
        ' index is Nothing, so only non-indexed properties work; an indexed one throws
        ' TargetParameterCountException. A Nothing entity with an instance property throws
        ' TargetException. Getter exceptions arrive wrapped in TargetInvocationException.
        Return Me._property.GetValue(obj:=entity, index:=Nothing)
    End Function

End Class
