' Keeps a process-wide, per-company cache of read-only IR records loaded through the CSLA
' DataPortal, plus a dictionary keyed by item code for fast lookups. GetIRInfoList reloads the
' list whenever it is empty or the current company code differs from _DTB. GetIRDic builds the
' dictionary from that list, and it serves GetIRinfo, the description getters and ContainsCode.
' The shared methods that take RuleArgs act as validation rules: each reads the property named in
' the args and fills e.Description when it rejects the value. TransferOut exports a range of codes
' to an XML file.
Imports System.ComponentModel
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan
Imports velvatix.BO.DataAccess


Imports velvatix.BO.SQLBuilder

Namespace PB
<Serializable()> _
Public Class IRInfoList
    Inherits Csla.ReadOnlyListBase(Of IRInfoList, IRInfo)


    ''' <summary>
    ''' Shared cache for the company held in _DTB. It is Nothing until the first fetch and again
    ''' after InvalidateCache.
    ''' </summary>
    Private Shared _list As IRInfoList
    ''' <summary>
    ''' Built lazily by GetIRDic from _list. Add throws if two records share an ItemCode.
    ''' </summary>
    Private Shared _irDic As Dictionary(Of String, IRInfo)
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Guards the reload in GetIRInfoList.
    ''' </summary>
    Private Shared _lockObj As Object = New Object


    ''' <summary>
    ''' Keeps codes that fall between Code_From and Code_To inclusive, using string comparison. For
    ''' example, with "A100" to "A199", "A15" is included because '5' sorts after '0' and before
    ''' '9'. Each matching code loads its full IR through IR.GetBO and adds one row. The function
    ''' returns the number of exported rows.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As DataTable = New DataTable(GetType(IR).ToString)
        Dim oa As Data.ObjectAdapter = New Data.ObjectAdapter

        For Each info As IRInfo In GetIRInfoList()
            If info.ToString >= Code_From And info.ToString <= Code_To Then
                oa.Fill(dt, IR.GetBO(info.ToString))
            End If
        Next
        ' Drops the CSLA state columns. If a column is missing, the exception stops the remaining
        ' removals at that point and the export still goes ahead.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        ' Writes each value as an attribute of its row element rather than as a child element.
        For Each col As DataColumn In dt.Columns
            col.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)

        Return dt.Rows.Count
    End Function

    Private Sub New()
        ' Every fetch creates a new instance, so _DTB holds the current company before
        ' ExecuteFetch binds it to @DTB. A company switch clears the cached list first.
        If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()
        _DTB = velvatixContext.CurrentBECode
    End Sub

#Region "Public Shared Division"

    ''' <summary>
    ''' Starts with an empty info for IRCode. On a miss, ContainsCode overwrites it through ByRef
    ''' with EmptyIRInfo(""), so the caller gets an empty-coded info rather than the requested code.
    ''' </summary>
    Public Shared Function GetIRinfo(ByVal IRCode As String) As IRInfo
        Dim ri As IRInfo = IRInfo.EmptyIRInfo(IRCode)
        ContainsCode(IRCode, ri)
        Return ri
    End Function

    Public Shared Function GetDescription(ByVal IRCode As String) As String
        GetDescription = GetIRinfo(IRCode).Description
    End Function

    Public Shared Function GetDescriptn(ByVal IRCode As String) As String
        GetDescriptn = GetIRinfo(IRCode).Descriptn
    End Function

    ''' <summary>
    ''' Builds a separate, uncached list of only the items that appear in the movement table.
    ''' </summary>
    Public Shared Function GetIRWithMov() As IRInfoList
        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
            _DTB = velvatixContext.CurrentBECode
        End If

        Dim x As XElement = <Script/>
        x.Add("SELECT DISTINCT ITEM_CODE FROM SMMFMOV")
        ' The company code is appended right after the table name, so the table read is SMMFMOV
        ' followed by the code.
        x.Add(_DTB)
        x.Add(" ORDER BY ITEM_CODE")
        Dim str As String = x.Value

        Dim dtX As DataTable = SQLCommander.Extract(str, "", 0)
        ' Collects the distinct trimmed item codes, which are then used to filter the cached list.
        Dim TempDic As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        For Each rowX As DataRow In dtX.Rows
            Dim itm As String = rowX(0).ToString.Trim
            If Not TempDic.ContainsKey(itm) Then
                TempDic.Add(itm, 0)
            End If
        Next

        Dim irList As IRInfoList = New IRInfoList()
        ' Add is only allowed while IsReadOnly is False. Events are suppressed while the list is
        ' filled.
        irList.RaiseListChangedEvents = False
        irList.IsReadOnly = False
        For Each info As IRInfo In GetIRInfoList()
            If TempDic.ContainsKey(info.ItemCode) Then
                irList.Add(info)
            End If
        Next
        irList.IsReadOnly = True
        irList.RaiseListChangedEvents = True
        Return irList
    End Function

    'Return list of IRs
    Public Shared Function GetIRInfoList() As IRInfoList
        ' Reloads when nothing is cached or the company has changed since the last load.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                ' Clears the dictionary so that GetIRDic rebuilds it from the new list.
                _irDic = Nothing
                _list = DataPortal.Fetch(Of IRInfoList)( _
                    New FilterCriteria(String.Empty))
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Function GetIRInfoListByQD(ByVal _qd As velvatix.BO.SQLBuilder.QD) As IRInfoList
        If _qd Is Nothing Then
            Return GetIRInfoList()
        End If
        Dim script As String = _qd.BuildSQL("", "")

        Return DataPortal.Fetch(Of IRInfoList)( _
            New FilterCriteria(script))
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
        _irDic = Nothing
        ' Also clears the ASTInfoList cache, so both caches are reset together.
        PI.ASTInfoList.InvalidateCache()
    End Sub

    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As IRInfo = Nothing) _
        As Boolean

        ' Trims the code before lookup. The caller's variable is not changed because Code is
        ' ByVal.
        Code = Code.Trim
        If GetIRDic.ContainsKey(Code) Then
            RetInfo = GetIRDic.Item(Code)
            Return True
        End If
        RetInfo = IRInfo.EmptyIRInfo("")
        Return False
    End Function

    ''' <summary>
    ''' Validation-rule overload: reads the property through late-bound CallByName and reports
    ''' unknown codes with the localized NOSUCHITEM message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim TestValue As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        Dim Code As String = TestValue
        If ContainsCode(Code) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("IR"), TestValue)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Accepts any status except 1 (closed) and 2 (suspended). Status 2 passes only when the user
    ''' holds the "&lt;IR type name&gt;.OverrideSuspended" permission.
    ''' </summary>
    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim TestValue As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        Dim info As IRInfo = Nothing

        If ContainsCode(TestValue, info) Then
            Select Case info.Status
                Case 1
                    e.Description = String.Format(SatResourceProxy.ResStr("CLOSED"), SatResourceProxy.ResStr("IR"), info.ItemCode)
                    Return False
                Case 2
                    If Permission.isPermited(String.Format("{0}.{1}", GetType(IR).ToString, "OverrideSuspended")) Then Return True
                    e.Description = String.Format(SatResourceProxy.ResStr("SUSPENDED"), SatResourceProxy.ResStr("IR"), info.ItemCode)
                    Return False
                Case Else
                    Return True
            End Select
        End If
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("IR"), TestValue)
        Return False
    End Function

    ''' <summary>
    ''' An empty or Nothing value passes. Any other value must exist, exactly as in the ContainsCode
    ''' rule.
    ''' </summary>
    Public Shared Function OptionalCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim TestValue As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(TestValue) Then
            Return True
        End If
        Return ContainsCode(Target, e)
    End Function

#End Region

#Region "Pre VELVATIX Division"
    ''' <summary>
    ''' Calls GetIRInfoList first, so a company change reloads the list before the dictionary is
    ''' rebuilt. Keys are ItemCode as loaded, while lookups trim their input.
    ''' </summary>
    Private Shared Function GetIRDic() As Dictionary(Of String, IRInfo)
        If _irDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            Dim irList As IRInfoList = GetIRInfoList()
            _irDic = New Dictionary(Of String, IRInfo)
            For Each c As IRInfo In irList
                _irDic.Add(c.ItemCode, c)
            Next
        End If
        Return _irDic
    End Function

#End Region

#Region "Data Access"

#Region "Criteria"
    ''' <summary>
    ''' An empty _sqlText selects the default company query in ExecuteFetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Friend _sqlText As String = String.Empty

        Public Sub New(ByVal pSqlText As String)
            _sqlText = pSqlText
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Unlocks the list so Add works during the fetch, then restores read-only mode afterwards.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)

            cn.Open()
            Me.ExecuteFetch(cn, criteria)
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

    Private Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As FilterCriteria)
        Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
            cmd.CommandType = CommandType.Text
            If String.IsNullOrEmpty(criteria._sqlText) Then
                ' Reads the company's items and left-joins a long description. That description
                ' comes from SSRFMSC rows with table tag ITD and a '1' at position 43 of
                ' KEY_FIELDS, using the first 15 characters of KEY_FIELDS as the item code.
                cmd.CommandText = <Script>SELECT IR.*, LD.LONG_DESCRIPTN FROM SSRFITM IR
LEFT OUTER JOIN 
(SELECT substring(KEY_FIELDS,1,15) as ITEM_CODE,max(substring(SUN_DATA,1,180)) as LONG_DESCRIPTN FROM SSRFMSC
WHERE SUN_DB=@DTB AND SUN_TB = 'ITD'  AND substring(KEY_FIELDS,43,1)='1' GROUP BY substring(KEY_FIELDS,1,15)) LD ON IR.ITEM_CODE=LD.ITEM_CODE
WHERE SUN_DB = @DTB ORDER BY IR.ITEM_CODE</Script>.Value
                cmd.Parameters.AddWithValue("@DTB", _DTB)
            Else
                cmd.CommandText = criteria._sqlText
            End If
            ' Each row becomes an IRInfo through its factory method, with nulls handled by
            ' SafeDataReader.
            Using dr As New Data.SafeDataReader(cmd.ExecuteReader)
                Do While dr.Read
                    Me.Add(IRInfo.GetIRInfo(dr))
                Loop
            End Using
        End Using
    End Sub
#End Region

End Class

End Namespace
