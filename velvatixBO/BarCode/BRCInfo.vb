' Holds a read-only snapshot of one barcode row, built from a data reader row, and exposes it
' through IInfo with bar code as Code, profile as LookUp and master item as Description. Its ID
' and ordering use the same "profile:barcode" form as BRC, so the two types compare by the same
' key. Although read-only in memory, it can change the row's status directly. LockMe closes the
' row and MarkAsPrinted sets it printed with a print date, both through SQL built with the current
' context's table suffix.
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.DataAccess.DataPortalExtensions

Namespace BarCode
'''<summary>
''' A Read-only lightweight version of BRC
''' </summary>
<Serializable()> _
Public Class BRCInfo

    Inherits ReadOnlyBase(Of BRCInfo)
    Implements IComparable
    Implements Helper.IInfo
    Implements ILockable

#Region " Business Methods "
    Private _profile As String = String.Empty
    Private _barCode As String = String.Empty
    Private _masterItem As String = String.Empty
    ''' <summary>
    ''' SeqNumber is kept as an Integer here, while BRC holds it as text.
    ''' </summary>
    Private _seqNumber As Integer
    Private _issueDate As New Helper.SmartDate
    Private _createdBy As String = String.Empty
    Private _printDate As New Helper.SmartDate
    Private _updated As String = String.Empty
    Private _status As String = String.Empty

    'Accessors
    Public ReadOnly Property Profile() As String
        Get
            Return _profile
        End Get
    End Property

    Public ReadOnly Property BarCode() As String
        Get
            Return _barCode
        End Get
    End Property

    Public ReadOnly Property MasterItem() As String
        Get
            Return _masterItem
        End Get
    End Property

    Public ReadOnly Property SeqNumber() As Integer
        Get
            Return _seqNumber
        End Get
    End Property

    Public ReadOnly Property IssueDate() As String
        Get
            ' Dates are shown as yyyy-MM-dd text rather than as the stored integer.
            Return _issueDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public ReadOnly Property CreatedBy() As String
        Get
            Return _createdBy
        End Get
    End Property

    Public ReadOnly Property PrintDate() As String
        Get
            Return _printDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            Return _status
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _profile.Trim, _barCode.Trim)
    End Function

    ''' <summary>
    ''' Orders by trimmed profile, then bar code, after splitting the other object's
    ''' "profile:barcode" text with the same regex as BRC. An argument without a colon throws at
    ''' tks(1).
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim idS As String = IDObject.ToString
        Dim tks As MatchCollection = Regex.Matches(idS, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim vProfile As String = tks(0).Value.Trim
        Dim vBarCode As String = tks(1).Value.Trim

        If _profile.Trim() < vProfile Then Return -1
        If _profile.Trim() > vProfile Then Return 1

        If _barCode.Trim() < vBarCode Then Return -1
        If _barCode.Trim() > vBarCode Then Return 1

        Return 0
    End Function

    ' Should overrided default property to conduct implement of the interface Helper.IInfo
    Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
        Get
            Return _barCode
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
        Get
            Return _profile
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
        Get
            Return _masterItem
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' An instance method that only drops the shared BRCInfoList cache.
    ''' </summary>
    Public Sub InvalidateCache()
        BRCInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetBRCInfo(ByVal dr As SafeDataReader) As BRCInfo
        Return New BRCInfo(dr)
    End Function

    ''' <summary>
    ''' Builds a placeholder with only the key set; every other field keeps its empty or zero
    ''' default.
    ''' </summary>
    Friend Shared Function EmptyBRCInfo(Optional ByVal pProfile As String = "", Optional ByVal pBarCode As String = "") As BRCInfo
        Dim aRes As New BRCInfo
        With aRes
            ._profile = pProfile
            ._barCode = pBarCode
        End With
        Return aRes
    End Function

    ''' <summary>
    ''' Reads the same columns as BRC.FetchObject, trimming padded strings and converting UPDATED
    ''' from integer to text.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _profile = dr.GetString("PROFILE").TrimEnd
        _barCode = dr.GetString("BAR_CODE").TrimEnd
        _seqNumber = dr.GetInt32("SEQ_NUMBER")
        _masterItem = dr.GetString("MASTER_ITEM").TrimEnd
        _issueDate.Text = dr.GetInt32("ISSUE_DATE")
        _createdBy = dr.GetString("CREATED_BY").TrimEnd
        _status = dr.GetString("STATUS").TrimEnd
        _printDate.Text = dr.GetInt32("PRINT_DATE")
        _updated = dr.GetInt32("UPDATED")

    End Sub

    Private Sub New()
        ' prevent direct creation
    End Sub
#End Region

#Region " ILockable "

    ''' <summary>
    ''' Treats both closed and printed rows as locked, while BRC.isLocked checks only "CLOSED".
    ''' isClosed below checks closed alone.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        Return _status.MatchesRegExp("Closed|Printed", True)
    End Function
    Public Function isClosed() As Boolean
        Return _status.MatchesRegExp("Closed", True)
    End Function

    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        Return "SYSTEM"
    End Function

    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return False
    End Function

    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return SatResourceProxy.ResStr("This barcode is closed")
    End Function

    ''' <summary>
    ''' Sets the status in memory before the update, using the suffix from the context at call time.
    ''' It returns True only when RunInsertUpdate reports more than zero.
    ''' </summary>
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        Me._status = "Closed"
        Dim cSQL As String
        Dim xsqlString As New XElement("SqlText")
        xsqlString.Add("UPDATE velvatix_BARCODE")
        xsqlString.Add(velvatix.Helper.Context.velvatixContext.CurrentBECode)
        xsqlString.Add(" SET STATUS='")
        xsqlString.Add(Me._status)
        xsqlString.Add("' WHERE [PROFILE] = '")
        xsqlString.Add(Replace(Me._profile, "'", "''"))
        xsqlString.Add("' AND BAR_CODE ='")
        xsqlString.Add(Replace(Me._barCode, "'", "''"))
        xsqlString.Add("'")
        cSQL = xsqlString.Value.Trim
        Return velvatix.Helper.SQLCommander.RunInsertUpdate(cSQL, "", 0) > 0
    End Function
    ''' <summary>
    ''' The WHERE clause skips rows already Printed or Closed, so a repeated call keeps the first
    ''' print date. In memory the status becomes Printed regardless, and the update's result is not
    ''' checked.
    ''' </summary>
    Public Sub MarkAsPrinted()
        Me._status = "Printed"
        Dim cSQL As String
        Dim xsqlString As New XElement("SqlText")
        xsqlString.Add("UPDATE velvatix_BARCODE")
        xsqlString.Add(velvatix.Helper.Context.velvatixContext.CurrentBECode)
        xsqlString.Add(" SET STATUS='")
        xsqlString.Add(Me._status)
        xsqlString.Add("' , PRINT_DATE=")
        xsqlString.Add(Now.ToSunDate)
        xsqlString.Add("  WHERE [PROFILE] = '")
        xsqlString.Add(Replace(Me._profile, "'", "''"))
        xsqlString.Add("' AND BAR_CODE ='")
        xsqlString.Add(Replace(Me._barCode, "'", "''"))
        xsqlString.Add("' AND (NOT STATUS='")
        xsqlString.Add(Me._status)
        xsqlString.Add("' AND NOT STATUS='Closed' )")
        cSQL = xsqlString.Value.Trim
        velvatix.Helper.SQLCommander.RunInsertUpdate(cSQL, "", 0)
    End Sub

    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
    End Function

#End Region
End Class
End Namespace
