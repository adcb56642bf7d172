' Editable business object for one line of a bill of materials, keyed by a BOM id and a line
' number and stored as a row of the shared SSRFMSCs table tagged with SUN_DB = _DTB and SUN_TB =
' "BMD". Both key parts are packed into KEY_FIELDS and the item, quantity and store room into
' SUN_DATA through gc.SetSubData and gc.GetSubData. Shared factories create, fetch or delete
' through the CSLA DataPortal, and overloads taking a single "bomId:lineNo" string split it with
' one regex first. Save, DeleteBOMDET and each portal call completing on the server invalidate the
' BOMDETInfoList cache, so list views reread the table.
Imports QDBO
Imports Csla
Imports Csla.Validation
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Imports velvatix.Helper
Imports UsrMan.Authorization

Imports velvatix.BO.PB
Imports gc = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.EAM.BOMDET)

Namespace EAM

<Serializable()> _
Public Partial Class BOMDET
    Inherits BusinessBase(Of BOMDET)
    Implements IGenPartObject, IComparable

    Private _DTB As String
    ''' <summary>
    ''' Table tag written to SUN_TB and matched in every query, so this table's rows stay apart from
    ''' those of other types sharing SSRFMSCs.
    ''' </summary>
    Friend Const BMD As String = "BMD"
    Private _bomId As String
    Private _lineNo As String

    Private _itemCode As String
    Private _quantity As SmartFloat
    Private _storeRoom As String

    ''' <summary>
    ''' Key part: only DataPortal_Create, DataPortal_Fetch and CloneBOMDET set it, so a saved object
    ''' keeps its BOM id.
    ''' </summary>
    <DataObjectField(True, False)>
    Public ReadOnly Property BomId As String 'don't need to be conditionally updated for a child object
        Get
            Return _bomId
        End Get
    End Property

    ''' <summary>
    ''' Second key part; unlike the other setters it makes no CanWriteProperty check.
    ''' </summary>
    <DataObjectField(True, False)>
    Public Property LineNo As String
        Get
            Return _lineNo
        End Get
        Set(value As String)
            If value Is Nothing Then value = String.Empty
            If Not _lineNo.Equals(value) Then
                _lineNo = value
                PropertyHasChanged("LineNo")
            End If
        End Set
    End Property

    Public Property ItemCode As String
        Get
            Return _itemCode
        End Get
        Set(value As String)
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept as a SmartFloat and exposed through its Text, so the entered text round-trips;
    ''' DataPortal_Insert stores Float.ToString instead.
    ''' </summary>
    Public Property Quantity As String
        Get
            Return _quantity.Text
        End Get
        Set(value As String)
            CanWriteProperty("Quantity", True)
            If _quantity.Equals(value) = False Then
                _quantity.Text = value
                PropertyHasChanged("Quantity")
            End If
        End Set
    End Property

    Public Property StoreRoom As String
        Get
            Return _storeRoom
        End Get
        Set(value As String)
            CanWriteProperty("StoreRoom", True)
            If value Is Nothing Then value = String.Empty
            If Not _storeRoom.Equals(value) Then
                _storeRoom = value
                PropertyHasChanged("StoreRoom")
            End If
        End Set
    End Property

    ' Must be overridden in case of multiprimary key
    Protected Overrides Function GetIdValue() As Object
        ' Trimmed parts joined by a colon, e.g. bomId " B1 " and lineNo "10" give "B1:10", the
        ' form the regex in CompareTo, NewBO, GetBO and CloneBO splits back.
        Return String.Format("{0}:{1}", _bomId.Trim, _lineNo.Trim)
    End Function

    Public Function CompareTo(IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim MyKey As String = IDObject.ToString
        ' The pattern matches the text before the first colon and each run after a colon, so
        ' "B1:10" gives "B1" and "10"; text past a second colon is ignored, and an ID with no
        ' colon yields one match, so PartKeys(1) raises an out-of-range error.
        Dim PartKeys As MatchCollection = Regex.Matches(MyKey, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim argbomId = PartKeys(0).Value.Trim
        Dim arglineNo = PartKeys(1).Value.Trim
        ' Compares as strings, BOM id first, then line number, so line "10" sorts before line "9".
        If _bomId.Trim < argbomId Then Return -1
        If _bomId.Trim > argbomId Then Return 1
        If _lineNo.Trim < arglineNo Then Return -1
        If _lineNo.Trim > arglineNo Then Return 1
        Return 0
    End Function

    Private Sub AddSharedCommonRules()

        ' Priority 1 puts these lookup checks (item code known, store room live) after the
        ' priority 0 required-field checks.
        ValidationRules.AddRule(AddressOf IRInfoList.ContainsCode, "ItemCode", 1)
        ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "StoreRoom", 1)
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Field rules come from the gc schema: a required flag adds a StringRequired rule and a
        ' non-empty pattern adds a RegExMatch rule for that field.
        For Each _property In gc._fieldList
            If _property.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _property.FieldName, 0)
            If Not String.IsNullOrEmpty(_property.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(_property.FieldName, _property.RegexPattern), 1)
        Next

        MyBase.AddBusinessRules()
    End Sub

    Public Shared Function BlankBOMDET() As BOMDET
        Return New BOMDET
    End Function

    Public Shared Function NewBOMDET(pBomId As String, pLineNo As String) As BOMDET
        ' KeyDuplicated reads the database, not the cache; an existing key is reported as a
        ' SecurityException with the NOACCESS text rather than a validation error.
        If KeyDuplicated(pBomId, pLineNo) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("BOMDET")))
        Return DataPortal.Create(Of BOMDET)(New Criteria(pBomId, pLineNo))
    End Function

    Public Shared Function NewBO(ID As String) As BOMDET
        Dim PartKeys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pBomId = PartKeys(0).Value.Trim
        Dim pLineNo = PartKeys(1).Value.Trim
        Return NewBOMDET(pBomId, pLineNo)
    End Function

    Public Shared Function GetBOMDET(pBomId As String, pLineNo As String) As BOMDET
        Return DataPortal.Fetch(Of BOMDET)(New Criteria(pBomId, pLineNo))
    End Function

    Public Shared Function GetBO(ID As String) As BOMDET
        Dim PartKeys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pBomId = PartKeys(0).Value.Trim
        Dim pLineNo = PartKeys(1).Value.Trim
        Return GetBOMDET(pBomId, pLineNo)
    End Function

    Public Shared Sub DeleteBOMDET(pBomId As String, pLineNo As String)
        DataPortal.Delete(New Criteria(pBomId, pLineNo))
        ' Runs after the delete so the cached list no longer shows the removed line.
        BOMDETInfoList.InvalidateCache()
    End Sub

    Public Overrides Function Save() As BOMDET
        ' A clean object is refused outright rather than saved as a no-op.
        If Not Me.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("BOMDET")))

        ' ApplyEdit commits any open edit level before the save; the cache is cleared before
        ' MyBase.Save, so it is cleared even if the save then fails.
        ApplyEdit()
        BOMDETInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Public Function CloneBOMDET(pBomId As String, pLineNo As String) As BOMDET
        ' The copy keeps item, quantity and store room; MarkNew makes its next save go to
        ' DataPortal_Insert under the new key, and CheckRules reevaluates the rules for the copy.
        Dim obj As BOMDET = MyBase.Clone

        obj._bomId = pBomId
        obj._lineNo = pLineNo
        obj.MarkNew()

        obj.ApplyEdit()
        obj.ValidationRules.CheckRules()
        Return obj
    End Function

    Public Function CloneBOMDET(ID As String) As BOMDET
        Dim PartKeys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pBomId = PartKeys(0).Value.Trim
        Dim pLineNo = PartKeys(1).Value.Trim

        Return CloneBOMDET(pBomId, pLineNo)
    End Function

#Region "Data Access"

    <Serializable()> _
    Private Class Criteria
        Public _bomId As String = String.Empty
        Public _lineNo As String = String.Empty

        Public Sub New(pBomId As String, pLineNo As String)
            _bomId = pBomId
            _lineNo = pLineNo
        End Sub

        Public Function MyKey() As String
            Dim Key As String = String.Empty
            ' Built with the same two SetSubData calls, in the same order, as bom_pk in
            ' DataPortal_Insert, so the string equals the stored KEY_FIELDS.
            gc.SetSubData("_bomId", _bomId, Key)
            gc.SetSubData("_lineNo", _lineNo, Key)
            Return Key
        End Function
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the caller's side with no database access; CheckRules reports
    ''' broken rules, such as empty required fields, at once.
    ''' </summary>
    <RunLocal()>
    Private Sub DataPortal_Create(criteria As Criteria)
        _bomId = criteria._bomId
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim q = From _BOMDET In ctx.DataContext.SSRFMSCs _
                    Where _BOMDET.SUN_DB = _DTB AndAlso _BOMDET.SUN_TB = BMD AndAlso _BOMDET.KEY_FIELDS = criteria.MyKey

            ' With no matching row the fields are left unset; with several, the last row read
            ' wins.
            For Each dr In q

                Dim args = dr.SUN_DATA.TrimEnd

                ' Keys lose only trailing spaces, while item code and quantity are trimmed on both
                ' sides.
                _bomId = gc.GetSubData("_bomId", dr.KEY_FIELDS).TrimEnd
                _lineNo = gc.GetSubData("_lineNo", dr.KEY_FIELDS).TrimEnd

                _itemCode = gc.GetSubData("_itemCode", args).Trim
                _quantity.Text = gc.GetSubData("_quantity", args).Trim
                _storeRoom = gc.GetSubData("_storeRoom", args).TrimEnd
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim bom_pk = String.Empty
            gc.SetSubData("_bomId", _bomId, bom_pk)
            gc.SetSubData("_lineNo", _lineNo, bom_pk)

            Dim args = String.Empty
            gc.SetSubData("_itemCode", _itemCode, args)
            gc.SetSubData("_quantity", _quantity.Float.ToString, args)
            gc.SetSubData("_storeRoom", _storeRoom, args)

            ' The store room is also passed as its own argument besides being packed in args,
            ' together with the current date through ToSunDate.
            ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, BMD, bom_pk, _storeRoom, Today.ToSunDate, args)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Actually it's not fully the same.
        ' You should create new Public Sub UpdateXXX(criteria As Criteria), test returned values of Create of Update of Fetch.
        ' Why ? If they returns different values, then Web UI get confused !
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_bomId, _lineNo))
    End Sub

    Private Sub DataPortal_Delete(criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim q = From _BOMDET In ctx.DataContext.SSRFMSCs _
                    Where _BOMDET.SUN_DB = _DTB AndAlso _BOMDET.SUN_TB = BMD AndAlso _BOMDET.KEY_FIELDS = criteria.MyKey

            ' Removes every row carrying this key and tag, then commits them in one SubmitChanges.
            ctx.DataContext.SSRFMSCs.DeleteAllOnSubmit(q)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(e As DataPortalEventArgs)
        ' Cache clearing here happens only on the server; on the client side Save and DeleteBOMDET
        ' clear it themselves.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then BOMDETInfoList.InvalidateCache()
    End Sub

    Public Shared Function Exists(ID As String) As Boolean
        Dim info As BOMDETInfo = Nothing
        ' Answers from the cached BOMDETInfoList, so it can lag the database; KeyDuplicated
        ' queries the table directly.
        Return BOMDETInfoList.ContainsID(ID, info)
    End Function

    Public Shared Function Exists(pBomId As String, pLineNo As String) As Boolean
        Dim info As BOMDETInfo = Nothing
        Return BOMDETInfoList.ContainsCode(pBomId, pLineNo, info)
    End Function

    Public Shared Function KeyDuplicated(pBomId As String, pLineNo As String) As Boolean
        Dim cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pBomId, pLineNo))
        Return cmd.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty
        Public _bomId As String = String.Empty
        Public _lineNo As String = String.Empty

        Private mExists As Boolean

        Public Function MyKey() As String
            Dim Key As String = String.Empty
            gc.SetSubData("_bomId", _bomId, Key)
            gc.SetSubData("_lineNo", _lineNo, Key)
            Return Key
        End Function

        Public ReadOnly Property Exists As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(pBomId As String, pLineNo As String)
            ' The company code is read when the command is built, on the caller's side, and
            ' travels with the serialized command to DataPortal_Execute.
            _DTB = Context.velvatixContext.CurrentBECode()
            _bomId = pBomId
            _lineNo = pLineNo
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim q = From _row In ctx.DataContext.SSRFMSCs _
                        Where _row.SUN_DB = _DTB AndAlso _row.SUN_TB = BMD AndAlso _row.KEY_FIELDS = MyKey

                ' True when at least one row has this tag and key.
                mExists = q.Count > 0
            End Using
        End Sub
    End Class

#End Region   ' Data Access

    Public Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
        ' Same split as CloneBOMDET(ID): "B2:20" clones this line under BOM id "B2" and line "20".
        Dim PartKeys As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pBomId = PartKeys(0).Value.Trim
        Dim pLineNo = PartKeys(1).Value.Trim

        Return CloneBOMDET(pBomId, pLineNo)
    End Function

    Public Function getBO1(id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(BOMDET).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        ' Leaf of the full type name, as distinct from myFullName.
        Return GetType(BOMDET).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return BOMDETInfoList.GetBOMDETInfoList()
    End Function
End Class   ' BOMDET
End Namespace
