Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace LA
''' <summary>A contact (one velvatix_CONTACT row), cached by CNTInfoList.</summary>
<Serializable()> _
Public Class CNTInfo
    Inherits ReadOnlyBase(Of CNTInfo)
    Implements IInfo

    Private _contactId As String = String.Empty
    Private _displayName As String = String.Empty
    Private _contactType As String = String.Empty
    Private _email As String = String.Empty

    Public ReadOnly Property ContactId() As String
        Get
            Return _contactId
        End Get
    End Property
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _contactId
        End Get
    End Property
    ''' <summary>
    ''' For the IInfo contract, Description is the display name and LookUp is the contact type.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _displayName
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _contactType
        End Get
    End Property
    Public ReadOnly Property Email() As String
        Get
            Return _email
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _contactId
    End Function

    Friend Shared Function GetCNTInfo(ByVal dr As SafeDataReader) As CNTInfo
        Dim info As New CNTInfo
        ' Each column is trimmed, so ContainsCode compares trimmed ids on both sides.
        info._contactId = dr.GetString("CONTACT_ID").Trim
        info._displayName = dr.GetString("DISPLAY_NAME").Trim
        info._contactType = dr.GetString("CONTACT_TYPE").Trim
        info._email = dr.GetString("EMAIL").Trim
        Return info
    End Function

    Private Sub New()
    End Sub
End Class

''' <summary>Contacts of the current business entity, cached until the entity changes or
''' InvalidateCache is called.</summary>
<Serializable()> _
Public Class CNTInfoList
    Inherits ReadOnlyListBase(Of CNTInfoList, CNTInfo)

    Private Shared _list As CNTInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetCNTInfoList() As CNTInfoList
        ' The list is fetched again when it is empty or was loaded for another entity. Only one
        ' entity's contacts are held at a time.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' _DTB must be set before the fetch, because DataPortal_Fetch sends it as the @DTB
                ' parameter.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of CNTInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Only the list is cleared, so the next GetCNTInfoList call reloads it for the current
        ' entity.
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal Code As String, ByRef RetInfo As CNTInfo) As Boolean
        Code = If(Code, String.Empty).Trim
        ' A null id becomes "". The match is exact and case-sensitive on the trimmed ContactId,
        ' and the first match in CONTACT_ID order is returned.
        RetInfo = GetCNTInfoList.FirstOrDefault(Function(i) i.ContactId = Code)
        Return RetInfo IsNot Nothing
    End Function

    ''' <summary>Rule: an empty id passes, a given one must exist.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        ' Nothing is passed for the ByRef argument because only the found or not-found result is
        ' needed. A null or empty id passes the rule.
        If String.IsNullOrEmpty(code) OrElse ContainsCode(code, Nothing) Then Return True
        ' On failure the rule message names the contact resource and the id that was not found.
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CNT"), code)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                ' Rows are filtered on the DTB column and sorted by CONTACT_ID, which decides
                ' which duplicate id ContainsCode returns.
                cm.CommandText = "SELECT * FROM velvatix_CONTACT WHERE DTB=@DTB ORDER BY CONTACT_ID"
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(CNTInfo.GetCNTInfo(dr))
                    End While
                End Using
            End Using
        End Using
        ' The list is marked read-only again and events resume once all rows are added.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace
