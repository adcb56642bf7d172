' Represents one row of the velvatix_TASK table as a Csla editable business object, tied to the
' business entity that is current when the object is constructed. The shared factory methods go
' through the Csla DataPortal to the private DataPortal_ methods, which read the row with SQL and
' write it through the velvatix_TSK_InsertUpdate stored procedure. Fetch fills the fields from a
' reader and marks the object old, so a later Save updates the row instead of inserting one.
' Property setters turn null into empty text, check write permission and call PropertyHasChanged,
' so Csla tracks dirtiness and reruns the rules that AddBusinessRules builds from the class
' schema. Save and data portal completion both invalidate the cached TSKInfoList so that list
' views reread the table.
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace Task

    ''' <summary>
    ''' Serializable because Csla moves the object across the data portal and Clone copies it by
    ''' serialization.
    ''' </summary>
    <Serializable()> _
    Public Class TSK
        Inherits Csla.BusinessBase(Of TSK)
        Implements velvatix.Helper.IGenPartObject
        Implements IComparable
        Implements IDocLink

#Region " Business Properties & Methods "
        ''' <summary>
        ''' Business entity code taken in the constructor; every query and parameter set below
        ''' filters or writes by this value, not by the entity that is current at save time.
        ''' </summary>
        Friend _DTB As String = String.Empty
        Friend _SITE As String = String.Empty
        ''' <summary>
        ''' Primary key within the entity; it is 0 until a fetch loads it or DataPortal_Insert
        ''' assigns MAX+1.
        ''' </summary>
        Private _taskId As Int32
        ''' <summary>
        ''' Stored as "Y" or "N" once set through Done; an empty value, as left by the constructor
        ''' or CloneTSK, reads as not done.
        ''' </summary>
        Private _done As String = String.Empty
        Private _notes As String = String.Empty
        Private _createdBy As String = String.Empty
        ''' <summary>
        ''' Both dates are held as SmartDate objects and exposed as text through their Text
        ''' property.
        ''' </summary>
        Private _taskDate As Helper.SmartDate = New Helper.SmartDate()
        Private _executeBy As String = String.Empty
        Private _dueDate As Helper.SmartDate = New Helper.SmartDate()
        Private _analS0 As String = String.Empty
        Private _analS1 As String = String.Empty
        Private _analS2 As String = String.Empty
        Private _analS3 As String = String.Empty
        Private _analS4 As String = String.Empty
        Private _analS5 As String = String.Empty
        Private _analS6 As String = String.Empty
        Private _analS7 As String = String.Empty
        Private _analS8 As String = String.Empty
        Private _analS9 As String = String.Empty
        Private _extDesc0 As String = String.Empty
        Private _extDesc1 As String = String.Empty
        Private _extDesc2 As String = String.Empty
        Private _extDesc3 As String = String.Empty
        Private _extDesc4 As String = String.Empty

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property TaskId() As Int32
            Get
                Return _taskId
            End Get
        End Property
        ''' <summary>
        ''' Boolean view over the "Y"/"N" flag, compared ignoring case, so a stored "y" also reads
        ''' as done.
        ''' </summary>
        Public Property Done() As Boolean

            Get

                Return _done.Equals("Y", StringComparison.OrdinalIgnoreCase)

            End Get

            Set(ByVal Value As Boolean)

                ' Compares against the current Boolean value rather than the raw text, so setting
                ' False on a task whose flag is empty changes nothing and leaves the flag empty.
                If Not Done.Equals(Value) Then

                    _done = If(Value, "Y", "N")
                    PropertyHasChanged("Done")

                End If

            End Set

        End Property

        ''' <summary>
        ''' Notes, CreatedBy, ExecuteBy and the AnalS/ExtDesc properties below all follow the same
        ''' setter pattern: permission check, null to empty, then assign and notify only on a real
        ''' change.
        ''' </summary>
        Public Property Notes() As String

            Get

                Return _notes

            End Get

            Set(ByVal Value As String)

                ' With the second argument True, Csla throws when the current user may not write
                ' this property, so no change is stored.
                CanWriteProperty("Notes", True)
                ' Null is turned into empty text so the Equals call below and the Trim calls in
                ' AddInsertParameters never meet a null field.
                If Value Is Nothing Then Value = String.Empty
                If Not _notes.Equals(Value) Then

                    _notes = Value
                    ' PropertyHasChanged marks the object dirty, reruns the rules for this
                    ' property and raises change notification; skipping it on equal values keeps
                    ' an unchanged object from being saved.
                    PropertyHasChanged("Notes")

                End If

            End Set

        End Property

        ''' <summary>
        ''' Set in the constructor and in CloneTSK to the current user; DeleteTSK compares it with
        ''' the current user before deleting.
        ''' </summary>
        Public Property CreatedBy() As String

            Get

                Return _createdBy

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("CreatedBy", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _createdBy.Equals(Value) Then

                    _createdBy = Value
                    PropertyHasChanged("CreatedBy")

                End If

            End Set

        End Property

        ''' <summary>
        ''' The date is read and written as text through the SmartDate, so how text is parsed and
        ''' shown is up to Helper.SmartDate.
        ''' </summary>
        Public Property TaskDate() As String

            Get

                Return _taskDate.Text

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("TaskDate", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _taskDate.Equals(Value) Then

                    ' Only the Text of the existing SmartDate is changed; the object itself is
                    ' kept.
                    _taskDate.Text = Value
                    PropertyHasChanged("TaskDate")

                End If

            End Set

        End Property

        Public Property ExecuteBy() As String

            Get

                Return _executeBy

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("ExecuteBy", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _executeBy.Equals(Value) Then

                    _executeBy = Value
                    PropertyHasChanged("ExecuteBy")

                End If

            End Set

        End Property

        ''' <summary>
        ''' Same text handling as TaskDate; the due date may stay empty, and Fetch only copies a
        ''' stored value that differs from the empty date.
        ''' </summary>
        Public Property DueDate() As String

            Get

                Return _dueDate.Text

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("DueDate", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _dueDate.Equals(Value) Then

                    _dueDate.Text = Value
                    PropertyHasChanged("DueDate")

                End If

            End Set

        End Property

        ''' <summary>
        ''' AnalS0 to AnalS9 are ten free text fields mapped one to one to columns ANAL_S0 to
        ''' ANAL_S9; their rules come only from the schema loop in AddBusinessRules.
        ''' </summary>
        Public Property AnalS0() As String

            Get

                Return _analS0

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS0", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS0.Equals(Value) Then

                    _analS0 = Value
                    PropertyHasChanged("AnalS0")

                End If

            End Set

        End Property

        Public Property AnalS1() As String

            Get

                Return _analS1

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS1", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS1.Equals(Value) Then

                    _analS1 = Value
                    PropertyHasChanged("AnalS1")

                End If

            End Set

        End Property

        Public Property AnalS2() As String

            Get

                Return _analS2

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS2", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS2.Equals(Value) Then

                    _analS2 = Value
                    PropertyHasChanged("AnalS2")

                End If

            End Set

        End Property

        Public Property AnalS3() As String

            Get

                Return _analS3

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS3", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS3.Equals(Value) Then

                    _analS3 = Value
                    PropertyHasChanged("AnalS3")

                End If

            End Set

        End Property

        Public Property AnalS4() As String

            Get

                Return _analS4

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS4", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS4.Equals(Value) Then

                    _analS4 = Value
                    PropertyHasChanged("AnalS4")

                End If

            End Set

        End Property

        Public Property AnalS5() As String

            Get

                Return _analS5

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS5", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS5.Equals(Value) Then

                    _analS5 = Value
                    PropertyHasChanged("AnalS5")

                End If

            End Set

        End Property

        Public Property AnalS6() As String

            Get

                Return _analS6

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS6", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS6.Equals(Value) Then

                    _analS6 = Value
                    PropertyHasChanged("AnalS6")

                End If

            End Set

        End Property

        Public Property AnalS7() As String

            Get

                Return _analS7

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS7", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS7.Equals(Value) Then

                    _analS7 = Value
                    PropertyHasChanged("AnalS7")

                End If

            End Set

        End Property

        Public Property AnalS8() As String

            Get

                Return _analS8

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS8", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS8.Equals(Value) Then

                    _analS8 = Value
                    PropertyHasChanged("AnalS8")

                End If

            End Set

        End Property

        Public Property AnalS9() As String

            Get

                Return _analS9

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("AnalS9", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analS9.Equals(Value) Then

                    _analS9 = Value
                    PropertyHasChanged("AnalS9")

                End If

            End Set

        End Property

        ''' <summary>
        ''' ExtDesc0 to ExtDesc4 map to columns EXT_DESC0 to EXT_DESC4 in the same way.
        ''' </summary>
        Public Property ExtDesc0() As String

            Get

                Return _extDesc0

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("ExtDesc0", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _extDesc0.Equals(Value) Then

                    _extDesc0 = Value
                    PropertyHasChanged("ExtDesc0")

                End If

            End Set

        End Property

        Public Property ExtDesc1() As String

            Get

                Return _extDesc1

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("ExtDesc1", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _extDesc1.Equals(Value) Then

                    _extDesc1 = Value
                    PropertyHasChanged("ExtDesc1")

                End If

            End Set

        End Property

        Public Property ExtDesc2() As String

            Get

                Return _extDesc2

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("ExtDesc2", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _extDesc2.Equals(Value) Then

                    _extDesc2 = Value
                    PropertyHasChanged("ExtDesc2")

                End If

            End Set

        End Property

        Public Property ExtDesc3() As String

            Get

                Return _extDesc3

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("ExtDesc3", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _extDesc3.Equals(Value) Then

                    _extDesc3 = Value
                    PropertyHasChanged("ExtDesc3")

                End If

            End Set

        End Property

        Public Property ExtDesc4() As String

            Get

                Return _extDesc4

            End Get

            Set(ByVal Value As String)

                CanWriteProperty("ExtDesc4", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _extDesc4.Equals(Value) Then

                    _extDesc4 = Value
                    PropertyHasChanged("ExtDesc4")

                End If

            End Set

        End Property

        ''' <summary>
        ''' Csla uses this value as the object's identity, so two unsaved tasks, both with id 0,
        ''' share the same id value.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object

            Return _taskId

        End Function

        ''' <summary>
        ''' Compares this task's id with the integer read from the other object's text form, so task
        ''' 5 compared with "7" or with 7 gives a negative result.
        ''' </summary>
        Public Overloads Function CompareTo(IDObject As Object) As Integer Implements IComparable.CompareTo

            Dim p2 = IDObject.ToString.ToInteger
            Return _taskId.CompareTo(p2)

        End Function


        Private Sub AddSharedCommonRules()
            ' add any shared rules from business layer which might be called for both BO and BOList 
        End Sub
        ''' <summary>
        ''' Rules are built per field from the class schema rather than written out here, so
        ''' changing a field's schema entry changes its validation.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            ' For each field, up to three rules are added, with priorities 0, 1 and 2 for the
            ' required check, the pattern check and the lookup check.
            For Each t In ClassSchema(Of TSK)._fieldList
                If t.Required Then ValidationRules.AddRule(New RuleHandler(AddressOf CommonRules.StringRequired), t.FieldName, 0)
                ' A pattern rule is added only when the schema gives a non-empty pattern; null and
                ' empty patterns add no rule.
                If Not t.RegexPattern Is Nothing AndAlso t.RegexPattern.Length > 0 Then ValidationRules.AddRule(New RuleHandler(AddressOf CommonRules.RegExMatch), _
                                    New CommonRules.RegExRuleArgs(t.FieldName, t.RegexPattern), 1)
                ' A field whose name CATMAPInfoList contains also gets a rule that its value is a
                ' code found by LKUInfoList.ContainsLiveCode.
                If CATMAPInfoList.ContainsCode(t.FieldName, Nothing) Then ValidationRules.AddRule(New RuleHandler(AddressOf LKUInfoList.ContainsLiveCode), t.FieldName, 2)
            Next
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' Private so that callers go through the factory methods; it fixes the entity code, the
        ''' creator and a task date of now, all of which a fetch will overwrite.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
            _DTB = Context.velvatixContext.CurrentBECode()
            _createdBy = Context.velvatixContext.CurrentUserCode
            ' set intial values that should be changed when it is saved
            _taskDate.Date = [DateTime].Now()
            _createdBy = Context.velvatixContext.CurrentUserCode
        End Sub

        ''' <summary>
        ''' Create a blank new TASK
        ''' </summary>
        Public Shared Function BlankTSK() As TSK
            ' Skips the data portal, so DataPortal_Create does not run, no rules are checked and
            ' the id stays 0.
            Return New TSK()
        End Function

        ''' <summary>
        ''' Create a new TASK with initial data
        ''' </summary>
        Public Shared Function NewTSK(Optional pTaskId As Int32 = 0) As TSK
            ' An id of 0 skips the duplicate check; any other id is checked against the database,
            ' and a taken id is reported as an access error.
            If pTaskId <> 0 AndAlso KeyDuplicated(pTaskId) Then
                Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("TSK")))
            End If
            ' Creation runs locally through DataPortal_Create, which sets the id and checks rules
            ' so a new object starts with its broken rules known.
            Return DataPortal.Create(Of TSK)(New Criteria(pTaskId))
        End Function

        Public Shared Function NewBO(ID As String) As TSK
            ' The text id is trimmed and converted with ToInteger before being passed on.
            Return TSK.NewTSK(ID.Trim.ToInteger)
        End Function

        Public Shared Function GetTSK(pTaskId As Int32) As TSK
            ' Loads through DataPortal_Fetch; when no row matches, the returned object keeps
            ' constructor defaults with id 0.
            Return DataPortal.Fetch(Of TSK)(New Criteria(pTaskId))
        End Function

        Public Shared Function GetBO(ID As String) As TSK
            Return TSK.GetTSK(ID.Trim.ToInteger)
        End Function

        ''' <summary>
        ''' Delete a TASK by Primary key
        ''' </summary>
        Public Shared Sub DeleteTSK(ByVal pTaskId As Int32)
            ' Existence is checked against the cached TSKInfoList, not the database; an id missing
            ' from the cache makes the call do nothing.
            If TSK.Exists(pTaskId) Then
                ' The task is loaded first only to read who created it.
                Dim TODO = GetTSK(pTaskId) ' check created by
                If Not TODO.CreatedBy.Equals(Context.velvatixContext.CurrentUserCode) Then
                    ' BusinessRuleStop is called when the creator is someone else; the delete
                    ' below runs only if that call returns.
                    BusinessRuleStop("Cannot delete task, created by other user")
                End If
                ' The server side delete filters by the entity code of the object the data portal
                ' builds for it, which is the entity current at that moment.
                DataPortal.Delete(New Criteria(pTaskId))
            End If
        End Sub
        ''' <summary>
        ''' Save changes to the database
        ''' </summary>
        Public Overrides Function Save() As TSK
            ' A clean object is returned as is, with no database call and no cache invalidation.
            If Not IsDirty Then
                Return Me
            End If
            If Not IsSavable Then
                ' IsSavable is false while rules are broken, so an invalid task raises a
                ' ValidationException instead of reaching the database.
                Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("TSK")))
            End If
            ' ApplyEdit commits any open edit level so the saved state matches what the user sees.
            ApplyEdit()
            TSKInfoList.InvalidateCache()
            ' Csla's Save returns the object produced by the data portal, so callers must keep the
            ' returned instance rather than the one they called Save on.
            Return MyBase.Save()
        End Function

        Public Function CloneTSK(Optional ID As Int32 = 0) As TSK
            ' Clone makes a deep copy, so the fields changed below do not touch this object.
            Dim original As TSK = MyBase.Clone
            ' reset specific fields
            Dim pTaskId As Int32 = ID
            ' The id given here is replaced on insert, because DataPortal_Insert always assigns
            ' MAX(TASK_ID)+1; cloning with 7 when the entity's highest id is 41 still saves as 42.
            original._taskId = pTaskId
            ' The done flag is cleared so the copy reads as not done, and creator and task date
            ' are reset to the current user and now.
            original._done = String.Empty
            original._createdBy = Context.velvatixContext.CurrentUserCode
            original._taskDate.Date = [DateTime].Now
            ' now mark it to be saved as new record
            original.MarkNew()
            ' Rules are checked again so the copy's broken rule state fits its reset fields before
            ' the edit is committed.
            original.ValidationRules.CheckRules()
            original.ApplyEdit()
            Return original
        End Function

        ' used by TSKList
        Public Shared Function GetTSK(ByVal rd As Csla.Data.SafeDataReader) As TSK

            ' Uses the private constructor directly, so the row's DTB column is not read and _DTB
            ' is the current entity.
            Dim t = New TSK()
            t.Fetch(rd)
            ' Rules are checked after loading so list items show their broken rules without a
            ' further fetch.
            t.ValidationRules.CheckRules()
            Return t

        End Function
        ''' <summary>
        ''' Called by the server by the DataPortal to create a business object
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            ' Only the id is taken from the criteria; every other field keeps its constructor
            ' default.
            _taskId = criteria._taskId
            ValidationRules.CheckRules()
        End Sub
        ''' <summary>
        ''' Called by the server by the DataPortal to fetch a single instance from the database  
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using cn = ConnectionManager.GetManager()
                Using cm = cn.Connection.CreateSQLCommand()
                    ' The query is scoped to this object's entity code as well as the id, since
                    ' ids repeat across entities.
                    cm.CommandText = <Script>SELECT * FROM velvatix_TASK WHERE DTB=@DTB AND TASK_ID=@TASK_ID</Script>.Value
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    cm.Parameters.AddWithValue("@TASK_ID", criteria._taskId)
                    Using rd = New Csla.Data.SafeDataReader(cm.ExecuteReader())
                        ' At most one row is read; when none matches, Fetch is not called and the
                        ' fields stay as constructed.
                        If rd.Read() Then
                            Fetch(rd)
                        End If
                    End Using
                End Using
            End Using
        End Sub
        ''' <summary>
        ''' Called from self.Save to perform the data insert 
        ''' sub class may override this to multiple tables insert instead
        ''' of velvatix_TSK_InsertUpdate, all necessary fields should be duplicated here to proceed
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using cn = ConnectionManager.GetManager()
                Using cm = cn.Connection.CreateSQLCommand
                    ' The new id is the highest id in this entity plus one; ids of other entities
                    ' are ignored.
                    cm.CommandText = <Script>SELECT MAX(TASK_ID) FROM velvatix_TASK WHERE DTB=@DTB</Script>.Value
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    ' MAX yields NULL when the entity has no tasks yet; the 0 passed to DNz is the
                    ' fallback, so the first task gets id 1.
                    Dim strN = DNz(cm.ExecuteScalar, 0)
                    _taskId = strN + 1
                End Using
                Using cm = cn.Connection.CreateSQLCommand
                    ' Insert and update call the same stored procedure with the same parameters;
                    ' insert differs only in assigning the id first.
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_TSK_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Text fields are trimmed on both sides before writing, while Fetch only trims the right,
        ''' so leading spaces typed by a user are not stored.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@TASK_ID", _taskId)
            cm.Parameters.AddWithValue("@DONE", _done.Trim)
            cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
            cm.Parameters.AddWithValue("@CREATED_BY", _createdBy.Trim)
            ' Dates are passed through DBValueTime, so an empty SmartDate is written in whatever
            ' database form that property gives.
            cm.Parameters.AddWithValue("@TASK_DATE", _taskDate.DBValueTime)
            cm.Parameters.AddWithValue("@EXECUTE_BY", _executeBy.Trim)
            cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValueTime)
            cm.Parameters.AddWithValue("@ANAL_S0", _analS0.Trim)
            cm.Parameters.AddWithValue("@ANAL_S1", _analS1.Trim)
            cm.Parameters.AddWithValue("@ANAL_S2", _analS2.Trim)
            cm.Parameters.AddWithValue("@ANAL_S3", _analS3.Trim)
            cm.Parameters.AddWithValue("@ANAL_S4", _analS4.Trim)
            cm.Parameters.AddWithValue("@ANAL_S5", _analS5.Trim)
            cm.Parameters.AddWithValue("@ANAL_S6", _analS6.Trim)
            cm.Parameters.AddWithValue("@ANAL_S7", _analS7.Trim)
            cm.Parameters.AddWithValue("@ANAL_S8", _analS8.Trim)
            cm.Parameters.AddWithValue("@ANAL_S9", _analS9.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC0", _extDesc0.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
            cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
        End Sub

        ''' <summary>
        ''' Called from self.Save to perform the data update 
        ''' sub class may override this to multiple tables update instead
        ''' of velvatix_TSK_InsertUpdate, all necessary fields should be duplicated here to proceed
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            ' Uses the id already held, so an update writes back to the row that Fetch loaded.
            Using cn = ConnectionManager.GetManager()
                Using cm = cn.Connection.CreateSQLCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_TSK_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#Region " Deletion logic "
        ' To use the method, then will implement inside DeleteSelf()
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Reuses the criteria based delete with this object's own id, so deleting a child and
            ' deleting by key run the same SQL.
            DataPortal_Delete(New Criteria(_taskId))
        End Sub
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cn = ConnectionManager.GetManager()
                Using cm = cn.Connection.CreateSQLCommand()
                    ' The delete is limited to this object's entity code, so the same id in
                    ' another entity is left alone.
                    cm.CommandText = <Script>DELETE velvatix_TASK WHERE DTB=@DTB AND TASK_ID=@TASK_ID</Script>.Value
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    cm.Parameters.AddWithValue("@TASK_ID", criteria._taskId)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub
#End Region

        ''' <summary>
        ''' Update list cache if need
        ''' </summary>
        ''' <param name="e"></param>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            ' refresh cached list after the object's state in the database has
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                ' Dropping the cache makes the next TSKInfoList read see the insert, update or
                ' delete just made.
                TSKInfoList.InvalidateCache()
            End If
        End Sub

        Private Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)

            ' primary keys
            _taskId = dr.GetInt32("TASK_ID")
            ' Text columns are right trimmed to drop padding from fixed width columns.
            _done = dr.GetString("DONE").TrimEnd()
            _notes = dr.GetString("NOTES").TrimEnd()
            _createdBy = dr.GetString("CREATED_BY").TrimEnd()
            ' The task date is read with the empty flag set to True, while the due date below uses
            ' False; only the Date part is copied into the existing SmartDate objects.
            _taskDate.Date = dr.GetSmartDate("TASK_DATE", True).Date
            _executeBy = dr.GetString("EXECUTE_BY").TrimEnd()
            Dim pDueDate = dr.GetSmartDate("DUE_DATE", False).Date
            ' The due date is copied only when it differs from the date an empty SmartDate parses
            ' to, so a stored empty value leaves the field as constructed.
            If pDueDate <> Helper.SmartDate.Parse(String.Empty, False).Date Then _dueDate.Date = pDueDate
            _analS0 = dr.GetString("ANAL_S0").TrimEnd()
            _analS1 = dr.GetString("ANAL_S1").TrimEnd()
            _analS2 = dr.GetString("ANAL_S2").TrimEnd()
            _analS3 = dr.GetString("ANAL_S3").TrimEnd()
            _analS4 = dr.GetString("ANAL_S4").TrimEnd()
            _analS5 = dr.GetString("ANAL_S5").TrimEnd()
            _analS6 = dr.GetString("ANAL_S6").TrimEnd()
            _analS7 = dr.GetString("ANAL_S7").TrimEnd()
            _analS8 = dr.GetString("ANAL_S8").TrimEnd()
            _analS9 = dr.GetString("ANAL_S9").TrimEnd()
            _extDesc0 = dr.GetString("EXT_DESC0").TrimEnd()
            _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd()
            _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd()
            _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd()
            _extDesc4 = dr.GetString("EXT_DESC4").TrimEnd()
            ' mark it old so the further calls to Save method will update the existing one instead of inserting a new one.
            MarkOld()
        End Sub
        ' Pure Class functions i.e. not related to a specific object
        ''' <summary>
        ''' Check if a record with primary key already exists.
        ''' </summary>
        ''' <param name="pTaskId">Primary key</param>
        Public Overloads Shared Function Exists(pTaskId As String) As Boolean
            ' Checks the cached TSKInfoList rather than the database, so a row added by another
            ' session may not be seen until the cache is rebuilt.
            Return TSKInfoList.ContainsCode(pTaskId.ToInteger, Nothing)
        End Function
        ''' <summary>
        ''' Check if Primary key already exists
        ''' </summary>
        ''' <param name="pTaskId">Primary key</param>
        Public Shared Function KeyDuplicated(pTaskId As Int32) As Boolean
            ' Goes straight to the database for the current entity; single quotes in the entity
            ' code are doubled so the text literal stays well formed.
            Dim Script As String = <Script>SELECT COUNT(TASK_ID) FROM velvatix_TASK WHERE DTB='<%= Context.velvatixContext.CurrentBECode().Replace("'", "''") %>' AND TASK_ID=<%= pTaskId %></Script>.Value
            ' Any count above zero means the id is already used in this entity.
            Return SQLCommander.GetScalarInteger(Script, "") > 0
        End Function

#End Region

#Region "IGenPartObject Implementation"

        Public Function CloneBO(newId As String) As Object Implements Helper.IGenPartObject.CloneBO

            ' The text id is converted to Int32 for CloneTSK, and insert then replaces it with the
            ' next free id.
            Return CloneTSK(newId)

        End Function

        Public Function getBO1(id As String) As Object Implements Helper.IGenPartObject.GetBO

            ' Routes through GetBO, so the id is trimmed and converted before the fetch.
            Return GetBO(id)

        End Function

        Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands

            ' Reuses the shared standard command set rather than a list of its own.
            Return Helper.Action.StandardReferenceCommands()

        End Function

        Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName

            Return GetType(TSK).ToString()

        End Function

        Public Function myName() As String Implements Helper.IGenPartObject.myName

            ' Leaf is applied to the full type name text.
            Return GetType(TSK).ToString().Leaf()

        End Function

        Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList

            ' Returns the cached info list, the same one that Save and data portal completion
            ' invalidate.
            Return (TSKInfoList.GetTSKInfoList())

        End Function

#End Region

        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference

            ' Joins the fixed prefix with the id, so task 42 gives "TSK42".
            Return $"TSK{_taskId}"

        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType

            ' Matches the prefix used in Get_DOL_Reference.
            Return "TSK"

        End Function

        ''' <summary>
        ''' Carries the key across the data portal, so it must be serializable like the object
        ''' itself.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' The only key field; the entity code comes from the object that receives the
            ''' criteria, not from here.
            ''' </summary>
            Public _taskId As Int32
            Public Sub New(pTaskId As Int32)
                _taskId = pTaskId
            End Sub
        End Class
    End Class

End Namespace
