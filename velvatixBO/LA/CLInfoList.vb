Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace LA
''' <summary>A client or supplier (one SSRFADB row), cached by CLInfoList.</summary>
<Serializable()> _
Public Class CLInfo
    Inherits ReadOnlyBase(Of CLInfo)
    Implements IInfo

    Private _adbCode As String = String.Empty
    Private _lookup As String = String.Empty
    Private _address1 As String = String.Empty
    Private _accntCode As String = String.Empty
    Private _paymentTerms As String = String.Empty
    ''' <summary>
    ''' In VB this declares eleven slots, 0 to 9, which match the ANAL_C0 to ANAL_C9 columns.
    ''' </summary>
    Private _anal(9) As String

    Public ReadOnly Property AdbCode() As String
        Get
            Return _adbCode
        End Get
    End Property
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _adbCode
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            ' Each read passes the first address line through StrUtilities.VNI2UniCode, while
            ' Address1 returns the stored text unchanged.
            Return StrUtilities.VNI2UniCode(_address1)
        End Get
    End Property
    Public ReadOnly Property Address1() As String
        Get
            Return _address1
        End Get
    End Property
    Public ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property
    ''' <summary>Days of credit, packed in ANAL_C9 by the CL schema; 0 when not numeric.</summary>
    Public ReadOnly Property PaymentTerms() As Decimal
        Get
            Dim d As Decimal
            ' A parse failure leaves d at 0, so "" and "abc" both give 0. Because the culture is
            ' invariant and the style is Number, "1,234.5" gives 1234.5 and "30" gives 30.
            Decimal.TryParse(_paymentTerms, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d)
            Return d
        End Get
    End Property
    Public ReadOnly Property AnalC0() As String
        Get
            Return _anal(0)
        End Get
    End Property
    Public ReadOnly Property AnalC1() As String
        Get
            Return _anal(1)
        End Get
    End Property
    Public ReadOnly Property AnalC2() As String
        Get
            Return _anal(2)
        End Get
    End Property
    Public ReadOnly Property AnalC3() As String
        Get
            Return _anal(3)
        End Get
    End Property
    Public ReadOnly Property AnalC4() As String
        Get
            Return _anal(4)
        End Get
    End Property
    Public ReadOnly Property AnalC5() As String
        Get
            Return _anal(5)
        End Get
    End Property
    Public ReadOnly Property AnalC6() As String
        Get
            Return _anal(6)
        End Get
    End Property
    Public ReadOnly Property AnalC7() As String
        Get
            Return _anal(7)
        End Get
    End Property
    Public ReadOnly Property AnalC8() As String
        Get
            Return _anal(8)
        End Get
    End Property
    Public ReadOnly Property AnalC9() As String
        Get
            Return _anal(9)
        End Get
    End Property

    ''' <summary>The address (NA) record of the same code.</summary>
    Public Function AdbCodeInfo() As NAInfo
        ' The address list is searched again on every call, and this object keeps no result.
        Return NAInfoList.GetNAInfo(_adbCode)
    End Function

    Protected Overrides Function GetIdValue() As Object
        ' The trimmed code is this object's identity for CSLA.
        Return _adbCode
    End Function

    Friend Shared Function EmptyCLInfo(ByVal code As String) As CLInfo
        Dim info As New CLInfo
        ' A null code becomes an empty string. All other fields keep the empty values set by the
        ' private constructor.
        info._adbCode = If(code, String.Empty)
        Return info
    End Function

    Friend Shared Function GetCLInfo(ByVal dr As SafeDataReader) As CLInfo
        Dim info As New CLInfo
        ' Each column is trimmed. SafeDataReader returns an empty string for a database null, so
        ' no field ends up as Nothing.
        info._adbCode = dr.GetString("ADB_CODE").Trim
        info._lookup = dr.GetString("LOOKUP").Trim
        info._address1 = dr.GetString("ADDRESS_1").Trim
        info._accntCode = dr.GetString("ACCNT_CODE").Trim
        For i As Integer = 0 To 9
            ' The column name is built from the index, so i = 3 reads ANAL_C3.
            info._anal(i) = dr.GetString("ANAL_C" & i).Trim
        Next
        ' This must run after the loop because it reads _anal(9). The payment terms are a piece of
        ' ANAL_C9 that is cut out according to CL's schema.
        info._paymentTerms = ClassSchema(Of CL).GetSubData("_paymentTerms", info._anal(9)).Trim
        Return info
    End Function

    Private Sub New()
        ' Filling the array here means an EmptyCLInfo returns "" from AnalC0 to AnalC9, not
        ' Nothing.
        For i As Integer = 0 To 9
            _anal(i) = String.Empty
        Next
    End Sub
End Class

''' <summary>Clients and suppliers (SSRFADB) of the current business entity, cached until the
''' entity changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class CLInfoList
    Inherits ReadOnlyListBase(Of CLInfoList, CLInfo)

    ''' <summary>
    ''' Only one list is cached, for one entity, so switching from entity A to B and back to A
    ''' fetches the list all three times.
    ''' </summary>
    Private Shared _list As CLInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetCLInfoList() As CLInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' _DTB must be set before the fetch, because DataPortal_Fetch uses it as the
                ' SUN_DB query parameter.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of CLInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Only the list is cleared and _DTB is kept, so the next GetCLInfoList call refetches for
        ' the current entity.
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As CLInfo = Nothing) As Boolean
        ' A null code becomes "". Surrounding spaces are removed so the code matches the trimmed
        ' AdbCode values.
        Code = If(Code, String.Empty).Trim
        ' The search is linear and case-sensitive, and it returns the first match in ADB_CODE
        ' order.
        RetInfo = GetCLInfoList.FirstOrDefault(Function(i) i.AdbCode = Code)
        If RetInfo IsNot Nothing Then Return True
        ' A miss still gives the caller a non-null object that carries the code it searched for.
        RetInfo = CLInfo.EmptyCLInfo(Code)
        Return False
    End Function

    ''' <summary>Rule: an empty code passes, a given one must exist.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        ' The validated property is read by name through late binding, so the target must expose a
        ' readable property named e.PropertyName.
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        ' A null or empty value passes, so this rule checks only that a code which was given
        ' exists.
        If String.IsNullOrEmpty(code) OrElse ContainsCode(code) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CL"), code)
        Return False
    End Function

    ''' <summary>The client or supplier, or an empty one carrying the code.</summary>
    Public Shared Function GetCLInfo(ByVal Code As String) As CLInfo
        Dim info As CLInfo = Nothing
        ' The result is never Nothing, because ContainsCode always fills info.
        ContainsCode(Code, info)
        Return info
    End Function

    Public Shared Function GetDescription(ByVal Code As String) As String
        ' An unknown code gives the description of an empty CLInfo, not an exception.
        Return GetCLInfo(Code).Description
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' The list stays writable only while it is being filled, with change events off until the
        ' end.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandText = "SELECT * FROM SSRFADB WHERE SUN_DB=@SUN_DB ORDER BY ADB_CODE"
                ' The query filters on the entity captured in _DTB, not on the context read again.
                cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(CLInfo.GetCLInfo(dr))
                    End While
                End Using
            End Using
        End Using
        ' The list is read-only again once loaded, so callers cannot change the cached copy.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace
