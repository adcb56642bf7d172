' Loads every AAInfo row for table "FAA" under the current CurrentBECode through the CSLA data
' portal and keeps it in one shared cache. GetAAInfoList serves that cache until CurrentBECode
' changes or InvalidateCache clears it, and the lookups, the factor sum and the XML export all
' read through it.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports System.Linq.Dynamic
Imports velvatix.Helper.Context
Imports System.Text.RegularExpressions

Namespace FA

<Serializable()> _
Public Class AAInfoList
    Inherits ReadOnlyListBase(Of AAInfoList, AAInfo)

    Private Shared _list As AAInfoList
    Private Const STR_FAA As String = "FAA"
    ''' <summary>
    ''' The CurrentBECode the cached list belongs to; GetAAInfoList sets it before fetching because
    ''' DataPortal_Fetch filters on it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, _
                                      ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(AA).ToString)
        Dim oa As New ObjectAdapter
        For Each ent As AAInfo In velvatix.BO.FA.AAInfoList.GetAAInfoList
            ' Range test on the "code:subcode" text with string comparison, so from "A" to "B"
            ' keeps "A1:S2" but drops "B:1", which sorts after "B".
            If ent.ToString >= Code_From And ent.ToString <= Code_To Then
                oa.Fill(dt, AA.GetBO(ent.ToString))
            End If
        Next
        ' Drops CSLA state columns from the export; if one is absent, Remove throws and those
        ' after it stay.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' Each column is written as an XML attribute, so each record becomes one element.
        For Each col As DataColumn In dt.Columns
            col.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)

        Return dt.Rows.Count
    End Function

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetAAInfoList() As AAInfoList
        If Not (_list Is Nothing) AndAlso _DTB = velvatixContext.CurrentBECode Then Return _list

        _DTB = velvatixContext.CurrentBECode
        _list = DataPortal.Fetch(Of AAInfoList)(New FilterCriteria())

        Return _list
    End Function

    ''' <summary>
    ''' Sums Factor over every subcode of the trimmed code, e.g. 0.5 and 0.25 give 0.75; no match
    ''' gives 0.
    ''' </summary>
    Public Shared Function AssetAnalFactor(ByVal assetCode As String) As Decimal
        Dim factor As Decimal = GetAAInfoList().Where(Function(info) (info.AssetCode.Trim.Equals(assetCode.Trim))).Sum(Function(info) info.Factor)
        Return factor
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing when no entry has that exact ID.
    ''' </summary>
    Public Shared Function GetAAInfo(ByVal AssetCode As String, ByVal SubCode As String) As AAInfo
        Dim I As AAInfo = Nothing
        ContainsID(String.Format("{0}:{1}", AssetCode, SubCode), I)
        Return I
    End Function

    ''' <summary>
    ''' Narrows by the code before the colon, then needs the full text to equal ID; with no match it
    ''' returns False and leaves RetInfo as it was.
    ''' </summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As AAInfo = Nothing) As Boolean
        Dim _AssetCode As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim BSI = From info In GetAAInfoList Where info.AssetCode.Equals(_AssetCode)

        For Each info As AAInfo In BSI
            If info.ToString = ID Then
                RetInfo = info
                Return True
            End If
        Next
    End Function

#Region "Data Access"

    ''' <summary>
    ''' Empty marker so the data portal routes to this DataPortal_Fetch overload.
    ''' </summary>
    <Serializable()> _
    Private class FilterCriteria
    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' Add is refused while the list is read-only, and change events are muted during the bulk
        ' load; both flags are restored afterwards.
        RaiseListChangedEvents = False
        IsReadOnly = False

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim sun_db As IQueryable(Of SSRFMSC)

            With ctx.DataContext
                sun_db = From info In .SSRFMSCs _
                                   Where info.SUN_TB = STR_FAA AndAlso info.SUN_DB = _DTB

                For Each sun As SSRFMSC In sun_db
                    Dim entry = AAInfo.GetAAInfo(sun)
                    Add(entry)
                Next

            End With

        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
