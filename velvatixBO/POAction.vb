''' <summary>
''' Holds string constants that name actions, so callers can pass and compare action names through
''' shared members instead of retyping literal text.
''' </summary>
Public Class POAction

    Public Const _IssuePO = "IssuePO"
    Public Const _ViewLines = "ViewLines"
    Public Const _CreateGRN = "CreateGRN"
    Public Const _CloseTrans = "CloseTrans"
    Public Const _CreateINV = "CreateINV"
    ''' <summary>
    ''' The value is spelled out as ReviseStockQty, unlike the shortened member name, so any code
    ''' matching the literal text must use the full spelling.
    ''' </summary>
    Public Const _ReviseStkQty = "ReviseStockQty"

    Public Const _Receive = "Receive"
    Public Const _Approve = "Approve"
    Public Const _Match = "Match"


    Public Const _Reject = "Reject"
    Public Const _Release = "Release"
    Public Const _CancelLine = "CancelLine"
    Public Const _Undeliver = "Undeliver"
    Public Const _ResetStatus = "ResetStatus"
    Public Const _NewRevision = "NewRevision"
End Class
