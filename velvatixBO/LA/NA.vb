' Editable business object for one address record, identified by an add code and tied to the code
' that Context.velvatixContext.CurrentBECode returns when the object is built. The factories go
' through the CSLA data portal, which calls the DataPortal_ methods here. A fetch reads one row
' through velvatix_NA_Select. Insert and update both write through velvatix_NA_InsertUpdate, and
' delete runs a parameterized DELETE on SSRFADD. Validation rules come from the ClassSchema field
' list, and Save invalidates NAInfoList after a write so the read-only list does not keep stale
' rows.
Imports velvatix.Helper
Imports System.Data.SqlClient
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.Validation
Imports velvatix.BO.DataAccess

Namespace LA
<Serializable()> _
Public Class NA
    Inherits Csla.BusinessBase(Of NA)
    Implements IGenPartObject, BO.IDocLink
#Region " Business Methods "

    Private _DTB As String = String.Empty
    ''' <summary>
    ''' The key has no public setter. Only DataPortal_Create, FetchObject and CloneNA assign it.
    ''' </summary>
    Private _addCode As String = String.Empty
    Private _lookup As String = String.Empty
    ''' <summary>
    ''' Stored as a SmartDate and exposed as text through Updated. FetchObject fills it from the
    ''' UPDATED column, but saves send today's date rather than this value.
    ''' </summary>
    Private _updated As SmartDate = New SmartDate()
    Private _address1 As String = String.Empty
    Private _address2 As String = String.Empty
    Private _address3 As String = String.Empty
    Private _address4 As String = String.Empty
    Private _address5 As String = String.Empty
    Private _address6 As String = String.Empty
    Private _telephone As String = String.Empty
    Private _contact As String = String.Empty
    Private _telex As String = String.Empty
    Private _comment1 As String = String.Empty
    Private _userArea As String = String.Empty
    Private _comment2 As String = String.Empty
    Private _eMail As String = String.Empty
    Private _webPage As String = String.Empty

    ''' <summary>
    ''' DataObjectField(True, False) marks AddCode to data-bound controls as the primary key and not
    ''' an identity column.
    ''' </summary>
    <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property AddCode() As String
        Get
            ' With True, CanReadProperty throws when the current user may not read the property.
            ' AddAuthorizationRules adds no roles here.
            CanReadProperty("AddCode", True)
            Return _addCode
        End Get
    End Property

    Public Property Lookup() As String
        Get
            CanReadProperty("Lookup", True)
            Return _lookup
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lookup", True)
            ' Nothing is stored as an empty string, so the fields never hold Nothing. The value is
            ' assigned only when it differs, so PropertyHasChanged marks the object dirty and
            ' rechecks this property's rules only on a real change. The setters below follow the
            ' same pattern.
            If value Is Nothing Then value = String.Empty
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property

    Public Property Updated() As String
        Get
            CanReadProperty("Updated", True)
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

    Public Property Address1() As String
        Get
            CanReadProperty("Address1", True)
            Return _address1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Address1", True)
            If value Is Nothing Then value = String.Empty
            If Not _address1.Equals(value) Then
                _address1 = value
                PropertyHasChanged("Address1")
            End If
        End Set
    End Property

    Public Property Address2() As String
        Get
            CanReadProperty("Address2", True)
            Return _address2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Address2", True)
            If value Is Nothing Then value = String.Empty
            If Not _address2.Equals(value) Then
                _address2 = value
                PropertyHasChanged("Address2")
            End If
        End Set
    End Property

    Public Property Address3() As String
        Get
            CanReadProperty("Address3", True)
            Return _address3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Address3", True)
            If value Is Nothing Then value = String.Empty
            If Not _address3.Equals(value) Then
                _address3 = value
                PropertyHasChanged("Address3")
            End If
        End Set
    End Property

    Public Property Address4() As String
        Get
            CanReadProperty("Address4", True)
            Return _address4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Address4", True)
            If value Is Nothing Then value = String.Empty
            If Not _address4.Equals(value) Then
                _address4 = value
                PropertyHasChanged("Address4")
            End If
        End Set
    End Property

    Public Property Address5() As String
        Get
            CanReadProperty("Address5", True)
            Return _address5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Address5", True)
            If value Is Nothing Then value = String.Empty
            If Not _address5.Equals(value) Then
                _address5 = value
                PropertyHasChanged("Address5")
            End If
        End Set
    End Property

    Public Property Address6() As String
        Get
            CanReadProperty("Address6", True)
            Return _address6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Address6", True)
            If value Is Nothing Then value = String.Empty
            If Not _address6.Equals(value) Then
                _address6 = value
                PropertyHasChanged("Address6")
            End If
        End Set
    End Property

    Public Property Telephone() As String
        Get
            CanReadProperty("Telephone", True)
            Return _telephone
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Telephone", True)
            If value Is Nothing Then value = String.Empty
            If Not _telephone.Equals(value) Then
                _telephone = value
                PropertyHasChanged("Telephone")
            End If
        End Set
    End Property

    Public Property Contact() As String
        Get
            CanReadProperty("Contact", True)
            Return _contact
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Contact", True)
            If value Is Nothing Then value = String.Empty
            If Not _contact.Equals(value) Then
                _contact = value
                PropertyHasChanged("Contact")
            End If
        End Set
    End Property

    Public Property Telex() As String
        Get
            CanReadProperty("Telex", True)
            Return _telex
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Telex", True)
            If value Is Nothing Then value = String.Empty
            If Not _telex.Equals(value) Then
                _telex = value
                PropertyHasChanged("Telex")
            End If
        End Set
    End Property

    Public Property Comment1() As String
        Get
            CanReadProperty("Comment1", True)
            Return _comment1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Comment1", True)
            If value Is Nothing Then value = String.Empty
            If Not _comment1.Equals(value) Then
                _comment1 = value
                PropertyHasChanged("Comment1")
            End If
        End Set
    End Property

    Public Property UserArea() As String
        Get
            CanReadProperty("UserArea", True)
            Return _userArea
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UserArea", True)
            If value Is Nothing Then value = String.Empty
            If Not _userArea.Equals(value) Then
                _userArea = value
                PropertyHasChanged("UserArea")
            End If
        End Set
    End Property

    Public Property Comment2() As String
        Get
            CanReadProperty("Comment2", True)
            Return _comment2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Comment2", True)
            If value Is Nothing Then value = String.Empty
            If Not _comment2.Equals(value) Then
                _comment2 = value
                PropertyHasChanged("Comment2")
            End If
        End Set
    End Property

    Public Property EMail() As String
        Get
            CanReadProperty("EMail", True)
            Return _eMail
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EMail", True)
            If value Is Nothing Then value = String.Empty
            If Not _eMail.Equals(value) Then
                _eMail = value
                PropertyHasChanged("EMail")
            End If
        End Set
    End Property

    Public Property WebPage() As String
        Get
            CanReadProperty("WebPage", True)
            Return _webPage
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WebPage", True)
            If value Is Nothing Then value = String.Empty
            If Not _webPage.Equals(value) Then
                _webPage = value
                PropertyHasChanged("WebPage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so the add code is what distinguishes one NA
    ''' from another.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _addCode
    End Function

    ''' <summary>
    ''' If Comment2 has text, it is the whole query, trimmed and escaped.
    ''' Otherwise Address2 to Address5 are joined and Address1 and Address6 are left out. For
    ''' example, Address2 "12 High St" and Address3 "Leeds" give "...maps?q=12+High+St,+Leeds,+",
    ''' which ends in ",+". If every field is empty, the URL ends in "q=".
    ''' </summary>
    Public Function MyGooggelMapsURL() As String
        Dim url As String = "http://maps.google.com/maps?q="
        If Not String.IsNullOrEmpty(_comment2) Then
            url = url & Uri.EscapeDataString(_comment2.Trim())
        Else
            Dim bld As System.Text.StringBuilder = New System.Text.StringBuilder
            bld.Append(url)
            If Not String.IsNullOrEmpty(_address2) Then bld.Append(Uri.EscapeDataString(_address2).Replace("%20", "+") & ",+")
            If Not String.IsNullOrEmpty(_address3) Then bld.Append(Uri.EscapeDataString(_address3).Replace("%20", "+") & ",+")
            If Not String.IsNullOrEmpty(_address4) Then bld.Append(Uri.EscapeDataString(_address4).Replace("%20", "+") & ",+")
            If Not String.IsNullOrEmpty(_address5) Then bld.Append(Uri.EscapeDataString(_address5) & ",+")
            url = bld.ToString()
        End If
        Return url
    End Function

    ''' <summary>
    ''' Each schema field can get up to three rules: StringRequired at priority 0, RegExMatch at
    ''' priority 1 and a live-code check at priority 2. CSLA runs them in that order for the field.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        Dim field As ClassField
        For Each field In ClassSchema(Of NA)._fieldList
            If field.Required Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, field.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(field.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                               New Csla.Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
            End If
            ' Only fields that CATMAPInfoList reports get the LKUInfoList.ContainsLiveCode check.
            If CATMAPInfoList.ContainsCode(field, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' No per-property roles are registered here.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()
    End Sub

    ''' <summary>
    ''' Reads CurrentBECode only once, so _DTB stays fixed for the instance's life and is carried
    ''' into copies made by Clone.
    ''' </summary>
    Private Sub New()
        ' Prevent direct creation
        _DTB = Context.velvatixContext.CurrentBECode()
    End Sub
    ''' <summary>
    ''' Builds an unsaved object without the data portal, so AddCode stays empty. CheckRules runs at
    ''' once, so required and regex rules already show as broken before any edit.
    ''' </summary>
    Public Shared Function BlankNA() As NA
        Dim result As NA = New NA()
        result.ValidationRules.CheckRules()
        Return result
    End Function

    ''' <summary>
    ''' If a row for this code already exists in SSRFADD, BusinessRuleStop is called with the
    ''' NOACCESS text before the data portal is used. For example, NewNA("X1") stops before any
    ''' object is made when X1 is already present. Otherwise DataPortal_Create runs.
    ''' </summary>
    Public Shared Function NewNA(ByVal addCode As String) As NA
        If NA.KeyDuplicated(addCode) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), addCode)
        Return Csla.DataPortal.Create(Of NA)(New Criteria(addCode))
    End Function

    ''' <summary>
    ''' NewBO and GetBO are alternate entry points that forward to NewNA and GetNA.
    ''' </summary>
    Public Shared Function NewBO(ByVal addCode As String) As NA
        Return NewNA(addCode)
    End Function

    ''' <summary>
    ''' When no row matches, the returned object still comes back, with empty fields including
    ''' AddCode.
    ''' </summary>
    Public Shared Function GetNA(ByVal addCode As String) As NA
        Return Csla.DataPortal.Fetch(Of NA)(New Criteria(addCode))
    End Function

    Public Shared Function GetBO(ByVal addCode As String) As NA
        Return GetNA(addCode)
    End Function

    ''' <summary>
    ''' Deletes by key through DataPortal_Delete without loading the record first.
    ''' </summary>
    Public Shared Sub DeleteNA(ByVal addCode As String)
        Csla.DataPortal.Delete(New Criteria(addCode))
    End Sub

    ''' <summary>
    ''' Refuses to save an unchanged object with the NOTDIRTY text. Refuses an unsavable one with
    ''' the INVALID text formatted around the NA resource string. Both checks happen before any
    ''' database work.
    ''' </summary>
    Public Overloads Overrides Function Save() As NA
        If Not IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("NA")))
        ApplyEdit() 'just to be safe   
        ' CSLA's Save returns a new instance, so callers must keep the returned object rather than
        ' the one they called Save on.
        Save = MyBase.Save()
        ' If MyBase.Save throws, this line is skipped, so the list is invalidated only after a
        ' successful write.
        NAInfoList.InvalidateCache()
    End Function

    ''' <summary>
    ''' Copies this object under a new key. The same duplicate-key stop as NewNA runs first. Clone
    ''' makes a deep copy, and the key is replaced. MarkNew sends the next save down the insert
    ''' path, and the rules are rechecked for the new key. The copy keeps this object's _DTB and all
    ''' other values.
    ''' </summary>
    Public Function CloneNA(ByVal CloningCode As String) As NA
        If NA.KeyDuplicated(CloningCode) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), CloningCode)
        Dim result As NA = MyBase.Clone()
        result._addCode = CloningCode
        result.MarkNew()
        result.ValidationRules.CheckRules()
        result.ApplyEdit()
        Return result
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client, since it only sets the key and checks rules and needs
    ''' no database.
    ''' </summary>
    <Csla.RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _addCode = criteria.AddCode
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Each data-portal operation opens its own connection, and the Using block disposes it.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As SqlConnection = New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using
    End Sub

    Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_NA_Select"
            cm.Parameters.AddWithValue("@ADD_CODE", criteria.AddCode)
            ' Uses the instance's _DTB, so the row is read under the code captured by the
            ' constructor.
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            Using dr As Csla.Data.SafeDataReader = New Csla.Data.SafeDataReader(cm.ExecuteReader())
                ' Only the first row is read. With no row the fields keep their defaults. Rules
                ' are checked in both cases, so the broken-rule state matches what was loaded.
                If dr.Read Then FetchObject(dr)
                ValidationRules.CheckRules()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Every column is trimmed, so padded values come back without trailing spaces. SafeDataReader
    ''' gives an empty string for a database null, so no field becomes Nothing.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        _addCode = dr.GetString("ADD_CODE").Trim
        _lookup = dr.GetString("LOOKUP").Trim
        _updated.Text = dr.GetString("UPDATED").Trim
        _address1 = dr.GetString("ADDRESS_1").Trim
        _address2 = dr.GetString("ADDRESS_2").Trim
        _address3 = dr.GetString("ADDRESS_3").Trim
        _address4 = dr.GetString("ADDRESS_4").Trim
        _address5 = dr.GetString("ADDRESS_5").Trim
        _address6 = dr.GetString("ADDRESS_6").Trim
        _telephone = dr.GetString("TELEPHONE").Trim
        _contact = dr.GetString("CONTACT").Trim
        _telex = dr.GetString("TELEX").Trim
        _comment1 = dr.GetString("COMMENT_1").Trim
        _userArea = dr.GetString("USER_AREA").Trim
        _comment2 = dr.GetString("COMMENT_2").Trim
        _eMail = dr.GetString("E_MAIL").Trim
        _webPage = dr.GetString("WEB_PAGE").Trim
    End Sub

    ''' <summary>
    ''' New and existing objects both end here, because DataPortal_Update forwards to this method.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using cn As SqlConnection = New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteInsert(cn)
        End Using
    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_NA_InsertUpdate"
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlCommand)

        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@ADD_CODE", _addCode.Trim)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup)
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@ADDRESS_1", _address1)
        cm.Parameters.AddWithValue("@ADDRESS_2", _address2)
        cm.Parameters.AddWithValue("@ADDRESS_3", _address3)
        cm.Parameters.AddWithValue("@ADDRESS_4", _address4)
        cm.Parameters.AddWithValue("@ADDRESS_5", _address5)
        cm.Parameters.AddWithValue("@ADDRESS_6", _address6)
        cm.Parameters.AddWithValue("@TELEPHONE", _telephone)
        cm.Parameters.AddWithValue("@CONTACT", _contact)
        cm.Parameters.AddWithValue("@TELEX", _telex)
        cm.Parameters.AddWithValue("@COMMENT_1", _comment1)
        cm.Parameters.AddWithValue("@USER_AREA", _userArea)
        cm.Parameters.AddWithValue("@COMMENT_2", _comment2)
        cm.Parameters.AddWithValue("@E_MAIL", _eMail)
        cm.Parameters.AddWithValue("@WEB_PAGE", _webPage)

    End Sub

    ''' <summary>
    ''' An existing object is written with the same procedure and parameters as a new one.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes the loaded record by its own key, under its own _DTB.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_addCode))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As SqlConnection = New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteDelete(cn, criteria)
        End Using
    End Sub

    Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            ' When reached through DeleteNA, the data portal has built a fresh instance, so _DTB
            ' is the code current at that moment. If(..., String.Empty) sends an empty string
            ' instead of Nothing.
            cm.CommandText = <script>DELETE SSRFADD WHERE [SUN_DB] = @SUN_DB AND [ADD_CODE] = @ADD_CODE</script>.Value
            cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
            cm.Parameters.AddWithValue("@ADD_CODE", If(criteria.AddCode, String.Empty))
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Answers from NAInfoList, whereas KeyDuplicated counts rows in SSRFADD directly.
    ''' </summary>
    Public Shared Function Exists(ByVal addCode As String) As Boolean
        Return NAInfoList.ContainsCode(addCode, Nothing)
    End Function

    ''' <summary>
    ''' Counts SSRFADD rows for the context's current code and the given key; any count above zero
    ''' means the key is taken. Nothing is treated as empty and single quotes are doubled in the
    ''' text. For example, O'Neil is written as 'O''Neil'.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal addCode As String) As Boolean

        Dim slq As String = <Script>
                            SELECT COUNT(*) FROM SSRFADD WHERE [SUN_DB] = '<%= If(Context.velvatixContext.CurrentBECode(), String.Empty).Replace("'", "''") %>' AND [ADD_CODE] = '<%= If(addCode, String.Empty).Replace("'", "''") %>'
                          </Script>.Value.Trim
        Return SQLCommander.GetScalarInteger(slq, "") > 0

    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Carries the key through the data portal, which is why it is serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public AddCode As String
        Public Sub New(ByVal addCode As String)
            Me.AddCode = addCode
        End Sub
    End Class

#End Region

#Region "IGenPartObject"

    ''' <summary>
    ''' CloneBO and getBO1 expose CloneNA and GetNA to generic callers through IGenPartObject.
    ''' </summary>
    Public Function CloneBO(ByVal id As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneNA(id)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return GetNA(id)
    End Function

    ''' <summary>
    ''' Starts from the standard reference commands and appends "|" and then "GoogleMaps", so the
    ''' result has two more entries than the standard list.
    ''' </summary>
    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Dim l As List(Of String) = Helper.Action.StandardReferenceCommands().ToList
        l.Add("|")
        l.Add("GoogleMaps")
        Return l.ToArray
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    ''' <summary>
    ''' Fixed short name, while myFullName returns the full type name.
    ''' </summary>
    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return "NA"
    End Function

    ''' <summary>
    ''' Returns whatever NAInfoList.GetNAInfoList produces.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return NAInfoList.GetNAInfoList()
    End Function

#End Region

#Region "IDocLink"

    ''' <summary>
    ''' Joins the transaction type and the key with '#'. For example, a type text of T and an add
    ''' code of C01 give "T#C01".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements BO.IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType(), _addCode)
    End Function

    ''' <summary>
    ''' String.Format with no arguments passes the Leaf result of the full type name through
    ''' unchanged.
    ''' </summary>
    Public Function Get_TransType() As String Implements BO.IDocLink.Get_TransType
        Return String.Format(Leaf(Me.GetType.ToString))
    End Function

#End Region

End Class
End Namespace
