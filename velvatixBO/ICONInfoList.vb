Imports Csla
Imports Csla.Data
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Xml.Linq
Imports System.Linq

<Serializable()> _
Public Class ICONInfoList
    Inherits ReadOnlyListBase(Of ICONInfoList, ICONInfo)
#Region "Static  Fields"
    ''' <summary>
    ''' Table code that limits the fetch to icon rows in velvatix_RFMSC.
    ''' </summary>
    Private Const _SUNTB As String = "ICO"
    ''' <summary>
    ''' Shared cache of the whole list, filled lazily by GetICONInfoList and cleared by
    ''' InvalidateCache.
    ''' </summary>
    Private Shared _list As ICONInfoList
    ''' <summary>
    ''' The business-entity code the cached list was loaded for, so a change of entity forces a
    ''' reload.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Serializes DataPortal_Fetch so two threads never fill a list at the same time.
    ''' </summary>
    Private Shared _lockObj As Object = New Object()
#End Region
#Region " Transfer "

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim _GRPtable As New DataTable(GetType(velvatix.BO.ICON).ToString())

        'Création d'un ObjectAdapter pour remplir la datatable
        Dim _adapter As New ObjectAdapter()

        For Each gI As ICONInfo In ICONInfoList.GetICONInfoList
            ' The range check is an inclusive string comparison: with From "A" and To "C", "B7" is
            ' exported, but "C1" is not, because "C1" sorts after "C".
            If gI.Code >= Code_From AndAlso gI.Code <= Code_To Then
                ' Each match is reloaded as a full ICON object by its ToString key, and the
                ' adapter turns that object into a row.
                _adapter.Fill(_GRPtable, ICON.GetBO(gI.ToString()))
            End If
        Next

        Try

            ' Remove throws for a missing column, and all removals share one Try, so the first
            ' absent name leaves the later status columns in the table.
            _GRPtable.Columns.Remove("IsNew")
            _GRPtable.Columns.Remove("IsValid")
            _GRPtable.Columns.Remove("IsSavable")
            _GRPtable.Columns.Remove("IsDeleted")
            _GRPtable.Columns.Remove("IsDirty")
            _GRPtable.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try



        For Each col As DataColumn In _GRPtable.Columns
            ' Mapping every column as an attribute writes each icon as a single XML element with
            ' its values as attributes.
            col.ColumnMapping = MappingType.Attribute
        Next


        _GRPtable.WriteXml(FileName)
        ' The count is the number of icons exported and is zero when none fall in the range.
        Return _GRPtable.Rows.Count

    End Function


    ''' <summary>
    ''' Charge tous les champs de la table de la base de données
    ''' </summary>
    ''' <returns>Une collection de DTOs</returns>
    ''' <remarks>Utilised for reports</remarks>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' The cache is dropped first so the report always reads current database rows.
        InvalidateCache()
        Dim _l = GetICONInfoList.ToList

        Dim _shredder = New ObjectShredder(Of ICONInfo)
        Dim _myDataTable As New List(Of DataTable)

        ' The shredder turns the info objects into one DataTable, so the returned list always
        ' holds exactly one table.
        _myDataTable.Add(_shredder.Shred(_l, Nothing, LoadOption.OverwriteChanges))
        Return _myDataTable
    End Function


#End Region
#Region "Constructeurs"
    Private Sub New()
        ' DataPortal.Fetch builds the list through this constructor, which stores the current
        ' entity code in the shared field.
        _DTB = velvatixContext.CurrentBECode
    End Sub
    Public Shared Function GetICONInfo(ByVal pColCode As String, ByVal pIconNo As String) As ICONInfo
        ' The empty placeholder is either replaced by ContainsCode with a match or kept as is, so
        ' the result is never Nothing.
        Dim ltmp As ICONInfo = ICONInfo.EmptyICONInfo(pColCode, pIconNo)
        Call ICONInfoList.ContainsCode(pColCode, pIconNo, ltmp)
        Return ltmp
    End Function

#End Region
#Region "Factory Methods"
    ''' <summary>
    ''' Retourne une chaîne de caractère contenant le champs DESCRIPTION
    ''' </summary>
    ''' <param name="pColCode">Code recherché</param>
    ''' <returns></returns>
    Public Shared Function GetDescription(ByVal pColCode As String) As String
        ' An empty icon number means only the entry whose key was built with no icon number can
        ' match.
        Return ICONInfoList.GetICONInfo(pColCode, String.Empty).Description
    End Function
    Public Shared Function GetICONInfoList() As ICONInfoList
        ' The list is fetched again when the cache has been cleared or the current entity code
        ' differs from the one it was loaded for.
        If _list Is Nothing Or (_DTB <> velvatixContext.CurrentBECode()) Then
            _DTB = velvatixContext.CurrentBECode()
            _list = DataPortal.Fetch(Of ICONInfoList)(New ICONInfoList.FilterCriteria())
        End If
        Return _list
    End Function


#End Region
#Region "Recherche"
    Public Shared Function GetICONs_ByColumnName(ByVal pColCode) As List(Of ICONInfo)
        ' Matches ColCode exactly and sorts the matches by IconNo.
        Return GetICONInfoList.Where(Function(info) info.ColCode.Equals(pColCode)).OrderBy(Function(info) info.IconNo).ToList()
    End Function
#End Region
#Region "Disconnected Cache"
    Public Shared Shadows Sub InvalidateCache()
        _list = Nothing
    End Sub
#End Region
#Region "Search Methods"
    ''' <summary>
    ''' Returns True when an icon with this column code and number exists.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Shadows Function ContainsCode(ByVal pColCode As String, ByVal pIconNo As String, _
                             Optional ByRef RetInfo As ICONInfo = Nothing) As Boolean

        ' ToString serves as the lookup key, so a placeholder built from the same two codes yields
        ' the string to compare against.
        Dim searchName = ICONInfo.EmptyICONInfo(pColCode, pIconNo)
        Dim l = From info In GetICONInfoList Where info.ToString.Equals(searchName.ToString)

        ' Only the first match is used; with no match RetInfo receives the placeholder, so callers
        ' never see Nothing.
        For Each info As ICONInfo In l
            RetInfo = info
            Return True
        Next
        RetInfo = searchName
        Return False
    End Function
    Public Shared Shadows Function ContainsID(ByVal ID As String, _
                             Optional ByRef RetInfo As ICONInfo = Nothing) As Boolean

        Dim iD_ As String = ID
        Dim custName_ = ICONInfo.EmptyICONInfo("", "")
        ' CompareTo against the ID string decides equality, and the first entry that compares as
        ' zero is returned.
        Dim l = From info In GetICONInfoList Where info.CompareTo(iD_) = 0

        For Each info As ICONInfo In l
            RetInfo = info
            Return True
        Next
        RetInfo = custName_
        Return False
    End Function
#End Region
#Region "DataPortal"

    <Serializable()> _
    Private Class FilterCriteria
        Public Sub New()

        End Sub
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        SyncLock _lockObj
            ' Change events are muted and read-only is lifted while rows are added, then both are
            ' restored once loading ends.
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using crt = ContextManager(Of REF_DATADataContext).GetDataContext()
                ' Only rows for the shared entity code and the icon table code are loaded.
                Dim mParams = From param As velvatix_RFMSC In _
                    crt.DataContext.velvatix_RFMSCs Where _
                        param.VELVATIX_DB = _DTB AndAlso param.VELVATIX_TB = _SUNTB

                Dim info As ICONInfo
                For Each par As velvatix_RFMSC In mParams
                    info = ICONInfo.GetICONInfo(par)
                    Add(info)
                Next
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End SyncLock
    End Sub

#End Region


End Class
