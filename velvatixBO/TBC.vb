' Defines a CSLA editable business object for one column definition, keyed by a table code and a
' column name and stored as a row in the shared velvatix_RFMSC table. Each row is scoped by the
' business entity code captured at construction and by the constant type tag. The two key parts
' are packed into KEY_FIELDS and the other attributes into PSM_DATA through ClassSchema SetSubData
' and GetSubData. Callers use the shared factories, which go through the CSLA data portal to the
' DataPortal_ methods. String IDs of the form tbdCode:colName are split by the same regex in
' several places, and saves and portal completions clear the TBCInfoList cache so list lookups
' such as Exists reflect changes.
Imports Csla
Imports Csla.Validation
Imports System.Security

Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports spc = velvatix.Helper.spcExtensions


<Serializable()> _
Public Class TBC
    Inherits BusinessBase(Of TBC)
    Implements IGenPartObject
    Implements IComparable
    Implements IDocLink

    ''' <summary>
    ''' Business entity code taken from velvatixContext when an instance is built; instance-level
    ''' fetch, insert and delete all filter or write by it, so an object works on the rows of the
    ''' entity that was current at its construction.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Value written to VELVATIX_TB so these rows can be told apart from other kinds kept in
    ''' velvatix_RFMSC; KeyDuplicated also puts it into its SQL text.
    ''' </summary>
    Friend Const xw As String = "TBC"
    ''' <summary>
    ''' Table ID
    ''' </summary>
    Private _tbdCode As String = String.Empty
    ''' <summary>
    ''' Marked as primary key, not identity, for data-binding tools; it is read-only because only
    ''' the factories, fetch or cloning set the key.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property TbdCode() As String
        Get
            Return _tbdCode
        End Get
    End Property
    ''' <summary>
    ''' Looks up the owning table's info through TBDInfoList on every call; nothing is cached here.
    ''' </summary>
    Public Function TbdInfo() As TBDInfo
        Return TBDInfoList.GetTBDInfo(_tbdCode)
    End Function

    ''' <summary>
    ''' Table's PK
    ''' </summary>
    Private _colName As String = String.Empty
    ''' <summary>
    ''' Second key part; together with TbdCode it forms the ID tbdCode:colName.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ColName() As String
        Get
            Return _colName
        End Get
    End Property

    ''' <summary>
    ''' ColumnType (DATE, TIMESTAMP, ...)
    ''' </summary>
    Private _colType As String = String.Empty
    Public Property ColType() As String
        Get
            Return _colType
        End Get
        Set(ByVal value As String)
            ' Throws if the caller may not write ColType. Null is stored as empty, and only a real
            ' change marks the object dirty and raises PropertyChanged, which drives the Size
            ' defaults in TBC_PropertyChanged.
            CanWriteProperty("ColType", True)
            If value Is Nothing Then value = String.Empty
            If Not _colType.Equals(value) Then
                _colType = value
                PropertyHasChanged("ColType")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Scans the whole column type list and keeps the last entry whose Code equals ColType exactly;
    ''' if none matches, a new empty SimpleInfo is returned rather than Nothing.
    ''' </summary>
    Public Function GetColTypeInfo() As SimpleInfo
        Dim val As New SimpleInfo()
        For Each si As SimpleInfo In SimpleInfoLists.ColumnTypes.GetColumnTypes()
            If si.Code = _colType Then
                val = si
            End If
        Next
        Return val
    End Function

    ''' <summary>
    ''' Column's Size
    ''' </summary>
    Private _size As String = String.Empty
    Public Property Size() As String
        Get
            Return _size
        End Get
        Set(ByVal value As String)
            ' Size is kept as text; the ColType handler writes defaults straight to the field,
            ' bypassing this setter.
            CanWriteProperty("Size", True)
            If value Is Nothing Then value = String.Empty
            If Not _size.Equals(value) Then
                _size = value
                PropertyHasChanged("Size")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Column belongs to the table's Pk?
    ''' </summary>
    Private _isPk As String = String.Empty
    ''' <summary>
    ''' Stored as Y or empty so it fits the text attribute blob, and the getter accepts y in any
    ''' case. No CanWriteProperty check is made here, and setting the current value returns before
    ''' PropertyHasChanged, so the object stays clean.
    ''' </summary>
    Public Property IsPk() As Boolean
        Get
            Return _isPk.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If _isPk.Equals("Y", StringComparison.OrdinalIgnoreCase) = value Then Exit Property
            If value Then
                _isPk = "Y"
            Else
                _isPk = String.Empty
            End If
            PropertyHasChanged("IsPk")
        End Set
    End Property

    ''' <summary>
    ''' Column's Auto Pk (Incremental by 1 after insertion)
    ''' </summary>
    Private _autoPk As String = String.Empty
    ''' <summary>
    ''' Same Y or empty encoding and early exit as IsPk.
    ''' </summary>
    Public Property AutoPk() As Boolean
        Get
            Return _autoPk.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If _autoPk.Equals("Y", StringComparison.OrdinalIgnoreCase) = value Then Exit Property
            If value Then
                _autoPk = "Y"
            Else
                _autoPk = String.Empty
            End If
            PropertyHasChanged("AutoPk")
        End Set
    End Property

    Private _regex As String = String.Empty
    Public Property Regex() As String
        Get
            Return _regex
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Regex", True)
            If value Is Nothing Then value = String.Empty
            If Not _regex.Equals(value) Then
                _regex = value
                PropertyHasChanged("Regex")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Besides being packed into PSM_DATA, this value is passed as its own argument to
    ''' velvatix_RFMSC_InsertUpdate.
    ''' </summary>
    Private _lookUp As String = String.Empty
    Public Property LookUp() As String
        Get
            Return _lookUp
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookUp", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookUp.Equals(value) Then
                _lookUp = value
                PropertyHasChanged("LookUp")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Identity used by CSLA and by the string-ID methods, with both parts trimmed: table code 'ORD
    ''' ' and column 'AMOUNT' give ORD:AMOUNT. A colon inside either part breaks the round trip
    ''' through the ID-splitting regex.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _tbdCode.Trim(), _colName.Trim())
    End Function
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim sID As String = IDObject.ToString
        ' The regex yields the text before the first colon, then each run that follows a colon.
        ' A:B gives A and B, A:B:C also yields C, which is ignored, and A: gives A and an empty
        ' second part. An argument with no colon gives one match, so reading mc(1) throws.
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(sID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim p1 As String = mc(0).Value.Trim
        Dim p2 As String = mc(1).Value.Trim

        ' Orders by table code first and falls back to the column name only on a tie, comparing
        ' trimmed values with VB string operators.
        If _tbdCode.Trim < p1 Then
            Return -1
        ElseIf _tbdCode.Trim > p1 Then
            Return 1
        Else
            If _colName.Trim < p2 Then
                Return -1
            ElseIf _colName.Trim > p2 Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function
    Private Sub AddSharedCommonRules()
        ' ColType must be a code found in the column types list; the rule is registered at
        ' priority 1.
        ValidationRules.AddRule(AddressOf SimpleInfoLists.ColumnTypes.ContainCode, "ColType", 1)
    End Sub
    Protected Overrides Sub AddBusinessRules()
        ' Add validation rules
        AddSharedCommonRules()
        ' Further rules come from the class schema metadata. Required fields get StringRequired at
        ' priority 0, and fields with a pattern get RegExMatch at priority 1, so what is validated
        ' can change without editing this class.
        For Each fld As BusinessRules.ClassField In BusinessRules.ClassSchema(Of TBC)._fieldList
            If fld.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            End If
        Next
        MyBase.AddBusinessRules()
    End Sub

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only from the factories, the data portal or cloning.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub
    Public Shared Function BlankTBC() As TBC
        Return New TBC()
    End Function
    ''' <summary>
    ''' Refuses a key that already exists in the database for the current business entity by raising
    ''' a SecurityException with the NOACCESS text, before the data portal creates the object.
    ''' </summary>
    Public Shared Function NewTBC(ByVal pTbdCode As String, _
        ByVal pColName As String) As TBC
        If KeyDuplicated(pTbdCode, pColName) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("TBC")))
        End If
        Return DataPortal.Create(Of TBC)(New Criteria(pTbdCode, pColName))
    End Function
    Public Shared Function NewBO(ByVal ID As String) As TBC
        ' Splits ID with the same regex as CompareTo, so ID must contain a colon.
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim p1 As String = mc(0).Value.Trim
        Dim p2 As String = mc(1).Value.Trim
        Return NewTBC(p1, p2)
    End Function

    ''' <summary>
    ''' When no row matches, the object comes back with empty key fields, because DataPortal_Fetch
    ''' then leaves the defaults untouched.
    ''' </summary>
    Public Shared Function GetTBC(ByVal pTbdCode As String, _
        ByVal pColName As String) As TBC
        Return DataPortal.Fetch(Of TBC)(New Criteria(pTbdCode, pColName))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As TBC
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim p1 As String = mc(0).Value.Trim
        Dim p2 As String = mc(1).Value.Trim
        Return GetTBC(p1, p2)
    End Function

    Public Shared Sub DeleteTBC(ByVal pTbdCode As String, _
        ByVal pColName As String)
        ' Deletes through the data portal without loading the object; the instance built by the
        ' portal takes its business entity from the current context.
        DataPortal.Delete(New Criteria(pTbdCode, pColName))
    End Sub

    ''' <summary>
    ''' Rejects a clean or invalid object with a ValidationException. ApplyEdit commits any pending
    ''' edit level, and the cached info list is cleared before the base Save routes to insert,
    ''' update or delete.
    ''' </summary>
    Public Overrides Function Save() As TBC
        If Not Me.IsDirty Then
            Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        If Not Me.IsSavable Then
            Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("TBC")))
        End If
        Me.ApplyEdit()
        TBCInfoList.InvalidateCache()
        Return MyBase.Save
    End Function
    ''' <summary>
    ''' Clone
    ''' </summary>
    Public Function CloneTBC(ByVal pTbdCode As String, _
        ByVal pColName As String) As TBC
        ' Copies this object and gives the copy the new key. MarkNew makes its next save an
        ' insert, and rules are rechecked because the new key may fail them; _DTB and all
        ' attributes carry over from the source.
        Dim val As TBC = MyBase.Clone
        val._tbdCode = pTbdCode
        val._colName = pColName
        val.MarkNew()
        val.ValidationRules.CheckRules()
        val.ApplyEdit()
        Return val
    End Function
    Public Function CloneTBC(ByVal ID As String) As TBC
        Dim mc As MatchCollection = System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim p1 As String = mc(0).Value.Trim
        Dim p2 As String = mc(1).Value.Trim

        Return CloneTBC(p1, p2)
    End Function
#End Region

#Region " Validation "


#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries the two key parts across the data portal. MyKey packs them in the same order and
    ''' form as DataPortal_Insert and KeyDuplicated, so queries match KEY_FIELDS exactly.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _tbdCode As String = String.Empty
        Public _colName As String = String.Empty
        Public Sub New(ByVal pTbdCode As String, _
                       ByVal pColName As String)
            _tbdCode = pTbdCode
            _colName = pColName
        End Sub

        Public Function MyKey() As String
            Dim val As String = String.Empty
            BusinessRules.ClassSchema(Of TBC).SetSubData("_tbdCode", _tbdCode, val)
            BusinessRules.ClassSchema(Of TBC).SetSubData("_colName", _colName, val)
            Return val
        End Function
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client, since it only copies the key and runs the rules
    ''' without touching the database.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _tbdCode = criteria._tbdCode
        _colName = criteria._colName
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads the matching rows for the current entity and type tag: key parts come back from
    ''' KEY_FIELDS and attributes from PSM_DATA, each with trailing spaces removed. If several rows
    ''' match, the last one wins; if none match, every field keeps its empty default.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim RawTBC = (From _TBC In ctx.DataContext.velvatix_RFMSCs _
                          Where _TBC.VELVATIX_DB = _DTB _
                                  AndAlso _TBC.VELVATIX_TB = TBC.xw _
                                  AndAlso _TBC.KEY_FIELDS = criteria.MyKey)
            Dim tmpXEle As String
            For Each velvatix_TABLE As velvatix_RFMSC In RawTBC
                tmpXEle = velvatix_TABLE.PSM_DATA.TrimEnd
                _tbdCode = BusinessRules.ClassSchema(Of TBC).GetSubData("_tbdCode", velvatix_TABLE.KEY_FIELDS).TrimEnd
                _colName = BusinessRules.ClassSchema(Of TBC).GetSubData("_colName", velvatix_TABLE.KEY_FIELDS).TrimEnd

                _colType = BusinessRules.ClassSchema(Of TBC).GetSubData("_colType", tmpXEle).TrimEnd
                _size = BusinessRules.ClassSchema(Of TBC).GetSubData("_size", tmpXEle).TrimEnd
                _isPk = BusinessRules.ClassSchema(Of TBC).GetSubData("_isPk", tmpXEle).TrimEnd
                _autoPk = BusinessRules.ClassSchema(Of TBC).GetSubData("_autoPk", tmpXEle).TrimEnd
                _regex = BusinessRules.ClassSchema(Of TBC).GetSubData("_regex", tmpXEle).TrimEnd
                _lookUp = BusinessRules.ClassSchema(Of TBC).GetSubData("_lookUp", tmpXEle).TrimEnd
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Packs the key and the six attributes into two strings and passes them to
    ''' velvatix_RFMSC_InsertUpdate, together with the entity code, the type tag, LookUp and
    ''' Today.ToSunDate.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx As ContextManager(Of REF_DATADataContext) = _
                                ContextManager(Of REF_DATADataContext).GetDataContext
            Dim pkeys As String = String.Empty
            BusinessRules.ClassSchema(Of TBC).SetSubData("_tbdCode", _tbdCode, pkeys)
            BusinessRules.ClassSchema(Of TBC).SetSubData("_colName", _colName, pkeys)

            Dim pAttr As String = String.Empty
            BusinessRules.ClassSchema(Of TBC).SetSubData("_colType", _colType, pAttr)
            BusinessRules.ClassSchema(Of TBC).SetSubData("_size", _size, pAttr)
            BusinessRules.ClassSchema(Of TBC).SetSubData("_isPk", _isPk, pAttr)
            BusinessRules.ClassSchema(Of TBC).SetSubData("_autoPk", _autoPk, pAttr)
            BusinessRules.ClassSchema(Of TBC).SetSubData("_regex", _regex, pAttr)
            BusinessRules.ClassSchema(Of TBC).SetSubData("_lookUp", _lookUp, pAttr)
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, TBC.xw, pkeys, _lookUp, Today.ToSunDate, pAttr)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Update reuses the insert call, so new and existing objects are written through the same
        ' procedure.
        Me.DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Rebuilds criteria from this object's own key, so the self-delete and the shared
        ' DeleteTBC run one query.
        Me.DataPortal_Delete(New Criteria(_tbdCode, _
            _colName))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim RawTBC = From _TBC In ctx.DataContext.velvatix_RFMSCs _
                        Where _TBC.VELVATIX_DB = _DTB _
                                AndAlso _TBC.VELVATIX_TB = TBC.xw _
                                AndAlso _TBC.KEY_FIELDS = criteria.MyKey
            ' Deletes every matching row in one SubmitChanges call; when nothing matches, nothing
            ' is deleted.
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(RawTBC)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Clears the info list cache on the server after each data portal call; Save already
        ' clears it on the calling side.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            TBCInfoList.InvalidateCache()
        End If
    End Sub

#End Region

    Public Overloads Shared Function Exists(ByVal ID As String) As Boolean
        ' Checks the cached TBCInfoList rather than the database, unlike KeyDuplicated.
        Return TBCInfoList.ContainsID(ID)
    End Function
    Public Overloads Shared Function KeyDuplicated(ByVal pTbdCode As String, _
                                               ByVal pColName As String) As Boolean
        ' Counts rows for the context's entity, the type tag and the packed key. Single quotes in
        ' the entity code and key are doubled so the values sit inside SQL string literals, and
        ' any count above zero means the key is taken.
        Dim strSQL As String
        Dim KeyFields As String = String.Empty
        BusinessRules.ClassSchema(Of TBC).SetSubData("_tbdCode", pTbdCode, KeyFields)
        BusinessRules.ClassSchema(Of TBC).SetSubData("_colName", pColName, KeyFields)

        Dim xStrSQL As XElement
        xStrSQL = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= Replace(velvatixContext.CurrentBECode, "'", "''") %>' AND VELVATIX_TB = '<%= TBC.xw %>' AND KEY_FIELDS = '<%= Replace(KeyFields, "'", "''") %>'</SqlText>
        strSQL = xStrSQL.Value.Trim
        Return SQLCommander.GetScalarInteger(strSQL, "") > 0
    End Function

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        ' Generic clone entry for IGenPartObject; newId must follow the tbdCode:colName form.
        Return CloneTBC(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        ' Explicit interface member that defers to the public getBO1, which calls the shared
        ' GetBO.
        Return Me.getBO1(id)
    End Function

    ''' <summary>
    ''' give Creat/Edit/Delete/Utility menus
    ''' </summary>
    Function myCommands() As String() Implements IGenPartObject.myCommands
        ' Uses the shared standard reference command set; nothing here is specific to this class.
        Dim val As String() = velvatix.Helper.Action.StandardReferenceCommands
        Return val
    End Function

    Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(TBC).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
        ' Derives the short name from the runtime type name through the Leaf extension.
        Dim lst As String = GetType(TBC).ToString()
        Return lst.Leaf()
    End Function

    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        ' Generic screens list these objects through the TBCInfoList.
        Return TBCInfoList.GetTBCInfoList()
    End Function

#Region " Data Portal "

    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Deserialization does not run the constructor, where the Handles clause is wired, so the
        ' ColType handler is attached again here.
        MyBase.OnDeserialized(context)
        AddHandler PropertyChanged, AddressOf TBC_PropertyChanged
    End Sub
    Private Sub TBC_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
        ' Applies a default size when ColType changes: a type matching Lookup sets Size to 15,
        ' otherwise one matching Description sets 50, and any other type leaves Size as it was.
        ' The integer becomes text when stored, and writing the field directly raises no Size
        ' change or rule check.
        If e.PropertyName = "ColType" Then
            If ColType.MatchesRegExp("Lookup", True) = True Then
                _size = 15
            ElseIf ColType.MatchesRegExp("Description", True) = True Then
                _size = 50
            End If
        End If
    End Sub
#End Region

#Region "Document Link"
    Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' Links this column to its parent table's document: table code ORD gives TBD#ORD, with TBD
        ' as the transaction type below.
        Return String.Format("TBD#{0}", _tbdCode)
    End Function
    Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "TBD"
    End Function

#End Region
End Class
