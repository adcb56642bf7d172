Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>Summary of one labour record (a labour row of type L).</summary>
<Serializable()> _
Public Class LBOInfo
    Inherits ReadOnlyBase(Of LBOInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Every text field starts as an empty string, so the placeholder built by EmptyLBOInfo returns
    ''' empty text rather than Nothing from its properties.
    ''' </summary>
    Private _laborCode As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _craft As String = String.Empty
    Private _payRate As SmartFloat
    Private _otScale As SmartFloat
    Private _vendor As String = String.Empty

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property Craft() As String
        Get
            Return _craft
        End Get
    End Property

    Public ReadOnly Property PayRate() As String
        Get
            Return _payRate.Text
        End Get
    End Property

    Public ReadOnly Property OtScale() As String
        Get
            Return _otScale.Text
        End Get
    End Property

    Public ReadOnly Property Vendor() As String
        Get
            Return _vendor
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _laborCode
        End Get
    End Property

    ''' <summary>
    ''' For a labour record the look-up value is its craft, so anything matching on IInfo.LookUp
    ''' matches on craft.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _craft
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' The labour code is the identity CSLA uses to tell these read-only objects apart.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _laborCode
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides are trimmed before the string comparison, so " L1 " matches "L1", and
        ' ContainsCode treats a result of 0 as a match. Passing Nothing throws when ToString is
        ' called.
        Return _laborCode.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>Same columns and trimming as LBO.FetchObject.</summary>
    Friend Shared Function GetLBOInfo(ByVal dr As SafeDataReader) As LBOInfo
        Dim info As New LBOInfo
        ' Only trailing spaces are cut here, so a code stored with leading spaces keeps them,
        ' although CompareTo still matches it after its own Trim.
        info._laborCode = dr.GetString("LABOR_CODE").TrimEnd
        info._descriptn = dr.GetString("DESCRIPTN").TrimEnd
        info._craft = dr.GetString("CRAFT").TrimEnd
        info._payRate.Text = dr.GetDecimal("PAY_RATE")
        info._otScale.Text = dr.GetDecimal("OT_SCALE")
        info._vendor = dr.GetString("VENDOR").TrimEnd
        Return info
    End Function

    Friend Shared Function EmptyLBOInfo(Optional ByVal pLaborCode As String = "") As LBOInfo
        ' The placeholder carries only the code, so ContainsCode can hand back an object for an
        ' unknown code instead of Nothing.
        Return New LBOInfo With {._laborCode = pLaborCode}
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Labour records (labour rows of type L) of the current business entity, cached until
''' invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class LBOInfoList
    Inherits ReadOnlyListBase(Of LBOInfoList, LBOInfo)

    ''' <summary>
    ''' The list and the business entity code it was loaded for are shared by every caller in the
    ''' process.
    ''' </summary>
    Private Shared _list As LBOInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetLBOInfoList() As LBOInfoList
        ' A reload happens on the first call, after InvalidateCache, or when the current entity
        ' code differs from the cached one. _DTB is set before the fetch because DataPortal_Fetch
        ' filters on it.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of LBOInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' _DTB keeps its value, and the Nothing list alone makes the next GetLBOInfoList reload.
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pLaborCode As String, Optional ByRef RetInfo As LBOInfo = Nothing) As Boolean
        ' This is a linear scan of the cached list, which may be reloaded first, and the first
        ' match by trimmed code wins.
        For Each info As LBOInfo In GetLBOInfoList()
            If info.CompareTo(pLaborCode) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        ' On a miss, RetInfo is still set to the placeholder for that code, and False is returned.
        RetInfo = LBOInfo.EmptyLBOInfo(pLaborCode)
        Return False
    End Function

    ''' <summary>Validation rule: an empty value passes, any other must be a known labour code.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The property named in e.PropertyName is read from the target by late binding and
        ' converted to a string.
        Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        ' Both Nothing and an empty string pass this rule, so an empty value is left for other
        ' rules to judge.
        If String.IsNullOrEmpty(value) OrElse ContainsCode(value) Then Return True
        ' The message fills the NOSUCHITEM resource with the LBO resource text and the rejected
        ' value.
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("LBO"), value)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Change events stay off and the list stays writable only while rows are added. Both are
        ' restored after the reader closes.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                ' Only rows of the cached entity with record type L are loaded, and other record
                ' types in the same table are left out.
                cm.CommandText = "SELECT * FROM velvatix_EAM_LABOR WHERE DTB=@DTB AND REC_TYPE='L'"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(LBOInfo.GetLBOInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
