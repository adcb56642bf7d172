Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace RE

''' <summary>One posted line of a cash receipt (CRJ) or deposit (DPS) journal of the AR ledger.</summary>
<Serializable()> _
Public Class CJInfo
    Inherits ReadOnlyBase(Of CJInfo)

    Private _jrnalNo As Integer
    Private _jrnalLine As Integer
    Private _jrnalType As String = String.Empty
    Private _period As Integer
    ''' <summary>
    ''' TRANS_DATE is stored as an integer; GetCJInfo turns it into text for this SmartDate, and
    ''' TransDate returns that text rather than a date value.
    ''' </summary>
    Private _transDate As SmartDate
    Private _clientId As String = String.Empty
    Private _treference As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _amount As Decimal
    Private _dc As String = String.Empty

    Public ReadOnly Property JrnalNo() As Integer
        Get
            Return _jrnalNo
        End Get
    End Property

    Public ReadOnly Property JrnalLine() As Integer
        Get
            Return _jrnalLine
        End Get
    End Property

    Public ReadOnly Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
    End Property

    Public ReadOnly Property Period() As Integer
        Get
            Return _period
        End Get
    End Property

    Public ReadOnly Property TransDate() As String
        Get
            Return _transDate.Text
        End Get
    End Property

    Public ReadOnly Property ClientId() As String
        Get
            Return _clientId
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

    Public ReadOnly Property Amount() As Decimal
        Get
            Return _amount
        End Get
    End Property

    Public ReadOnly Property D_C() As String
        Get
            Return _dc
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _jrnalNo, _jrnalLine)
    End Function

    ''' <summary>
    ''' This maps the reader's current row, so the caller must already have advanced it with Read.
    ''' Codes are trimmed at both ends, but reference and description only at the end, which keeps
    ''' their leading spaces.
    ''' </summary>
    Friend Shared Function GetCJInfo(ByVal dr As SafeDataReader) As CJInfo
        Dim info As New CJInfo
        With info
            ._jrnalNo = dr.GetInt32("JRNAL_NO")
            ._jrnalLine = dr.GetInt32("JRNAL_LINE")
            ._jrnalType = dr.GetString("JRNAL_TYPE").Trim
            ._period = dr.GetInt32("PERIOD")
            ._transDate.Text = CStr(dr.GetInt32("TRANS_DATE"))
            ._clientId = dr.GetString("CLIENT_ID").Trim
            ._treference = dr.GetString("TREFERENCE").TrimEnd
            ._descriptn = dr.GetString("DESCRIPTN").TrimEnd
            ._amount = dr.GetDecimal("AMOUNT")
            ._dc = dr.GetString("D_C").Trim
        End With
        Return info
    End Function

    ''' <summary>
    ''' The private constructor means instances come only from GetCJInfo during a fetch.
    ''' </summary>
    Private Sub New()
    End Sub

End Class

''' <summary>
''' Cash receipt and deposit journal lines of the current business entity and site that are not
''' yet interfaced to the general ledger (OTHER_DP is not "Y", which LI.MarkCRJAsInterfaced sets).
''' Read afresh on each call.
''' </summary>
<Serializable()> _
Public Class CJInfoList
    Inherits ReadOnlyListBase(Of CJInfoList, CJInfo)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' No journal number is set, so every matching line of the entity and site is returned.
    ''' </summary>
    Public Shared Function GetInterfaceableCJ() As CJInfoList
        Return DataPortal.Fetch(Of CJInfoList)(New FilterCriteria)
    End Function

    Public Shared Function GetInterfaceableCJByJrnalNo(ByVal pJrnalNo As String) As CJInfoList
        ' CInt runs before the fetch, so a journal number that is not numeric throws here without
        ' touching the database.
        Return DataPortal.Fetch(Of CJInfoList)(New FilterCriteria With {._jrnalNo = CInt(pJrnalNo)})
    End Function

    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' These values are read from the context when the criteria is built on the calling side
        ''' and travel with it into DataPortal_Fetch.
        ''' </summary>
        Friend _DTB As String = velvatixContext.CurrentBECode
        Friend _SITE As String = velvatixContext.MySite
        ''' <summary>
        ''' Nothing means no journal filter; a value adds a JRNAL_NO condition.
        ''' </summary>
        Friend _jrnalNo As Integer?
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Change events are paused and the read-only flag lifted so Add can fill the list; both
        ' are restored once loading ends.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                ' The business entity code selects the table by name, so it is joined into the
                ' command text, while the journal types, site and journal number are passed as
                ' parameters.
                cm.CommandText = "SELECT * FROM velvatix_ARLDG" & criteria._DTB & _
                    " WHERE (JRNAL_TYPE=@DPS OR JRNAL_TYPE=@CRJ) AND SITE=@SITE AND (OTHER_DP IS NULL OR OTHER_DP<>'Y')"
                cm.Parameters.AddWithValue("@DPS", LA.JrnalType.DPS.ToString)
                cm.Parameters.AddWithValue("@CRJ", LA.JrnalType.CRJ.ToString)
                cm.Parameters.AddWithValue("@SITE", criteria._SITE)
                If criteria._jrnalNo.HasValue Then
                    ' This condition is appended before ORDER BY is added, because ORDER BY must
                    ' stay at the end of the statement.
                    cm.CommandText &= " AND JRNAL_NO=@JRNAL_NO"
                    cm.Parameters.AddWithValue("@JRNAL_NO", criteria._jrnalNo.Value)
                End If
                ' Sorting by journal and then line keeps each journal's lines together and in
                ' order.
                cm.CommandText &= " ORDER BY JRNAL_NO, JRNAL_LINE"
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(CJInfo.GetCJInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
