Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace PB

''' <summary>Purchase order line states as stored in SPMFDET.ORD_STATUS.</summary>
Public NotInheritable Class OrderStatus
    ''' <summary>Ordered from abroad and on its way.</summary>
    Public Const OverSea As String = "05"
    ''' <summary>
    ''' Private constructor: the class only holds constants.
    ''' </summary>
    Private Sub New()
    End Sub
End Class

''' <summary>Price calculation codes (velvatix_RFMSC rows with VELVATIX_TB "PCD") of the current
''' business entity, cached until the entity changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class CDInfoList
    Inherits ReadOnlyListBase(Of CDInfoList, CDInfo)

    ''' <summary>
    ''' Shared cache for the whole application domain. _DTB records which business entity the cache
    ''' was loaded for, and DataPortal_Fetch reads _DTB as its filter.
    ''' </summary>
    Private Shared _list As CDInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetCDInfoList() As CDInfoList
        ' Reloads when nothing is cached or the current entity differs from the cached one. The
        ' test runs before the lock is taken, so callers that all see a stale cache each fetch in
        ' turn, and the last fetch is kept.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' _DTB must be set before Fetch, because DataPortal_Fetch filters on it rather
                ' than on the criteria object.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of CDInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Only _list is cleared; the next GetCDInfoList reloads for the current entity.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal Code As String, ByRef RetInfo As CDInfo) As Boolean
        ' A null code is treated as empty. The code is trimmed, but CalCode is compared as stored.
        Code = If(Code, String.Empty).Trim
        RetInfo = GetCDInfoList.FirstOrDefault(Function(i) i.CalCode = Code)
        If RetInfo IsNot Nothing Then Return True
        ' On a miss RetInfo gets an empty CDInfo, so neither this method nor GetCDInfo ever hands
        ' back Nothing.
        RetInfo = CDInfo.EmptyCDInfo()
        Return False
    End Function

    Public Shared Function GetCDInfo(ByVal Code As String) As CDInfo
        Dim info As CDInfo = Nothing
        ContainsCode(Code, info)
        Return info
    End Function

    ''' <summary>The calculation codes as code and name, for naming a price book selection.</summary>
    Public Shared Function StringCodes() As List(Of BO.SimpleInfo)
        ' One SimpleInfo per code, in the list's KEY_FIELDS order.
        Return (From i As CDInfo In GetCDInfoList() Select New BO.SimpleInfo With {._Code = i.CalCode, ._LookUp = i.LookUp, ._Description = i.Descriptn}).ToList
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    ''' <summary>
    ''' IsReadOnly is lifted only while adding, since a read-only CSLA list rejects Add. Change
    ''' events are held back until the list is complete.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Takes only rows of the cached entity with table code CD._PCD, ordered by key.
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = CD._PCD Order By r.KEY_FIELDS
                Add(CDInfo.GetCDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class

''' <summary>Price book definitions (velvatix_RFMSC rows with VELVATIX_TB "PBD") of the current
''' business entity, cached until the entity changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class PBDInfoList
    Inherits ReadOnlyListBase(Of PBDInfoList, PBDInfo)

    Private Shared _list As PBDInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetPBDInfoList() As PBDInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of PBDInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal Code As String, ByRef RetInfo As PBDInfo) As Boolean
        Code = If(Code, String.Empty).Trim
        ' Both sides are trimmed here, unlike the CDInfoList comparison.
        RetInfo = GetPBDInfoList.FirstOrDefault(Function(i) i.PbCode.Trim = Code)
        If RetInfo IsNot Nothing Then Return True
        ' The empty definition carries the trimmed code, so the caller still sees which code was
        ' asked for.
        RetInfo = PBDInfo.EmptyPBDInfo(Code)
        Return False
    End Function

    ''' <summary>The definition, or an empty one carrying the code.</summary>
    Public Shared Function GetPBDInfo(ByVal Code As String) As PBDInfo
        Dim info As PBDInfo = Nothing
        ContainsCode(Code, info)
        Return info
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Same loading pattern as CDInfoList, for table code PBD.blp.
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = PBD.blp Order By r.KEY_FIELDS
                Add(PBDInfo.GetPBDInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class

''' <summary>Price book pages (velvatix_SO_PRICE_BOOK) of the current business entity, cached until
''' the entity changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class PBKInfoList
    Inherits ReadOnlyListBase(Of PBKInfoList, PBKInfo)

    Private Shared _list As PBKInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Same caching rule as GetCDInfoList: reload when empty or when the entity has changed.
    ''' </summary>
    Public Shared Function GetPBKInfoList() As PBKInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of PBKInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>ID is "code:page".</summary>
    Public Shared Function ContainsID(ByVal ID As String, ByRef RetInfo As PBKInfo) As Boolean
        ' The ID is matched against each page's ToString without trimming. RetInfo is left Nothing
        ' when no page matches.
        RetInfo = GetPBKInfoList.FirstOrDefault(Function(i) i.ToString = ID)
        Return RetInfo IsNot Nothing
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        ' Pages come from their own table over a plain SqlConnection, with the entity passed as a
        ' parameter; a Nothing _DTB is sent as empty.
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                ' Ordering by code, then page, puts the pages of one book next to each other.
                cm.CommandText = "SELECT * FROM velvatix_SO_PRICE_BOOK WHERE DTB=@DTB ORDER BY PB_CODE, PAGE_NO"
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(PBKInfo.GetPBKInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class

''' <summary>Item templates (velvatix_RFMSC rows with VELVATIX_TB "IRT") of the current business
''' entity, cached until the entity changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class IRTInfoList
    Inherits ReadOnlyListBase(Of IRTInfoList, IRTInfo)

    Private Shared _list As IRTInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetIRTInfoList() As IRTInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of IRTInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal Code As String, ByRef RetInfo As IRTInfo) As Boolean
        Code = If(Code, String.Empty).Trim
        ' ItemTemplate is already trimmed at load. On a miss RetInfo is Nothing, unlike the CD and
        ' PBD lookups.
        RetInfo = GetIRTInfoList.FirstOrDefault(Function(i) i.ItemTemplate = Code)
        Return RetInfo IsNot Nothing
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Takes rows with table code IRT.blm. Each becomes an IRTInfo through GetIRTInfo,
            ' which logs rather than throws on bad PSM_DATA.
            For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = IRT.blm Order By r.KEY_FIELDS
                Add(IRTInfo.GetIRTInfo(row))
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace
