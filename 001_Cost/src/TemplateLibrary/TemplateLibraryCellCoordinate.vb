' A mutable row and column pair, visible only inside this assembly.
Namespace TemplateLibrary
Friend Structure TemplateLibraryCellCoordinate
    Public Row As Integer
    Public Col As Integer
End Structure
End Namespace
