Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class TOOL

    ''' <summary>A tool of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _toolNo = String.Empty : _toolName = String.Empty : _toolDescriptn = String.Empty : _stocked = String.Empty : _outSide = String.Empty : _suspend = String.Empty
        _vendor = String.Empty : _ctrNo = String.Empty : _accntCode = String.Empty : _updatedBy = String.Empty : _toolExtDesc1 = String.Empty : _toolExtDesc2 = String.Empty
    End Sub

End Class

End Namespace
