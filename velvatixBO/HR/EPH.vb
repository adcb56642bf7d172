' Defines an editable record type and a read-only counterpart that both live as rows of the shared
' velvatix_RFMSC table, tagged "EPH" and scoped to the current business-entity code. The editable
' class is built only through its shared factories, which go through the CSLA data portal. Create
' checks for a duplicate key, fetch unpacks the key and data columns through ClassSchema(Of EPH),
' and insert, update and delete pack them again the same way. Both classes use "code:sub" as their
' ID string. The read-only class can also turn an EEVInfo into a one-row table through configured
' mappings and pass that table to RefDataImporter.
#Region " ‰ Imports "
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports Csla
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Csla.Data
Imports System.Security
Imports System.ComponentModel
Imports velvatix.BO.DataAccess
Imports System.Text.RegularExpressions
Imports System.Data.SqlTypes
Imports velvatix.Helper.spcExtensions
#End Region

Namespace HR
#Region " ‰ Business Object "
    ''' <summary>
    ''' Editable record keyed by the pair EphCode/EphSub. Its other fields are stored together in
    ''' one packed data column, except Dag, which is stored in the LOOKUP column.
    ''' </summary>
    <Serializable()> _
 Public Class EPH
        Inherits BusinessBase(Of EPH)
        Implements IGenPartObject
        Implements IComparable
#Region " Factory Methods "
        ''' <summary>
        ''' Business-entity code taken from velvatixContext when the object is constructed. Fetch,
        ''' insert and delete all filter or write VELVATIX_DB with it, so one object never reaches
        ''' rows of another entity.
        ''' </summary>
        Private _DTB As String = String.Empty
        ' the key
        Public Const STR_EPH As String = "EPH"
        ''' <summary>
        ''' Key fields are only assigned by DataPortal_Create, DataPortal_Fetch or CloneEPH; no
        ''' public setter exists, so a key cannot change on a live object.
        ''' </summary>
        Private _ephCode As String = String.Empty
        Private _ephSub As String = String.Empty
        ' data
        Private _descriptn As String = String.Empty
        Private _dag As String = String.Empty
        Private _eventType As String = String.Empty
        Private _editMode As String = String.Empty
        Private _autoKey As String = String.Empty
        Private _suspend As String = String.Empty
        Private _targetObj As String = String.Empty
        ' Primary Keys
        <DataObjectField(True, False)> _
        Public ReadOnly Property EphCode() As String
            Get
                Return _ephCode
            End Get
        End Property
        <DataObjectField(True, False)> _
        Public ReadOnly Property EphSub() As String
            Get
                Return _ephSub
            End Get
        End Property

        ''' <summary>
        ''' Every writable property follows the same pattern. CanWriteProperty with True throws when
        ''' the caller lacks write rights. Nothing is normalised to empty so the field is never null
        ''' and Equals is safe. PropertyHasChanged runs only on a real change, which marks the
        ''' object dirty and rechecks that property's rules.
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

        Public Property Dag() As String
            Get
                Return _dag
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Dag", True)
                If value Is Nothing Then value = String.Empty
                If Not _dag.Equals(value) Then
                    _dag = value
                    PropertyHasChanged("Dag")
                End If
            End Set
        End Property

        Public Property EventType() As String
            Get
                Return _eventType
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EventType", True)
                If value Is Nothing Then value = String.Empty
                If Not _eventType.Equals(value) Then
                    _eventType = value
                    PropertyHasChanged("EventType")
                End If
            End Set
        End Property

        Public Property EditMode() As String
            Get
                Return _editMode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EditMode", True)
                If value Is Nothing Then value = String.Empty
                If Not _editMode.Equals(value) Then
                    _editMode = value
                    PropertyHasChanged("EditMode")
                End If
            End Set
        End Property

        Public Property AutoKey() As String
            Get
                Return _autoKey
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AutoKey", True)
                If value Is Nothing Then value = String.Empty
                If Not _autoKey.Equals(value) Then
                    _autoKey = value
                    PropertyHasChanged("AutoKey")
                End If
            End Set
        End Property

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

        Public Property TargetObj() As String
            Get
                Return _targetObj
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TargetObj", True)
                If value Is Nothing Then value = String.Empty
                If Not _targetObj.Equals(value) Then
                    _targetObj = value
                    PropertyHasChanged("TargetObj")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds the ID as trimmed code and sub joined by a colon, e.g. " A1 " and "B" give
        ''' "A1:B". This is the format that NewBO, GetBO, CloneEPH and CompareTo split again.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _ephCode.Trim, _ephSub.Trim)
        End Function

        ''' <summary>
        ''' Expects an argument whose ToString is a "code:sub" ID. It orders by code first and uses
        ''' sub only when the codes are equal, so "A:Z" sorts before "B:A".
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim sID As String = IDObject.ToString
            ' The pattern matches the text before the first colon and each run after a colon, so
            ' "A1:B" yields "A1" then "B". Text after a second colon is ignored, and an ID without
            ' a colon yields one match, so mc(1) cannot be read.
            Dim mc As MatchCollection = Regex.Matches(sID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim t As String = mc(0).Value.Trim
            Dim O1 As String = mc(1).Value.Trim

            If _ephCode.Trim < t Then Return -1
            If _ephCode.Trim > t Then Return 1
            If _ephSub.Trim < O1 Then Return -1
            If _ephSub.Trim > O1 Then Return 1
            Return 0
        End Function
        Private Sub AddSharedCommonRules()
        End Sub

        ''' <summary>
        ''' Rules come from the ClassSchema field list rather than being written per property. The
        ''' third argument is the CSLA rule priority, so required checks (0) run before pattern
        ''' checks (1), and both run before lookup-code checks (2).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            'Any shared Business Rules code conform to standard
            AddSharedCommonRules()

            For Each myField As ClassField In ClassSchema(Of EPH)._fieldList
                If myField.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, myField.FieldName, 0)
                End If

                If Not String.IsNullOrEmpty(myField.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(myField.FieldName, myField.RegexPattern), 1)
                End If
                ' Only fields that CATMAPInfoList.ContainsCode reports get the live-code rule, so
                ' the value must exist in the lookup list when the rule runs.
                If CATMAPInfoList.ContainsCode(myField.FieldName, Nothing) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, myField.FieldName, 2)
                End If
            Next

            'Any specific Business Rules code
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' Private so that instances come only from the shared factories or the data portal. _DTB
        ''' is captured here, which means the context must already be set when an object is created.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Returns an unkeyed instance without going through the data portal, so no rules are
        ''' checked and _DTB is the only field set.
        ''' </summary>
        Public Shared Function BlankEPH() As EPH
            Return New EPH()
        End Function

        ''' <summary>
        ''' Refuses a key pair already stored for the current entity by throwing SecurityException
        ''' with the NOACCESS text. Otherwise it creates through the data portal; because
        ''' DataPortal_Create is RunLocal, that step stays on the client.
        ''' </summary>
        Public Shared Function NewEPH(ByVal pEphCode As String, ByVal pEphSub As String) As EPH
            If KeyDuplicated(pEphCode, pEphSub) Then
                Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(STR_EPH)))
            End If
            Return DataPortal.Create(Of EPH)(New Criteria(pEphCode, pEphSub))
        End Function

        ''' <summary>
        ''' Splits a "code:sub" ID the same way as CompareTo, e.g. " X : Y " gives "X" and "Y", and
        ''' then applies the duplicate check in NewEPH.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As EPH
            Dim mc As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pEphCode As String = mc(0).Value.Trim
            Dim pEphSub As String = mc(1).Value.Trim
            Return NewEPH(pEphCode, pEphSub)
        End Function

        Public Shared Function GetEPH(ByVal pEphCode As String, ByVal pEphSub As String) As EPH
            Return DataPortal.Fetch(Of EPH)(New Criteria(pEphCode, pEphSub))
        End Function

        ''' <summary>
        ''' Same ID split as NewBO, followed by a data-portal fetch. A key with no stored row
        ''' returns an object whose fields are all empty.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As EPH
            Dim mc As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pEphCode As String = mc(0).Value.Trim
            Dim pEphSub As String = mc(1).Value.Trim
            Return GetEPH(pEphCode, pEphSub)
        End Function

        Public Shared Sub DeleteEPH(ByVal pEphCode As String, ByVal pEphSub As String)
            DataPortal.Delete(New Criteria(pEphCode, pEphSub))
        End Sub

        ''' <summary>
        ''' Refuses both an unchanged object and an invalid one with ValidationException. ApplyEdit
        ''' commits any open edit level before saving. The cached info list is cleared here on the
        ''' caller's side, while OnDataPortalInvokeComplete clears it on the server.
        ''' </summary>
        Public Overrides Function Save() As EPH
            ' save local business object
            If Not IsDirty Then
                Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(STR_EPH)))
            End If
            ApplyEdit()
            EPHInfoList.InvalidateCache()
            Return MyBase.Save()

        End Function

        ''' <summary>
        ''' Copies every data field through CSLA Clone and then overwrites only the key with the
        ''' parsed ID. MarkNew makes the copy new and dirty, so Save treats it as an insert. The
        ''' original object is left unchanged.
        ''' </summary>
        Public Function CloneEPH(ByVal ID As String) As EPH
            Dim o_Key As EPH = MyBase.Clone
            Dim mc As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim EphCode As String = mc(0).Value.Trim
            Dim EphSub As String = mc(1).Value.Trim
            o_Key._ephCode = EphCode
            o_Key._ephSub = EphSub
            o_Key.MarkNew()
            o_Key.ApplyEdit()
            Return o_Key
        End Function

        ''' <summary>
        ''' Carries the key pair across the data portal, so it must stay serializable.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _ephCode As String = String.Empty
            Public _ephSub As String = String.Empty
            Public Sub New(ByVal pEphCode As String, ByVal pEphSub As String)
                _ephCode = pEphCode
                _ephSub = pEphSub
            End Sub

            ''' <summary>
            ''' Packs both key fields into the single KEY_FIELDS format through ClassSchema. Fetch
            ''' and delete compare this string with the stored column, so it must be built the same
            ''' way as in AddInsertParameters and KeyDuplicated.
            ''' </summary>
            Public Function MyKey() As String
                Dim GenKey As String = String.Empty
                ClassSchema(Of EPH).SetSubData("_ephCode", _ephCode, GenKey)
                ClassSchema(Of EPH).SetSubData("_ephSub", _ephSub, GenKey)
                Return GenKey
            End Function
        End Class

        ''' <summary>
        ''' Runs on the client and touches no database. It sets the key and runs all rules once, so
        ''' a new object shows any broken rules straight away.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _ephCode = criteria._ephCode
            _ephSub = criteria._ephSub
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Selects by entity, the "EPH" table tag and the packed key. If no row matches, the fields
        ''' keep their empty defaults; if several rows match, the last one read wins.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim result = From _EPH In ctx.DataContext.velvatix_RFMSCs _
                                 Where _EPH.VELVATIX_DB = _DTB AndAlso _EPH.VELVATIX_TB = STR_EPH AndAlso _EPH.KEY_FIELDS = criteria.MyKey
                For Each _ephRow As velvatix_RFMSC In result

                    ' Trailing padding is removed before the subfields are cut out of the packed
                    ' data, and each subfield is then trimmed again on its own.
                    Dim psmData As String = _ephRow.PSM_DATA.TrimEnd
                    Dim keyString As String = _ephRow.KEY_FIELDS.Trim
                    _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", keyString).TrimEnd
                    _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", keyString).TrimEnd
                    ' Dag is the only data field read from the LOOKUP column and not from the
                    ' packed data.
                    _dag = _ephRow.LOOKUP.Trim
                    _descriptn = ClassSchema(Of EPH).GetSubData("_descriptn", psmData).TrimEnd
                    _eventType = ClassSchema(Of EPH).GetSubData("_eventType", psmData).TrimEnd
                    _editMode = ClassSchema(Of EPH).GetSubData("_editMode", psmData).TrimEnd
                    _suspend = ClassSchema(Of EPH).GetSubData("_suspend", psmData).TrimEnd
                    _targetObj = ClassSchema(Of EPH).GetSubData("_targetObj", psmData).TrimEnd

                    _autoKey = ClassSchema(Of EPH).GetSubData("_autoKey", psmData).TrimEnd
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update both use the same stored procedure, which takes the full key and data.
        ''' The same call therefore works for a new row and an existing one.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using ctx As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlCommand = ctx.Connection.CreateSQLCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes the same columns that DataPortal_Fetch reads. A field added to one side must also
        ''' be packed or unpacked on the other, or its value is lost on the round trip.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
            cm.Parameters.AddWithValue("@VELVATIX_TB", STR_EPH)

            Dim tmpkeyString As String = String.Empty
            ClassSchema(Of EPH).SetSubData("_ephCode", _ephCode, tmpkeyString)
            ClassSchema(Of EPH).SetSubData("_ephSub", _ephSub, tmpkeyString)
            cm.Parameters.AddWithValue("@KEY_FIELDS", tmpkeyString.TrimEnd)

            'PsmData Part
            cm.Parameters.AddWithValue("@LOOKUP", _dag.Trim)
            ' The packed data string starts empty, and each SetSubData call writes one field into
            ' it by its schema name.
            Dim tmpdataString As String = String.Empty
            ClassSchema(Of EPH).SetSubData("_descriptn", _descriptn, tmpdataString)
            ClassSchema(Of EPH).SetSubData("_eventType", _eventType, tmpdataString)
            ClassSchema(Of EPH).SetSubData("_editMode", _editMode, tmpdataString)
            ClassSchema(Of EPH).SetSubData("_suspend", _suspend, tmpdataString)
            ClassSchema(Of EPH).SetSubData("_targetObj", _targetObj, tmpdataString)

            ClassSchema(Of EPH).SetSubData("_autoKey", _autoKey, tmpdataString)

            cm.Parameters.AddWithValue("@PSM_DATA", tmpdataString)

            cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate())
        End Sub

        ''' <summary>
        ''' Updates go through the insert path, so a changed record is written by the same
        ''' insert-or-update procedure.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Rebuilds criteria from this object's own key, so deleting a loaded object and calling
        ''' DeleteEPH with the same pair remove the same row.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_ephCode, _ephSub))
        End Sub

        ''' <summary>
        ''' Removes rows matching entity, table tag and packed key. A key with no row deletes
        ''' nothing and raises no error.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
                    cm.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                    cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                    cm.Parameters.AddWithValue("@VELVATIX_TB", STR_EPH)
                    cm.Parameters.AddWithValue("@KEY_FIELDS", criteria.MyKey)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Clears the cached list on the server after every data-portal call there, since Save only
        ''' clears the copy on the calling side.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                EPHInfoList.InvalidateCache()
            End If
        End Sub

        ''' <summary>
        ''' Answers from EPHInfoList.ContainsID and not from a database query, so the result follows
        ''' that list's cache.
        ''' </summary>
        Public Shared Function Exists(ByVal ID As String) As Boolean
            Return EPHInfoList.ContainsID(ID, Nothing)
        End Function
#End Region

#Region "Duplicates Checking"
        'Duplicates Checking
        Public Shared Function KeyDuplicated(ByVal pEphCode As String, ByVal pEphSub As String) As Boolean
            ' Builds the packed key the same way as Criteria.MyKey. The entity comes straight from
            ' the context because a shared method has no _DTB.
            Dim KeyString As String = String.Empty
            ClassSchema(Of EPH).SetSubData("_ephCode", pEphCode, KeyString)
            ClassSchema(Of EPH).SetSubData("_ephSub", pEphSub, KeyString)
            ' Single quotes in the entity code and key are doubled before they go into the literal
            ' SQL text. A count above zero means the pair is taken.
            Dim cmd As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= velvatixContext.CurrentBECode.Replace("'", "''") %>' AND VELVATIX_TB = '<%= STR_EPH %>' AND KEY_FIELDS='<%= KeyString.Replace("'", "''") %>'</SqlText>.Value.Trim
            Return (SQLCommander.GetScalarInteger(cmd, "") > 0)
        End Function

        ''' <summary>
        ''' The IGenPartObject members let generic code clone, fetch, list and name this type
        ''' without knowing EPH.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneEPH(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return Action.StandardReferenceCommands
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(EPH).ToString()
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            ' Leaf is applied to the full type name that myFullName returns.
            Return GetType(EPH).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return EPHInfoList.GetEPHInfoList()
        End Function

#End Region

    End Class

#End Region

#Region " ‰ Read Only Collection Business Object "

    ''' <summary>
    ''' Read-only copy of one stored row, used in lists. It exposes the same fields as EPH plus
    ''' IInfo members, and it also drives mapping-based imports.
    ''' </summary>
    <Serializable()> _
    Public Class EPHInfo
        Inherits ReadOnlyBase(Of EPHInfo)
        Implements IComparable
        Implements IInfo
#Region " Business Methods "
        Private _ephCode As String = String.Empty
        Private _ephSub As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _dag As String = String.Empty
        Private _eventType As String = String.Empty
        Private _editMode As String = String.Empty
        Private _autoKey As String = String.Empty
        Private _suspend As String = String.Empty
        Private _targetObj As String = String.Empty
        Public ReadOnly Property EphCode() As String
            Get
                Return _ephCode
            End Get
        End Property
        Public ReadOnly Property EphSub() As String
            Get
                Return _ephSub
            End Get
        End Property
        ''' <summary>
        ''' Starts from the raw code and writes the sub into its schema slot, giving the packed key
        ''' form. The result is then TrimEnd-ed, so it is not the colon form that GetIdValue
        ''' returns.
        ''' </summary>
        Public ReadOnly Property EphId() As String
            Get
                Dim KeyString As String = _ephCode
                ClassSchema(Of EPH).SetSubData("_ephSub", _ephSub, KeyString)
                Return KeyString.TrimEnd
            End Get
        End Property
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property
        Public ReadOnly Property Dag() As String
            Get
                Return _dag
            End Get
        End Property
        Public ReadOnly Property EventType() As String
            Get
                ' Every "<<" sequence is removed from the stored event type before it is returned.
                Return _eventType.Replace("<<", String.Empty)
            End Get
        End Property
        Public ReadOnly Property EditMode() As String
            Get
                ' Nz supplies "IU" as the fallback when no edit mode is stored. Process passes
                ' this value as the import mode.
                Return Nz(_editMode, "IU")
            End Get
        End Property
        Public ReadOnly Property AutoKey() As String
            Get
                Return _autoKey
            End Get
        End Property
        Public ReadOnly Property Suspend() As String
            Get
                Return _suspend
            End Get
        End Property
        Public ReadOnly Property TargetObj() As String
            Get
                Return _targetObj
            End Get
        End Property
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _ephCode.Trim, _ephSub.Trim)
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim sID As String = IDObject.ToString
            Dim mc As MatchCollection = Regex.Matches(sID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim t As String = mc(0).Value.Trim
            Dim O1 As String = mc(1).Value.Trim

            If _ephCode.Trim < t Then Return -1
            If _ephCode.Trim > t Then Return 1
            If _ephSub.Trim < O1 Then Return -1
            If _ephSub.Trim > O1 Then Return 1
            Return 0
        End Function

        ''' <summary>
        ''' IInfo exposes the packed key as Code and the sub as LookUp, not Dag.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return EphId
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _ephSub
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property

        Public Sub InvalidateCache()
            EPHInfoList.InvalidateCache()
        End Sub

#End Region

#Region " ‰ Factory Methods "

        ''' <summary>
        ''' Builds an instance from one table row through the private row constructor.
        ''' </summary>
        Friend Shared Function GetEPHInfo(ByVal dr As velvatix_RFMSC) As EPHInfo
            Return New EPHInfo(dr)
        End Function

        ''' <summary>
        ''' Only the key fields are set; every other field stays empty. EditMode still reports its
        ''' fallback.
        ''' </summary>
        Friend Shared Function EmptyEPHInfo(Optional ByVal pEphCode As String = "", Optional ByVal pEphSub As String = "") As EPHInfo
            Dim o_info As New EPHInfo()
            With o_info
                ._ephCode = pEphCode
                ._ephSub = pEphSub
            End With
            Return o_info
        End Function

        ''' <summary>
        ''' Unpacks the row exactly as EPH.DataPortal_Fetch does. Both must change together when the
        ''' packed layout changes.
        ''' </summary>
        Private Sub New(ByVal _row As velvatix_RFMSC)
            Dim KEY_FIELDS As String = _row.KEY_FIELDS.Trim
            _ephCode = ClassSchema(Of EPH).GetSubData("_ephCode", KEY_FIELDS).TrimEnd
            _ephSub = ClassSchema(Of EPH).GetSubData("_ephSub", KEY_FIELDS).TrimEnd
            _dag = _row.LOOKUP.Trim
            Dim PSM_DATA As String = _row.PSM_DATA.TrimEnd
            _descriptn = ClassSchema(Of EPH).GetSubData("_descriptn", PSM_DATA).TrimEnd
            _eventType = ClassSchema(Of EPH).GetSubData("_eventType", PSM_DATA).TrimEnd
            _editMode = ClassSchema(Of EPH).GetSubData("_editMode", PSM_DATA).TrimEnd
            _autoKey = ClassSchema(Of EPH).GetSubData("_autoKey", PSM_DATA).TrimEnd
            _suspend = ClassSchema(Of EPH).GetSubData("_suspend", PSM_DATA).TrimEnd
            _targetObj = ClassSchema(Of EPH).GetSubData("_targetObj", PSM_DATA).TrimEnd
        End Sub

        Private Sub New()
            'Require the use of factory method (shared/static functions).
        End Sub

        ''' <summary>
        ''' Builds a target-to-source dictionary from the mapping records stored under this item's
        ''' EphId. When two records share a target, the first one read is kept and later ones are
        ''' skipped.
        ''' </summary>
        Public Function GetMappingRules() As Dictionary(Of String, String)
            Dim Mappings As New Dictionary(Of String, String)
            For Each itm As EPDInfo In EPDInfoList.GetEPDInfoListByEPH_ID(EphId)
                If Not Mappings.ContainsKey(itm.Target) Then
                    Mappings.Add(itm.Target, itm.Source)
                End If
            Next
            Return Mappings
        End Function

        ''' <summary>
        ''' Passes the edit mode (with its "IU" fallback) as "mode" and the auto-key setting as
        ''' "keys", and imports the table into the type named by _targetObj.
        ''' </summary>
        Private Sub Process(ByVal pSourceDate As DataTable)
            Dim L_Para As New Dictionary(Of String, String)
            L_Para.Add("mode", EditMode)
            L_Para.Add("keys", _autoKey)


            RefDataImporter.Import(_targetObj, pSourceDate, L_Para)
        End Sub

        ''' <summary>
        ''' A Nothing input returns without importing anything. Otherwise the one-row table built
        ''' here is handed to the private Process overload for import.
        ''' </summary>
        Public Sub Process(ByVal pEEVInfo As EEVInfo)
            If pEEVInfo Is Nothing Then Exit Sub

            'Transform the object into Dictionary
            Dim L_DictBOj As Dictionary(Of String, String) = velvatix.BO.BOFactory.Obj2Dictionary(pEEVInfo)
            Dim Mappings As Dictionary(Of String, String) = GetMappingRules()

            Dim L_DataSource As New DataTable(pEEVInfo.GetType.ToClassSchemaName)
            ' The evaluator uses JS syntax, and the EEVInfo's environment functions are registered
            ' first, so the source expressions can read that object.
            Dim myEvaluator As New Evaluator(eParserSyntax.JS, False)
            myEvaluator.AddEnvironmentFunctions(pEEVInfo)
            For Each itm As KeyValuePair(Of String, String) In Mappings
                ' Each mapping becomes a string column whose default is the evaluated source
                ' expression. For example, target "EMP" with a source that evaluates to "42" gives
                ' a column EMP with default "42".
                Dim col As New DataColumn(itm.Key, GetType(System.String))
                col.DefaultValue = myEvaluator.Parse(itm.Value).value.ToString
                L_DataSource.Columns.Add(col)
            Next
            ' The single row is added without setting any value, so it takes every column default
            ' and holds the evaluated results.
            Dim dr As DataRow = L_DataSource.NewRow
            L_DataSource.Rows.Add(dr)
            ' The environment functions are removed before the import runs. If an expression fails
            ' during parsing, the exception leaves this method before that removal.
            myEvaluator.RemoveEnvironmentFunctions(pEEVInfo)
            Process(L_DataSource)
        End Sub

        ''' <summary>
        ''' Builds the same one-row table as the public Process but returns it instead of importing
        ''' it. A Nothing input gives an empty table with no columns.
        ''' </summary>
        Public Function Transform(ByVal pEEVInfo As EEVInfo) As DataTable
            If pEEVInfo Is Nothing Then Return New DataTable

            'Transform the object into Dictionary
            Dim L_DictBOj As Dictionary(Of String, String) = velvatix.BO.BOFactory.Obj2Dictionary(pEEVInfo)
            Dim Mappings As Dictionary(Of String, String) = GetMappingRules()

            Dim L_DataSource As New DataTable(pEEVInfo.GetType.ToClassSchemaName)
            Dim myEvaluator As New Evaluator(eParserSyntax.JS, False)
            myEvaluator.AddEnvironmentFunctions(pEEVInfo)
            For Each itm As KeyValuePair(Of String, String) In Mappings
                Dim col As New DataColumn(itm.Key, GetType(System.String))
                ' Column order follows the order in which the mapping dictionary returns its
                ' entries, and each value is stored as a string.
                col.DefaultValue = myEvaluator.Parse(itm.Value).value.ToString
                L_DataSource.Columns.Add(col)
            Next
            Dim dr As DataRow = L_DataSource.NewRow
            L_DataSource.Rows.Add(dr)
            myEvaluator.RemoveEnvironmentFunctions(pEEVInfo)
            ' The returned table has exactly one row, and it has no columns when there are no
            ' mapping rules.
            Return L_DataSource

        End Function

#End Region
    End Class

#End Region
End Namespace
