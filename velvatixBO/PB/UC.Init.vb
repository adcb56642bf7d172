Imports velvatix.Helper.Context

Namespace PB

Partial Public Class UC

    ''' <summary>A unit conversion of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _convertFrom = String.Empty : _convertTo = String.Empty : _convertOperator = String.Empty : _data = String.Empty
    End Sub

End Class

End Namespace
