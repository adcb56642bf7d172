' Holds one lookup category as a CSLA editable business object stored as a single row of the
' shared velvatix_RFMSCs table. The row is found by three values: the business-entity code
' captured when the object is built, the table tag "CAT", and the category key. Factory methods
' check for a duplicate key and for permission, then go through the DataPortal. DataPortal_Fetch
' unpacks each field from the row's packed PSM_DATA string with ClassSchema.GetSubData, and
' DataPortal_Insert packs the fields back with SetSubData. Validation rules come from both
' hand-written checks and the ClassSchema field list. Saves and server-side portal calls clear the
' CATEGORYInfoList cache.
Imports Csla
Imports Csla.Validation
Imports System.ComponentModel
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Data.Linq.SqlClient

<Serializable()> _
Partial Public Class CATEGORY
    Inherits BusinessBase(Of CATEGORY)
    Implements Helper.IGenPartObject, IComparable

    ''' <summary>
    ''' Business-entity code, read from velvatixContext when the constructor runs; every fetch,
    ''' insert and delete of this instance filters or writes rows by it, not by the code that is
    ''' current at save time.
    ''' </summary>
    Private _DTB As String = String.Empty

#Region " Business Properties and Methods "

#Region " Properties "

    ' Private fields for properties including mandatory
    Private _lookupCategory As String = String.Empty
    ''' <summary>
    ''' Each string field starts as String.Empty and its setter turns Nothing into empty, so Equals
    ''' comparisons and Trim calls never meet a null field.
    ''' </summary>
    Private _lookupType As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _header As String = String.Empty
    Private _linkTo As String = String.Empty
    ''' <summary>
    ''' Stored as a Byte, so the length is limited to 0..255; 0 is shown as an empty string by the
    ''' Len property.
    ''' </summary>
    Private _len As Byte
    ''' <summary>
    ''' Holds "Y" when set; any other stored text, including a fetched value such as "N", reads as
    ''' False.
    ''' </summary>
    Private _nonValidated As String = String.Empty
    Private _infoQdId As String = String.Empty
    Private _infoCode As String = String.Empty
    Private _infoLookupAlt As String = String.Empty
    Private _infoDescriptn As String = String.Empty
    Private _infoDescriptn1 As String = String.Empty
    Private _infoStatus As String = String.Empty
    ''' <summary>
    ''' Table tag written to VELVATIX_TB, which keeps category rows apart from other record types in
    ''' the same physical table.
    ''' </summary>
    Friend Const VELVATIX_TB As String = "CAT"

    ''' <summary>
    ''' Marks the key as the primary key and not an identity column for data-binding designers; it
    ''' is read-only because only the factories, Fetch and CloneCATEGORY set it.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LookupCategory() As String
        Get
            Return _lookupCategory
        End Get
    End Property

    Public Property LookupType() As String
        Get
            Return _lookupType
        End Get
        Set(ByVal Value As String)
            ' Change notification is raised only when the value really differs, so assigning the
            ' same text does not mark the object dirty.
            CanWriteProperty("LookupType", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _lookupType.Equals(Value) Then
                _lookupType = Value
                PropertyHasChanged("LookupType")
            End If
        End Set
    End Property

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

    Public Property Header() As String
        Get
            Return _header
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Header", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _header.Equals(Value) Then
                _header = Value
                PropertyHasChanged("Header")
            End If
        End Set
    End Property

    Public Property LinkTo() As String
        Get
            Return _linkTo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LinkTo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _linkTo.Equals(Value) Then
                _linkTo = Value
                PropertyHasChanged("LinkTo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the Byte field as text so it can bind to a text box. Example: setting "12" stores 12
    ''' and reads back "12", while setting "" or Nothing stores 0 and reads back "".
    ''' </summary>
    Public Property Len() As String
        Get
            If _len = 0 Then Return String.Empty
            Return CStr(_len)
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Len", True)
            ' Compares against the current text form first, so setting "" while the field is 0
            ' changes nothing and does not mark the object dirty.
            If Not Me.Len.Equals(If(Value, String.Empty)) Then
                If String.IsNullOrEmpty(Value) Then
                    _len = 0
                Else
                    ' CByte throws for text that is not a number or is outside 0..255, for example
                    ' "300", so bad input fails here and never reaches the rules.
                    _len = CByte(Value)
                End If
                PropertyHasChanged("Len")
            End If
        End Set
    End Property

    Public Property NonValidated() As Boolean
        Get
            CanReadProperty("NonValidated", True)
            Return _nonValidated = "Y"
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("NonValidated", True)
            ' Compares the Boolean form and not the raw text, so setting False while "N" is stored
            ' counts as no change and leaves "N" in place.
            If (_nonValidated = "Y") <> Value Then
                If Value Then
                    _nonValidated = "Y"
                Else
                    ' False is stored as an empty string, not as "N", and is written that way on
                    ' the next save.
                    _nonValidated = String.Empty
                End If
                PropertyHasChanged("NonValidated")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Info* setters do not call CanWriteProperty, so write authorization is not checked for
    ''' them.
    ''' </summary>
    Public Property InfoQdID() As String
        Get
            Return _infoQdId
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _infoQdId.Equals(Value) Then
                _infoQdId = Value
                PropertyHasChanged("InfoQdID")
            End If
        End Set
    End Property

    Public Property InfoCode() As String
        Get
            Return _infoCode
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _infoCode.Equals(Value) Then
                _infoCode = Value
                PropertyHasChanged("InfoCode")
            End If
        End Set
    End Property

    Public Property InfoLookupAlt() As String
        Get
            Return _infoLookupAlt
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _infoLookupAlt.Equals(Value) Then
                _infoLookupAlt = Value
                PropertyHasChanged("InfoLookupAlt")
            End If
        End Set
    End Property

    Public Property InfoDescriptn() As String
        Get
            Return _infoDescriptn
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _infoDescriptn.Equals(Value) Then
                _infoDescriptn = Value
                PropertyHasChanged("InfoDescriptn")
            End If
        End Set
    End Property

    Public Property InfoDescriptn1() As String
        Get
            Return _infoDescriptn1
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _infoDescriptn1.Equals(Value) Then
                _infoDescriptn1 = Value
                PropertyHasChanged("InfoDescriptn1")
            End If
        End Set
    End Property

    Public Property InfoStatus() As String
        Get
            Return _infoStatus
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _infoStatus.Equals(Value) Then
                _infoStatus = Value
                PropertyHasChanged("InfoStatus")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value for object identity and equality, so two instances with the same key
    ''' compare as equal.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lookupCategory

    End Function

#End Region

    ''' <summary>
    ''' Orders by key. The argument is turned into text with ToString and trimmed, then compared
    ''' with the trimmed key using VB string operators; a Nothing argument throws
    ''' NullReferenceException. Example: key "ABC  " against "ABD" returns -1.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        Dim the_string = IDObject.ToString()
        Dim the_IDString = the_string.Trim()
        If _lookupCategory.Trim() < the_IDString Then Return -1
        If _lookupCategory.Trim() > the_IDString Then Return 1
        Return 0

    End Function

    ''' <summary>
    ''' Rule for InfoCode: it breaks only when a list (InfoQdID) is chosen but no column for the
    ''' list code (InfoCode) is set. An empty InfoQdID always passes.
    ''' </summary>
    Private Shared Function QueryVsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean

        Dim source_cat = CType(Target, CATEGORY)
        ' If Column(s) for the category reference another list (QdId) but not code did not reference columns to show list code 
        If (Not String.IsNullOrEmpty(source_cat.InfoQdID)) AndAlso String.IsNullOrEmpty(source_cat.InfoCode) Then
            e.Description = Helper.SatResourceProxy.ResStr( _
                "You must select at least one column, which display the list code")
            Return False
        End If

        Return True
    End Function

#End Region

#Region " Validation Rules "
    ' add SharedBusinessRules for shared business rules (use static method)
    Private Sub AddSharedCommonRules()
        ' Priority 0 runs before priority 1, so the list-name check is made before the code check.
        ValidationRules.AddRule(AddressOf SQLBuilder.QDInfoList.ContainsCodeOrEmpty, "InfoQdID", 0) 'check right value or empty for list name
        ValidationRules.AddRule(AddressOf QueryVsCode, "InfoCode", 1) 'check right value for list code
        ' Bidirectional, so changing either InfoCode or InfoQdID re-runs the rules of both and
        ' keeps QueryVsCode current when only the list changes.
        ValidationRules.AddDependantProperty("InfoCode", "InfoQdID", True)
    End Sub

    ' AddSharedBusinessRules or override to add business rules which are more complex than csla provides out of the box.
    Protected Overrides Sub AddBusinessRules()

        'Add your shared rules
        AddSharedCommonRules()

        ' Adds data-driven rules from the schema metadata: StringRequired for each field marked
        ' Required and RegExMatch for each field with a pattern, so the field definitions control
        ' these checks without code changes.
        For Each fl As ClassField In ClassSchema(Of CATEGORY)._fieldList
            ' Then loop through fields and add if required
            If fl.Required Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, fl.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fl.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fl.FieldName, fl.RegexPattern), 1)
            End If
        Next
        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so that callers must use the factories; it captures the business-entity code at
    ''' construction.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        _DTB = velvatixContext.CurrentBECode()
    End Sub

    ''' <summary>
    ''' Builds an unsaved object without the DataPortal and with an empty key, then runs every rule
    ''' at once so that broken rules, such as a missing required field, show before any input.
    ''' </summary>
    Public Shared Function BlankCATEGORY() As CATEGORY
        Dim the_BO As CATEGORY = New CATEGORY()
        the_BO.ValidationRules.CheckRules()
        Return the_BO
    End Function

    Public Shared Function NewCATEGORY(ByVal pCategory As String) As CATEGORY

        ' A duplicate key is reported as a SecurityException with the NOACCESS text. KeyDuplicated
        ' checks the database directly, not the cache.
        If KeyDuplicated(pCategory) Then Throw New System.Security.SecurityException( _
            String.Format(Helper.SatResourceProxy.ResStr("NOACCESS"), Helper.SatResourceProxy.ResStr("CATEGORY")))
        ' Keys in the SysCats list may be created only by users who hold the permission named by
        ' the full CATEGORY type name plus ".SystemCategory".
        If SysCats.GetMyCons().Contains(pCategory) _
        AndAlso Not UsrMan.Permission.isPermited(String.Format("{0}.{1}", GetType(CATEGORY).ToString, "SystemCategory")) Then
            Throw New System.Security.SecurityException( _
                String.Format(Helper.SatResourceProxy.ResStr("NOACCESS"), pCategory))
        End If

        ' DataPortal_Create is RunLocal, so creation happens on the client and then checks rules
        ' on the new key.
        Return DataPortal.Create(Of CATEGORY)(New Criteria(pCategory))
    End Function

    ''' <summary>
    ''' Trims the ID before creating. NewCATEGORY itself does not trim, so "  X" passed to it
    ''' directly would be looked up and stored with its spaces.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As CATEGORY
        Dim the_ID = ID.Trim()
        Return NewCATEGORY(the_ID)
    End Function

    ''' <summary>
    ''' If no row matches, Fetch leaves all fields at their defaults, so the returned object has an
    ''' empty key instead of throwing.
    ''' </summary>
    Public Shared Function GetCATEGORY(ByVal pCategory As String) As CATEGORY
        Return DataPortal.Fetch(Of CATEGORY)(New Criteria(pCategory))
    End Function

    ''' <summary>
    ''' Trims the ID so padded keys from lists still find the row; a Nothing ID throws here.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As CATEGORY
        Dim the_ID = ID.Trim()
        Return GetCATEGORY(the_ID)
    End Function

    ''' <summary>
    ''' Deletes by exact key without trimming and without a permission check.
    ''' </summary>
    Public Shared Sub DeleteCATEGORY(ByVal pCategory As String)
        DataPortal.Delete(New Criteria(pCategory))
    End Sub

    ''' <summary>
    ''' Throws a ValidationException if the object is unchanged or invalid, instead of the base
    ''' behavior, so callers always get the localized messages.
    ''' </summary>
    Public Overloads Overrides Function Save() As CATEGORY
        If Not IsDirty Then
            Throw New Validation.ValidationException(Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        If Not IsSavable Then
            Throw New ValidationException(String.Format( _
                Helper.SatResourceProxy.ResStr("INVALID"), Helper.SatResourceProxy.ResStr("CATEGORY")))
        End If
        ' Commits any open edit level before saving, so values bound through IEditableObject are
        ' included.
        ApplyEdit()
        ' Cleared on the client before the portal call; server-side calls clear it again in
        ' DataPortal_OnDataPortalInvokeComplete.
        CATEGORYInfoList.InvalidateCache()
        ' CSLA returns a new instance from Save, so callers must use the return value.
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies every field into a new unsaved object under a new trimmed key. MarkNew makes the next
    ''' Save go through DataPortal_Insert, and ApplyEdit commits the edit so the copy starts with no
    ''' open edit level.
    ''' </summary>
    Public Function CloneCATEGORY(ByVal ID As String) As CATEGORY
        Dim the_Object As CATEGORY = Clone()
        Dim the_id = ID.Trim()
        the_Object._lookupCategory = the_id
        the_Object.MarkNew()
        the_Object.ApplyEdit()
        Return the_Object
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries the key through the DataPortal; it is serializable because it may cross to a server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _lookupCategory As String = String.Empty
        Public Sub New(ByVal pLookupCategory As String)
            _lookupCategory = pLookupCategory
        End Sub
    End Class

    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        'load default values...
        _lookupCategory = criteria._lookupCategory
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Reads the matching rows. If more than one matches, the last one wins. The key comes from
    ''' KEY_FIELDS and every other field from the right-trimmed PSM_DATA.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Dim the_Iqueryable As IQueryable(Of velvatix_RFMSC)
        Using PBSPBO As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            the_Iqueryable = (From _CATEGORY In PBSPBO.DataContext.velvatix_RFMSCs _
            Where _CATEGORY.VELVATIX_DB = _DTB AndAlso _CATEGORY.VELVATIX_TB = VELVATIX_TB AndAlso _
            _CATEGORY.KEY_FIELDS = criteria._lookupCategory)

            Dim the_PSMData As String
            For Each _CATEGORY In the_Iqueryable
                the_PSMData = _CATEGORY.PSM_DATA.TrimEnd()
                _lookupCategory = ClassSchema(Of CATEGORY).GetSubData("_lookupCategory", _CATEGORY.KEY_FIELDS).Trim
                _lookupType = ClassSchema(Of CATEGORY).GetSubData("_lookupType", the_PSMData).Trim
                ' Description keeps its leading spaces (TrimEnd only), while the other fields are
                ' fully trimmed.
                _descriptn = ClassSchema(Of CATEGORY).GetSubData("_descriptn", the_PSMData).TrimEnd()
                _header = ClassSchema(Of CATEGORY).GetSubData("_header", the_PSMData).Trim
                _linkTo = ClassSchema(Of CATEGORY).GetSubData("_linkTo", the_PSMData).Trim
                ' CByte expects a numeric substring here; the field is never null because empty
                ' lengths are saved as "0".
                _len = CByte(ClassSchema(Of CATEGORY).GetSubData("_len", the_PSMData).Trim)
                _nonValidated = ClassSchema(Of CATEGORY).GetSubData("_nonValidated", the_PSMData).Trim
                _infoQdId = ClassSchema(Of CATEGORY).GetSubData("_infoQdId", the_PSMData).Trim
                _infoDescriptn = ClassSchema(Of CATEGORY).GetSubData("_infoDescriptn", the_PSMData).Trim
                _infoDescriptn1 = ClassSchema(Of CATEGORY).GetSubData("_infoDescriptn1", the_PSMData).Trim
                _infoLookupAlt = ClassSchema(Of CATEGORY).GetSubData("_infoLookupAlt", the_PSMData).Trim
                _infoStatus = ClassSchema(Of CATEGORY).GetSubData("_infoStatus", the_PSMData).Trim
                _infoCode = ClassSchema(Of CATEGORY).GetSubData("_infoCode", the_PSMData).Trim
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Builds the key and data strings by placing each field at its schema position through the
    ''' ByRef target string, then makes one database call with the header and today's date in the
    ''' ToSunDate form as separate arguments.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using PBSPBO As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim velvatix_key As String = String.Empty
            ClassSchema(Of CATEGORY).SetSubData("_lookupCategory", _lookupCategory.Trim, velvatix_key)
            Dim velvatix_data As String = String.Empty

            ClassSchema(Of CATEGORY).SetSubData("_lookupType", _lookupType, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_descriptn", _descriptn, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_header", _header, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_linkTo", _linkTo, velvatix_data)
            ' Writes 0 as "0", which Fetch converts back to 0 and Len shows as "".
            ClassSchema(Of CATEGORY).SetSubData("_len", CStr(_len), velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_nonValidated", _nonValidated, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_infoQdId", _infoQdId, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_infoCode", _infoCode, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_infoDescriptn", _infoDescriptn, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_infoDescriptn1", _infoDescriptn1, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_infoLookupAlt", _infoLookupAlt, velvatix_data)
            ClassSchema(Of CATEGORY).SetSubData("_infoStatus", _infoStatus, velvatix_data)
            PBSPBO.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, VELVATIX_TB, velvatix_key, _header, Today.ToSunDate, velvatix_data)
        End Using
    End Sub

    ''' <summary>
    ''' Update reuses the insert path, so the same stored-procedure call serves both insert and
    ''' update.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes by the current key, so a key changed by CloneCATEGORY deletes the clone's row and
    ''' not the source's.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lookupCategory))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Dim the_Iqueryable As IQueryable(Of velvatix_RFMSC)
        Using PBSPBO As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext

            the_Iqueryable = (From _CATEGORY In PBSPBO.DataContext.velvatix_RFMSCs _
            Where _CATEGORY.VELVATIX_DB = _DTB AndAlso _CATEGORY.VELVATIX_TB = VELVATIX_TB AndAlso _
            _CATEGORY.KEY_FIELDS = criteria._lookupCategory)

            ' Removes every row that matches business entity, tag and key, then commits them
            ' together with SubmitChanges.
            PBSPBO.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(the_Iqueryable)
            PBSPBO.DataContext.SubmitChanges()

        End Using
    End Sub

    ''' <summary>
    ''' Runs after every portal call; only the server clears the cache here, because the client side
    ''' already did so in Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' refresh referencing object caches
        ' because this object is cached

        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            CATEGORYInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from the cached CATEGORYInfoList, so it can lag behind the database until the cache
    ''' is cleared. The matching info object returned by ContainsCode is thrown away.
    ''' </summary>
    Public Shared Function Exists(ByVal pLookupCategory As String) As Boolean
        Dim code As String = pLookupCategory
        Dim caty As CATEGORYInfo = Nothing
        Return CATEGORYInfoList.ContainsCode(code, caty)
    End Function

    ' Check for existing category only by ID because this is key field.
    Public Shared Function KeyDuplicated(ByVal pLookupCategory As String) As Boolean
        ' Runs ExistsCommand through the DataPortal, so the check queries the database wherever
        ' the portal runs.
        Dim command As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pLookupCategory))
        Return command.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase
        Public _DTB As String = String.Empty
        Public _lookupCategory As String = String.Empty
        Private mExists As Boolean

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        ''' <summary>
        ''' Captures the business-entity code on the caller's side; because the command is
        ''' serialized, the server query uses the caller's code.
        ''' </summary>
        Public Sub New(ByVal pLookupCategory As String)
            _DTB = velvatixContext.CurrentBECode()
            _lookupCategory = pLookupCategory
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Dim the_Iqueryable As IQueryable(Of velvatix_RFMSC)
            Using PBSPBO As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                the_Iqueryable = (From _row In PBSPBO.DataContext.velvatix_RFMSCs _
                Where _row.VELVATIX_DB = _DTB AndAlso _row.VELVATIX_TB = CATEGORY.VELVATIX_TB AndAlso _
                _row.KEY_FIELDS = _lookupCategory)
                ' True when at least one row shares the business entity, the "CAT" tag and the
                ' exact key.
                mExists = the_Iqueryable.Count > 0
            End Using
        End Sub

    End Class

#End Region

#Region " Implementation methods for generic usage"
    ''' <summary>
    ''' Generic access used through IGenPartObject; it goes through GetBO and therefore trims the
    ''' ID.
    ''' </summary>
    Public Function getBOObject(ByVal id As String) As Object Implements IGenPartObject.getBO
        Return GetBO(id)
    End Function
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(CATEGORY).ToString
    End Function
    Public Function myName() As String Implements IGenPartObject.myName
        ' Short name: the full type name passed through the Leaf extension.
        Return GetType(CATEGORY).ToString.Leaf
    End Function
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return CATEGORYInfoList.GetCATEGORYInfoList()
    End Function

    ''' <summary>
    ''' Event handlers are not carried across serialization, so this re-attaches the InfoQdID
    ''' listener on copies made by Clone or by a DataPortal round trip.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        AddHandler PropertyChanged, AddressOf CATEGORY_PropertyChanged
    End Sub

    ''' <summary>
    ''' Choosing a different list clears the column fields that belonged to the old list. Example:
    ''' if InfoQdID is set to a new list, InfoCode becomes empty, QueryVsCode then breaks, and the
    ''' object stays unsavable until a code column is chosen. The other cleared fields raise
    ''' PropertyChanged too, but with names that this handler ignores.
    ''' </summary>
    Private Sub CATEGORY_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
        If e.PropertyName = "InfoQdID" Then
            InfoCode = String.Empty
            InfoDescriptn = String.Empty
            InfoDescriptn1 = String.Empty
            InfoLookupAlt = String.Empty
            InfoStatus = String.Empty
        End If
    End Sub

#End Region

End Class
