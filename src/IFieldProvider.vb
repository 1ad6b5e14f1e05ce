''' <summary>
''' Declares a single function that returns an IFieldBlueprint.
''' </summary>
Friend Interface IFieldProvider
    Function GetFieldBlueprint() As IFieldBlueprint
End Interface
