' Defines an editable CSLA business object for one record of the shared reference table, with
' about thirty text fields including twenty positional values P1 to P20. Factory methods reach the
' database only through the data portal. Fetch unpacks each field from the row's data string with
' ClassSchema.GetSubData, and insert rebuilds that string with SetSubData. The constructor reads
' the business-entity code from context, and every query and write is filtered by it. Saving
' clears the MCDInfoList cache, ExistsCommand stops NewMCD from reusing a key, and the
' IGenPartObject members let generic screens list, fetch and clone these objects.
Imports Csla
Imports System.Security.Permissions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports System.ComponentModel
Imports Csla.Validation

Namespace Mail

''' <summary>
''' Stored as one row of the shared reference table, keyed by VELVATIX_DB = _DTB, VELVATIX_TB =
''' "MCD" and KEY_FIELDS = code; every field except the data access group is packed into that row's
''' single data string.
''' </summary>
<Serializable()> _
Public Class MCD
    Inherits BusinessBase(Of MCD)
    Implements IComparable, velvatix.Helper.IGenPartObject

#Region " Business Methods "

    ''' <summary>
    ''' Business-entity code taken from context when the object is built; fetch, insert and delete
    ''' all filter on or write this value, so an object only ever touches rows of the entity that
    ''' was current at construction.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty
    ''' <summary>
    ''' Table name written to VELVATIX_TB and matched in every query; it is also the resource key
    ''' for the object's display name in the NOACCESS and INVALID messages.
    ''' </summary>
    Const tt = "MCD"
    Private _code As String = String.Empty
    ''' <summary>
    ''' Key of the record; the setter is absent, so _code changes only in DataPortal_Create,
    ''' DataPortal_Fetch and CloneMCD.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property

    Private _descriptn As String = String.Empty
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' With True as the second argument, CanWriteProperty throws instead of returning False
            ' when the current user may not write this property, so the assignment never happens.
            CanWriteProperty("Descriptn", True)
            ' Nothing becomes an empty string, so Equals below cannot fail and the packed data
            ' string never holds a null field.
            If value Is Nothing Then value = String.Empty
            ' PropertyHasChanged (mark dirty, rerun the field's rules, raise change notification)
            ' fires only on a real change; reassigning the same text leaves the object clean.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Private _qdId As String = String.Empty
    Public Property QdId() As String
        Get
            Return _qdId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("QdId", True)
            If value Is Nothing Then value = String.Empty
            If Not _qdId.Equals(value) Then
                _qdId = value
                PropertyHasChanged("QdId")
            End If
        End Set
    End Property

    Private _dataRange As String = String.Empty
    Public Property DataRange() As String
        Get
            Return _dataRange
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DataRange", True)
            If value Is Nothing Then value = String.Empty
            If Not _dataRange.Equals(value) Then
                _dataRange = value
                PropertyHasChanged("DataRange")
            End If
        End Set
    End Property

    Private _template As String = String.Empty
    Public Property Template() As String
        Get
            Return _template
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Template", True)
            If value Is Nothing Then value = String.Empty
            If Not _template.Equals(value) Then
                _template = value
                PropertyHasChanged("Template")
            End If
        End Set
    End Property

    Private _target As String = String.Empty
    Public Property Target() As String
        Get
            Return _target
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Target", True)
            If value Is Nothing Then value = String.Empty
            If Not _target.Equals(value) Then
                _target = value
                PropertyHasChanged("Target")
            End If
        End Set
    End Property

    Private _dag As String = String.Empty
    ''' <summary>
    ''' Unlike the other fields this one is not packed into the data string; it is read from and
    ''' written to the row's separate LOOKUP column.
    ''' </summary>
    Public Property DataAccessGroup() As String
        Get
            Return _dag
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DataAccessGroup", True)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("DataAccessGroup")
            End If
        End Set
    End Property

    Private _noApproval As String = String.Empty
    ''' <summary>
    ''' Stored as text so it can be packed like the other fields: "Y" means True and anything else
    ''' means False, compared case-insensitively, so a stored "y" also reads as True.
    ''' </summary>
    Public Property NoApproval() As Boolean
        Get
            Return _noApproval.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' The comparison uses the Boolean view, not the raw text: with _noApproval = "y",
            ' setting True finds NoApproval already True and writes nothing, so the lowercase
            ' value stays until the flag is set False.
            If Not Me.NoApproval.Equals(value) Then
                _noApproval = If(value, "Y", String.Empty)
                PropertyHasChanged("NoApproval")
            End If
        End Set
    End Property

    Private _suspend As String = String.Empty
    Public Property Suspend() As String
        Get
            Return _suspend
        End Get
        Set(ByVal value As String)
            ' Unlike most setters here, this one makes no CanWriteProperty call before the value
            ' is stored.
            If value Is Nothing Then value = String.Empty
            If Not _suspend.Equals(value) Then
                _suspend = value
                PropertyHasChanged("Suspend")
            End If
        End Set
    End Property

    Private _keyCols As String = String.Empty
    Public Property KeyCols() As String
        Get
            Return _keyCols
        End Get
        Set(ByVal value As String)
            CanWriteProperty("KeyCols", True)
            If value Is Nothing Then value = String.Empty
            If Not _keyCols.Equals(value) Then
                _keyCols = value
                PropertyHasChanged("KeyCols")
            End If
        End Set
    End Property

    Private _email As String = String.Empty
    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Email", True)
            If value Is Nothing Then value = String.Empty
            If Not _email.Equals(value) Then
                _email = value
                PropertyHasChanged("Email")
            End If
        End Set
    End Property

    Private _p1 As String = String.Empty
    Public Property P1() As String
        Get
            Return _p1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P1", True)
            ' The unchanged test compares the raw value, but the Leaf of it is stored; a value
            ' whose Leaf differs from itself therefore counts as a change on every assignment,
            ' even when the stored result is the same.
            If value Is Nothing Then value = String.Empty
            If Not _p1.Equals(value) Then
                ' Only the Leaf of the assigned text is kept, so reading P1 back can return less
                ' than was assigned; P2 to P20 behave the same way.
                _p1 = value.Leaf
                PropertyHasChanged("P1")
            End If
        End Set
    End Property

    Private _p2 As String = String.Empty
    Public Property P2() As String
        Get
            Return _p2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P2", True)
            If value Is Nothing Then value = String.Empty
            If Not _p2.Equals(value) Then
                _p2 = value.Leaf
                PropertyHasChanged("P2")
            End If
        End Set
    End Property

    Private _p3 As String = String.Empty
    Public Property P3() As String
        Get
            Return _p3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P3", True)
            If value Is Nothing Then value = String.Empty
            If Not _p3.Equals(value) Then
                _p3 = value.Leaf
                PropertyHasChanged("P3")
            End If
        End Set
    End Property

    Private _p4 As String = String.Empty
    Public Property P4() As String
        Get
            Return _p4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P4", True)
            If value Is Nothing Then value = String.Empty
            If Not _p4.Equals(value) Then
                _p4 = value.Leaf
                PropertyHasChanged("P4")
            End If
        End Set
    End Property

    Private _p5 As String = String.Empty
    Public Property P5() As String
        Get
            Return _p5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P5", True)
            If value Is Nothing Then value = String.Empty
            If Not _p5.Equals(value) Then
                _p5 = value.Leaf
                PropertyHasChanged("P5")
            End If
        End Set
    End Property

    Private _p6 As String = String.Empty
    Public Property P6() As String
        Get
            Return _p6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P6", True)
            If value Is Nothing Then value = String.Empty
            If Not _p6.Equals(value) Then
                _p6 = value.Leaf
                PropertyHasChanged("P6")
            End If
        End Set
    End Property

    Private _p7 As String = String.Empty
    Public Property P7() As String
        Get
            Return _p7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P7", True)
            If value Is Nothing Then value = String.Empty
            If Not _p7.Equals(value) Then
                _p7 = value.Leaf
                PropertyHasChanged("P7")
            End If
        End Set
    End Property

    Private _p8 As String = String.Empty
    Public Property P8() As String
        Get
            Return _p8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P8", True)
            If value Is Nothing Then value = String.Empty
            If Not _p8.Equals(value) Then
                _p8 = value.Leaf
                PropertyHasChanged("P8")
            End If
        End Set
    End Property

    Private _p9 As String = String.Empty
    Public Property P9() As String
        Get
            Return _p9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P9", True)
            If value Is Nothing Then value = String.Empty
            If Not _p9.Equals(value) Then
                _p9 = value.Leaf
                PropertyHasChanged("P9")
            End If
        End Set
    End Property

    Private _p10 As String = String.Empty
    Public Property P10() As String
        Get
            Return _p10
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P10", True)
            If value Is Nothing Then value = String.Empty
            If Not _p10.Equals(value) Then
                _p10 = value.Leaf
                PropertyHasChanged("P10")
            End If
        End Set
    End Property

    Private _p11 As String = String.Empty
    Public Property P11() As String
        Get
            Return _p11
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P11", True)
            If value Is Nothing Then value = String.Empty
            If Not _p11.Equals(value) Then
                _p11 = value.Leaf
                PropertyHasChanged("P11")
            End If
        End Set
    End Property

    Private _p12 As String = String.Empty
    Public Property P12() As String
        Get
            Return _p12
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P12", True)
            If value Is Nothing Then value = String.Empty
            If Not _p12.Equals(value) Then
                _p12 = value.Leaf
                PropertyHasChanged("P12")
            End If
        End Set
    End Property

    Private _p13 As String = String.Empty
    Public Property P13() As String
        Get
            Return _p13
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P13", True)
            If value Is Nothing Then value = String.Empty
            If Not _p13.Equals(value) Then
                _p13 = value.Leaf
                PropertyHasChanged("P13")
            End If
        End Set
    End Property

    Private _p14 As String = String.Empty
    Public Property P14() As String
        Get
            Return _p14
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P14", True)
            If value Is Nothing Then value = String.Empty
            If Not _p14.Equals(value) Then
                _p14 = value.Leaf
                PropertyHasChanged("P14")
            End If
        End Set
    End Property

    Private _p15 As String = String.Empty
    Public Property P15() As String
        Get
            Return _p15
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P15", True)
            If value Is Nothing Then value = String.Empty
            If Not _p15.Equals(value) Then
                _p15 = value.Leaf
                PropertyHasChanged("P15")
            End If
        End Set
    End Property

    Private _p16 As String = String.Empty
    Public Property P16() As String
        Get
            Return _p16
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P16", True)
            If value Is Nothing Then value = String.Empty
            If Not _p16.Equals(value) Then
                _p16 = value.Leaf
                PropertyHasChanged("P16")
            End If
        End Set
    End Property

    Private _p17 As String = String.Empty
    Public Property P17() As String
        Get
            Return _p17
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P17", True)
            If value Is Nothing Then value = String.Empty
            If Not _p17.Equals(value) Then
                _p17 = value.Leaf
                PropertyHasChanged("P17")
            End If
        End Set
    End Property

    Private _p18 As String = String.Empty
    Public Property P18() As String
        Get
            Return _p18
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P18", True)
            If value Is Nothing Then value = String.Empty
            If Not _p18.Equals(value) Then
                _p18 = value.Leaf
                PropertyHasChanged("P18")
            End If
        End Set
    End Property

    Private _p19 As String = String.Empty
    Public Property P19() As String
        Get
            Return _p19
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P19", True)
            If value Is Nothing Then value = String.Empty
            If Not _p19.Equals(value) Then
                _p19 = value.Leaf
                PropertyHasChanged("P19")
            End If
        End Set
    End Property

    Private _p20 As String = String.Empty
    Public Property P20() As String
        Get
            Return _p20
        End Get
        Set(ByVal value As String)
            CanWriteProperty("P20", True)
            If value Is Nothing Then value = String.Empty
            If Not _p20.Equals(value) Then
                _p20 = value.Leaf
                PropertyHasChanged("P20")
            End If
        End Set
    End Property

    Private _attachmentType As String = String.Empty
    Public Property AttachmentType() As String
        Get
            Return _attachmentType
        End Get
        Set(ByVal value As String)
            ' Like Suspend, this setter stores the value without calling CanWriteProperty.
            If value Is Nothing Then value = String.Empty
            If Not _attachmentType.Equals(value) Then
                _attachmentType = value
                PropertyHasChanged("AttachmentType")
            End If
        End Set
    End Property

    Private _outputFolder As String = String.Empty
    Public Property OutputFolder() As String
        Get
            Return _outputFolder
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OutputFolder", True)
            If value Is Nothing Then value = String.Empty
            If Not _outputFolder.Equals(value) Then
                _outputFolder = value
                PropertyHasChanged("OutputFolder")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the code as the object's identity value for CSLA.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _code
    End Function

    ''' <summary>
    ''' Orders by code, comparing the trimmed code with the trimmed ToString of the argument using
    ''' VB string operators, so the result follows the project's Option Compare setting; a Nothing
    ''' argument throws at ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer _
      Implements IComparable.CompareTo

        Dim Obj As String = IDObject.ToString
        Dim strValue As String = Obj.Trim

        ' Example: code "B01 " and argument " A05" become "B01" and "A05"; "B01" is greater, so
        ' the result is 1.
        If _code.Trim < strValue Then
            Return -1
        ElseIf _code.Trim > strValue Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Rules shared by every instance: the data access group must be one that
    ''' DAInfoList.ContainsDAG accepts, run at priority 1, after the priority 0 required checks.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf velvatix.UsrMan.DAInfoList.ContainsDAG, _
                                "DataAccessGroup", _
                                1)
    End Sub

    ''' <summary>
    ''' Builds most rules from the ClassSchema field metadata rather than fixed code: required
    ''' fields get StringRequired at priority 0, fields with a pattern get RegExMatch at priority 1,
    ''' and fields known to CATMAPInfoList get a live lookup-code check at priority 2.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        '  add common rules for this type of business object
        AddSharedCommonRules()

        ' add rules for each field's required and regex attributes
        For Each prop As BusinessRules.ClassField In ClassSchema(Of MCD)._fieldList
            If prop.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, prop.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(prop.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(prop.FieldName, prop.RegexPattern), 1)
            End If
            '   test if code is valid
            Dim emptyCATMAP As CATMAPInfo = Nothing
            If CATMAPInfoList.ContainsCode(prop, emptyCATMAP) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, prop.FieldName, 2)
            End If
        Next

        ' The base class adds its own rules after the field rules.
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region " Constructors "

    Private Sub New()
        '   IMPORTANT: do not put code to populate the default values in this method, put them in the 
        '   method Csla.DataPortal_Create(ByVal criteria As Criteria) - otherwise databinding will not
        '   show the default values
        '   this benavior is caused by the UI control binding to the default Add event for the collection

        ' get IoC info 
        _DTB = velvatixContext.CurrentBECode()
        _SITE = velvatixContext.MySite()

    End Sub
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Builds the object directly, so DataPortal_Create is skipped: the code stays empty and no
    ''' validation rules are checked until a property changes.
    ''' </summary>
    Public Shared Function BlankMCD() As MCD
        Return New MCD
    End Function

    ''' <summary>
    ''' Checks the database for an existing row with this code through ExistsCommand before
    ''' creating, and reports a taken code as a SecurityException with the NOACCESS message;
    ''' otherwise DataPortal_Create sets the code and runs the rules.
    ''' </summary>
    Public Shared Function NewMCD(ByVal pCode As String) As MCD

        ' Impose data access restrictions
        If KeyDuplicated(pCode) Then
            Throw New System.Security.SecurityException( _
                String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(tt)))
        End If

        Return DataPortal.Create(Of MCD)(New Criteria(pCode))
    End Function

    ''' <summary>
    ''' Trims the ID before creating, so " A1 " becomes "A1"; a Nothing ID throws at Trim.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As MCD
        '   used in Generic Parts Code
        '   code is not used for new user
        Dim t As String = ID.Trim
        Return NewMCD(t)
    End Function

    ''' <summary>
    ''' The code is used as given, without trimming. If no row matches, the fetch loop never runs,
    ''' and the caller gets an object with an empty code and default fields rather than Nothing.
    ''' </summary>
    Public Shared Function GetMCD(ByVal pCode As String) As MCD
        Return DataPortal.Fetch(Of MCD)(New Criteria(pCode))
    End Function

    ''' <summary>
    ''' Trims the ID and then fetches, so " A1 " looks up "A1".
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As MCD
        '   used in Generic Parts Code
        '   get corresponding object based on ID
        '   code for the ID is trimmed
        Dim t As String = ID.Trim
        Return GetMCD(t)
    End Function

    ''' <summary>
    ''' Deletes by code through the data portal without loading the object first.
    ''' </summary>
    Public Shared Sub DeleteMCD(ByVal pCode As String)
        DataPortal.Delete(New Criteria(pCode))
    End Sub
    ''' <summary>
    ''' Rejects a clean object with NOTDIRTY and an invalid one with INVALID. It then commits any
    ''' open edit level and clears the list cache before saving. Callers must use the returned
    ''' object, because CSLA's Save returns a new instance.
    ''' </summary>
    Public Overrides Function Save() As MCD

        If Not Me.IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))

        If Not Me.IsSavable Then Throw New ValidationException( _
            String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(tt)))

        ' ApplyEdit commits any pending BeginEdit level so that the object saved is the edited
        ' state, not a copy with an edit level still open.
        Me.ApplyEdit()
        MCDInfoList.InvalidateCache()

        Return MyBase.Save()

    End Function

    ''' <summary>
    ''' Copies this object, puts the trimmed new ID in as the key and marks the copy new, so saving
    ''' it inserts a row under the new code; unlike NewMCD, no KeyDuplicated check runs here.
    ''' </summary>
    Public Function CloneMCD(ByVal ID As String) As MCD
        Dim _clone As MCD = MyBase.Clone
        Dim t As String = ID.Trim
        _clone._code = t     ' replace id with new code
        ' MarkNew also marks the copy dirty, so it can be saved even when no field was edited
        ' after cloning.
        _clone.MarkNew()
        _clone.ApplyEdit()
        Return _clone
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal keeps create in the caller's process with no server round trip, because it reads
    ''' nothing from the database.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _code = criteria._code
        ' Rules run at once so a new object shows its broken rules, such as empty required fields,
        ' before any edit.
        ValidationRules.CheckRules()
    End Sub
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' Selects rows by entity, table name and exact key; only the first row found is loaded
        ' (Exit For), and if there is none the defaults from the constructor remain.
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            For Each _MCD As velvatix_RFMSC In (From _rec In ctx.DataContext.velvatix_RFMSCs _
                Where _rec.VELVATIX_DB = _DTB _
                    AndAlso _rec.VELVATIX_TB = tt _
                    AndAlso _rec.KEY_FIELDS = criteria._code)
                ' Trailing padding is removed once before the fields are cut out of the packed
                ' string.
                Dim s As String = _MCD.PSM_DATA.TrimEnd
                Me._code = _MCD.KEY_FIELDS.Trim
                ' These four text fields keep leading spaces (TrimEnd), while the fields below are
                ' trimmed on both sides.
                Me._descriptn = ClassSchema(Of MCD).GetSubData("_descriptn", s).TrimEnd
                Me._qdId = ClassSchema(Of MCD).GetSubData("_qdId", s).TrimEnd
                Me._template = ClassSchema(Of MCD).GetSubData("_template", s).TrimEnd
                Me._target = ClassSchema(Of MCD).GetSubData("_target", s).TrimEnd
                Me._email = ClassSchema(Of MCD).GetSubData("_email", s).Trim
                Me._keyCols = ClassSchema(Of MCD).GetSubData("_keyCols", s).Trim

                Me._p1 = ClassSchema(Of MCD).GetSubData("_p1", s).Trim
                Me._p2 = ClassSchema(Of MCD).GetSubData("_p2", s).Trim
                Me._p3 = ClassSchema(Of MCD).GetSubData("_p3", s).Trim
                Me._p4 = ClassSchema(Of MCD).GetSubData("_p4", s).Trim
                Me._p5 = ClassSchema(Of MCD).GetSubData("_p5", s).Trim
                Me._p6 = ClassSchema(Of MCD).GetSubData("_p6", s).Trim
                Me._p7 = ClassSchema(Of MCD).GetSubData("_p7", s).Trim
                Me._p8 = ClassSchema(Of MCD).GetSubData("_p8", s).Trim
                Me._p9 = ClassSchema(Of MCD).GetSubData("_p9", s).Trim
                Me._p10 = ClassSchema(Of MCD).GetSubData("_p10", s).Trim
                Me._p11 = ClassSchema(Of MCD).GetSubData("_p11", s).Trim
                Me._p12 = ClassSchema(Of MCD).GetSubData("_p12", s).Trim
                Me._p13 = ClassSchema(Of MCD).GetSubData("_p13", s).Trim
                Me._p14 = ClassSchema(Of MCD).GetSubData("_p14", s).Trim
                Me._p15 = ClassSchema(Of MCD).GetSubData("_p15", s).Trim
                Me._p16 = ClassSchema(Of MCD).GetSubData("_p16", s).Trim
                Me._p17 = ClassSchema(Of MCD).GetSubData("_p17", s).Trim
                Me._p18 = ClassSchema(Of MCD).GetSubData("_p18", s).Trim
                Me._p19 = ClassSchema(Of MCD).GetSubData("_p19", s).Trim
                Me._p20 = ClassSchema(Of MCD).GetSubData("_p20", s).Trim

                Me._attachmentType = ClassSchema(Of MCD).GetSubData("_attachmentType", s).Trim
                Me._outputFolder = ClassSchema(Of MCD).GetSubData("_outputFolder", s).Trim

                Me._noApproval = ClassSchema(Of MCD).GetSubData("_noApproval", s).Trim
                Me._suspend = ClassSchema(Of MCD).GetSubData("_suspend", s).Trim
                Me._dataRange = ClassSchema(Of MCD).GetSubData("_dataRange", s).Trim
                ' The data access group comes from the LOOKUP column, not from the packed data
                ' string.
                Me._dag = _MCD.LOOKUP.TrimEnd
                Exit For
            Next

        End Using  ' ctx

    End Sub
    ''' <summary>
    ''' Packs the key into its own string and every other field except the data access group into
    ''' one data string through SetSubData. It then passes entity, table, key, group, today's date
    ''' as ToSunDate and the data string to the one InsertUpdate procedure.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim keyString As String = String.Empty ' build key string
            Dim s As String = String.Empty      ' build data string

            ' The key goes into a separate string built by the same SetSubData call as the data
            ' fields.
            ClassSchema(Of MCD).SetSubData("_code", _code, keyString)
            ClassSchema(Of MCD).SetSubData("_descriptn", _descriptn, s)
            ClassSchema(Of MCD).SetSubData("_qdId", _qdId, s)
            ClassSchema(Of MCD).SetSubData("_template", _template, s)
            ClassSchema(Of MCD).SetSubData("_target", _target, s)
            ClassSchema(Of MCD).SetSubData("_email", _email, s)
            ClassSchema(Of MCD).SetSubData("_keyCols", _keyCols, s)

            ClassSchema(Of MCD).SetSubData("_p1", _p1, s)
            ClassSchema(Of MCD).SetSubData("_p2", _p2, s)
            ClassSchema(Of MCD).SetSubData("_p3", _p3, s)
            ClassSchema(Of MCD).SetSubData("_p4", _p4, s)
            ClassSchema(Of MCD).SetSubData("_p5", _p5, s)
            ClassSchema(Of MCD).SetSubData("_p6", _p6, s)
            ClassSchema(Of MCD).SetSubData("_p7", _p7, s)
            ClassSchema(Of MCD).SetSubData("_p8", _p8, s)
            ClassSchema(Of MCD).SetSubData("_p9", _p9, s)
            ClassSchema(Of MCD).SetSubData("_p10", _p10, s)
            ClassSchema(Of MCD).SetSubData("_p11", _p11, s)
            ClassSchema(Of MCD).SetSubData("_p12", _p12, s)
            ClassSchema(Of MCD).SetSubData("_p13", _p13, s)
            ClassSchema(Of MCD).SetSubData("_p14", _p14, s)
            ClassSchema(Of MCD).SetSubData("_p15", _p15, s)
            ClassSchema(Of MCD).SetSubData("_p16", _p16, s)
            ClassSchema(Of MCD).SetSubData("_p17", _p17, s)
            ClassSchema(Of MCD).SetSubData("_p18", _p18, s)
            ClassSchema(Of MCD).SetSubData("_p19", _p19, s)
            ClassSchema(Of MCD).SetSubData("_p20", _p20, s)

            ClassSchema(Of MCD).SetSubData("_attachmentType", _attachmentType, s)
            ClassSchema(Of MCD).SetSubData("_outputFolder", _outputFolder, s)

            ClassSchema(Of MCD).SetSubData("_noApproval", _noApproval, s)
            ClassSchema(Of MCD).SetSubData("_suspend", _suspend, s)
            ClassSchema(Of MCD).SetSubData("_dataRange", _dataRange, s)

            ' The data access group is passed as its own argument, the value that DataPortal_Fetch
            ' reads back from LOOKUP.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, tt, keyString, _dag, Today.ToSunDate, s)
        End Using ' ctx

    End Sub

    ''' <summary>
    ''' Update reuses Insert, so new and existing objects are written through the same InsertUpdate
    ''' call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by the object's current code, using the same path as the shared DeleteMCD.
        DataPortal_Delete(New Criteria(_code))
    End Sub
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            ' Every matching row is marked for deletion, not only the first, and nothing is sent
            ' until SubmitChanges.
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(From _MCD As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
                                    Where _MCD.VELVATIX_DB = _DTB _
                                        AndAlso _MCD.VELVATIX_TB = tt _
                                        AndAlso _MCD.KEY_FIELDS = criteria._code)
            ctx.DataContext.SubmitChanges()
        End Using  ' ctx

    End Sub

    ''' <summary>
    ''' Clears the list cache only when the data portal runs on the server; Save has already cleared
    ''' it in the calling process, so in a remote setup both sides drop their cached lists.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            MCDInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from MCDInfoList, which InvalidateCache clears on save; KeyDuplicated below queries
    ''' the table through the data portal instead.
    ''' </summary>
    Public Shared Function Exists(ByVal pCode As String) As Boolean
        Dim info As MCDInfo = Nothing
        Return MCDInfoList.ContainsCode(pCode, info)
    End Function
    Public Shared Function KeyDuplicated(ByVal pCode As String) As Boolean
        ' The command is sent through the data portal, runs its query where the data portal runs,
        ' and returns with Exists filled in.
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pCode))
        Return cmd.Exists
    End Function
#End Region

#Region " IGenPartObject "

    ''' <summary>
    ''' Generic-parts entry point for copying; the new ID is trimmed by CloneMCD.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneMCD(newId)
    End Function

    ''' <summary>
    ''' Generic-parts entry point for loading; the ID is trimmed by GetBO before the fetch.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' Starts from the standard reference commands and appends "|" and "Test" to them.
        Dim cmds As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands().ToList
        cmds.Add("|")
        cmds.Add("Test")
        Return cmds.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(MCD).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        ' Leaf of the full type name, whereas myFullName returns the whole name.
        Return GetType(MCD).ToString.Leaf
    End Function

    ''' <summary>
    ''' The list comes from MCDInfoList, the same list whose cache Save and the data portal clear.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return MCDInfoList.GetMCDInfoList()
    End Function

#End Region

#Region "Command"

    ''' <summary>
    ''' Serializable so the key can travel through the data portal to whichever process runs the
    ''' data access.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        '   used to transfer subset of properties to server for data retrieval
        Public _code As String = String.Empty

        Public Sub New(ByVal pCode As String)
            _code = pCode
        End Sub
    End Class

    ''' <summary>
    ''' Checks for a row with a given code in the caller's entity; it is serializable so it can run
    ''' where the data portal runs.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty
        Public _code As String = String.Empty

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(ByVal pCode As String)
            ' The entity code is read in the caller's process and serialized with the command, so
            ' the check uses the caller's entity rather than the context of the process that runs
            ' the query.
            _DTB = velvatixContext.CurrentBECode()
            _code = pCode
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim source = From _MCD In ctx.DataContext.velvatix_RFMSCs _
                Where _MCD.VELVATIX_DB = _DTB _
                    AndAlso _MCD.VELVATIX_TB = tt _
                    AndAlso _MCD.KEY_FIELDS = _code
                ' A count above zero, so one matching row or several both give True.
                mExists = (source.Count > 0)
            End Using ' ctx
        End Sub

    End Class

#End Region

End Class

End Namespace
