Imports Csla
Imports System.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports System.Xml.Linq

Namespace PCM

''' <summary>
''' A read-only list of commitment lines for the current business-entity code and site, loaded from
''' velvatix_WBI_COMMITMENT and enriched with WBS code, name and analysis fields looked up in
''' WBIInfoList. GetCMMInfoList keeps one shared cached list and refetches it when the context's
''' entity code or site differs from the values it was loaded for. The lookup helpers (ContainsCode,
''' ContainsID, GetCMMInfo) and TransferOut all read through that cache. Script-based fetches bypass
''' the cache, and the report builders read the shared _DTB/_SITE values last stored by the
''' constructor or GetCMMInfoList.
''' </summary>
<Serializable()> _
Public Class CMMInfoList
    Inherits ReadOnlyListBase(Of CMMInfoList, CMMInfo)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' The cached list, valid only while _listDTB and _listSITE match the current context;
    ''' InvalidateCache sets it to Nothing to force a reload.
    ''' </summary>
    Private Shared _list As CMMInfoList
    ''' <summary>
    ''' Used as filters in the default fetch query and in GetMyReportDataset; overwritten each time
    ''' an instance is constructed.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _SITE As String = String.Empty
    Private Shared _listDTB As String = String.Empty
    Private Shared _listSITE As String = String.Empty

    ''' <summary>
    ''' Exports every cached line whose Code falls between Code_From and Code_To, both ends
    ''' included, by string comparison. For example, with "A100" to "A200", "A150" is exported and
    ''' "A300" is skipped. Returns the number of rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim mDT = New DataTable(GetType(CMM).ToString)
        Dim mOA = New Csla.Data.ObjectAdapter
        For Each mInfo As CMMInfo In CMMInfoList.GetCMMInfoList()
            If mInfo.Code < Code_From OrElse mInfo.Code > Code_To Then Continue For
            ' Reloads the full CMM object for each line, keyed by the info's ToString, so the
            ' export carries the editable object's columns rather than the info's.
            mOA.Fill(mDT, CMM.GetBO(mInfo.ToString))
        Next
        ' Removes the business-object state properties the adapter picked up as columns; any
        ' exception raised here is ignored and the export continues.
        Try
            mDT.Columns.Remove("IsNew")
            mDT.Columns.Remove("IsValid")
            mDT.Columns.Remove("IsSavable")
            mDT.Columns.Remove("IsDeleted")
            mDT.Columns.Remove("IsDirty")
            mDT.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' Attribute mapping writes each row as a single XML element with its values as attributes.
        For Each mCol As DataColumn In mDT.Columns
            mCol.ColumnMapping = MappingType.Attribute
        Next
        mDT.WriteXml(FileName)
        Return mDT.Rows.Count
    End Function

    ''' <summary>
    ''' Builds three tables for reporting: "header" holds the distinct PO numbers, "data" holds the
    ''' current lines, and "Revisions" holds the versioned lines. It filters on the shared
    ''' _DTB/_SITE, not on a fresh read of the context.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        Dim mRes = New List(Of DataTable)
        '---HEADER---
        Dim mScript As String = New XElement(XName.Get("Script", ""),
            "SELECT DISTINCT [PO_NO] FROM velvatix_WBI_COMMITMENT WHERE DTB='", _DTB, "' AND SITE='" & _SITE & "'").Value.Trim
        Dim mDTP = SQLCommander.Extract(mScript, "", 0)
        mDTP.TableName = "header"
        mRes.Add(mDTP)

        '---FOR DATA---

        mScript = New XElement(XName.Get("Script", ""),
            "SELECT c.*, w.* FROM velvatix_WBI_COMMITMENT c LEFT OUTER JOIN velvatix_WBI w ON c.DTB=w.DTB AND c.SITE=w.SITE AND c.WBS_ID = w.WBS_ID ",
            "WHERE c.DTB='", _DTB, "' AND c.SITE='", _SITE, "' ORDER BY c.PO_NO,c.PO_LINE").Value.Trim
        Dim mDT = SecureSQLCommander.Extract(mScript, GetType(CMM).ToString, "")
        mDT.TableName = "data"
        mRes.Add(mDT)

        '---FOR REVISIONS---
        mScript = New XElement(XName.Get("Script", ""),
            "SELECT c.*, w.* FROM velvatix_WBI_COMMITMENT_VER c LEFT OUTER JOIN velvatix_WBI w ON c.DTB=w.DTB AND c.SITE=w.SITE AND c.WBS_ID = w.WBS_ID ",
            "WHERE c.DTB='", _DTB, "' AND c.SITE='", _SITE, "' ORDER BY c.PO_NO,c.VERSION,c.PO_LINE").Value.Trim
        Dim mRev = SecureSQLCommander.Extract(mScript, GetType(CMM).ToString, "")
        mRev.TableName = "Revisions"
        mRes.Add(mRev)

        '-----------------
        Return mRes
    End Function

    ''' <summary>
    ''' Flattens this instance's items into a single DataTable, one row per CMMInfo.
    ''' </summary>
    Public Function ToReportDataset() As List(Of DataTable)
        Dim ListOfItems As List(Of CMMInfo) = Me.ToList()
        Dim shredder As New ObjectShredder(Of CMMInfo)
        Dim mRes = New List(Of DataTable)
        mRes.Add(shredder.Shred(ListOfItems, Nothing, LoadOption.OverwriteChanges))
        Return mRes
    End Function

    ''' <summary>
    ''' DataPortal creates the instance through this constructor before DataPortal_Fetch runs, so
    ''' the default query uses the current context's entity code and site.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode()
        _SITE = velvatixContext.MySite
    End Sub

    ''' <summary>
    ''' Returns the cached line matching the PO number and line, or a fresh empty info carrying
    ''' those two values when there is no match.
    ''' </summary>
    Public Shared Function GetCMMInfo(ByVal pPoNo As String, ByVal pPoLine As Integer) As CMMInfo

        Dim crit As CMMInfo = CMMInfo.EmptyCMMInfo(pPoNo, pPoLine)
        Dim sCrit As String = crit.ToString
        Dim found As CMMInfo = Nothing
        If ContainsID(sCrit, found) Then crit = found
        Return crit

    End Function

    ''' <summary>
    ''' The new list has no items, and constructing it still overwrites the shared _DTB/_SITE.
    ''' </summary>
    Public Shared Function EmptyCMMInfoList() As CMMInfoList
        Return New CMMInfoList()
    End Function
    ''' <summary>
    ''' Matches WBS ids by prefix, so "1.2" also returns "1.20" and "1.2.3". Single quotes are
    ''' doubled and Nothing is treated as an empty string.
    ''' </summary>
    Public Shared Function GetCMMInfoListByWbsId(ByVal pWbsId As String) As CMMInfoList
        Dim mScript As String = New XElement(XName.Get("Script", ""),
            "SELECT * FROM velvatix_WBI_COMMITMENT WHERE DTB='", velvatixContext.CurrentBECode(), "' AND SITE='" & velvatixContext.MySite & "' AND WBS_ID LIKE '", If(pWbsId, String.Empty).Replace("'", "''"), "%'").Value.Trim
        Return GetCMMInfoListByScript(mScript)
    End Function
    ''' <summary>
    ''' Runs an arbitrary SQL text and returns a new, uncached list. The WBI cache is cleared first
    ''' so the enrichment reads current WBS data, and lines whose WbsId is not found keep their WBS
    ''' fields unchanged.
    ''' </summary>
    Public Shared Function GetCMMInfoListByScript(ByVal Script As String) As CMMInfoList
        Dim crit As New FilterCriteria With {._sqlText = Script}
        Dim mlist = DataPortal.Fetch(Of CMMInfoList)(crit)
        WBIInfoList.InvalidateCache()
        For Each mInfo As CMMInfo In mlist
            Dim wbsInfo As WBIInfo = Nothing
            If WBIInfoList.ContainsCode(mInfo.WbsId, wbsInfo) Then
                mInfo._wbsCode = wbsInfo.WbsCode()
                mInfo._wbsName = wbsInfo.WbsName()
                mInfo._analW0 = wbsInfo.AnalW0()
                mInfo._analW1 = wbsInfo.AnalW1()
                mInfo._analW2 = wbsInfo.AnalW2()
                mInfo._analW3 = wbsInfo.AnalW3()
                mInfo._analW4 = wbsInfo.AnalW4()
                mInfo._analW5 = wbsInfo.AnalW5()
                mInfo._analW6 = wbsInfo.AnalW6()
                mInfo._analW7 = wbsInfo.AnalW7()
                mInfo._analW8 = wbsInfo.AnalW8()
                mInfo._analW9 = wbsInfo.AnalW9()
            End If
        Next
        Return mlist
    End Function
    Public Shared Function GetCMMInfoList() As CMMInfoList

        ' Reloads when nothing is cached or when the entity code or site has changed since the
        ' last load.
        If _list Is Nothing OrElse _listDTB <> velvatixContext.CurrentBECode OrElse _listSITE <> velvatixContext.MySite Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of CMMInfoList)(New FilterCriteria)
            _listDTB = velvatixContext.CurrentBECode
            _listSITE = velvatixContext.MySite
            WBIInfoList.InvalidateCache()
            For Each mInfo As CMMInfo In _list
                Dim wbsInfo As WBIInfo = Nothing
                If WBIInfoList.ContainsCode(mInfo.WbsId, wbsInfo) Then
                    mInfo._wbsCode = wbsInfo.WbsCode()
                    mInfo._wbsName = wbsInfo.WbsName()
                    mInfo._analW0 = wbsInfo.AnalW0()
                    mInfo._analW1 = wbsInfo.AnalW1()
                    mInfo._analW2 = wbsInfo.AnalW2()
                    mInfo._analW3 = wbsInfo.AnalW3()
                    mInfo._analW4 = wbsInfo.AnalW4()
                    mInfo._analW5 = wbsInfo.AnalW5()
                    mInfo._analW6 = wbsInfo.AnalW6()
                    mInfo._analW7 = wbsInfo.AnalW7()
                    mInfo._analW8 = wbsInfo.AnalW8()
                    mInfo._analW9 = wbsInfo.AnalW9()
                End If
            Next
        End If
        Return _list
    End Function
    Public Overloads Shared Sub InvalidateCache()
        _list = Nothing
    End Sub
    ''' <summary>
    ''' Returns the first cached line that compares equal to an empty info built from the PO number
    ''' and line. On a miss, RetInfo receives that empty info.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pPoNo As String, ByVal pPoLine As Integer, Optional ByRef RetInfo As CMMInfo = Nothing) As Boolean

        Dim crit As CMMInfo = CMMInfo.EmptyCMMInfo(pPoNo, pPoLine)
        For Each pInfo As CMMInfo In (From inf As CMMInfo In GetCMMInfoList() Where inf.CompareTo(crit) = 0)
            RetInfo = pInfo
            Return True
        Next
        RetInfo = crit
        Return False
    End Function
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As CMMInfo = Nothing) As Boolean
        Dim crit As String = ID
        Dim retInf As CMMInfo = CMMInfo.EmptyCMMInfo(String.Empty, 0)
        For Each pInfo As CMMInfo In (From inf As CMMInfo In GetCMMInfoList() Where inf.CompareTo(crit) = 0)
            RetInfo = pInfo
            Return True
        Next
        RetInfo = retInf
        Return False
    End Function
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' Unlocks the list so Add is allowed and silences change events while rows load; both
        ' settings are restored at the end.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        ' A non-empty _sqlText runs that script as given; otherwise the default query loads the
        ' whole entity/site, ordered by PO number and line.
        If Not String.IsNullOrEmpty(criteria._sqlText) Then
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                    cm.CommandType = CommandType.Text
                    cm.CommandText = criteria._sqlText
                    Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader())
                        While dr.Read()
                            Dim rObj As CMMInfo = CMMInfo.GetCMMInfo(dr)
                            Me.Add(rObj)
                        End While
                    End Using
                End Using
            End Using
        Else
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                    cm.CommandType = CommandType.Text
                    cm.CommandText = New XElement(XName.Get("Script", ""),
                                        "SELECT * FROM velvatix_WBI_COMMITMENT WHERE DTB='", _DTB, "' AND SITE='" & _SITE & "' ORDER BY PO_NO ASC, PO_LINE ASC").Value.Trim
                    Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader())
                        While dr.Read()
                            Dim rObj As CMMInfo = CMMInfo.GetCMMInfo(dr)
                            Me.Add(rObj)
                        End While
                    End Using
                End Using
            End Using
        End If

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Passed through DataPortal, so it must be serializable; an empty _sqlText selects the default
    ''' query.
    ''' </summary>
    <Serializable()>
    Private Class FilterCriteria
        Friend _sqlText As String
        Public Sub New()
            _sqlText = String.Empty
        End Sub

    End Class

    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "CMM"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "CMMList"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands

        ' The "|" entry sits between Report and Approve in the command list.
        Return New String() {"Examine", "Amend", "Delete", "Report", "|", "Approve"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return GetType(CMM).ToString
    End Function

    ''' <summary>
    ''' Returns 0 whatever zPostOption is.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    ''' <summary>
    ''' Releases locks held under the CMM type name.
    ''' </summary>
    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        LOCK.UnLockClass(GetType(CMM).ToString)
    End Sub
End Class

End Namespace
