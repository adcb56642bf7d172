' Keeps one cached, read-only list of JPMInfo rows from velvatix_EAM_JOBMATERIAL for the current
' business-entity code, and answers lookups, report requests and XML exports from it.
' GetJPMInfoList fetches the list again through the CSLA data portal when the cache was cleared or
' the current code differs from the one it was loaded for. DataPortal_Fetch fills the list under a
' shared lock. GetJPMInfoListByJobPlanNum skips the cache and runs its own query.
Imports System.Xml.Linq
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Security.Permissions
Imports velvatix.BO.DataAccess

Namespace EAM
#Region " JPMInfoList "
<Serializable()> _
Public Class JPMInfoList
    Inherits ReadOnlyListBase(Of JPMInfoList, JPMInfo)
#Region " Business Methods "
    Private Shared _DTB As String = String.Empty

    Private Const _SUNTB As String = ""

    ''' <summary>
    ''' Shared by every caller in the process; _listDTB holds the business-entity code it was loaded
    ''' for, so a change of code forces a reload.
    ''' </summary>
    Private Shared _list As JPMInfoList
    Private Shared _listDTB As String = String.Empty
    Private Shared _lockObj As New Object

    ''' <summary>
    ''' Exports each cached entry whose Code lies in the inclusive range Code_From to Code_To,
    ''' compared as strings. Each full JPM is loaded by its ID string and added as a row. Returns
    ''' the number of rows written, which is 0 when nothing matches.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim TBL As New DataTable(GetType(JPM).ToString)
        Dim OA As New ObjectAdapter

        For Each Info As JPMInfo In JPMInfoList.GetJPMInfoList
            If Info.Code < Code_From OrElse Info.Code > Code_To Then Continue For

            OA.Fill(TBL, JPM.GetBO(Info.ToString))
        Next

        ' The first Remove that throws, such as for a column that is not there, silently ends the
        ' removals at that point.
        Try
            TBL.Columns.Remove("IsNew")
            TBL.Columns.Remove("IsValid")
            TBL.Columns.Remove("IsSavable")
            TBL.Columns.Remove("IsDeleted")
            TBL.Columns.Remove("IsDirty")
            TBL.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        ' With attribute mapping, WriteXml writes each row as one element that carries its values
        ' as attributes.
        For Each C As DataColumn In TBL.Columns
            C.ColumnMapping = MappingType.Attribute
        Next
        TBL.WriteXml(FileName)

        Return TBL.Rows.Count
    End Function

    ''' <summary>
    ''' Clears the cache first so the report is built from a fresh fetch; the whole list is shredded
    ''' into a single DataTable.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()

        Dim A As List(Of JPMInfo) = JPMInfoList.GetJPMInfoList.ToList
        Dim ST As New ObjectShredder(Of JPMInfo)
        Dim R = New List(Of DataTable)()

        R.Add(ST.Shred(A, Nothing, LoadOption.OverwriteChanges))

        Return R
    End Function

    Private Sub New()
        ' require use of factory method 
        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Returns the cached entry whose ID equals the ID built from the three keys; otherwise returns
    ''' whatever empty info ContainsID hands back.
    ''' </summary>
    Public Shared Function GetJPMInfo(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pItemCode As String) As JPMInfo
        Dim EmptyInfo As JPMInfo = JPMInfo.EmptyJPMInfo(pJpNum, pJpTask, pItemCode)
        Dim ID As String = EmptyInfo.ToString

        JPMInfoList.ContainsID(ID, EmptyInfo)

        Return EmptyInfo
    End Function


    Public Shared Function GetJPMInfoList() As JPMInfoList
        ' _DTB is set before the fetch because DataPortal_Fetch reads it for the @DTB parameter.
        If _list Is Nothing OrElse _listDTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of JPMInfoList)(New FilterCriteria)
            _listDTB = _DTB
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Single quotes are doubled inside both literals. The result is a new list that is not cached.
    ''' </summary>
    Public Shared Function GetJPMInfoListByJobPlanNum(ByVal jpNum As String) As JPMInfoList
        Dim SqlText As String =
        <Script>
            <![CDATA[SELECT * FROM velvatix_EAM_JOBMATERIAL WHERE DTB=']]><%= If(velvatixContext.CurrentBECode, "").Replace("'", "''") %><![CDATA[']]>
            <![CDATA[ AND JP_NUM=']]><%= If(jpNum, "").Replace("'", "''") %><![CDATA[']]>
        </Script>.Value.Trim

        Return DataPortal.Fetch(Of JPMInfoList)(New FilterCriteria With {._sqlText = SqlText})
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Returns True with the first cached entry for which CompareTo on the three keys gives 0;
    ''' otherwise returns False with an empty info built from the same keys.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pItemCode As String, Optional ByRef RetInfo As JPMInfo = Nothing) As Boolean
        Dim EmptyInfo As JPMInfo = JPMInfo.EmptyJPMInfo(pJpNum, pJpTask, pItemCode)

        Dim Info As IEnumerator(Of JPMInfo) = (From data In JPMInfoList.GetJPMInfoList Where data.CompareTo(pJpNum, pJpTask, pItemCode) = 0).GetEnumerator
        Using (Info)
            If Info.MoveNext Then
                RetInfo = Info.Current
                Return True
            Else
                RetInfo = EmptyInfo
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Same search, matched on an ID string; on a miss the empty info has blank keys.
    ''' </summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As JPMInfo = Nothing) As Boolean
        Dim EmptyInfo As JPMInfo = JPMInfo.EmptyJPMInfo("", "", "")

        Dim Info As IEnumerator(Of JPMInfo) = (From data In JPMInfoList.GetJPMInfoList Where data.CompareTo(ID) = 0).GetEnumerator
        Using (Info)
            If Info.MoveNext Then
                RetInfo = Info.Current
                Return True
            Else
                RetInfo = EmptyInfo
                Return False
            End If
        End Using
    End Function

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' When non-empty, this text replaces the default query in DataPortal_Fetch and runs
        ''' without parameters.
        ''' </summary>
        Friend _sqlText As String = String.Empty

        Public Sub New()
        End Sub
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        SyncLock (_lockObj)
            ' The list is writable only while rows are added, and change events stay off until the
            ' fill ends.
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False

            Using cn As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
                cn.Open()
                Using cm = cn.CreateSQLCommand()
                    If Not String.IsNullOrEmpty(criteria._sqlText) Then
                        cm.CommandText = criteria._sqlText
                    Else
                        cm.CommandText =
                <SqlText>
                  <![CDATA[SELECT * FROM velvatix_EAM_JOBMATERIAL WHERE DTB=@DTB]]>
                </SqlText>.Value.Trim
                        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    End If

                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Dim info As JPMInfo = JPMInfo.GetJPMInfo(dr)
                            Me.Add(info)
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End SyncLock
    End Sub
#End Region

End Class

#End Region
End Namespace
