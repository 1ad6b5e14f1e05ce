''' <summary>
''' Supplies a field whose calculateFieldValue ignores the item it is given and returns the object
''' passed to the constructor, so every item gets the same value.
''' </summary>
Friend NotInheritable Class ConstantValueField
    Inherits SQLighter.FieldBlueprint

    Private ReadOnly _value As Object

    Protected Friend Sub New(fieldName As String, fieldType As Type, value As Object, Optional isPrimaryKey As Boolean = False)
        MyBase.New(fieldName, fieldType, isPrimaryKey)
        _value = value
    End Sub

    Protected Friend Overrides Function calculateFieldValue(Of T)(item As T) As Object
        Return _value
    End Function
End Class
