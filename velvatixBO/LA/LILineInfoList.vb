' Caches, per business entity code, a read-only list of LILineInfo rows loaded from the reference
' table rows tagged "LIL", and serves lookups from that cache. GetLILineInfoList reloads the
' shared list through the data portal whenever it is empty or the current entity code differs from
' the one it was loaded for. Every lookup, the per-code subset and the XML export read through
' that method. ID lookups split an ID into code and line number and match with
' LILineInfo.CompareTo, returning an empty probe when nothing matches. A per-code subset can fill
' a ledger journal, with the lines from all its members sorted by import key before they are
' added.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports System.Data.SqlClient
Imports System.Data.Linq.SqlClient
Imports System.Text.RegularExpressions
Imports velvatix.BO.Properties
Imports velvatix.Helper.ParseHelper
Imports velvatix.BO.ReportEngine
Imports velvatix.Helper.ParseHelper.BO
Imports velvatix.helper.TranslationControl
Imports velvatix.Helper.DataBaseFunction
Imports System.Data.OleDb

Namespace LA
    <Serializable()> _
    Public Class LILineInfoList
        Inherits ReadOnlyListBase(Of LILineInfoList, LILineInfo)

#Region " Public list of child properties "

        ''' <summary>
        ''' Holds the LookUp value of the first line added by Get_LI_Set_ByCode; stays empty for the
        ''' cached full list and for an empty subset.
        ''' </summary>
        Private _theSourceID As String = String.Empty

#End Region

#Region " Ledger Journals "

        ''' <summary>
        ''' Table tag that selects this list's rows in the reference table.
        ''' </summary>
        Private Const _SUNTB As String = "LIL"

#End Region

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Shared cache of the full list, tied to the entity code in _DTB and cleared by
        ''' InvalidateCache.
        ''' </summary>
        Private Shared _list As LILineInfoList

#Region " Loookups "

#Region " Get LILine Data Set by code "

        Friend Shared Function Get_LI_Set_ByCode(ByVal LICode As String) As LILineInfoList
            ' Drops the cache when the entity has changed; GetLILineInfoList would reload in that
            ' case anyway.
            If _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode() Then InvalidateCache()
            Dim returnList As New LILineInfoList
            If String.IsNullOrEmpty(LICode) Then
                Return returnList
            End If
            ' Events are muted and the list unlocked only while it is filled, then restored in
            ' reverse order before returning.
            returnList.RaiseListChangedEvents = False
            returnList.IsReadOnly = False
            Dim Retrieved_Query As IEnumerable(Of LILineInfo)
            ' Exact, case-sensitive match on LiCode through String.Equals; the result follows
            ' LineNo order.
            Retrieved_Query = From line In GetLILineInfoList() Where line.LiCode.Equals(LICode) Order By line.LineNo

            For Each item As LILineInfo In Retrieved_Query
                returnList.Add(item)
                If String.IsNullOrEmpty(returnList._theSourceID) Then returnList._theSourceID = item.LookUp
            Next
            returnList.IsReadOnly = True
            returnList.RaiseListChangedEvents = True
            Return returnList
        End Function

#End Region

#End Region

#End Region

#Region " Ledger Journals "
        ''' <summary>
        ''' Asks each line to append its journal lines to one shared buffer for the KeyFrom..KeyTo
        ''' range and sums the counts they return; a Nothing journal is replaced by a new one, which
        ''' reaches the caller through ByRef.
        ''' </summary>
        Friend Function FillLedgerJournal(ByRef Journal As JI, ByVal KeyFrom As String, Optional ByVal KeyTo As String = "") As Integer
            If Journal Is Nothing Then Journal = JI.NewJI
            Dim LineList As New List(Of JILine)
            Dim cnt As Integer = 0
            For Each liInfo As LILineInfo In Me
                cnt += liInfo.FillLedgerJournal(LineList, KeyFrom, KeyTo)
            Next
            ' Sorting the whole buffer by import key puts the journal lines in key order across
            ' all members, not grouped by member.
            For Each TheLine In (From Line As JILine In LineList Order By Line._importkey Select Line)
                Journal.AddLine(TheLine)
            Next
            Return cnt
        End Function
#End Region

#Region " Transfer "

        ''' <summary>
        ''' Entity code the cached list was loaded for; DataPortal_Fetch also reads it as its
        ''' filter.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As Object = New Object

        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim tbl As New DataTable(GetType(LILine).ToString)
            Dim adapter As New ObjectAdapter

            For Each info As LILineInfo In GetLILineInfoList()
                ' Inclusive range by string comparison, so "10" falls between "1" and "2".
                If info.Code >= Code_From AndAlso info.Code <= Code_To Then
                    ' Loads the full LILine object for each match, so the table gets all of its
                    ' public properties as columns.
                    adapter.Fill(tbl, LILine.GetBO(info.ToString))
                End If
            Next

            ' Removes the business-object state columns; all removals share one Try, so if one
            ' column is absent the ones after it stay in the table.
            Try
                tbl.Columns.Remove("IsNew")
                tbl.Columns.Remove("IsValid")
                tbl.Columns.Remove("IsSavable")
                tbl.Columns.Remove("IsDeleted")
                tbl.Columns.Remove("IsDirty")
                tbl.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try

            For Each col As DataColumn In tbl.Columns
                ' Attribute mapping writes each row as one element with its values as attributes.
                col.ColumnMapping = MappingType.Attribute
            Next

            tbl.WriteXml(FileName)
            Return tbl.Rows.Count
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Each construction, including the one the data portal performs, records the current
            ' entity code in the shared field.
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
        End Sub

        ''' <summary>
        ''' Returns the cached line for the given keys or, when none matches, the empty probe built
        ''' from them.
        ''' </summary>
        Public Shared Function GetLILineInfo(ByVal pLiCode As String, ByVal pLineNo As String) As LILineInfo
            Dim theID As String
            Dim info As LILineInfo = LILineInfo.EmptyLILineInfo(pLiCode, pLineNo)
            theID = info.ToString
            ContainsID(theID, info)
            Return info
        End Function

        Public Shared Function GetLILineInfoList() As LILineInfoList
            ' Reloads when the cache is empty or was loaded for another entity; the entity code is
            ' stored before fetching because DataPortal_Fetch filters on _DTB.
            If _list Is Nothing OrElse _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode() Then
                SyncLock _lockObj
                    _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
                    _list = DataPortal.Fetch(Of LILineInfoList)(New FilterCriteria())
                End SyncLock
            End If
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            _list = Nothing
        End Sub

        ''' <summary>
        ''' Builds an empty probe from the two keys and returns the first cached line that compares
        ''' equal to it; on a miss RetInfo receives the probe itself, so callers get a non-null
        ''' object either way.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pLiCode As String, ByVal pLineNo As String, Optional ByRef RetInfo As LILineInfo = Nothing) As Boolean
            Dim theInfo As LILineInfo = LILineInfo.EmptyLILineInfo(pLiCode, pLineNo)
            Dim found As IEnumerable(Of LILineInfo) = From info In GetLILineInfoList() Where info.CompareTo(theInfo) = 0
            For Each info As LILineInfo In found
                RetInfo = info
                Return True
            Next
            RetInfo = theInfo
            Return False
        End Function

        Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As LILineInfo = Nothing) As Boolean
            ' The pattern matches the text before the first colon, then each run of text after a
            ' colon; for "ACC:10" the first match gives "ACC" and the next gives "10", and with no
            ' colon the second value is empty.
            Dim theCode As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
            Dim theLineNo As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
            Return ContainsCode(theCode, theLineNo, RetInfo)
        End Function

#End Region

#Region " Data Access "

        <Serializable()> _
        Private Class FilterCriteria
            Public Sub New()
            End Sub
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            RaiseListChangedEvents = False
            IsReadOnly = False

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Only rows of the current entity and of this list's table tag are loaded.
                Dim rows = From _row In ctx.DataContext.velvatix_RFMSCs Where _row.VELVATIX_DB = _DTB AndAlso _row.VELVATIX_TB = _SUNTB
                For Each row As velvatix_RFMSC In rows
                    Dim info As LILineInfo = LILineInfo.GetLILineInfo(row)
                    Me.Add(info)
                Next
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
