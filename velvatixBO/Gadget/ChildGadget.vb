' Serializable pair of a gadget's id and type, held in public fields.
Namespace Gadget
    <Serializable()> _
    Public Class ChildGadget
        Public GadgetId As Integer
        Public GadgetType As String
    End Class
End Namespace
