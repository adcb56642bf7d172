''' <summary>
''' A data holder for lookup edit settings; its strings start empty, not Nothing, and IsMultivalue
''' starts False.
''' </summary>
Public Class LookupEditInfo
    Public Property Id As String = String.Empty
    Public Property LookupCode As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property RegexPattern As String = String.Empty
    Public Property IsMultivalue As Boolean = False
    Public Property PresetValue As String = String.Empty
End Class
