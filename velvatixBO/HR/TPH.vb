' TPH is an editable CSLA business object stored as one row of the shared velvatix_RFMSC table,
' which is picked out by the current business-entity code (VELVATIX_DB), the ModuleName constant
' (VELVATIX_TB) and the preset code (KEY_FIELDS). The preset code is the key and Dag is kept in
' the LOOKUP column. The other fields are packed into the single PSM_DATA string by ClassSchema(Of
' TPH).SetSubData and read back with GetSubData. Shared factories send create, fetch and delete
' through the CSLA DataPortal to the matching DataPortal_ methods, and every save clears the
' TPHInfoList cache. TPHInfo is a read-only copy built from the same row, and TPHInfoList builds
' its entries from it.
Imports System.Linq.Expressions
Imports Csla
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Action
Imports velvatix.Helper.Context
Imports System.Reflection
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.spcExtensions

Namespace HR
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
<Serializable()> _
Public Class TPH
    Inherits Csla.BusinessBase(Of TPH)
    Implements Helper.IGenPartObject, IComparable

    ''' <summary>
    ''' This value is stored in the VELVATIX_TB column and picks out this class's rows, so changing
    ''' it orphans rows already stored.
    ''' </summary>
    Friend Shadows Const ModuleName As String = "TPH"

#Region " Properties "

    ''' <summary>
    ''' Business-entity code and site captured when the object is constructed; _DTB scopes every
    ''' query and write to the current entity.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty

    ''' <summary>Gets the Code value</summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property PresetCode() As String
        Get
            Return _presetCode
        End Get
    End Property
    Private _presetCode As String = String.Empty

    ''' <summary>Gets or sets the Descriptn value</summary>
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _descriptn As String = String.Empty

    ''' <summary>Gets or sets the EmplCode value</summary>
    Public Property EmplCode() As String
        Get
            Return _emplCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _emplCode.Equals(Value) Then
                _emplCode = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _emplCode As String = String.Empty

    ''' <summary>Gets or sets the Wlo value</summary>
    Public Property Wlo() As String
        Get
            Return _wlo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _wlo.Equals(Value) Then
                _wlo = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _wlo As String = String.Empty

    ''' <summary>Gets or sets the Dag value</summary>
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
    Private _dag As String = String.Empty

    Public Property Suspend() As String
        Get
            Return _suspend
        End Get
        Set(ByVal value As String)
            ' Nz turns Nothing into an empty string, so the comparison below never sees Nothing.
            value = Nz(value, String.Empty)
            If _suspend <> value Then
                _suspend = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _suspend As String = String.Empty

#End Region

#Region " Identity "

    ''' <summary>Returns the ID Value of this object</summary>
    Protected Overrides Function GetIdValue() As Object ' Return the Code Property
        Return _presetCode
    End Function

#End Region

#Region " IComparable "

    ''' <summary>Compares this object with another TPH based on PresetCode value</summary>
    ''' <param name="IDObject">The object to compare to</param>
    ''' <returns>-1 if this object's value is less than the <paramref name="IDObject "/> value
    ''' <para>0 if they are equal</para> 
    ''' <para>1 if this object's value is greater than the <paramref name="IDObject "/> value</para>
    ''' </returns>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The argument is reduced to its ToString text, so a plain string code can be passed
        ' directly; IDObject must not be Nothing. Both sides are trimmed, so "A1 " compared with
        ' "A2" returns -1.
        Dim otherObject As String = IDObject.ToString
        Dim otherObjectCode As String = otherObject.Trim

        If _presetCode.Trim() < otherObjectCode Then Return -1
        If _presetCode.Trim() > otherObjectCode Then Return 1
        Return 0
    End Function

#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Adds the business rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        ' Rules come from the schema field list rather than being fixed per property: a required
        ' field gets StringRequired, a field with a pattern gets RegExMatch, and a field that
        ' CATMAPInfoList reports as a code gets LKUInfoList.ContainsLiveCode.
        For Each c In ClassSchema(Of TPH)._fieldList

            If c.Required Then
                ' The last argument is the rule priority, which orders the required, pattern and
                ' lookup checks as 0, 1 and 2.
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, c.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(c.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(c.FieldName, c.RegexPattern), 1)
            End If

            If CATMAPInfoList.ContainsCode(c, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, c.FieldName, 2)
            End If

        Next

        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Constructors "

    Private Sub New()
        ' Reads the ambient context at construction, so a TPH belongs to whichever business entity
        ' was current when it was created or deserialized.
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
    End Sub

    Public Shared Function BlankTPH() As TPH
        Return New TPH()
    End Function

    Public Shared Function NewTPH(ByVal pPresetCode As String) As TPH
        ' A code that already has a row raises SecurityException with the NOACCESS message instead
        ' of creating a second row with the same key.
        If KeyDuplicated(pPresetCode) Then
            Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr(ModuleName)))
        End If
        Return DataPortal.Create(Of TPH)(New Criteria(pPresetCode))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As TPH
        ' Trimming here means callers of the generic NewBO and GetBO entry points may pass padded
        ' IDs, while NewTPH and GetTPH use the code exactly as given.
        Dim pPresetCode As String = ID.Trim
        Return NewTPH(pPresetCode)
    End Function

#End Region

#Region " Factory Methods "

    Public Shared Function GetTPH(ByVal pPresetCode As String) As TPH
        Return DataPortal.Fetch(Of TPH)(New Criteria(pPresetCode))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As TPH
        Dim pPresetCode As String = ID.Trim
        Return GetTPH(pPresetCode)
    End Function

    Public Shared Sub DeleteTPH(ByVal pPresetCode As String)
        DataPortal.Delete(New Criteria(pPresetCode))
    End Sub

    Public Overloads Overrides Function Save() As TPH
        ' Refuses to save an unchanged or invalid object; IsSavable also covers the broken rules
        ' added in AddBusinessRules.
        If Not Me.IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr(ModuleName)))
        ' Commits any pending BeginEdit snapshot so the edited values are the ones sent through
        ' the data portal.
        Me.ApplyEdit()

        ' Clears the cached list before the save so the next read of TPHInfoList is rebuilt and
        ' includes this row.
        TPHInfoList.InvalidateCache()

        Return MyBase.Save

    End Function

    Public Function CloneTPH(ByVal ID As String) As TPH
        ' The copy keeps every field value but gets the new trimmed key. MarkNew makes its save go
        ' through DataPortal_Insert, and the rules are checked again against the new key.
        Dim clone As TPH = MyBase.Clone
        Dim _presetCode As String = ID.Trim
        clone._presetCode = _presetCode
        clone.MarkNew()
        clone.ValidationRules.CheckRules()
        clone.ApplyEdit()
        Return clone
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client: no database call is made, only the key is set and the
    ''' rules are evaluated.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _presetCode = criteria._presetCode
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            ' Matches on entity, module and key. If no row matches, the object comes back with
            ' blank fields, and if several match, the last one read wins.
            Dim q1 = ctx.DataContext.velvatix_RFMSCs.Where( _
                Function(_TPH) _
                    _TPH.VELVATIX_DB = _DTB _
                    AndAlso _TPH.VELVATIX_TB = ModuleName _
                    AndAlso _TPH.KEY_FIELDS = criteria._presetCode)

            For Each _TPH In q1

                With _TPH

                    ' PSM_DATA is trimmed at the end before unpacking; LOOKUP is trimmed at both
                    ' ends and becomes Dag.
                    Dim sdata = .PSM_DATA.TrimEnd

                    _dag = .LOOKUP.Trim

                    ' The key is passed through the schema's _presetCode definition rather than
                    ' copied straight from KEY_FIELDS.
                    _presetCode = ClassSchema(Of TPH).GetSubData("_presetCode", .KEY_FIELDS).TrimEnd
                    _descriptn = ClassSchema(Of TPH).GetSubData("_descriptn", sdata).TrimEnd
                    _emplCode = ClassSchema(Of TPH).GetSubData("_emplCode", sdata).TrimEnd
                    _wlo = ClassSchema(Of TPH).GetSubData("_wlo", sdata).TrimEnd
                    _suspend = ClassSchema(Of TPH).GetSubData("_suspend", sdata).TrimEnd

                End With

            Next

        End Using

    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' sdata starts empty and is handed to SetSubData once for each non-key field before
            ' being stored as a single PSM_DATA value.
            Dim sdata As String = String.Empty
            ClassSchema(Of TPH).SetSubData("_descriptn", _descriptn, sdata)
            ClassSchema(Of TPH).SetSubData("_emplCode", _emplCode, sdata)
            ClassSchema(Of TPH).SetSubData("_wlo", _wlo, sdata)
            ClassSchema(Of TPH).SetSubData("_suspend", _suspend, sdata)
            ' The InsertUpdate procedure receives entity, module, key, Dag, today's date converted
            ' by ToSunDate, and the packed data.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, ModuleName, _presetCode, _dag, Today.ToSunDate, sdata)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Insert and update share the same InsertUpdate procedure call, so an update needs no
        ' separate code.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deleting self removes rows by the current key through the same path as the shared
        ' DeleteTPH.
        DataPortal_Delete(New Criteria(_presetCode))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            Dim q1 = ctx.DataContext.velvatix_RFMSCs.Where( _
                Function(_TPH) _
                    _TPH.VELVATIX_DB = _DTB _
                    AndAlso _TPH.VELVATIX_TB = ModuleName _
                    AndAlso _TPH.KEY_FIELDS = criteria._presetCode)

            ' Removes every row matching entity, module and key, and SubmitChanges sends them all
            ' in one call. A key with no rows simply deletes nothing.
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(q1)
            ctx.DataContext.SubmitChanges()

        End Using

    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' Runs only on the server side of the data portal, where the rows actually change, so the
        ' cache there is cleared after any create, fetch, update or delete.
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            TPHInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Helper Methods "

    Public Shared Function Exists(ByVal pPresetCode As String) As Boolean
        ' Answers from the TPHInfoList cache, whereas KeyDuplicated below queries the table
        ' directly.
        Return TPHInfoList.ContainsCode(pPresetCode, Nothing)
    End Function

    Public Shared Function KeyDuplicated(ByVal pPresetCode As String) As Boolean
        ' Single quotes in the code are doubled so that, for example, O'K appears as O''K inside
        ' the SQL literal. A Nothing code is matched as an empty string.
        Dim SqlText As String = _
                <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= velvatixContext.CurrentBECode %>' AND VELVATIX_TB = '<%= ModuleName %>' AND KEY_FIELDS='<%= If(pPresetCode, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
        ' Any count above zero means the entity already has a TPH row with this key.
        Return SQLCommander.GetScalarInteger(SqlText, "") > 0
    End Function

#End Region

#Region " IGenPartObject "

    ''' <summary>
    ''' The IGenPartObject members delegate to the shared factories and to TPHInfoList, so generic
    ''' screens can clone, fetch and list TPH objects without knowing the type.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneTPH(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return StandardReferenceCommands()
    End Function

    ''' <summary>
    ''' Gets the name of the module.
    ''' </summary>
    ''' <returns>Returns the name of the object</returns>
    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(TPH).ToString
    End Function

    ''' <summary>
    ''' Gets the name of the module.
    ''' </summary>
    ''' <returns>Returns the name of the object</returns>
    Public Function myName() As String Implements Helper.IGenPartObject.myName
        ' Takes the full type name and applies the Leaf extension to it.
        Return GetType(TPH).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return TPHInfoList.GetTPHInfoList
    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Serializable because criteria objects travel through the DataPortal to the DataPortal_
    ''' methods.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _presetCode As String = String.Empty
        Public Sub New(ByVal pPresetCode As String)
            _presetCode = pPresetCode
        End Sub
    End Class

#End Region

End Class

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
''' <summary>
''' TPHInfo is a read-only copy of one TPH row. It is unpacked with TPH's schema, so field layout
''' changes in TPH apply here too.
''' </summary>
<Serializable()> _
Public Class TPHInfo
    Inherits Csla.ReadOnlyBase(Of TPHInfo)
    Implements IComparable, IInfo

#Region " Properties "

    ''' <summary>Gets the Code value</summary>
    Public ReadOnly Property PresetCode() As String
        Get
            Return _presetCode
        End Get
    End Property
    Private _presetCode As String = String.Empty

    ''' <summary>Gets the Descriptn value</summary>
    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property
    Private _descriptn As String = String.Empty

    ''' <summary>Gets the EmplCode value</summary>
    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property
    Private _emplCode As String = String.Empty

    ''' <summary>Gets the Wlo value</summary>
    Public ReadOnly Property Wlo() As String
        Get
            Return _wlo
        End Get
    End Property
    Private _wlo As String = String.Empty

    Public ReadOnly Property Suspend() As String
        Get
            Return _suspend
        End Get
    End Property
    Private _suspend As String = String.Empty

    ''' <summary>
    ''' Exposes the LOOKUP column, which TPH calls Dag.
    ''' </summary>
    Public ReadOnly Property DataAccessGroup() As String
        Get
            Return _dag
        End Get
    End Property
    Private _dag As String = String.Empty


#End Region

#Region " Identity "

    ''' <summary>Returns the ID Value of this object</summary>
    Protected Overrides Function GetIdValue() As Object ' Return the Code Property
        Return _presetCode
    End Function

#End Region

#Region " IComparable "

    ''' <summary>Compares this object with another TPHInfo based on PresetCode value</summary>
    ''' <param name="IDObject">The object to compare to</param>
    ''' <returns>-1 if this object's value is less than the <paramref name="IDObject "/> value
    ''' <para>0 if they are equal</para> 
    ''' <para>1 if this object's value is greater than the <paramref name="IDObject "/> value</para>
    ''' </returns>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        Dim otherObject As String = IDObject.ToString
        Dim otherObjectCode As String = otherObject.Trim

        If _presetCode.Trim() < otherObjectCode Then Return -1
        If _presetCode.Trim() > otherObjectCode Then Return 1
        Return 0

    End Function

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Instance shortcut to the shared TPHInfoList cache reset.
    ''' </summary>
    Public Sub InvalidateCache()
        TPHInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetTPHInfo(ByVal dr As velvatix_RFMSC) As TPHInfo
        Return New TPHInfo(dr)
    End Function

    ''' <summary>
    ''' Builds a placeholder with only the code filled in and every other field empty.
    ''' </summary>
    Friend Shared Function EmptyTPHInfo(Optional ByVal pPresetCode As String = "") As TPHInfo
        Dim ei As New TPHInfo
        With ei
            ._presetCode = pPresetCode
        End With
        Return ei
    End Function


    Private Sub New(ByVal _TPH As velvatix_RFMSC)
        With _TPH

            ' Here the key is taken straight from KEY_FIELDS with trailing spaces removed.
            _presetCode = .KEY_FIELDS.TrimEnd
            _dag = .LOOKUP.Trim

            ' The schema for TPH is used so the info object reads the same PSM_DATA layout that
            ' DataPortal_Insert writes.
            _descriptn = ClassSchema(Of TPH).GetSubData("_descriptn", .PSM_DATA).TrimEnd
            _emplCode = ClassSchema(Of TPH).GetSubData("_emplCode", .PSM_DATA).TrimEnd
            _wlo = ClassSchema(Of TPH).GetSubData("_wlo", .PSM_DATA).TrimEnd
            _suspend = ClassSchema(Of TPH).GetSubData("_suspend", .PSM_DATA).TrimEnd


        End With

    End Sub

    Private Sub New()
    End Sub

#End Region

    ''' <summary>
    ''' The IInfo view maps Code to the preset code and Description to Descriptn.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
        Get
            Return _presetCode
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
        Get
            ' LookUp always returns an empty string; the LOOKUP column value is available through
            ' DataAccessGroup instead.
            Return String.Empty
        End Get
    End Property

End Class
End Namespace
