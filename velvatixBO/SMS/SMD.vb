' SMD is a CSLA editable business object whose state lives in one row of the shared
' velvatix_RFMSCs table, found by the business entity code, the discriminator "SMD" and the record
' code in KEY_FIELDS. Most fields are packed into and read back from the PSM_DATA string through
' ClassSchema(Of SMD) SetSubData/GetSubData, while the data access group travels in the LOOKUP
' column. Callers go through the shared factory methods, which reach the private DataPortal_*
' handlers. Save in turn reaches DataPortal_Insert or DataPortal_Update, and both issue the same
' InsertUpdate call. Validation rules are generated from the ClassSchema field list, and the
' IGenPartObject members let a generic host clone, fetch and list these objects.
Imports System.ComponentModel
Imports System.Security.Permissions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Validation
Imports velvatix.UsrMan
Imports velvatix.BO.BusinessRules

Namespace SMS
<Serializable()> _
Public Class SMD
    Inherits BusinessBase(Of SMD)
    Implements IGenPartObject, IComparable

#Region " Business Properties "

    ''' <summary>
    ''' Filled from velvatixContext.CurrentBECode in the constructor and used as the VELVATIX_DB
    ''' filter by fetch and delete and as the first argument of the insert, so an object stays bound
    ''' to the entity that was current when it was built.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty

    ''' <summary>
    ''' Serves both as the table discriminator in VELVATIX_TB and as the resource key for the object
    ''' name in messages.
    ''' </summary>
    Private Const STR_SMD As String = "SMD"

#Region "Key Properties"

    ''' <summary>
    ''' The record key; only DataPortal_Create, DataPortal_Fetch and CloneSMD assign it, and callers
    ''' can only read it.
    ''' </summary>
    Private _code As String = String.Empty
    ''' <summary>
    ''' Marks Code as the primary key (not an identity column) for data-bound controls.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property

#End Region

#Region "Other Properties"

    Private _descriptn As String = String.Empty
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' With True, CanWriteProperty throws instead of returning False when the user may not
            ' edit this property.
            CanWriteProperty("Descriptn", True)
            ' Nothing becomes an empty string so the field is never Nothing, and
            ' PropertyHasChanged runs only on a real change, so setting the same value leaves
            ' IsDirty untouched; the other string setters follow the same pattern.
            If value Is Nothing Then value = String.Empty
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

    Private _dag As String = String.Empty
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
    ''' Stored as "Y" or an empty string; the read ignores case, so a stored "y" reads True, while
    ''' writing True stores "Y" and writing False stores an empty string.
    ''' </summary>
    Public Property NoApproval() As Boolean
        Get
            Return _noApproval.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not NoApproval.Equals(value) Then
                _noApproval = If(value, "Y", String.Empty)
                Me.PropertyHasChanged("NoApproval")
            End If
        End Set
    End Property

    Private _suspend As String = String.Empty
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

    Private _mobileNo As String = String.Empty
    Public Property MobileNo() As String
        Get
            Return _mobileNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MobileNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _mobileNo.Equals(value) Then
                _mobileNo = value
                PropertyHasChanged("MobileNo")
            End If
        End Set
    End Property

#End Region

#End Region
    ''' <summary>
    ''' The identity value CSLA uses for this object is the untrimmed code.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _code
    End Function
    ''' <summary>
    ''' Compares trimmed codes using the argument's ToString, so a plain code string can be passed;
    ''' " A01 " against "A01" returns 0, and a Nothing argument throws on ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim anotherCode As String = IDObject.ToString
        Dim anotherCodeTrimmed As String = anotherCode.Trim
        If _code.Trim < anotherCodeTrimmed Then
            Return -1
        ElseIf _code.Trim > anotherCodeTrimmed Then
            Return 1
        Else
            Return 0
        End If
    End Function

#Region "Validation Rules"

    Private Sub AddSharedCommonRules()
        ' Warning severity reports an unknown access group without making the object invalid, so
        ' it does not block Save.
        ValidationRules.AddRule(AddressOf DAInfoList.ContainsDAG, "DataAccessGroup", RuleSeverity.Warning)
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Each schema field can add up to three rules: Required gives an Error that blocks saving,
        ' a regex pattern gives a Warning, and fields found by CATMAPInfoList.ContainsCode get an
        ' Information check against live lookup codes.
        For Each item As ClassField In ClassSchema(Of SMD)._fieldList
            'RULE: Required
            If item.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, item.FieldName, RuleSeverity.Error)
            End If
            'RULE: RegEx
            If Not String.IsNullOrEmpty(item.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                     New CommonRules.RegExRuleArgs(item.FieldName, item.RegexPattern), RuleSeverity.Warning)
            End If
            'RULE: ContainsLive
            If CATMAPInfoList.ContainsCode(item, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, item.FieldName, RuleSeverity.Information)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so objects come only from the factory methods or the data portal.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
    End Sub

    ''' <summary>
    ''' Skips the data portal, so the result has an empty code and its rules have not been checked.
    ''' </summary>
    Public Shared Function BlankSMD() As SMD
        Return New SMD
    End Function

    Public Shared Function NewSMD(ByVal pCode As String) As SMD
        ' KeyDuplicated queries the database for this exact code, which is not trimmed here; an
        ' existing code raises a SecurityException built from the NOACCESS and SMD resources.
        If KeyDuplicated(pCode) Then
            Throw New System.Security.SecurityException( _
                String.Format(ResStr("NOACCESS"), ResStr(STR_SMD)))
        Else
            ' DataPortal_Create is marked RunLocal, so creation runs in the caller's process
            ' without a server round trip.
            Return DataPortal.Create(Of SMD)(New Criteria(pCode))
        End If
    End Function

    Public Shared Function NewBO(ByVal ID As String) As SMD
        ' NewBO and GetBO trim the id before delegating, so " A01 " and "A01" address the same
        ' record.
        Dim lstrId As String = ID.Trim
        Return NewSMD(lstrId)
    End Function

    Public Shared Function GetSMD(ByVal pCode As String) As SMD
        ' When no row matches, DataPortal_Fetch leaves every field at its default, so the returned
        ' object has an empty Code rather than an exception.
        Return DataPortal.Fetch(Of SMD)(New Criteria(pCode))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As SMD
        Dim lstrId As String = ID.Trim
        Return GetSMD(lstrId)
    End Function

    Public Shared Sub DeleteSMD(ByVal pCode As String)
        ' Deletes by key without loading the object first; a code with no row deletes nothing.
        DataPortal.Delete(New Criteria(pCode))
    End Sub

    Public Overloads Overrides Function Save() As SMD
        ' An unchanged object is refused outright instead of making a pointless round trip.
        If Not Me.IsDirty Then
            Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
        End If
        If Not Me.IsSavable Then
            Throw New Csla.Validation.ValidationException(String.Format((ResStr("INVALID")), ResStr(STR_SMD)))
        End If
        ' ApplyEdit commits any open BeginEdit level so the saved state matches the edits; the
        ' cache is cleared before the save and again on the server by
        ' DataPortal_OnDataPortalInvokeComplete.
        MyBase.ApplyEdit()
        SMDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Public Function CloneSMD(ByVal ID As String) As SMD
        ' CSLA Clone copies the whole object graph, then the copy gets the trimmed new code,
        ' MarkNew so its save takes the insert path, a full rule check for the new key, and
        ' ApplyEdit.
        Dim child As SMD = MyBase.Clone()
        Dim lstrId As String = ID.Trim
        child._code = lstrId
        child.MarkNew()
        child.ValidationRules.CheckRules()
        child.ApplyEdit()
        Return child
    End Function

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class Criteria
        Public _code As String = String.Empty
        Public Sub New(ByVal pCode As String)
            _code = pCode
        End Sub
    End Class

    <[RunLocal]> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _code = criteria._code
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' Only the first matching row is read (Exit For); descriptive fields are TrimEnd-ed to
        ' keep leading spaces, while codes and flags are trimmed on both ends.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each s As velvatix_RFMSC In _
                From _SMD In ctx.DataContext.velvatix_RFMSCs _
                Where _SMD.VELVATIX_DB = _DTB _
                  AndAlso _SMD.VELVATIX_TB = STR_SMD _
                  AndAlso _SMD.KEY_FIELDS = criteria._code

                Dim pBOstr As String = s.PSM_DATA.TrimEnd
                _code = s.KEY_FIELDS.Trim
                _descriptn = ClassSchema(Of SMD).GetSubData("_descriptn", pBOstr).TrimEnd
                _qdId = ClassSchema(Of SMD).GetSubData("_qdId", pBOstr).TrimEnd
                _template = ClassSchema(Of SMD).GetSubData("_template", pBOstr).TrimEnd
                _dataRange = ClassSchema(Of SMD).GetSubData("_dataRange", pBOstr).Trim
                _mobileNo = ClassSchema(Of SMD).GetSubData("_mobileNo", pBOstr).Trim
                _keyCols = ClassSchema(Of SMD).GetSubData("_keyCols", pBOstr).Trim
                _noApproval = ClassSchema(Of SMD).GetSubData("_noApproval", pBOstr).Trim
                _suspend = ClassSchema(Of SMD).GetSubData("_suspend", pBOstr).Trim

                ' The access group comes from the LOOKUP column, not from the packed PSM_DATA
                ' string.
                _dag = s.LOOKUP.TrimEnd

                Exit For
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            '--------- Begin of Core ------------------------------
            Dim pblCrt As String = String.Empty

            ' SetSubData fills pblCrt with the key alone and pblBo with the remaining fields,
            ' which go as separate arguments together with _dag and today's date converted by
            ' ToSunDate.
            Dim pblBo = String.Empty
            ClassSchema(Of SMD).SetSubData("_code", _code, pblCrt)
            ClassSchema(Of SMD).SetSubData("_descriptn", _descriptn, pblBo)
            ClassSchema(Of SMD).SetSubData("_qdId", _qdId, pblBo)
            ClassSchema(Of SMD).SetSubData("_template", _template, pblBo)
            ClassSchema(Of SMD).SetSubData("_mobileNo", _mobileNo, pblBo)
            ClassSchema(Of SMD).SetSubData("_keyCols", _keyCols, pblBo)
            ClassSchema(Of SMD).SetSubData("_noApproval", _noApproval, pblBo)
            ClassSchema(Of SMD).SetSubData("_suspend", _suspend, pblBo)

            ClassSchema(Of SMD).SetSubData("_dataRange", _dataRange, pblBo)

            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, STR_SMD, pblCrt, _dag, Today.ToSunDate, pblBo)
            '--------- End of Core --------------------------------

        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' New and existing objects are written by the same procedure, so Insert must stay valid
        ' for both.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by the object's current code using the same path as DeleteSMD.
        DataPortal_Delete(New Criteria(_code))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' The query is deferred; DeleteAllOnSubmit enumerates it and SubmitChanges removes
            ' every matching row, not only the first.
            Dim pbl_SMD = From _SMD In ctx.DataContext.velvatix_RFMSCs _
               Where _SMD.VELVATIX_DB = _DTB _
                 AndAlso _SMD.VELVATIX_TB = STR_SMD _
                 AndAlso _SMD.KEY_FIELDS = criteria._code

            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(pbl_SMD)
            ctx.DataContext.SubmitChanges()

        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' Clearing the list cache only on the server keeps the server's SMDInfoList from serving
        ' rows changed by any portal operation.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            SMDInfoList.InvalidateCache()
        End If
    End Sub

#Region " Exists "

    ''' <summary>
    ''' Answers from the cached SMDInfoList rather than the database, unlike KeyDuplicated; the
    ''' found info is discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal pCode As String) As Boolean
        Dim strSearch As String = pCode
        Dim smdInfo As SMDInfo = Nothing
        Return SMDInfoList.ContainsCode(strSearch, smdInfo)
    End Function

    Public Shared Function KeyDuplicated(ByVal pCode As String) As Boolean
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand) _
             (New ExistsCommand(pCode))
        Return cmd.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase
        Public _DTB As String = String.Empty
        Public _code As String = String.Empty
        Public Sub New(ByVal pCode As String)
            _DTB = velvatixContext.CurrentBECode
            _code = pCode
        End Sub

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Protected Overrides Sub DataPortal_Execute()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim pbl = From _SMD In ctx.DataContext.velvatix_RFMSCs _
                    Where _SMD.VELVATIX_DB = _DTB _
                AndAlso _SMD.VELVATIX_TB = SMD.STR_SMD _
                AndAlso _SMD.KEY_FIELDS = _code

                ' Count runs as a database count, so no rows are loaded to check existence.
                mExists = pbl.Count > 0
            End Using
        End Sub

    End Class

#End Region


#End Region

    ''' <summary>
    ''' The IGenPartObject members delegate to the typed methods so a generic host can work without
    ''' knowing SMD.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return CloneSMD(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        ' Appends "|" and "Test" after the standard reference commands, in that order.
        Dim ss As List(Of String) = Action.StandardReferenceCommands.ToList
        ss.Add("|")
        ss.Add("Test")
        Return ss.ToArray
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(SMD).ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(SMD).ToString.Leaf()
    End Function

    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        ' The host's query list is the full SMDInfoList for this type.
        Return SMDInfoList.GetSMDInfoList
    End Function

End Class
End Namespace
