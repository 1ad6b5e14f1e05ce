''' <summary>
''' Declares three members for a field blueprint: IsPrimaryKey, GetFieldValue and ResetState.
''' </summary>
Friend Interface IFieldBlueprint
    Function IsPrimaryKey() As Boolean
    Function GetFieldValue() As Object
    Sub ResetState()
End Interface
