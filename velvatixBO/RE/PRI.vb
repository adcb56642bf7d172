' Represents one stored image row for a property as an editable Csla business object, keyed by an
' integer image id and scoped to the BE code and site captured when the object is constructed.
' Factory methods go through the Csla data portal, which calls the DataPortal_ methods here. Fetch
' and delete query the image table through a LINQ data context, while insert and update both run
' one stored procedure. Save checks that the object is dirty and valid, then under a shared lock
' assigns a new id one above the current maximum before the base save writes the row. Objects can
' also be written to and read back from XML elements whose attributes mirror the properties, with
' the image as Base64.
Imports System.ComponentModel

Imports Csla
Imports Csla.Data
Imports Csla.Core
Imports Csla.Validation

Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports System.Xml

Namespace RE

    ''' <summary>
    ''' Implements IComparable by image id, and IGenPartObject so callers holding only that
    ''' interface can fetch, clone and list objects by a string id; IXML supplies the XML row
    ''' export.
    ''' </summary>
    <Serializable()> _
    Public Class PRI

        Inherits Csla.BusinessBase(Of PRI)

        Implements IGenPartObject
        Implements IComparable
        Implements IXML

        ''' <summary>
        ''' _DTB and _SITE are set once in the constructor and then narrow every query, the id
        ''' lookup in Save and the stored procedure parameters; no property exposes them, so an
        ''' object keeps the values of the context it was built in.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _SITE As String = String.Empty
        ''' <summary>
        ''' Static, so it is one lock for every PRI instance rather than one per object.
        ''' </summary>
        Private Shared _lockObj As Object = New Object

#Region " Properties "

        ''' <summary>
        ''' Integer.MinValue, like 0, marks an id not yet assigned, and Save replaces either with a
        ''' generated one; factories and the data portal write this field directly because the
        ''' property is read-only.
        ''' </summary>
        Private _imageId As Integer = Integer.MinValue
        ''' <summary>
        ''' Tells data-binding designers that this is the primary key and an identity value.
        ''' </summary>
        <DataObjectField(True, True)> _
        Public ReadOnly Property ImageId() As Integer
            Get
                Return _imageId
            End Get
        End Property

        Private _propertyId As String = String.Empty
        Public Property PropertyId() As String
            Get
                Return _propertyId
            End Get
            Set(ByVal value As String)
                ' Nothing is stored as an empty string, and PropertyHasChanged runs only when the
                ' text really differs, so assigning the same value leaves the object clean and
                ' reruns no rules.
                CanWriteProperty("PropertyId", True)
                If value Is Nothing Then value = String.Empty
                If Not _propertyId.Equals(value) Then
                    _propertyId = value
                    PropertyHasChanged("PropertyId")
                End If
            End Set
        End Property

        Private _lookup As String = String.Empty
        Public Property Lookup() As String
            Get
                Return _lookup
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Lookup", True)
                If value Is Nothing Then value = String.Empty
                If Not _lookup.Equals(value) Then
                    _lookup = value
                    PropertyHasChanged("Lookup")
                End If
            End Set
        End Property

        Private _notes As String = String.Empty
        Public Property Notes() As String
            Get
                Return _notes
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Notes", True)
                If value Is Nothing Then value = String.Empty
                If Not _notes.Equals(value) Then
                    _notes = value
                    PropertyHasChanged("Notes")
                End If
            End Set
        End Property

        Private _img() As Byte
        Public Property Img() As Byte()
            Get
                Return _img
            End Get
            Set(ByVal value As Byte())
                CanWriteProperty("Img", True)
                ' The test compares array references, not contents: while _img is Nothing, any
                ' assignment, even Nothing, marks the property changed, and a new array holding
                ' identical bytes also counts as a change.
                If _img Is Nothing OrElse Not _img.Equals(value) Then

                    _img = value
                    PropertyHasChanged("Img")

                End If
            End Set
        End Property

#End Region

#Region " Csla Framework "

        Protected Overrides Function GetIdValue() As Object
            Return _imageId
        End Function

        ''' <summary>
        ''' The argument is turned into text and parsed as an integer, so it may be a number or
        ''' numeric text such as " 42 "; with this id at 41 the result is -1, and an unassigned id
        ''' of Integer.MinValue sorts before every assigned one.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim i = IDObject.ToString
            Dim thatId As Integer = CInt(i.Trim)

            If _imageId < thatId Then
                Return -1
            ElseIf _imageId > thatId Then
                Return 1
            Else
                Return 0
            End If
        End Function

#Region " BrokenRules "

        ''' <summary>
        ''' PropertyId must be non-empty and must also be a code that PROInfoList.ContainsCode
        ''' accepts.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            With ValidationRules

                .AddRule(AddressOf CommonRules.StringRequired, "PropertyId", 0)
                .AddRule(AddressOf PROInfoList.ContainsCode, "PropertyId")

            End With
        End Sub

        ''' <summary>
        ''' More rules come from the field schema of PRI: a required field gets a required-string
        ''' rule at priority 0, a field with a regex pattern gets a pattern rule at priority 1, and
        ''' a field found in the category map gets a live-lookup rule at priority 2.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            ' add field parsing schema rules
            For Each f In velvatix.BO.BusinessRules.ClassSchema(Of PRI)._fieldList
                If f.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, f.FieldName, 0)
                If Not String.IsNullOrEmpty(f.RegexPattern) Then _
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)

                ' Custom lookup
                Dim catInfo As CATMAPInfo = Nothing
                ' catInfo receives the matched map entry, but only the true or false result
                ' decides whether the rule is added.
                If CATMAPInfoList.ContainsCode(f.FieldName, catInfo) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, f.FieldName, 2)
                End If
            Next

            MyBase.AddBusinessRules()

        End Sub

#End Region

        ''' <summary>
        ''' Builds the object directly through the constructor, skipping the data portal, so
        ''' DataPortal_Create and its rule check do not run.
        ''' </summary>
        Public Shared Function BlankPRI() As PRI
            Return New PRI()
        End Function

        ''' <summary>
        ''' The data portal also creates fetched objects through this constructor, so each instance
        ''' reads the BE code and site of the context it is built in.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation - must use factory methods
            _DTB = velvatixContext.CurrentBECode
            _SITE = MySite()
        End Sub

#End Region

#Region " Foctory Methods "

        ''' <summary>
        ''' DataPortal_Create is marked RunLocal, so the object is created in the calling process
        ''' with the default id and its rules already checked.
        ''' </summary>
        Public Shared Function NewPRI() As PRI
            Return DataPortal.Create(Of PRI)(New Criteria())
        End Function

        ''' <summary>
        ''' ID is trimmed and parsed with SmartInt32, so it must not be Nothing; rules are not
        ''' rechecked after the id is set.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As PRI
            Dim pO As PRI = NewPRI()
            pO._imageId = SmartInt32.Parse(ID.Trim).Int
            Return pO
        End Function

        ''' <summary>
        ''' The fetch is scoped to the current BE code and site as well as the id; if no row
        ''' matches, the returned object keeps its default values.
        ''' </summary>
        Public Shared Function GetPRI(ByVal pImageId As Integer) As PRI
            Dim criteria As New Criteria()
            criteria._imageId = pImageId
            Return DataPortal.Fetch(Of PRI)(criteria)
        End Function

        Public Shared Function GetBO(ByVal ID As String) As PRI
            Dim iID As Integer = SmartInt32.Parse(ID.Trim).Int
            Return GetPRI(iID)
        End Function

        ''' <summary>
        ''' Deletes through the data portal without loading the object first.
        ''' </summary>
        Public Shared Sub DeletePRI(ByVal pImageId As Integer)
            Dim criteria As New Criteria()
            criteria._imageId = pImageId
            DataPortal.Delete(criteria)
        End Sub

        ''' <summary>
        ''' An unchanged object is rejected, and an invalid one is rejected with a message that
        ''' lists its broken rules.
        ''' </summary>
        Public Overrides Function Save() As PRI
            If Not IsDirty Then
                Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not IsSavable() Then
                Dim msg = String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PRI"))
                msg = msg + Environment.NewLine + BrokenRulesCollection.ToString
                Throw New ValidationException(msg)
            End If

            ' Commits any pending edit level before the row is written.
            ApplyEdit()

            ' Need to clear customer cache before save to get a live copy of the data
            ' for ID generation
            PRIInfoList.InvalidateCache()

            ' The shared lock is held until the row is written, so saves in this process
            ' take ids one at a time. It does not reach other processes.
            SyncLock _lockObj
                ' Only an id of 0 or Integer.MinValue is replaced, so an id set by import or by
                ' NewBO is kept as given.
                If (Me._imageId = 0) OrElse (Me._imageId = Integer.MinValue) Then
                    ' The XElement serves only as a text builder: Value joins the added strings
                    ' into one statement.
                    Dim Script = New XElement(XName.Get("Script", ""))
                    Script.Add("SELECT MAX(IMAGE_ID) FROM velvatix_REM_PROPERTY_IMAGES " & vbLf & "                               WHERE DTB='")
                    ' Single quotes in the scope values are doubled inside the literal, so A'B is
                    ' written as A''B.
                    Script.Add(If(_DTB, String.Empty).Replace("'", "''"))
                    Script.Add("' AND SITE='")
                    Script.Add(If(_SITE, String.Empty).Replace("'", "''"))
                    Script.Add("' ")
                    Dim Sql As String = Script.Value

                    ' The new ID is one more than the highest ID for this company and site. If the
                    ' highest is 41, the record is saved as 42.
                    _imageId = SQLCommander.GetScalarInteger(Sql, "") + 1

                End If

                ' Csla's Save sends a new object to DataPortal_Insert, an existing one to
                ' DataPortal_Update and a deleted one to DataPortal_DeleteSelf, and returns the
                ' saved object.
                Return MyBase.Save()
            End SyncLock

        End Function

        Public Function ClonePRI(ByVal ID As String) As PRI

            ' The copy keeps every property of the source but gets Integer.MinValue as its id and
            ' is marked new, so its next Save generates a fresh id and inserts a new row.
            Dim newObj As PRI = MyBase.Clone()

            newObj._imageId = Integer.MinValue 'force table to create a new value
            newObj.MarkNew()

            ' Rules are rechecked on the copy and its edit level committed, which leaves it ready
            ' to save.
            newObj.ValidationRules.CheckRules()
            newObj.ApplyEdit()

            Return newObj

        End Function

        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)

            _imageId = criteria._imageId
            ValidationRules.CheckRules()

        End Sub

        ''' <summary>
        ''' Matching rows are read straight into the fields, so loading runs no setters, no rules
        ''' and no change tracking; text columns are trimmed, and if nothing matches the fields keep
        ''' their defaults.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            ' Don't use Property here 
            With criteria

                Using CM = ContextManager(Of REDataContext).GetDataContext()

                    Dim _rows = From _PRI In CM.DataContext.velvatix_REM_PROPERTY_IMAGEs _
                                         Where _PRI.DTB = _DTB _
                                         AndAlso _PRI.SITE = _SITE _
                                         AndAlso _PRI.IMAGE_ID = ._imageId

                    For Each _row In _rows

                        _propertyId = _row.PROPERTY_ID.Trim
                        _imageId = _row.IMAGE_ID
                        _lookup = _row.LOOKUP.Trim
                        _notes = _row.NOTES.Trim
                        ' A null IMG column leaves _img as Nothing.
                        If _row.IMG IsNot Nothing Then _img = _row.IMG.ToArray()

                    Next

                End Using

            End With

        End Sub

        Protected Overrides Sub DataPortal_Insert()

            ' The dataportal mechanizem will clean the connection after every call (e.g. delete, save)
            ' so we need a remote connection activated before we preform this call
            Using cm = ConnectionManager.GetManager()

                Using command = cm.Connection.CreateSQLCommand()

                    ' New and changed objects both reach this procedure with the same parameter
                    ' set.
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "velvatix_PRI_InsertUpdate"

                    ' add parameters
                    AddInsertParameters(command)

                    command.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Text values are trimmed before they are sent, matching the trimming on fetch. A missing
        ''' image is sent as a SQL binary null, because SqlClient treats a parameter whose value is
        ''' Nothing as not supplied.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@SITE", _SITE)

            cm.Parameters.AddWithValue("@PROPERTY_ID", Me._propertyId.Trim)
            cm.Parameters.AddWithValue("@IMAGE_ID", Me._imageId)
            cm.Parameters.AddWithValue("@LOOKUP", Me._lookup.Trim)
            cm.Parameters.AddWithValue("@NOTES", Me._notes.Trim)
            If Me._img Is Nothing Then
                cm.Parameters.AddWithValue("@IMG", System.Data.SqlTypes.SqlBinary.Null)
            Else
                cm.Parameters.AddWithValue("@IMG", Me._img)
            End If

        End Sub

        Protected Overrides Sub DataPortal_Update()

            ' In case of simple case (a Table) Udate and Insert are the same
            DataPortal_Insert()

        End Sub

        ''' <summary>
        ''' Deleting a loaded object reuses the criteria-based delete with the object's own id.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            Dim criteria As New Criteria()
            criteria._imageId = _imageId
            DataPortal_Delete(criteria)
        End Sub

        ''' <summary>
        ''' DeleteAllOnSubmit queues every row that matches the scope and id, and SubmitChanges runs
        ''' the deletes; when no row matches, nothing is deleted and no error is raised.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)

            With criteria

                Using CM = ContextManager(Of REDataContext).GetDataContext()

                    Dim _rows = From _PRI In CM.DataContext.velvatix_REM_PROPERTY_IMAGEs _
                                         Where _PRI.DTB = _DTB _
                                         AndAlso _PRI.SITE = _SITE _
                                         AndAlso _PRI.IMAGE_ID = ._imageId

                    CM.DataContext.velvatix_REM_PROPERTY_IMAGEs.DeleteAllOnSubmit(_rows)
                    CM.DataContext.SubmitChanges()

                End Using

            End With

        End Sub

        ''' <summary>
        ''' Runs after each data portal call, so clearing the PRIInfoList cache on the server stops
        ''' later list reads from showing data from before the insert, update or delete.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)

            ' delete cache when running on the server
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
                PRIInfoList.InvalidateCache()
            End If

        End Sub

        ''' <summary>
        ''' Answers from PRIInfoList rather than querying the database directly.
        ''' </summary>
        Public Shared Function Exists(ByVal ID As String) As Boolean

            Dim info As PRIInfo = Nothing
            Return PRIInfoList.ContainsID(ID, info)

        End Function

        ''' <summary>
        ''' Unlike Exists, this asks the database through a command object run by the data portal.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pImageId As Integer) As Boolean

            Dim cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pImageId))
            Return cmd.Exists

        End Function

        <Serializable()> _
        Private Class Criteria
            Public _imageId As Integer = Integer.MinValue
        End Class

        <Serializable()> _
        Private Class ExistsCommand 'check if ID already exists
            Inherits Csla.CommandBase

            Public _DTB As String = String.Empty
            Public _imageId As Integer

#Region " Criteria "

            Private mExists As Boolean
            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

#End Region

            Public Sub New(ByVal pImageId As Integer)

                _DTB = velvatixContext.CurrentBECode
                _imageId = pImageId

            End Sub
            Protected Overrides Sub DataPortal_Execute()

                Using CM = ContextManager(Of REDataContext).GetDataContext()

                    With Me

                        Dim Rows = From _row In CM.DataContext.velvatix_REM_PROPERTY_IMAGEs _
                                         Where _row.DTB = ._DTB _
                                         AndAlso _row.SITE = MySite() _
                                         AndAlso _row.IMAGE_ID = ._imageId

                        ' The row count is reduced to the flag that callers read through Exists
                        ' after the command returns.
                        mExists = Rows.Count > 0

                    End With

                End Using

            End Sub

        End Class

        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return ClonePRI(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return getBO1(id)
        End Function

        Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
            ' C(9) declares indices 0 to 9, which hold the ten command names in the order
            ' returned.
            Dim C(9) As String

            C(0) = "Create"
            C(1) = "Amend"
            C(2) = "Examine"
            C(3) = "Delete"
            C(4) = "Copy"
            C(5) = "TransferIn"
            C(6) = "TransferOut"
            C(7) = "|"
            C(8) = "ZoomIn"
            C(9) = "ZoomOut"

            Return C
        End Function

        Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
            Return GetType(PRI).ToString
        End Function

        Public Function myName() As String Implements Helper.IGenPartObject.myName
            ' Applies the Leaf extension to the same full type name that myFullName returns.
            Return GetType(PRI).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
            Return PRIInfoList.GetPRIInfoList
        End Function


#End Region

#Region " XML "

        ''' <summary>
        ''' Each property becomes an attribute named after it. A missing image is written as an
        ''' empty string and any other image as Base64, which NewPRI(XElement) reverses.
        ''' </summary>
        Public Function ToXMLRow() As System.Xml.Linq.XElement Implements IXML.ToXMLRow
            Dim Row As New XElement(XName.Get("PRI", ""))

            Row.Add(New XAttribute(XName.Get("ImageId", ""), ImageId))
            Row.Add(New XAttribute(XName.Get("PropertyId", ""), PropertyId))
            Row.Add(New XAttribute(XName.Get("Lookup", ""), _lookup))
            Row.Add(New XAttribute(XName.Get("Notes", ""), Notes))
            Row.Add(New XAttribute(XName.Get("Img", ""), If(Img Is Nothing, String.Empty, Convert.ToBase64String(Img))))
            Row.Add("")

            Return Row
        End Function

        ''' <summary>
        ''' An empty name or a missing file stops the import with a business rule error before
        ''' anything is loaded.
        ''' </summary>
        Public Shared Function NewPRIs(ByVal IFileName As String) As List(Of PRI)

            If String.IsNullOrEmpty(IFileName) Then BusinessRuleStop("File name is empty")
            If Not My.Computer.FileSystem.FileExists(IFileName) Then BusinessRuleStop("File Not Found")

            Dim XDoc As XDocument = XDocument.Load(IFileName)

            Return NewPRIs(XDoc)

        End Function

        Private Shared Function NewPRIs(ByVal pXDoc As XDocument) As List(Of PRI)
            Dim nPRIs As New List(Of PRI)

            If pXDoc Is Nothing Then
                Return nPRIs
            End If

            ' The descendant axis finds PRI elements at any depth, not only direct children of the
            ' root.
            Dim nodes As IEnumerable(Of XElement) = From element In pXDoc...<PRI> Select element

            For Each Xitem As XElement In nodes
                ' A failure on one element aborts the whole import and discards the objects built
                ' so far; the new message carries that element's ImageId attribute and the
                ' original message.
                Try
                    Dim nPRI As PRI = NewPRI(Xitem)
                    If Not nPRI Is Nothing Then nPRIs.Add(nPRI)
                Catch ex As Exception
                    Throw New Exception("Import property image" + Xitem.@ImageId + " failed. " + ex.Message)

                End Try
            Next

            Return nPRIs
        End Function

        ''' <summary>
        ''' The id and image go straight into fields, while the text values go through the setters,
        ''' which mark the object changed and run their rules.
        ''' </summary>
        Private Shared Function NewPRI(ByVal pXElement As XElement) As PRI

            Dim value As Byte()
            Dim s As String

            With pXElement

                Dim nPRI = NewPRI()

                nPRI._imageId = CInt(.@ImageId)
                nPRI.PropertyId = .@PropertyId
                nPRI.Lookup = .@Lookup
                nPRI.Notes = .@Notes

                ' The Img attribute passes through StrUtilities.DNz with an empty default, and an
                ' empty result leaves the image as Nothing, matching how ToXMLRow writes a missing
                ' image.
                s = StrUtilities.DNz(.@Img, String.Empty)
                If Not String.IsNullOrEmpty(s) Then
                    value = Convert.FromBase64String(s)
                    nPRI._img = value
                Else
                    nPRI._img = Nothing
                End If

                Return nPRI
            End With

        End Function

#End Region

    End Class

End Namespace
