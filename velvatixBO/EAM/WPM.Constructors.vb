Imports Csla.Data
Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class WPM

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        ' Every string field starts empty rather than Nothing, so code that works on these values
        ' can run on a blank line.
        _woNum = String.Empty : _taskNum = String.Empty : _itemCode = String.Empty
        _descriptn = String.Empty : _location = String.Empty : _orderUnit = String.Empty
        _issueTo = String.Empty : _directReq = String.Empty : _pr = String.Empty
        _prLine = String.Empty : _vendor = String.Empty : _requestedBy = String.Empty
        _manufacturer = String.Empty : _modelNum = String.Empty : _catalogCode = String.Empty
        _vendorUnitCode = String.Empty : _vendorPackCode = String.Empty
        _wpmExtDesc1 = String.Empty : _wpmExtDesc2 = String.Empty : _wpmExtDesc3 = String.Empty
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        Me.New()
        ' A line loaded from a reader is a child, saved through its parent list and not on its
        ' own.
        MarkAsChild()
        ' Fetch runs after Me.New, so the row's values replace the empty defaults while _DTB stays
        ' from the current entity.
        Fetch(dr)
        ' Validation runs only when SuppressValidation is False.
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
