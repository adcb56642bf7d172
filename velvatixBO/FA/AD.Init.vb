Imports velvatix.Helper.Context

Namespace FA

Partial Public Class AD

    ''' <summary>An asset detail page of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _data = String.Empty : _assetCode = String.Empty : _page = String.Empty
    End Sub

End Class

End Namespace
