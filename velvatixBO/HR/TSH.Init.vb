Imports velvatix.Helper.Context

Namespace HR

    Partial Public Class TSH

        ''' <summary>
        ''' The entity (table suffix) and site are taken when the line is built, as in EMP.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
            _SITE = velvatixContext.MySite
        End Sub

    End Class

End Namespace
