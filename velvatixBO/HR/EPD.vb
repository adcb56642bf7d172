' Loads, validates and saves one reference line stored as a row of velvatix_RFMSC. EphId and
' LineNo are packed into KEY_FIELDS, and Target and Source into PSM_DATA, through ClassSchema(Of
' EPD). Callers create, fetch or delete through the shared factories, which go through the CSLA
' DataPortal to the private DataPortal_ hooks. The string-ID overloads split an "EphId:LineNo" ID,
' the same form GetIdValue produces. The entity code held in _DTB scopes every fetch, insert and
' delete, and saves and server-side portal calls clear the EPDInfoList cache.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace HR
''' <summary>
''' Editable reference line keyed by EphId and LineNo. Each line is one row of velvatix_RFMSC with
''' VELVATIX_TB set to "EPD", scoped by the business entity code held in _DTB.
''' </summary>
<Serializable()> Public Class EPD
    Inherits BusinessBase(Of EPD)
    Implements velvatix.Helper.IGenPartObject
    Implements IComparable

#Region " Business Methods "

#Region "Fields and Properties from FieldList"

    ''' <summary>
    ''' Set once from the current context by the private constructor, and used as VELVATIX_DB by
    ''' every data access hook. An instance keeps its original entity even if the context changes
    ''' later.
    ''' </summary>
    Dim _DTB As String = String.Empty
    ''' <summary>
    ''' Marks rows of this kind in VELVATIX_TB, and is also the resource key that names the object
    ''' in error messages.
    ''' </summary>
    Public Const STR_EPD As String = "EPD"
    <System.ComponentModel.DataObjectField(True, False)> _
   Public ReadOnly Property EphId() As String
        Get
            Return _ephId
        End Get
    End Property
    Private _ephId As String = String.Empty

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property
    Private _lineNo As String = String.Empty

    Public ReadOnly Property EphCode() As String
        Get
            Return _ephCode
        End Get
    End Property
    Private _ephCode As String = String.Empty

    Public ReadOnly Property EphSub() As String
        Get
            Return _ephSub
        End Get
    End Property
    Private _ephSub As String = String.Empty

    Public Property Target() As String
        Get
            Return _target
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Target", True)
            ' Nothing is turned into an empty string so Equals never sees a null, and assigning
            ' the current value raises no PropertyHasChanged and leaves the object clean.
            If value Is Nothing Then value = String.Empty
            If Not _target.Equals(value) Then
                _target = value
                PropertyHasChanged("Target")
            End If
        End Set
    End Property
    Private _target As String = String.Empty

    Public Function MyTarget() As String

        ' Unlike the Target property, this reads TargetObj from the EPHInfoList entry for this
        ' line's EphCode and EphSub.
        Return EPHInfoList.GetEPHInfo(_ephCode, _ephSub).TargetObj

    End Function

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
    Private _source As String = String.Empty

    Protected Overrides Function GetIdValue() As Object

        ' Both parts are trimmed, so an EphId of "A01 " with LineNo "003" gives "A01:003". GetBO,
        ' NewBO and CloneEPD split IDs of this shape.
        Return String.Format("{0}:{1}", _ephId.Trim(), _lineNo.Trim())

    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID As String = IDObject.ToString
        ' The pattern matches the text before the first colon, then the text after each colon, so
        ' "A01:003" gives "A01" and "003". An ID without a colon gives one match, and reading the
        ' second one throws.
        Dim ms As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xEphId As String = ms(0).Value.Trim
        Dim xlineNo As String = ms(1).Value.Trim

        ' Keys are compared as strings, EphId first and LineNo only on a tie, so LineNo "10" sorts
        ' before "9".
        If Me._ephId.Trim < xEphId Then
            Return -1
        ElseIf Me._ephId.Trim > xEphId Then
            Return 1
        End If

        If Me._lineNo.Trim < xlineNo Then
            Return -1
        ElseIf Me._lineNo.Trim > xlineNo Then
            Return 1
        End If

        Return 0

    End Function

#End Region

#End Region

#Region "Validation Rules"

#Region "SharedCommonRules"

    Private Sub AddSharedCommonRules()

    End Sub

#End Region
    ''' <summary>
    ''' Rules are added for each field in the EPD schema. Required fields get StringRequired at
    ''' priority 0, fields with a pattern get RegExMatch at priority 1, and fields known to
    ''' CATMAPInfoList get a live lookup-code check at priority 2.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each _genField As ClassField In ClassSchema(Of EPD)._fieldList
            If _genField.Required Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, _genField.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(_genField.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(_genField.FieldName, _genField.RegexPattern), 1)
            End If
            If CATMAPInfoList.ContainsCode(_genField.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _genField.FieldName, 2)
            End If
        Next
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Private, so instances come only from the factories or the DataPortal, each recording the
    ''' entity code current at that moment.
    ''' </summary>
    Private Sub New() ' prevent direct creation
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    Public Shared Function BlankEPD() As EPD
        Return New EPD
    End Function

    Public Shared Function NewEPD(ByVal pEphId As String, ByVal pLineNo As String) As EPD
        ' Creation is refused when the key already exists for the current entity, reported as a
        ' SecurityException carrying the NOACCESS message.
        If KeyDuplicated(pEphId, pLineNo) Then
            Throw New Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr(STR_EPD)))
        End If
        Return DataPortal.Create(Of EPD)(New Criteria(pEphId, pLineNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As EPD
        ' Splits the ID as CompareTo does, then goes through NewEPD so the duplicate-key check
        ' still applies.
        Dim ms As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xEphId As String = ms(0).Value.Trim
        Dim xlineNo As String = ms(1).Value.Trim
        Return EPD.NewEPD(xEphId, xlineNo)
    End Function
    Public Shared Function GetEPD(ByVal pEphId As String, ByVal pLineNo As String) As EPD
        Return DataPortal.Fetch(Of EPD)(New Criteria(pEphId, pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As EPD
        Dim ms As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xEphId As String = ms(0).Value.Trim
        Dim xlineNo As String = ms(1).Value.Trim
        Return GetEPD(xEphId, xlineNo)
    End Function
    Public Shared Sub DeleteEPD(ByVal pEphId As String, ByVal pLineNo As String)
        DataPortal.Delete(New Criteria(pEphId, pLineNo))
    End Sub

    Public Overrides Function Save() As EPD
        ' An unchanged object is rejected before validity is tested. Pending edits are then
        ' applied and the list cache cleared before the base save runs.
        If Not IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr(STR_EPD)))
        End If
        ApplyEdit()
        EPDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Public Function CloneEPD(ByVal ID As String) As EPD
        ' The copy keeps this object's Target, Source, EphCode and EphSub, but takes the key
        ' parsed from ID. MarkNew makes the next save insert a new row, and no duplicate-key check
        ' is made here.
        Dim Result As EPD = MyBase.Clone
        Dim ms As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim xEphId As String = ms(0).Value.Trim
        Dim xlineNo As String = ms(1).Value.Trim
        Result._ephId = xEphId
        Result._lineNo = xlineNo
        Result.MarkNew()
        Result.ApplyEdit()
        Return Result
    End Function
#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class Criteria
        Public _ephId As String = String.Empty
        Public _lineNo As String = String.Empty
        Public Sub New(ByVal pEphId As String, ByVal pLineNo As String)
            _ephId = pEphId
            _lineNo = pLineNo
        End Sub
        ''' <summary>
        ''' Packs the key in the same order as DataPortal_Insert and KeyDuplicated. Fetch and delete
        ''' compare the whole string, so any difference in packing would miss the row.
        ''' </summary>
        Public Function MyKey() As String
            Dim xKEY_FIELDS As String = String.Empty
            ClassSchema(Of EPD).SetSubData("_ephId", _ephId, xKEY_FIELDS)
            ClassSchema(Of EPD).SetSubData("_lineNo", _lineNo, xKEY_FIELDS)
            Return xKEY_FIELDS
        End Function
    End Class

#Region "DataPortal Hooks"

    ''' <summary>
    ''' Loads default values for the <see cref="EPD"/> object properties.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _ephId = criteria._ephId
        _lineNo = criteria._lineNo

        ' EphCode and EphSub are taken from EphId through the EPH schema. CheckRules then flags
        ' empty required fields straight away.
        _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", _ephId)
        _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", _ephId)

        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Rows match on entity code, type marker and full packed key. If none match, the
            ' object keeps its empty defaults; if several match, the last one read wins.
            For Each dr As velvatix_RFMSC In (From _EPD As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
                                       Where _EPD.VELVATIX_DB = _DTB _
                                       AndAlso _EPD.VELVATIX_TB = STR_EPD _
                                       AndAlso _EPD.KEY_FIELDS = criteria.MyKey _
                                       Select _EPD)
                ' PSM_DATA is trimmed at the end before Target and Source are cut from it, and
                ' each value is trimmed again afterwards.
                Dim xPSM_DATA As String = dr.PSM_DATA.TrimEnd
                'SetDataPortalValues
                _ephId = ClassSchema(Of EPD).GetSubData("_ephId", dr.KEY_FIELDS).TrimEnd
                _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", _ephId).TrimEnd
                _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", _ephId).TrimEnd
                _lineNo = ClassSchema(Of EPD).GetSubData("_lineNo", dr.KEY_FIELDS).TrimEnd
                _target = ClassSchema(Of EPD).GetSubData("_target", xPSM_DATA).TrimEnd
                _source = ClassSchema(Of EPD).GetSubData("_source", xPSM_DATA).TrimEnd

            Next
        End Using

    End Sub

    Protected Overrides Sub DataPortal_Insert()

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' The key and data strings use the same field order that DataPortal_Fetch and EPDInfo
            ' unpack.
            Dim xKEY_FIELDS As String = String.Empty
            ClassSchema(Of EPD).SetSubData("_ephId", _ephId, xKEY_FIELDS)
            ClassSchema(Of EPD).SetSubData("_lineNo", _lineNo, xKEY_FIELDS)

            Dim xPSM_DATA As String = String.Empty
            ClassSchema(Of EPD).SetSubData("_target", _target, xPSM_DATA)
            ClassSchema(Of EPD).SetSubData("_source", _source, xPSM_DATA)

            ctx.DataContext.velvatix_RFMSC_InsertUpdate _
            (_DTB _
            , STR_EPD _
            , xKEY_FIELDS _
            , String.Empty _
            , Today.ToSunDate _
            , xPSM_DATA _
            )

        End Using

    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Update goes through the same InsertUpdate call, so the row is rewritten from freshly
        ' packed key and data strings.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Builds the key from the object's current EphId and LineNo, so it removes the row those
        ' fields name.
        DataPortal_Delete(New Criteria(_ephId, _lineNo))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                With cm
                    .CommandText = <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                    ' An empty string is sent in place of Nothing.
                    .Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                    .Parameters.AddWithValue("@VELVATIX_TB", STR_EPD)
                    .Parameters.AddWithValue("@KEY_FIELDS", If(criteria.MyKey, String.Empty))
                    .ExecuteNonQuery()
                End With
            End Using

        End Using

    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' Runs after every portal operation but acts only on the server, so a remote call also
        ' clears the server-side list cache.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            ' this code only runs on the server
            EPDInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#End Region

#Region " OBSOLETED "
    ' NOTE: obsoleted methods may be removed in subsequent release(s)

    Public Shared Function Exists(ByVal ID As String) As Boolean

        Return EPDInfoList.ContainsID(ID, Nothing)

    End Function

    ''' <summary>
    ''' Checks if <see cref="EPD"/> object exists
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Check against _EPD by EphId and LineNo</remarks>
    Public Shared Function KeyDuplicated(ByVal pEphId As String, ByVal pLineNo As String) As Boolean
        Dim xKEY_FIELDS As String = String.Empty
        ClassSchema(Of EPD).SetSubData("_ephId", pEphId, xKEY_FIELDS)
        ClassSchema(Of EPD).SetSubData("_lineNo", pLineNo, xKEY_FIELDS)

        ' The SQL is literal text: the context's entity code and the packed key go through
        ' SqlEscape, which doubles single quotes. Any count above zero means a duplicate.
        Dim SQL As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= SqlEscape(velvatix.Helper.Context.velvatixContext.CurrentBECode) %>' AND VELVATIX_TB = '<%= STR_EPD %>' AND KEY_FIELDS='<%= SqlEscape(xKEY_FIELDS) %>'</SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(SQL, "") > 0

    End Function

    Private Shared Function SqlEscape(ByVal value As String) As String
        ' Nothing becomes an empty string so building the query text does not fail.
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function
#End Region

#Region "My Methods as IGenPartObject"
    ''' <summary>
    ''' These members serve generic IGenPartObject callers by handing off to CloneEPD, GetBO and
    ''' EPDInfoList.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return Me.CloneEPD(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return BO.HR.EPD.GetBO(id)
    End Function

    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(EPD).ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(EPD).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return EPDInfoList.GetEPDInfoList()
    End Function

#End Region

End Class
End Namespace
