' Reads fixed-asset records from SSRFMSC rows whose SUN_TB is "FDR" and whose SUN_DB matches the
' current business entity code, and caches them as read-only ADInfo items. GetADInfo slices each
' row's KEY_FIELDS and SUN_DATA strings into fields using the layout that
' BusinessRules.ClassSchema(Of AD) gives for each named field. ADInfoList keeps a single shared
' list, which GetADInfoList reloads when it is empty or the business entity has changed. Every
' lookup, validation rule and the XML export reads through that cached list, and InvalidateCache
' forces the next call to fetch again.
Imports System
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports System.Xml.Linq
Imports System.Collections.Generic

Namespace FA

''' <summary>
''' One asset row, identified by the pair asset code and page; every value is kept as trimmed text
''' and exposed read-only.
''' </summary>
<Serializable()> _
Public Class ADInfo
    Inherits Csla.ReadOnlyBase(Of ADInfo)
    Implements velvatix.Helper.IInfo, IComparable


#Region " Business Methods "
    ''' <summary>
    ''' Filled only by GetADInfo; date fields are SmartDate objects whose Text is what the matching
    ''' properties return.
    ''' </summary>
    Private _assetCode As String = String.Empty
    Private _page As String = String.Empty
    Private _lookup As String = String.Empty
    Private _updated As String = String.Empty
    Private _descriptn1 As String = String.Empty
    Private _descriptn2 As String = String.Empty
    Private _descriptn3 As String = String.Empty
    Private _descriptn4 As String = String.Empty
    Private _serialNo As String = String.Empty
    Private _purchaseDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Private _purchasePrice As String = String.Empty
    Private _commissionDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Private _insureValue As String = String.Empty
    Private _insureDuePrd As String = String.Empty
    Private _insureDescr As String = String.Empty
    Private _decommisionDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Private _disposalDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Private _disposalPrice As String = String.Empty
    Private _disposalRef As String = String.Empty
    Private _maintenanceFreq As String = String.Empty
    Private _maintenanceDesc As String = String.Empty

    ''' <summary>
    ''' DataObjectField(True, False) marks AssetCode and Page as key columns, not identity columns,
    ''' for data-bound controls.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Page() As String
        Get
            Return _page
        End Get
    End Property

    ''' <summary>
    ''' Orders this item against an "asset:page" string, comparing asset code first and page only
    ''' when the asset codes are equal. A Nothing argument fails at ToString.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements IComparable.CompareTo
        ' The first match is the text before the first colon; NextMatch yields the segment after
        ' it. For "A1:P2" that gives "A1" and "P2"; for "A1" with no colon the page is empty, and
        ' any third segment is ignored.
        Dim idAssetCode As String = Regex.Match(ID.ToString(), "(?<=[\:])[^\:]*|^[^\:]*").ToString()
        Dim idPage As String = Regex.Match(ID.ToString(), "(?<=[\:])[^\:]*|^[^\:]*").NextMatch().ToString()
        If Me._assetCode < idAssetCode Then
            Return -1
        ElseIf Me._assetCode > idAssetCode Then
            Return 1
        Else
            If Me._page < idPage Then
                Return -1
            ElseIf Me._page > idPage Then
                Return 1
            Else
                Return 0
            End If
        End If

    End Function


    ''' <summary>
    ''' Clears the shared list cache, so every ADInfo and every list caller sees fresh data on the
    ''' next GetADInfoList call.
    ''' </summary>
    Public Sub InvalidateCache()
        ADInfoList.InvalidateCache()
    End Sub


#End Region
#Region " System.Object Overrides "

    ''' <summary>
    ''' The id is asset code and page joined by a colon, e.g. "A1" and "P2" give "A1:P2". ContainsID
    ''' and TransferOut compare against this form through ToString.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _assetCode, _page)
    End Function

    ''' <summary>
    ''' For IInfo the code is the page, not the asset code; use AssetCode for the asset itself.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _page
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property

    ''' <summary>
    ''' The four parts are always joined with hyphens, so all-empty parts give "---" before
    ''' conversion by VNI2UniCode.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return StrUtilities.VNI2UniCode(String.Format("{0}-{1}-{2}-{3}", _descriptn1, _descriptn2, _descriptn3, _descriptn4))
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property

    Public ReadOnly Property Descriptn1() As String
        Get
            Return StrUtilities.VNI2UniCode(_descriptn1)
        End Get
    End Property
    Public ReadOnly Property Descriptn2() As String
        Get
            Return StrUtilities.VNI2UniCode(_descriptn2)
        End Get
    End Property
    Public ReadOnly Property Descriptn3() As String
        Get
            Return StrUtilities.VNI2UniCode(_descriptn3)
        End Get
    End Property
    Public ReadOnly Property Descriptn4() As String
        Get
            Return StrUtilities.VNI2UniCode(_descriptn4)
        End Get
    End Property

    Public ReadOnly Property SerialNo() As String
        Get
            Return _serialNo
        End Get
    End Property

    Public ReadOnly Property PurchaseDate() As String
        Get
            Return _purchaseDate.Text
        End Get
    End Property

    Public ReadOnly Property PurchasePrice() As String
        Get
            Return _purchasePrice
        End Get
    End Property

    Public ReadOnly Property CommissionDate() As String
        Get
            Return _commissionDate.Text
        End Get
    End Property

    Public ReadOnly Property InsureValue() As String
        Get
            Return _insureValue
        End Get
    End Property

    Public ReadOnly Property InsureDuePrd() As String
        Get
            Return _insureDuePrd
        End Get
    End Property

    Public ReadOnly Property InsureDescr() As String
        Get
            Return _insureDescr
        End Get
    End Property

    Public ReadOnly Property DecommisionDate() As String
        Get
            Return _decommisionDate.Text
        End Get
    End Property

    Public ReadOnly Property DisposalDate() As String
        Get
            Return _disposalDate.Text
        End Get
    End Property


    Public ReadOnly Property DisposalPrice() As String
        Get
            Return _disposalPrice
        End Get
    End Property

    Public ReadOnly Property DisposalRef() As String
        Get
            Return _disposalRef
        End Get
    End Property

    Public ReadOnly Property MaintenanceFreq() As String
        Get
            Return _maintenanceFreq
        End Get
    End Property

    Public ReadOnly Property MaintenanceDesc() As String
        Get
            Return _maintenanceDesc
        End Get
    End Property


#End Region

#Region " Data Access "

    ''' <summary>
    ''' Key parts come from KEY_FIELDS, everything else from SUN_DATA, each cut out by field name
    ''' through the AD schema. Most values are trimmed on both sides.
    ''' </summary>
    Friend Shared Function GetADInfo(ByVal dr As SSRFMSC) As ADInfo

        Dim info As New ADInfo
        Dim sunData As String
        With info
            sunData = dr.SUN_DATA
            ._assetCode = BusinessRules.ClassSchema(Of AD).GetSubData("_assetCode", dr.KEY_FIELDS).Trim()
            ._page = BusinessRules.ClassSchema(Of AD).GetSubData("_page", dr.KEY_FIELDS).Trim()
            ' Lookup and serial number use TrimEnd only, so any leading spaces are kept.
            ._lookup = dr.LOOKUP.TrimEnd()
            ._updated = dr.UPDATED.Trim()

            ._descriptn1 = BusinessRules.ClassSchema(Of AD).GetSubData("_descriptn1", sunData).Trim()
            ._descriptn2 = BusinessRules.ClassSchema(Of AD).GetSubData("_descriptn2", sunData).Trim()
            ._descriptn3 = BusinessRules.ClassSchema(Of AD).GetSubData("_descriptn3", sunData).Trim()
            ._descriptn4 = BusinessRules.ClassSchema(Of AD).GetSubData("_descriptn4", sunData).Trim()
            ._serialNo = BusinessRules.ClassSchema(Of AD).GetSubData("_serialNo", sunData).TrimEnd()

            ' Dates are set through SmartDate.Text from the raw text, and read back through Text
            ' by the properties.
            ._purchaseDate.Text = BusinessRules.ClassSchema(Of AD).GetSubData("_purchaseDate", sunData).Trim()
            ._purchasePrice = BusinessRules.ClassSchema(Of AD).GetSubData("_purchasePrice", sunData).Trim()
            ._commissionDate.Text = BusinessRules.ClassSchema(Of AD).GetSubData("_commissionDate", sunData).Trim()
            ._insureValue = BusinessRules.ClassSchema(Of AD).GetSubData("_insureValue", sunData).Trim()
            ._insureDuePrd = BusinessRules.ClassSchema(Of AD).GetSubData("_insureDuePrd", sunData).Trim()
            ._insureDescr = BusinessRules.ClassSchema(Of AD).GetSubData("_insureDescr", sunData).Trim()

            ._decommisionDate.Text = BusinessRules.ClassSchema(Of AD).GetSubData("_decommisionDate", sunData).Trim()
            ._disposalDate.Text = BusinessRules.ClassSchema(Of AD).GetSubData("_disposalDate", sunData).Trim()
            ._disposalPrice = BusinessRules.ClassSchema(Of AD).GetSubData("_disposalPrice", sunData).Trim()
            ._disposalRef = BusinessRules.ClassSchema(Of AD).GetSubData("_disposalRef", sunData).Trim()
            ._maintenanceFreq = BusinessRules.ClassSchema(Of AD).GetSubData("_maintenanceFreq", sunData).Trim()
            ._maintenanceDesc = BusinessRules.ClassSchema(Of AD).GetSubData("_maintenanceDesc", sunData).Trim()
        End With


        Return info

    End Function

#End Region

End Class

''' <summary>
''' Shared cache of ADInfo items for the current business entity, with lookup helpers and validation
''' rules built on it.
''' </summary>
<Serializable()> _
Public Class ADInfoList
    Inherits Csla.ReadOnlyListBase(Of ADInfoList, ADInfo)

    Const STR_AD = "AD"
    Private Shared _list As ADInfoList
    ''' <summary>
    ''' Business entity code the cached list was loaded for; the fetch query filters on it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Exports every cached item whose "asset:page" id falls in the inclusive range Code_From to
    ''' Code_To, ordered by string comparison, and returns the number of rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(AD).ToString())
        Dim adp As New ObjectAdapter()
        For Each ai As ADInfo In GetADInfoList()
            ' Range test is on the id text, so with Code_From "A1" and Code_To "A2", "A1:P9"
            ' qualifies but "A2:P1" does not, because it sorts after "A2".
            If ai.ToString >= Code_From And ai.ToString <= Code_To Then
                ' Each match is reloaded as a full AD object by its id, so exported columns are
                ' AD's properties rather than ADInfo's.
                adp.Fill(dt, AD.GetBO(ai.ToString()))
            End If
        Next

        ' Drops the CSLA status columns from the table; the empty Catch lets the export go on when
        ' a column is absent.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' Attribute mapping makes WriteXml write each row as one element with its values as
        ' attributes.
        For Each colm As DataColumn In dt.Columns
            colm.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Private so instances come only through the data portal; records the entity code the fetch
    ''' will filter on.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

#Region "    Query by criteria "

    <Serializable()> _
    Private Class FilterCriteria

        Public Sub New()

        End Sub

    End Class

    Public Shared Function GetADInfoList() As ADInfoList

        ' Reloads when nothing is cached or the current business entity differs from the one the
        ' cache was built for.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = Csla.DataPortal.Fetch(Of ADInfoList)(New ADInfoList.FilterCriteria())
        End If
        Return _list
    End Function


    ''' <summary>
    ''' Input is passed through Nz and trimmed, then matched case-sensitively to AssetCode; returns
    ''' a new list with every page of that asset, empty if none.
    ''' </summary>
    Public Shared Function GetADInfoListByAssetCode(theAssetCode As String) As List(Of ADInfo)
        theAssetCode = StrUtilities.Nz(theAssetCode, String.Empty).Trim()
        Return GetADInfoList().Where(
                Function(info As ADInfo)
                    Return info.AssetCode.Equals(theAssetCode)
                End Function
            ).ToList()
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

#End Region

#Region " Data Access "
    ''' <summary>
    ''' List-changed events are paused and the read-only flag lifted so Add can run, then both are
    ''' restored once loading ends.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only rows of table "FDR" in the current entity are read.
            Dim data = From info In ctx.DataContext.SSRFMSCs _
                       Where info.SUN_TB = "FDR" _
                       And info.SUN_DB = _DTB

            Dim dr As ADInfo
            For Each d In data
                dr = ADInfo.GetADInfo(d)
                Me.Add(dr)
            Next
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Returns Nothing when no item has this exact "asset:page" id.
    ''' </summary>
    Public Shared Function GetADInfo(ByVal ADCode As String) As ADInfo
        Dim info As ADInfo = Nothing
        ContainsID(ADCode, info)
        Return info
    End Function

    Public Shared Function GetDescription(ByVal ADCode As String) As String
        ' Looks up twice; an unknown id gives an empty description.
        Return If(GetADInfo(ADCode) Is Nothing, String.Empty, GetADInfo(ADCode).Description)
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on the full id; the first match in list order is returned
    ''' through RetInfo, which is left unchanged when nothing matches.
    ''' </summary>
    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As ADInfo = Nothing) As Boolean
        Dim items = From info As ADInfo In GetADInfoList() _
                    Where info.ToString.Equals(ID)

        For Each i As ADInfo In items
            RetInfo = i
            Return True
        Next i

        Return False
    End Function

    ''' <summary>
    ''' Matches on asset code alone, so the first page found for that asset is returned.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As ADInfo = Nothing) As Boolean
        Dim items = From info As ADInfo In GetADInfoList() _
                    Where info.AssetCode.Equals(Code)

        For Each i As ADInfo In items
            RetInfo = i
            Return True
        Next i

        Return False
    End Function

    ''' <summary>
    ''' CSLA validation rule: reads the rule's property from the target by name and passes only when
    ''' that value is a known asset code.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim Site_Code As String = CallByName(Target, e.PropertyName, CallType.Get)

        If ContainsCode(Site_Code) Then
            Return True
        Else
            ' The NOSUCHITEM message is formatted with the AD resource text and the rejected
            ' value.
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(STR_AD), Site_Code)
            Return False
        End If
    End Function

#End Region

End Class

End Namespace
