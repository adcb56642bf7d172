' Builds a read-only, cached list of location records and offers lookups, validation rules and
' XML/XSL exports over it. The records are rows of the SSRFMSC table whose SUN_TB is "LOC" and
' whose SUN_DB equals the current context code. GetLOInfoList_Full keeps the unfiltered list in a
' shared field and refetches only when the field is empty or the context code has changed.
' GetLOInfoList copies that list, keeping items whose Dag passes DAG.CanAccess. Lookups and rules
' use the filtered copy, GetLOInfo_Full searches the unfiltered one, and InvalidateCache forces
' the next call to fetch again.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports Csla.Core
Imports Csla.Validation
Imports velvatix.UsrMan

Namespace PB

<Serializable()> _
Public Class LOInfoList
    Inherits ReadOnlyListBase(Of LOInfoList, LOInfo)

#Region " Shared Factory Methods "
    ''' <summary>
    ''' Unfiltered list shared by every caller; it is replaced whenever the context code differs
    ''' from _DTB.
    ''' </summary>
    Private Shared _list As LOInfoList
    ''' <summary>
    ''' Context code the cached list was loaded for, also used by DataPortal_Fetch as the SUN_DB
    ''' filter.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

#Region "Report"
    ''' <summary>
    ''' Writes each accessible location in the range to FileName as XML and returns how many rows
    ''' were written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(LO).ToString)
        Dim ops As New ObjectAdapter
        For Each oItem As velvatix.BO.PB.LOInfo In GetLOInfoList()
            ' Both bounds are inclusive string comparisons: From "A" To "C" takes "B9" but not
            ' "C1", since "C1" sorts after "C".
            If (oItem.ToString >= Code_From) And (oItem.ToString <= Code_To) Then
                ' Each match is reloaded in full through LO.GetBO and appended to the table as one
                ' row.
                ops.Fill(dt, LO.GetBO(oItem.ToString))
            End If
        Next

        ' DataColumnCollection.Remove throws on a missing name, so one absent column skips the
        ' remaining removals. When nothing matched, the table has no columns and nothing is
        ' removed.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' Attribute mapping makes each row a single element carrying its values as attributes.
        For Each oCol As DataColumn In dt.Columns
            oCol.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)

        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Loads the stylesheet before reading any data, so a bad XSL file fails fast. Matching is on
    ''' Code here, where TransferOut matches on ToString.
    ''' </summary>
    Public Shared Sub Report(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String, ByVal XslFileName As String)
        Dim oXslTransform As New Xml.Xsl.XslCompiledTransform
        Try
            oXslTransform.Load(XslFileName)
        Catch ex As Exception
            ' The original load error is replaced by the localized "InvalidXSL" message.
            Throw New Exception(Helper.SatResourceProxy.ResStr("InvalidXSL"))
        End Try

        Dim dsDocument As New DataSet("DocumentElement")

        Dim objInfo As LOInfoList = LOInfoList.GetLOInfoList()

        Dim ops As New ObjectAdapter
        For Each oItem As velvatix.BO.PB.LOInfo In objInfo
            If (oItem.Code >= Code_From) And (oItem.Code <= Code_To) Then
                ops.Fill(dsDocument, GetType(LO).ToString, LO.GetBO(oItem.Code))
            End If
        Next

        Try
            ' If no item matched, the DataSet has no tables and Tables(0) throws; the Catch then
            ' ignores it.
            dsDocument.Tables(0).Columns.Remove("IsNew")
            dsDocument.Tables(0).Columns.Remove("IsValid")
            dsDocument.Tables(0).Columns.Remove("IsSavable")
            dsDocument.Tables(0).Columns.Remove("IsDeleted")
            dsDocument.Tables(0).Columns.Remove("IsDirty")
            dsDocument.Tables(0).Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' The XmlDataDocument is synchronised with the DataSet, so the transform reads the rows as
        ' XML.
        Dim oXmlDoc As New Xml.XmlDataDocument(dsDocument)

        Using swProc As IO.StreamWriter = IO.File.CreateText(FileName)
            oXslTransform.Transform(oXmlDoc, Nothing, swProc)
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Every new instance, including the copy built by GetLOInfoList, overwrites the shared _DTB
    ''' with the current context code.
    ''' </summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetLOInfo(ByVal LOCode As String) As LOInfo
        ' Starts from the EmptyLOInfo placeholder; ContainsCode replaces it through ByRef only
        ' when it finds an accessible match.
        Dim oInfo As velvatix.BO.PB.LOInfo = LOInfo.EmptyLOInfo(LOCode)
        ContainsCode(LOCode, oInfo)
        Return oInfo
    End Function

    Public Shared Function GetDescription(ByVal LOCode As String) As String
        Dim oInfo As velvatix.BO.PB.LOInfo = GetLOInfo(LOCode)
        If oInfo Is Nothing Then
            Return String.Empty
        Else
            Return oInfo.Description
        End If
    End Function

#Region "  Fetch custom  "

    ''' <summary>
    ''' Each call returns a new list object holding the same item instances as the cache. Events and
    ''' read-only mode are suspended while filling and restored before returning.
    ''' </summary>
    Public Shared Function GetLOInfoList() As LOInfoList
        Dim oLst As LOInfoList = GetLOInfoList_Full()
        Dim toRet As LOInfoList = New LOInfoList()
        toRet.RaiseListChangedEvents = False
        toRet.IsReadOnly = False
        For Each oItem As LOInfo In oLst
            If (DAG.CanAccess(oItem.Dag)) Then toRet.Add(oItem)
        Next

        toRet.RaiseListChangedEvents = True
        toRet.IsReadOnly = True
        Return toRet
    End Function

    Friend Shared Function GetLOInfoList_Full() As LOInfoList
        ' A cache hit needs both a loaded list and an unchanged context code.
        If Not _list Is Nothing AndAlso _DTB = Helper.Context.velvatixContext.CurrentBECode Then Return _list
        _DTB = Helper.Context.velvatixContext.CurrentBECode
        _list = DataPortal.Fetch(Of LOInfoList)(New FilterCriteria())
        Return _list
    End Function

    Friend Sub PopulateRoot()
        ' Locations with an empty ParentLocationCode are roots, and each of their descendants gets
        ' that root's LocationCode.
        Dim llLstLocations As List(Of LOInfo) = (From info In GetLOInfoList_Full Where String.IsNullOrEmpty(info.ParentLocationCode)).ToList
        For Each itemCargo In llLstLocations
            For Each itemLOInfo In itemCargo.GetMyDecendants
                itemLOInfo._rootLocation = itemCargo.LocationCode
            Next
        Next
    End Sub

    Public Shared Function GetLOInfo_Full(ByVal LOCode As String) As LOInfo
        Dim oInfo As velvatix.BO.PB.LOInfo = LOInfo.EmptyLOInfo(LOCode)
        For Each oInf As velvatix.BO.PB.LOInfo In GetLOInfoList_Full()
            ' Comparison is trimmed, so " A1 " matches "A1", and the first match wins.
            If oInf.Code.Trim = LOCode.Trim Then
                oInfo = oInf
                Exit For
            End If
        Next
        Return oInfo
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Devuelve si existe el objeto dentro de la coleccion
    ''' </summary>
    ''' <param name="Code">Codigo a Verificar</param>
    ''' <param name="RetInfo">[Optional]. Objeto por referencia que sera llenado con el objeto concatenado encontrado</param>
    ''' <returns>Boolean</returns>
    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As LOInfo = Nothing) As Boolean
        ' Searches the access-filtered list, so a code the user cannot access returns False. The
        ' filtered copy is rebuilt on every call.
        For Each oInfo In GetLOInfoList()
            If oInfo.Code.Trim = Code.Trim Then
                RetInfo = oInfo
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Reads the property named by e.PropertyName through late binding. An empty value passes,
        ' so the field stays optional.
        Dim oStr As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(oStr) Then Return True
        If ContainsCode(oStr) Then
            Return True
        Else
            e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr("LO"), oStr)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Works like ContainsCode, but also rejects closed (CLS) codes and suspended (SSP) codes.
    ''' </summary>
    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim oStr As String = CallByName(Target, e.PropertyName, CallType.Get)
        Dim oInfo As LOInfo = Nothing

        If String.IsNullOrEmpty(oStr) Then Return True
        If ContainsCode(oStr, oInfo) Then
            Select Case oInfo.Status
                Case BO.SatBaseStatusEnum.CLS
                    e.Description = String.Format(Helper.SatResourceProxy.ResStr("CLOSED"), Helper.SatResourceProxy.ResStr("LO"), oInfo.LocationCode)
                    Return False
                Case BO.SatBaseStatusEnum.SSP
                    ' A suspended code passes when the user holds the permission named by LO's
                    ' type name plus ".OverrideSuspended".
                    If Permission.isPermited(String.Format("{0}.{1}", GetType(LO).ToString, "OverrideSuspended")) Then Return True
                    e.Description = String.Format(Helper.SatResourceProxy.ResStr("SUSPENDED"), Helper.SatResourceProxy.ResStr("LO"), oInfo.LocationCode)
                    Return False
                Case Else
                    Return True
            End Select
        Else
            e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr("LO"), oStr)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reached through DataPortal.Fetch after the constructor has set _DTB, which the query then
    ''' uses.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim Articulos As IQueryable(Of SSRFMSC) = From info In ctx.DataContext.SSRFMSCs Where (info.SUN_TB = "LOC" AndAlso info.SUN_DB = _DTB)
            Dim RetItem As LOInfo
            For Each oSSRFM In Articulos
                RetItem = LOInfo.GetLOInfo(oSSRFM)
                Me.Add(RetItem)
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Carries no data; it is serializable so it can cross the data portal.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria

    End Class

#End Region

#End Region

End Class
End Namespace
