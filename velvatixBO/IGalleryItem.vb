''' <summary>
''' Implementers expose a read-only id through a method, plus settable group id, description and
''' caption strings.
''' </summary>
Public Interface IGalleryItem
    Function GetItemId() As String
    Property GroupId() As String
    Property Description() As String
    Property Caption() As String
End Interface
