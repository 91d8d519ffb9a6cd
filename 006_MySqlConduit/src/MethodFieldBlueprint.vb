Imports System.Reflection

''' <summary>
''' Represents a <see cref="FieldBlueprint">FieldBlueprint</see> the value of which is determined by a
''' <see cref="MethodInfo">MethodInfo</see> object.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class MethodFieldBlueprint : Inherits FieldBlueprint
    ''' <summary>
    ''' The <see cref="MethodInfo">MethodInfo</see> object, the Invoke() method of which will
    ''' ultimately calculate the value of the <see cref="FieldBlueprint">FieldBlueprint</see>.
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _method As MethodInfo

    ''' <summary>
    ''' Creates a new instance of the <see cref="MethodFieldBlueprint">MethodFieldBlueprint</see>
    ''' class.
    ''' </summary>
    ''' <param name="fieldName">The name of the field in whatever database structure it will be mapped to.</param>
    ''' <param name="fieldType">The data type to cast the property to.</param>
    ''' <param name="method">The function which will be invoked in order to calculcate the value of the
    ''' <see cref="MethodFieldBlueprint">MethodFieldBlueprint</see>.</param>
    ''' <param name="parameterName">The name of the parameter of the column.</param>
    ''' <param name="isPrimaryKey">True if the property is the primary key, false otherwise.</param>
    Friend Sub New(fieldName As String, fieldType As Type, method As MethodInfo, parameterName As String,
                   Optional isPrimaryKey As Boolean = False)
        MyBase.New(fieldName, fieldType, parameterName, isPrimaryKey)

        ' This is not checked for Nothing. A missing method fails only later, when a value is
        ' calculated, with NullReferenceException.
        Me._method = method
    End Sub

    ''' <summary>
    ''' Invokes the function's <see cref="MethodInfo">MethodInfo</see> Invoke() method and returns it's
    ''' result.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="entity">The object on which the method will be invoked upon.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Overrides Function calculateFieldValue(Of T As Class)(entity As T) As [Object]
        ' parameters is Nothing, so only parameterless methods work. For a Shared method, entity
        ' is ignored. An exception thrown inside the method arrives wrapped in
        ' TargetInvocationException.
        Return Me._method.Invoke(obj:=entity, parameters:=Nothing)
    End Function

End Class
