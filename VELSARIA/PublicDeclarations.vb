''' <summary>Shared declarations of the add-in's commands (the add-in imports it; none of its members is used).</summary>
Public Module PublicDeclarations
End Module
