Namespace WF
    Partial Public Class WFI
        ''' <summary>
        ''' Meets IGenPartObject.CloneBO by passing newId to CloneWFI and returning its result as
        ''' Object.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneWFI(newId)
        End Function
    End Class
End Namespace
