' Loads budget entries from reference rows tagged "BUD" for one database code, keeps only those
' the user may access, and caches the list in the client context. GetBDInfoList rebuilds the cache
' when it is empty or when the current BE code differs from the shared _DTB. GetBDInfo,
' GetDescription and ContainsCode look codes up through that cached list, and the two rule methods
' use ContainsCode for validation. TransferOut loads full BD objects for a range of codes and
' writes them to an XML file.
Option Strict On
Option Explicit On

Imports System.Linq
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace LA

#Region " BDInfoList "

''' <summary>
''' BDInfoList (read only list).<br/>
''' This is a generated <see cref="BDInfoList"/> business object.
''' This class is a root collection.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class BDInfoList
    Inherits ReadOnlyListBase(Of BDInfoList, BDInfo)

#Region " Collection Business Methods "

    ''' <summary>
    ''' Shared by all instances and threads. It records which BE code the cached list was built for,
    ''' and DataPortal_Fetch also uses it as the entity.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    Private Shared _lockObj As New Object

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim tbl As New DataTable(GetType(BD).ToString)
        Dim adp As New Csla.Data.ObjectAdapter

        For Each info As BDInfo In GetBDInfoList()
            ' Inclusive ordinal string range. For example, with From "B01" and To "B10", both
            ' "B05" and "B1" fall inside. Only codes in the cached, access-filtered list are
            ' considered.
            If info.Code >= Code_From And info.Code <= Code_To Then
                adp.Fill(tbl, BD.GetBO(info.Code))
            End If
        Next

        Try
            ' These are the object-state columns that ObjectAdapter adds from BusinessBase. If one
            ' is missing, Remove throws and every removal after it is skipped without notice.
            tbl.Columns.Remove("IsNew")
            tbl.Columns.Remove("IsValid")
            tbl.Columns.Remove("IsSavable")
            tbl.Columns.Remove("IsDeleted")
            tbl.Columns.Remove("IsDirty")
            tbl.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        For Each col As DataColumn In tbl.Columns
            ' Writes each row as one element whose values are attributes instead of child
            ' elements.
            col.ColumnMapping = MappingType.Attribute
        Next

        tbl.WriteXml(FileName)
        Return tbl.Rows.Count
    End Function

    Private Sub New()
        ' Building any list resets the shared code to the current BE code.
        _DTB = velvatixContext.CurrentBECode()
    End Sub

    ''' <summary>
    ''' Returns the cached <see cref="BDInfoList"/> collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetBDInfoList() As BDInfoList

        Dim lst As BDInfoList = DirectCast(Csla.ApplicationContext.ClientContext("_BDInfoList_"), BDInfoList)
        ' The cache is rebuilt whenever the company context changes, so a lookup never returns
        ' another database's codes.
        If lst Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode() Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode()
                lst = DataPortal.Fetch(Of BDInfoList)(New FilterCriteria())
                Csla.ApplicationContext.ClientContext("_BDInfoList_") = lst
            End SyncLock
        End If

        Return lst

    End Function

    Public Shared Function GetBDInfoListOfEntity(ByVal EntityCode As String) As BDInfoList
        Dim lst As BDInfoList
        Dim crit As New FilterCriteria()
        ' This fetch is not stored in the client context, so it bypasses the cache and does not
        ' replace it.
        crit._Entity = EntityCode
        lst = DataPortal.Fetch(Of BDInfoList)(crit)
        Return lst
    End Function

    Public Shared Function GetBDInfo(ByVal BudgetCode As String) As BDInfo
        Dim info As BDInfo = BDInfo.EmptyBDInfo(BudgetCode)
        ' ContainsCode always overwrites info through ByRef. With no match, the result is
        ' EmptyBDInfo("") rather than the object built from BudgetCode.
        ContainsCode(BudgetCode, info)
        Return info
    End Function

    Public Shared Function GetDescription(ByVal BudgetCode As String) As String
        ' "A", in any case, is answered from resources without consulting the list.
        If BudgetCode.Equals("A", StringComparison.OrdinalIgnoreCase) Then
            Return SatResourceProxy.ResStr("Actual Ledger")
        Else
            Return GetBDInfo(BudgetCode).Description
        End If
    End Function

    ''' <summary>
    ''' Invalidates the cache.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub InvalidateCache()
        Csla.ApplicationContext.ClientContext("_BDInfoList_") = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As BDInfo = Nothing) As Boolean
        ' Both sides are trimmed but case still counts, so " B1 " matches "B1" while "b1" does
        ' not. Only the first match is returned.
        Dim res = From info In GetBDInfoList() Where info.Code.Trim = Code.Trim
        For Each tr In res
            RetInfo = tr
            Return True
        Next
        RetInfo = BDInfo.EmptyBDInfo("")
        Return False
    End Function

    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        ' Reads the property named in the rule arguments through late binding, so this rule works
        ' on any target type.
        Dim Code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        Dim budget As String = Code
        If ContainsCode(budget) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("BD"), Code)
            Return False
        End If
    End Function

    Public Shared Function ValidBudgetCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim Code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        ' A blank code passes, so only non-empty codes must exist.
        If String.IsNullOrEmpty(Code) Then
            Return True
        Else
            Return ContainsCode(Target, e)
        End If
    End Function


#End Region

#Region " Data Access "

    ''' <summary>
    ''' Criteria for <see cref="BDInfoList"/> collection.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Private Class FilterCriteria
        Friend _Entity As String = String.Empty
    End Class

    ''' <summary>
    ''' Data portal hydrating the list.
    ''' </summary>
    ''' <param name="criteria">Filter criteria.</param>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' The list is read-only and raises change events. Both are switched off here so Add can
        ' run, then restored at the end.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

            Dim entity As String = StrUtilities.Nz(criteria._Entity, _DTB)
            Dim res = From info In ctx.DataContext.SSRFMSCs _
                      Where info.SUN_TB = "BUD" And info.SUN_DB = entity
            For Each t In res
                Dim bdi As BDInfo = BDInfo.FetchBDInfo(t)
                ' Rows the user's DAG cannot access are dropped, so every cached lookup sees only
                ' accessible codes.
                If UsrMan.DAG.CanAccess(bdi.Dag) Then
                    Add(bdi)
                End If
            Next

        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class

#End Region

End Namespace
