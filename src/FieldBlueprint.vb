''' <summary>
''' One column of a table: its name, the type it is declared with, and how its value is taken from a
''' record.
''' </summary>
Public MustInherit Class FieldBlueprint
    Protected ReadOnly _fieldName As String
    Protected ReadOnly _fieldType As Type
    Protected ReadOnly _isPrimaryKey As Boolean

    Protected Friend Sub New(fieldName As String, fieldType As Type, isPrimaryKey As Boolean)
        _fieldName = fieldName
        _fieldType = fieldType
        _isPrimaryKey = isPrimaryKey
    End Sub

    Protected Friend MustOverride Function calculateFieldValue(Of T)(item As T) As Object

    Friend Function getFieldName() As String
        Return _fieldName
    End Function

    ''' <summary>
    ''' True for a property that the table's configured key names.
    ''' </summary>
    Friend Overridable Function isUserDefinedPrimaryKeyComponent() As Boolean
        Return _isPrimaryKey
    End Function

    ''' <summary>
    ''' The field name, then the SQLite type mapped from the field type's name; without a mapping the
    ''' column is declared without a type.
    ''' </summary>
    Friend Overridable Function getSqliteFieldCreationText() As String
        Dim sqliteType As String = Nothing
        If sqliteTypesByVisualBasicType.TryGetValue(_fieldType.Name, sqliteType) Then Return _fieldName & " " & sqliteType
        Return _fieldName
    End Function
End Class
