Imports velvatix.Helper

' The part-object members these classes declare, tied to the interface they implement.
Namespace PB
Partial Public Class IR
    ''' <summary>
    ''' These members only forward to IR's own methods and return their results unchanged. Because
    ''' they are Private, callers reach them only through IGenPartObject.
    ''' </summary>
    Private Function IGen_myCommands() As String() Implements IGenPartObject.myCommands
        Return myCommands()
    End Function
    Private Function IGen_myFullName() As String Implements IGenPartObject.myFullName
        Return myFullName()
    End Function
    Private Function IGen_myName() As String Implements IGenPartObject.myName
        Return myName()
    End Function
    Private Function IGen_myQueryList() As IList Implements IGenPartObject.myQueryList
        Return myQueryList()
    End Function
End Class

Partial Public Class CD
    ''' <summary>
    ''' newId is passed straight to CD's CloneBO, and its result is returned as Object.
    ''' </summary>
    Private Function IGen_CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneBO(newId)
    End Function
End Class
End Namespace
