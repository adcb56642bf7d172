' Loads and caches template records of kind FLX or RTF from velvatix_RFMSC for the current
' business entity, and offers lookup, validation, export and version listing over them. TMPLInfo
' is a read-only row built from a SafeDataReader. TMPLInfoList keeps those rows in a shared cache
' tied to velvatixContext.CurrentBECode, which GetTMPLInfoList refetches when no list is held or
' the entity has changed. GetTMPLDic indexes the cached list by code for ContainsCode, GetTMPLInfo
' and GetDescription, and InvalidateCache clears both the list and the index. GetTemplateVersions
' runs its own query for FLB or RTB rows whose keys extend a template's code.
Imports velvatix.Helper
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Xml.Linq
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Data


''' <summary>
''' Read-only template record from velvatix_RFMSC. Lookup holds the kind read from VELVATIX_TB,
''' either FLX or RTF.
''' </summary>
<Serializable()> _
Public Class TMPLInfo
    Inherits ReadOnlyBase(Of TMPLInfo)
    Implements IComparable
    Implements IInfo
#Region "Business Code"
    Private _templateCode As String = String.Empty
    Private _timeStampt As String = String.Empty
    Private _updated As New SmartDate
    Private _close As String = String.Empty
    Private _lookup As String = String.Empty

    Public ReadOnly Property TemplateCode() As String
        Get
            Return _templateCode
        End Get
    End Property

    Public ReadOnly Property TimeStampt() As String
        Get
            Return _timeStampt
        End Get
    End Property

    ''' <summary>
    ''' Returns the SmartDate's text as set from the UPDATED column, not a parsed date.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property

    Public ReadOnly Property Close() As Boolean
        Get
            Return _close.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

#End Region
    ' Used for data binding to a control
    Protected Overrides Function GetIdValue() As Object
        Return _templateCode
    End Function

    ''' <summary>
    ''' Compares trimmed codes with VB string operators, so "A01 " equals "A01". A Nothing argument
    ''' throws on ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim compareObject As String = IDObject.ToString
        Dim iCompare As String = compareObject.Trim

        If _templateCode.Trim < iCompare Then Return -1
        If _templateCode.Trim > iCompare Then Return 1
        Return 0
    End Function

#Region "Implements IInfo"
    ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _templateCode
        End Get
    End Property
    ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    ''' <summary>
    ''' Any kind other than "RTF", including FLX or an empty lookup, is described as an Excel
    ''' template. The text is localized through the resource proxy.
    ''' </summary>
    ReadOnly Property Description() As String Implements IInfo.Description
        Get
            If _lookup <> "RTF" Then
                Return SatResourceProxy.ResStr("Excel Template")
            Else
                Return SatResourceProxy.ResStr("Word template")
            End If
        End Get
    End Property
    Sub InvalidateCache()
        TMPLInfoList.InvalidateCache()
    End Sub
#End Region
#Region "Stuff"
    Friend Shared Function GetTMPLInfo(ByVal dr As SafeDataReader) As TMPLInfo
        Return New TMPLInfo(dr)
    End Function

    ''' <summary>
    ''' Only the template code is set and every other field keeps its empty default, so Close reads
    ''' False and Description reports an Excel template.
    ''' </summary>
    Friend Shared Function EmptyTMPLInfo(Optional ByVal pDtb As String = "", Optional ByVal pTemplateCode As String = "") As TMPLInfo
        Dim rdrec As New TMPLInfo
        With rdrec
            ._templateCode = pTemplateCode
        End With
        Return rdrec
    End Function

    Private Sub New(ByVal dr As SafeDataReader)
        ' Trailing blanks are trimmed so codes read here match the keys GetTMPLDic builds and the
        ' codes callers pass in.
        _templateCode = dr.GetString("KEY_FIELDS").TrimEnd()
        _timeStampt = dr.GetString("TIME_STAMPT").TrimEnd()
        _updated.Text = dr.GetString("UPDATED").TrimEnd()
        _lookup = dr.GetString("VELVATIX_TB").TrimEnd()
    End Sub

    Private Sub New()
        ' require use of factory methods
    End Sub
#End Region
#Region "Version Interface"
    Public Function GetTemplateVersions() As List(Of SimpleInfo)
        Dim _dtb As DataTable
        Dim _retlist As New List(Of SimpleInfo)

        Dim _sql As String = String.Empty
        Dim ns As XNamespace = XNamespace.Get("")
        Dim node_Script As XName = ns.GetName("Script")

        ' FLX templates keep their versions in FLB rows and other kinds in RTB rows. The LIKE
        ' pattern code + "_%" matches keys that start with the code and have at least one more
        ' character, so "INV" matches "INV_1" or "INV2" but not "INV". Single quotes are doubled
        ' before each value is embedded.
        If LookUp = "FLX" Then
            Dim xElement As New XElement(node_Script)
            xElement.Add("SELECT  KEY_FIELDS,  LOOKUP, UPDATED FROM velvatix_RFMSC " & vbLf & "                             WHERE VELVATIX_DB='")
            xElement.Add(velvatixContext.CurrentBECode.Replace("'", "''"))
            xElement.Add("' AND VELVATIX_TB='FLB' AND KEY_FIELDS like N'")
            xElement.Add(TemplateCode.Replace("'", "''"))
            xElement.Add("_%'")
            ' XElement.Value joins the added text nodes into one SQL string.
            _sql = xElement.Value.Trim
        Else
            Dim xElement As New XElement(node_Script)
            xElement.Add("SELECT  KEY_FIELDS,  LOOKUP, UPDATED FROM velvatix_RFMSC " & vbLf & "                             WHERE VELVATIX_DB='")
            xElement.Add(velvatixContext.CurrentBECode.Replace("'", "''"))
            xElement.Add("' AND VELVATIX_TB='RTB' AND KEY_FIELDS like N'")
            xElement.Add(TemplateCode.Replace("'", "''"))
            xElement.Add("_%'")
            _sql = xElement.Value.Trim
        End If
        _dtb = velvatix.Helper.SQLCommander.Extract(_sql, "", 0)
        For Each _row As DataRow In _dtb.Rows
            Dim _info As New SimpleInfo
            _info._Code = _row(0).ToString.Trim
            ' Columns arrive in SELECT order: 0 KEY_FIELDS, 1 LOOKUP, 2 UPDATED. Version rows hold
            ' the date in UPDATED and the time in LOOKUP, so SimpleInfo gets "yyyy-MM-dd" in
            ' LookUp and "HH:mm:ss" in Description.
            _info._LookUp = SmartDate.Parse(_row(2).ToString).ToString("yyyy-MM-dd")
            _info._Description = SmartTime.Parse(_row(1).ToString).ToString("HH:mm:ss")
            _retlist.Add(_info)
        Next
        Return _retlist
    End Function
#End Region
End Class
#Region "TMPLInfoList"
<Serializable()> _
Public Class TMPLInfoList
    Inherits ReadOnlyListBase(Of TMPLInfoList, TMPLInfo)
    Implements IQueryWorkSheet

#Region " Business Methods "
    Private Const _FLX As String = "FLX"
    Private Const _RTF As String = "RTF"
    ''' <summary>
    ''' _DTB names the entity that the shared _list and _tmplDic were loaded for. All of these
    ''' fields are shared by every caller in the process.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _list As TMPLInfoList
    Private Shared _tmplDic As Dictionary(Of String, TMPLInfo)
    Private Shared _lockObj As New Object

#Region "Extension Interface"
#End Region
#End Region

   
    ''' <summary>
    ''' Writes the templates whose Code lies between Code_From and Code_To, inclusive by string
    ''' comparison, to an XML file and returns the exported row count. ObjectAdapter adds one row
    ''' per template from its properties.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim test As DataTable = New DataTable(GetType(TMPLInfo).ToString)
        Dim dataAdapter As ObjectAdapter = New ObjectAdapter
        For Each _tpInfo As TMPLInfo In GetTMPLInfoList()
            If _tpInfo.Code >= Code_From AndAlso _tpInfo.Code <= Code_To Then dataAdapter.Fill(test, _tpInfo)
        Next
        ' CSLA status columns are dropped from the export, and exceptions raised while removing
        ' them are swallowed.
        Try
            test.Columns.Remove("IsNew")
            test.Columns.Remove("IsValid")
            test.Columns.Remove("IsSavable")
            test.Columns.Remove("IsDeleted")
            test.Columns.Remove("IsDirty")
            test.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        For Each col As DataColumn In test.Columns
            ' Attribute mapping writes each value as an attribute of its row element instead of a
            ' child element.
            col.ColumnMapping = MappingType.Attribute
        Next
        test.WriteXml(FileName)
        Return test.Rows.Count
    End Function

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' The cache is cleared first so the report reflects the table as it is now. A single
        ' shredded table is returned in the list.
        Call InvalidateCache()
        Dim ltCources As List(Of TMPLInfo) = GetTMPLInfoList.ToList
        Dim shredder As ObjectShredder(Of TMPLInfo) = New ObjectShredder(Of TMPLInfo)()
        Dim tables As New List(Of DataTable)
        tables.Add(shredder.Shred(ltCources, Nothing, LoadOption.OverwriteChanges))
        Return tables
    End Function


    Private Sub New()
        ' _DTB is shared, so creating a list also changes which entity the cache is considered
        ' loaded for; a cache held for another entity is dropped first.
        If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()
        _DTB = velvatixContext.CurrentBECode
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' The result always comes from ContainsCode, which replaces ret by reference with the cached
    ''' record or an empty one carrying the requested code.
    ''' </summary>
    Public Shared Function GetTMPLInfo(ByVal pTemplateCode As String) As TMPLInfo
        Dim ret As TMPLInfo = TMPLInfo.EmptyTMPLInfo(pTemplateCode)
        If ContainsCode(pTemplateCode, ret) Then Return ret
        Return ret
    End Function

    Public Shared Function GetDescription(ByVal pTemplateCode As String) As String
        Return GetTMPLInfo(pTemplateCode).Description
    End Function

    Public Shared Function GetTMPLInfoList() As TMPLInfoList
        ' Refetches when no list is held or the current entity differs from the cached one.
        ' _tmplDic is cleared so GetTMPLDic rebuilds it from the new list.
        If _list Is Nothing Or _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _tmplDic = Nothing
            _list = DataPortal.Fetch(Of TMPLInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function

    Public Shared Function EmptyTMPLInfoList() As TMPLInfoList
        Return New TMPLInfoList()
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
        _tmplDic = Nothing
    End Sub

    ''' <summary>
    ''' RetInfo starts as an empty record for the code and is replaced only on a hit. With no hit
    ''' the function falls through and returns False.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pTemplateCode As String, Optional ByRef RetInfo As TMPLInfo = Nothing) As Boolean
        RetInfo = TMPLInfo.EmptyTMPLInfo(pTemplateCode:=pTemplateCode)
        If GetTMPLDic.ContainsKey(pTemplateCode) Then
            RetInfo = GetTMPLDic(pTemplateCode)
            Return True
        End If
    End Function

    ''' <summary>
    ''' CSLA rule method that reads the property named in e.PropertyName by late binding. An empty
    ''' code passes; an unknown one fails with a NOSUCHITEM message that names the template kind and
    ''' the code.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim _code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(_code) Then Return True
        If ContainsCode(_code) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("TMPL"), _code)
        Return False
    End Function
#Region "Data Access"
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Fetches are serialized on the shared lock. Events are off and the read-only flag is
        ' lifted so Add can fill the list, then both are restored.
        SyncLock _lockObj
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using _Tcnn As New SqlClient.SqlConnection(Database.LanletecConnection)
                _Tcnn.Open()
                Using _cmd As SqlCommand = _Tcnn.CreateCommand
                    _cmd.CommandType = CommandType.Text
                    Dim ns As XNamespace = XNamespace.Get("")
                    Dim node_SqlText As XName = ns.GetName("SqlText")
                    With _cmd
                        Dim xElement As New XElement(node_SqlText)
                        ' TIME_STAMPT is computed in SQL as UPDATED + LOOKUP. The filter keeps
                        ' only FLX and RTF rows for the entity in _DTB.
                        xElement.Add("SELECT UPDATED + LOOKUP as TIME_STAMPT,* FROM velvatix_RFMSC WHERE VELVATIX_DB='")
                        xElement.Add(_DTB.Replace("'", "''"))
                        xElement.Add("' AND (VELVATIX_TB='")
                        xElement.Add(_FLX)
                        xElement.Add("' OR VELVATIX_TB='")
                        xElement.Add(_RTF)
                        xElement.Add("' )")
                        .CommandText = xElement.Value.Trim
                    End With
                    Using dr As New SafeDataReader(_cmd.ExecuteReader)
                        While dr.Read
                            Dim info As TMPLInfo = TMPLInfo.GetTMPLInfo(dr)
                            Me.Add(info)
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End SyncLock
    End Sub

#End Region
    Private Shared Function GetTMPLDic() As Dictionary(Of String, TMPLInfo)

        ' GetTMPLInfoList must run first, because a refetch nulls _tmplDic and forces the rebuild
        ' below. A duplicate Code makes Add throw.
        Dim _current As TMPLInfoList = GetTMPLInfoList()
        If _tmplDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _tmplDic = New Dictionary(Of String, TMPLInfo)
            For Each info As TMPLInfo In _current
                _tmplDic.Add(info.Code, info)
            Next
        End If
        Return _tmplDic
    End Function


    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "Design"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "Tmpl_Browser"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        ' Command names this worksheet offers, in display order.
        Return {"Download", "Upload", "Seperator", "Delete"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return "velvatix.BO.SQLBuilder.QD.Design"
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub

End Class
#End Region
