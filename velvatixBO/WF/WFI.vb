' Queues business objects for workflow. WFI stores one object, serialized to Base64, with its
' type, key, task, submitter, date and status in a table chosen by BE code. WFIInfo is a read-only
' row of the same table without the payload, and WFIInfoList keeps all those rows in a shared
' cache along with a dictionary keyed by id. SubmitObject serializes and saves a new WFI.
' BuildObject and WFIInfo.Construct fetch the row again and deserialize the payload. Table and
' procedure names take the BE code from the current context, and saving a WFI clears the list
' cache so the next read reloads the table.
Imports System.Security
Imports Csla.Validation
Imports System.Xml.Linq
Imports velvatix.Helper

Namespace WF

''' <summary>
''' One queued workflow item: a serialized business object with its type, key, task, submitter, date
''' and status. Rows live in velvatix_WF_ITM followed by the BE code, so each BE code has its own table.
''' </summary>
<Serializable()> _
    Public Class WFI
    Inherits Csla.BusinessBase(Of WFI)
    Implements IGenPartObject
    Implements IComparable

#Region " Attributes "
    ''' <summary>
    ''' BE code taken from the context when the instance is built. It is appended to every table and
    ''' procedure name, so the instance keeps using that code's table even if the context changes
    ''' later.
    ''' </summary>
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Set from the criteria on create and fetch. DataPortal_Insert overwrites it with the next
    ''' free number, so the stored id does not come from the caller.
    ''' </summary>
    Private _witId As Integer
    Private _objType As String = String.Empty
    Private _objKey As String = String.Empty
    ''' <summary>
    ''' Base64 text of the submitted object. WFIInfo does not carry it, so reading the payload needs
    ''' a full WFI fetch, as BuildObject and Construct do.
    ''' </summary>
    Private _objData As String = String.Empty
    Private _submitByEmpl As String = String.Empty
    ''' <summary>
    ''' The SmartDate's Text is filled from the integer SUBMIT_DATE column or from Today.ToSunDate,
    ''' and its DBValue is written back.
    ''' </summary>
    Private _submitDate As New SmartDate
    Private _witStatus As String = String.Empty
    Private _linkRef As String = String.Empty
    Private _task As String = String.Empty

    '''' Object lock object (necessary for thread safe id generation)
    Private _lockObj As New Object()

#End Region

#Region " Business Properties and Methods "
    ''' <summary>
    ''' Read-only id, flagged as a primary key for data-bound designers and returned by GetIdValue.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> Public ReadOnly Property WitId() As Integer
        Get
            Return _witId
        End Get
    End Property


    ''' <summary>
    ''' The setters below share one pattern. CanWriteProperty(True) checks write rights. Nothing
    ''' becomes an empty string, so Equals never receives null. PropertyHasChanged runs only on a
    ''' real change, which marks the object dirty and rechecks that property's rules.
    ''' </summary>
    Public Property ObjType() As String
        Get
            Return _objType
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _objType.Equals(value) Then
                _objType = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property ObjKey() As String
        Get
            Return _objKey
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _objKey.Equals(value) Then
                _objKey = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set by SubmitObject from the serialized object. BuildObject decodes the stored copy rather
    ''' than this value.
    ''' </summary>
    Public Property ObjData() As String
        Get
            Return _objData
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _objData.Equals(value) Then
                _objData = value
                PropertyHasChanged()
            End If
        End Set
    End Property


    Public Property SubmitByEmpl() As String
        Get
            Return _submitByEmpl
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _submitByEmpl.Equals(value) Then
                _submitByEmpl = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposed as text. The setter assigns through SmartDate.Text, so SmartDate parses the string.
    ''' </summary>
    Public Property SubmitDate() As String
        Get
            Return _submitDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _submitDate.Equals(value) Then
                _submitDate.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WitStatus() As String
        Get
            Return _witStatus
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _witStatus.Equals(value) Then
                _witStatus = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Matches the status against DONE with MatchesRegExp. The Boolean result is returned as the
    ''' text True or False because the property type is String. MarkedAsCompleted sets this status.
    ''' </summary>
    Public ReadOnly Property IsDone() As String
        Get
            Return _witStatus.MatchesRegExp("DONE", True)
        End Get
    End Property


    ''' <summary>
    ''' Holds the IDocLink reference when the submitted object implements that interface, otherwise
    ''' its ToString.
    ''' </summary>
    Public Property LinkRef() As String
        Get
            Return _linkRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _linkRef.Equals(value) Then
                _linkRef = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Task() As String
        Get
            Return _task
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _task.Equals(value) Then
                _task = value
                PropertyHasChanged()
            End If
        End Set
    End Property


    '    Key
    Protected Overrides Function GetIdValue() As Object
        Return _witId
    End Function


    ''' <summary>
    ''' Converts any argument to text and then to an integer before comparing, so an id number or a
    ''' numeric string both work. With _witId 5, comparing to "7" gives -1 and comparing to 5 gives
    ''' 0.
    ''' </summary>
    Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim toValue As String = IDObject.ToString
        Dim toValueInt As Integer = toValue.ToInteger
        If _witId < toValueInt Then Return -1
        If _witId > toValueInt Then Return +1
        Return 0
    End Function
#End Region 'Business Properties and Methods

#Region " Validation Rules "

    '''<summary>
    '''If you mark fields in the Table as Required or if you set them with properties
    '''in Helpers/BOHelper/ClassSchema, the framework generates the code for basic
    ''' validation of the object.
    '''</summary>

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Rules come from the ClassSchema field list rather than from per-property code. Required
    ''' fields get StringRequired, fields with a pattern get RegExMatch, and fields whose name is a
    ''' CATMAP code get ContainsLiveCode. The last argument is the CSLA rule priority (0, 1, 2), so
    ''' required checks come before pattern checks, and both before lookup checks.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        Dim F As ClassField
        For Each F In ClassSchema(Of WFI)._fieldList
            ''Add here additional validation rules...

            If F.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, F.FieldName, 0)
            If Not String.IsNullOrEmpty(F.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(F.FieldName, F.RegexPattern), 1)
            End If

            ' The field name itself is looked up as a CATMAP code. cat receives the entry, but
            ' only the found flag decides whether the rule is added.
            Dim LKD As String = F.FieldName
            Dim cat As CATMAPInfo = Nothing
            If CATMAPInfoList.ContainsCode(LKD, cat) Then
                ValidationRules.AddRule(AddressOf LOOKUPInfoList.ContainsLiveCode, F.FieldName, 2)
            End If

        Next


        MyBase.AddBusinessRules()
    End Sub

#End Region 'Validation Rules

#Region " Constructors "
    ''' <summary>
    ''' Private, so instances come only from the factories, SubmitObject or the data portal. The BE
    ''' code is fixed here for the instance's lifetime.
    ''' </summary>
    Private Sub New()
        '    prevents direct creation.
        '    use factory methods instead (CreateNew() or GetBO() methods)
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
#End Region 'Constructors

#Region " Factory Methods "
    ''' <summary>
    ''' Returns an unsaved object with id 0. No data portal create runs, so its rules have not been
    ''' checked yet.
    ''' </summary>
    Public Shared Function BlankWFI() As WFI
        Return New WFI
    End Function

    Public Shared Function NewWFI(ByVal pWitId As Integer) As WFI
        ' An id that already exists in the current BE code's table is refused with a
        ' SecurityException built from the NOACCESS text.
        If KeyDuplicated(pWitId) Then
            Throw New SecurityException(
            String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("WFI")))
        End If

        Return Csla.DataPortal.Create(Of WFI)(New Criteria(pWitId))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As WFI
        ' ID.Trim is converted implicitly to Integer, so non-numeric text throws an
        ' InvalidCastException here.
        Dim id_ As Integer = ID.Trim
        Return NewWFI(id_)
    End Function
#End Region 'Factory Methods

#Region " Get, Delete, Save and Clone methods "
    ''' <summary>
    ''' When no row matches, Fetch is never called and the fields keep their defaults, so the result
    ''' has id 0 instead of an error.
    ''' </summary>
    Public Overloads Shared Function GetWFI(ByVal pWitId As Integer) As WFI
        Return Csla.DataPortal.Fetch(Of WFI)(New Criteria(pWitId))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As WFI
        Dim id_ As Integer = ID.Trim
        Return GetWFI(id_)
    End Function

    Shared Sub DeleteWFI(ByVal pWitId As Integer)
        Csla.DataPortal.Delete(New Criteria(pWitId))
    End Sub

    ''' <summary>
    ''' Requires a dirty and valid object, otherwise throws ValidationException with NOTDIRTY or
    ''' INVALID. ApplyEdit commits any pending BeginEdit before saving. The shared list cache is
    ''' cleared before the portal call.
    ''' </summary>
    Public Overloads Overrides Function Save() As WFI
        If Not Me.IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))

        If Not Me.IsSavable Then
            Throw New ValidationException(
              String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WFI")))
        End If
        Me.ApplyEdit()

        WFIInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies this item under a new id and marks it new, so saving the clone goes through
    ''' DataPortal_Insert, where the id is replaced by the next free number. ID must be numeric
    ''' text.
    ''' </summary>
    Public Overloads Function CloneWFI(ByVal ID As String) As WFI
        Dim clon As WFI = Me.Clone()
        Dim OID As Integer = ID.Trim
        clon._witId = OID
        clon.MarkNew()
        clon.ApplyEdit()
        Return clon
    End Function

#End Region 'Get, Delete, Save and Clone methods

#Region " Data Access "
    ''' <summary>
    ''' RunLocal keeps this on the client with no database access. It only stores the id and
    ''' evaluates all rules, so a new object starts with its broken rules known.
    ''' </summary>
    <Csla.RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _witId = criteria._witId
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' The empty namespace only names a throwaway element whose Value joins the SQL pieces into
        ' one string.
        Dim X As XNamespace = ""
        Dim sqlText As XName = X.GetName("script")
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                ' XElement only joins the pieces into one text. With BE code ABC and id 5 the SQL
                ' is SELECT * FROM velvatix_WF_ITMABC WHERE WIT_ID=5.
                cm.CommandText = New XElement(sqlText,
                                       <![CDATA[
                                         SELECT * FROM velvatix_WF_ITM]]>, _DTB, _
                                        " WHERE WIT_ID=", criteria._witId).Value.Trim

                ' SafeDataReader returns defaults for database nulls. Only the first row is read.
                Using dr = New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    If dr.Read Then Fetch(dr)
                End Using
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' TrimEnd strips the padding of fixed-width columns. MarkOld flags the object as persisted and
    ''' clean, so its next Save updates instead of inserting.
    ''' </summary>
    Private Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)
        _witId = dr.GetInt32("WIT_ID")
        _objType = dr.GetString("OBJ_TYPE").TrimEnd
        _objKey = dr.GetString("OBJ_KEY").TrimEnd
        _objData = dr.GetString("OBJ_DATA").TrimEnd
        _submitByEmpl = dr.GetString("SUBMIT_BY_EMPL").TrimEnd
        ' The integer column is converted to text and parsed by SmartDate.Text.
        _submitDate.Text = dr.GetInt32("SUBMIT_DATE")
        _witStatus = dr.GetString("WIT_STATUS").TrimEnd
        _linkRef = dr.GetString("LINK_REF").TrimEnd
        _task = dr.GetString("TASK").TrimEnd
        MarkOld()
    End Sub

    ''' <summary>
    ''' The id lookup and the insert run back to back on one connection, under a SyncLock on this
    ''' instance's lock object.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Dim X As XNamespace = ""
        Dim sqlText As XName = X.GetName("scr")

        '    Note: make this call thread safe for ID generation
        SyncLock _lockObj
            Using cn As ConnectionManager = ConnectionManager.GetManager
                ' Whatever id the object held before is replaced here.
                _witId = GetNextID(cn.Connection)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    ' Procedure name is velvatix_WFI, the BE code and _InsertUpdate, e.g.
                    ' velvatix_WFIABC_InsertUpdate.
                    cm.CommandText = New XElement(sqlText,
                                                 "velvatix_WFI", _DTB, "_InsertUpdate").Value
                    ' Insert and DataPortal_Update call the same InsertUpdate procedure with the
                    ' same parameters.
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' The next id is the highest WIT_ID in the BE code's table plus one. For an empty table the
    ''' scalar is DBNull and DNz is given 0 as its fallback, so the first id is 1.
    ''' </summary>
    Private Function GetNextID(ByVal cn As SqlClient.SqlConnection) As Integer
        Dim X As XNamespace = ""
        Dim sqlText As XName = X.GetName("Script")

        Using cm As SqlClient.SqlCommand = cn.CreateCommand
            cm.CommandType = CommandType.Text

            cm.CommandText = New XElement(sqlText, _
                  "SELECT MAX(WIT_ID) FROM  velvatix_WF_ITM", _DTB _
             ).Value.Trim

            ' With ids 3 and 8 in the table, MAX gives 8 and the new id is 9.
            Dim Max As Integer = StrUtilities.DNz(cm.ExecuteScalar, 0).ToInteger + 1

            Return Max
        End Using
    End Function

    ''' <summary>
    ''' Strings are trimmed on both ends before writing. The date goes out as SmartDate.DBValue,
    ''' which is DBNull for an empty date.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@WIT_ID", _witId)
        cm.Parameters.AddWithValue("@OBJ_TYPE", _objType.Trim)
        cm.Parameters.AddWithValue("@OBJ_KEY", _objKey.Trim)
        cm.Parameters.AddWithValue("@OBJ_DATA", _objData.Trim)
        cm.Parameters.AddWithValue("@SUBMIT_BY_EMPL", _submitByEmpl.Trim)
        cm.Parameters.AddWithValue("@SUBMIT_DATE", _submitDate.DBValue)
        cm.Parameters.AddWithValue("@WIT_STATUS", _witStatus.Trim)
        cm.Parameters.AddWithValue("@LINK_REF", _linkRef.Trim)
        cm.Parameters.AddWithValue("@TASK", _task.Trim)
    End Sub

    ''' <summary>
    ''' Unlike insert, keeps the current _witId and takes no lock.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Dim X As XNamespace = ""
        Dim sqlText As XName = X.GetName("scr")

        Using cn As ConnectionManager = ConnectionManager.GetManager

            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = New XElement(sqlText,
                                             "velvatix_WFI", _DTB, "_InsertUpdate").Value

                AddInsertParameters(cm)

                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deleting a loaded object reuses the criteria delete with its own id.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_witId))
    End Sub

    ''' <summary>
    ''' Deleting an id that has no row runs without error and affects nothing.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Dim X As XNamespace = ""
        Dim sqlText As XName = X.GetName("SqlText")

        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand

                cm.CommandType = CommandType.Text
                ' With BE code ABC and id 5 the text is DELETE velvatix_WF_ITMABC  WHERE WIT_ID = 5.
                cm.CommandText = New XElement(sqlText, "DELETE velvatix_WF_ITM", _DTB,
                                           "  WHERE WIT_ID = ", criteria._witId).Value.Trim
                cm.ExecuteNonQuery()

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs after each data portal call. Only when it executes on the server is the shared list
    ''' cache cleared, so lists reload after a save or a delete. The client side relies on Save
    ''' clearing it.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            WFIInfoList.InvalidateCache()
        End If
    End Sub


    ''' <summary>
    ''' The text id goes through ToInteger before the count query.
    ''' </summary>
    Public Shared Function Exists(ByVal pWitId As String) As Boolean
        Return KeyDuplicated(pWitId.ToInteger)
    End Function

    ''' <summary>
    ''' Shared, so it reads the BE code from the current context rather than _DTB. Returns true when
    ''' at least one row has this id. The XML literal's Value joins the embedded values into the SQL
    ''' text.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pWitId As Integer) As Boolean
        Dim s As String = <SqlText>SELECT COUNT(WIT_ID) FROM velvatix_WF_ITM<%= Context.velvatixContext.CurrentBECode %> WHERE WIT_ID=<%= pWitId %></SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(s, "") > 0
    End Function
#End Region 'Data Access

#Region "   IGenpartObject Implementation "


    ''' <summary>
    ''' Resolves id text the same way GetBO does.
    ''' </summary>
    Public Function GetBusinessObject(ByVal id As String) As Object Implements IGenPartObject.getBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Implementation de list des commandes accedant 
    ''' 1) au BO support
    ''' 2) à tous les elts du BO
    ''' recopier cette fonction en modifiant la sub appelee dans chacune des classes
    ''' </summary>
    ''' <returns></returns>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Action.StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName

        Return GetType(WFI).ToString

    End Function

    Public Function myName() As String Implements IGenPartObject.myName

        Return GetType(WFI).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return WFIInfoList.GetWFIInfoList()
    End Function

    ''' <summary>
    ''' Fetches the row again by this item's id and deserializes its stored payload, so unsaved
    ''' edits to ObjData are not used. The object comes back typed as Object.
    ''' </summary>
    Public Function BuildObject() As Object
        Dim wfiItem = GetWFI(Me._witId)
        Dim ser As String = wfiItem.ObjData
        Dim obj As Object = ser.Base64DeSerializer
        Return obj
    End Function

    ''' <summary>
    ''' Records the object's type name and ToString as key, serializes it, stamps today's date and
    ''' the current employee code, then saves. The WFI returned is the one Save gives back, carrying
    ''' the id assigned on insert.
    ''' </summary>
    Public Shared Function SubmitObject(ByVal obj As Csla.Core.BusinessBase, ByVal pTask As String) As WFI
        Dim NewWFI As New WFI
        With NewWFI
            .ObjType = obj.GetType.ToString
            .ObjKey = obj.ToString
            ' ApplyEdit commits any edit in progress, so the serialized payload holds the current
            ' values.
            obj.ApplyEdit()
            .ObjData = obj.Base64Serializer
            .SubmitDate = Today.ToSunDate
            .SubmitByEmpl = Context.velvatixContext.EmplCode
            .Task = pTask
            ' Objects without IDocLink fall back to ToString, the same text as ObjKey.
            If TypeOf obj Is IDocLink Then
                .LinkRef = DirectCast(obj, IDocLink).Get_DOL_Reference
            Else
                .LinkRef = obj.ToString
            End If
        End With

        ' Save throws if the new item is invalid, in which case nothing is queued.
        Return NewWFI.Save

    End Function


    ''' <summary>
    ''' Saves only when savable. If the status was already DONE, the setter changes nothing,
    ''' IsSavable is false, and neither a save nor an exception happens. An invalid item is left
    ''' unsaved in the same quiet way.
    ''' </summary>
    Public Sub MarkedAsCompleted()
        WitStatus = "DONE"
        If IsSavable Then Save()
    End Sub


#End Region 'IGenpartObject Implementation

#Region " Criteria "
    ''' <summary>
    ''' Serializable so it can cross the data portal. It carries only the id.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _witId As Integer
        Public Sub New(ByVal pWitId As Integer)
            _witId = pWitId
        End Sub

    End Class
#End Region 'Criteria

End Class 'WFI


''' <summary>
''' Read-only row of the workflow table without OBJ_DATA. It is created from a reader during the
''' WFIInfoList fetch, or as an empty placeholder.
''' </summary>
<Serializable()> _
    Public Class WFIInfo
    Inherits Csla.ReadOnlyBase(Of WFIInfo)
    Implements IComparable
    Implements IInfo

#Region " Attributes "

    Private _witId As Integer
    Private _objType As String = String.Empty
    Private _objKey As String = String.Empty
    Private _submitByEmpl As String = String.Empty
    Private _submitDate As New SmartDate
    Private _witStatus As String = String.Empty
    Private _linkRef As String = String.Empty
    Private _task As String = String.Empty

#End Region 'Attributes

#Region " Business Properties and Methods "
    Public ReadOnly Property WitId() As Integer
        Get
            Return _witId
        End Get
    End Property

    Public ReadOnly Property ObjType() As String
        Get
            Return _objType
        End Get
    End Property

    Public ReadOnly Property ObjKey() As String
        Get
            Return _objKey
        End Get
    End Property

    Public ReadOnly Property SubmitByEmpl() As String
        Get
            Return _submitByEmpl
        End Get
    End Property

    Public ReadOnly Property SubmitDate() As String
        Get
            Return _submitDate.Text
        End Get
    End Property

    Public ReadOnly Property WitStatus() As String
        Get
            Return _witStatus
        End Get
    End Property

    Public ReadOnly Property LinkRef() As String
        Get
            Return _linkRef
        End Get
    End Property

    Public ReadOnly Property Task() As String
        Get
            Return _task
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _witId
    End Function

    ''' <summary>
    ''' Same ordering as WFI.CompareTo, but the text is trimmed before conversion: with id 4,
    ''' comparing to " 4 " gives 0.
    ''' </summary>
    Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim toValue As String = IDObject.ToString
        Dim toValueInt As Integer = toValue.Trim.ToInteger
        If _witId < toValueInt Then Return -1
        If _witId > toValueInt Then Return +1
        Return 0
    End Function

#Region "IInfo"
    ''' <summary>
    ''' The id converted to text. GetWFIDic uses it as the dictionary key.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _witId
        End Get
    End Property
    ''' <summary>
    ''' Lookups show the object type as LookUp and the object key as Description.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _objType
        End Get
    End Property
#End Region 'IInfo

#End Region 'Business Properties and Methods

#Region "IHcInfo"
    Public Overloads ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _objKey
        End Get
    End Property
    ''' <summary>
    ''' Clears the shared list cache, not just this row.
    ''' </summary>
    Public Sub InvalidateCache()
        WFIInfoList.InvalidateCache()
    End Sub

#End Region 'IHcInfo

    ''' <summary>
    ''' This row has no payload, so the full WFI is fetched by id and its ObjData is deserialized.
    ''' </summary>
    Public Function Construct() As Object
        Dim wfiItem = WFI.GetWFI(Me._witId)
        Dim ser As String = wfiItem.ObjData
        Dim obj As Object = ser.Base64DeSerializer
        Return obj
    End Function

#Region " Constructores "

    Friend Shared Function GetWFIInfo(ByVal dr As Csla.Data.SafeDataReader) As WFIInfo
        Return New WFIInfo(dr)
    End Function
    ''' <summary>
    ''' Placeholder holding only the id. ContainsCode hands it back for unknown ids, so callers get
    ''' empty fields instead of Nothing.
    ''' </summary>
    Friend Shared Function EmptyWFIInfo(Optional ByVal pWitId As Integer = 0) As WFIInfo
        Dim NEW_WFIInfo As New WFIInfo
        With NEW_WFIInfo
            ._witId = pWitId
        End With
        Return NEW_WFIInfo
    End Function

    ''' <summary>
    ''' Reads the same columns as WFI.Fetch except OBJ_DATA.
    ''' </summary>
    Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
        _witId = dr.GetInt32("WIT_ID")
        _objType = dr.GetString("OBJ_TYPE").TrimEnd
        _objKey = dr.GetString("OBJ_KEY").TrimEnd
        _submitByEmpl = dr.GetString("SUBMIT_BY_EMPL").TrimEnd
        _submitDate.Text = dr.GetInt32("SUBMIT_DATE").ToString
        _witStatus = dr.GetString("WIT_STATUS").TrimEnd
        _linkRef = dr.GetString("LINK_REF").TrimEnd
        _task = dr.GetString("TASK").TrimEnd
    End Sub

    Private Sub New()
    End Sub

#End Region 'Constructores

End Class 'WFIInfo


''' <summary>
''' Holds every row of one BE code's table. The list and a dictionary by code are cached in shared
''' fields and rebuilt when cleared or when the current BE code changes.
''' </summary>
<Serializable()> _
    Public Class WFIInfoList
    Inherits Csla.ReadOnlyListBase(Of WFIInfoList, WFIInfo)
    Implements IQueryWorkSheet

#Region " Shared Factory Business Methods "
    ''' <summary>
    ''' These shared fields serve every caller in the process. _DTB records which BE code the cached
    ''' list was loaded for.
    ''' </summary>
    Private Shared _list As WFIInfoList
    Private Shared _wfiDic As Dictionary(Of String, WFIInfo)
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Exports items whose ids fall in the inclusive range to an XML file. Each full WFI is
    ''' fetched, so ObjData is included. Returns the number of rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, _
  ByVal Code_To As String, ByVal FileName As String) As Integer

        Dim MyData As New DataTable(GetType(WFI).ToString)
        Dim MyObjectAdapter As New Csla.Data.ObjectAdapter

        For Each Mine In GetWFIInfoList()
            ' Ids compare as numbers: with From 1 and To 10, code 3 is included and code 20 is not.
            If Mine.WitId >= Code_From.ToInteger AndAlso Mine.WitId <= Code_To.ToInteger Then
                ' ObjectAdapter adds one row per object, with a column per public property,
                ' including the CSLA state properties removed below.
                MyObjectAdapter.Fill(MyData, WFI.GetBO(Mine.ToString))
            End If
        Next

        ' Any exception while removing columns is ignored, and the export continues.
        Try
            MyData.Columns.Remove("IsNew")
            MyData.Columns.Remove("IsValid")
            MyData.Columns.Remove("IsSavable")
            MyData.Columns.Remove("IsDeleted")
            MyData.Columns.Remove("IsDirty")
            MyData.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        ' Attribute mapping writes each property as an attribute of its row element rather than as
        ' a child element.
        For Each MCol As DataColumn In MyData.Columns
            MCol.ColumnMapping = MappingType.Attribute
        Next

        MyData.WriteXml(FileName)
        Return MyData.Rows.Count

    End Function

    ''' <summary>
    ''' Clears the cache first so the report reads fresh rows. The infos are then shredded into one
    ''' DataTable, returned inside a list.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()

        Dim infos As List(Of WFIInfo) = GetWFIInfoList.ToList

        Dim myAdapter_i As New ObjectShredder(Of WFIInfo)
        Dim ListOfDTBs As New List(Of DataTable)
        ListOfDTBs.Add(myAdapter_i.Shred(infos, Nothing, LoadOption.OverwriteChanges))
        Return ListOfDTBs
    End Function

    ''' <summary>
    ''' Runs when the data portal builds the list, and resets the shared _DTB from the current
    ''' context.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Never returns Nothing: an unknown id yields an empty info holding just that id.
    ''' </summary>
    Public Shared Function GetWFIInfo(ByVal pWitId As Integer) As WFIInfo
        Dim RetInfo As WFIInfo = WFIInfo.EmptyWFIInfo(pWitId)
        ContainsCode(pWitId, RetInfo)
        Return RetInfo
    End Function

    Public Shared Function GetDescription(ByVal pWitId As Integer) As String
        Return GetWFIInfo(pWitId).Description
    End Function

    ''' <summary>
    ''' Reloads when nothing is cached or the BE code differs from the one loaded. The dictionary is
    ''' dropped so it is rebuilt from the new list. With ABC cached and the context now on XYZ, the
    ''' next call fetches XYZ's table.
    ''' </summary>
    Public Shared Function GetWFIInfoList() As WFIInfoList
        If _list Is Nothing Or Not (_DTB = Context.velvatixContext.CurrentBECode) Then
            _DTB = Context.velvatixContext.CurrentBECode
            _wfiDic = Nothing
            _list = Csla.DataPortal.Fetch(Of WFIInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function

    ''' <summary>
    ''' The next access to the list or the dictionary reloads from the database.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
        _wfiDic = Nothing
    End Sub

    ''' <summary>
    ''' When the id is cached, RetInfo gets the cached info and the result is True. Otherwise
    ''' RetInfo is an empty info with that id and the function returns its default, False. The
    ''' Integer id is converted to the String key of the dictionary.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pWitId As Integer, Optional ByRef RetInfo As WFIInfo = Nothing) As Boolean
        RetInfo = WFIInfo.EmptyWFIInfo(pWitId)
        If GetWFIDic().ContainsKey(pWitId) Then
            RetInfo = GetWFIDic().Item(pWitId)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Rule-method form of the lookup. It reads the property by name through late binding and
    ''' treats an empty value as valid. Otherwise the value must be a cached id, and the NOSUCHITEM
    ''' text is set when it is not. A non-numeric value makes CInt throw.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim PropertyValue As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(PropertyValue) Then Return True
        Dim ival As Integer = CInt(PropertyValue)
        Dim info As WFIInfo = Nothing
        If ContainsCode(ival, info) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("WFI"), PropertyValue)
        Return False
    End Function

#End Region 'Shared Factory Business Methods 

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria

    End Class

    ''' <summary>
    ''' Loads every row of the BE code's table. List events stay off and the read-only flag is
    ''' lifted only while rows are added, then both are restored.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Dim X As XNamespace = ""
        Dim sqlText As XName = X.GetName("script")

        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        ' Opens its own SqlConnection here, unlike WFI, which goes through ConnectionManager.
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = New XElement(sqlText,
                               <![CDATA[
                                         SELECT * FROM velvatix_WF_ITM]]>, _DTB).Value.Trim

                Using dr = New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    Dim obj As WFIInfo
                    While dr.Read()
                        obj = WFIInfo.GetWFIInfo(dr)
                        Me.Add(obj)
                    End While
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Built lazily from the cached list. GetWFIInfoList is called first, so a BE code change has
    ''' already reset _wfiDic before this check. Two rows with the same id would make Add throw.
    ''' </summary>
    Private Shared Function GetWFIDic() As Dictionary(Of String, WFIInfo)
        Dim list As WFIInfoList = GetWFIInfoList()
        If _wfiDic Is Nothing OrElse Not (_DTB = Context.velvatixContext.CurrentBECode) Then
            _wfiDic = New Dictionary(Of String, WFIInfo)
            For Each info As WFIInfo In list
                _wfiDic.Add(info.Code, info)
            Next
        End If
        Return _wfiDic
    End Function

#End Region 'Data Access

#Region " IQueryWorkSheet Implementation "

    ''' <summary>
    ''' Fonction d'usage generique (interface)
    ''' </summary>
    ''' <param name="shortcut">nom usuel de la fonction</param>
    ''' <returns>nom resourcer, uniquement le nom de la fonction</returns>
    ''' <remarks>ce nom sera complete ensuite avec le nom du type</remarks>
    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Action.CommandOf(shortcut)
    End Function
    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns>nous renvoie le nom STANDARD de l'icône a placer dans la commandebar 
    ''' l'icône sera 16x16 et au format GIF. la classe WorkBench ira chercher UNIQUEMENT
    ''' dans ses propres resources ( depuis 0.9.10.90)</returns>
    ''' <remarks>jusqu'à la 0.9.10.89 la classe isolée fournissait l'objet, depuis elle ne 
    ''' fournit plus que le NOM de l'icône.</remarks>
    ''' ----------------------------------------------------------------------------------

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        ' Icon name and isolated file name are fixed strings for this list.
        Return "WFI"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "WFI_LIST"
    End Function
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return Action.StandardReferenceCommands()
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return GetType(WFI).ToString
    End Function
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        ' *** not applicable for reference tables 
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub

#End Region 'IQueryWorkSheet Implementation

End Class 'WFIInfoList

End Namespace
