Imports velvatix.Helper.Context

Namespace FA

Partial Public Class AA

    ''' <summary>An asset analysis split of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _assetCode = String.Empty : _assetSubCode = String.Empty : _lookup = String.Empty : _updated = String.Empty : _descriptn = String.Empty : _analT0 = String.Empty
        _analT1 = String.Empty : _analT2 = String.Empty : _analT3 = String.Empty : _analT4 = String.Empty : _analT5 = String.Empty : _analT6 = String.Empty
        _analT7 = String.Empty : _analT8 = String.Empty : _analT9 = String.Empty : _data = String.Empty
    End Sub

End Class

End Namespace
