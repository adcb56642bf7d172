' Keeps a read-only list of dashboard gadgets for the current BE code, loaded from the
' velvatix_RFMSC reference table rows whose table code is "GA4" or "GAD". GetGadgetInfoList caches
' the list in CSLA ClientContext and fetches it again when the cache is cleared or the BE code in
' the shared _DTB differs from the context. Lookups and the validation rule go through that cached
' list. DeleteGadget clears the cache and removes the current user's rows with raw SQL, so the
' next read reloads.
Imports System.ComponentModel
Imports Csla
Imports System.Linq
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Xml.Linq
Namespace Gadget
<Serializable()> _
Public Class GadgetInfoList
    Inherits ReadOnlyListBase(Of GadgetInfoList, GadgetInfo)
    Private Const _SUNTB As String = "GAD"
    ''' <summary>
    ''' Holds the BE code of the cached list. It is set before DataPortal.Fetch, and
    ''' DataPortal_Fetch filters on it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Clears the cache first, so the report always comes from a fresh fetch. It returns a single
    ''' DataTable shredded from the gadget infos.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()
        Dim lst2D As List(Of DataTable)
        Dim result = GetGadgetInfoList().ToList()
        Dim strg As New ObjectShredder(Of GadgetInfo)
        lst2D = New List(Of DataTable)
        lst2D.Add(strg.Shred(result, Nothing, System.Data.LoadOption.OverwriteChanges))
        GetMyReportDataset = lst2D
    End Function
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub
#Region "Shared methods"
    ''' <summary>
    ''' Never returns Nothing. An unknown id yields EmptyGadgetInfo for that id.
    ''' </summary>
    Public Shared Function GetGadgetInfo(ByVal pGadgetid As String) As GadgetInfo
        Dim result As GadgetInfo = GadgetInfo.EmptyGadgetInfo(pGadgetid)
        GadgetInfoList.ContainsCode(pGadgetid, result)
        Return result
    End Function
    Public Shared Function DeleteGadget(ByVal pGadgetid As String) As Integer
        GadgetInfoList.InvalidateCache()
        ' Each Add appends text to the element, and Value joins it into one SQL string. Doubling
        ' single quotes escapes the id inside its literal, and a null id becomes an empty string.
        Dim Script As XElement = <Script></Script>
        Script.Add("DELETE velvatix_RFMSC WHERE VELVATIX_DB='")
        Script.Add(velvatix.Helper.Context.velvatixContext.CurrentBECode)
        Script.Add("' AND (VELVATIX_TB='")
        Script.Add(_SUNTB)
        Script.Add("' OR VELVATIX_TB='")
        Script.Add("GA4")
        Script.Add("') AND LOOKUP='")
        Script.Add(velvatix.Helper.Context.velvatixContext.CurrentUserCode)
        Script.Add("' AND KEY_FIELDS='")
        Script.Add(If(pGadgetid, String.Empty).Replace("'", "''"))
        Script.Add("' ")
        Dim deleteSql As String = Script.Value.Trim
        Dim result As Integer
        ALOG.Log("Dashboard", pGadgetid, "Delete gadget", "Delete")
        result = SQLCommander.RunInsertUpdate(deleteSql, "", 0)
        Return result
    End Function
    Public Shared Function GetDescription(ByVal pGadgetid As String) As String
        Return GetGadgetInfo(pGadgetid).Description
    End Function
    Public Shared Function GetGadgetInfoList() As GadgetInfoList
        Dim rslt As Object
        rslt = Csla.ApplicationContext.ClientContext("_GadgetInfoList_")
        ' Example: a list cached while the BE code was "A" is fetched again once the context
        ' reports "B", and the cache is replaced.
        If rslt Is Nothing Or _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
            rslt = DataPortal.Fetch(Of GadgetInfoList)(New FilterCriteria())
            Csla.ApplicationContext.ClientContext("_GadgetInfoList_") = rslt
        End If
        Return CType(rslt, GadgetInfoList)
    End Function
    Public Shared Sub InvalidateCache()
        Csla.ApplicationContext.ClientContext("_GadgetInfoList_") = Nothing
    End Sub
    ''' <summary>
    ''' Scans the cached list in order. On a miss, RetInfo still receives an empty placeholder, so
    ''' callers get a usable object either way.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pGadgetid As String, Optional ByRef RetInfo As GadgetInfo = Nothing) As Boolean
        Dim lst As GadgetInfoList
        lst = GetGadgetInfoList()
        For Each ginfo As GadgetInfo In lst
            If ginfo.GadgetId = pGadgetid Then RetInfo = ginfo : Return True
        Next
        RetInfo = GadgetInfo.EmptyGadgetInfo(pGadgetid)
        Return False
    End Function
    ''' <summary>
    ''' Validation rule: an empty value passes. A non-empty id fails with a resource-formatted
    ''' message when no gadget has that id.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim ID As String
        ID = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(ID) Then Return True
        If ContainsCode(ID) Then Return True
        e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOSUCHITEM"), velvatix.Helper.SatResourceProxy.ResStr("Gadget"), ID)
        Return False
    End Function
#End Region
#Region " Data Access "
    <Serializable()> _
    Private Class FilterCriteria

    End Class
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' Events are silenced and the read-only lock is lifted so items can be added, then both
        ' are restored after loading.
        Me.RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim result = From q As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
                            Where q.VELVATIX_DB = _DTB AndAlso (q.VELVATIX_TB = "GA4" OrElse q.VELVATIX_TB = _SUNTB) _
                            Order By q.VELVATIX_TB

            Dim lst As New List(Of String)
            Dim iinfo As GadgetInfo
            For Each gad As velvatix_RFMSC In result
                iinfo = GadgetInfo.GetGadgetInfo(gad)
                ' Only the first row for each GadgetId is kept. The ordering by table code
                ' therefore decides which table's row wins when both hold the same id.
                If Not lst.Contains(iinfo.GadgetId) Then
                    Me.Add(iinfo)
                    lst.Add(iinfo.GadgetId)
                End If
            Next
        End Using 'ctx
        IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
