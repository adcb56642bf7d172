' Loads, edits, validates and stores one record type as compressed XML in a shared reference
' table, where each row is keyed by the current context code (VELVATIX_DB), the constant "DBL"
' (VELVATIX_TB) and the record id (KEY_FIELDS). Callers go through the shared factories:
' NewDBL/NewBO create an unsaved object, GetDBL/GetBO fetch a stored one, and Save routes to
' insert or update through the CSLA DataPortal. Validation rules are built from a field schema
' plus two ParentDbl checks that walk the cached DBLInfoList to block loops in the parent chain.
' Each save and each server-side portal call clears that cache, so later lookups see the change.
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.StrUtilities
Imports velvatix.BO.DataAccess

Namespace Gadget
    <Serializable()> _
    Public Class DBL
        Inherits BusinessBase(Of DBL)
        Implements IGenPartObject, IComparable

#Region " Standard Business Class Code "

        ''' <summary>
        ''' Both rules check ParentDbl at priority 1: the first delegates to
        ''' DBLInfoList.ContainsCode and the second to HierarchyCheck, which rejects self-parenting
        ''' and cycles.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf DBLInfoList.ContainsCode, "ParentDbl", 1)
            ValidationRules.AddRule(AddressOf HierarchyCheck, "ParentDbl", 1)
        End Sub

        ''' <summary>
        ''' Rules come from the DBL class schema, not from hand-written lines, so adding a required
        ''' flag, a regex or a lookup mapping to a schema field changes validation here with no code
        ''' edit. The priority numbers order the checks: required 0, pattern 1, lookup 2.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each fld As BusinessRules.ClassField In BusinessRules.ClassSchema(Of DBL)._fieldList
                If fld.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
                End If
                ' A field that CATMAPInfoList maps to a lookup must hold a live code from
                ' LKUInfoList.
                If CATMAPInfoList.ContainsCode(fld) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
                End If
            Next

            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Context code captured when the object is built. It becomes VELVATIX_DB in fetch, insert
        ''' and update, and fetch overwrites it with the stored row's value.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Fixed VELVATIX_TB value that separates these rows from other record types in the same
        ''' table.
        ''' </summary>
        Private Const sk As String = "DBL"


        Private _dblId As String = String.Empty
        Private _entity As String = String.Empty
        Private _ddbCode As String = String.Empty
        Private _p1 As String = String.Empty
        Private _p2 As String = String.Empty
        Private _p3 As String = String.Empty
        Private _p4 As String = String.Empty
        Private _p5 As String = String.Empty
        Private _p6 As String = String.Empty
        Private _p7 As String = String.Empty
        Private _p8 As String = String.Empty
        Private _p9 As String = String.Empty
        Private _p10 As String = String.Empty
        Private _l1 As String = String.Empty
        Private _parentDbl As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _imgId As String = String.Empty
        Private _linkText As String = String.Empty
        Private _updatedBy As String = String.Empty
        ''' <summary>
        ''' Filled only from the row's UPDATED column on fetch; it is never written into the XML
        ''' payload.
        ''' </summary>
        Private _updated As New velvatix.Helper.SmartDate
        ''' <summary>
        ''' Stored as "Y" or empty, not as a Boolean, so the XML keeps a plain string; the same
        ''' holds for _hide.
        ''' </summary>
        Private _close As String = String.Empty
        Private _hide As String = String.Empty
        Private _color As String = String.Empty


        ''' <summary>
        ''' Marks DblId as the key (True) and not database-generated (False) for data-bound
        ''' controls.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property DblId() As String
            Get
                Return _dblId
            End Get
        End Property

        ''' <summary>
        ''' Every string setter below follows the same pattern: check write access, turn Nothing
        ''' into an empty string, and call PropertyHasChanged only when the value really differs.
        ''' Rules therefore rerun only on a real change, and a null never reaches the Equals call or
        ''' the XML.
        ''' </summary>
        Public Property Entity() As String
            Get
                Return _entity
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Entity", True)
                If value Is Nothing Then value = String.Empty
                If Not _entity.Equals(value) Then
                    _entity = value
                    PropertyHasChanged("Entity")
                End If
            End Set
        End Property

        Public Property DdbCode() As String
            Get
                Return _ddbCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DdbCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _ddbCode.Equals(value) Then
                    _ddbCode = value
                    PropertyHasChanged("DdbCode")
                End If
            End Set
        End Property

        Public Property P1() As String
            Get
                Return _p1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P1", True)
                If value Is Nothing Then value = String.Empty
                If Not _p1.Equals(value) Then
                    _p1 = value
                    PropertyHasChanged("P1")
                End If
            End Set
        End Property

        Public Property P2() As String
            Get
                Return _p2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P2", True)
                If value Is Nothing Then value = String.Empty
                If Not _p2.Equals(value) Then
                    _p2 = value
                    PropertyHasChanged("P2")
                End If
            End Set
        End Property

        Public Property P3() As String
            Get
                Return _p3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P3", True)
                If value Is Nothing Then value = String.Empty
                If Not _p3.Equals(value) Then
                    _p3 = value
                    PropertyHasChanged("P3")
                End If
            End Set
        End Property

        Public Property P4() As String
            Get
                Return _p4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P4", True)
                If value Is Nothing Then value = String.Empty
                If Not _p4.Equals(value) Then
                    _p4 = value
                    PropertyHasChanged("P4")
                End If
            End Set
        End Property

        Public Property P5() As String
            Get
                Return _p5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P5", True)
                If value Is Nothing Then value = String.Empty
                If Not _p5.Equals(value) Then
                    _p5 = value
                    PropertyHasChanged("P5")
                End If
            End Set
        End Property

        Public Property P6() As String
            Get
                Return _p6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P6", True)
                If value Is Nothing Then value = String.Empty
                If Not _p6.Equals(value) Then
                    _p6 = value
                    PropertyHasChanged("P6")
                End If
            End Set
        End Property

        Public Property P7() As String
            Get
                Return _p7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P7", True)
                If value Is Nothing Then value = String.Empty
                If Not _p7.Equals(value) Then
                    _p7 = value
                    PropertyHasChanged("P7")
                End If
            End Set
        End Property

        Public Property P8() As String
            Get
                Return _p8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P8", True)
                If value Is Nothing Then value = String.Empty
                If Not _p8.Equals(value) Then
                    _p8 = value
                    PropertyHasChanged("P8")
                End If
            End Set
        End Property

        Public Property P9() As String
            Get
                Return _p9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P9", True)
                If value Is Nothing Then value = String.Empty
                If Not _p9.Equals(value) Then
                    _p9 = value
                    PropertyHasChanged("P9")
                End If
            End Set
        End Property

        Public Property P10() As String
            Get
                Return _p10
            End Get
            Set(ByVal value As String)
                CanWriteProperty("P10", True)
                If value Is Nothing Then value = String.Empty
                If Not _p10.Equals(value) Then
                    _p10 = value
                    PropertyHasChanged("P10")
                End If
            End Set
        End Property

        Public Property L1() As String
            Get
                Return _l1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("L1", True)
                If value Is Nothing Then value = String.Empty
                If Not _l1.Equals(value) Then
                    _l1 = value
                    PropertyHasChanged("L1")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Changing this reruns the two priority-1 rules added in AddSharedCommonRules.
        ''' </summary>
        Public Property ParentDbl() As String
            Get
                Return _parentDbl
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ParentDbl", True)
                If value Is Nothing Then value = String.Empty
                If Not _parentDbl.Equals(value) Then
                    _parentDbl = value
                    PropertyHasChanged("ParentDbl")
                End If
            End Set
        End Property

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Descriptn", True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        Public Property ImgId() As String
            Get
                Return _imgId
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ImgId", True)
                If value Is Nothing Then value = String.Empty
                If Not _imgId.Equals(value) Then
                    _imgId = value
                    PropertyHasChanged("ImgId")
                End If
            End Set
        End Property

        Public Property LinkText() As String
            Get
                Return _linkText
            End Get
            Set(ByVal value As String)
                CanWriteProperty("LinkText", True)
                If value Is Nothing Then value = String.Empty
                If Not _linkText.Equals(value) Then
                    _linkText = value
                    PropertyHasChanged("LinkText")
                End If
            End Set
        End Property

        Public ReadOnly Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
        End Property

        ''' <summary>
        ''' Returns the SmartDate's text form, so an empty date comes back as text rather than a
        ''' DateTime.
        ''' </summary>
        Public ReadOnly Property Updated() As String
            Get
                Return _updated.Text
            End Get
        End Property

        ''' <summary>
        ''' Reads as True for "Y" in any case; anything else, including empty, is False.
        ''' </summary>
        Public Property Close() As Boolean
            Get
                Return _close.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("Close", True)
                ' Parsed as (_close = "Y") = value, so the setter returns early when the stored
                ' flag already equals the requested Boolean and raises no change event.
                If _close = "Y" = value Then Exit Property
                If value Then
                    _close = "Y"
                Else
                    _close = String.Empty
                End If
                PropertyHasChanged("Close")
            End Set
        End Property

        Public Overloads Property Hide() As Boolean
            Get
                Return _hide.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                ' Compares through the Hide getter, so an unchanged value sets no dirty flag.
                If Hide = value Then Exit Property
                If value Then
                    _hide = "Y"
                Else
                    _hide = String.Empty
                End If
                PropertyHasChanged("Hide")
            End Set
        End Property

        Public Property Color() As String
            Get
                Return _color
            End Get
            Set(ByVal value As String)
                ' Nz swaps a Nothing for an empty string before the compare, as the other setters
                ' do with their explicit If.
                value = Nz(value, String.Empty)
                If _color <> value Then
                    _color = value
                    PropertyHasChanged("Color")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CSLA uses this id for object equality and identity, so two instances with the same
        ''' _dblId count as the same object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _dblId
        End Function

        ''' <summary>
        ''' Trims both sides before comparing, so "00012 " and "00012" give 0. The argument is
        ''' turned into a string with ToString, which lets a caller pass a raw id or any object
        ''' whose text is the id.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim ssrc As String = IDObject.ToString
            Dim sdest As String = ssrc.Trim
            If _dblId.Trim < sdest Then Return -1
            If _dblId.Trim > sdest Then Return 1
            Return 0
        End Function

#Region " Validation"

        ''' <summary>
        ''' Skips the check for a record with no parent or no id yet, because an unsaved new record
        ''' cannot appear in any stored chain. Example: if A is the parent of B and the user sets
        ''' A's parent to B, A's descendants include B and the rule fails.
        ''' </summary>
        Private Shared Function HierarchyCheck(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim obj As DBL = CType(target, DBL)
            'if no parent is chosen or the record has no id yet, there is nothing to check
            If String.IsNullOrEmpty(obj.ParentDbl) OrElse String.IsNullOrEmpty(obj.DblId) Then Return True
            ' Caught apart from the descendant test so the user gets a more specific message.
            If obj.ParentDbl = obj.DblId Then
                e.Description = SatResourceProxy.ResStr("Parent form should not be the same as the form code")
                Return False
            ElseIf obj.GetMyDecendants.Contains(obj.ParentDbl) Then
                e.Description = SatResourceProxy.ResStr("Parent form should not be one of children")
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' The list starts with this record's own id, then adds, for each cached entry whose
        ''' ParentDbl equals this id, the ids returned by that entry's own GetMyDecendants. It reads
        ''' saved data from DBLInfoList, not unsaved edits on other objects.
        ''' </summary>
        Private Function GetMyDecendants() As List(Of String)
            Dim result As New List(Of String)
            result.Add(Me.DblId)
            For Each child As DBLInfo In DBLInfoList.GetDBLInfoList
                If child.ParentDbl = Me.DblId Then
                    For Each grandchild As DBLInfo In child.GetMyDecendants
                        result.Add(grandchild.DblId)
                    Next
                End If
            Next
            Return result
        End Function

#End Region

#End Region

#Region "Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from the shared factories or the DataPortal. The
        ''' context code is read here once, which fixes which partition later fetches and saves use.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Gives a bare instance with no id, no DataPortal call and no rule check.
        ''' </summary>
        Public Shared Function BlankDBL() As DBL
            Return New DBL
        End Function

#End Region

#Region "Factory Methods "
        ''' <summary>
        ''' Refuses an id that already has a row under the current context, checking the database
        ''' directly rather than the cache. It then creates through the DataPortal, which runs
        ''' DataPortal_Create locally.
        ''' </summary>
        Public Shared Function NewDBL(ByVal pDblId As String) As DBL
            If KeyDuplicated(pDblId) Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("DBL")))
            Return DataPortal.Create(Of DBL)(New Criteria(pDblId))
        End Function

        ''' <summary>
        ''' Trims the id first, so " 00007 " and "00007" name the same record.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As DBL
            Dim _ID As String = ID.Trim
            Return NewDBL(_ID)
        End Function

        Public Shared Function GetDBL(ByVal pDblId As String) As DBL
            Return DataPortal.Fetch(Of DBL)(New Criteria(pDblId))
        End Function

        ''' <summary>
        ''' Throws before anything else when there is nothing to save or when rules are broken, so
        ''' the base Save never receives an invalid object. ApplyEdit commits any open edit level
        ''' first. The cache is cleared before the write, and DataPortal_OnDataPortalInvokeComplete
        ''' clears it again on the server.
        ''' </summary>
        Public Overloads Overrides Function Save() As DBL
            If Not Me.IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not Me.IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("DBL")))
            Me.ApplyEdit()
            DBLInfoList.InvalidateCache()
            Return MyBase.Save
        End Function

        ''' <summary>
        ''' The copy gets the trimmed new id and MarkNew, so its Save goes to DataPortal_Insert.
        ''' That insert assigns the next generated key, which replaces the id given here.
        ''' </summary>
        Public Function CloneDBL(ByVal ID As String) As DBL
            Dim bo As DBL = Clone()
            Dim _ID As String = ID.Trim
            bo._dblId = _ID
            bo.MarkNew()
            bo.ApplyEdit()
            Return bo
        End Function

        Public Shared Function GetBO(ByVal ID As String) As DBL
            Dim _ID As String = ID.Trim
            Return GetDBL(_ID)
        End Function

        ''' <summary>
        ''' Deletes by id straight through the DataPortal without loading the object first.
        ''' </summary>
        Public Shared Sub DeleteDBL(ByVal pDblId As String)
            DataPortal.Delete(New Criteria(pDblId))
        End Sub

#End Region

#Region " Data Access "

#Region " Command "

        ''' <summary>
        ''' RunLocal keeps creation on the client, since it only sets the id and runs the rules with
        ''' no database access.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _dblId = criteria._dblId
            ' Runs every rule at once so a fresh object shows its broken rules, such as required
            ' fields, before the user edits it.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' If no row matches, the loop never runs and the object keeps its empty defaults with no
        ''' error raised.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim qry = From _DBL In ctx.DataContext.velvatix_RFMSCs _
                          Where _DBL.VELVATIX_DB = _DTB _
                                AndAlso _DBL.VELVATIX_TB = DBL.sk _
                                AndAlso _DBL.KEY_FIELDS = criteria._dblId _
                                Select _DBL
                For Each _DBL As velvatix_RFMSC In qry
                    Dim dta As String = _DBL.PSM_DATA.Trim
                    ' An empty payload is not decompressed. Parse then throws on the empty text
                    ' and the catch leaves every XML-backed field at its default.
                    If Not String.IsNullOrEmpty(dta) Then dta = Compressor.Decompress(dta)
                    _dblId = _DBL.KEY_FIELDS.Trim
                    _DTB = _DBL.VELVATIX_DB
                    ' Each field is read by element name, and a missing element becomes an empty
                    ' string through DNz. Payloads saved with fewer elements therefore still load.
                    ' A parse failure skips the remaining fields but still sets the updated date
                    ' below.
                    Try : Dim root As XElement = XElement.Parse(dta)
                        _ddbCode = DNz(root.<_ddbCode>.Value, String.Empty)
                        _entity = DNz(root.<_entity>.Value, String.Empty)
                        _p1 = DNz(root.<_p1>.Value, String.Empty)
                        _p2 = DNz(root.<_p2>.Value, String.Empty)
                        _p3 = DNz(root.<_p3>.Value, String.Empty)
                        _p4 = DNz(root.<_p4>.Value, String.Empty)
                        _p5 = DNz(root.<_p5>.Value, String.Empty)
                        _p6 = DNz(root.<_p6>.Value, String.Empty)
                        _p7 = DNz(root.<_p7>.Value, String.Empty)
                        _p8 = DNz(root.<_p8>.Value, String.Empty)
                        _p9 = DNz(root.<_p9>.Value, String.Empty)
                        _p10 = DNz(root.<_p10>.Value, String.Empty)
                        _l1 = DNz(root.<_l1>.Value, String.Empty)
                        _parentDbl = DNz(root.<_parentDbl>.Value, String.Empty)
                        _descriptn = DNz(root.<_descriptn>.Value, String.Empty)
                        _imgId = DNz(root.<_imgId>.Value, String.Empty)
                        _linkText = DNz(root.<_linkText>.Value, String.Empty)
                        _hide = DNz(root.<_hide>.Value, String.Empty)
                        _color = DNz(root.<_color>.Value, String.Empty)
                        _updatedBy = DNz(root.<_updatedBy>.Value, String.Empty)
                        _close = DNz(root.<_close>.Value, String.Empty)
                    Catch ex As Exception
                    End Try
                    ' Taken from the row column rather than the XML, because DataPortal_Update
                    ' sends the date as a separate argument.
                    _updated.Text = _DBL.UPDATED.Trim

                Next
            End Using
        End Sub

#End Region

#Region " Insert "

#Region " Code Oriented "
#End Region

#Region " ID Oriented "

        ''' <summary>
        ''' Builds the key as the highest KEY_FIELDS in this partition plus one, padded to five
        ''' digits. Example: a max of "00041" gives "00042", and no rows yields DBNull, which falls
        ''' to the 0 default passed to DNz and gives "00001". Any id set at creation is replaced.
        ''' The row itself is then written by DataPortal_Update.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using sqlCm As SqlClient.SqlCommand = cn.CreateSQLCommand
                    With sqlCm
                        .CommandType = CommandType.Text
                        .CommandText = "SELECT MAX(KEY_FIELDS) FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB"
                        .Parameters.AddWithValue("@VELVATIX_DB", Nz(_DTB, String.Empty))
                        .Parameters.AddWithValue("@VELVATIX_TB", DBL.sk)
                        ' The MAX is taken over string keys, so it depends on every stored key
                        ' being a zero-padded number of equal width.
                        Dim max As Integer = DNz(.ExecuteScalar, 0).ToInteger
                        _dblId = String.Format("{0:00000}", max + 1)
                    End With
                End Using
            End Using
            DataPortal_Update()
        End Sub


        ''' <summary>
        ''' Serves both insert and update: the whole record becomes one XML element, is compressed,
        ''' and is handed to the insert-or-update procedure together with the partition code, table
        ''' constant, id, an empty search index and today's date. Element names match those read in
        ''' DataPortal_Fetch, so renaming one side breaks round-tripping.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim _root As XElement
                Dim _IndexSearch As String = String.Empty
                _root = New XElement("DBL", _
                            New XElement("_dblId", _dblId), _
                            New XElement("_entity", _entity), _
                            New XElement("_ddbCode", _ddbCode), _
                            New XElement("_p1", _p1), _
                            New XElement("_p2", _p2), _
                            New XElement("_p3", _p3), _
                            New XElement("_p4", _p4), _
                            New XElement("_p5", _p5), _
                            New XElement("_p6", _p6), _
                            New XElement("_p7", _p7), _
                            New XElement("_p8", _p8), _
                            New XElement("_p9", _p9), _
                            New XElement("_p10", _p10), _
                            New XElement("_l1", _l1), _
                            New XElement("_parentDbl", _parentDbl), _
                            New XElement("_descriptn", _descriptn), _
                            New XElement("_imgId", _imgId), _
                            New XElement("_linkText", _linkText), _
                            New XElement("_hide", _hide), _
                            New XElement("_color", _color), _
                            New XElement("_updatedBy", _updatedBy), _
                            New XElement("_close", _close))
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, sk, _dblId, _IndexSearch, Today.ToSunDate, Compressor.Compress(_root.ToString))
            End Using
        End Sub
#End Region

#End Region

#Region " Deleet "

        ''' <summary>
        ''' Deletes by the object's current id through the same path as the shared DeleteDBL.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_dblId))
        End Sub

        ''' <summary>
        ''' The partition comes from the live context code, not from _DTB, so the delete targets
        ''' whichever partition is current when it runs.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using sqlCm As SqlClient.SqlCommand = cn.CreateSQLCommand
                    With sqlCm
                        .CommandType = CommandType.Text
                        .CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB =@VELVATIX_TB AND KEY_FIELDS =@KEY_FIELDS"
                        .Parameters.AddWithValue("@VELVATIX_DB", Nz(velvatixContext.CurrentBECode, String.Empty))
                        .Parameters.AddWithValue("@VELVATIX_TB", DBL.sk)
                        .Parameters.AddWithValue("@KEY_FIELDS", Nz(criteria._dblId, String.Empty))
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

        ''' <summary>
        ''' Runs after every portal call, but clears the list cache only on the server side, where
        ''' the data was changed.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
                DBLInfoList.InvalidateCache()
            End If
        End Sub

#End Region

#Region " Custom Methods "

        ''' <summary>
        ''' Answers from the cached list, unlike KeyDuplicated, which counts rows in the database.
        ''' </summary>
        Public Shared Function Exists(ByVal pDblId As String) As Boolean
            Return DBLInfoList.ContainsCode(pDblId)
        End Function

        ''' <summary>
        ''' Counts matching rows in the current context's partition, so the same id under another
        ''' context code is not a duplicate. A Nothing id is sent as an empty string.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pDblId As String) As Boolean
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using sqlCm As SqlClient.SqlCommand = cn.CreateSQLCommand
                    With sqlCm
                        .CommandType = CommandType.Text
                        .CommandText = "SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB =@VELVATIX_TB AND KEY_FIELDS =@KEY_FIELDS"
                        .Parameters.AddWithValue("@VELVATIX_DB", Nz(velvatixContext.CurrentBECode, String.Empty))
                        .Parameters.AddWithValue("@VELVATIX_TB", DBL.sk)
                        .Parameters.AddWithValue("@KEY_FIELDS", Nz(pDblId, String.Empty))
                        Return DNz(.ExecuteScalar, 0).ToInteger > 0
                    End With
                End Using
            End Using
        End Function

#End Region

#Region " Implement IGenPartObject "

        ''' <summary>
        ''' Interface bridge so generic screens can copy a record without knowing its type; it
        ''' returns the unsaved copy from CloneDBL.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
            Return CloneDBL(newId)
        End Function

        Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Trims the id through GetBO before fetching.
        ''' </summary>
        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
            Return getBO1(id)
        End Function
        ''' <summary>
        ''' Supplies the standard reference-data command set shared with other record types.
        ''' </summary>
        Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
            Return Action.StandardReferenceCommands
        End Function


        Function myFullName() As String Implements Helper.IGenPartObject.myFullName
            Return GetType(DBL).ToString
        End Function

        Function myName() As String Implements Helper.IGenPartObject.myName
            Return GetType(DBL).ToString.Leaf
        End Function

        ''' <summary>
        ''' Returns the cached list that generic lookup screens bind to, the same one the validation
        ''' rules read.
        ''' </summary>
        Function myQueryList() As IList Implements Helper.IGenPartObject.myQueryList
            Return DBLInfoList.GetDBLInfoList
        End Function

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Serializable so the id can cross the DataPortal boundary between client and server.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria

            Public _dblId As String = String.Empty
            Public Sub New(ByVal pDblId As String)
                _dblId = pDblId
            End Sub
        End Class

#End Region

    End Class

End Namespace
