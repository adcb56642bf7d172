' Edits one UDR reference record, which is stored as a row of the shared velvatix_RFMSCs table.
' The row is identified by the business-entity code captured at construction, the UDR table tag
' and the trimmed KEY_FIELDS text. The factory methods go through DataPortal to Create, Fetch and
' Delete. Save validates the object before the base save, which reaches DataPortal_Insert, and
' Update reuses Insert. Fields are packed into one key string and one data string through
' ClassSchema SetSubData and read back with GetSubData, so Insert and Fetch must name the same
' fields. UDRLInfoList's cache is invalidated on save and after server-side portal calls.
Imports Csla
Imports Csla.Serialization
Imports velvatix.Helper
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Security.Permissions

Namespace SQLBuilder
<Serializable()> _
Public Class UDRL
    Inherits BusinessBase(Of UDRL)
    Implements velvatix.Helper.IGenPartObject, IComparable

#Region " Business Methods "

#Region " Collections "

#End Region


#End Region

#Region " Properties and Methods "

#Region " Properties "

    ''' <summary>
    ''' Set once in the constructor from CurrentBECode; it filters every query and is the first
    ''' argument of the insert call, so an object stays bound to the entity active when it was
    ''' built.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Table tag that separates these rows from other record kinds sharing velvatix_RFMSCs.
    ''' </summary>
    Private Const UDR As String = "UDR"
    Private _udrl As String = String.Empty
    ''' <summary>
    ''' Key field, with no setter; it is assigned only by DataPortal_Create, DataPortal_Fetch and
    ''' CloneUDRL, and GetIdValue returns it.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Udrl() As String
        Get
            Return _udrl
        End Get
    End Property

    Private _name As String = String.Empty
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' With True, a caller lacking write permission gets an exception instead of a silent
            ' refusal.
            CanWriteProperty("Name", True)
            ' Nothing becomes empty so Equals below cannot fail, and assigning Nothing over an
            ' empty value does not mark the object dirty.
            If value Is Nothing Then value = String.Empty
            If Not _name.Equals(value) Then
                _name = value
                PropertyHasChanged("Name")
            End If
        End Set
    End Property

    Private _dag As String = String.Empty
    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(value As String)
            CanWriteProperty("Dag", True)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property


    Private _dataColumn As String = String.Empty
    Public Property DataColumn() As String
        Get
            Return _dataColumn
        End Get
        Set(value As String)
            CanWriteProperty("DataColumn", True)
            If value Is Nothing Then value = String.Empty
            If Not _dataColumn.Equals(value) Then
                _dataColumn = value
                PropertyHasChanged("DataColumn")
            End If
        End Set
    End Property


    Private _qdId As String = String.Empty
    Public Property QdId() As String
        Get
            Return _qdId
        End Get
        Set(value As String)
            CanWriteProperty("QdId", True)
            If value Is Nothing Then value = String.Empty
            If Not _qdId.Equals(value) Then
                _qdId = value
                PropertyHasChanged("QdId")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Holds the stored form, "Y" or empty, which is what gets packed into the data string; Close
    ''' exposes it as a Boolean and accepts "y" read from storage as True.
    ''' </summary>
    Private _close As String = String.Empty
    Public Property Close() As Boolean
        Get
            Return _close.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            ' Compares against the decoded value, so setting True when the store holds "y" leaves
            ' "y" unchanged and does not mark the object dirty.
            If Close <> value Then
                _close = If(value, "Y", String.Empty)
                PropertyHasChanged("Close")
            End If
        End Set
    End Property

    Private _target As String = String.Empty
    Public Property Target() As String
        Get
            Return _target
        End Get
        Set(value As String)
            value = Nz(value, String.Empty)
            If _target <> value Then
                _target = value
                PropertyHasChanged("Target")
            End If
        End Set
    End Property

#End Region

#Region " IComparable "

    Protected Overrides Function GetIdValue() As Object
        Return _udrl
    End Function

    ''' <summary>
    ''' Compares trimmed key text with the trimmed ToString of any object; for example key "A1 "
    ''' against "A2" gives -1, and a Nothing argument throws at ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim tmp As String = IDObject.ToString
        Dim _tmp As String = tmp.Trim
        If _udrl.Trim < _tmp Then
            Return -1
        ElseIf _udrl.Trim > _tmp Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' QdId must be a code present in QDInfoList, checked at priority 1.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        'Add Shared validation
        ValidationRules.AddRule(AddressOf QDInfoList.ContainsCode, "QdId", 1)

    End Sub

    ''' <summary>
    ''' Rules come from the schema's field list: required fields get StringRequired at priority 0,
    ''' fields with a pattern get RegExMatch at 1, and fields named in CATMAPInfoList must hold a
    ''' live LKU code at 2.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each field As BusinessRules.ClassField In BusinessRules.ClassSchema(Of UDRL)._fieldList
            If field.Required Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, field.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(field.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
            End If
            If CATMAPInfoList.ContainsCode(field.FieldName) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
            End If
        Next
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only from factories, Clone or DataPortal.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        _DTB = Context.velvatixContext.CurrentBECode()
    End Sub

    ''' <summary>
    ''' Built without DataPortal_Create, so the key is empty and no rules have been checked yet.
    ''' </summary>
    Public Shared Function BlankUDRL() As UDRL

        Return New UDRL

    End Function

    ''' <summary>
    ''' The key is checked against the database, not the cache; a duplicate raises SecurityException
    ''' with the NOACCESS text rather than a validation error. The key is used untrimmed here, while
    ''' NewBO trims it.
    ''' </summary>
    Public Shared Function NewUDRL(pUdrl As String) As UDRL

        If KeyDuplicated(pUdrl) Then

            Throw New Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("UDRL")))
        Else

            Return DataPortal.Create(Of UDRL)(New Criteria(pUdrl))
        End If

    End Function

    ''' <summary>
    ''' Trims before creating, so " X1 " and "X1" produce the same key.
    ''' </summary>
    Public Shared Function NewBO(ID As String) As UDRL
        Dim key As String = ID.Trim
        Return NewUDRL(key)

    End Function

    ''' <summary>
    ''' If no row matches, Fetch leaves every field at its default and no error is raised by the
    ''' code shown.
    ''' </summary>
    Public Shared Function GetUDRL(pUdrl As String) As UDRL

        Return DataPortal.Fetch(Of UDRL)(New Criteria(pUdrl))

    End Function

    Public Shared Function GetBO(ID As String) As UDRL

        Dim key As String = ID.Trim
        Return GetUDRL(key)
    End Function

    Public Shared Sub DeleteUDRL(pUdrl As String)

        DataPortal.Delete(New Criteria(pUdrl))

    End Sub


    ''' <summary>
    ''' Rejects clean or invalid objects with ValidationException. ApplyEdit commits open edit
    ''' levels before saving; callers must keep the returned object, since the base Save returns a
    ''' new instance.
    ''' </summary>
    Public Overrides Function Save() As UDRL

        If Not IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("UDRL")))
        Else
            ApplyEdit()

            UDRLInfoList.InvalidateCache()

            Return MyBase.Save()

        End If

    End Function

    ''' <summary>
    ''' The copy receives the trimmed new key and MarkNew, so its save inserts a row; rules are
    ''' rechecked for the new key. Unlike NewUDRL, it makes no KeyDuplicated check.
    ''' </summary>
    Public Function CloneUDRL(ByVal ID As String) As UDRL
        Dim nbo As UDRL
        nbo = MyBase.Clone
        Dim key As String = ID.Trim
        nbo._udrl = key
        nbo.MarkNew()
        nbo.ApplyEdit()
        nbo.ValidationRules.CheckRules()
        Return nbo
    End Function


#End Region

#Region " Data Access "

    ''' <summary>
    ''' Serializable so the key can cross the DataPortal boundary.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _udrl As String = String.Empty

        Public Sub New(pUdrl As String)
            _udrl = pUdrl

        End Sub

    End Class

    ''' <summary>
    ''' RunLocal makes creation run where it is called, with no server round trip.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(criteria As Criteria)
        With criteria
            _udrl = ._udrl
        End With
        ValidationRules.CheckRules()

    End Sub

    Private Sub DataPortal_Fetch(criteria As Criteria)
        With criteria
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Both sides are trimmed, so padded stored keys still match.
                Dim _list = From itm In ctx.DataContext.velvatix_RFMSCs Where _
                                itm.VELVATIX_DB = _DTB _
                                AndAlso itm.VELVATIX_TB = UDR _
                                AndAlso itm.KEY_FIELDS.Trim = ._udrl.Trim

                Dim _pso As String
                ' With several matches the last row's values win; with none, fields stay
                ' unchanged.
                For Each itm In _list
                    _pso = itm.PSM_DATA.TrimEnd
                    ' The key is re-read from KEY_FIELDS, so the stored form replaces the criteria
                    ' text.
                    _udrl = BusinessRules.ClassSchema(Of UDRL).GetSubData("_udrl", itm.KEY_FIELDS).Trim
                    _name = BusinessRules.ClassSchema(Of UDRL).GetSubData("_name", _pso).TrimEnd
                    _dag = BusinessRules.ClassSchema(Of UDRL).GetSubData("_dag", _pso).TrimEnd
                    _dataColumn = BusinessRules.ClassSchema(Of UDRL).GetSubData("_dataColumn", _pso).TrimEnd
                    _qdId = BusinessRules.ClassSchema(Of UDRL).GetSubData("_qdId", _pso).TrimEnd
                    _close = BusinessRules.ClassSchema(Of UDRL).GetSubData("_close", _pso).TrimEnd
                    _target = BusinessRules.ClassSchema(Of UDRL).GetSubData("_target", _pso).TrimEnd
                Next
            End Using
        End With
    End Sub

    ''' <summary>
    ''' Each SetSubData call writes its field into the string passed: the key goes into _kf and the
    ''' rest into _pso, the same layout Fetch reads. The current user code and today's date go in
    ''' with the row.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim _kf As String = String.Empty
            Dim _pso As String = String.Empty
            BusinessRules.ClassSchema(Of UDRL).SetSubData("_udrl", _udrl, _kf)
            BusinessRules.ClassSchema(Of UDRL).SetSubData("_name", _name, _pso)
            BusinessRules.ClassSchema(Of UDRL).SetSubData("_dag", _dag, _pso)
            BusinessRules.ClassSchema(Of UDRL).SetSubData("_dataColumn", _dataColumn, _pso)
            BusinessRules.ClassSchema(Of UDRL).SetSubData("_qdId", _qdId, _pso)
            BusinessRules.ClassSchema(Of UDRL).SetSubData("_close", _close, _pso)
            BusinessRules.ClassSchema(Of UDRL).SetSubData("_target", _target, _pso)
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, UDR, _kf, Context.velvatixContext.CurrentUserCode, Today.ToSunDate, _pso)
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same insert-or-update call, so an update rewrites the whole row.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub


    ''' <summary>
    ''' Deletes by the object's current key.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_udrl))

    End Sub

    Private Sub DataPortal_Delete(criteria As Criteria)
        With criteria
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim _list = From itm In ctx.DataContext.velvatix_RFMSCs Where _
                                itm.VELVATIX_DB = _DTB _
                                AndAlso itm.VELVATIX_TB = UDR _
                                AndAlso itm.KEY_FIELDS.Trim = ._udrl.Trim

                ' Removes every matching row, including rows whose keys differ only by padding.
                ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(_list)
                ctx.DataContext.SubmitChanges()

            End Using
        End With
    End Sub

    ''' <summary>
    ''' Runs only on the server, covering Fetch, Delete and Save there; a client-side Save has
    ''' already invalidated the cache.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            UDRLInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#End Region
#Region "IPRI"

    ''' <summary>
    ''' Reads the cached UDRLInfoList, so it can disagree with KeyDuplicated until that cache is
    ''' refreshed.
    ''' </summary>
    Public Shared Function Exists(pUdrl As String) As Boolean

        Return UDRLInfoList.ContainsCode(pUdrl)
    End Function

    Public Shared Function KeyDuplicated(pUdrl As String) As Boolean

        ' Runs the command through DataPortal and returns the result it set.
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pUdrl))
        Return cmd.Exists

    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty
        Public _udrl As String = String.Empty

        Private mExists As Boolean

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(pUdrl As String)
            ' Captured on the calling side, so the query uses the caller's business entity.
            _DTB = Context.velvatixContext.CurrentBECode()
            _udrl = pUdrl
        End Sub

        Protected Overrides Sub DataPortal_Execute()

            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim _list = From itm In ctx.DataContext.velvatix_RFMSCs Where _
                            itm.VELVATIX_DB = _DTB _
                            AndAlso itm.VELVATIX_TB = UDR _
                            AndAlso itm.KEY_FIELDS.Trim = _udrl.Trim

                ' Any matching row counts as a duplicate.
                mExists = (_list.Count > 0)

            End Using
        End Sub

    End Class
#End Region
#Region "Interface IGenPartObject"
    Public Function CloneBO(newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return CloneUDRL(newId)
    End Function

    'Para poder llamar al método con un string paramétrico
    Public Function getBO1(id As String) As Object
        Return GetBO(id)
    End Function
    Private Function IGenPartObject_GetBO(id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(UDRL).ToString
    End Function


    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(UDRL).ToString.Leaf
    End Function

    ''' <summary>
    ''' Supplies the full UDRL info list for generic query screens.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return UDRLInfoList.GetUDRLInfoList
    End Function
#End Region
End Class
End Namespace
