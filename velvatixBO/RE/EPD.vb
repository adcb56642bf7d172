' Manages one reference row, identified by an EPH id and a line number, with a Target and a Source
' text; EPDInfo is the read-only view of the same row used in lists. The factory methods wrap the
' two key parts in a Criteria, and the CSLA data portal routes it to Create, Fetch or Delete; Save
' checks state, clears the EPDInfoList cache and lets the base class pick Insert or Update. Key
' parts and data are packed into single strings through ClassSchema SetSubData and unpacked with
' GetSubData. Several methods accept a combined id of the form "ephId:lineNo" and split it with
' the same regex. The EPDInfoList cache is shared state, cleared on every Save and after each
' server-side portal call.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Text.RegularExpressions
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports System.Data.SqlClient
Imports System.Xml.XPath

Namespace RE
''' <summary>
''' Rows are stored in a shared table, partitioned by the business-entity code in _DTB and tagged in
''' VELVATIX_TB with STR_EPD. Every read, write, delete and duplicate check filters on both.
''' </summary>
<Serializable()> _
Public Class EPD
    Inherits BusinessBase(Of EPD)
    Implements velvatix.Helper.IGenPartObject, IComparable
    ''' <summary>
    ''' Filled in the private constructor from the current business-entity code. KeyDuplicated is
    ''' Shared, so it reads the context directly instead of this field.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Stored value of VELVATIX_TB; rows written under this tag are found only while it stays the
    ''' same.
    ''' </summary>
    Public Const STR_EPD = "PED"
#Region " Key Fields "

    'primary key
    Private _ephId As String = String.Empty
    ''' <summary>
    ''' Marks the key for data-bound designers as a primary key that is not an identity. The key has
    ''' no setter: only Create, Fetch and CloneEPD assign it.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property EphId() As String
        Get
            Return _ephId
        End Get
    End Property
    'second primary key
    Private _lineNo As String = String.Empty
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property
#End Region
#Region " Business Properties And Methods "
    ''' <summary>
    ''' Code and sub are never stored in the row; each load and create derives them from _ephId
    ''' through the EPH schema.
    ''' </summary>
    Private _ephCode As String = String.Empty
    Public ReadOnly Property EphCode() As String
        Get
            Return _ephCode
        End Get
    End Property
    Private _ephSub As String = String.Empty
    Public ReadOnly Property EphSub() As String
        Get
            Return _ephSub
        End Get
    End Property

    Private _target As String = String.Empty
    Public Property Target() As String
        Get
            Return _target
        End Get
        Set(ByVal value As String)
            ' Passing True makes CanWriteProperty throw when writing is not allowed. Nothing is
            ' turned into an empty string, so the field is never null, and assigning an equal
            ' value does not mark the object dirty.
            CanWriteProperty("Target", True)
            If value Is Nothing Then value = String.Empty
            If Not _target.Equals(value) Then
                _target = value
                PropertyHasChanged("Target")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the TargetObj of the matching EPH header looked up by code and sub, not this row's
    ''' own Target.
    ''' </summary>
    Public Function MyTarget() As String
        Return EPHInfoList.GetEPHInfo(_ephCode, _ephSub).TargetObj
    End Function

    Private _source As String = String.Empty
    Public Property Source() As String
        Get
            Return _source
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Source", True)
            If value Is Nothing Then value = String.Empty
            If Not _source.Equals(value) Then
                _source = value
                PropertyHasChanged("Source")
            End If
        End Set
    End Property

#End Region

#Region " Base Overrides "
    Protected Overrides Function GetIdValue() As Object
        ' Both parts are trimmed and joined by a colon, so " A1 " and "3" give "A1:3"; CompareTo,
        ' NewBO, GetBO and CloneEPD all parse this form.
        Return String.Format("{0}:{1}", _ephId.Trim, _lineNo.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim str = IDObject.ToString
        ' Matches the text before the first colon and the text after each colon. "A1:3" yields
        ' "A1" and "3"; "A1:" yields "A1" and an empty second part; a string with no colon yields
        ' one match, so mc(1) throws.
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(str, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim id1 = mc(0).Value.Trim
        Dim id2 = mc(1).Value.Trim
        ' Orders by EPH id, then by line number, with VB string comparison rather than numeric, so
        ' line "10" sorts before "9".
        If _ephId.Trim < id1 Then Return -1
        If _ephId.Trim > id1 Then Return 1
        If _lineNo.Trim < id2 Then Return -1
        If _lineNo.Trim > id2 Then Return 1
        Return 0
    End Function

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Rules come from the EPD schema's field list: required fields get StringRequired at priority
    ''' 0, fields with a pattern get RegExMatch at priority 1, and fields with a lookup category get
    ''' ContainsLiveCode at priority 2. Lower priority numbers run first.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each prop As ClassField In ClassSchema(Of EPD)._fieldList
            If prop.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, prop.FieldName, 0)
            If Not String.IsNullOrEmpty(prop.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs(prop.FieldName, prop.RegexPattern), 1)
            End If
            If CATMAPInfoList.ContainsCode(prop.FieldName, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, prop.FieldName, 2)
        Next
        MyBase.AddBusinessRules()
    End Sub

#End Region

    Private Sub New()
        ' require use of factory methods
        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Skips the duplicate check and DataPortal_Create, so the object has an empty key and no rules
    ''' have been checked.
    ''' </summary>
    Public Shared Function BlankEPD() As EPD
        Return New EPD()
    End Function

    Public Shared Function NewEPD(ByVal pEphId As String, ByVal pLineNo As String) As EPD
        ' An existing key in the current entity raises a SecurityException built from the NOACCESS
        ' text, not a validation error.
        If KeyDuplicated(pEphId, pLineNo) Then Throw New Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("EPD")))
        Return DataPortal.Create(Of EPD)(New Criteria(pEphId, pLineNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As EPD
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim id1 = mc(0).Value.Trim
        Dim id2 = mc(1).Value.Trim
        Return NewEPD(id1, id2)
    End Function

    Public Shared Function GetEPD(ByVal pEphId As String, ByVal pLineNo As String) As EPD
        ' When no row matches, the loop in DataPortal_Fetch never runs and the object comes back
        ' with empty fields instead of an error.
        Return DataPortal.Fetch(Of EPD)(New Criteria(pEphId, pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As EPD
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim id1 = mc(0).Value.Trim
        Dim id2 = mc(1).Value.Trim
        Return GetEPD(id1, id2)
    End Function

    Public Shared Sub DeleteEPD(ByVal pEphId As String, ByVal pLineNo As String)
        ' Deletes straight from the criteria without loading the object first.
        DataPortal.Delete(New Criteria(pEphId, pLineNo))
    End Sub

    ''' <summary>
    ''' ApplyEdit commits open edit levels before the save. The cache is cleared before MyBase.Save,
    ''' so it is cleared even if the save then fails.
    ''' </summary>
    Public Overloads Overrides Function Save() As EPD
        If Not Me.IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("EPD")))
        ApplyEdit()
        EPDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Public Function CloneEPD(ByVal ID As String) As EPD
        ' The base Clone copies the whole object, so Target, Source and _DTB carry over into the
        ' copy.
        Dim obj As EPD = MyBase.Clone
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim id1 = mc(0).Value.Trim
        Dim id2 = mc(1).Value.Trim
        ' Only the key, and the header code and sub derived from it, are replaced. MarkNew makes
        ' the next save take the insert path, and the rules are rechecked against the new key.
        obj._ephId = id1
        obj._ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", id1)
        obj._ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", id1)
        obj._lineNo = id2
        obj.MarkNew()
        obj.ValidationRules.CheckRules()
        obj.ApplyEdit()
        Return obj
    End Function

#Region " Data Access "
    <Serializable()> _
    Private Class Criteria
        Public _ephId As String = String.Empty
        Public _lineNo As String = String.Empty
        Public Sub New(ByVal pEphId As String, ByVal pLineNo As String)
            _ephId = pEphId
            _lineNo = pLineNo
        End Sub
        Public Function MyKey() As String
            Dim str_key As String = String.Empty
            ClassSchema(Of EPD).SetSubData("_ephId", _ephId, str_key)
            ClassSchema(Of EPD).SetSubData("_lineNo", _lineNo, str_key)
            Return str_key
        End Function
    End Class

    ''' <summary>
    ''' RunLocal keeps create on the calling side with no database access. It derives code and sub
    ''' from the id and checks rules, so the new object reports broken rules at once.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _ephId = criteria._ephId
        _lineNo = criteria._lineNo
        _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", _ephId)
        _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", _ephId)
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' Each matching row overwrites every field, so if several rows matched, the last one read
        ' wins. TrimEnd removes trailing spaces left in the stored strings.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim mydata = From _EPD In ctx.DataContext.velvatix_RFMSCs _
                         Where _EPD.VELVATIX_DB = _DTB AndAlso _EPD.VELVATIX_TB = STR_EPD AndAlso _EPD.KEY_FIELDS = criteria.MyKey
            For Each dr As velvatix_RFMSC In mydata
                Dim str_data As String = dr.PSM_DATA.TrimEnd
                _ephId = ClassSchema(Of EPD).GetSubData("_ephId", dr.KEY_FIELDS).TrimEnd
                _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", _ephId).TrimEnd
                _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", _ephId).TrimEnd
                _lineNo = ClassSchema(Of EPD).GetSubData("_lineNo", dr.KEY_FIELDS).TrimEnd
                _target = ClassSchema(Of EPD).GetSubData("_target", str_data).TrimEnd
                _source = ClassSchema(Of EPD).GetSubData("_source", str_data).TrimEnd
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Packs the key and the Target/Source data and hands both to the insert-update procedure along
    ''' with the entity code and tag.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim str_Key As String = String.Empty
            ClassSchema(Of EPD).SetSubData("_ephId", _ephId, str_Key)
            ClassSchema(Of EPD).SetSubData("_lineNo", _lineNo, str_Key)
            Dim str_Data As String = String.Empty
            ClassSchema(Of EPD).SetSubData("_target", _target, str_Data)
            ClassSchema(Of EPD).SetSubData("_source", _source, str_Data)
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, STR_EPD, str_Key, String.Empty, Today.ToSunDate, str_Data)
        End Using
    End Sub

    ''' <summary>
    ''' Both new and existing objects write through the same procedure call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Builds criteria from the object's current key, so a changed key deletes the row under the
    ''' new key.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_ephId, _lineNo))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        ' Uses a parameterised command; a null entity code or packed key is sent as an empty
        ' string.
        Using cnn = ConnectionManager.GetManager
            Using cmd As SqlCommand = cnn.Connection.CreateSQLCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = _
                    <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                cmd.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                cmd.Parameters.AddWithValue("@VELVATIX_TB", STR_EPD)
                cmd.Parameters.AddWithValue("@KEY_FIELDS", If(criteria.MyKey, String.Empty))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only runs the invalidation on the server, so a RunLocal create on the client leaves the
    ''' cache as it is. Save covers the client side.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            EPDInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Exists "
    ''' <summary>
    ''' Answers from the cached EPDInfoList rather than the database. KeyDuplicated is the check
    ''' that goes to the table.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Return EPDInfoList.ContainsID(ID, Nothing)
    End Function

    Public Shared Function KeyDuplicated(ByVal pEphId As String, ByVal pLineNo As String) As Boolean
        Dim str_key As String = String.Empty
        ClassSchema(Of EPD).SetSubData("_ephId", pEphId, str_key)
        ClassSchema(Of EPD).SetSubData("_lineNo", pLineNo, str_key)
        ' The entity code and packed key are placed inline with single quotes doubled; STR_EPD is
        ' a constant and is inserted as it stands.
        Dim str_stm As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= Replace(velvatixContext.CurrentBECode, "'", "''") %>' AND VELVATIX_TB = '<%= STR_EPD %>' AND KEY_FIELDS='<%= Replace(str_key, "'", "''") %>'</SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(str_stm, "") > 0
    End Function
#End Region

#Region "IGenPartObject Members"

    ''' <summary>
    ''' These members let generic screens clone, fetch and list this type by the combined
    ''' "ephId:lineNo" id without knowing its factories.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneEPD(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return EPD.GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(EPD).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        ' Leaf reduces the full type name produced by ToString to its last part.
        Return spcExtensions.Leaf(GetType(EPD).ToString)
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return EPDInfoList.GetEPDInfoList()
    End Function

#End Region

End Class

''' <summary>
''' Built only from a data row or as an empty placeholder. It unpacks the key and data exactly as
''' EPD's Fetch does, so list entries and loaded objects show the same trimmed values.
''' </summary>
<Serializable()> _
Public Class EPDInfo
    Inherits ReadOnlyBase(Of EPDInfo)
    Implements IComparable, velvatix.Helper.IInfo

    Private _ephCode As String = String.Empty
    Public ReadOnly Property EphCode() As String
        Get
            Return _ephCode
        End Get
    End Property
    Private _ephSub As String = String.Empty
    Public ReadOnly Property EphSub() As String
        Get
            Return _ephSub
        End Get
    End Property
#Region " Key and Description "
    Private _ephId As String = String.Empty
    Public ReadOnly Property EphId() As String
        Get
            Return _ephId
        End Get
    End Property
    Private _lineNo As String = String.Empty
    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property
#End Region

    Private _target As String = String.Empty
    Public ReadOnly Property Target() As String
        Get
            Return _target
        End Get
    End Property

    Private _source As String = String.Empty
    Public ReadOnly Property Source() As String
        Get
            Return _source
        End Get
    End Property

#Region "Base Overrides"
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _ephId.Trim, _lineNo.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer _
    Implements System.IComparable.CompareTo
        Dim str = IDObject.ToString
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(str, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim id1 = mc(0).Value.Trim
        Dim id2 = mc(1).Value.Trim
        If _ephId.Trim < id1 Then Return -1
        If _ephId.Trim > id1 Then Return 1
        If _lineNo.Trim < id2 Then Return -1
        If _lineNo.Trim > id2 Then Return 1
        Return 0
    End Function
#End Region

    ''' <summary>
    ''' IInfo maps Code to the EPH id, LookUp to the line number and Description to Source.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _ephId
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _lineNo
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _source
        End Get
    End Property


    ''' <summary>
    ''' Instance shortcut to clear the shared list cache, the same one EPD clears on save.
    ''' </summary>
    Public Sub InvalidateCache()
        EPDInfoList.InvalidateCache()
    End Sub

#Region " Factory Methods "
    Shared Friend Function GetEPDInfo(ByVal dr As velvatix_RFMSC) As EPDInfo
        Return New EPDInfo(dr)
    End Function

    ''' <summary>
    ''' Sets only the key; code, sub, Target and Source stay empty, and the key parts are stored as
    ''' given, without trimming.
    ''' </summary>
    Shared Friend Function EmptyEPDInfo(Optional ByVal pEphId As String = "", Optional ByVal pLineNo As String = "") As EPDInfo
        Dim obj As New EPDInfo
        With obj
            ._ephId = pEphId
            ._lineNo = pLineNo
        End With
        Return obj
    End Function

    Private Sub New(ByVal dr As velvatix_RFMSC)
        _ephId = ClassSchema(Of EPD).GetSubData("_ephId", dr.KEY_FIELDS).TrimEnd
        _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", _ephId).TrimEnd
        _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", _ephId).TrimEnd
        _lineNo = ClassSchema(Of EPD).GetSubData("_lineNo", dr.KEY_FIELDS).TrimEnd
        _target = ClassSchema(Of EPD).GetSubData("_target", dr.PSM_DATA).TrimEnd
        _source = ClassSchema(Of EPD).GetSubData("_source", dr.PSM_DATA).TrimEnd
    End Sub

    Private Sub New()
    End Sub

#End Region

End Class
End Namespace
