Imports System.Reflection

''' <summary>
''' The column of one property of the record type.
''' </summary>
Friend NotInheritable Class PropertyFieldBlueprint
    Inherits FieldBlueprint

    ''' <summary>
    ''' The property whose value fills this column for each record.
    ''' </summary>
    Private ReadOnly _propertyInfo As PropertyInfo

    Protected Friend Sub New(fieldName As String, fieldType As Type, propertyInfo As PropertyInfo, isPrimaryKey As Boolean)
        MyBase.New(fieldName, fieldType, isPrimaryKey)
        _propertyInfo = propertyInfo
    End Sub

    ''' <summary>
    ''' Reads the property from the record by reflection, unlike the key column, which always gives
    ''' Nothing.
    ''' </summary>
    Protected Friend Overrides Function calculateFieldValue(Of T)(item As T) As Object
        Return _propertyInfo.GetValue(item)
    End Function
End Class
