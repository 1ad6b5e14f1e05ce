''' <summary>
''' The generated default key column: the table's integer primary key, which SQLite numbers itself.
''' </summary>
Friend NotInheritable Class KeyFieldBlueprint
    Inherits FieldBlueprint

    Protected Friend Sub New(fieldName As String, isPrimaryKey As Boolean)
        MyBase.New(fieldName, GetType(Long), isPrimaryKey)
    End Sub

    ''' <summary>
    ''' Always Nothing, so SQLite gives the row its number.
    ''' </summary>
    Protected Friend Overrides Function calculateFieldValue(Of T)(item As T) As Object
        Return Nothing
    End Function

    Friend Overrides Function isUserDefinedPrimaryKeyComponent() As Boolean
        Return False
    End Function

    Friend Overrides Function getSqliteFieldCreationText() As String
        Return _fieldName & " INTEGER PRIMARY KEY"
    End Function
End Class
