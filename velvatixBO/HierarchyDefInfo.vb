' HierarchyDefInfo is a read-only record of one hierarchy definition, and HierarchyDefInfoList
' loads and caches every such record for the current business entity. The list's DataPortal_Fetch
' reads rows from velvatix_RFMSC for the current BE code and section "HIE" and builds one
' HierarchyDefInfo per row. Each record's fields come from the attributes of the root element of
' the decompressed XML in PSM_DATA. Lookups run GetHierarchyDefInfo, then ContainsCode, then
' GetHierarchyDefDic, then GetHierarchyDefInfoList, then DataPortal_Fetch. The shared list and
' dictionary are rebuilt when CurrentBECode changes or InvalidateCache runs. MapObjectToHierachy
' uses the stored field names to copy values from any object onto a Hierarchy.
Imports System.Linq.Expressions
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

''' <summary>
''' Immutable after construction. Every field is filled only in the data-reader constructor, or only
''' the key by EmptyHierarchyDefInfo.
''' </summary>
<Serializable()> _
Public Class HierarchyDefInfo
    Inherits ReadOnlyBase(Of HierarchyDefInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo
    Implements velvatix.BO.IDocLink

    Private _dtb As String = String.Empty
    ''' <summary>
    ''' Record key taken from KEY_FIELDS. It is used as the CSLA id, as IInfo.Code, as the
    ''' dictionary key in the list cache, in CompareTo and in the DOL reference.
    ''' </summary>
    Private _hierarchyDef As String = String.Empty
    Private _name As String = String.Empty
    ''' <summary>
    ''' Passed to LanletecAPI.GetIEnumerable by GetNodes and exposed as IInfo.LookUp.
    ''' </summary>
    Private _nodeSource As String = String.Empty
    Private _code As String = String.Empty
    Private _desc As String = String.Empty
    ''' <summary>
    ''' _hNc0 to _hNc9 and _value1 to _value5 each hold the name of a source-object entry.
    ''' GetMappingDictionary pairs each one with the Hierarchy property of the same position name.
    ''' </summary>
    Private _hNc0 As String = String.Empty
    Private _hNc1 As String = String.Empty
    Private _hNc2 As String = String.Empty
    Private _hNc3 As String = String.Empty
    Private _hNc4 As String = String.Empty
    Private _hNc5 As String = String.Empty
    Private _hNc6 As String = String.Empty
    Private _hNc7 As String = String.Empty
    Private _hNc8 As String = String.Empty
    Private _hNc9 As String = String.Empty
    Private _value1 As String = String.Empty
    Private _value2 As String = String.Empty
    Private _value3 As String = String.Empty
    Private _value4 As String = String.Empty
    Private _value5 As String = String.Empty
    ''' <summary>
    ''' Raw stored text. Only the ShowCheckBoxes property interprets it.
    ''' </summary>
    Private _showCheckBoxes As String = String.Empty
    ''' <summary>
    ''' Captions are returned by GetCaptionDictionary, keyed by the matching Hierarchy property
    ''' name.
    ''' </summary>
    Private _hNc0Caption As String = String.Empty
    Private _hNc1Caption As String = String.Empty
    Private _hNc2Caption As String = String.Empty
    Private _hNc3Caption As String = String.Empty
    Private _hNc4Caption As String = String.Empty
    Private _hNc5Caption As String = String.Empty
    Private _hNc6Caption As String = String.Empty
    Private _hNc7Caption As String = String.Empty
    Private _hNc8Caption As String = String.Empty
    Private _hNc9Caption As String = String.Empty
    Private _value1Caption As String = String.Empty
    Private _value2Caption As String = String.Empty
    Private _value3Caption As String = String.Empty
    Private _value4Caption As String = String.Empty
    Private _value5Caption As String = String.Empty


    Public ReadOnly Property Dtb() As String
        Get
            Return _dtb
        End Get
    End Property

    ''' <summary>
    ''' IInfo.Code returns the record key, not the Code property. GetHierarchyDefDic keys its
    ''' dictionary by this value.
    ''' </summary>
    Private ReadOnly Property IInfo_Code() As String Implements Helper.IInfo.Code
        Get
            Return _hierarchyDef
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property NodeSource() As String
        Get
            Return _nodeSource
        End Get
    End Property

    ''' <summary>
    ''' This is the stored _code attribute, which maps to the Hierarchy "HCode" property.
    ''' TransferOut filters on this value rather than on the key.
    ''' </summary>
    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property
    Public ReadOnly Property Desc() As String
        Get
            Return _desc
        End Get
    End Property
    Public ReadOnly Property HNc0() As String
        Get
            Return _hNc0
        End Get
    End Property
    Public ReadOnly Property HNc1() As String
        Get
            Return _hNc1
        End Get
    End Property
    Public ReadOnly Property HNc2() As String
        Get
            Return _hNc2
        End Get
    End Property
    Public ReadOnly Property HNc3() As String
        Get
            Return _hNc3
        End Get
    End Property
    Public ReadOnly Property HNc4() As String
        Get
            Return _hNc4
        End Get
    End Property
    Public ReadOnly Property HNc5() As String
        Get
            Return _hNc5
        End Get
    End Property
    Public ReadOnly Property HNc6() As String
        Get
            Return _hNc6
        End Get
    End Property
    Public ReadOnly Property HNc7() As String
        Get
            Return _hNc7
        End Get
    End Property
    Public ReadOnly Property HNc8() As String
        Get
            Return _hNc8
        End Get
    End Property
    Public ReadOnly Property HNc9() As String
        Get
            Return _hNc9
        End Get
    End Property
    Public ReadOnly Property Value1() As String
        Get
            Return _value1
        End Get
    End Property
    Public ReadOnly Property Value2() As String
        Get
            Return _value2
        End Get
    End Property
    Public ReadOnly Property Value3() As String
        Get
            Return _value3
        End Get
    End Property
    Public ReadOnly Property Value4() As String
        Get
            Return _value4
        End Get
    End Property
    Public ReadOnly Property Value5() As String
        Get
            Return _value5
        End Get
    End Property
    Public ReadOnly Property ShowCheckBoxes() As Boolean
        Get
            ' Tests the raw text against the pattern "^Y|^1", so values such as "Y", "Yes" or "1"
            ' count as true. An empty value, which is also what an empty placeholder holds, counts
            ' as false.
            Return _showCheckBoxes.MatchesRegExp("^Y|^1", True)
        End Get
    End Property
    Public ReadOnly Property HNc0Caption() As String
        Get
            Return _hNc0Caption
        End Get
    End Property
    Public ReadOnly Property HNc1Caption() As String
        Get
            Return _hNc1Caption
        End Get
    End Property
    Public ReadOnly Property HNc2Caption() As String
        Get
            Return _hNc2Caption
        End Get
    End Property
    Public ReadOnly Property HNc3Caption() As String
        Get
            Return _hNc3Caption
        End Get
    End Property
    Public ReadOnly Property HNc4Caption() As String
        Get
            Return _hNc4Caption
        End Get
    End Property
    Public ReadOnly Property HNc5Caption() As String
        Get
            Return _hNc5Caption
        End Get
    End Property
    Public ReadOnly Property HNc6Caption() As String
        Get
            Return _hNc6Caption
        End Get
    End Property
    Public ReadOnly Property HNc7Caption() As String
        Get
            Return _hNc7Caption
        End Get
    End Property
    Public ReadOnly Property HNc8Caption() As String
        Get
            Return _hNc8Caption
        End Get
    End Property
    Public ReadOnly Property HNc9Caption() As String
        Get
            Return _hNc9Caption
        End Get
    End Property
    Public ReadOnly Property Value1Caption() As String
        Get
            Return _value1Caption
        End Get
    End Property
    Public ReadOnly Property Value2Caption() As String
        Get
            Return _value2Caption
        End Get
    End Property
    Public ReadOnly Property Value3Caption() As String
        Get
            Return _value3Caption
        End Get
    End Property
    Public ReadOnly Property Value4Caption() As String
        Get
            Return _value4Caption
        End Get
    End Property
    Public ReadOnly Property Value5Caption() As String
        Get
            Return _value5Caption
        End Get
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two instances with the same key are
    ''' treated as the same item.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _hierarchyDef
    End Function

    ''' <summary>
    ''' Trims both sides and compares the key with the argument's string form using VB string
    ''' operators. A Nothing argument throws on ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer _
            Implements IComparable.CompareTo
        Dim Dummy As String = IDObject.ToString
        Dim s As String = Dummy.Trim
        If _hierarchyDef.Trim < s Then
            Return -1
        ElseIf _hierarchyDef.Trim > s Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public ReadOnly Property LookUp() As String _
   Implements Helper.IInfo.LookUp
        Get
            Return _nodeSource
        End Get
    End Property
    Public ReadOnly Property Description() As String _
       Implements Helper.IInfo.Description
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Although this is an instance method, it clears the shared list cache, so every caller
    ''' refetches on its next access.
    ''' </summary>
    Public Sub InvalidateCache()
        HierarchyDefInfoList.InvalidateCache()
    End Sub

#Region "CONSTRUCTORS"

    Friend Shared Function GetHierarchyDefInfo(ByVal dr As Csla.Data.SafeDataReader) As HierarchyDefInfo
        Return New HierarchyDefInfo(dr)
    End Function
    ''' <summary>
    ''' Builds a placeholder that holds only the key. All other fields stay empty, so its mapping
    ''' dictionary is empty and ShowCheckBoxes is false.
    ''' </summary>
    Friend Shared Function EmptyHierarchyDefInfo(Optional ByVal pHierarchyDef As String = "") As HierarchyDefInfo
        Dim item As New HierarchyDefInfo
        With item
            ._hierarchyDef = pHierarchyDef
        End With
        Return item
    End Function

    ''' <summary>
    ''' KEY_FIELDS is read and PSM_DATA is decompressed before the Try block, so failures in those
    ''' steps propagate to DataPortal_Fetch. Only XML parsing and attribute reads are logged and
    ''' absorbed.
    ''' </summary>
    Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
        Dim XmlData As String
        Dim keyFields As String = dr.GetString("KEY_FIELDS").TrimEnd
        XmlData = Compressor.Decompress(dr.GetString("PSM_DATA").TrimEnd)

        Try
            ' The key is assigned first, so a record whose XML fails to parse still keeps its key
            ' and can still be found in the cache with empty fields.
            _hierarchyDef = keyFields
            Dim x As XElement
            x = XElement.Parse(XmlData)

            ' Attributes are read from the root element only, and a missing attribute yields
            ' Nothing from the XML axis. Trailing spaces are trimmed from every value.
            _name = DNz(x.@_name, String.Empty).TrimEnd
            _nodeSource = DNz(x.@_nodeSource, String.Empty).TrimEnd
            _code = DNz(x.@_code, String.Empty).TrimEnd
            _desc = DNz(x.@_desc, String.Empty).TrimEnd
            _hNc0 = DNz(x.@_hNc0, String.Empty).TrimEnd
            _hNc1 = DNz(x.@_hNc1, String.Empty).TrimEnd
            _hNc2 = DNz(x.@_hNc2, String.Empty).TrimEnd
            _hNc3 = DNz(x.@_hNc3, String.Empty).TrimEnd
            _hNc4 = DNz(x.@_hNc4, String.Empty).TrimEnd
            _hNc5 = DNz(x.@_hNc5, String.Empty).TrimEnd
            _hNc6 = DNz(x.@_hNc6, String.Empty).TrimEnd
            _hNc7 = DNz(x.@_hNc7, String.Empty).TrimEnd
            _hNc8 = DNz(x.@_hNc8, String.Empty).TrimEnd
            _hNc9 = DNz(x.@_hNc9, String.Empty).TrimEnd
            _value1 = DNz(x.@_value1, String.Empty).TrimEnd
            _value2 = DNz(x.@_value2, String.Empty).TrimEnd
            _value3 = DNz(x.@_value3, String.Empty).TrimEnd
            _value4 = DNz(x.@_value4, String.Empty).TrimEnd
            _value5 = DNz(x.@_value5, String.Empty).TrimEnd

            _hNc0Caption = DNz(x.@_hNc0Caption, String.Empty).TrimEnd
            _hNc1Caption = DNz(x.@_hNc1Caption, String.Empty).TrimEnd
            _hNc2Caption = DNz(x.@_hNc2Caption, String.Empty).TrimEnd
            _hNc3Caption = DNz(x.@_hNc3Caption, String.Empty).TrimEnd
            _hNc4Caption = DNz(x.@_hNc4Caption, String.Empty).TrimEnd
            _hNc5Caption = DNz(x.@_hNc5Caption, String.Empty).TrimEnd
            _hNc6Caption = DNz(x.@_hNc6Caption, String.Empty).TrimEnd
            _hNc7Caption = DNz(x.@_hNc7Caption, String.Empty).TrimEnd
            _hNc8Caption = DNz(x.@_hNc8Caption, String.Empty).TrimEnd
            _hNc9Caption = DNz(x.@_hNc9Caption, String.Empty).TrimEnd
            _value1Caption = DNz(x.@_value1Caption, String.Empty).TrimEnd
            _value2Caption = DNz(x.@_value2Caption, String.Empty).TrimEnd
            _value3Caption = DNz(x.@_value3Caption, String.Empty).TrimEnd
            _value4Caption = DNz(x.@_value4Caption, String.Empty).TrimEnd
            _value5Caption = DNz(x.@_value5Caption, String.Empty).TrimEnd

            _showCheckBoxes = DNz(x.@_showCheckBoxes, String.Empty).TrimEnd

        Catch ex As Exception
            ' After a logged failure the object is still returned and added to the list. Fields
            ' read before the failing step keep their values, and the rest stay empty.
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This constructor is used only by EmptyHierarchyDefInfo.
    ''' </summary>
    Private Sub New()
        ' require use of factory method
    End Sub
#End Region
 
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' Produces "<transtype>#<key>". Get_TransType supplies the part before the "#".
        Return String.Format("{0}#{1}", Get_TransType(), _hierarchyDef)
    End Function
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        ' Derives the trans type from the runtime type name via Leaf.
        Return String.Format(Leaf(Me.GetType.ToString))
    End Function


    Public Function GetNodes() As IEnumerable
        Return LanletecAPI.GetIEnumerable(_nodeSource)
    End Function

    ''' <summary>
    ''' Always holds 15 entries, one per mappable Hierarchy property, including entries whose
    ''' caption is empty. This differs from GetMappingDictionary, which drops empty entries.
    ''' </summary>
    Public Function GetCaptionDictionary() As Dictionary(Of String, String)
        Dim Caps As New Dictionary(Of String, String)
        Caps.Add("HNc0", _hNc0Caption)
        Caps.Add("HNc1", _hNc1Caption)
        Caps.Add("HNc2", _hNc2Caption)
        Caps.Add("HNc3", _hNc3Caption)
        Caps.Add("HNc4", _hNc4Caption)
        Caps.Add("HNc5", _hNc5Caption)
        Caps.Add("HNc6", _hNc6Caption)
        Caps.Add("HNc7", _hNc7Caption)
        Caps.Add("HNc8", _hNc8Caption)
        Caps.Add("HNc9", _hNc9Caption)

        Caps.Add("Value1", _value1Caption)
        Caps.Add("Value2", _value2Caption)
        Caps.Add("Value3", _value3Caption)
        Caps.Add("Value4", _value4Caption)
        Caps.Add("Value5", _value5Caption)

        Return Caps
    End Function

#Region "MAP"

    ''' <summary>
    ''' Maps Hierarchy property names to source entry names and skips any empty source name. For
    ''' example, if _hNc0 is "Region", the entry "HNc0" to "Region" is added, and _code and _desc go
    ''' under "HCode" and "Descriptn".
    ''' </summary>
    Private Function GetMappingDictionary() As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)
        If Not String.IsNullOrEmpty(_code) Then dic.Add("HCode", _code)
        If Not String.IsNullOrEmpty(_desc) Then dic.Add("Descriptn", _desc)
        If Not String.IsNullOrEmpty(_hNc0) Then dic.Add("HNc0", _hNc0)
        If Not String.IsNullOrEmpty(_hNc1) Then dic.Add("HNc1", _hNc1)
        If Not String.IsNullOrEmpty(_hNc2) Then dic.Add("HNc2", _hNc2)
        If Not String.IsNullOrEmpty(_hNc3) Then dic.Add("HNc3", _hNc3)
        If Not String.IsNullOrEmpty(_hNc4) Then dic.Add("HNc4", _hNc4)
        If Not String.IsNullOrEmpty(_hNc5) Then dic.Add("HNc5", _hNc5)
        If Not String.IsNullOrEmpty(_hNc6) Then dic.Add("HNc6", _hNc6)
        If Not String.IsNullOrEmpty(_hNc7) Then dic.Add("HNc7", _hNc7)
        If Not String.IsNullOrEmpty(_hNc8) Then dic.Add("HNc8", _hNc8)
        If Not String.IsNullOrEmpty(_hNc9) Then dic.Add("HNc9", _hNc9)
        If Not String.IsNullOrEmpty(_value1) Then dic.Add("Value1", _value1)
        If Not String.IsNullOrEmpty(_value2) Then dic.Add("Value2", _value2)
        If Not String.IsNullOrEmpty(_value3) Then dic.Add("Value3", _value3)
        If Not String.IsNullOrEmpty(_value4) Then dic.Add("Value4", _value4)
        If Not String.IsNullOrEmpty(_value5) Then dic.Add("Value5", _value5)
        Return dic
    End Function

    ''' <summary>
    ''' If either argument is Nothing, the method returns without changing anything.
    ''' </summary>
    Friend Sub MapObjectToHierachy(ByVal obj As Object, ByVal hier As Hierarchy)
        Dim caption As Dictionary(Of String, String)
        Dim dic As Dictionary(Of String, String)

        If obj Is Nothing OrElse hier Is Nothing Then Exit Sub
        caption = GetMappingDictionary()
        ' Flattens the source object into a name-to-value dictionary, which is then read through
        ' the source entry names.
        dic = BOFactory.Obj2Dictionary(obj)

        If caption.Count > 0 Then
            For Each de In caption
                Dim Key = de.Key
                Dim value = de.Value

                ' Only values found for the entry name are written, so any Hierarchy property
                ' without a match keeps its existing value.
                Dim val = dic.GetValueByKey(value)
                If val IsNot Nothing Then DataMapper.SetPropertyValue(hier, Key, val)

            Next
        End If

    End Sub

#End Region

End Class


''' <summary>
''' Read-only list of every hierarchy definition for the current BE code. It is cached in shared
''' fields and served through the shared accessors below.
''' </summary>
<Serializable()> _
Public Class HierarchyDefInfoList
    Inherits ReadOnlyListBase(Of HierarchyDefInfoList, HierarchyDefInfo)

#Region "STATICS"

    ''' <summary>
    ''' Section value in VELVATIX_TB that marks hierarchy definition rows.
    ''' </summary>
    Private Const _SUNTB As String = "HIE"


    ''' <summary>
    ''' _list and _hierarchydefDic are cached independently. _DTB is the BE code _list was fetched
    ''' for and is also the query parameter, and _dicDTB is the BE code the dictionary was built
    ''' for.
    ''' </summary>
    Private Shared _list As HierarchyDefInfoList
    Private Shared _hierarchydefDic As Dictionary(Of String, HierarchyDefInfo)
    Private Shared _DTB As String = String.Empty
    Private Shared _dicDTB As String = String.Empty
    ''' <summary>
    ''' DataPortal_Fetch locks on this object so concurrent fetches fill their lists one at a time.
    ''' </summary>
    Private Shared _lockObj As Object = New Object

    ''' <summary>
    ''' Exports every definition whose Code lies in the inclusive range from Code_From to Code_To,
    ''' using string order. For example, the range "A" to "C" includes "B" and "C" but excludes
    ''' "C1", because "C1" sorts after "C".
    ''' </summary>
    Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer

        Dim Hierarchydef As DataTable = New DataTable(GetType(HierarchyDef).ToString)
        Dim adp As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        For Each item As HierarchyDefInfo In GetHierarchyDefInfoList

            If item.Code >= Code_From AndAlso item.Code <= Code_To Then
                ' Loads the full HierarchyDef business object through the item's string form and
                ' adds it as a row via ObjectAdapter.
                adp.Fill(Hierarchydef, BO.HierarchyDef.GetBO(item.ToString))
            End If
        Next

        ' Removes CSLA state columns so they are not exported. If any removal throws, the
        ' remaining removals in the block are skipped and the error is ignored.
        Try
            Hierarchydef.Columns.Remove("IsNew")
            Hierarchydef.Columns.Remove("IsValid")
            Hierarchydef.Columns.Remove("IsSavable")
            Hierarchydef.Columns.Remove("IsDeleted")
            Hierarchydef.Columns.Remove("IsDirty")
            Hierarchydef.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' Writing every column as an attribute puts each row on one XML element.
        For Each col As DataColumn In Hierarchydef.Columns
            col.ColumnMapping = MappingType.Attribute
        Next

        Hierarchydef.WriteXml(FileName)
        ' Returns the number of exported rows, which is 0 when no Code falls in the range.
        Return Hierarchydef.Rows.Count

    End Function


    ''' <summary>
    ''' Clears the cache first so the report reflects current database rows. The result is a list
    ''' that holds one DataTable built from every record.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()
        Dim _List As List(Of HierarchyDefInfo) = GetHierarchyDefInfoList.ToList
        Dim shredder As New ObjectShredder(Of HierarchyDefInfo)
        Dim Result = New List(Of DataTable)
        Result.Add(shredder.Shred(_List, Nothing, LoadOption.OverwriteChanges))
        Return Result
    End Function


    ''' <summary>
    ''' DataPortal creates the list through this constructor. It captures the current BE code, which
    ''' DataPortal_Fetch then uses as its query parameter.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Always returns an item. An unknown code yields an empty placeholder that carries only the
    ''' given key, so callers must use ContainsCode to check whether the code exists.
    ''' </summary>
    Public Shared Function GetHierarchyDefInfo(ByVal pHierarchyDef As String) As HierarchyDefInfo
        Dim Item As HierarchyDefInfo = HierarchyDefInfo.EmptyHierarchyDefInfo(pHierarchyDef)
        ContainsCode(pHierarchyDef, Item)
        Return Item
    End Function
    ''' <summary>
    ''' Returns the record's name, or an empty string when the code is unknown.
    ''' </summary>
    Public Shared Function GetDescription(ByVal pHierarchyDef As String) As String
        Dim item As HierarchyDefInfo
        item = GetHierarchyDefInfo(pHierarchyDef)
        Return item.Description
    End Function

    Public Shared Function GetHierarchyDefInfoList() As HierarchyDefInfoList
        ' Refetches when nothing is cached or when CurrentBECode differs from the code the cached
        ' list was loaded for.
        If _list Is Nothing Or Not _DTB = velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of HierarchyDefInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Clears both caches. The next access rebuilds the list and then the dictionary.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
        _hierarchydefDic = Nothing
    End Sub

    ''' <summary>
    ''' Matches the key exactly with the default case-sensitive comparer, and keys have trailing
    ''' spaces trimmed. RetInfo is set to a placeholder first, so it is never Nothing on return.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pHierarchyDef As String, Optional ByRef RetInfo As HierarchyDefInfo = Nothing) As Boolean
        RetInfo = HierarchyDefInfo.EmptyHierarchyDefInfo(pHierarchyDef)
        If GetHierarchyDefDic.ContainsKey(pHierarchyDef) Then
            RetInfo = GetHierarchyDefDic.Item(pHierarchyDef)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' CSLA validation rule that reads the validated property by name through late binding. An
    ''' empty value passes, so this rule checks only that a given code exists and does not require
    ''' one.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' Get the value being validated.
        Dim pHierarchyDef As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(pHierarchyDef) Then Return True
        If ContainsCode(pHierarchyDef) Then
            Return True
        Else
            ' Value is not valid.
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("HierarchyDef"), pHierarchyDef)
            Return False
        End If
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Has no members. It exists only to select the DataPortal_Fetch overload.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As HierarchyDefInfoList.FilterCriteria)
        Dim Info As HierarchyDefInfo
        SyncLock _lockObj
            ' Change events are turned off during the bulk load, and IsReadOnly is lifted
            ' temporarily because Add is refused while the list is read-only. Both settings are
            ' restored after loading.
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False


            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cmd = cn.CreateSQLCommand()
                    cmd.CommandType = CommandType.Text

                    ' Loads every row for the captured BE code whose section is "HIE".
                    cmd.CommandText = "SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB"
                    cmd.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                    cmd.Parameters.AddWithValue("@VELVATIX_TB", _SUNTB)

                    Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader())

                        While dr.Read
                            ' Each row becomes one record. A row with bad XML still adds a record
                            ' that holds only its key.
                            Info = HierarchyDefInfo.GetHierarchyDefInfo(dr)
                            Me.Add(Info)
                        End While
                    End Using
                End Using
            End Using


            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End SyncLock
    End Sub
#End Region

#Region "Help"
    Private Shared Function GetHierarchyDefDic() As Dictionary(Of String, HierarchyDefInfo)
        ' Rebuilt from the list when absent or when the BE code changed, which may itself trigger
        ' a fetch of the list. Two rows with the same trimmed key make Add throw.
        If _hierarchydefDic Is Nothing OrElse Not _dicDTB = velvatixContext.CurrentBECode Then
            _hierarchydefDic = New Dictionary(Of String, HierarchyDefInfo)
            _dicDTB = velvatixContext.CurrentBECode
            For Each item As HierarchyDefInfo In GetHierarchyDefInfoList()
                _hierarchydefDic.Add(CType(item, Helper.IInfo).Code, item)
            Next
        End If
        Return _hierarchydefDic
    End Function

#End Region


End Class
