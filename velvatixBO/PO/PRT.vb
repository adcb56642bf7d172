' Represents one PRT record stored as a row of velvatix_RFMSC, where rows are selected by the
' database code held in _DTB, the table code STR_PUR and the key in KEY_FIELDS. Most fields travel
' packed in a single PSM_DATA string. DataPortal_Fetch unpacks each field by name through the
' class schema's GetSubData, and DataPortal_Insert, which DataPortal_Update also uses, packs them
' back with SetSubData before one stored procedure call. Instances come only from the shared
' factories, which route through the CSLA data portal to the private DataPortal_ methods.
' Validation rules are built from the same class schema, and both saves and server-side portal
' calls invalidate the cached PRTInfoList.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Data.Common
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess

Namespace PO
''' <summary> 
''' PRT Business object (code generated) 
''' </summary>
''' <remarks>
''' references:Helper
''' </remarks> 
<Serializable()> Public Class PRT
    Inherits BusinessBase(Of PRT)
    Implements IGenPartObject
    Implements IComparable

#Region " Attributes and properties "
    ''' <summary>
    ''' Table code that, together with _DTB, limits every fetch, insert, delete and duplicate check
    ''' in this class to this object's rows in velvatix_RFMSC.
    ''' </summary>
    Public Const STR_PUR As String = "PUR"

    ''' <summary>
    ''' Set once in the private constructor from velvatixContext.CurrentBECode. Fetch and Insert
    ''' filter and write with it, so an object keeps the database code that was current when it was
    ''' constructed, even if the context changes later. DataPortal_Delete reads the context instead.
    ''' </summary>
    Private _DTB As String = String.Empty  ' Database Code
    ' Variable length list of values
    Private _prType As String = String.Empty

    ''' <summary>
    ''' Marks PrType as the primary key, and not an identity column, for data-binding designers. It
    ''' has no setter: the key is written directly to the field only in DataPortal_Create,
    ''' DataPortal_Fetch and ClonePRT.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public Overloads ReadOnly Property PrType() As String
        Get
            Return _prType
        End Get
    End Property

    Private _descriptn As String = String.Empty
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            ' Every setter in this class follows the same steps. CanWriteProperty(True) checks
            ' write authorization for the calling property. Nothing is stored as an empty string,
            ' so fields are never null. PropertyHasChanged, which marks the object dirty and
            ' re-runs that property's rules, is called only when the value really differs. For
            ' example, assigning "A" twice marks the object dirty once, and assigning Nothing to
            ' an empty Descriptn changes nothing.
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _docTemplate As String = String.Empty
    Public Property DocTemplate() As String
        Get
            Return _docTemplate
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docTemplate.Equals(Value) Then
                _docTemplate = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' PrVal0 to PrVal9 and the VCriteria properties below hold plain strings with no logic of
    ''' their own here; where each one sits inside PSM_DATA is decided by the class schema used in
    ''' Fetch and Insert.
    ''' </summary>
    Private _prVal0 As String = String.Empty
    Public Property PrVal0() As String
        Get
            Return _prVal0
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal0.Equals(Value) Then
                _prVal0 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal1 As String = String.Empty
    Public Property PrVal1() As String
        Get
            Return _prVal1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal1.Equals(Value) Then
                _prVal1 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal2 As String = String.Empty
    Public Property PrVal2() As String
        Get
            Return _prVal2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal2.Equals(Value) Then
                _prVal2 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal3 As String = String.Empty
    Public Property PrVal3() As String
        Get
            Return _prVal3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal3.Equals(Value) Then
                _prVal3 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal4 As String = String.Empty
    Public Property PrVal4() As String
        Get
            Return _prVal4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal4.Equals(Value) Then
                _prVal4 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal5 As String = String.Empty
    Public Property PrVal5() As String
        Get
            Return _prVal5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal5.Equals(Value) Then
                _prVal5 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal6 As String = String.Empty
    Public Property PrVal6() As String
        Get
            Return _prVal6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal6.Equals(Value) Then
                _prVal6 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal7 As String = String.Empty
    Public Property PrVal7() As String
        Get
            Return _prVal7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal7.Equals(Value) Then
                _prVal7 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal8 As String = String.Empty
    Public Property PrVal8() As String
        Get
            Return _prVal8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal8.Equals(Value) Then
                _prVal8 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _prVal9 As String = String.Empty
    Public Property PrVal9() As String
        Get
            Return _prVal9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prVal9.Equals(Value) Then
                _prVal9 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    '  Fixed length list of values
    Private _vCriteria1 As String = String.Empty
    Public Property VCriteria1() As String
        Get
            Return _vCriteria1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _vCriteria1.Equals(Value) Then
                _vCriteria1 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _vCriteria2 As String = String.Empty
    Public Property VCriteria2() As String
        Get
            Return _vCriteria2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _vCriteria2.Equals(Value) Then
                _vCriteria2 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _vCriteria3 As String = String.Empty
    Public Property VCriteria3() As String
        Get
            Return _vCriteria3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _vCriteria3.Equals(Value) Then
                _vCriteria3 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _vCriteria4 As String = String.Empty
    Public Property VCriteria4() As String
        Get
            Return _vCriteria4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _vCriteria4.Equals(Value) Then
                _vCriteria4 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _vCriteria5 As String = String.Empty
    Public Property VCriteria5() As String
        Get
            Return _vCriteria5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _vCriteria5.Equals(Value) Then
                _vCriteria5 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ' Other data
    Private _prSequence As String = String.Empty
    ''' <summary>
    ''' PrSequence and RfqSequence are packed into PSM_DATA like the fields above.
    ''' </summary>
    Public Property PrSequence() As String
        Get
            Return _prSequence
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _prSequence.Equals(Value) Then
                _prSequence = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _rfqSequence As String = String.Empty
    Public Property RfqSequence() As String
        Get
            Return _rfqSequence
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _rfqSequence.Equals(Value) Then
                _rfqSequence = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other fields, _dag is not packed into PSM_DATA: Fetch reads it from the LOOKUP
    ''' column and Insert passes it to the stored procedure as its own argument.
    ''' </summary>
    Private _dag As String = String.Empty
    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _dag.Equals(Value) Then
                _dag = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    '  End Fixed length list of values
#End Region

#Region " Base Overrides "
    ''' <summary>
    ''' The key is returned untrimmed, so the CSLA base class treats "A" and "A " as different
    ''' identities, while CompareTo treats them as equal.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _prType
    End Function
    ''' <summary>
    ''' Compares keys after trimming both sides, so ordering ignores leading and trailing spaces.
    ''' IDObject may be a key string or anything whose ToString gives one, and Nothing raises a
    ''' NullReferenceException. The VB &lt; and &gt; operators on strings follow the file's Option
    ''' Compare setting. For example, with _prType "B " and IDObject "A", "B" &gt; "A" gives 1.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim IDStr As String = IDObject.ToString
        Dim IDStr2 As String = IDStr.Trim
        If (_prType.Trim < IDStr2) Then
            Return -1
        Else
            If (_prType.Trim > IDStr2) Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function
#End Region

#Region "Validation Rules"
    ''' <summary>
    ''' Empty hook, called first from AddBusinessRules, for rules that apply whatever the schema
    ''' says.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' Add business rules common for all specifications 
    End Sub

    ''' <summary>
    ''' Builds rules from the class schema's field list instead of coding them per property. The
    ''' third AddRule argument is the priority, and CSLA runs lower priorities first. For one field,
    ''' the required check (0) therefore runs before the regex check (1), which runs before the
    ''' lookup check (2).
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        'Add custom rules cusing class Schema (RulesUtils)

        AddSharedCommonRules()

        Dim vCustomProperty As BusinessRules.ClassField
        For Each vCustomProperty In BusinessRules.ClassSchema(Of PRT)._fieldList
            If vCustomProperty.Required Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, vCustomProperty.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(vCustomProperty.RegexPattern) Then
                ValidationRules.AddRule( _
                    AddressOf Csla.Validation.CommonRules.RegExMatch, _
                    New Csla.Validation.CommonRules.RegExRuleArgs(vCustomProperty.FieldName, vCustomProperty.RegexPattern), 1)
            End If
            ' The lookup rule is added only when the field name appears in CATMAPInfoList, but the
            ' rule itself checks the property value with LKUInfoList.ContainsLiveCode.
            If CATMAPInfoList.ContainsCode(vCustomProperty.FieldName) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, vCustomProperty.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so that instances come only from the shared factories or from CSLA's data portal,
    ''' which can call non-public constructors. Because _DTB is read here, each new or fetched
    ''' object is bound to the database code current at construction.
    ''' </summary>
    Private Sub New()
        ' require use of factory method
        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Returns an unkeyed object without going through the data portal, so DataPortal_Create does
    ''' not run and no rules are checked.
    ''' </summary>
    Public Shared Function BlankPRT() As PRT
        Return New PRT()
    End Function

    ''' <summary>
    ''' Checks the database directly through KeyDuplicated rather than the cached list. An existing
    ''' key is refused with a SecurityException whose text comes from the NOACCESS and PRT
    ''' resources. Only then does DataPortal.Create run DataPortal_Create with the key. The key is
    ''' used exactly as given; NewBO is the entry point that trims it.
    ''' </summary>
    Public Shared Function NewPRT(ByVal pPrType As String) As PRT
        If KeyDuplicated(pPrType) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PRT")))
        End If
        Return DataPortal.Create(Of PRT)(New Criteria(pPrType))
    End Function

    ''' <summary>
    ''' Trims the ID before delegating, so " X " and "X" produce the same key; a Nothing ID raises a
    ''' NullReferenceException here.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As PRT
        Return NewPRT(ID.Trim)
    End Function

    ''' <summary>
    ''' The key is not trimmed here. When no row matches, DataPortal_Fetch leaves every field at its
    ''' empty default, so the caller receives an object with an empty PrType rather than an error.
    ''' </summary>
    Public Shared Function GetPRT(ByVal pPrType As String) As PRT
        Return DataPortal.Fetch(Of PRT)(New Criteria(pPrType))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As PRT
        Return GetPRT(ID.Trim)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object; DataPortal_Delete takes the database code from
    ''' the current context.
    ''' </summary>
    Public Shared Sub DeletePRT(ByVal pPrType As String)
        DataPortal.Delete(New Criteria(pPrType))
    End Sub

    ''' <summary>
    ''' The order matters. The dirty and savable checks throw ValidationException before anything is
    ''' committed. ApplyEdit then commits any open edit levels, so the base Save does not refuse an
    ''' object still being edited. The cache is cleared before the database write. As with any CSLA
    ''' Save, the caller must keep the returned object, not the original.
    ''' </summary>
    Public Overrides Function Save() As PRT
        If Not IsDirty Then
            ' Need to raise an exception or return without saving
            Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        If Not IsSavable Then
            ' Need to raise an exception or return without saving
            Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PRT")))
        End If
        ApplyEdit()

        ' Invalidate cache lists at save time to keep list synced with database
        PRTInfoList.InvalidateCache()

        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies the object through the CSLA Clone, replaces the key with the trimmed ID and marks the
    ''' copy new, so a later Save takes the insert path. Rules are checked on the copy and its edits
    ''' applied, so it can be saved straight away if valid.
    ''' </summary>
    Public Function ClonePRT(ByVal ID As String) As PRT
        Dim vNewObject As PRT = MyBase.Clone
        vNewObject._prType = ID.Trim  ' Assign new primary key
        vNewObject.MarkNew()  ' force new object state
        vNewObject.ValidationRules.CheckRules()
        vNewObject.ApplyEdit()
        Return vNewObject
    End Function

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Carries the key to the data portal methods; it is Serializable because the data portal may
    ''' send it to a server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _prType As String = String.Empty
        Public Sub New(ByVal pPrType As String)
            _prType = pPrType
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal makes CSLA run this on the client without a server round trip; creating only sets
    ''' the key and checks the rules.
    ''' </summary>
    <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _prType = criteria._prType
        ValidationRules.CheckRules()
    End Sub


    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' create blank object and initialize from  data 
        Dim crl As Criteria = criteria
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

            ' Matches rows on database code, table code and the key exactly as passed in the
            ' criteria.
            Dim q = From _PRT In ctx.DataContext.velvatix_RFMSCs _
                    Where _PRT.VELVATIX_DB = _DTB AndAlso _PRT.VELVATIX_TB = STR_PUR AndAlso _PRT.KEY_FIELDS = crl._prType

            ' If several rows match, the last one's values remain; if none match, the fields keep
            ' their empty defaults.
            For Each objRFMS As velvatix_RFMSC In q
                ' Trailing spaces are removed once from the whole packed string, before each field
                ' is extracted from it and right-trimmed again.
                Dim vPSM_DATA As String = objRFMS.PSM_DATA.TrimEnd
                With Me
                    ' The key is re-read from KEY_FIELDS through the schema rather than copied
                    ' from the criteria, so it reflects the stored form.
                    ._prType = BusinessRules.ClassSchema(Of PRT).GetSubData("_prType", objRFMS.KEY_FIELDS).TrimEnd
                    ._descriptn = BusinessRules.ClassSchema(Of PRT).GetSubData("_descriptn", vPSM_DATA).TrimEnd
                    ._docTemplate = BusinessRules.ClassSchema(Of PRT).GetSubData("_docTemplate", vPSM_DATA).TrimEnd
                    ._prVal0 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal0", vPSM_DATA).TrimEnd
                    ._prVal1 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal1", vPSM_DATA).TrimEnd
                    ._prVal2 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal2", vPSM_DATA).TrimEnd
                    ._prVal3 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal3", vPSM_DATA).TrimEnd
                    ._prVal4 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal4", vPSM_DATA).TrimEnd
                    ._prVal5 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal5", vPSM_DATA).TrimEnd
                    ._prVal6 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal6", vPSM_DATA).TrimEnd
                    ._prVal7 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal7", vPSM_DATA).TrimEnd
                    ._prVal8 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal8", vPSM_DATA).TrimEnd
                    ._prVal9 = BusinessRules.ClassSchema(Of PRT).GetSubData("_prVal9", vPSM_DATA).TrimEnd
                    ._vCriteria1 = BusinessRules.ClassSchema(Of PRT).GetSubData("_vCriteria1", vPSM_DATA).TrimEnd
                    ._vCriteria2 = BusinessRules.ClassSchema(Of PRT).GetSubData("_vCriteria2", vPSM_DATA).TrimEnd
                    ._vCriteria3 = BusinessRules.ClassSchema(Of PRT).GetSubData("_vCriteria3", vPSM_DATA).TrimEnd
                    ._vCriteria4 = BusinessRules.ClassSchema(Of PRT).GetSubData("_vCriteria4", vPSM_DATA).TrimEnd
                    ._vCriteria5 = BusinessRules.ClassSchema(Of PRT).GetSubData("_vCriteria5", vPSM_DATA).TrimEnd
                    ._prSequence = BusinessRules.ClassSchema(Of PRT).GetSubData("_prSequence", vPSM_DATA).TrimEnd
                    ._rfqSequence = BusinessRules.ClassSchema(Of PRT).GetSubData("_rfqSequence", vPSM_DATA).TrimEnd
                    ._dag = BusinessRules.ClassSchema(Of PRT).GetSubData("_dag", objRFMS.LOOKUP).TrimEnd
                End With
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        ' Save to database here if Self Save option is chosen.

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Starts empty and is passed to each SetSubData call, which places one field by its
            ' schema name; this mirrors the GetSubData calls in DataPortal_Fetch. _prType and _dag
            ' are left out because they go to the procedure as separate arguments.
            Dim vPSM_DATA As String = String.Empty
            BusinessRules.ClassSchema(Of PRT).SetSubData("_descriptn", _descriptn, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_docTemplate", _docTemplate, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal0", _prVal0, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal1", _prVal1, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal2", _prVal2, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal3", _prVal3, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal4", _prVal4, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal5", _prVal5, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal6", _prVal6, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal7", _prVal7, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal8", _prVal8, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prVal9", _prVal9, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_vCriteria1", _vCriteria1, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_vCriteria2", _vCriteria2, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_vCriteria3", _vCriteria3, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_vCriteria4", _vCriteria4, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_vCriteria5", _vCriteria5, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_prSequence", _prSequence, vPSM_DATA)
            BusinessRules.ClassSchema(Of PRT).SetSubData("_rfqSequence", _rfqSequence, vPSM_DATA)

            ' The same stored procedure serves new and existing objects, because DataPortal_Update
            ' calls this method. The argument after _dag is today's date converted with ToSunDate.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate( _
                        _DTB, _
                        STR_PUR, _
                        _prType, _
                        _dag, _
                        Today.ToSunDate, _
                        vPSM_DATA)
        End Using
    End Sub

    ''' <summary>
    ''' Updates share the insert path, so any change to DataPortal_Insert affects both.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Rebuilds criteria from the current key and reuses the criteria-based delete.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_prType))
    End Sub

    ''' <summary>
    ''' Unlike Fetch and Insert, this works with ADO.NET directly. It takes the database code from
    ''' velvatixContext at call time rather than from _DTB. Both values are sent as parameters, with
    ''' Nothing replaced by an empty string.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        ' Delete from database here
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.Text
                cm.CommandText = <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB = @VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS </SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@VELVATIX_DB", If(velvatixContext.CurrentBECode, String.Empty))
                cm.Parameters.AddWithValue("@VELVATIX_TB", STR_PUR)
                cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._prType, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs after every data portal call. The cache is cleared only when running on the server,
    ''' which complements the client-side clear in Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete( _
      ByVal e As Csla.DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = _
        Csla.ApplicationContext.ExecutionLocations.Server Then
            ' Invalidate cache lists
            PRTInfoList.InvalidateCache()
        End If
    End Sub


    ''' <summary>
    ''' Answers from the cached PRTInfoList, so it can differ from KeyDuplicated, which queries the
    ''' table.
    ''' </summary>
    Public Shared Function Exists(ByVal pPrType As String) As Boolean
        Return (PRTInfoList.ContainsCode(pPrType))
    End Function


    Public Shared Function KeyDuplicated(ByVal pPrType As String) As Boolean
        ' Embeds the values in the query text. Single quotes in the key are doubled so that a
        ' quote stays inside the SQL literal, and a Nothing key becomes an empty string. For
        ' example, key O'K is written as 'O''K'. Any count above zero returns True.
        Dim vSQL As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= velvatixContext.CurrentBECode %>' AND VELVATIX_TB = '<%= STR_PUR %>' AND KEY_FIELDS='<%= If(pPrType, String.Empty).Replace("'", "''") %>' </SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(vSQL) > 0
    End Function


#End Region

#Region " IGenPart implementation "

    ''' <summary>
    ''' Lets generic code clone through the interface; the result is a PRT typed as Object.
    ''' </summary>
    Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return ClonePRT(newId)
    End Function

    ''' <summary>
    ''' Public helper behind the interface's GetBO; it goes through GetBO, so the id is trimmed.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return PRT.GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function


    ''' <summary>
    ''' Adds no commands of its own beyond the shared standard set.
    ''' </summary>
    Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return Action.StandardReferenceCommands
    End Function

    Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(PRT).ToString
    End Function

    ''' <summary>
    ''' Uses the same type string as myFullName, passed through Leaf.
    ''' </summary>
    Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(PRT).ToString.Leaf
    End Function

    ''' <summary>
    ''' Supplies the cached list that Save and the data portal invalidate.
    ''' </summary>
    Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return PRTInfoList.GetPRTInfoList
    End Function

#End Region


End Class


End Namespace
