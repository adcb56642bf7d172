' Keeps one reference record, keyed by a code, whose fourteen text values are stored as attributes
' of a single XML string in a shared velvatix_RFMSCs row. That row is picked out by the current BE
' code, the fixed table name "MDD" and the key. Shared factory methods create, fetch and delete
' through the CSLA data portal, and creation first asks ExistsCommand whether the key is already
' stored. Fetch parses the stored XML back into the fields, while insert and update both rebuild
' the XML from the fields and pass it to the same stored procedure. Each save and each server-side
' portal call clears the MDDInfoList cache, which Exists and myQueryList read from.
Imports velvatix.Helper
Imports System.Xml.Linq
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient

Namespace PI

''' <summary>
''' MDD  : SC
''' </summary>
<Serializable()> _
Public Class MDD
    Inherits Csla.BusinessBase(Of MDD) : Implements velvatix.Helper.IGenPartObject, IComparable

    ''' <summary>
    ''' Serves as the VELVATIX_TB value that separates this record type from others in the shared
    ''' table. It is also the resource key for the type's display name in error messages.
    ''' </summary>
    Private Const _SUNTB As String = "MDD"
    ''' <summary>
    ''' Filled in by the constructor from the current BE code. Every query and write filters on it,
    ''' so an object only reads and writes rows of the context it was created in.
    ''' </summary>
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Key of the record. It is set only by creation, fetch or cloning and has no property setter.
    ''' </summary>
    Private _mddCode As String = String.Empty
    ''' <summary>
    ''' The fourteen stored values are plain strings, including those named as dates. No parsing or
    ''' format check happens here beyond any regex the class schema supplies.
    ''' </summary>
    Private _icexMovDesc1 As String = String.Empty
    Private _icexMovDesc2 As String = String.Empty
    Private _icexMovDesc3 As String = String.Empty
    Private _icexMovDesc4 As String = String.Empty
    Private _icexMovDesc5 As String = String.Empty
    Private _icexMovDate1 As String = String.Empty
    Private _icexMovDate2 As String = String.Empty
    Private _icexMovDate3 As String = String.Empty
    Private _icexMovDate4 As String = String.Empty
    Private _icexMovDate5 As String = String.Empty
    Private _icexDoc1 As String = String.Empty
    Private _icexDoc2 As String = String.Empty
    Private _icexDoc3 As String = String.Empty
    Private _icexDoc4 As String = String.Empty
    ''' <summary>
    ''' Copied from the UPDATED column on fetch. The write path sends a fresh date value instead of
    ''' this one.
    ''' </summary>
    Private _updated As String = String.Empty

    ''' <summary>
    ''' Holds the last XML text read from PSM_DATA or built for a write.
    ''' </summary>
    Private _data As String = String.Empty

#Region "KeyField Name , Display Properties , IComparable Interface"
    ''' <summary>
    ''' KeyField 
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property MddCode() As String
        Get
            Return _mddCode
        End Get
    End Property

    ''' <summary>
    ''' Each setter follows the same pattern. CanWriteProperty(True) throws if writing is not
    ''' allowed, and Nothing is stored as an empty string. PropertyHasChanged runs only when the
    ''' value actually differs, so assigning the same text leaves IsDirty unchanged and triggers no
    ''' revalidation.
    ''' </summary>
    Public Property IcexMovDesc1() As String
        Get
            Return _icexMovDesc1
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            ' Keeps the backing field non-null, which the Equals call on the field relies on in
            ' every later set.
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDesc1.Equals(value) Then
                _icexMovDesc1 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDesc2() As String
        Get
            Return _icexMovDesc2
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDesc2.Equals(value) Then
                _icexMovDesc2 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDesc3() As String
        Get
            Return _icexMovDesc3
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDesc3.Equals(value) Then
                _icexMovDesc3 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDesc4() As String
        Get
            Return _icexMovDesc4
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDesc4.Equals(value) Then
                _icexMovDesc4 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDesc5() As String
        Get
            Return _icexMovDesc5
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDesc5.Equals(value) Then
                _icexMovDesc5 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDate1() As String
        Get
            Return _icexMovDate1
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDate1.Equals(value) Then
                _icexMovDate1 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDate2() As String
        Get
            Return _icexMovDate2
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDate2.Equals(value) Then
                _icexMovDate2 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDate3() As String
        Get
            Return _icexMovDate3
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDate3.Equals(value) Then
                _icexMovDate3 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDate4() As String
        Get
            Return _icexMovDate4
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDate4.Equals(value) Then
                _icexMovDate4 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexMovDate5() As String
        Get
            Return _icexMovDate5
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexMovDate5.Equals(value) Then
                _icexMovDate5 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexDoc1() As String
        Get
            Return _icexDoc1
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexDoc1.Equals(value) Then
                _icexDoc1 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexDoc2() As String
        Get
            Return _icexDoc2
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexDoc2.Equals(value) Then
                _icexDoc2 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexDoc3() As String
        Get
            Return _icexDoc3
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexDoc3.Equals(value) Then
                _icexDoc3 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property IcexDoc4() As String
        Get
            Return _icexDoc4
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _icexDoc4.Equals(value) Then
                _icexDoc4 = value
                Me.PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this as the object's identity, so two instances with the same key are treated as
    ''' the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _mddCode
    End Function

    ''' <summary>
    ''' Compares the trimmed key against the trimmed text of the argument, so the argument can be a
    ''' code string or any object whose ToString yields one. For example, key " A7 " against "A7"
    ''' gives 0, and key "A7" against "B1" gives -1. Ordering follows the VB string operators under
    ''' the project's Option Compare setting.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim p As String = IDObject.ToString
        Dim xc As String = p.Trim
        If Me._mddCode.Trim < xc Then Return -1
        If Me._mddCode.Trim > xc Then Return 1
        Return 0
    End Function

#End Region

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Rules come from the field list of ClassSchema(Of MDD) rather than being written here. A
    ''' required field gets StringRequired at priority 0, and a field with a pattern gets RegExMatch
    ''' at priority 1, so the required check comes first. One field can receive both rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each _tmp As BusinessRules.ClassField In BusinessRules.ClassSchema(Of MDD)._fieldList
            If _tmp.Required Then
                Me.ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _tmp.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(_tmp.RegexPattern) Then
                Me.ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(_tmp.FieldName, _tmp.RegexPattern), 1)
            End If
        Next
        MyBase.AddBusinessRules()
    End Sub

#Region "Factory Methods"

    ''' <summary>
    ''' Private, so instances come only from the factories, cloning or the data portal. It captures
    ''' the current BE code at construction.
    ''' </summary>
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Returns an unkeyed object without going through the data portal, so DataPortal_Create does
    ''' not run and no rules are checked.
    ''' </summary>
    Public Shared Function BlankMDD() As MDD
        Return New MDD()
    End Function

    ''' <summary>
    ''' The duplicate check is a database round trip through ExistsCommand, and an existing key
    ''' leads to BusinessRuleStop with the NOACCESS message. Otherwise DataPortal_Create runs
    ''' locally, sets the key as passed, untrimmed, and checks rules.
    ''' </summary>
    Public Shared Function NewMDD(ByVal pSdCode As String) As MDD
        If KeyDuplicated(pSdCode) Then velvatix.Helper.ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("NOACCESS"), velvatix.Helper.SatResourceProxy.ResStr(_SUNTB))
        Return DataPortal.Create(Of MDD)(New Criteria(pSdCode))
    End Function

    ''' <summary>
    ''' Trims surrounding spaces first, so " A7 " is created as "A7".
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As MDD
        Dim _ID As String = ID.Trim
        Return NewMDD(_ID)
    End Function

    ''' <summary>
    ''' Passes the code untrimmed to the fetch, where it must equal KEY_FIELDS exactly. GetBO trims
    ''' it first.
    ''' </summary>
    Public Shared Function GetMDD(ByVal pSdCode As String) As MDD
        Return DataPortal.Fetch(Of MDD)(New Criteria(pSdCode))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As MDD
        Dim _ID As String = ID.Trim
        Return GetMDD(_ID)
    End Function

    ''' <summary>
    ''' Deletes directly by key without loading the object.
    ''' </summary>
    Public Shared Sub DeleteMDD(ByVal pSdCode As String)
        DataPortal.Delete(New Criteria(pSdCode))
    End Sub

    ''' <summary>
    ''' Refuses an unchanged object with NOTDIRTY and an unsavable one, such as one with a broken
    ''' rule, with the INVALID message. It then commits pending edits with ApplyEdit and clears the
    ''' MDDInfoList cache before the base save runs the matching data portal operation.
    ''' </summary>
    Public Overrides Function Save() As MDD
        If Not Me.IsDirty Then Throw New Csla.Validation.ValidationException(velvatix.Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("INVALID"), velvatix.Helper.SatResourceProxy.ResStr(_SUNTB)))
        Me.ApplyEdit()
        MDDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Clone gives a deep copy, which is re-keyed with the trimmed ID. The copy is marked new so
    ''' its save goes to insert, then revalidated and committed with ApplyEdit. Unlike NewMDD, it
    ''' does not check whether the new key already exists.
    ''' </summary>
    Public Function CloneMDD(ByVal ID As String) As MDD
        Dim p As MDD = MyBase.Clone
        Dim _ID As String = ID.Trim

        p._mddCode = _ID

        p.MarkNew()

        p.ValidationRules.CheckRules()

        p.ApplyEdit()

        Return p

    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Carries the key across the data portal, so it must be serializable to reach a server.
    ''' </summary>
    <Serializable()> _
     Private Class Criteria
        Public _mddCode As String = String.Empty
        Public Sub New(ByVal pSdCode As String)
            _mddCode = pSdCode
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the caller's side, since it only sets the key and runs the rules
    ''' without touching the database.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _mddCode = criteria._mddCode
        ' validate the object's properties
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Only the first row matching the BE code, table name and exact key is used. If none matches,
    ''' nothing is assigned, and the object comes back with an empty key and empty fields.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using J_Context As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each _MDD As velvatix_RFMSC In (From _row In J_Context.DataContext.velvatix_RFMSCs _
                Where _row.VELVATIX_DB = _DTB _
                AndAlso _row.VELVATIX_TB = _SUNTB _
                AndAlso _row.KEY_FIELDS = criteria._mddCode)

                _mddCode = _MDD.KEY_FIELDS.Trim
                _updated = _MDD.UPDATED
                _data = _MDD.PSM_DATA.TrimEnd
                ' An empty PSM_DATA leaves every field at its empty default. In that case _data
                ' gets an empty element, so it still holds well-formed XML.
                If String.IsNullOrEmpty(_data) Then
                    _data = New XElement(XName.Get(_SUNTB), "").ToString
                    Exit For
                End If
                ' Values are read as attributes named after the backing fields, matching what
                ' DataPortal_Insert writes, and the root element's name is not checked. A missing
                ' attribute yields Nothing and goes through Helper.DNz with an empty default
                ' before trimming. Text that is not valid XML makes Parse throw.
                Dim myReader As XElement = XElement.Parse(_data)
                _icexMovDesc1 = Helper.DNz(myReader.@_icexMovDesc1, String.Empty).Trim
                _icexMovDesc2 = Helper.DNz(myReader.@_icexMovDesc2, String.Empty).Trim
                _icexMovDesc3 = Helper.DNz(myReader.@_icexMovDesc3, String.Empty).Trim
                _icexMovDesc4 = Helper.DNz(myReader.@_icexMovDesc4, String.Empty).Trim
                _icexMovDesc5 = Helper.DNz(myReader.@_icexMovDesc5, String.Empty).Trim
                _icexMovDate1 = Helper.DNz(myReader.@_icexMovDate1, String.Empty).Trim
                _icexMovDate2 = Helper.DNz(myReader.@_icexMovDate2, String.Empty).Trim
                _icexMovDate3 = Helper.DNz(myReader.@_icexMovDate3, String.Empty).Trim
                _icexMovDate4 = Helper.DNz(myReader.@_icexMovDate4, String.Empty).Trim
                _icexMovDate5 = Helper.DNz(myReader.@_icexMovDate5, String.Empty).Trim
                _icexDoc1 = Helper.DNz(myReader.@_icexDoc1, String.Empty).Trim
                _icexDoc2 = Helper.DNz(myReader.@_icexDoc2, String.Empty).Trim
                _icexDoc3 = Helper.DNz(myReader.@_icexDoc3, String.Empty).Trim
                _icexDoc4 = Helper.DNz(myReader.@_icexDoc4, String.Empty).Trim
                Exit For
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the whole XML from the current fields, trimmed, and passes it to
    ''' velvatix_RFMSC_InsertUpdate. The BE code, table name and trimmed key go with it. Every
    ''' attribute is written even when empty, so a later fetch finds each one.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using J_Context As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            _data = (New XElement(XName.Get("dt"), _
                New XAttribute("_icexMovDesc1", _icexMovDesc1.Trim), _
                New XAttribute("_icexMovDesc2", _icexMovDesc2.Trim), _
                New XAttribute("_icexMovDesc3", _icexMovDesc3.Trim), _
                New XAttribute("_icexMovDesc4", _icexMovDesc4.Trim), _
                New XAttribute("_icexMovDesc5", _icexMovDesc5.Trim), _
                New XAttribute("_icexMovDate1", _icexMovDate1.Trim), _
                New XAttribute("_icexMovDate2", _icexMovDate2.Trim), _
                New XAttribute("_icexMovDate3", _icexMovDate3.Trim), _
                New XAttribute("_icexMovDate4", _icexMovDate4.Trim), _
                New XAttribute("_icexMovDate5", _icexMovDate5.Trim), _
                New XAttribute("_icexDoc1", _icexDoc1.Trim), _
                New XAttribute("_icexDoc2", _icexDoc2.Trim), _
                New XAttribute("_icexDoc3", _icexDoc3.Trim), _
                New XAttribute("_icexDoc4", _icexDoc4.Trim))).ToString

            J_Context.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _SUNTB, _mddCode.Trim, "", Today.ToSunDate(), _data)
        End Using
    End Sub

    ''' <summary>
    ''' Update reuses the insert path, so both make the same stored procedure call and rewrite the
    ''' full XML.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes using the key the object currently holds.
        DataPortal_Delete(New Criteria(_mddCode))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using J_Context As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext

            ' The query is not run here. DeleteAllOnSubmit enumerates it, and SubmitChanges issues
            ' the deletes, removing every matching row, whether none or several.
            Dim deleteQuery = From _hd In J_Context.DataContext.velvatix_RFMSCs _
            Where _hd.VELVATIX_DB = _DTB _
                AndAlso _hd.VELVATIX_TB = _SUNTB _
                AndAlso _hd.KEY_FIELDS = criteria._mddCode _
            Select _hd

            J_Context.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(deleteQuery)
            J_Context.DataContext.SubmitChanges()
        End Using

    End Sub

    ''' <summary>
    ''' Runs after each data portal operation, fetch included. On the server side it clears the
    ''' MDDInfoList cache there, in addition to the clear in Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            MDDInfoList.InvalidateCache()
        End If

    End Sub

#End Region

#Region "Exists Command Object"

    ''' <summary>
    ''' Answers from the cached MDDInfoList rather than the database, so it can differ from
    ''' KeyDuplicated until that cache is cleared. The found item is discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal pSdCode As String) As Boolean
        Dim _id As String = pSdCode
        Dim result As MDDInfo = Nothing
        Return MDDInfoList.ContainsCode(_id, result)
    End Function

    ''' <summary>
    ''' Queries the database through ExistsCommand on the data portal, and NewMDD relies on this
    ''' answer.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pSdCode As String) As Boolean
        Dim t As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pSdCode))
        Return t.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand : Inherits Csla.CommandBase
        Public _DTB As String = String.Empty
        Public _mddCode As String = String.Empty
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property
        ''' <summary>
        ''' The BE code is captured on the caller's side and serialized with the command, so the
        ''' server checks the caller's context.
        ''' </summary>
        Public Sub New(ByVal pSdCode As String)
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
            _mddCode = pSdCode
        End Sub
        Protected Overrides Sub DataPortal_Execute()
            Using J_Context As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim rows As IQueryable(Of velvatix_RFMSC) = From _row In J_Context.DataContext.velvatix_RFMSCs _
                 Where _row.VELVATIX_DB = _DTB _
                And _row.VELVATIX_TB = _SUNTB _
                AndAlso _row.KEY_FIELDS = _mddCode.Trim
                ' The key is trimmed in the query, so a padded argument still matches a stored
                ' key.
                mExists = rows.Count > 0
            End Using
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' The IGenPartObject members let generic code clone, fetch, list and name this type without
    ''' knowing it.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneMDD(newId)
    End Function

    ''' <summary>
    ''' Routes through GetBO, so the id is trimmed before the fetch.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Function myCommands() As String() Implements IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(MDD).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(MDD).ToString.Leaf
    End Function

    ''' <summary>
    ''' The list comes from MDDInfoList, the same cache that saves clear.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return MDDInfoList.GetMDDInfoList
    End Function
End Class

End Namespace
