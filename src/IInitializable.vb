''' <summary>
''' Declares a single parameterless Initialize step for implementing types.
''' </summary>
Friend Interface IInitializable
    Sub Initialize()
End Interface
