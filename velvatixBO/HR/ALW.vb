' Represents one editable allowance row of an employee contract as a CSLA business object, keyed
' by contract number plus allowance code. Shared factories (NewALW, GetALW, DeleteALW and the
' ID-string variants NewBO, GetBO and Exists) go through the data portal to the private
' DataPortal_* methods. Those methods read and delete with inline SQL and write through one stored
' procedure. The key string 'ctrNo:allowanceCode' built by GetIdValue is the same form that
' CompareTo, NewBO, GetBO, Exists and CloneALW split apart with one regex. Save, DeleteALW and the
' server-side portal hook each clear the ALWInfoList cache so read-only lists reload.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Imports velvatix.BO.BusinessRules
Imports Csla.Validation
Imports velvatix.BO.DataAccess.DataPortalExtensions
Imports System.Security.Permissions
Imports velvatix.Data

Namespace HR

<Serializable()> _
Partial Public Class ALW
    Inherits BusinessBase(Of ALW)
    Implements IGenPartObject, IComparable, IDocLink

#Region " Business Properties and Methods "

    Private _DTB As String
    
    Private _ctrNo As String = ""
    
    Private _allowanceCode As String = ""
    
    Private _lookup As String = ""
    
    Private _descriptn As String = ""
    
    Private _suspend As String = ""
    
    ''' <summary>
    ''' Dates and values live in smart types and are exposed as strings. Setters assign through
    ''' .Text, so parsing of user input happens inside those types.
    ''' </summary>
    Private _submitDate As SmartDate = New SmartDate
    
    Private _applyDate As SmartDate = New SmartDate
    
    Private _expiryDate As SmartDate = New SmartDate
    
    Private _alwValue1 As SmartFloat = New SmartFloat
    
    Private _alwValue2 As SmartFloat = New SmartFloat
    
    Private _alwValue3 As SmartFloat = New SmartFloat
    
    Private _alwValue4 As SmartFloat = New SmartFloat
    
    Private _alwValue5 As SmartFloat = New SmartFloat
    
    Private _updatedBy As String = ""
    
    Private _updated As SmartFloat = New SmartFloat
    

''' <summary>
''' First key part. It is read-only to callers: only DataPortal_Create, FetchObject and CloneALW
''' assign _ctrNo. The attribute flags it as primary key, not identity, for data-binding designers.
''' </summary>
<System.ComponentModel.DataObjectField(True, False)> _
Public ReadOnly Property CtrNo() As String
    Get
        Return _ctrNo
    End Get
    
End Property

''' <summary>
''' Second key part, assigned on the same three paths as CtrNo.
''' </summary>
<System.ComponentModel.DataObjectField(True, False)> _
Public ReadOnly Property AllowanceCode() As String
    Get
        Return _allowanceCode
    End Get
    
End Property

Public Property Lookup() As String
    Get
        Return _lookup
    End Get
    Set(ByVal value As String)
        ' Every setter below follows this pattern. CanWriteProperty with True throws when the user
        ' may not write the property, before any change. Nothing is turned into an empty string so
        ' Equals never sees Nothing. PropertyHasChanged, which marks the object dirty and rechecks
        ' that property's rules, runs only when the value really differs.
        CanWriteProperty("Lookup", True)
        If value Is Nothing Then value = String.Empty
        If Not _lookup.Equals(value) Then
            _lookup = value
            PropertyHasChanged("Lookup")
        End If
    End Set
End Property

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

Public Property SubmitDate() As String
    Get
        Return _submitDate.Text
    End Get
    Set(ByVal value As String)
        CanWriteProperty("SubmitDate", True)
        If value Is Nothing Then value = String.Empty
        ' The SmartDate is compared against the raw input string; only a differing value is
        ' assigned through Text and raises the change.
        If Not _submitDate.Equals(value) Then
            _submitDate.Text = value
            PropertyHasChanged("SubmitDate")
        End If
    End Set
End Property

Public Property ApplyDate() As String
    Get
        Return _applyDate.Text
    End Get
    Set(ByVal value As String)
        CanWriteProperty("ApplyDate", True)
        If value Is Nothing Then value = String.Empty
        If Not _applyDate.Equals(value) Then
            _applyDate.Text = value
            PropertyHasChanged("ApplyDate")
        End If
    End Set
End Property

Public Property ExpiryDate() As String
    Get
        Return _expiryDate.Text
    End Get
    Set(ByVal value As String)
        CanWriteProperty("ExpiryDate", True)
        If value Is Nothing Then value = String.Empty
        If Not _expiryDate.Equals(value) Then
            _expiryDate.Text = value
            PropertyHasChanged("ExpiryDate")
        End If
    End Set
End Property

Public Property AlwValue1() As String
    Get
        ' Displays the stored number with group separators and at most five decimals, e.g. 1234.5
        ' shows as 1,234.5. Any rounding happens in the display only; the stored value keeps its
        ' digits. The setter takes text back through SmartFloat.Text.
        Return String.Format("{0:#,###.#####}", _alwValue1.Float)
    End Get
    Set(ByVal value As String)
        CanWriteProperty("AlwValue1", True)
        If value Is Nothing Then value = String.Empty
        If Not _alwValue1.Equals(value) Then
            _alwValue1.Text = value
            PropertyHasChanged("AlwValue1")
        End If
    End Set
End Property

Public Property AlwValue2() As String
    Get
        Return String.Format("{0:#,###.#####}", _alwValue2.Float)
    End Get
    Set(ByVal value As String)
        CanWriteProperty("AlwValue2", True)
        If value Is Nothing Then value = String.Empty
        If Not _alwValue2.Equals(value) Then
            _alwValue2.Text = value
            PropertyHasChanged("AlwValue2")
        End If
    End Set
End Property

Public Property AlwValue3() As String
    Get
        Return String.Format("{0:#,###.#####}", _alwValue3.Float)
    End Get
    Set(ByVal value As String)
        CanWriteProperty("AlwValue3", True)
        If value Is Nothing Then value = String.Empty
        If Not _alwValue3.Equals(value) Then
            _alwValue3.Text = value
            PropertyHasChanged("AlwValue3")
        End If
    End Set
End Property

Public Property AlwValue4() As String
    Get
        Return String.Format("{0:#,###.#####}", _alwValue4.Float)
    End Get
    Set(ByVal value As String)
        CanWriteProperty("AlwValue4", True)
        If value Is Nothing Then value = String.Empty
        If Not _alwValue4.Equals(value) Then
            _alwValue4.Text = value
            PropertyHasChanged("AlwValue4")
        End If
    End Set
End Property

Public Property AlwValue5() As String
    Get
        Return String.Format("{0:#,###.#####}", _alwValue5.Float)
    End Get
    Set(ByVal value As String)
        CanWriteProperty("AlwValue5", True)
        If value Is Nothing Then value = String.Empty
        If Not _alwValue5.Equals(value) Then
            _alwValue5.Text = value
            PropertyHasChanged("AlwValue5")
        End If
    End Set
End Property

Public Property UpdatedBy() As String
    Get
        Return _updatedBy
    End Get
    Set(ByVal value As String)
        CanWriteProperty("UpdatedBy", True)
        If value Is Nothing Then value = String.Empty
        If Not _updatedBy.Equals(value) Then
            _updatedBy = value
            PropertyHasChanged("UpdatedBy")
        End If
    End Set
End Property

Public Property Updated() As String
    Get
        Return _updated.Text
    End Get
    Set(ByVal value As String)
        CanWriteProperty("Updated", True)
        If value Is Nothing Then value = String.Empty
        If Not _updated.Equals(value) Then
            _updated.Text = value
            PropertyHasChanged("Updated")
        End If
    End Set
End Property


    ''' <summary>
    ''' Identity used by CSLA for equality: both key parts trimmed and joined by a colon, e.g. ' C01
    ''' ' and 'HOUSE' give 'C01:HOUSE'. This is the exact form the ID-based methods split apart.
    ''' </summary>
    Protected Overloads Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _ctrNo.Trim, _allowanceCode.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ID As String = IDObject.ToString
        ' The regex yields the text before the first colon, then each segment after a colon.
        ' 'C01:HOUSE' gives 'C01' and 'HOUSE', and 'A:B:C' gives three matches of which only the
        ' first two are used. An ID without a colon yields one match, so Item(1) throws.
        Dim idFields As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim ctrNo As String = idFields.Item(0).Value.Trim
        Dim allowanceCode As String = idFields.Item(1).Value.Trim

        ' Orders by trimmed contract number first, then by allowance code. E.g. this object
        ' 'C01:B' against ID 'C02:A' returns -1 from the first test, and the allowance codes are
        ' never compared.
        If _ctrNo.Trim < ctrNo Then Return -1
        If _ctrNo.Trim > ctrNo Then Return 1
        If _allowanceCode.Trim < allowanceCode Then Return -1
        If _allowanceCode.Trim > allowanceCode Then Return 1
        Return 0
    End Function

    Private Sub AddSharedCommonRules()
        
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Rules are driven by the class schema's field list rather than written per property. The
        ' numbers passed to AddRule are CSLA rule priorities.
        For Each BR As ClassField In ClassSchema(Of ALW)._fieldList
            Dim CI As CATMAPInfo = Nothing
            ' Required fields get the string-required check at priority 0, ahead of the pattern
            ' and lookup checks.
            If BR.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, BR.FieldName, 0)
            If Not String.IsNullOrEmpty(BR.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(BR.FieldName, BR.RegexPattern), 1)

            ' Fields the category map knows get a live-code lookup rule at priority 2. Otherwise
            ' only CtrNo receives a rule, checking the contract exists, at priority 1.
            If CATMAPInfoList.ContainsCode(BR, CI) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, BR.FieldName, 2)
            Else
                Select Case BR.FieldName
                       Case "CtrNo" : ValidationRules.AddRule(AddressOf ELCInfoList.ContainsCode, "CtrNo", 1)
                End Select
            End If
        Next

        ' Base rules are added after the schema-driven ones.
        MyBase.AddBusinessRules()

        
    End Sub


    ''' <summary>
    ''' Plain constructor with no data portal call: both keys stay empty and no rules have been
    ''' checked yet.
    ''' </summary>
    Public Shared Function BlankALW() As ALW
        Return New ALW
    End Function

    Public Shared Function NewALW(ByVal pCtrNo As String, ByVal pAllowanceCode As String) As ALW
        
            ' Refuses creation when the key already exists in the database and throws a
            ' SecurityException with the NOACCESS resource text. Otherwise DataPortal_Create
            ' copies the key and runs the rules.
            If KeyDuplicated(pCtrNo, pAllowanceCode) Then
                Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("ALW")))
            Else
                Return DataPortal.Create(Of ALW)(New Criteria(pCtrNo, pAllowanceCode))
            End If
       End Function
    ''' <summary>
    ''' Splits 'ctrNo:allowanceCode' the same way as CompareTo and delegates to NewALW, so the
    ''' duplicate-key check still applies.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As ALW
        
            Dim idFields As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim ctrNo As String = idFields.Item(0).Value.Trim
            Dim allowanceCode As String = idFields.Item(1).Value.Trim
            Return ALW.NewALW(ctrNo, allowanceCode)
        
    End Function

    Public Shared Function GetALW(ByVal pCtrNo As String, ByVal pAllowanceCode As String) As ALW
        
            ' Goes to DataPortal_Fetch. A key with no matching row still returns an object, with
            ' default fields but marked old.
            Return DataPortal.Fetch(Of ALW)(New Criteria(pCtrNo, pAllowanceCode))
        
    End Function
    Public Shared Function GetBO(ByVal ID As String) As ALW
        
            Dim idFields As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim ctrNo As String = idFields.Item(0).Value.Trim
            Dim allowanceCode As String = idFields.Item(1).Value.Trim
            Return ALW.GetALW(ctrNo, allowanceCode)
        
    End Function

    Public Shared Sub DeleteALW(ByVal pCtrNo As String, ByVal pAllowanceCode As String)
        
            ' Deletes directly in the database without loading the object, then clears the list
            ' cache on the calling side.
            DataPortal.Delete(New Criteria(pCtrNo, pAllowanceCode))
            ALWInfoList.InvalidateCache()
        
    End Sub


    Public Overloads Overrides Function Save() As ALW
        
            ' An unchanged object is rejected with NOTDIRTY, and an invalid or busy one with the
            ' INVALID message. Only then are pending edits committed and the cache cleared.
            ' Callers must keep the returned object, because the data portal may hand back a new
            ' instance.
            If Not Me.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("ALW")))
            Me.ApplyEdit()
            ALWInfoList.InvalidateCache()
            Return MyBase.Save

        
    End Function

    Public Function CloneALW(ByVal ID As String) As ALW
        ' Clone gives a deep copy. The key is then overwritten with the two parts parsed from ID,
        ' e.g. 'C02:HOUSE'.
        Dim result As ALW = Me.Clone

        Dim idFields As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim ctrNo As String = idFields.Item(0).Value.Trim
        Dim allowanceCode As String = idFields.Item(1).Value.Trim

        result._ctrNo = ctrNo
        result._allowanceCode = allowanceCode
        ' MarkNew flags the copy as new and dirty, so Save accepts it and routes it to
        ' DataPortal_Insert.
        result.MarkNew()
        ' Rules are rechecked because the key changed; CtrNo's existence rule must see the new
        ' contract number.
        result.ValidationRules.CheckRules()
        result.ApplyEdit()
        Return result
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal keeps creation on the calling machine. It only copies the key from the criteria and
    ''' runs the rules, with no database access.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _ctrNo = criteria._ctrNo
        _allowanceCode = criteria._allowanceCode
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                Using command As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    With command
                        ' The SQL text is held in an XML literal and trimmed. All three filter
                        ' values go in as parameters, with Nothing sent as an empty string.
                        .CommandText = <Script>SELECT * FROM velvatix_HR_EMPL_CONTRACT_ALLOWANCE WHERE DTB=@DTB AND CTR_NO=@CTR_NO AND ALLOWANCE_CODE=@ALLOWANCE_CODE</Script>.Value.Trim
                        .Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                        .Parameters.AddWithValue("@CTR_NO", If(criteria._ctrNo, String.Empty))
                        .Parameters.AddWithValue("@ALLOWANCE_CODE", If(criteria._allowanceCode, String.Empty))
                    End With
                    Using dataReader As SafeDataReader = New SafeDataReader(command.ExecuteReader)
                        ' At most one row is read, since the three filter columns select a single
                        ' allowance.
                        If dataReader.Read Then
                            Me.FetchObject(dataReader)
                        End If
                        ' MarkOld runs whether or not a row was found, so the object counts as
                        ' existing and a later Save goes through DataPortal_Update.
                        Me.MarkOld()
                    End Using
                End Using
            End Using
        
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' String columns are only right-trimmed here, while AddInsertParameters trims both sides
        ' before writing.
        _ctrNo = dr.GetString("CTR_NO").TrimEnd
        _allowanceCode = dr.GetString("ALLOWANCE_CODE").TrimEnd
        _lookup = dr.GetString("LOOKUP").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _suspend = dr.GetString("SUSPEND").TrimEnd
        ' Date columns are read as integers and assigned to SmartDate.Text; UPDATED uses the same
        ' integer form that ToSunDate produces on write.
        _submitDate.Text = dr.GetInt32("SUBMIT_DATE")
        _applyDate.Text = dr.GetInt32("APPLY_DATE")
        _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
        _alwValue1.Text = dr.GetDecimal("ALW_VALUE1")
        _alwValue2.Text = dr.GetDecimal("ALW_VALUE2")
        _alwValue3.Text = dr.GetDecimal("ALW_VALUE3")
        _alwValue4.Text = dr.GetDecimal("ALW_VALUE4")
        _alwValue5.Text = dr.GetDecimal("ALW_VALUE5")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                Using command As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                    With command
                        .CommandType = CommandType.StoredProcedure
                        ' A single stored procedure serves inserts and updates, because
                        ' DataPortal_Update calls this method.
                        .CommandText = "velvatix_ALW_InsertUpdate"
                        AddInsertParameters(command)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        
    End Sub

    ''' <summary>
    ''' Smart types are passed through DBValue, and strings are trimmed on both ends, so padding
    ''' never reaches the database.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@CTR_NO", _ctrNo.Trim)
        cm.Parameters.AddWithValue("@ALLOWANCE_CODE", _allowanceCode.Trim)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@SUSPEND", _suspend.Trim)
        cm.Parameters.AddWithValue("@SUBMIT_DATE", _submitDate.DBValue)
        cm.Parameters.AddWithValue("@APPLY_DATE", _applyDate.DBValue)
        cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
        cm.Parameters.AddWithValue("@ALW_VALUE1", _alwValue1.DBValue)
        cm.Parameters.AddWithValue("@ALW_VALUE2", _alwValue2.DBValue)
        cm.Parameters.AddWithValue("@ALW_VALUE3", _alwValue3.DBValue)
        cm.Parameters.AddWithValue("@ALW_VALUE4", _alwValue4.DBValue)
        cm.Parameters.AddWithValue("@ALW_VALUE5", _alwValue5.DBValue)
        cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)
        ' Always stamps the current day, whatever Updated holds.
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Updates reuse the insert path and its stored procedure.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Called by CSLA when a Save follows Delete; it builds criteria from the object's own key.
        DataPortal_Delete(New Criteria(_ctrNo, _allowanceCode))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        
            Using cm As ConnectionManager = ConnectionManager.GetManager()
                Using command As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    With command
                        ' The same three-column filter as the fetch, so exactly the row this
                        ' object was loaded from is removed.
                        .CommandText = <SqlText>DELETE velvatix_HR_EMPL_CONTRACT_ALLOWANCE WHERE DTB=@DTB AND CTR_NO=@CTR_NO AND ALLOWANCE_CODE=@ALLOWANCE_CODE</SqlText>.Value.Trim
                        .Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                        .Parameters.AddWithValue("@CTR_NO", If(criteria._ctrNo, String.Empty))
                        .Parameters.AddWithValue("@ALLOWANCE_CODE", If(criteria._allowanceCode, String.Empty))
                    End With
                    command.ExecuteNonQuery()
                End Using
            End Using
        
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Clears the cache only when running on the server, so a server-hosted list cache also
        ' drops stale rows after any portal call.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            ALWInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Common Routines "

#Region " Exists function "
    Public Shared Function Exists(ByVal ID As String) As Boolean
        
            ' Parses the ID like CompareTo and checks the database, not any cached list.
            Dim idFields As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim ctrNo As String = idFields.Item(0).Value.Trim
            Dim allowanceCode As String = idFields.Item(1).Value.Trim
            Return KeyDuplicated(ctrNo, allowanceCode)
        
    End Function

    Public Shared Function KeyDuplicated(ByVal pCtrNo As String, ByVal pAllowanceCode As String) As Boolean
        ' Builds the SQL as text: DTB comes from the current business-entity context, and each key
        ' part has single quotes doubled, e.g. O'K becomes O''K. A count above zero means the key
        ' is taken.
        Dim sql As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_EMPL_CONTRACT_ALLOWANCE WHERE DTB='<%= Context.velvatixContext.CurrentBECode %>' AND CTR_NO='<%= If(pCtrNo, "").Replace("'", "''") %>' AND ALLOWANCE_CODE='<%= If(pAllowanceCode, "").Replace("'", "''") %>'</SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(sql, "") > 0
    End Function
#End Region


    ''' <summary>
    ''' Serializable so it can cross the data portal. Its public fields are read directly by the
    ''' DataPortal_* methods, and Nothing is stored as given.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _ctrNo As String = String.Empty
        Public _allowanceCode As String = String.Empty
        Public Sub New(ByVal pCtrNo As String, ByVal pAllowanceCode As String)
            _ctrNo = pCtrNo
            _allowanceCode = pAllowanceCode
        End Sub

     End Class

#End Region

#Region "IGenPartObject"
    ''' <summary>
    ''' Generic-part members forward to the typed ALW methods, so callers can work with the object
    ''' without knowing its type.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO

        Return CloneALW(newId)

    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO

        Return GetBO(id)

    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands

        ' Uses the shared standard reference command set rather than a type-specific one.
        Return Action.StandardReferenceCommands

    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName

        Return GetType(ALW).ToString

    End Function

    Public Function myName() As String Implements IGenPartObject.myName

        Return GetType(ALW).ToString.Leaf

    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList

        ' Returns the cached read-only list that Save and DeleteALW invalidate.
        Return ALWInfoList.GetALWInfoList

    End Function

#End Region

#Region "IDocLink"
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' The document link reference includes only the contract number. Every allowance of one
        ' contract therefore shares the same reference, e.g. 'ALW#C01'.
        Return String.Format("{0}#{1}", Me.GetType.ToString.Leaf, _ctrNo)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        ' String.Format with no placeholders returns the type name unchanged; for an ALW instance
        ' it is the same text as myName.
        Return String.Format(Me.GetType.ToString.Leaf)
    End Function
#End Region

End Class

End Namespace
