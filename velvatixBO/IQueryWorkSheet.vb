''' <summary>
''' Sets out what implementing classes must provide: a posting call that returns an untyped Object
''' and whose flag defaults to False, several text queries, an unlock action, and a command list
''' with lookup by shortcut string.
''' </summary>
Public Interface IQueryWorkSheet
    Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object
    Function IsolatedFileName() As String
    Sub UnlockAll()
    Function ExtendedDescriptn() As String
    Function IconName() As String
    Function myFullName() As String
    Function myCommands() As String()
    Function CommandOf(shortcut As String) As String
End Interface
