Imports Csla.Data
Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class TSK

    ''' <summary>
    ''' Every other constructor chains here, so each string field starts empty and the setters can
    ''' call Equals on it without a null check.
    ''' </summary>
    Private Sub New()
        ' The table suffix for fetch, insert and delete is fixed at construction and is not read
        ' from the context again.
        _DTB = velvatixContext.CurrentBECode
        _taskNum = String.Empty : _woNum = String.Empty : _parentWo = String.Empty
        _status = String.Empty : _descriptn = String.Empty : _equNo = String.Empty
        _location = String.Empty : _updatedBy = String.Empty : _observation = String.Empty
        _ncWo0 = String.Empty : _ncWo1 = String.Empty : _ncWo2 = String.Empty : _ncWo3 = String.Empty
        _ncWo4 = String.Empty : _ncWo5 = String.Empty : _ncWo6 = String.Empty : _ncWo7 = String.Empty
        _ncWo8 = String.Empty : _ncWo9 = String.Empty : _pointNum = String.Empty
        _ctrNo = String.Empty : _convCode = String.Empty : _vendor = String.Empty
        _woExtDesc1 = String.Empty : _woExtDesc2 = String.Empty : _woExtDesc3 = String.Empty
        _woExtDesc4 = String.Empty : _woExtDesc5 = String.Empty : _woNotes = String.Empty
        _workType = String.Empty
    End Sub

    ''' <summary>A new task of a work order, saved through its parent.</summary>
    Private Sub New(ByVal pTaskNum As String)
        Me.New()
        _taskNum = If(pTaskNum, String.Empty)
        ' As a child, the task is written through the parent work order's Insert or Update, not
        ' through its own Save.
        MarkAsChild()
    End Sub

    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        Me.New()
        MarkAsChild()
        Fetch(dr)
        ' Rules are checked only after Fetch has loaded the row, so broken rules reflect the
        ' stored values.
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
