Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class JPL

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _jpNum = String.Empty : _jpTask = String.Empty : _laborCode = String.Empty
        _vendor = String.Empty : _jlDesc1 = String.Empty : _jlDesc2 = String.Empty
        _jlDesc3 = String.Empty
    End Sub

End Class

End Namespace
