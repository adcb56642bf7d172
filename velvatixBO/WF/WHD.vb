' Loads, edits, validates, saves and deletes one workflow definition record, using CSLA
' business-object plumbing over the shared velvatix_RFMSC table. Factory methods route through the
' DataPortal: creation runs locally, fetch reads one row and unpacks the key and PSM_DATA
' subfields, and insert and update both call the same stored procedure after packing the fields
' back up. Every instance captures the current business entity code when it is constructed, and
' all of its SQL filters on that code. Saves clear the WHDInfoList cache so that lists and Exists
' checks see the change. The IGenPartObject members let generic screens clone, fetch and list
' these records without knowing the type.
Imports Csla
Imports Csla.Data
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace WF
    ''' <summary>
    ''' A workflow definition stored as one row of the shared velvatix_RFMSC table. The row is keyed
    ''' by business entity, record type (zk) and code, with most fields packed into PSM_DATA.
    ''' </summary>
    <Serializable()> _
    Public Class WHD
        Inherits BusinessBase(Of WHD)
        Implements velvatix.Helper.IGenPartObject, IComparable

        ''' <summary>
        ''' Business entity code taken from velvatixContext at construction and sent as VELVATIX_DB
        ''' in every query, so an object always reads and writes the entity that was current when it
        ''' was built, even if the context changes later.
        ''' </summary>
        Dim _DTB As String = String.Empty
        ''' <summary>
        ''' Used as VELVATIX_TB to separate these rows from other record types held in
        ''' velvatix_RFMSC.
        ''' </summary>
        Public Const zk As String = "WHD"
        
        ''' <summary>
        ''' Gets the Code value
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property Code() As String
            Get
                ' Code has no setter; it is assigned only by DataPortal_Create, FetchObject and
                ' CloneWHD, which keeps the key fixed once the object exists.
                Return _code
            End Get
        End Property
        ''' <summary>
        ''' Key value, also returned by GetIdValue and used by CompareTo; it defaults to empty,
        ''' which is what a blank or not-found object keeps.
        ''' </summary>
        Dim _code As String = String.Empty
        
        ''' <summary>
        ''' The editable properties share one pattern: Nothing becomes an empty string, and
        ''' PropertyHasChanged, which marks the object dirty and re-runs its rules, fires only when
        ''' the new value differs by ordinal Equals, so assigning the same text does not dirty the
        ''' object. This one also calls CanWriteProperty with True, which throws when the caller may
        ''' not write the property.
        ''' </summary>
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
        Dim _descriptn As String = String.Empty
        
        Public Property Suspend() As String
            Get
                Return _suspend
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Suspend", True)
                If value Is Nothing Then value = String.Empty
                If Not _suspend.Equals(value) Then
                    _suspend = value
                    PropertyHasChanged("Suspend")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Defaults to "S" for new and blank objects; unlike the other fields it is stored in its
        ''' own LOOKUP column rather than packed into PSM_DATA, and FetchObject replaces it with
        ''' that column's value.
        ''' </summary>
        Dim _suspend As String = "S"
       
        Public Property ObjType() As String
            Get
                Return _objType
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ObjType", True)
                If value Is Nothing Then value = String.Empty
                If Not _objType.Equals(value) Then
                    _objType = value
                    PropertyHasChanged("ObjType")
                End If
            End Set
        End Property
        Dim _objType As String = String.Empty
        
        Public Property LaunchCommand() As String
            Get
                Return _launchCommand
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LaunchCommand", True)
                If value Is Nothing Then value = String.Empty
                If Not _launchCommand.Equals(value) Then
                    _launchCommand = value
                    PropertyHasChanged("LaunchCommand")
                End If
            End Set
        End Property
        Dim _launchCommand As String = String.Empty
        
        ''' <summary>
        ''' From here on the setters go straight to the change check without a CanWriteProperty
        ''' call, so they follow only the Nothing-to-empty and change-detection steps.
        ''' </summary>
        Public Property Dag() As String
            Get
                Return _dag
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _dag.Equals(value) Then
                    _dag = value
                    PropertyHasChanged("Dag")
                End If
            End Set
        End Property
        Dim _dag As String = String.Empty
        
        Public Property PbfCode() As String
            Get
                Return _pbfCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _pbfCode.Equals(value) Then
                    _pbfCode = value
                    PropertyHasChanged("PbfCode")
                End If
            End Set
        End Property
        Dim _pbfCode As String = String.Empty
        
        Public Property EntryLocation() As String
            Get
                Return _entryLocation
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EntryLocation", True)
                If value Is Nothing Then value = String.Empty
                If Not _entryLocation.Equals(value) Then
                    _entryLocation = value
                    PropertyHasChanged("EntryLocation")
                End If
            End Set
        End Property
        Dim _entryLocation As String = String.Empty
        Public Property SubmitAction1() As String
            Get
                Return _submitAction1
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _submitAction1.Equals(value) Then
                    _submitAction1 = value
                    PropertyHasChanged("SubmitAction1")
                End If
            End Set
        End Property
        Dim _submitAction1 As String = String.Empty
       
        Public Property CompleteAction1() As String
            Get
                Return _completeAction1
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _completeAction1.Equals(value) Then
                    _completeAction1 = value
                    PropertyHasChanged("CompleteAction1")
                End If
            End Set
        End Property
        Dim _completeAction1 As String = String.Empty

        Public Property SubmitAction2() As String
            Get
                Return _submitAction2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _submitAction2.Equals(value) Then
                    _submitAction2 = value
                    PropertyHasChanged("SubmitAction2")
                End If
            End Set
        End Property
        Dim _submitAction2 As String = String.Empty
        
        Public Property CompleteAction2() As String
            Get
                Return _completeAction2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _completeAction2.Equals(value) Then
                    _completeAction2 = value
                    PropertyHasChanged("CompleteAction2")
                End If
            End Set
        End Property
        Dim _completeAction2 As String = String.Empty
        
        Public Property SubmitAction3() As String
            Get
                Return _submitAction3
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _submitAction3.Equals(value) Then
                    _submitAction3 = value
                    PropertyHasChanged("SubmitAction3")
                End If
            End Set
        End Property
        Dim _submitAction3 As String = String.Empty
       
        Public Property CompleteAction3() As String
            Get
                Return _completeAction3
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _completeAction3.Equals(value) Then
                    _completeAction3 = value
                    PropertyHasChanged("CompleteAction3")
                End If
            End Set
        End Property
        Dim _completeAction3 As String = String.Empty
       
        Public Property SubmitAction4() As String
            Get
                Return _submitAction4
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _submitAction4.Equals(value) Then
                    _submitAction4 = value
                    PropertyHasChanged("SubmitAction4")
                End If
            End Set
        End Property
        Dim _submitAction4 As String = String.Empty
        
        Public Property CompleteAction4() As String
            Get
                Return _completeAction4
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _completeAction4.Equals(value) Then
                    _completeAction4 = value
                    PropertyHasChanged("CompleteAction4")
                End If
            End Set
        End Property
        Dim _completeAction4 As String = String.Empty
       
        Public Property SubmitAction5() As String
            Get
                Return _submitAction5
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _submitAction5.Equals(value) Then
                    _submitAction5 = value
                    PropertyHasChanged("SubmitAction5")
                End If
            End Set
        End Property
        Dim _submitAction5 As String = String.Empty
        
        Public Property CompleteAction5() As String
            Get
                Return _completeAction5
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _completeAction5.Equals(value) Then
                    _completeAction5 = value
                    PropertyHasChanged("CompleteAction5")
                End If
            End Set
        End Property
        Dim _completeAction5 As String = String.Empty
        
        Public Property CancelAction1() As String
            Get
                Return _cancelAction1
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cancelAction1.Equals(value) Then
                    _cancelAction1 = value
                    PropertyHasChanged("CancelAction1")
                End If
            End Set
        End Property
        Dim _cancelAction1 As String = String.Empty
       
        Public Property CancelAction2() As String
            Get
                Return _cancelAction2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cancelAction2.Equals(value) Then
                    _cancelAction2 = value
                    PropertyHasChanged("CancelAction2")
                End If
            End Set
        End Property
        Dim _cancelAction2 As String = String.Empty
        
        Public Property CancelAction3() As String
            Get
                Return _cancelAction3
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cancelAction3.Equals(value) Then
                    _cancelAction3 = value
                    PropertyHasChanged("CancelAction3")
                End If
            End Set
        End Property
        Dim _cancelAction3 As String = String.Empty
        
        Public Property CancelAction4() As String
            Get
                Return _cancelAction4
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cancelAction4.Equals(value) Then
                    _cancelAction4 = value
                    PropertyHasChanged("CancelAction4")
                End If
            End Set
        End Property
        Dim _cancelAction4 As String = String.Empty
       
        Public Property CancelAction5() As String
            Get
                Return _cancelAction5
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cancelAction5.Equals(value) Then
                    _cancelAction5 = value
                    PropertyHasChanged("CancelAction5")
                End If
            End Set
        End Property
        Dim _cancelAction5 As String = String.Empty

        ''' <summary>
        ''' Return the business object key value.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            ' CSLA uses this value for object identity, so two instances with the same code are
            ' treated as the same business object.
            Return _code
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            ' Both sides are trimmed before comparing, so a code of "WF1 " against the argument
            ' "WF1" returns 0; the argument may be any object, since only its ToString text is
            ' used.
            Dim p As String = IDObject.ToString
            Dim q As String = p.Trim
            ' The Visual Basic string operators used here compare according to the file's Option
            ' Compare setting.
            If _code.Trim < q Then Return -1
            If _code.Trim > q Then Return 1
            Return 0
        End Function

        ''' <summary>
        ''' Shared by every instance in the process, so DataPortal_Insert calls run one at a time
        ''' here; it does not coordinate with other processes writing the same table.
        ''' </summary>
        Private Shared _lockObj As New Object

#Region "Business Rules and Authorization"
        ''' <summary>
        ''' Empty hook that runs first in AddBusinessRules, before the schema-driven rules are
        ''' added.
        ''' </summary>
        Private Sub AddSharedCommonRules()
        End Sub
        Protected Overrides Sub AddBusinessRules()

            AddSharedCommonRules()

            ' Rules come from the field list that ClassSchema holds for WHD rather than from
            ' per-property code, so a field's required, pattern and lookup checks change with that
            ' schema.
            For Each Item As ClassField In ClassSchema(Of WHD)._fieldList
                ' Priorities 0, 1 and 2 order the checks: the required check comes before the
                ' pattern match, and the lookup check comes last.
                If Item.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, Item.FieldName, 0)
                If Not String.IsNullOrEmpty(Item.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(Item.FieldName, Item.RegexPattern), 1)
                ' A field gets the live-code rule only when CATMAPInfoList reports a lookup
                ' mapping for it; the rule itself checks the value against LKUInfoList.
                If CATMAPInfoList.ContainsCode(Item, Nothing) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, Item.FieldName, 2)
                End If
            Next

            ' Base rules are added after the schema rules.
            MyBase.AddBusinessRules()
        End Sub
#End Region

#Region " New "

        Private Sub New()
            ' Every construction path, including the DataPortal and BlankWHD, comes through here,
            ' so _DTB is always set from the current context.
            _DTB = velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Creates an instance directly, without the DataPortal, the duplicate check or a rule
        ''' pass, so Code stays empty and broken rules are not yet evaluated.
        ''' </summary>
        Public Shared Function BlankWHD() As WHD
            Return New WHD()
        End Function
        Public Shared Function NewWHD(ByVal pCode As String) As WHD

            ' The database is checked before anything is created; an existing key for the current
            ' business entity raises a SecurityException built from the NOACCESS and WHD resource
            ' strings, not a validation error.
            If KeyDuplicated(pCode) Then Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("WHD")))
            Return DataPortal.Create(Of WHD)(New Criteria(pCode))
        End Function
        ''' <summary>
        ''' Trims the id before delegating, so NewBO("  WF1 ") checks and creates "WF1"; NewWHD
        ''' passes its argument through untouched.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As WHD
            Dim pID As String = ID.Trim
            Return NewWHD(pID)
        End Function
#End Region

#Region " Retrieve "
        Public Shared Function GetWHD(ByVal pCode As String) As WHD
            ' When no row matches, DataPortal_Fetch leaves the object unmarked, so the caller gets
            ' an instance that is still new, with an empty Code and Suspend at "S", rather than an
            ' exception.
            Return DataPortal.Fetch(Of WHD)(New Criteria(pCode))
        End Function
        ''' <summary>
        ''' Like NewBO, this trims before fetching, while GetWHD uses the key exactly as given.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As WHD
            Dim pID As String = ID.Trim
            Return GetWHD(pID)
        End Function
#End Region

#Region " Delete "
        Public Shared Sub DeleteWHD(ByVal pCode As String)
            ' Deletes by key without loading the object first; the Criteria carries the code as
            ' passed, with no trimming or case change.
            DataPortal.Delete(New Criteria(pCode))
        End Sub
       
#End Region

#Region " Save "
        Public Overrides Function Save() As WHD
            ' A save with no changes is rejected with the NOTDIRTY message, and an object with
            ' broken rules with the INVALID message, before any database work starts.
            If Not IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
            If Not IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("WHD")))
            ' Commits any open edit level so the saved state matches what the user sees.
            ApplyEdit()
            ' Clears the client-side list cache before the DataPortal call; the server clears its
            ' own copy in DataPortal_OnDataPortalInvokeComplete.
            WHDInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function
        Public Function CloneWHD(ByVal ID As String) As WHD
            ' CSLA's Clone copies the whole object graph, so the copy keeps this object's _DTB and
            ' every field value.
            Dim iClone As WHD = MyBase.Clone
            Dim pID As String = ID.Trim
            ' The new key is trimmed but not upper-cased here; upper-casing happens when
            ' AddInsertParameters packs the key.
            iClone._code = pID
            ' Marking the copy new makes its next Save run DataPortal_Insert.
            iClone.MarkNew()
            iClone.ApplyEdit()
            ' Rules are re-run so the copy reports its own validity under the new code.
            iClone.ValidationRules.CheckRules()
            Return iClone
        End Function
#End Region

#Region " Data Access - detail "

        ''' <summary>
        ''' Serializable so it can travel through the DataPortal; it carries only the code, while
        ''' the business entity comes from the object's own _DTB.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _code As String = String.Empty
            
            Public Sub New(ByVal pCode As String)
                _code = pCode
            End Sub
        End Class
       
        ''' <summary>
        ''' RunLocal keeps creation on the client, so building a new object needs no server or
        ''' database round trip.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _code = criteria._code
            ' Running all rules now means a new object shows its required-field errors right away.
            ValidationRules.CheckRules()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx As ConnectionManager = ConnectionManager.GetManager

                Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand()
                    ' The XML literal is trimmed to drop its surrounding whitespace; the three
                    ' parameters together pick at most one row in the shared table.
                    cm.CommandText = <SqlText>SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                    cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                    cm.Parameters.AddWithValue("@VELVATIX_TB", WHD.zk)
                    cm.Parameters.AddWithValue("@KEY_FIELDS", criteria._code)
                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        ' Only the first row is read; MarkOld is called only when a row is found,
                        ' so a later Save runs an update rather than an insert.
                        If dr.Read Then
                            FetchObject(dr)
                            MarkOld()
                        End If
                    End Using

                End Using
            End Using
        End Sub

        Private Sub FetchObject(ByVal dr As SafeDataReader)
            ' The key column holds packed subfields, so the code is taken out of it with
            ' GetSubData, mirroring how AddInsertParameters builds it.
            Dim kF As String = dr.GetString("KEY_FIELDS").TrimEnd
            _code = ClassSchema(Of WHD).GetSubData("_code", kF).TrimEnd

            Dim dP As String = dr.GetString("PSM_DATA").TrimEnd
            ' The description is only right-trimmed, so any leading spaces survive; the other
            ' packed fields are trimmed on both sides.
            _descriptn = ClassSchema(Of WHD).GetSubData("_descriptn", dP).TrimEnd
            _suspend = dr.GetString("LOOKUP").TrimEnd
            _objType = ClassSchema(Of WHD).GetSubData("_objType", dP).Trim
            _launchCommand = ClassSchema(Of WHD).GetSubData("_launchCommand", dP).Trim
            _dag = ClassSchema(Of WHD).GetSubData("_dag", dP).Trim
            _pbfCode = ClassSchema(Of WHD).GetSubData("_pbfCode", dP).Trim
            _entryLocation = ClassSchema(Of WHD).GetSubData("_entryLocation", dP).Trim
            _submitAction1 = ClassSchema(Of WHD).GetSubData("_submitAction1", dP).Trim
            _completeAction1 = ClassSchema(Of WHD).GetSubData("_completeAction1", dP).Trim
            _submitAction2 = ClassSchema(Of WHD).GetSubData("_submitAction2", dP).Trim
            _completeAction2 = ClassSchema(Of WHD).GetSubData("_completeAction2", dP).Trim
            _submitAction3 = ClassSchema(Of WHD).GetSubData("_submitAction3", dP).Trim
            _completeAction3 = ClassSchema(Of WHD).GetSubData("_completeAction3", dP).Trim
            _submitAction4 = ClassSchema(Of WHD).GetSubData("_submitAction4", dP).Trim
            _completeAction4 = ClassSchema(Of WHD).GetSubData("_completeAction4", dP).Trim
            _submitAction5 = ClassSchema(Of WHD).GetSubData("_submitAction5", dP).Trim
            _completeAction5 = ClassSchema(Of WHD).GetSubData("_completeAction5", dP).Trim
            _cancelAction1 = ClassSchema(Of WHD).GetSubData("_cancelAction1", dP).Trim
            _cancelAction2 = ClassSchema(Of WHD).GetSubData("_cancelAction2", dP).Trim
            _cancelAction3 = ClassSchema(Of WHD).GetSubData("_cancelAction3", dP).Trim
            _cancelAction4 = ClassSchema(Of WHD).GetSubData("_cancelAction4", dP).Trim
            _cancelAction5 = ClassSchema(Of WHD).GetSubData("_cancelAction5", dP).Trim
        End Sub
        
        ''' <summary>
        ''' Serves both inserts and updates (DataPortal_Update calls it); the stored procedure
        ''' receives the same parameters either way.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            SyncLock _lockObj
                Using ctx As ConnectionManager = ConnectionManager.GetManager
                    Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                        AddInsertParameters(cm)
                        cm.ExecuteNonQuery()
                    End Using
                End Using
            End SyncLock
        End Sub

        ''' <summary>
        ''' Packs the key fields into sK1 and the remaining fields into sP with SetSubData, which
        ''' fills the string passed to it, then adds both along with the entity, record type,
        ''' suspend flag and date as command parameters.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            Dim sK1 As String = String.Empty
            ' The key is upper-cased and right-trimmed before packing, so a code of "wf1 " is
            ' written as "WF1".
            ClassSchema(Of WHD).SetSubData("_code", _code.ToUpper.TrimEnd, sK1)

            ' Accumulates every field except the key and the suspend flag; it becomes @PSM_DATA.
            Dim sP As String = String.Empty
            ClassSchema(Of WHD).SetSubData("_code", _code.ToUpper.TrimEnd, sK1)
            ClassSchema(Of WHD).SetSubData("_descriptn", _descriptn.TrimEnd, sP)
            
            ClassSchema(Of WHD).SetSubData("_objType", _objType.Trim, sP)
            ClassSchema(Of WHD).SetSubData("_launchCommand", _launchCommand.Trim, sP)
            ' The values from here on are packed exactly as held, with no trimming; FetchObject
            ' trims them when they are read back.
            ClassSchema(Of WHD).SetSubData("_dag", _dag, sP)
            ClassSchema(Of WHD).SetSubData("_pbfCode", _pbfCode, sP)
            ClassSchema(Of WHD).SetSubData("_entryLocation", _entryLocation, sP)
            ClassSchema(Of WHD).SetSubData("_submitAction1", _submitAction1, sP)
            ClassSchema(Of WHD).SetSubData("_completeAction1", _completeAction1, sP)
            ClassSchema(Of WHD).SetSubData("_submitAction2", _submitAction2, sP)
            ClassSchema(Of WHD).SetSubData("_completeAction2", _completeAction2, sP)
            ClassSchema(Of WHD).SetSubData("_submitAction3", _submitAction3, sP)
            ClassSchema(Of WHD).SetSubData("_completeAction3", _completeAction3, sP)
            ClassSchema(Of WHD).SetSubData("_submitAction4", _submitAction4, sP)
            ClassSchema(Of WHD).SetSubData("_completeAction4", _completeAction4, sP)
            ClassSchema(Of WHD).SetSubData("_submitAction5", _submitAction5, sP)
            ClassSchema(Of WHD).SetSubData("_completeAction5", _completeAction5, sP)
            ClassSchema(Of WHD).SetSubData("_cancelAction1", _cancelAction1, sP)
            ClassSchema(Of WHD).SetSubData("_cancelAction2", _cancelAction2, sP)
            ClassSchema(Of WHD).SetSubData("_cancelAction3", _cancelAction3, sP)
            ClassSchema(Of WHD).SetSubData("_cancelAction4", _cancelAction4, sP)
            ClassSchema(Of WHD).SetSubData("_cancelAction5", _cancelAction5, sP)

            ' These three parameters are the same ones that fetch and delete filter on.
            cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
            cm.Parameters.AddWithValue("@VELVATIX_TB", WHD.zk)
            cm.Parameters.AddWithValue("@KEY_FIELDS", sK1.Trim)

            ' The suspend flag goes to the LOOKUP column, which is where FetchObject reads it
            ' from.
            cm.Parameters.AddWithValue("@LOOKUP", _suspend)
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            cm.Parameters.AddWithValue("@PSM_DATA", sP)
        End Sub
        Protected Overrides Sub DataPortal_Update()
            ' Updates reuse the insert path, so any change to how fields are packed applies to
            ' both.
            DataPortal_Insert()

        End Sub
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Deletes using this object's own code and _DTB through the same path as DeleteWHD.
            DataPortal_Delete(New Criteria(_code))
        End Sub

        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlClient.SqlCommand = ctx.Connection.CreateSQLCommand()
                    ' Removes only the row matching this business entity, the WHD record type and
                    ' the key, leaving other record types in the shared table untouched.
                    cm.CommandText = <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                    cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                    cm.Parameters.AddWithValue("@VELVATIX_TB", WHD.zk)
                    cm.Parameters.AddWithValue("@KEY_FIELDS", criteria._code)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ' refresh the cache after the save
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            ' Runs after each DataPortal call but clears the cache only on the server side,
            ' covering server-side saves that the client's invalidation in Save cannot reach.
            If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then WHDInfoList.InvalidateCache()
        End Sub

        Public Shared Function Exists(ByVal pCode As String) As Boolean
            ' Answers from the cached WHDInfoList, not the database, so it relies on the cache
            ' having been refreshed after saves.
            Return WHDInfoList.ContainsCode(pCode, Nothing)
        End Function
        Public Shared Function KeyDuplicated(ByVal pCode As String) As Boolean
            ' Unlike Exists, this queries the database directly. Values are embedded as literals
            ' with single quotes doubled, so a code of O'NEIL becomes 'O''NEIL', and a Nothing
            ' code is treated as an empty string.
            Dim spc = <SqlText>SELECT COUNT(KEY_FIELDS) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= velvatixContext.CurrentBECode.Replace("'", "''") %>' AND VELVATIX_TB='<%= WHD.zk %>' AND KEY_FIELDS='<%= If(pCode, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
            ' Any count above zero means the key already exists for the current business entity.
            Return SQLCommander.GetScalarInteger(spc, "") > 0
        End Function

#End Region

#Region " ssc support "

        ''' <summary>
        ''' Lets generic screens copy a record under a new id through CloneWHD, which trims the id,
        ''' marks the copy new and runs its rules.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneWHD(newId)
        End Function


        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            ' Routes through GetBO, so the id is trimmed before the fetch.
            Return GetBO(id)
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' A fresh list is built on every call, so adding the entries below never changes the
            ' shared standard command set.
            Dim cmd As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands.ToList
            ' Appended after the standard reference commands, so these two entries always come
            ' last.
            cmd.Add("Seperator")
            cmd.Add("Detail")
            Return cmd.ToArray
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            ' Returns the namespace-qualified type name.
            Return GetType(WHD).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            ' Derived from the same full type name through the Leaf extension.
            Return GetType(WHD).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Supplies the list that generic query screens show for this record type.
            Return WHDInfoList.GetWHDInfoList
        End Function

#End Region

    End Class

End Namespace
