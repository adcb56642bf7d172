Imports Csla.Data
Imports velvatix.Helper

Namespace RE

''' <summary>
''' One held (rough) AR journal as HPInfoList groups it: journal number, type, reference, period,
''' line count, totals and the lock it is held under. Its id is the journal number.
''' </summary>
<Serializable()> _
Public Class HPInfo
    Inherits ReadOnlyBase(Of HPInfo)

    Private _jrnalNo As Integer
    Private _jrnalType As String = String.Empty
    Private _jrnalSrce As String = String.Empty
    Private _treference As String = String.Empty
    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' _period is stored as a SmartPeriod built from the PERIOD column, and the Period property
    ''' returns only its Text.
    ''' </summary>
    Private _period As SmartPeriod
    ''' <summary>
    ''' GetHPInfo fills this field through its Text setter from the integer POSTING_DATE column, so
    ''' it is never set from a date value directly.
    ''' </summary>
    Private _postingDate As SmartDate
    Private _lines As Integer
    Private _debit As Decimal
    Private _credit As Decimal
    Private _inUseFlag As String = String.Empty
    Private _holdOpId As String = String.Empty

    Public ReadOnly Property JrnalNo() As Integer
        Get
            Return _jrnalNo
        End Get
    End Property

    Public ReadOnly Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
    End Property

    Public ReadOnly Property JrnalSrce() As String
        Get
            Return _jrnalSrce
        End Get
    End Property

    Public ReadOnly Property Treference() As String
        Get
            Return _treference
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' The period reaches callers as text, not as a SmartPeriod.
    ''' </summary>
    Public ReadOnly Property Period() As String
        Get
            Return _period.Text
        End Get
    End Property

    Public ReadOnly Property PostingDate() As String
        Get
            Return _postingDate.Text
        End Get
    End Property

    Public ReadOnly Property Lines() As Integer
        Get
            Return _lines
        End Get
    End Property

    Public ReadOnly Property Debit() As Decimal
        Get
            Return _debit
        End Get
    End Property

    Public ReadOnly Property Credit() As Decimal
        Get
            Return _credit
        End Get
    End Property

    Public ReadOnly Property InUseFlag() As String
        Get
            Return _inUseFlag
        End Get
    End Property

    Public ReadOnly Property HoldOpId() As String
        Get
            Return _holdOpId
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        ' HPInfoList groups ledger lines by period, lock flag and holder as well as journal
        ' number, so two items in one list can return the same id.
        Return _jrnalNo
    End Function

    ''' <summary>
    ''' The reader must carry all twelve columns under these exact names, which are the column names
    ''' and aliases of HPInfoList's fetch queries.
    ''' </summary>
    Friend Shared Function GetHPInfo(ByVal dr As SafeDataReader) As HPInfo
        Dim info As New HPInfo
        With info
            ._jrnalNo = dr.GetInt32("JRNAL_NO")
            ' Codes are trimmed on both sides, but the reference and description below keep any
            ' leading spaces and lose only trailing ones.
            ._jrnalType = dr.GetString("JRNAL_TYPE").Trim
            ._jrnalSrce = dr.GetString("JRNAL_SRCE").Trim
            ._treference = dr.GetString("TREFERENCE").TrimEnd
            ._descriptn = dr.GetString("DESCRIPTN").TrimEnd
            ' PERIOD is read as an integer and turned into a string, and SmartPeriod parses that
            ' string.
            ._period = New SmartPeriod(CStr(dr.GetInt32("PERIOD")))
            ' The integer is converted to a string implicitly when it is assigned to Text.
            ._postingDate.Text = dr.GetInt32("POSTING_DATE")
            ._lines = dr.GetInt32("LINES")
            ._debit = dr.GetDecimal("DEBIT")
            ._credit = dr.GetDecimal("CREDIT")
            ' The lock flag and the holder's id are trimmed, so a blank holder reads as an empty
            ' string.
            ._inUseFlag = dr.GetString("IN_USE_FLAG").Trim
            ._holdOpId = dr.GetString("HOLD_OP_ID").Trim
        End With
        Return info
    End Function

    ''' <summary>
    ''' The constructor is private, so GetHPInfo is the only way to build an instance.
    ''' </summary>
    Private Sub New()
    End Sub

End Class

End Namespace
