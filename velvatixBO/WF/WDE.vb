' Stores, loads and caches one kind of record in the shared velvatix_RFMSC table. Each row is
' picked out by the code from Context.velvatixContext.CurrentBECode, the tag "WDE" and a key code,
' and its other fields are packed into the PSM_DATA column. WDE is the editable object: it is
' created, fetched, saved and deleted through the CSLA DataPortal, and each save clears the
' WDEInfoList cache. WDEInfoList loads every row for the current BE code into read-only WDEInfo
' items, plus a dictionary by code, and reloads both when the BE code changes. WDEInfo also
' evaluates its stored expression against a workflow task's form.
#Region "Statements"

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

#End Region

Namespace WF
#Region "WDE"

    ''' <summary>
    ''' Editable record keyed by the code in _wdeCode; it implements IGenPartObject so generic
    ''' callers can fetch, clone and list it through the interface members at the end of the class.
    ''' </summary>
    <Serializable()> _
    Public Class WDE
        Inherits Csla.BusinessBase(Of WDE)
        Implements IGenPartObject, IComparable
        ''' <summary>
        ''' BE code captured when the object is constructed; fetch, insert and delete all filter on
        ''' it, so an object keeps its original BE code even if the context changes later.
        ''' </summary>
        Private _DTB As String = String.Empty

#Region "Business Methods"
        ''' <summary>
        ''' Tag written to VELVATIX_TB so this type's rows can share velvatix_RFMSC with other rows;
        ''' KeyDuplicated and WDEInfoList repeat the same literal, and all of them must stay equal.
        ''' </summary>
        Private Const yy As String = "WDE"

        ''' <summary>
        ''' Key code, read-only from outside and set only by DataPortal_Create, FetchObject or
        ''' CloneWDE.
        ''' </summary>
        Private _wdeCode As String = String.Empty 'Code

        Private _whd As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _expression As String = String.Empty


        <DataObjectField(True, False)> _
        Public ReadOnly Property WdeCode() As String
            Get
                Return _wdeCode
            End Get
        End Property
        Public Property Whd() As String
            Get
                Return _whd
            End Get
            Set(ByVal value As String)
                ' Each setter follows the same pattern: Nothing becomes an empty string so the
                ' field is never Nothing, and PropertyHasChanged fires only on a real change,
                ' which marks the object dirty and reruns that property's rules.
                CanWriteProperty("Whd", True)
                If value Is Nothing Then value = String.Empty
                If Not _whd.Equals(value) Then
                    _whd = value
                    PropertyHasChanged("Whd")
                End If
            End Set
        End Property

        Public Function MyWHDInfo() As WHDInfo
            ' Looks the code up in WHDInfoList on every call; nothing is stored on this object.
            Return WHDInfoList.GetWHDInfo(_whd)
        End Function

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Descriptn", True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        Public Property Expression() As String
            Get
                Return _expression
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Expression", True)
                If value Is Nothing Then value = String.Empty
                If Not _expression.Equals(value) Then
                    _expression = value
                    PropertyHasChanged("Expression")
                End If
            End Set
        End Property


        'Define the primary business key
        'Unique object key: WDE
        Protected Overrides Function GetIdValue() As Object
            ' CSLA uses this value as the object's identity, so two WDE objects with the same code
            ' count as equal.
            Return _wdeCode
        End Function
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            ' Compares the trimmed code with the trimmed text of the argument using VB string
            ' operators, so code 'A1 ' against 'A1' returns 0; a Nothing argument throws on
            ' ToString.
            Dim id As String = IDObject.ToString
            Dim IDTrimed As String = id.Trim
            If _wdeCode.Trim < IDTrimed Then
                Return -1
            ElseIf _wdeCode.Trim > IDTrimed Then
                Return 1
            Else
                Return 0
            End If
        End Function

        'Add the business rule
        Private Sub AddSharedCommonRules()
            ' Whd must be empty or an existing code in WHDInfoList; priority 1 runs after the
            ' priority 0 required checks.
            ValidationRules.AddRule(AddressOf WHDInfoList.ContainsCode, "Whd", 1)
        End Sub

        Protected Overrides Sub AddBusinessRules()

            AddSharedCommonRules()

            ' Rules come from the schema field list: required fields get StringRequired (priority
            ' 0), fields with a pattern get a regex check (priority 1), and fields that
            ' CATMAPInfoList.ContainsCode accepts get LKUInfoList.ContainsLiveCode (priority 2).
            For Each rule As ClassField In ClassSchema(Of WDE)._fieldList
                If rule.Required Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, rule.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(rule.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(rule.FieldName, rule.RegexPattern), 1)
                End If
                If CATMAPInfoList.ContainsCode(rule, Nothing) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, rule.FieldName, 2)
                End If
            Next
            MyBase.AddBusinessRules()
        End Sub
#End Region


        Private Sub New()
            ' Runs on whichever side creates the instance, including the data portal before a
            ' fetch, insert or delete.
            _DTB = Context.velvatixContext.CurrentBECode()

        End Sub
        ''' <summary>
        ''' Returns a bare instance with no code and no rules checked, without touching the data
        ''' portal or the database.
        ''' </summary>
        Public Shared Function BlankWDE() As WDE
            Return New WDE
        End Function
        Public Shared Function NewWDE(ByVal pWde As String) As WDE
            ' Asks the database directly rather than the cache; an existing key raises
            ' SecurityException with the NOACCESS message instead of returning the stored record.
            If KeyDuplicated(pWde) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("WDE")))
            ' Create runs locally (RunLocal) and only copies the code and checks the rules;
            ' nothing is written until Save.
            Return DataPortal.Create(Of WDE)(New Criteria(pWde))
        End Function
        Public Shared Function NewBO(ByVal ID As String) As WDE
            ' Trims before creating, so ' X1 ' creates code 'X1'; NewWDE itself does not trim.
            Dim IDTrimed As String = ID.Trim
            Return NewWDE(IDTrimed)
        End Function

        Public Shared Function GetWDE(ByVal pWde As String) As WDE
            ' When no row matches, the returned object has empty fields and is still marked new,
            ' so a missing code does not raise an exception.
            Return DataPortal.Fetch(Of WDE)(New Criteria(pWde))
        End Function
        Public Shared Function GetBO(ByVal ID As String) As WDE
            Dim IDTrimed As String = ID.Trim
            Return GetWDE(IDTrimed)
        End Function

        Public Shared Sub DeleteWDE(ByVal pWde As String)
            ' Deletes by code without loading the object first; the code is not trimmed here.
            DataPortal.Delete(New Criteria(pWde))
        End Sub

        Public Overloads Overrides Function Save() As WDE
            ' Saving an unchanged object throws NOTDIRTY instead of doing nothing, and an object
            ' with broken rules throws INVALID.
            If Not Me.IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not Me.IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WDE")))
            ' Commits pending edit levels so the saved state includes them.
            Me.ApplyEdit()
            ' Cleared before the save runs, so the next GetWDEInfoList call rereads the table.
            WDEInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        Public Function CloneWDE(ByVal ID As String) As WDE
            ' Clone copies every field, then the trimmed new code replaces the key; MarkNew flags
            ' the copy as new and, in CSLA, dirty, so Save accepts it, and CheckRules validates
            ' the copied values.
            Dim retWDE As WDE = MyBase.Clone
            Dim IDTrimed As String = ID.Trim
            retWDE._wdeCode = IDTrimed
            retWDE.MarkNew()
            retWDE.ValidationRules.CheckRules()
            retWDE.ApplyEdit()
            Return retWDE
        End Function


        '
        '******** Data Access
        '
        <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            With criteria
                ' Only the key comes from the criteria; the other fields stay empty until set.
                _wdeCode = ._wdeCode
            End With
            ValidationRules.CheckRules()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            '
            ' DataPortal.Fetch uses a Criteria object for filtering in most of the data access methods
            ' 
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    ' Reads the single row for this BE code, tag and key; a Nothing code is sent
                    ' as an empty string.
                    cm.CommandText = "SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                    cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                    cm.Parameters.AddWithValue("@VELVATIX_TB", yy)
                    cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._wdeCode, String.Empty))

                    Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                        If dr.Read Then
                            FetchObject(dr)
                            ' Reached only when a row was read, turning the object from new to
                            ' existing.
                            MarkOld()
                        End If
                    End Using
                End Using
            End Using
        End Sub
        Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
            ' Trailing spaces are trimmed from the stored key and from each packed value, so 'A1
            ' ' in the table becomes 'A1'.
            _wdeCode = dr.GetString("KEY_FIELDS").TrimEnd
            Dim data As String = dr.GetString("PSM_DATA").TrimEnd
            ' Each field is pulled from the packed PSM_DATA text by its private field name; these
            ' names must match the ones written in AddInsertParameters.
            _whd = ClassSchema(Of WDE).GetSubData("_whd", data).TrimEnd
            _descriptn = ClassSchema(Of WDE).GetSubData("_descriptn", data).TrimEnd
            _expression = ClassSchema(Of WDE).GetSubData("_expression", data).TrimEnd

        End Sub


        ''' <summary>
        ''' Shared by all WDE instances, so inserts and updates from this process run one at a time.
        ''' </summary>
        Private Shared _lockObj As New Object
        Protected Overrides Sub DataPortal_Insert()
            SyncLock _lockObj
                Using cn As ConnectionManager = ConnectionManager.GetManager
                    Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                        cm.CommandType = CommandType.StoredProcedure
                        ' One stored procedure does both insert and update, which is why
                        ' DataPortal_Update just calls this method.
                        cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                        AddInsertParameters(cm)
                        cm.ExecuteNonQuery()
                    End Using
                End Using
            End SyncLock
        End Sub


        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            Dim mfc As String
            mfc = String.Empty
            Dim mfd As String
            mfd = String.Empty
            ' The key is packed into mfc and the data fields into mfd, under the same field names
            ' FetchObject reads back.
            ClassSchema(Of WDE).SetSubData("_wdeCode", _wdeCode, mfc)
            ClassSchema(Of WDE).SetSubData("_whd", _whd, mfd)
            ClassSchema(Of WDE).SetSubData("_descriptn", _descriptn, mfd)
            ClassSchema(Of WDE).SetSubData("_expression", _expression, mfd)

            cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
            cm.Parameters.AddWithValue("@VELVATIX_TB", yy)
            ' The trimmed packed key goes to KEY_FIELDS, Whd is also sent on its own as LOOKUP,
            ' and the packed data goes to PSM_DATA.
            cm.Parameters.AddWithValue("@KEY_FIELDS", mfc.Trim)
            cm.Parameters.AddWithValue("@LOOKUP", _whd)
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            cm.Parameters.AddWithValue("@PSM_DATA", mfd)
        End Sub

        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Deletes by the object's current code through the same method the shared DeleteWDE
            ' reaches.
            DataPortal_Delete(New Criteria(_wdeCode))
        End Sub

        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    ' Removes any row matching this BE code, tag and key; if no row matches, it is
                    ' not an error.
                    cm.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                    cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                    cm.Parameters.AddWithValue("@VELVATIX_TB", yy)
                    cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._wdeCode, String.Empty))
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        '
        '
        '   Public Checking Functions
        '
        '
        '
        'Public Checking Function for class

        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            ' Clears only on the server side, where the data portal ran; on the client, Save has
            ' already cleared the cache.
            If ApplicationContext.ExecutionLocation = _
                ApplicationContext.ExecutionLocations.Server Then
                WDEInfoList.InvalidateCache()
            End If
        End Sub

        <Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' Serializable so the code can travel to a remote data portal.
            ''' </summary>
            Public _wdeCode As String = String.Empty
            Public Sub New(ByVal pWdeCode As String)
                _wdeCode = pWdeCode
            End Sub
        End Class
        Public Shared Function Exists(ByVal pWde As String) As Boolean
            ' Checks the cached list for the current BE code, unlike KeyDuplicated, which queries
            ' the table.
            Return WDEInfoList.ContainsCode(pWde)
        End Function

        Public Shared Function KeyDuplicated(ByVal pWde As String) As Boolean
            ' The SQL text is built inside an XElement and read back through Value; single quotes
            ' in the BE code and key are doubled before they go into the literals.
            Dim mySQLString As New XElement("SqlText")
            mySQLString.Add("SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='" _
                            & Replace(Context.velvatixContext.CurrentBECode(), "'", "''") _
                            & "' AND VELVATIX_TB='" _
                            & "WDE" _
                            & "' AND KEY_FIELDS='" _
                            & Replace(pWde, "'", "''") _
                            & "'")
            Dim mySQL As String = mySQLString.Value.Trim
            ' Any count above zero means the key exists, e.g. a count of 1 returns True.
            Return SQLCommander.GetScalarInteger(mySQL, "") > 0
        End Function

        ''' <summary>
        ''' Interface entry points: CloneBO and GetBO route to CloneWDE and GetBO, both of which
        ''' trim the ID.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
            Return CloneWDE(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
            Return getBO1(id)

        End Function

        Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
            ' Appends 'Seperator' and 'Test', in that order, after the standard reference
            ' commands.
            Dim myReturn As List(Of String) = Helper.Action.StandardReferenceCommands().ToList
            myReturn.Add("Seperator")
            myReturn.Add("Test")
            Return myReturn.ToArray
        End Function

        Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
            Return GetType(WDE).ToString
        End Function

        Public Function myName() As String Implements Helper.IGenPartObject.myName
            Return GetType(WDE).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
            ' Returns the shared cached list itself.
            Return WDEInfoList.GetWDEInfoList
        End Function

    End Class

#End Region

#Region "Wde Info"
    ''' <summary>
    ''' Read-only projection of one row, loaded from the same KEY_FIELDS and PSM_DATA layout WDE
    ''' uses; IInfo exposes its code, Whd and description under generic names.
    ''' </summary>
    <Serializable()> _
    Public Class WDEInfo
        Inherits Csla.ReadOnlyBase(Of WDEInfo)
        Implements IComparable, velvatix.Helper.IInfo


#Region "Business Methods"
        Private _wdeCode As String = String.Empty
        Private _whd As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _expression As String = String.Empty


        Public ReadOnly Property WdeCode() As String
            Get
                Return _wdeCode
            End Get
        End Property

        Public ReadOnly Property Whd() As String
            Get
                Return _whd
            End Get
        End Property
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property

        Public ReadOnly Property Expression() As String
            Get
                Return _expression
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            Return _wdeCode
        End Function
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim id As String = IDObject.ToString
            Dim IDTrimed As String = id.Trim
            If _wdeCode.Trim < IDTrimed Then
                Return -1
            ElseIf _wdeCode.Trim > IDTrimed Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
            Get
                Return _wdeCode
            End Get
        End Property

        ''' <summary>
        ''' LookUp maps to Whd, the same value WDE writes to the LOOKUP column.
        ''' </summary>
        Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
            Get
                Return _whd
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property


#End Region

        ''' <summary>
        ''' Clears the whole shared list cache, not just this item.
        ''' </summary>
        Public Sub InvalidateCache()
            WDEInfoList.InvalidateCache()
        End Sub

        Friend Shared Function GetWDEInfo(ByVal dr As Csla.Data.SafeDataReader) As WDEInfo
            ' To convert (load from datareader) the item that just fetech to smallData
            Return New WDEInfo(dr)
        End Function

        ''' <summary>
        ''' Placeholder holding only the code, with every other field empty; lookups return it
        ''' instead of Nothing for unknown codes.
        ''' </summary>
        Public Shared Function EmptyWDEInfo(Optional ByVal pWdeCode As String = "") As WDEInfo
            Dim mWDEInfo As New WDEInfo()
            With mWDEInfo
                ._wdeCode = pWdeCode
            End With


            Return mWDEInfo
        End Function

        ''' <summary>
        ''' Must stay in step with WDE.FetchObject: the same columns, field names and end-trimming.
        ''' </summary>
        Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
            ' To convert
            _wdeCode = dr.GetString("KEY_FIELDS").TrimEnd
            Dim data As String = dr.GetString("PSM_DATA").TrimEnd
            _whd = ClassSchema(Of WDE).GetSubData("_whd", data).TrimEnd
            _descriptn = ClassSchema(Of WDE).GetSubData("_descriptn", data).TrimEnd
            _expression = ClassSchema(Of WDE).GetSubData("_expression", data).TrimEnd

        End Sub


        Private Sub New()
        End Sub

        Public Function Evaluate(ByVal pTask As WFT, ByVal isApproved As Boolean) As Object
            ' A code matching the pattern for the literal text <Release> skips the expression and
            ' passes isApproved through, while <Reject> returns the opposite; e.g. isApproved
            ' False on <Reject> returns True.
            If WdeCode.MatchesRegExp("^\<Release\>$", True) Then
                TextLogger.Debug("Condition {0} return: {1}", WdeCode, isApproved)
                Return isApproved
            ElseIf WdeCode.MatchesRegExp("^\<Reject\>$", True) Then
                TextLogger.Debug("Condition {0} return: {1}", WdeCode, isApproved)
                Return Not isApproved
            Else
                ' Any other code with an empty expression always passes.
                If String.IsNullOrEmpty(Expression) Then
                    TextLogger.Debug("Empty Condition always return: true")
                    Return True
                Else
                    TextLogger.Debug("Evaluate expression for task {0}: {1}", pTask.TaskId, Expression)
                    ' The form's functions are added to the evaluator before parsing and removed
                    ' afterwards, so the expression can call them; the result is returned as
                    ' whatever type the evaluator produced, not forced to Boolean.
                    Dim myPForm As PFD = pTask.GetWorkflowForm
                    Dim myEvaluator As New Evaluator(eParserSyntax.Vb, False)
                    myEvaluator.AddEnvironmentFunctions(myPForm)
                    Dim Value As Object = myEvaluator.Parse(Expression).value
                    myEvaluator.RemoveEnvironmentFunctions(myPForm)
                    TextLogger.Debug("Condition {0} return: {1}", WdeCode, Value)
                    Return Value
                End If
            End If
        End Function

        ''' <summary>
        ''' This overload has no &lt;Release&gt; or &lt;Reject&gt; shortcuts: an empty expression
        ''' gives True, otherwise CBool converts the result and throws InvalidCastException when it
        ''' can't.
        ''' </summary>
        Function Evaluate(ByVal pTask As WFT) As Boolean
            If String.IsNullOrEmpty(Expression) Then Return True
            Dim myPForm As PFD = pTask.GetWorkflowForm
            Dim myEvaluator As New Evaluator(eParserSyntax.Vb, False)
            myEvaluator.AddEnvironmentFunctions(myPForm)
            Dim Value As Object = myEvaluator.Parse(Expression).value
            myEvaluator.RemoveEnvironmentFunctions(myPForm)
            Return CBool(Value)
        End Function
    End Class
#End Region

#Region "Wde Info List"

    ''' <summary>
    ''' Read-only list of WDEInfo, cached per process in shared fields and reloaded when the current
    ''' BE code differs from the one it was built for.
    ''' </summary>
    <Serializable()> _
    Public Class WDEInfoList
        Inherits Csla.ReadOnlyListBase(Of WDEInfoList, WDEInfo)
        Private Const _SUNTB As String = "WDE"
        ''' <summary>
        ''' Cached list and code dictionary; InvalidateCache clears both, and each is rebuilt on
        ''' next use.
        ''' </summary>
        Private Shared _list As WDEInfoList
        Private Shared _wdeDic As Dictionary(Of String, WDEInfo)


        '*Define these two below #Cache Control#
        Private Shared _DTB As String = String.Empty '*'Cache control 1 (database basis)
        ''' <summary>
        ''' Serializes list fetches within this process.
        ''' </summary>
        Private Shared _lockObj As New Object

        '
        '  Print Function 

        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer 'Return Number of record that been transfer

            ' Table named after the full type name; ObjectAdapter fills it from WDE objects, so
            ' its columns follow WDE's public properties.
            Dim myobjList As New DataTable(GetType(WDE).ToString)
            Dim oa As New Csla.Data.ObjectAdapter


            For Each myObjInfo As WDEInfo In GetWDEInfoList()

                ' Keeps codes in the inclusive range Code_From to Code_To by string order; e.g.
                ' From 'A' To 'B' keeps 'A' and 'AZ' but skips 'B1', which sorts after 'B'.
                If myObjInfo.Code < Code_From OrElse myObjInfo.Code > Code_To Then
                    '"Skip"
                Else
                    'From here we will have object        
                    oa.Fill(myobjList, WDE.GetBO(myObjInfo.ToString))
                End If

            Next

            Try
                ' Drops CSLA state columns from the export; the first missing column ends the
                ' removals silently and leaves the later ones in place.
                myobjList.Columns.Remove("IsNew")
                myobjList.Columns.Remove("IsValid")
                myobjList.Columns.Remove("IsSavable")
                myobjList.Columns.Remove("IsDeleted")
                myobjList.Columns.Remove("IsDirty")
                myobjList.Columns.Remove("BrokenRulesCollection")


            Catch ex As Exception
            End Try

            For Each dc As DataColumn In myobjList.Columns
                ' Writes every column as an XML attribute instead of a child element.
                dc.ColumnMapping = MappingType.Attribute
            Next
            myobjList.WriteXml(FileName)

            Return myobjList.Rows.Count
        End Function

        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            ' Clear Cached dataset
            InvalidateCache()


            ' Because the cache was just cleared, this rereads the table; ObjectShredder turns the
            ' items into the single DataTable returned.
            Dim myWDEInfoList As List(Of WDEInfo) = GetWDEInfoList().ToList
            Dim adt As New ObjectShredder(Of WDEInfo)
            Dim li As New List(Of DataTable)
            li.Add(adt.Shred(myWDEInfoList, Nothing, LoadOption.OverwriteChanges))

            Return li
        End Function


        Private Sub New()
            ' Each new list, including the one built in GetWDEInfoListByWHDCode, sets the shared
            ' BE code to the current one.
            _DTB = Context.velvatixContext.CurrentBECode()
        End Sub

        Public Shared Function GetWDEInfo(ByVal pWde As String) As WDEInfo
            Dim mWDEInfo As WDEInfo
            ' Starts from a placeholder carrying the requested code, so an empty or unknown code
            ' returns that placeholder, never Nothing.
            mWDEInfo = WDEInfo.EmptyWDEInfo(pWde)


            If String.IsNullOrEmpty(pWde) Then
                Return mWDEInfo
            End If
            ' ContainsCode replaces the placeholder through ByRef when the code is cached.
            ContainsCode(pWde, mWDEInfo)
            Return mWDEInfo
        End Function

        Public Shared Function GetDescription(ByVal pWde As String) As String
            ' An unknown code gives the placeholder's empty description.
            Return GetWDEInfo(pWde).Description
        End Function

        Public Shared Function GetWDEInfoListByWHDCode(ByVal pWHDCode As String) As WDEInfoList

            ' Must run before New WDEInfoList below: that constructor overwrites the shared _DTB,
            ' after which GetWDEInfoList could no longer see that the BE code changed.
            If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()

            ' A new list is needed because the cached one is read-only; its flags are lifted while
            ' adding and then restored, and it holds the same WDEInfo instances as the cache.
            Dim mList As New WDEInfoList  '*Because ReadOnly can not be edit

            With mList
                .RaiseListChangedEvents = False
                .IsReadOnly = False
                For Each mItem As WDEInfo In GetWDEInfoList()
                    If mItem.Whd = pWHDCode Then
                        .Add(mItem)
                    End If
                Next
                .IsReadOnly = True
                .RaiseListChangedEvents = True
            End With
            Return mList


        End Function


        Public Shared Function GetWDEInfoList() As WDEInfoList

            ' Reloads when nothing is cached or the BE code has changed; _DTB is updated before
            ' the fetch so the query filters on the new code.
            If _list Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode Then
                _DTB = Context.velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of WDEInfoList)(New FilterCriteria())
            End If
            Return _list

        End Function


        Public Shared Sub InvalidateCache()
            ' Only drops the references; reloading happens on the next lookup.
            _list = Nothing
            _wdeDic = Nothing
        End Sub
        Public Shared Function ContainsCode(ByVal pWde As String, Optional ByRef RetInfo As WDEInfo = Nothing) As Boolean
            ' RetInfo is always reset first, so a miss leaves a placeholder with the requested
            ' code rather than the caller's earlier value.
            RetInfo = WDEInfo.EmptyWDEInfo(pWde)
            ' Keys are the end-trimmed codes from the table, compared with the default ordinal
            ' string comparer, so 'A1 ' does not find 'A1'.
            If GetWDEDic.ContainsKey(pWde) Then
                RetInfo = GetWDEDic()(pWde)
                Return True
            Else
                Return False
            End If
        End Function


        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Validation rule in CSLA's signature: it reads the named property by late binding, so
            ' it can be attached to any string property.
            Dim Value As String = CallByName(Target, e.PropertyName, CallType.Get)

            ' An empty value passes; requiring a value is left to a separate rule.
            If String.IsNullOrEmpty(Value) Then
                Return True
            Else
                If ContainsCode(Value) Then
                    Return True
                Else
                    e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), Value)
                    Return False
                End If

            End If

        End Function


        'Data access code
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            '
            ' DataPortal.Fetch uses a Criteria object for filtering in most of the data access methods
            SyncLock _lockObj
                ' List change events are off and the read-only flag is lifted while rows are
                ' added, then both are restored.
                Me.RaiseListChangedEvents = False
                Me.IsReadOnly = False    'For avoiding InvalidOperation: Collection is readonly

                ' Opens its own SqlConnection from Database.LanletecConnection instead of the
                ' ConnectionManager WDE uses.
                Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)

                    cn.Open()
                    Using cm As SqlCommand = cn.CreateSQLCommand
                        ' Defined the text of the SQL command
                        cm.CommandText = "SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB"
                        cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                        cm.Parameters.AddWithValue("@VELVATIX_TB", _SUNTB)

                        Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                            Dim mItem As WDEInfo
                            While dr.Read
                                mItem = WDEInfo.GetWDEInfo(dr) '*Load Data from DataReader
                                Me.Add(mItem) '*DO NOT USE AddItem HERE STILL
                            End While
                        End Using
                    End Using
                End Using

                Me.IsReadOnly = True    'For avoiding InvalidOperation: Collection is readonly

                Me.RaiseListChangedEvents = True

            End SyncLock

        End Sub

        Private Shared Function GetWDEDic() As Dictionary(Of String, WDEInfo)
            ' Rebuilt from the cached list when empty or when the BE code changed; codes must be
            ' unique in the list, since Dictionary.Add throws on a repeated key.
            If _wdeDic Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
                _wdeDic = New Dictionary(Of String, WDEInfo)
                For Each mItem In GetWDEInfoList()
                    _wdeDic.Add(mItem.Code, mItem)
                Next
            End If
            Return _wdeDic
        End Function

        ''' <summary>
        ''' Empty marker class that selects the list's DataPortal_Fetch overload.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
        End Class

    End Class
#End Region
End Namespace
