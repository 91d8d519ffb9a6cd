''' <summary>
''' Represents a <see cref="FieldBlueprint">FieldBlueprint</see> the value of which is the value associated
''' with the corresponding field in the structure for which the MySqlConduit library is used.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ConstantFieldBlueprint : Inherits FieldBlueprint
    ''' <summary>
    ''' Stores the value of the <see cref="ConstantFieldBlueprint">ConstantFieldBlueprint</see>'s corresponding
    ''' field in the structure for which the MySqlConduit library is used. Provided for performance 
    ''' reasons.
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _value As [Object]
    Private ReadOnly _hasValue As [Boolean]

    ''' <summary>
    ''' Creates a new instance of the <see cref="ConstantFieldBlueprint">ConstantFieldBlueprint</see> class.
    ''' </summary>
    ''' <param name="fieldName">the name of the field in whatever database structure to which it will be mapped.</param>
    ''' <param name="fieldType">the system type of the property to which it will be mapped.</param>
    ''' <param name="value">the value of the field corresponding to this
    ''' <see cref="ConstantFieldBlueprint">ConstantFieldBlueprint</see> in the structure for which the MySqlConduit
    ''' library is used.</param>
    ''' <param name="parameterName">The name of the parameter of the column.</param>
    ''' <param name="isPrimaryKey">True if the property is the primary key, false otherwise.</param>
    Protected Friend Sub New(fieldName As String, fieldType As Type, value As [Object], parameterName As String, Optional isPrimaryKey As Boolean = False)
        MyBase.New(fieldName, fieldType, parameterName, isPrimaryKey)

        ' The value is stored as given, Nothing included. No conversion to fieldType happens here.
        Me._value = value
    End Sub

    ''' <summary>
    ''' Returns the <see cref="ConstantFieldBlueprint">ConstantFieldBlueprint</see>'s static field value.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="entity">The entity on which the method is invoked (not used in
    ''' <see cref="ConstantFieldBlueprint">ConstantFieldBlueprint</see> class).</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Overrides Function calculateFieldValue(Of T As Class)(entity As T) As [Object]
        ' entity is ignored. Every call returns the same object captured at construction, so a
        ' mutable value changed by one caller is seen in every later row.
        Return Me._value
    End Function

End Class
