Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class Meter

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

End Class

End Namespace
