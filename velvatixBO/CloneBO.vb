Imports velvatix.Helper

' IGenPartObject.CloneBO of the reference classes that have their own CloneX.

Partial Public Class CATEGORY
    ''' <summary>
    ''' The interface call is answered by this class's own CloneCATEGORY with the same newId, and
    ''' the result comes back typed as Object, so callers going through IGenPartObject must cast it.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneCATEGORY(newId)
    End Function
End Class

Partial Public Class CATMAP
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneCATMAP(newId)
    End Function
End Class

Partial Public Class ICON
    ''' <summary>
    ''' The same delegation as CATEGORY, here to CloneICON.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneICON(newId)
    End Function
End Class

Partial Public Class LOOKUP
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneLOOKUP(newId)
    End Function
End Class
