Imports Csla.Data
Imports velvatix.Helper

Namespace HR

''' <summary>
''' Read-only staff requisition (velvatix_HR_REQUISITION) for lists. Identity and Code are the
''' requisition id.
''' </summary>
<Serializable()> _
Public Class HRQInfo
    Inherits Csla.ReadOnlyBase(Of HRQInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Every text field defaults to empty, so an EmptyHRQInfo carrying only an id has no Nothing
    ''' strings.
    ''' </summary>
    Private _reqId As String = String.Empty
    Private _reqNo As String = String.Empty
    ''' <summary>
    ''' Dates are held as SmartDate and exposed only as text through ReqDate and DueDate.
    ''' </summary>
    Private _reqDate As New SmartDate
    Private _dueDate As New SmartDate
    Private _wloId As String = String.Empty
    Private _qty As Integer
    Private _reqReason1 As String = String.Empty
    Private _submitBy As String = String.Empty
    Private _approvedBy As String = String.Empty

    Public ReadOnly Property ReqId() As String
        Get
            Return _reqId
        End Get
    End Property
    Public ReadOnly Property ReqNo() As String
        Get
            Return _reqNo
        End Get
    End Property
    Public ReadOnly Property ReqDate() As String
        Get
            Return _reqDate.Text
        End Get
    End Property
    Public ReadOnly Property DueDate() As String
        Get
            Return _dueDate.Text
        End Get
    End Property
    Public ReadOnly Property WloId() As String
        Get
            Return _wloId
        End Get
    End Property
    Public ReadOnly Property Qty() As Integer
        Get
            Return _qty
        End Get
    End Property
    Public ReadOnly Property ReqReason1() As String
        Get
            Return _reqReason1
        End Get
    End Property
    Public ReadOnly Property SubmitBy() As String
        Get
            Return _submitBy
        End Get
    End Property
    Public ReadOnly Property ApprovedBy() As String
        Get
            Return _approvedBy
        End Get
    End Property

    ''' <summary>
    ''' CSLA identity is the id text, the same value that Code returns.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _reqId
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides go through ToInteger, and the argument is trimmed first, so ids compare as
        ' integers rather than as text. A Nothing argument makes ToString throw.
        Return _reqId.ToInteger.CompareTo(IDObject.ToString.Trim.ToInteger)
    End Function

    ''' <summary>
    ''' The IInfo members map as follows: Code is the id, LookUp is the requisition number, and
    ''' Description is the first reason.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _reqId
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _reqNo
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _reqReason1
        End Get
    End Property

    Friend Shared Function GetHRQInfo(ByVal dr As SafeDataReader) As HRQInfo
        Return New HRQInfo(dr)
    End Function

    ''' <summary>
    ''' This is a placeholder holding only the id, with every other field at its default.
    ''' </summary>
    Friend Shared Function EmptyHRQInfo(Optional ByVal pReqId As String = "") As HRQInfo
        Return New HRQInfo With {._reqId = pReqId}
    End Function

    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as HRQ.Fetch.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' REQ_ID is an integer column stored as its text form. The other text columns have
        ' trailing spaces trimmed.
        _reqId = dr.GetInt32("REQ_ID").ToString
        _reqNo = dr.GetString("REQ_NO").TrimEnd
        ' The date columns are integers assigned through SmartDate.Text.
        _reqDate.Text = dr.GetInt32("REQ_DATE")
        _dueDate.Text = dr.GetInt32("DUE_DATE")
        _wloId = dr.GetString("WLO_ID").TrimEnd
        ' SafeDataReader returns 0 for a NULL quantity.
        _qty = dr.GetInt32("QTY")
        _reqReason1 = dr.GetString("REQ_REASON1").TrimEnd
        _submitBy = dr.GetString("SUBMIT_BY").TrimEnd
        _approvedBy = dr.GetString("APPROVED_BY").TrimEnd
    End Sub

End Class

End Namespace
