' Holds one reference-data record, keyed by a code and carrying a description and a lookup value,
' as a CSLA editable business object. It is stored in a shared table whose rows are selected by
' the current business entity code, the table name "MSH" and a key string. Factory methods go
' through the DataPortal to the DataPortal_ methods. Fetch unpacks the description and lookup from
' a packed data column with ClassSchema, and Insert packs them back. Save validates the object and
' clears the MSHInfoList cache before handing off to CSLA, which then calls Insert or Update.
Imports Csla
Imports Csla.Validation
Imports System.Security.Permissions
Imports System.Security
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace PCM
<Serializable()> _
Public Class MSH
    Inherits Csla.BusinessBase(Of MSH)
    Implements Helper.IGenPartObject
    Implements IComparable
#Region " Table "
    ''' <summary>
    ''' Set once in the constructor from the current business entity code; every fetch, insert and
    ''' delete filters or writes on it.
    ''' </summary>
    Private _DTB As String = String.Empty
    Public Const STR_MSH As String = "MSH"
    Private _code As String = String.Empty
    Private _description As String = String.Empty
    Private _lookUp As String = String.Empty
    ''' <summary>
    ''' Packed text sent as the record's data column; Fetch fills it and Insert passes it to
    ''' SetSubData along with each field.
    ''' </summary>
    Private _data As String = String.Empty
#End Region
#Region " Properties "
    ''' <summary>
    ''' Marks Code as primary key but not identity for data binding; it has no setter, so only
    ''' Create, Fetch and CloneMSH assign it.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            ' Nothing becomes an empty string so Equals never runs on a null, and
            ' PropertyHasChanged fires only on a real change, so assigning the same value leaves
            ' the object clean.
            CanWriteProperty("Description", True)
            If value Is Nothing Then value = String.Empty
            If Not _description.Equals(value) Then
                _description = value
                PropertyHasChanged("Description")
            End If
        End Set
    End Property
    Public Property LookUp() As String
        Get
            Return _lookUp
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LookUp", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookUp.Equals(value) Then
                _lookUp = value
                PropertyHasChanged("LookUp")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object's identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _code
    End Function
    ''' <summary>
    ''' The argument's string form is trimmed before comparing, so an object with code "A1" and the
    ''' argument " A1 " give 0.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim IDString = IDObject.ToString
        Dim cleanIDString = IDString.Trim
        Return _code.CompareTo(cleanIDString)
    End Function

#End Region
#Region " Validation Rules "
    Private Sub AddSharedCommonRules()
    End Sub
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' For each schema field, rules are added at priority 0 (required), 1 (regex, only when a
        ' pattern exists) and 2 (live lookup code, only when CATMAPInfoList lists the field name).
        For Each field In ClassSchema(Of MSH)._fieldList
            If field.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _
                    field.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(field.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs(field.FieldName, _
                    field.RegexPattern), 1)
            End If
            If CATMAPInfoList.ContainsCode(field.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
            End If
        Next
        MyBase.AddBusinessRules()
    End Sub
#End Region
#Region " Factory Methods "
    ''' <summary>
    ''' Private so that instances come only from the factories; the business entity code is captured
    ''' at construction.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
    Public Shared Function BlankMSH() As MSH
        Return New MSH()
    End Function
    Public Shared Function NewMSH(ByVal pCode As String) As MSH
        ' Checks the database through ExistsCommand, not the cache; an existing code raises a
        ' SecurityException with a message formatted from ResStr entries.
        If KeyDuplicated(pCode) Then
            Throw New SecurityException(String.Format(ResStr("NOACCESS"), ResStr("MSD")))
        Else
            Return DataPortal.Create(Of MSH)(New Criteria(pCode))
        End If
    End Function
    Public Shared Function NewBO(ByVal ID As String) As MSH
        ' NewBO and GetBO trim the id; NewMSH, GetMSH and DeleteMSH pass the code on unchanged.
        Dim cleanStr = ID.Trim
        Return MSH.NewMSH(cleanStr)
    End Function
    Public Shared Function GetMSH(ByVal pCode As String) As MSH
        Return DataPortal.Fetch(Of MSH)(New Criteria(pCode))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As MSH
        Dim cleanStr = ID.Trim
        Return MSH.GetMSH(cleanStr)
    End Function
    Public Shared Sub DeleteMSH(ByVal pCode As String)
        DataPortal.Delete(New Criteria(pCode))
    End Sub
    Public Overrides Function Save() As MSH
        ' Unchanged or invalid objects are rejected before any data access.
        If Not IsDirty Then
            Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        End If
        If Not IsSavable() Then
            Throw New Validation.ValidationException( _
              String.Format(ResStr("INVALID"), ResStr("MSD")))
        End If
        ' Pending edits are committed and the cache is cleared before the base Save calls Insert
        ' or Update.
        ApplyEdit()
        MSHInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function
    Public Function CloneMSH(ByVal ID As String) As MSH
        ' Clone yields a separate copy. It gets the trimmed new code and is marked new, so saving
        ' it inserts rather than updates. Rules are rerun for the new key. No duplicate check is
        ' made here.
        Dim newObj = MyBase.Clone
        Dim cleanStr = ID.Trim
        newObj._code = cleanStr
        newObj.MarkNew()
        newObj.ValidationRules.CheckRules()
        newObj.ApplyEdit()
        Return newObj
    End Function
    ''' <summary>
    ''' RunLocal keeps creation on the client; it only sets the code and runs the rules, so missing
    ''' required fields show as broken immediately.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _code = criteria._code
        ValidationRules.CheckRules()
    End Sub
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using dbctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim catm = From _MSH In dbctx.DataContext.velvatix_RFMSCs _
                       Where _
                          _MSH.VELVATIX_DB = _DTB _
                          AndAlso _MSH.VELVATIX_TB = STR_MSH _
                          AndAlso _MSH.KEY_FIELDS = criteria._code
            ' Each matching row overwrites the fields, so the last row wins; with no match every
            ' field stays empty and no error is raised.
            For Each row In catm
                _data = row.PSM_DATA.TrimEnd
                ' The code comes from the key column, while description and lookup are cut from
                ' the data column.
                _code = ClassSchema(Of MSH).GetSubData("_code", row.KEY_FIELDS).TrimEnd
                _description = ClassSchema(Of MSH).GetSubData("_description", _data).TrimEnd
                _lookUp = ClassSchema(Of MSH).GetSubData("_lookUp", _data).TrimEnd
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using dbctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim keyFields As String = String.Empty
            ' keyFields starts empty and is built from the code alone; the description and lookup
            ' go into _data.
            ClassSchema(Of MSH).SetSubData("_code", _code, keyFields)
            ClassSchema(Of MSH).SetSubData("_description", _description, _data)
            ClassSchema(Of MSH).SetSubData("_lookUp", _lookUp, _data)

            ' The lookup value is also passed on its own, together with today's date converted by
            ' ToSunDate.
            dbctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, STR_MSH, keyFields, _lookUp, Today.ToSunDate, _data)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' The stored procedure inserts or updates, so updating just reuses the insert path.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Reuses the criteria delete with the object's own code.
        DataPortal_Delete(New Criteria(_code))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using dbctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim catm = From _MSH In dbctx.DataContext.velvatix_RFMSCs _
                       Where _
                          _MSH.VELVATIX_DB = _DTB _
                          AndAlso _MSH.VELVATIX_TB = STR_MSH _
                          AndAlso _MSH.KEY_FIELDS = criteria._code
            ' Every row matching entity, table and key is removed in one submit; if nothing
            ' matches, nothing is deleted.
            dbctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(catm)
            dbctx.DataContext.SubmitChanges()
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' On the server, the cache is cleared after every portal call, including fetches; the
        ' client-side cache is cleared in Save.
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            MSHInfoList.InvalidateCache()
        End If
    End Sub
    Public Shared Function Exists(ByVal pCode As String) As Boolean
        ' Answers from the MSHInfoList cache, while KeyDuplicated queries the table directly, so
        ' the two can disagree if the cache is stale.
        Return MSHInfoList.ContainsCode(pCode, Nothing)
    End Function
    Public Shared Function KeyDuplicated(ByVal pCode As String) As Boolean
        Dim cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pCode))
        Return cmd.Exists
    End Function

    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneMSH(newId)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return Me.getBO1(id)
    End Function

    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        ' Appends "|" and "Test" to the standard reference commands.
        Dim lista = Action.StandardReferenceCommands.ToList
        lista.Add("|")
        lista.Add("Test")
        Return lista.ToArray
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(MSH).ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(MSH).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return MSHInfoList.GetMSHInfoList()
    End Function

    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function
#End Region
#Region " Classes "
    <Serializable()> _
    Private Class Criteria
        Public _code As String = String.Empty
        Public Sub New(ByVal pCode As String)
            _code = pCode
        End Sub
    End Class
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
            ' The entity code is taken when the command is built on the caller's side and travels
            ' with it to where DataPortal_Execute runs.
            _DTB = Context.velvatixContext.CurrentBECode
            _code = pCode
        End Sub
        Protected Overrides Sub DataPortal_Execute()
            Using dbctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim catm = From _row In dbctx.DataContext.velvatix_RFMSCs _
                           Where _
                              _row.VELVATIX_DB = _DTB _
                              AndAlso _row.VELVATIX_TB = STR_MSH _
                              AndAlso _row.KEY_FIELDS = _code
                ' True when at least one row matches entity, table and code.
                mExists = catm.Count > 0
            End Using
        End Sub
    End Class
#End Region
End Class
End Namespace
