''' <summary>
''' A FieldBlueprint whose calculateFieldValue ignores the record and returns the value fixed at
''' construction, so every record gets the same field value.
''' </summary>
Friend NotInheritable Class ConstantFieldBlueprint
  Inherits SQLighter.FieldBlueprint

  Private ReadOnly _value As Object

  Protected Friend Sub New(fieldName As String, fieldType As Type, value As Object, Optional primaryKey As Boolean = False)
    MyBase.New(fieldName, fieldType, primaryKey)
    _value = value
  End Sub

  Protected Friend Overrides Function calculateFieldValue(Of T)(record As T) As Object
    Return _value
  End Function
End Class
