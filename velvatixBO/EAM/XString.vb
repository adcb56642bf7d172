Namespace EAM

''' <summary>A text node: XElement.Value joins the text of its XString parts.</summary>
Public Class XString
    Inherits System.Xml.Linq.XText

    Public Sub New(ByVal value As String)
        MyBase.New(value)
    End Sub

End Class

End Namespace
