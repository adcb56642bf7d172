' Shared cached list of all ratio records for the current business entity code, reloaded when that
' code changes or InvalidateCache clears it. Lookups go through GetSRInfoList and a filtered view
' matched on code. A rule overload lets CSLA validation check that a property holds a known code.
' TransferOut exports the full SR objects for a code range to an XML file.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess
Imports velvatix.Helper

Namespace FA
<Serializable()> _
Public Class SRInfoList
    Inherits ReadOnlyListBase(Of SRInfoList, SRInfo)

    Private Const STR_SR As String = "SR"
    ''' <summary>
    ''' Cache shared by all callers; _DTB records which business entity code it was loaded for.
    ''' </summary>
    Private Shared _list As SRInfoList
    Private Shared _DTB As String = String.Empty

#Region " Business Methods "

    ''' <summary>
    ''' Selects list items whose code lies between Code_From and Code_To inclusive by string
    ''' comparison, loads each full SR object into one table, and returns the number of rows
    ''' written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(SR).ToString())
        Dim oa As New ObjectAdapter
        For Each T As SRInfo In GetSRInfoList()
            If T.ToString >= Code_From And T.ToString <= Code_To Then
                oa.Fill(dt, SR.GetBO(T.ToString()))
            End If
        Next
        Try
            ' Drops CSLA status columns from the export; a failed removal is ignored.
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try
        ' Attribute mapping writes each field as an XML attribute on the row element instead of as
        ' a child element.
        For Each dc As DataColumn In dt.Columns
            dc.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Every construction overwrites the shared _DTB with the current business entity code.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
#End Region

#Region " Factory Methods "

    Public Shared Function GetSRInfoList() As SRInfoList
        ' Reloads when nothing is cached or the current business entity code differs from the one
        ' the cache was built for; setting _DTB first makes the fetch query that code.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of SRInfoList)(New FilterCriteria())
        End If

        Return _list
    End Function

    Public Shared Function GetFilteredSRInfoList() As FilteredBindingList(Of SRInfo)
        Dim oblist As New FilteredBindingList(Of SRInfo)(GetSRInfoList())
        Return oblist
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

#End Region

#Region " Data Access "

    Public Shared Function GetSRInfo(ByVal SRCode As String) As SRInfo
        ' Starts from a blank item so an unknown code yields an empty item rather than Nothing.
        Dim fn As SRInfo = SRInfo.BlankSRInfo()
        ContainsCode(SRCode, fn)
        Return fn

    End Function
    Public Shared Function GetDescription(ByVal SRCode As String) As String
        ' Because GetSRInfo returns a blank item when nothing matches, an unknown code gives an
        ' empty description.
        Return IIf(GetSRInfo(SRCode) Is Nothing, String.Empty, GetSRInfo(SRCode).Description)
    End Function

    ''' <summary>
    ''' Filters a view of the cached list on the Code property, then confirms an exact match by the
    ''' item's string form; the function ends without a Return when nothing matches, so it yields
    ''' False and leaves RetInfo unchanged.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As SRInfo = Nothing) As Boolean
        Dim proList As FilteredBindingList(Of SRInfo) = GetFilteredSRInfoList()
        proList.ApplyFilter("Code", Code)
        For Each pm As SRInfo In proList

            If pm.ToString = Code Then
                RetInfo = pm
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Validation rule: reads the property named by e.PropertyName from Target by late binding and,
    ''' when the code is unknown, sets a localized no-such-item description naming the record type
    ''' and the code.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If ContainsCode(code, Nothing) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(STR_SR), code)
            Return False
        End If
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Change events are suppressed and the read-only flag is lifted while rows are added, then
        ' both are restored after loading.
        Me.RaiseListChangedEvents = False
        IsReadOnly = False

        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using

        IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As FilterCriteria)
        Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "velvatix_SRs_Select"
            ' Only the business entity code is passed; FilterCriteria carries no values.
            cmd.Parameters.AddWithValue("@SUN_DB", _DTB)

            Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader())
                While dr.Read
                    Add(SRInfo.GetSRInfo(dr))
                End While
            End Using
        End Using
    End Sub

#End Region

#Region " Support Classes "

    <Serializable()> _
    Private Class FilterCriteria
    End Class

#End Region

End Class
End Namespace
