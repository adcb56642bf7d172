' EPH is a CSLA editable business object kept as one row of the shared table velvatix_RFMSC, which
' it shares with other record types. A row is found by three columns: the business entity code
' captured at construction, the fixed tag STR_EPH, and a key string that packs the code and sub
' values. The Dag value goes to its own LOOKUP column, and the other attributes are packed into
' PSM_DATA through the ClassSchema SetSubData and GetSubData helpers. Shared factories wrap the
' key in a Criteria and go through the DataPortal, and Save checks state and clears the
' EPHInfoList cache before saving. String IDs use the form "code:sub", and several methods parse
' that form with the same regex.
Imports Csla
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports System.Security
Imports System.Data.SqlClient
Imports System.ComponentModel

Namespace RE

    ''' <summary>
    ''' Maps to the table velvatix_RFMSC
    ''' </summary>
    <Serializable()> _
    Public Class EPH : Inherits BusinessBase(Of EPH)
        Implements IGenPartObject, IComparable

#Region "Business Properties"
        ''' <summary>
        ''' Set from the current business entity code when the object is built, and then used to
        ''' scope every fetch, insert and delete. A later change of context does not affect an
        ''' existing instance.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Written to VELVATIX_TB so that EPH rows can be told apart from the other record types in
        ''' the shared table.
        ''' </summary>
        Public Const STR_EPH As String = "PEH"

        Private _ephCode As String = String.Empty
        ''' <summary>
        ''' Marked as a primary-key field that is not an identity column. It is read-only and set
        ''' only by create, fetch or CloneEPH.
        ''' </summary>
        <DataObjectFieldAttribute(True, False)> _
        Public ReadOnly Property EphCode As String
            Get
                Return _ephCode
            End Get
        End Property
        Private _ephSub As String = String.Empty
        <DataObjectFieldAttribute(True, False)> _
        Public ReadOnly Property EphSub As String
            Get
                Return _ephSub
            End Get
        End Property
        Private _descriptn As String = String.Empty
        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal Value As String)
                ' With True, CanWriteProperty throws when the caller may not write. Nothing is
                ' stored as an empty string, so Equals never meets a null, and only a real change
                ' marks the object dirty and reruns its rules.
                CanWriteProperty("Descriptn", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _descriptn.Equals(Value) Then
                    _descriptn = Value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        Private _dag As String = String.Empty
        Public Property Dag() As String
            Get
                Return _dag
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Dag", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _dag.Equals(Value) Then
                    _dag = Value
                    PropertyHasChanged("Dag")
                End If
            End Set
        End Property


        Private _eventType As String = String.Empty
        Public Property EventType() As String
            Get
                Return _eventType
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("EventType", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _eventType.Equals(Value) Then
                    _eventType = Value
                    PropertyHasChanged("EventType")
                End If
            End Set
        End Property

        Private _editMode As String = String.Empty
        Public Property EditMode() As String
            Get
                Return _editMode
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("EditMode", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _editMode.Equals(Value) Then
                    _editMode = Value
                    PropertyHasChanged("EditMode")
                End If
            End Set
        End Property

        Private _autoKey As String = String.Empty
        Public Property AutoKey() As String
            Get
                Return _autoKey
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("AutoKey", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _autoKey.Equals(Value) Then
                    _autoKey = Value
                    PropertyHasChanged("AutoKey")
                End If
            End Set
        End Property

        Private _suspend As String = String.Empty
        Public Property Suspend() As String
            Get
                Return _suspend
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Suspend", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _suspend.Equals(Value) Then
                    _suspend = Value
                    PropertyHasChanged("Suspend")
                End If
            End Set
        End Property

        Private _targetObj As String = String.Empty
        Public Property TargetObj() As String
            Get
                Return _targetObj
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("TargetObj", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _targetObj.Equals(Value) Then
                    _targetObj = Value
                    PropertyHasChanged("TargetObj")
                End If
            End Set
        End Property

        Protected Overrides Function GetIdValue() As Object

            ' The ID trims both parts and joins them with a colon, so code "AB " and sub "1" give
            ' "AB:1". This is the form that CompareTo, NewBO, GetBO and CloneEPH parse.
            Return String.Format("{0}:{1}", _ephCode.Trim, _ephSub.Trim)
        End Function
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim idstr As String = IDObject.ToString
            ' The pattern matches the text before the first colon and then each segment after a
            ' colon. "AB:1" gives "AB" and "1", and "A:B:C" keeps only A and B. Text with no colon
            ' yields one match, so keys(1) throws.
            Dim keys As MatchCollection = Regex.Matches(idstr, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim s_ephCode As String = keys(0).Value.Trim
            Dim s_ephSub As String = keys(1).Value.Trim

            ' Orders by trimmed code first and then by sub, using VB string comparison.
            If _ephCode.Trim < s_ephCode Then Return -1
            If _ephCode.Trim > s_ephCode Then Return 1
            If _ephSub.Trim < s_ephSub Then Return -1
            If _ephSub.Trim > s_ephSub Then Return 1
            Return 0
        End Function

#End Region

#Region "Validation Rules"
        Private Sub AddSharedCommonRules()
        End Sub
        ''' <summary>
        ''' Rules come from the ClassSchema field list: StringRequired at priority 0, a regex match
        ''' at priority 1 and a live-code check at priority 2. Lower priorities are evaluated first.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each fd As ClassField In ClassSchema(Of EPH)._fieldList
                If fd.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, fd.FieldName, 0)

                If Not String.IsNullOrEmpty(fd.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                       New CommonRules.RegExRuleArgs(fd.FieldName, fd.RegexPattern), 1)
                End If
                ' Only fields whose names CATMAPInfoList recognises as codes get the LKUInfoList
                ' live-code check.
                If CATMAPInfoList.ContainsCode(fd.FieldName) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fd.FieldName, 2)
            Next
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region "Authorization Rules"


#End Region

#Region "Constructors"

        ''' <summary>
        ''' The constructor is private, so instances come only from the factories and the
        ''' DataPortal.
        ''' </summary>
        Private Sub New()
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        Public Shared Function BlankEPH() As EPH
            Return New EPH()
        End Function

        Public Shared Function NewEPH(ByVal pEphCode As String, ByVal pEphSub As String) As EPH
            ' A key that already exists is rejected with a SecurityException carrying the NOACCESS
            ' message, not with a validation error.
            If KeyDuplicated(pEphCode, pEphSub) Then
                Throw New SecurityException( _
                    String.Format(SatResourceProxy.ResStr("NOACCESS"), _
                    SatResourceProxy.ResStr("EPH")))
            End If
            ' DataPortal_Create is marked RunLocal, so creation runs on the client without a
            ' database call.
            Return DataPortal.Create(Of EPH)(New Criteria(pEphCode, pEphSub))
        End Function
        ''' <summary>
        ''' Splits "code:sub" with the same regex as CompareTo, so an ID without a colon throws
        ''' before any duplicate check.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As EPH
            Dim keys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim s_ephCode As String = keys(0).Value.Trim
            Dim s_ephSub As String = keys(1).Value.Trim
            Return NewEPH(s_ephCode, s_ephSub)
        End Function
        Public Shared Function GetEPH(ByVal pEphCode As String, ByVal pEphSub As String) As EPH

            Return DataPortal.Fetch(Of EPH)(New Criteria(pEphCode, pEphSub))
        End Function
        Public Shared Function GetBO(ByVal ID As String) As EPH
            Dim keys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim s_ephCode As String = keys(0).Value.Trim
            Dim s_ephSub As String = keys(1).Value.Trim
            Return GetEPH(s_ephCode, s_ephSub)
        End Function

        Public Shared Sub DeleteEPH(ByVal pEphCode As String, ByVal pEphSub As String)

            DataPortal.Delete(New Criteria(pEphCode, pEphSub))
        End Sub

        ''' <summary>
        ''' Save refuses a clean object and then an invalid one, and it commits pending edits before
        ''' saving. The base Save returns the saved instance, which callers should keep in place of
        ''' the old one.
        ''' </summary>
        Public Overloads Overrides Function Save() As EPH

            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If

            If Not IsSavable Then
                Throw New Validation.ValidationException( _
                    String.Format(SatResourceProxy.ResStr("INVALID"), _
                    SatResourceProxy.ResStr("EPH")))
            End If

            ApplyEdit()
            'Invalidate List cache
            EPHInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        Public Function CloneEPH(ByVal ID As String) As EPH
            ' Clone copies the whole object graph, so the source keeps its key. The copy takes the
            ' new key and is marked new, which makes its save insert a row.
            Dim clonedEPH As EPH = MyBase.Clone
            Dim keys As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim s_ephCode As String = keys(0).Value.Trim
            Dim s_ephSub As String = keys(1).Value.Trim
            clonedEPH._ephCode = s_ephCode
            clonedEPH._ephSub = s_ephSub
            ' Mark the new EPH as being New
            clonedEPH.MarkNew()
            ' Check all the business rules
            clonedEPH.ValidationRules.CheckRules()
            ' Commits the edit level so that the clone starts with no pending undo state.
            clonedEPH.ApplyEdit()
            Return clonedEPH
        End Function

        <Serializable()> Private Class Criteria
            Public _ephCode As String = String.Empty
            Public _ephSub As String = String.Empty
            Public Sub New(ByVal pEphCode As String, ByVal pEphSub As String)
                _ephCode = pEphCode
                _ephSub = pEphSub
            End Sub
            ''' <summary>
            ''' Packs the key in the same field order as AddInsertParameters and KeyDuplicated.
            ''' Fetch and delete find stored rows only while all three build the key the same way.
            ''' </summary>
            Public Function MyKey() As String
                Dim ks As String = String.Empty
                ClassSchema(Of EPH).SetSubData("_ephCode", _ephCode, ks)
                ClassSchema(Of EPH).SetSubData("_ephSub", _ephSub, ks)
                Return ks
            End Function
        End Class

        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _ephCode = criteria._ephCode
            _ephSub = criteria._ephSub
            ' Rules run at once, so a new object already reports broken rules such as empty
            ' required fields.
            ValidationRules.CheckRules()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' The query filters by business entity code, tag and packed key. If no row
                ' matches, all fields keep their empty defaults and no error is raised. If several
                ' rows match, the last one read wins.
                Dim query = From _EPH In ctx.DataContext.velvatix_RFMSCs _
                        Where _EPH.VELVATIX_DB = _DTB _
                        AndAlso _EPH.VELVATIX_TB = STR_EPH _
                        AndAlso _EPH.KEY_FIELDS = criteria.MyKey()
                For Each _EPH In query
                    ' PSM_DATA holds every non-key attribute, and each GetSubData call below
                    ' extracts one named part of it.
                    Dim attributes As String = _EPH.PSM_DATA.TrimEnd
                    Dim mykey As String = _EPH.KEY_FIELDS.Trim
                    _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", mykey).TrimEnd
                    _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", mykey).TrimEnd
                    ' Dag lives in its own LOOKUP column and is trimmed on both sides, while the
                    ' packed attributes are only trimmed at the end.
                    _dag = _EPH.LOOKUP.Trim
                    _descriptn = ClassSchema(Of EPH).GetSubData("_descriptn", attributes).TrimEnd
                    _eventType = ClassSchema(Of EPH).GetSubData("_eventType", attributes).TrimEnd
                    _editMode = ClassSchema(Of EPH).GetSubData("_editMode", attributes).TrimEnd
                    _suspend = ClassSchema(Of EPH).GetSubData("_suspend", attributes).TrimEnd
                    _targetObj = ClassSchema(Of EPH).GetSubData("_targetObj", attributes).TrimEnd
                    _autoKey = ClassSchema(Of EPH).GetSubData("_autoKey", attributes).TrimEnd
                Next
            End Using
        End Sub

        ''' <summary>
        ''' A single stored procedure handles both new and existing rows, which is why
        ''' DataPortal_Update just calls this method.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using mgr As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = mgr.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Mirrors DataPortal_Fetch: the key goes to KEY_FIELDS, Dag to LOOKUP and the remaining
        ''' attributes to one packed PSM_DATA string.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
            cm.Parameters.AddWithValue("@VELVATIX_TB", STR_EPH)
            Dim mykey As String = String.Empty
            ClassSchema(Of EPH).SetSubData("_ephCode", _ephCode, mykey)
            ClassSchema(Of EPH).SetSubData("_ephSub", _ephSub, mykey)
            cm.Parameters.AddWithValue("@KEY_FIELDS", mykey.TrimEnd)
            cm.Parameters.AddWithValue("@LOOKUP", _dag.Trim)
            Dim attributes As String = String.Empty
            ClassSchema(Of EPH).SetSubData("_descriptn", _descriptn, attributes)
            ClassSchema(Of EPH).SetSubData("_eventType", _eventType, attributes)
            ClassSchema(Of EPH).SetSubData("_editMode", _editMode, attributes)
            ClassSchema(Of EPH).SetSubData("_suspend", _suspend, attributes)
            ClassSchema(Of EPH).SetSubData("_targetObj", _targetObj, attributes)
            ClassSchema(Of EPH).SetSubData("_autoKey", _autoKey, attributes)
            cm.Parameters.AddWithValue("@PSM_DATA", attributes)
            ' Records the save time through the ToSunDate extension on the current time.
            cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
        End Sub

        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Builds a Criteria from the object's own key so that deletion shares the
            ' criteria-based path.
            DataPortal_Delete(New Criteria(_ephCode, _ephSub))
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using mgr As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = mgr.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.Text
                    ' Deletes by the same three columns that identify the row when it is fetched.
                    cm.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                    ' If substitutes an empty string for Nothing, so AddWithValue never receives a
                    ' null value.
                    cm.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                    cm.Parameters.AddWithValue("@VELVATIX_TB", STR_EPH)
                    cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria.MyKey, String.Empty))
                    cm.ExecuteNonQuery()

                End Using
            End Using
        End Sub

        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)

            ' After any data portal call that runs on the server, the EPHInfoList cache is cleared
            ' so that lists reflect the change.
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                'Refresh List cache
                EPHInfoList.InvalidateCache()
            End If
        End Sub

#End Region

#Region "Extra business functions"
        ''' <summary>
        ''' Answers from EPHInfoList by ID rather than querying the table directly.
        ''' </summary>
        Public Shared Function Exists(ByVal ID As String) As Boolean
            Return EPHInfoList.ContainsID(ID)
        End Function
        Public Shared Function KeyDuplicated(ByVal pEphCode As String, ByVal pEphSub As String) As Boolean
            Dim ks As String = String.Empty
            ClassSchema(Of EPH).SetSubData("_ephCode", pEphCode, ks)
            ClassSchema(Of EPH).SetSubData("_ephSub", pEphSub, ks)

            ' The XElement's Value joins its string parts into one SQL text. Single quotes in the
            ' packed key are doubled, and the business entity code is read from the context at
            ' call time.
            Dim qrString As String = _
                New XElement("SqlText", _
                             "SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='", _
                             Context.velvatixContext.CurrentBECode, _
                             "' AND VELVATIX_TB = '", STR_EPH, _
                             "' AND KEY_FIELDS='", _
                              If(ks, String.Empty).Replace("'", "''"), _
                             "'").Value.Trim


            ' Any count above zero counts as a duplicate.
            Return SQLCommander.GetScalarInteger(qrString, "") > 0
        End Function

#End Region

#Region "IGenPartObj"

        ''' <summary>
        ''' Implements the generic clone by delegating to CloneEPH, which expects newId in
        ''' "code:sub" form.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return CloneEPH(newId)
        End Function

        ''' <summary>
        ''' Delegates to GetBO, which fetches from the database.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(EPH).ToString
        End Function
        Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return spcExtensions.Leaf(GetType(EPH).ToString)
        End Function
        Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            ' Returns the list from EPHInfoList, the same list whose cache Save and data portal
            ' calls clear.
            Return EPHInfoList.GetEPHInfoList
        End Function
        Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands()
        End Function
#End Region

    End Class


End Namespace
