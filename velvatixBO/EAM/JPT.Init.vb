Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class JPT

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _jpNum = String.Empty : _jpTask = String.Empty : _toolNum = String.Empty
        _jtDesc1 = String.Empty : _jtDesc2 = String.Empty : _jtDesc3 = String.Empty
    End Sub

End Class

End Namespace
