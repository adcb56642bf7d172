' Stand-in for the Office core interop (Microsoft.Office.Core): the COM add-ins list of the host.
Namespace Microsoft.Office.Core

    Public Class COMAddIns
        Private ReadOnly _list As New List(Of COMAddIn)

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        ''' <summary>By 1-based position or by ProgId.</summary>
        Public Function Item(Index As Object) As COMAddIn
            If TypeOf Index Is String Then Return _list.First(Function(a) String.Equals(a.ProgId, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return _list(CInt(Index) - 1)
        End Function

        Friend Sub Add(addIn As COMAddIn)
            _list.RemoveAll(Function(a) a.ProgId = addIn.ProgId)
            _list.Add(addIn)
        End Sub
    End Class

    Public Class COMAddIn
        Friend Sub New(progId As String, description As String, instance As Object)
            Me.ProgId = progId
            Me.Description = description
            [Object] = instance
        End Sub

        Public ReadOnly Property ProgId As String
        Public ReadOnly Property Description As String
        ''' <summary>The connected add-in itself (its public members are the automation API).</summary>
        Public ReadOnly Property [Object] As Object
    End Class

End Namespace
