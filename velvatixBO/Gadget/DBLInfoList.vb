' Loads DBL entries for the current business entity and serves them to callers. The full list is
' cached in _list and tagged with the entity code in _DTB, and it is refetched when that code
' changes or the cache is cleared. GetDBLInfoList builds a new per-user list on each call, keeping
' only entries whose dashboard's data access group the user can access. The id dictionary is built
' from that filtered list, so lookups also miss entries the user cannot access. InvalidateCache
' drops both shared caches.
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan
Imports System.Data.Linq.SqlClient
Imports System.Linq.Expressions
Imports System.Linq
Imports System.Collections.Generic
Namespace Gadget
    ''' <summary>
    ''' Read-only list of DBLInfo objects.
    ''' </summary>
    <Serializable()> _
    Public Class DBLInfoList
        Inherits ReadOnlyListBase(Of DBLInfoList, DBLInfo)
        Private Const _SUNTB As String = "DBL"
#Region " Business Properties and Methods "
        Private Shared _DTB As String = String.Empty

        Private Shared _list As DBLInfoList
        Private Shared _dblDic As Dictionary(Of String, DBLInfo)

        ''' <summary>
        ''' Codes are compared as strings, so a range from "A" to "C" takes "B1" but not "C1",
        ''' because "C1" sorts after "C". Returns the number of exported rows.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dt As New DataTable(GetType(DBL).ToString), oa As New Csla.Data.ObjectAdapter
            For Each _dbl As DBLInfo In DBLInfoList.GetDBLInfoList
                If _dbl.Code >= Code_From AndAlso _dbl.Code <= Code_To Then
                    oa.Fill(dt, DBL.GetBO(_dbl.ToString))
                End If
            Next
            ' The CSLA state columns are removed in one Try. If one of them is absent, the removal
            ' stops there and the columns after it stay in the file.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception

            End Try
            ' Every column is written as an XML attribute instead of a child element.
            For Each col As DataColumn In dt.Columns
                col.ColumnMapping =
                    MappingType.Attribute
            Next
            dt.WriteXml(FileName)

            Return dt.Rows.Count
        End Function
        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            ' The cache is cleared first, so the report reflects the database rather than a stale
            ' list.
            InvalidateCache()

            Dim lst As List(Of DBLInfo) = (From itm In DBLInfoList.GetDBLInfoList Select itm).ToList
            'now make up a dataset
            Dim sh As New ObjectShredder(Of DBLInfo)()
            Dim s As New List(Of DataTable)
            s.Add(sh.Shred(lst, Nothing, LoadOption.OverwriteChanges))
            Return s
        End Function
        ''' <summary>
        ''' Each new instance, including the one DataPortal fetches into, records the current entity
        ''' code. DataPortal_Fetch then filters rows by that code.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub


#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Returns an empty entry carrying the requested id when the id is not found or the user
        ''' cannot access it.
        ''' </summary>
        Public Shared Function GetDBLInfo(ByVal pDblId As String) As DBLInfo
            Dim tmp As DBLInfo = DBLInfo.EmptyDBLInfo(pDblId)
            ContainsCode(pDblId, tmp)
            Return tmp
        End Function
        Public Shared Function GetDescription(ByVal pDblId As String) As String
            Return GetDBLInfo(pDblId).Description
        End Function
        Public Shared Function GetDBLInfoList() As DBLInfoList
            ' This check must come before New, because the constructor overwrites _DTB. Without
            ' it, a stale list from another entity would pass the check in GetDBLInfoList_Full.
            If _DTB <> velvatixContext.CurrentBECode Then
                InvalidateCache()
            End If
            Dim l As DBLInfoList = New DBLInfoList()
            'this is fetched in userlevel
            l.RaiseListChangedEvents = False
            l.IsReadOnly = False
            For Each itm As DBLInfo In GetDBLInfoList_Full()
                ' An entry appears only when the user can access its dashboard's data access
                ' group.
                If DAG.CanAccess(itm.GetDDBInfo.DataAccessGroup) Then
                    l.Add(itm)
                End If
            Next
            l.IsReadOnly = True
            l.RaiseListChangedEvents = True
            Return l
        End Function
        Private Shared Function GetDBLInfoList_Full() As DBLInfoList
            'handle changing BECode
            If _list Is Nothing Or _DTB <> velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                ' One database fetch covers all users. Access filtering happens later, per call.
                _list = DataPortal.Fetch(Of DBLInfoList)(New FilterCriteria())
            End If
            Return _list
        End Function
#End Region
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _dblDic = Nothing
        End Sub
        ''' <summary>
        ''' RetInfo is set to an empty entry first and replaced only on a match, so it is never
        ''' Nothing. Keys are matched case-sensitively.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pDblId As String, Optional ByRef RetInfo As DBLInfo = Nothing) As Boolean
            RetInfo = DBLInfo.EmptyDBLInfo(pDblId)
            If GetDBLDic.ContainsKey(pDblId) Then
                RetInfo = GetDBLDic.Item(pDblId)
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Returns the first entry whose link text matches ignoring case and that is not closed.
        ''' Otherwise RetInfo holds an empty entry.
        ''' </summary>
        Public Shared Function HavingLink(pLinkText As String, Optional ByRef RetInfo As DBLInfo = Nothing) As Boolean
            RetInfo = DBLInfo.EmptyDBLInfo("")
            For Each itm As DBLInfo In DBLInfoList.GetDBLInfoList
                If itm.LinkText.Equals(pLinkText, StringComparison.OrdinalIgnoreCase) AndAlso itm.Close = False Then
                    RetInfo = itm
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Acts as a CSLA validation rule. It reads the named property from the target by
        ''' reflection, and an empty value passes. Any other value must match an accessible id, or
        ''' the rule fails with the resource-formatted message.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim _val As String = CallByName(Target, e.PropertyName, CallType.Get)
            If String.IsNullOrEmpty(_val) Then
                Return True
            Else
                If ContainsCode(_val) Then
                    Return True
                Else
                    e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), _val)
                    Return False
                End If
            End If
        End Function
#Region "Data Access"
        <Serializable()> _
        Private Class FilterCriteria
        End Class
        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim lst = From _DBL In ctx.DataContext.velvatix_RFMSCs Where _DBL.VELVATIX_DB = _DTB AndAlso _DBL.VELVATIX_TB = _SUNTB
                For Each itm In lst
                    Dim obj As DBLInfo = DBLInfo.GetDBLInfo(itm)
                    Me.Add(obj)
                Next
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub
#End Region
        ''' <summary>
        ''' Rebuilt when missing or when the entity code changed. A duplicate Code in the list would
        ''' make Add throw.
        ''' </summary>
        Private Shared Function GetDBLDic() As Dictionary(Of String, DBLInfo)
            If _dblDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                Dim infos = DBLInfoList.GetDBLInfoList
                _dblDic = New Dictionary(Of String, DBLInfo)
                For Each itm As DBLInfo In infos
                    _dblDic.Add(itm.Code, itm)
                Next
            End If
            Return _dblDic
        End Function

    End Class
End Namespace
