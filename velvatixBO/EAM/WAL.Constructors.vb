Imports Csla.Data
Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class WAL

    ''' <summary>
    ''' Starts every string field as empty rather than Nothing, and takes the table suffix _DTB from
    ''' velvatixContext.CurrentBECode.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _woNum = String.Empty : _taskNum = String.Empty : _transType = String.Empty
        _laborCode = String.Empty : _laborName = String.Empty : _craft = String.Empty
        _eqNum = String.Empty : _convCode = String.Empty : _enterBy = String.Empty
        _walExtDesc1 = String.Empty : _walExtDesc2 = String.Empty : _walExtDesc3 = String.Empty
        _walExtDesc4 = String.Empty : _outSide = String.Empty : _memo = String.Empty
        _accntCode = String.Empty : _vendor = String.Empty : _poNo = String.Empty
        _poLine = String.Empty : _location = String.Empty
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        ' Runs the default constructor first, so any field Fetch leaves unset keeps its empty
        ' string and the context's table suffix.
        Me.New()
        MarkAsChild()
        Fetch(dr)
        ' Rules run only when SuppressValidation is False; passing True builds the object without
        ' checking them.
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
