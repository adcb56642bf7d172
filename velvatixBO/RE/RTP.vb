' Business object for one room type record, keyed by its room type code and scoped to the business
' entity code (DTB) and site read from velvatixContext when the object is constructed. Shared
' factory methods go through DataPortal to the Create, Fetch and Delete handlers below; fetch and
' delete use a LINQ data context, while insert and update both run the same stored procedure.
' Objects can be read from and written to XML, with the image bytes carried as Base64. Save clears
' the RTPInfoList cache, and the server clears it again after each data portal call. KeyDuplicated
' asks the database through ExistsCommand, whereas Exists only consults the cached info list.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports System.Data.Linq
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports System.Linq.Expressions
Imports velvatix.BO.DataAccess
Imports velvatix.Helper.Action

Namespace RE
<Serializable()> _
Public Class RTP
    Inherits BusinessBase(Of RTP)
    Implements IGenPartObject, IComparable, IDocLink, IXML

#Region " Properties "

    ''' <summary>
    ''' _DTB and _SITE are set in the private constructor and never exposed; fetch and delete filter
    ''' on them, and insert passes them to the stored procedure.
    ''' </summary>
    Dim _DTB As String = String.Empty
    Dim _SITE As String = String.Empty
    Dim _roomType As String = String.Empty

    ''' <summary>
    ''' The key is read-only to callers; it is assigned only in DataPortal_Create, DataPortal_Fetch
    ''' and CloneRTP.
    ''' </summary>
    <DataObjectField(True, False)>
    Public ReadOnly Property RoomType() As String
        Get
            Return _roomType
        End Get
    End Property

    Private _lookup As String = String.Empty
    Public Property Lookup() As String
        Get
            CanReadProperty(True)
            Return _lookup
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            ' Nothing is turned into an empty string so that Equals and the later Trim in
            ' AddInsertParameters cannot fail; assigning the current value again does not mark the
            ' object dirty.
            If value Is Nothing Then value = String.Empty
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _descriptn As String = String.Empty
    Public Property Descriptn() As String
        Get
            CanReadProperty(True)
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _img As Byte()
    Public Property Img() As Byte()
        Get
            CanReadProperty(True)
            Return _img
        End Get
        Set(ByVal Value As Byte())
            CanWriteProperty(True)
            ' Array Equals compares references, so a different array with the same bytes still
            ' counts as a change, and any assignment while _img is Nothing also calls
            ' PropertyHasChanged.
            If _img Is Nothing OrElse Not _img.Equals(Value) Then
                _img = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two instances with the same room type are
    ''' treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _roomType
    End Function

#Region " Comparable "

    ''' <summary>
    ''' Both sides are trimmed before the VB string comparison, so a room type of "DBL " compared
    ''' with " DBL" returns 0.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim vCString As String = IDObject.ToString()
        Dim vTrimmedString As String = vCString.Trim()
        If _roomType.Trim() < vTrimmedString Then
            Return -1
        ElseIf _roomType.Trim() > vTrimmedString Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#End Region

#Region " XML "

    ''' <summary>
    ''' ImportRTP is used instead of NewRTP(String), so no duplicate check runs and an existing room
    ''' type can be imported. A missing RoomType attribute becomes an empty key through Nz. Lookup
    ''' and Descriptn go through their setters and mark the object dirty, but Img is written
    ''' straight to the field.
    ''' </summary>
    Public Shared Function NewRTP(ByVal pXElement As XElement) As RTP

        Dim vBo As RTP = RTP.ImportRTP(Nz(pXElement.AttributeValue("RoomType"), String.Empty))

        vBo.Lookup = pXElement.AttributeValue("Lookup")
        vBo.Descriptn = pXElement.AttributeValue("Descriptn")

        Dim vIMG As String = pXElement.AttributeValue("Img")
        ' An empty or absent Img attribute gives Nothing, which matches ToXMLRow writing an empty
        ' string when there is no image.
        If Not String.IsNullOrEmpty(vIMG) Then
            vBo._img = Convert.FromBase64String(vIMG)
        Else
            vBo._img = Nothing
        End If

        Return vBo

    End Function

    Friend Shared Function NewRTPs(ByVal pXDoc As XDocument) As List(Of RTP)

        Dim vList As List(Of RTP) = New List(Of RTP)
        If pXDoc Is Nothing Then Return vList

        ' Descendants finds RTP elements at any depth. The first element that fails rethrows with
        ' its room type in the message, so the caller gets no partial list.
        For Each vXElement In From element In pXDoc.Descendants("RTP")
            Try
                Dim vBo As RTP = RTP.NewRTP(vXElement)
                If Not vBo Is Nothing Then vList.Add(vBo)
            Catch ex As Exception
                Throw New Exception("Import property " & vXElement.AttributeValue("RoomType") & " failed. " & ex.Message, ex)
            End Try
        Next
        Return vList

    End Function

    Public Shared Function NewRTPs(ByVal IFileName As String) As List(Of RTP)
        ' Both file checks run before XDocument.Load, so an empty name or a missing file is
        ' reported through BusinessRuleStop.
        If String.IsNullOrEmpty(IFileName) Then BusinessRuleStop("File name is empty")
        If Not My.Computer.FileSystem.FileExists(IFileName) Then BusinessRuleStop("File Not Found")
        Dim vXdoc As XDocument = XDocument.Load(IFileName)
        Return NewRTPs(vXdoc)
    End Function

    Public Function ToXMLRow() As XElement Implements IXML.ToXMLRow
        ' The output uses the same attribute names that NewRTP(XElement) reads, so a row written
        ' here can be imported back.
        Return <RTP RoomType=<%= RoomType %>
                   Lookup=<%= Lookup %>
                   Descriptn=<%= Descriptn %>
                   Img=<%= If(Img Is Nothing, String.Empty, Convert.ToBase64String(Img)) %>
               ><%= "" %></RTP>
    End Function

#End Region

#Region " Reports "

    Public Function GetMyReportDataset() As List(Of System.Data.DataTable)

        Dim lResult As New List(Of System.Data.DataTable)

        Dim vTable As DataTable = Nothing

        Dim strScript As String = String.Empty

        ' Each value has its single quotes doubled before it is placed in the SQL text; for
        ' example, a room type of O'NE becomes 'O''NE'. The XML literal only assembles the string,
        ' and Value.Trim takes it back out.
        Dim vXScript As XElement = <script><%=
                                           "SELECT * FROM velvatix_REM_ROOM_TYPE WHERE DTB = '" _
                                           & velvatixContext.CurrentBECode().Replace("'", "''") _
                                           & "' AND SITE='" _
                                           & velvatixContext.MySite().Replace("'", "''") _
                                           & "' AND ROOM_TYPE='" _
                                           & _roomType.Replace("'", "''") & "' " & vbCrLf _
                                   %></script>

        strScript = vXScript.Value.Trim

        vTable = SQLCommander.Extract(strScript, "", 0)

        ' The table is named "RTP" and returned as the only item in the list.
        vTable.TableName = "RTP"

        lResult.Add(vTable)

        Return lResult

    End Function

#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()
    End Sub

    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        ' Rules come from the ClassSchema field list: required fields get StringRequired with
        ' priority 0, and fields with a regex pattern get RegExMatch with priority 1.
        For Each vClassField As ClassField In ClassSchema(Of RTP)._fieldList
            If vClassField.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, vClassField.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(vClassField.RegexPattern) Then
                ValidationRules.AddRule( _
                            AddressOf CommonRules.RegExMatch, _
                            New CommonRules.RegExRuleArgs(vClassField.FieldName, vClassField.RegexPattern), _
                            1)
            End If
        Next

        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Business Methods "

    ''' <summary>
    ''' DTB and site are captured once here, so later fetches, deletes and inserts on this instance
    ''' use these values and do not read the context again.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode()
        _SITE = velvatixContext.MySite()
    End Sub

    ''' <summary>
    ''' BlankRTP does not go through DataPortal, so the room type stays empty and no rules are
    ''' checked.
    ''' </summary>
    Public Shared Function BlankRTP() As RTP
        Return New RTP()
    End Function

    Public Shared Function NewRTP(ByVal pRoomType As String) As RTP
        ' The duplicate check asks the database through ExistsCommand, and an existing key raises
        ' a SecurityException with the NOACCESS message rather than a validation error.
        If KeyDuplicated(pRoomType) Then
            Throw New System.Security.SecurityException( _
                  String.Format(ResStr("NOACCESS"), ResStr("RTP")))
        End If
        Return DataPortal.Create(Of RTP)(New Criteria(pRoomType))
    End Function

    Public Shared Function ImportRTP(ByVal pRoomType As String) As RTP
        Return DataPortal.Create(Of RTP)(New Criteria(pRoomType))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As RTP
        ' NewBO and GetBO trim the ID, but NewRTP and GetRTP pass it on as given.
        Dim newID As String = ID.Trim()
        Return NewRTP(newID)
    End Function

    Public Shared Function GetRTP(ByVal pRoomType As String) As RTP
        ' If no row matches, the fetch loop runs zero times and the returned object keeps its
        ' empty defaults.
        Return DataPortal.Fetch(Of RTP)(New Criteria(pRoomType))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As RTP
        Dim newID As String = ID.Trim()
        Return GetRTP(newID)
    End Function

    Public Shared Sub DeleteRTP(ByVal pRoomType As String)
        DataPortal.Delete(New Criteria(pRoomType))
    End Sub

    Public Overrides Function Save() As RTP

        ' Save refuses an unchanged or invalid object. ApplyEdit commits any open edit levels
        ' before the base save runs.
        If Not Me.IsDirty Then
            Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        End If

        If Not Me.IsSavable Then
            Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("RTP")))
        End If

        Me.ApplyEdit()

        ' tell the RTPInfoList that it is no longer valid
        ' since this item has changed
        RTPInfoList.InvalidateCache()

        ' The cache has already been cleared at this point, so it is invalidated even when the
        ' base save fails.
        Return MyBase.Save()

    End Function

    Public Function CloneRTP(ByVal ID As String) As RTP
        Dim theClone As RTP = Me.Clone()
        ' The new key is trimmed and checked for duplicates before it is assigned to the copy.
        Dim sID As String = ID.Trim()
        ' As in NewRTP, an existing key throws a SecurityException with the NOACCESS message.
        If KeyDuplicated(sID) Then
            Throw New System.Security.SecurityException( _
                  String.Format(ResStr("NOACCESS"), ResStr("RTP")))
        End If
        theClone._roomType = sID
        ' MarkNew makes the next save go through DataPortal_Insert.
        theClone.MarkNew()
        ' Rules are checked again because the key on the copy has changed.
        theClone.ValidationRules.CheckRules()
        theClone.ApplyEdit()
        Return theClone
    End Function

    ''' <summary>
    ''' Criteria carries the room type into the DataPortal handlers and is serializable so it can
    ''' travel to a remote data portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        Public _roomType As String = String.Empty

        Public Sub New(ByVal pRoomType As String)
            _roomType = pRoomType
        End Sub

    End Class

#End Region

#Region " Data Access "

    ' called to create a new object
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ' Because of RunLocal, create runs where it is called and makes no database access; it
        ' only sets the key and runs the rules.
        _roomType = criteria._roomType

        ValidationRules.CheckRules()
    End Sub

    ' called to retrieve an existing object
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cm = ContextManager(Of REDataContext).GetDataContext()
            ' The criteria key is compared untrimmed, and the column values are trimmed when they
            ' are loaded. If several rows matched, the last one read would win.
            Dim lResults = From _RTP In cm.DataContext.velvatix_REM_ROOM_TYPEs _
                           Where _RTP.DTB = _DTB _
                           AndAlso _RTP.SITE = _SITE _
                           AndAlso _RTP.ROOM_TYPE = criteria._roomType
            For Each row In lResults
                _roomType = row.ROOM_TYPE.Trim()

                _lookup = row.LOOKUP.Trim()

                _descriptn = row.DESCRIPTN.Trim()

                ' A NULL IMG column leaves _img as it was, which is Nothing on a fresh instance.
                If Not row.IMG Is Nothing Then
                    _img = row.IMG.ToArray()
                End If
            Next
        End Using
    End Sub

    ' called to insert a new object
    Protected Overrides Sub DataPortal_Insert()

        Using cn As ConnectionManager = ConnectionManager.GetManager

            ' the object is new, so Insert a row
            Using cm As System.Data.SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()

                cm.CommandType = CommandType.StoredProcedure
                ' A single stored procedure handles both new and existing rows, which is why
                ' DataPortal_Update simply calls this method.
                cm.CommandText = "velvatix_RTP_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()

            End Using

        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As System.Data.SqlClient.SqlCommand)

        cm.Parameters.AddWithValue("@DTB", _DTB)

        cm.Parameters.AddWithValue("@SITE", _SITE)

        cm.Parameters.AddWithValue("@ROOM_TYPE", _roomType.Trim())

        cm.Parameters.AddWithValue("@LOOKUP", _lookup.Trim())

        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim())

        ' SqlBinary.Null is used because ADO.NET does not send a parameter whose value is Nothing,
        ' and the procedure would then report it as missing.
        If Me._img Is Nothing Then
            cm.Parameters.AddWithValue("@IMG", System.Data.SqlTypes.SqlBinary.Null)
        Else
            cm.Parameters.AddWithValue("@IMG", _img)
        End If

    End Sub

    ' called to update an existing object
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ' called to delete an object, overriding the ExecuteSQL method
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' DeleteSelf builds a criteria object from the current key and reuses the criteria-based
        ' delete.
        DataPortal_Delete(New Criteria(_roomType))
    End Sub

    ' called to delete (complete) an existing object, by creating a command object
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cm = ContextManager(Of REDataContext).GetDataContext()
            Dim lResults = From _RTP In cm.DataContext.velvatix_REM_ROOM_TYPEs _
                           Where _RTP.DTB = _DTB AndAlso _RTP.SITE = _SITE _
                          AndAlso _RTP.ROOM_TYPE = criteria._roomType
            ' Every matching row is removed; when nothing matches, SubmitChanges has nothing to
            ' do.
            cm.DataContext.velvatix_REM_ROOM_TYPEs.DeleteAllOnSubmit(lResults)
            cm.DataContext.SubmitChanges()
        End Using
    End Sub

    ' updates the RTPInfoList since the subsequent refresh
    ' could otherwise occur before the database update was complete
    ' and the cached object reused
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Only server-side executions clear the cache here, because the server process keeps its
        ' own RTPInfoList cache, separate from the one that Save clears on the caller's side.
        If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            RTPInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Exists reads the cached list, so it can differ from KeyDuplicated until the cache is
    ''' refreshed; the RTPInfo output is ignored.
    ''' </summary>
    Public Shared Function Exists(ByVal pRoomType As String) As Boolean
        Dim vInfo As RTPInfo = Nothing
        Return RTPInfoList.ContainsCode(pRoomType, vInfo)
    End Function

    Public Shared Function KeyDuplicated(ByVal pRoomType As String) As Boolean
        Dim result As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pRoomType))
        Return result.Exists
    End Function

    ''' <summary>
    ''' ExistsCommand takes the DTB in its constructor, where it is created, but reads the site
    ''' inside DataPortal_Execute, where the command actually runs.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty
        Public _roomType As String = String.Empty
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Private mExists As Boolean

        Public Sub New(ByVal pRoomType As String)
            _DTB = velvatixContext.CurrentBECode()
            _roomType = pRoomType
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using cm = ContextManager(Of REDataContext).GetDataContext()
                Dim lResults = From _row In cm.DataContext.velvatix_REM_ROOM_TYPEs _
                               Where _row.DTB = _DTB AndAlso _row.SITE = velvatixContext.MySite() _
                               AndAlso _row.ROOM_TYPE = _roomType
                ' Any matching row for this DTB, site and room type counts as existing.
                mExists = (lResults.Count > 0)
            End Using
        End Sub
    End Class

#End Region

#Region "IGenPartObject "

    ''' <summary>
    ''' CloneBO, GetBO, myCommands, myFullName, myName and myQueryList expose this class through the
    ''' generic IGenPartObject interface.
    ''' </summary>
    Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneRTP(newId)
    End Function

    Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ' this function return as string array containing the command
    ' supported by Actions lists as IDEBase.
    Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        ' The standard reference commands are extended with a "|" entry followed by ViewPicture.
        Dim cmds = StandardReferenceCommands().ToList
        cmds.Add("|")
        cmds.Add("ViewPicture")
        Return cmds.ToArray

    End Function

    ' return the full name (namespace + type) of the class
    Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(RTP).ToString()
    End Function

    Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(RTP).ToString().Leaf()
    End Function

    Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList

        ' The query list is the cached RTPInfoList, which the save and data portal paths above
        ' invalidate.
        Return RTPInfoList.GetRTPInfoList()

    End Function

#End Region

#Region " IDocLInk "

    Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference

        ' For example, a room type of DBL gives "ROOM_TYPE#DBL"; the key is not trimmed here.
        Return String.Format("ROOM_TYPE#{0}", _roomType)

    End Function

    Function Get_TransType() As String Implements IDocLink.Get_TransType

        Return "ROOM_TYPE"

    End Function

#End Region

End Class
End Namespace
