' Loads employee records for the current business entity by joining the employee and extension
' tables, and caches the full list and a code-keyed dictionary in shared fields. Both caches are
' tied to the entity code in _DTB, and the next access after velvatixContext.CurrentBECode changes
' reloads them. Public list methods return fresh copies that hold only the rows DAG.CanAccess
' allows. The lookup and validation-rule methods work through the dictionary. Callers can also
' export a range of employees to XML or shred the list into a report table, and the
' IQueryWorkSheet members describe the list to a worksheet host.
Imports Csla
Imports System.Linq
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml.Linq
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan

Namespace HR
    <Serializable()> _
    Public Class EMPInfoList
        Inherits ReadOnlyListBase(Of EMPInfoList, EMPInfo)
        Implements IQueryWorkSheet
#Region " Shared Factory Methods "
        ''' <summary>
        ''' Holds every row for the entity in _DTB, with no access filtering; Nothing means the next
        ''' GetEMPInfoListFull call reloads it.
        ''' </summary>
        Private Shared _list As EMPInfoList
        ''' <summary>
        ''' Rebuilt from _list by GetEMPLDic and keyed by employee Code; GetEMPInfoListFull clears
        ''' it on reload so it never outlives its source list.
        ''' </summary>
        Private Shared _emplDic As Dictionary(Of String, EMPInfo)
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object
        ''' <summary>
        ''' Walks the access-filtered list, so hidden employees are never exported. Codes are
        ''' compared as strings, so a From of "A100" and a To of "A200" also take in "A1999". Each
        ''' match is loaded as a full EMP and appended by the ObjectAdapter. Returns the number of
        ''' rows written.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dt As DataTable = New DataTable(GetType(EMP).ToString)
            Dim adp As New Data.ObjectAdapter
            For Each empl As EMPInfo In GetEMPInfoList()
                If empl.Code >= Code_From AndAlso empl.Code <= Code_To Then adp.Fill(dt, EMP.GetBO(empl.ToString))
            Next
            ' These removals share one Try, so if a column is absent, that column and every
            ' removal after it are skipped silently.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try
            ' Attribute mapping writes each field as an attribute of its row element instead of a
            ' child element.
            For Each col As DataColumn In dt.Columns
                col.ColumnMapping = MappingType.Attribute
            Next
            dt.WriteXml(FileName)
            Return dt.Rows.Count
        End Function
        ''' <summary>
        ''' Clears the cache first so the report reflects current data, then returns a list holding
        ''' a single table shredded from the access-filtered employees.
        ''' </summary>
        Public Shared Function GetMyReportDataset() As System.Collections.Generic.List(Of System.Data.DataTable)
            InvalidateCache()
            Dim parentdata As List(Of EMPInfo) = GetEMPInfoList.ToList()
            Dim shredder As New ObjectShredder(Of EMPInfo)
            Dim ParentTable As DataTable = shredder.Shred(parentdata, Nothing, LoadOption.OverwriteChanges)
            ' This local shadows the shared _list cache and does not touch it.
            Dim _list As New List(Of DataTable)
            _list.Add(ParentTable)
            Return _list
        End Function
        Private Sub New()
            ' Each new instance overwrites the shared _DTB, so any comparison of _DTB with the
            ' current code must happen before a list is constructed.
            _DTB = velvatixContext.CurrentBECode
        End Sub
        Public Shared Function GetEMPInfo(ByVal pEmpCode As String) As EMPInfo
            Dim RetInfo As EMPInfo = EMPInfo.EmptyEMPInfo("")
            ' ContainsCode can set RetInfo to a record the user may not access while still
            ' returning False, so the empty info is reassigned here.
            If Not ContainsCode(pEmpCode, RetInfo) Then RetInfo = EMPInfo.EmptyEMPInfo("")
            Return RetInfo
        End Function
        ''' <summary>
        ''' Reads the dictionary directly, so it returns descriptions without any DAG access check.
        ''' </summary>
        Public Shared Function GetDescription(ByVal pEmpCode As String) As String
            If GetEMPLDic().ContainsKey(pEmpCode) Then
                Return GetEMPLDic()(pEmpCode).Description
            Else
                Return String.Empty
            End If
        End Function
        Public Function Add_E_Code_Descriptions() As EMPInfoList
            ' The step is skipped when the size limit is zero or negative, or when the list is
            ' larger than the limit. For example, with a limit of 500, a 600-row list is returned
            ' unchanged.
            If velvatix.Helper.spcExtensions.InfoListSize <= 0 OrElse Me.Count > velvatix.Helper.spcExtensions.InfoListSize Then Return Me
            Dim dic0 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE0")
            Dim dic1 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE1")
            Dim dic2 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE2")
            Dim dic3 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE3")
            Dim dic4 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE4")
            Dim dic5 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE5")
            Dim dic6 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE6")
            Dim dic7 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE7")
            Dim dic8 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE8")
            Dim dic9 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalE9")
            ' Each of the ten analysis codes gets its description only when its lookup dictionary
            ' has that code; otherwise the existing description field is left as it was.
            For Each empl As EMPInfo In Me
                If dic0.ContainsKey(empl.AnalE0) Then empl._analDescE0 = dic0(empl.AnalE0)
                If dic1.ContainsKey(empl.AnalE1) Then empl._analDescE1 = dic1(empl.AnalE1)
                If dic2.ContainsKey(empl.AnalE2) Then empl._analDescE2 = dic2(empl.AnalE2)
                If dic3.ContainsKey(empl.AnalE3) Then empl._analDescE3 = dic3(empl.AnalE3)
                If dic4.ContainsKey(empl.AnalE4) Then empl._analDescE4 = dic4(empl.AnalE4)
                If dic5.ContainsKey(empl.AnalE5) Then empl._analDescE5 = dic5(empl.AnalE5)
                If dic6.ContainsKey(empl.AnalE6) Then empl._analDescE6 = dic6(empl.AnalE6)
                If dic7.ContainsKey(empl.AnalE7) Then empl._analDescE7 = dic7(empl.AnalE7)
                If dic8.ContainsKey(empl.AnalE8) Then empl._analDescE8 = dic8(empl.AnalE8)
                If dic9.ContainsKey(empl.AnalE9) Then empl._analDescE9 = dic9(empl.AnalE9)
            Next
            Return Me
        End Function
        ''' <summary>
        ''' Builds a new list on each call from the cached full list. IsReadOnly is lifted only for
        ''' the copy loop and list-changed events are muted during it.
        ''' </summary>
        Public Shared Function GetEMPInfoList() As EMPInfoList
            Dim fullList As EMPInfoList = GetEMPInfoListFull()
            Dim myList As New EMPInfoList
            myList.RaiseListChangedEvents = False
            myList.IsReadOnly = False
            For Each empl As EMPInfo In fullList
                If DAG.CanAccess(empl.DataAccessGroup) Then myList.Add(empl)
            Next
            myList.RaiseListChangedEvents = True
            myList.IsReadOnly = True
            Return myList
        End Function
        Private Shared Function GetEMPInfoListFull() As EMPInfoList
            ' Reloads when nothing is cached or the entity changed. The lock surrounds the reset
            ' and fetch so that _DTB, the dictionary and the list are replaced together.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    _DTB = velvatixContext.CurrentBECode
                    _emplDic = Nothing
                    _list = DataPortal.Fetch(Of EMPInfoList)(New FilterCriteria())
                End SyncLock
            End If
            Return _list
        End Function
        Public Shared Function GetEMPInfoListByQD(ByVal _qd As velvatix.BO.SQLBuilder.QD) As EMPInfoList
            ' The check runs before EmptyEMPInfoList's constructor updates _DTB, which is why its
            ' order matters.
            If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()
            Dim empl_list As EMPInfoList = EmptyEMPInfoList()
            If _qd Is Nothing Then Return empl_list
            Dim crit As New FilterCriteria()
            crit._sqlText = _qd.BuildSQL("", "")
            Dim fullList As EMPInfoList = DataPortal.Fetch(Of EMPInfoList)(crit)
            empl_list.RaiseListChangedEvents = False
            empl_list.IsReadOnly = False
            For Each empl As EMPInfo In fullList
                If DAG.CanAccess(empl.DataAccessGroup) Then empl_list.Add(empl)
            Next
            empl_list.RaiseListChangedEvents = True
            empl_list.IsReadOnly = True
            Return empl_list
        End Function
        Public Shared Function EmptyEMPInfoList() As EMPInfoList
            ' The check precedes New, whose constructor then records the current entity code in
            ' _DTB.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()
            Return New EMPInfoList
        End Function
        ''' <summary>
        ''' Leaves _DTB unchanged; the next cache access reloads because _list is Nothing.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _emplDic = Nothing
        End Sub
        ''' <summary>
        ''' Returns True only when the code exists and the user's access group allows it. RetInfo
        ''' receives the found record even when access is denied, and the empty info when the code
        ''' is missing.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pEmpCode As String, Optional ByRef RetInfo As EMPInfo = Nothing) As Boolean
            If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()
            RetInfo = EMPInfo.EmptyEMPInfo("")
            If GetEMPLDic().ContainsKey(pEmpCode) Then
                RetInfo = GetEMPLDic()(pEmpCode)
                If DAG.CanAccess(RetInfo.DataAccessGroup) Then Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Validation-rule form that reads the property named in the rule arguments. An empty code
        ''' passes, and a code hidden by access rules fails with the same "no such item" message as
        ''' a missing one.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim empCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            If String.IsNullOrEmpty(empCode) Then Return True
            If ContainsCode(empCode) Then Return True
            e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOSUCHITEM"), velvatix.Helper.SatResourceProxy.ResStr("EMPL"), empCode)
            Return False
        End Function
        ''' <summary>
        ''' Closed employees always fail. Suspended ones pass only with the OverrideSuspended
        ''' permission on the EMP type, and every other status passes.
        ''' </summary>
        Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim empCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            If String.IsNullOrEmpty(empCode) Then Return True
            Dim RetInfo As EMPInfo = Nothing
            If ContainsCode(empCode, RetInfo) Then
                Select Case RetInfo.Status
                    Case HRStatus.Closed ' CLOSED
                        e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("CLOSED"), velvatix.Helper.SatResourceProxy.ResStr("EMPL"), RetInfo.EmplCode)
                        Return False
                    Case HRStatus.Suspended ' Suspended
                        If Permission.isPermited(String.Format("{0}.{1}", GetType(EMP).ToString, "OverrideSuspended")) Then Return True
                        e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("SUSPENDED"), velvatix.Helper.SatResourceProxy.ResStr("EMPL"), RetInfo.EmplCode)
                        Return False
                End Select
                Return True
            End If
            e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOSUCHITEM"), velvatix.Helper.SatResourceProxy.ResStr("EMPL"), empCode)
            Return False
        End Function
#End Region

#Region " Data Access "
        <Serializable()> _
        Private Class FilterCriteria
            ''' <summary>
            ''' Left empty for the default whole-entity query; GetEMPInfoListByQD fills it with
            ''' custom SQL.
            ''' </summary>
            Friend _sqlText As String = String.Empty
            Public Sub New()
            End Sub
        End Class
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                    If String.IsNullOrEmpty(criteria._sqlText) Then
                        ' The XElement only joins the text fragments; its Value concatenates them
                        ' into one statement.
                        cm.CommandText = New XElement("Script", _
                                                      "SELECT x.*,e.*", _
                                                      " FROM velvatix_HR_EMPL x LEFT OUTER JOIN velvatix_HR_EMPL_EXT e", _
                                                      " ON x.DTB = e.DTB", _
                                                      " AND x.EMPL_CODE = e.EMPL_CODE", _
                                                      " WHERE x.DTB=@DTB").Value.Trim
                        cm.Parameters.AddWithValue("@DTB", _DTB)
                    Else
                        cm.CommandText = criteria._sqlText
                    End If
                    Using sdr As New Data.SafeDataReader(cm.ExecuteReader)
                        Dim item As EMPInfo
                        While sdr.Read
                            ' Each row becomes one EMPInfo through its own reader-based factory;
                            ' the SafeDataReader supplies the column values.
                            item = EMPInfo.GetEMPInfo(sdr)
                            Me.Add(item)
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
        ''' <summary>
        ''' Builds the dictionary from the unfiltered full list, so it holds employees the current
        ''' user may not access; callers apply DAG checks themselves.
        ''' </summary>
        Public Shared Function GetEMPLDic() As Dictionary(Of String, EMPInfo)
            If _emplDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                Dim myList As EMPInfoList = GetEMPInfoListFull()
                _emplDic = New Dictionary(Of String, EMPInfo)
                For Each empl As EMPInfo In myList
                    ' Dictionary.Add throws if two rows share a Code, which leaves _emplDic
                    ' holding a partial dictionary.
                    _emplDic.Add(empl.Code, empl)
                Next
            End If
            Return _emplDic
        End Function
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            ' Only "L" is mapped here; every other shortcut is resolved by the shared Action
            ' helper.
            If shortcut = "L" Then Return "Lock"
            Return velvatix.Helper.Action.CommandOf(shortcut)
        End Function
        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function
        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "EMP"
        End Function
        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "EmployeeList"
        End Function
        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            ' The command names are returned in this order, including the "|" entry.
            Return {"Create", "Amend", "Delete", "|", "Document"}
        End Function
        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return Me.GetType.ToClassSchemaName
        End Function
        ''' <summary>
        ''' Always returns 0 whatever option is passed.
        ''' </summary>
        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Return 0
        End Function
        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        End Sub
#End Region
    End Class
End Namespace
