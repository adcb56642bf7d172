' Loads, validates and saves one row of the velvatix_HR_EMP_AT_WLO table, which pairs an employee
' code with a WLO id, and offers a read-only EAWInfo view of the same row. EAW is a CSLA editable
' object: its factories go through DataPortal to the DataPortal_ methods, and every SQL statement
' is scoped by the DTB code captured from the current context when the object is constructed, with
' LINE_ID identifying the row within that code. Validation rules are built from the class's field
' metadata, including a rule that rejects an employee/WLO pair already present in EAWInfoList.
' After each data-portal call on the server the EAWInfoList cache is invalidated, so lists built
' from EAWInfo pick up the change.
Imports Csla
Imports Csla.Validation
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper

Namespace HR
<Serializable()> _
Public Class EAW
    Inherits BusinessBase(Of EAW)
    Implements IGenPartObject, IComparable
#Region " Business Methods "

    ''' <summary>
    ''' Shared by all EAW instances in the process; DataPortal_Insert holds it while reading
    ''' MAX(LINE_ID) and inserting, so two inserts running in this process do not compute the same
    ''' next id.
    ''' </summary>
    Private Shared _lockObj As New Object

    ''' <summary>
    ''' Database code taken from the current context in the private constructor; every fetch,
    ''' insert, update and delete filters or writes by it together with LINE_ID.
    ''' </summary>
    Private _DTB As String = String.Empty
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Dtb() As String
        Get
            Return _DTB
        End Get
    End Property

    ''' <summary>
    ''' Key within _DTB; set by DataPortal_Create, DataPortal_Fetch and CloneEAW, and replaced by
    ''' MAX(LINE_ID)+1 on insert, so the id given at creation is not the one stored.
    ''' </summary>
    Private _lineId As Integer
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineId() As Integer
        Get
            Return _lineId
        End Get
    End Property

    ''' <summary>
    ''' Kept as a velvatix SmartDate but exposed as text; fetch assigns the integer column to Text,
    ''' and saves send DBValue.
    ''' </summary>
    Private _mvmntDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    ''' <summary>
    ''' Setter pattern used by every editable property: CanWriteProperty with True throws when
    ''' writing is denied, Nothing becomes an empty string, and only a differing value is stored and
    ''' passed to PropertyHasChanged, which marks the object dirty and reruns this property's rules.
    ''' </summary>
    Public Property MvmntDate() As String
        Get
            Return _mvmntDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MvmntDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _mvmntDate.Equals(Value) Then
                _mvmntDate.Text = Value
                PropertyHasChanged("MvmntDate")
            End If
        End Set
    End Property

    Private _reference As String = String.Empty
    Public Property Reference() As String
        Get
            Return _reference
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Reference", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _reference.Equals(Value) Then
                _reference = Value
                PropertyHasChanged("Reference")
            End If
        End Set
    End Property

    Private _descriptn As String = String.Empty
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Descriptn", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Private _emplCode As String = String.Empty
    Public Property EmplCode() As String
        Get
            Return _emplCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("EmplCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _emplCode.Equals(Value) Then
                _emplCode = Value
                PropertyHasChanged("EmplCode")
            End If
        End Set
    End Property

    Private _wloId As String = String.Empty
    Public Property WloId() As String
        Get
            Return _wloId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WloId", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _wloId.Equals(Value) Then
                _wloId = Value
                PropertyHasChanged("WloId")
            End If
        End Set
    End Property

    Private _effectiveDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Public Property EffectiveDate() As String
        Get
            Return _effectiveDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("EffectiveDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _effectiveDate.Equals(Value) Then
                _effectiveDate.Text = Value
                PropertyHasChanged("EffectiveDate")
            End If
        End Set
    End Property

    Private _expiryDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Public Property ExpiryDate() As String
        Get
            Return _expiryDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExpiryDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _expiryDate.Equals(Value) Then
                _expiryDate.Text = Value
                PropertyHasChanged("ExpiryDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the raw CONCURRENT text; the property exposes it as a Boolean.
    ''' </summary>
    Private _concurrent As String = String.Empty
    Public Property Concurrent() As Boolean
        Get
            ' Only "Y" in any letter case counts as true: "y" gives True, "N" or an empty string
            ' gives False.
            Return _concurrent.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("Concurrent", True)
            ' Compares against the current Boolean, not the raw text, so setting True on a stored
            ' "y" changes nothing and leaves "y" in place.
            If Not Concurrent.Equals(Value) Then
                ' True is written as "Y" and False as an empty string, never "N".
                _concurrent = If(Value, "Y", String.Empty)
                PropertyHasChanged("Concurrent")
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

    ''' <summary>
    ''' Only DataPortal_Fetch assigns this and _updated; nothing in this class changes them, so
    ''' saves send back the fetched values, or an empty string and 0 for a new object.
    ''' </summary>
    Private _updatedBy As String = String.Empty
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    Private _updated As Integer
    Public ReadOnly Property Updated() As Integer
        Get
            Return _updated
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0:000000}", _lineId)
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Compares this line id with an id given as any object, through its trimmed text: with _lineId
    ''' 5, " 7 " gives -1 and "5" gives 0.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        'assumption: ID object is always a string
        Dim kq As Integer
        Dim vt As String = IDObject.ToString
        vt = vt.Trim
        kq = vt.ToInteger()
        If _lineId < kq Then
            Return -1
        ElseIf _lineId > kq Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Attached to both EmplCode and WloId, so a change to either re-checks the pair against
    ''' EAWInfoList; when the combination is found the rule fails with a localized message.
    ''' </summary>
    Private Shared Function CheckDuplication(Target As Object, e As RuleArgs) As Boolean
        With DirectCast(Target, EAW)
            If EAWInfoList.ContainsCombination(.EmplCode, .WloId) Then
                e.Description = SatResourceProxy.ResStr("Employee has been assigned to this location already")
                Return False
            Else
                Return True
            End If
        End With
    End Function
    Private Sub AddSharedCommonRules()
    End Sub
    ''' <summary>
    ''' Builds the rule set from ClassSchema field metadata; the last argument is the CSLA rule
    ''' priority, lower numbers running first, so required checks (0) precede format, duplication
    ''' and employee/WLO checks (1) and code-lookup checks (2).
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        'Add Shared Common Rules
        AddSharedCommonRules()

        'Add the Rules based on Satrap Meta data definition
        For Each item As ClassField In ClassSchema(Of EAW)._fieldList
            If item.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _
                item.FieldName, 0)
            If Not String.IsNullOrEmpty(item.RegexPattern) Then _
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                 New CommonRules.RegExRuleArgs(item.FieldName, item.RegexPattern), 1)
            Dim cat As CATMAPInfo = Nothing
            ' A field mapped in CATMAPInfoList gets only the LKU lookup rule; the ElseIf branches
            ' are reached only for unmapped fields, so a mapped EmplCode or WloId would get no
            ' duplication check.
            If CATMAPInfoList.ContainsCode(item, cat) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _
                    item.FieldName, 2)
            ElseIf item.FieldName = "EmplCode" Then
                ValidationRules.AddRule(AddressOf CheckDuplication, item.FieldName, 1)
                ValidationRules.AddRule(AddressOf EMPInfoList.ContainsLiveCode, _
                                        item.FieldName, 1)
            ElseIf item.FieldName = "WloId" Then
                ValidationRules.AddRule(AddressOf CheckDuplication, item.FieldName, 1)
                ValidationRules.AddRule(AddressOf WLOInfoList.ContainsLiveCode, _
                                        item.FieldName, 1)
            End If
        Next
        'Add More Rules
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region " Object Factory Methods "

    ''' <summary>
    ''' Private so instances come only from the shared factories, CSLA cloning or the data portal;
    ''' the database code is captured here before any data access.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Returns an object without going through the data portal: no rules are checked and LineId is
    ''' 0.
    ''' </summary>
    Public Shared Function BlankEAW() As EAW
        Return New EAW()
    End Function

    ''' <summary>
    ''' Refuses an id that already has a row under the current context's code, reporting it as a
    ''' SecurityException with the NOACCESS message; otherwise DataPortal_Create runs on the calling
    ''' side.
    ''' </summary>
    Public Shared Function NewEAW(ByVal pLineId As Integer) As EAW
        If KeyDuplicated(pLineId) Then _
                Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("EAW")))

        Return DataPortal.Create(Of EAW)(New Criteria(pLineId))
    End Function

    ''' <summary>
    ''' String-keyed entry for callers holding ids as text, as the IGenPartObject members do; the
    ''' text goes through ToInteger before reaching NewEAW.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As EAW
        Dim pLineId As Integer = ID.ToInteger()
        Return NewEAW(pLineId)
    End Function

    ''' <summary>
    ''' When no row matches, DataPortal_Fetch assigns nothing, so the result has LineId 0 rather
    ''' than the requested id.
    ''' </summary>
    Public Shared Function GetEAW(ByVal pLineId As Integer) As EAW
        Return DataPortal.Fetch(Of EAW)(New Criteria(pLineId))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As EAW
        Dim pLineId As Integer = ID.ToInteger()
        Return GetEAW(pLineId)
    End Function

    ''' <summary>
    ''' Deletes by id without loading the row; DataPortal_Delete filters by the DTB that the
    ''' portal-constructed instance captured.
    ''' </summary>
    Public Shared Sub DeleteEAW(ByVal pLineId As Integer)
        DataPortal.Delete(New Criteria(pLineId))
    End Sub

    ''' <summary>
    ''' Rejects an unchanged object with NOTDIRTY and an invalid one with the text of its broken
    ''' rules; ApplyEdit commits any open BeginEdit level before the base Save runs.
    ''' </summary>
    Public Overrides Function Save() As EAW
        If Not Me.IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New ValidationException(BrokenRulesCollection.ToString)
        Me.ApplyEdit()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies this object by CSLA cloning, gives it the new id and marks it new so its next save
    ''' goes to DataPortal_Insert; rules are rechecked because the copy carries the same
    ''' employee/WLO pair.
    ''' </summary>
    Public Function CloneEAW(ID As String) As EAW
        Dim item As EAW = MyBase.Clone()
        ' The trimmed text is converted implicitly to Integer, so " 12 " gives 12.
        Dim vtNewLineId As Integer = ID.Trim
        item._lineId = vtNewLineId
        item.MarkNew()
        item.ValidationRules.CheckRules()
        item.ApplyEdit()
        Return item
    End Function
#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal keeps creation on the calling side; it only stores the id and checks rules without
    ''' touching the database.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineId = criteria._lineId
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads the row for this instance's DTB and the requested line id; trailing blanks are
    ''' stripped from text columns and the integer date columns go straight into the SmartDate Text
    ''' properties.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_HR_EMP_AT_WLO WHERE DTB=@DTB AND LINE_ID = @LINE_ID"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@LINE_ID", criteria._lineId)

                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader())
                    ' With no matching row nothing is assigned, leaving _lineId 0 and every string
                    ' empty.
                    If dr.Read Then
                        _lineId = dr.GetInt32("LINE_ID")
                        _mvmntDate.Text = dr.GetInt32("MVMNT_DATE")
                        _reference = dr.GetString("REFERENCE").TrimEnd
                        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
                        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
                        _wloId = dr.GetString("WLO_ID").TrimEnd
                        _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
                        _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
                        _concurrent = dr.GetString("CONCURRENT").TrimEnd
                        _suspend = dr.GetString("SUSPEND").TrimEnd
                        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
                        _updated = dr.GetInt32("UPDATED")
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Computes the next line id and inserts under one lock, so the MAX read and the insert stay
    ''' together for all threads of this process.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            SyncLock _lockObj
                Dim kq As String
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                    cm.CommandType = CommandType.Text
                    cm.CommandText = "SELECT MAX(LINE_ID) FROM velvatix_HR_EMP_AT_WLO WHERE DTB=@DTB"
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    ' MAX returns NULL when this DTB has no rows; "0" is the fallback given to DNz
                    ' for that case.
                    kq = StrUtilities.DNz(cm.ExecuteScalar(), CStr(0))
                    ' With Option Strict off, String plus Integer is numeric addition: "41" gives
                    ' 42, and the "0" fallback gives 1.
                    _lineId = kq + 1
                End Using

                ' The insert uses a second command on the same connection and sends the newly
                ' computed _lineId with the other fields.
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_EAW_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End SyncLock
        End Using
    End Sub
    ''' <summary>
    ''' Shared by insert and update, so the stored procedure always receives every column; strings
    ''' are trimmed at both ends and dates are sent as DBValue.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@LINE_ID", _lineId)
        cm.Parameters.AddWithValue("@MVMNT_DATE", _mvmntDate.DBValue)
        cm.Parameters.AddWithValue("@REFERENCE", _reference.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
        cm.Parameters.AddWithValue("@WLO_ID", _wloId.Trim)
        cm.Parameters.AddWithValue("@EFFECTIVE_DATE", _effectiveDate.DBValue)
        cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
        cm.Parameters.AddWithValue("@CONCURRENT", _concurrent.Trim)
        cm.Parameters.AddWithValue("@SUSPEND", _suspend.Trim)
        cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)
        cm.Parameters.AddWithValue("@UPDATED", _updated)
    End Sub

    ''' <summary>
    ''' Sends the same full parameter set as insert to the same procedure, keeping the existing line
    ''' id and taking no lock.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_EAW_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A deleted object's save reaches the same statement as the shared DeleteEAW, using this
    ''' object's own id.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineId))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                ' The filter on both DTB and LINE_ID limits the delete to one line of one database
                ' code.
                cm.CommandText = "DELETE velvatix_HR_EMP_AT_WLO WHERE DTB=@DTB AND LINE_ID = @LINE_ID"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@LINE_ID", criteria._lineId)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs after every data-portal operation, fetches included, and clears the EAWInfoList cache
    ''' only when executing on the server side.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            EAWInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region "+Exists+"

    ''' <summary>
    ''' Answers from EAWInfoList rather than the database, so the result follows the list cache; the
    ''' text id is converted with ToInteger first.
    ''' </summary>
    Public Shared Function Exists(ByVal pLineId As String) As Boolean
        Dim vtLineId As Integer = pLineId.ToInteger
        Return EAWInfoList.ContainsCode(vtLineId, Nothing)
    End Function

    ''' <summary>
    ''' Counts rows directly in the database for the current context's code and the given id; NewEAW
    ''' uses it to refuse ids already stored.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pLineId As Integer) As Boolean
        ' XElement.Value joins the string parts and the number into one SQL text ending in "AND
        ' LINE_ID=7" for id 7, which is then trimmed.
        Dim sqlQuery As String = New XElement("SqlText",
                                       "SELECT COUNT(*) FROM velvatix_HR_EMP_AT_WLO WHERE DTB='",
                                       Context.velvatixContext.CurrentBECode, "' AND LINE_ID=", pLineId).Value.Trim
        Dim kq As Integer = SQLCommander.GetScalarInteger(sqlQuery, "")
        Return kq > 0
    End Function
#End Region

#Region "IGenPartObject Members"
    ''' <summary>
    ''' These IGenPartObject members let generic callers clone, fetch and list EAW objects by string
    ''' id without knowing the type.
    ''' </summary>
    Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneEAW(newId)
    End Function

    Function getBO1(id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Function myCommands() As String() Implements IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(EAW).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
        Return GetType(EAW).ToString.Leaf
    End Function

    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return EAWInfoList.GetEAWInfoList()
    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Serializable so it can cross the data portal; holds only the line id, since DTB comes from
    ''' the object itself.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _lineId As Integer
        Public Sub New(ByVal pLineId As Integer)
            _lineId = pLineId
        End Sub
    End Class

#End Region

End Class

''' <summary>
''' Read-only counterpart of EAW for lists: the same columns loaded from a data reader, plus IInfo
''' members and helpers that look up the related employee and WLO.
''' </summary>
<Serializable()> _
Public Class EAWInfo
    Inherits ReadOnlyBase(Of EAWInfo)
    Implements IComparable, IInfo

#Region " Business Methods "
    Private _lineId As Integer
    Public ReadOnly Property LineId() As Integer
        Get
            Return _lineId
        End Get
    End Property
    Private _mvmntDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Public ReadOnly Property MvmntDate() As String
        Get
            Return _mvmntDate.Text
        End Get
    End Property

    Private _reference As String = String.Empty
    Public ReadOnly Property Reference() As String
        Get
            Return _reference
        End Get
    End Property

    Private _descriptn As String = String.Empty
    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Private _emplCode As String = String.Empty
    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property
    ''' <summary>
    ''' Looks the employee up in EMPInfoList on each call; nothing is cached in this object.
    ''' </summary>
    Public Function GetEmpInfo() As EMPInfo
        Dim vtEmpInfo As EMPInfo = EMPInfoList.GetEMPInfo(_emplCode)
        Return vtEmpInfo
    End Function

    Private _wloId As String = String.Empty
    Public ReadOnly Property WloId() As String
        Get
            Return _wloId
        End Get
    End Property
    Public Function MyWLOInfo() As WLOInfo
        Return WLOInfoList.GetWLOInfo(WloId)
    End Function


    Private _effectiveDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Public ReadOnly Property EffectiveDate() As String
        Get
            Return _effectiveDate.Text
        End Get
    End Property

    Private _expiryDate As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()
    Public ReadOnly Property ExpiryDate() As String
        Get
            Return _expiryDate.Text
        End Get
    End Property

    Private _concurrent As String = String.Empty
    Public ReadOnly Property Concurrent() As Boolean
        Get
            Return _concurrent.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _suspend As String = String.Empty
    Public ReadOnly Property Suspend() As String
        Get
            Return _suspend
        End Get
    End Property

    Private _updatedBy As String = String.Empty
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    Private _updated As Integer
    Public ReadOnly Property Updated() As Integer
        Get
            Return _updated
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0:000000}", _lineId)
    End Function
#End Region

#Region " Validation Rules "
    ''' <summary>
    ''' Same ordering as EAW.CompareTo: the argument's trimmed text is converted to an integer and
    ''' compared with this line id.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        'assumption: ID object is always a string
        Dim kq As Integer
        Dim vt As String = IDObject.ToString
        vt = vt.Trim
        kq = vt.ToInteger()
        If _lineId < kq Then
            Return -1
        ElseIf _lineId > kq Then
            Return 1
        Else
            Return 0
        End If
    End Function
#End Region

#Region "IInfo implementation"
    ''' <summary>
    ''' Returns the line id converted implicitly to text without padding: 42 gives "42", whereas
    ''' GetIdValue gives "000042".
    ''' </summary>
    Public ReadOnly Property Code As String Implements IInfo.Code
        Get
            Return _lineId
        End Get
    End Property

    Public ReadOnly Property LookUp As String Implements IInfo.LookUp
        Get
            Return _wloId
        End Get
    End Property

    ''' <summary>
    ''' Read from EMPInfoList on every access rather than stored with the row, so it follows the
    ''' employee list.
    ''' </summary>
    Public ReadOnly Property Description As String Implements IInfo.Description
        Get
            Return EMPInfoList.GetEMPInfo(_emplCode).Description
        End Get
    End Property

    ''' <summary>
    ''' Lets holders of an EAWInfo clear the whole shared list cache, not just this entry.
    ''' </summary>
    Public Sub InvalidateCache()
        EAWInfoList.InvalidateCache()
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Expects the reader positioned on a row that has every column read by the private
    ''' constructor.
    ''' </summary>
    Friend Shared Function GetEAWInfo(ByVal dr As Csla.Data.SafeDataReader) As EAWInfo
        Dim result As New EAWInfo(dr)
        Return result
    End Function
    ''' <summary>
    ''' Placeholder with only the line id set, 0 by default; every other field keeps its empty
    ''' default.
    ''' </summary>
    Friend Shared Function EmptyEAWInfo(Optional ByVal pLineId As Integer = 0) As EAWInfo
        Dim item As New EAWInfo
        With item
            ._lineId = pLineId
        End With
        Return item
    End Function

    ''' <summary>
    ''' Mirrors DataPortal_Fetch field for field, so a column change must be made in both places.
    ''' </summary>
    Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
        _lineId = dr.GetInt32("LINE_ID")
        _mvmntDate.Text = dr.GetInt32("MVMNT_DATE")
        _reference = dr.GetString("REFERENCE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _wloId = dr.GetString("WLO_ID").TrimEnd
        _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
        _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
        _concurrent = dr.GetString("CONCURRENT").TrimEnd
        _suspend = dr.GetString("SUSPEND").TrimEnd
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _updated = dr.GetInt32("UPDATED")
    End Sub

    Private Sub New()
    End Sub

#End Region

End Class
End Namespace
