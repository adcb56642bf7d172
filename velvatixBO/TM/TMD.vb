' Defines a CSLA editable business object whose records are rows of the shared reference table
' velvatix_RFMSCs. Each row is identified by the business entity code, the constant type tag and
' the TmdCode key. The code and Lookup have their own columns, and every other property is packed
' into an XML document in PSM_DATA, which fetch unpacks again. Shared factory methods route
' create, fetch and delete through the CSLA DataPortal, and NewTMD first runs ExistsCommand so
' that a code already stored for the current entity is refused. Validation combines fixed rules,
' rules read from the class schema and cross-field checks on ledgers, entities and periods, and
' Save and the portal completion hook both clear the TMDInfoList cache.
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.PS
Imports velvatix.BO.LA
Imports CSLA.Validation
Imports CSLA
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Xml.Linq
Imports System.Security
Namespace TM
    ''' <summary>
    ''' Implements IGenPartObject so generic screens can clone, fetch and list it, and IComparable
    ''' so it can be sorted or matched by trimmed code.
    ''' </summary>
    <Serializable()> _
    Public Class TMD
        Inherits BusinessBase(Of TMD)
        Implements IGenPartObject
        Implements IComparable


        ''' <summary>
        ''' Business entity code captured when the instance is constructed. Every query and the
        ''' insert/update call use it as VELVATIX_DB, so an object keeps its entity even if the
        ''' context changes later, and clones inherit it.
        ''' </summary>
        Dim _DTB As String = String.Empty

        ''' <summary>
        ''' Used both as the VELVATIX_TB discriminator in the shared reference table and as the XML
        ''' root element name.
        ''' </summary>
        Const bcg As String = "TMD"
        ''' <summary>
        ''' Private, so instances come only from the factory methods or the DataPortal.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub


#Region " Business Properties and Methods "

        Private _tmdCode As String = String.Empty
        Private _lookup As String = String.Empty
        Private _qdId As String = String.Empty
        Private _sourceLDG As String = String.Empty
        Private _sourceDTB As String = String.Empty
        Private _keyCols As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _postingLedger As String = String.Empty
        ''' <summary>
        ''' Stored as the text "Y" or "N" in memory and in the XML. The Boolean Shrink property maps
        ''' to and from it and treats anything other than exactly "Y" as False.
        ''' </summary>
        Private _shrink As String = "N"
        Private _fromPeriod As String = String.Empty
        Private _toPeriod As String = String.Empty
        Private _exclusionRule As String = String.Empty

        ''' <summary>
        ''' Marks TmdCode as the key column for data binding. It is read-only and is set only by
        ''' DataPortal_Create, DataPortal_Fetch or CloneTMD.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property TmdCode() As String
            Get
                Return _tmdCode
            End Get
        End Property

        Public Property Lookup() As String
            Get
                Return _lookup
            End Get
            Set(ByVal value As String)
                ' Lookup, KeyCols, Descriptn, PostingLedger, FromPeriod, ToPeriod and
                ' ExclusionRule call CanWriteProperty with True, so a denied write throws. QdId,
                ' SourceLDG and SourceDTB skip that check.
                CanWriteProperty("Lookup", True)
                ' Nothing becomes an empty string, so Equals, Trim and the XML writer never see a
                ' null. PropertyHasChanged fires only on a real change, which marks the object
                ' dirty and reruns its rules.
                If value Is Nothing Then value = String.Empty
                If Not _lookup.Equals(value) Then
                    _lookup = value
                    PropertyHasChanged("Lookup")
                End If
            End Set
        End Property

        Public Property QdId() As String
            Get
                Return _qdId
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _qdId.Equals(value) Then
                    _qdId = value
                    PropertyHasChanged("QdId")
                End If
            End Set
        End Property

        Public Property SourceLDG() As String
            Get
                Return _sourceLDG
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _sourceLDG.Equals(value) Then
                    _sourceLDG = value
                    PropertyHasChanged("SourceLDG")
                End If
            End Set
        End Property

        Public Property SourceDTB() As String
            Get
                Return _sourceDTB
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _sourceDTB.Equals(value) Then
                    _sourceDTB = value
                    PropertyHasChanged("SourceDTB")
                End If
            End Set
        End Property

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

        Public Property PostingLedger() As String
            Get
                Return _postingLedger
            End Get
            Set(ByVal value As String)
                CanWriteProperty("PostingLedger", True)
                If value Is Nothing Then value = String.Empty
                If Not _postingLedger.Equals(value) Then
                    _postingLedger = value
                    PropertyHasChanged("PostingLedger")
                End If
            End Set
        End Property

        Public Property Shrink() As Boolean
            Get
                Return _shrink.Equals("Y")
            End Get
            Set(ByVal value As Boolean)
                ' Compares the current Boolean view rather than the raw text. Setting False on a
                ' stored value other than "Y" is therefore no change and leaves that text in
                ' place.
                If Not Shrink.Equals(value) Then
                    _shrink = If(value, "Y", "N")
                    PropertyHasChanged("Shrink")
                End If
            End Set
        End Property

        Public Property FromPeriod() As String
            Get
                Return _fromPeriod
            End Get
            Set(ByVal value As String)
                CanWriteProperty("FromPeriod", True)
                If value Is Nothing Then value = String.Empty
                If Not _fromPeriod.Equals(value) Then
                    _fromPeriod = value
                    PropertyHasChanged("FromPeriod")
                End If
            End Set
        End Property

        Public Property ToPeriod() As String
            Get
                Return _toPeriod
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToPeriod", True)
                If value Is Nothing Then value = String.Empty
                If Not _toPeriod.Equals(value) Then
                    _toPeriod = value
                    PropertyHasChanged("ToPeriod")
                End If
            End Set
        End Property

        Public Property ExclusionRule() As String

            Get
                Return _exclusionRule
            End Get

            Set(ByVal value As String)
                CanWriteProperty("ExclusionRule", True)
                If value Is Nothing Then value = String.Empty
                If Not _exclusionRule.Equals(value) Then
                    _exclusionRule = value
                    PropertyHasChanged("ExclusionRule")
                End If

            End Set

        End Property

        ''' <summary>
        ''' CSLA uses the returned code as the object's identity value.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _tmdCode
        End Function

        ''' <summary>
        ''' Converts any argument with ToString and trims both sides before comparing. For example,
        ''' code "AB " against "AB" returns 0 and code "AA" against "AB" returns -1. A Nothing
        ''' argument throws on ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim xId As String = IDObject.ToString
            Dim yId As String = xId.Trim

            If _tmdCode.Trim < yId Then
                Return -1
            ElseIf _tmdCode.Trim > yId Then
                Return 1
            Else
                Return 0
            End If

        End Function


#End Region


#Region "Validation Rules"

        ''' <summary>
        ''' Passes when no source entity is entered; otherwise DBInfoList decides whether the
        ''' entered entity code is known.
        ''' </summary>
        Private Shared Function ValidSourceDTB(ByVal Target As Object, ByVal e As CSLA.Validation.RuleArgs) As Boolean
            Dim root As TMD = CType(Target, TMD)
            If String.IsNullOrEmpty(root._sourceDTB) Then
                Return True
            End If

            Return DBInfoList.ContainsCode(Target, e)
        End Function

        ''' <summary>
        ''' Shared by SourceLDG and PostingLedger: CallByName reads the value from whichever
        ''' property triggered the rule. Blank and the literal "A" always pass. With no source
        ''' entity, BDInfoList.ContainsCode checks the ledger. With one, that entity's ledger codes
        ''' are loaded and the value must be among them: SourceDTB "X1" with ledger "B" fails, with
        ''' a message naming both, unless X1 lists B.
        ''' </summary>
        Private Shared Function ValidSourceLDG(ByVal Target As Object, ByVal e As CSLA.Validation.RuleArgs) As Boolean
            Dim v As String = CallByName(Target, e.PropertyName, CallType.Get)
            Dim root As TMD = CType(Target, TMD)

            If String.IsNullOrEmpty(v) Then
                Return True
            End If

            If v = "A" Then
                Return True
            End If

            Dim bEntity As String = Nz(root._sourceDTB, velvatixContext.CurrentBECode)

            If String.IsNullOrEmpty(root._sourceDTB) Then
                Return BDInfoList.ContainsCode(Target, e)
            Else
                ' The entity's ledger list is loaded again on every run of this rule, and Contains
                ' evaluates the projection.
                Dim tInfo As BDInfoList = BDInfoList.GetBDInfoListOfEntity(root._sourceDTB)
                Dim ledgers = From info In tInfo Select info.Code
                If ledgers.Contains(v) Then Return True
                e.Description = String.Format("Business Entity {0} doesn't have budget ledger {1}", root._sourceDTB, v)
                Return False
            End If

        End Function

        ''' <summary>
        ''' Compares only when both periods are filled in. SmartPeriod turns each string into a
        ''' period value, a To earlier than From fails, and equal periods pass.
        ''' </summary>
        Private Shared Function ValidateToPeriod(ByVal Target As Object, ByVal e As CSLA.Validation.RuleArgs) As Boolean
            Dim root As TMD = CType(Target, TMD)

            If String.IsNullOrEmpty(root._fromPeriod) OrElse String.IsNullOrEmpty(root._toPeriod) Then Return True

            If SmartPeriod.StringToPeriod(root._toPeriod) < SmartPeriod.StringToPeriod(root._fromPeriod) Then
                e.Description = SatResourceProxy.ResStr("'To Period' must later than 'From Period'")
                Return False
            Else
                Return True
            End If

        End Function

        Private Sub AddSharedCommonRules()
            ' Priority 0 puts these fixed rules ahead of the priority-1 regex rules added from the
            ' class schema, because CSLA runs rules in priority order.
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "TmdCode", 0)
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "QdId", 0)

            ValidationRules.AddRule(AddressOf ValidSourceLDG, "PostingLedger")
            ValidationRules.AddRule(AddressOf ValidSourceLDG, "SourceLDG")
            ValidationRules.AddRule(AddressOf ValidSourceDTB, "SourceDTB")

            ' Accepted period forms are: one to three digits, a separator (-, /, . or comma) and
            ' two to four digits, such as 3/2024; four digits, a separator and one to three
            ' digits, such as 2024.003; a sign followed by digits, such as -2 or +12; blank or
            ' whitespace; or the single letter C.
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("FromPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"), 0)
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("ToPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"), 0)

            ValidationRules.AddRule(AddressOf ValidateToPeriod, "ToPeriod")

            ' Declared in both directions, so changing either property rechecks the other, and a
            ' new SourceDTB revalidates SourceLDG against that entity's ledgers. PostingLedger
            ' also reads SourceDTB through ValidSourceLDG but is not linked here, so it is
            ' rechecked only when it changes itself or all rules run.
            ValidationRules.AddDependantProperty("SourceDTB", "SourceLDG", True)

            ' Links the two periods both ways, so the ordering rule on ToPeriod reruns when
            ' FromPeriod changes.
            ValidationRules.AddDependantProperty("FromPeriod", "ToPeriod", True)

        End Sub

        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            ' Adds per-field rules from the class schema: a Required flag adds StringRequired, and
            ' a non-empty pattern adds a RegExMatch at priority 1.
            For Each f As ClassField In ClassSchema(Of TMD)._fieldList
                If f.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, f.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(f.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)
                End If
            Next

            MyBase.AddBusinessRules()

        End Sub

#End Region


#Region "Factory Methods"

        ''' <summary>
        ''' Skips the DataPortal, the duplicate check and rule checking. The result carries only the
        ''' current entity code and default field values.
        ''' </summary>
        Public Shared Function BlankTMD() As TMD
            Return New TMD
        End Function

        Public Shared Function NewTMD(ByVal pTmdCode As String) As TMD
            ' A duplicate code is reported as an access-denied SecurityException built from
            ' resource strings, not as a validation error, so callers must catch that type.
            If KeyDuplicated(pTmdCode) Then Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("TMD")))
            ' DataPortal_Create is RunLocal, so creation runs in the caller's process: it sets the
            ' code and runs all rules without touching the database.
            Return DataPortal.Create(Of TMD)(New Criteria(pTmdCode))
        End Function

        ''' <summary>
        ''' NewBO and GetBO trim the id before delegating, while NewTMD, GetTMD and DeleteTMD pass
        ''' the code unchanged. A padded code therefore matches KEY_FIELDS only exactly as given.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As TMD
            Dim xId As String = ID.Trim
            Return NewTMD(xId)
        End Function

        Public Shared Function GetTMD(ByVal pTmdCode As String) As TMD
            Return DataPortal.Fetch(Of TMD)(New Criteria(pTmdCode))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As TMD
            Dim xId As String = ID.Trim
            Return GetTMD(xId)
        End Function

        Public Shared Sub DeleteTMD(ByVal pTmdCode As String)
            DataPortal.Delete(New Criteria(pTmdCode))
        End Sub

        ''' <summary>
        ''' Rejects clean or invalid objects with ValidationException, commits pending edits with
        ''' ApplyEdit and clears the TMDInfoList cache on the calling side before the portal runs.
        ''' MyBase.Save returns a new instance, which callers must use in place of this one.
        ''' </summary>
        Public Overrides Function Save() As TMD
            If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            If Not IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("TMD")))
            Me.ApplyEdit()
            TMDInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Works on a deep serialized copy and gives it the trimmed new code. MarkNew sends its
        ''' next save through DataPortal_Insert, and the rules are rechecked for the new key. The
        ''' copy keeps the source's entity code and all other fields, and no duplicate check is made
        ''' here.
        ''' </summary>
        Public Function CloneTMD(ByVal ID As String) As TMD
            Dim cloned As TMD = MyBase.Clone
            Dim xId As String = ID.Trim
            cloned._tmdCode = xId
            cloned.MarkNew()
            cloned.ValidationRules.CheckRules()
            cloned.ApplyEdit()
            Return cloned
        End Function

#End Region

#Region "Data Portal"

        ''' <summary>
        ''' Carries only the code across the portal; the entity code comes from the server-side
        ''' instance's own _DTB.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _tmdCode As String = String.Empty
            Public Sub New(ByVal pTmdCode As String)
                _tmdCode = pTmdCode
            End Sub
        End Class

        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _tmdCode = criteria._tmdCode
            ValidationRules.CheckRules()
        End Sub


        ''' <summary>
        ''' Fills this instance from the first row matching entity, type tag and code, and leaves
        ''' the defaults if none matches. The XML elements are read in the order Insert writes them.
        ''' Any exception is swallowed, so bad XML or a missing element (whose Value is Nothing,
        ''' making Trim throw) leaves that field and all later ones at their defaults.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

                Dim q = From row In ctx.DataContext.velvatix_RFMSCs _
                        Where row.VELVATIX_DB = _DTB AndAlso row.VELVATIX_TB = bcg _
                        AndAlso row.KEY_FIELDS = criteria._tmdCode

                For Each row In q
                    _tmdCode = row.KEY_FIELDS.Trim
                    _lookup = row.LOOKUP.TrimEnd
                    Dim x As String = row.PSM_DATA.TrimEnd
                    Try
                        Dim xData = XElement.Parse(x)

                        _qdId = xData.<_qdId>.Value.Trim
                        _keyCols = xData.<_keyCols>.Value.Trim
                        _descriptn = xData.<_descriptn>.Value.Trim
                        _postingLedger = xData.<_postingLedger>.Value.Trim
                        _shrink = xData.<_shrink>.Value.Trim
                        _sourceLDG = xData.<_sourceLDG>.Value.Trim
                        _sourceDTB = xData.<_sourceDTB>.Value.Trim
                        _fromPeriod = xData.<_fromPeriod>.Value.Trim
                        _toPeriod = xData.<_toPeriod>.Value.Trim
                        _exclusionRule = xData.<_exclusionRule>.Value.Trim

                    Catch ex As Exception
                    End Try
                    Exit For
                Next

            End Using

        End Sub

        ''' <summary>
        ''' Builds an XML element named by bcg with one child per field. It writes that XML, the
        ''' code, the lookup and a date through velvatix_RFMSC_InsertUpdate, which serves both
        ''' insert and update. Element names must match those read in DataPortal_Fetch, or stored
        ''' values will not load back. LINQ to XML escapes markup characters in the embedded values.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

                Dim m As String

                Dim xData As New XElement(bcg)

                xData.Add(<_qdId><%= _qdId %></_qdId>)
                xData.Add(<_keyCols><%= _keyCols %></_keyCols>)
                xData.Add(<_descriptn><%= _descriptn %></_descriptn>)
                xData.Add(<_postingLedger><%= _postingLedger %></_postingLedger>)
                xData.Add(<_shrink><%= _shrink %></_shrink>)
                xData.Add(<_sourceLDG><%= _sourceLDG %></_sourceLDG>)
                xData.Add(<_sourceDTB><%= _sourceDTB %></_sourceDTB>)
                xData.Add(<_fromPeriod><%= _fromPeriod %></_fromPeriod>)
                xData.Add(<_toPeriod><%= _toPeriod %></_toPeriod>)
                ' Only ExclusionRule is trimmed on write; Fetch trims every field on read.
                xData.Add(<_exclusionRule><%= _exclusionRule.Trim %></_exclusionRule>)
                m = xData.ToString

                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, bcg, _tmdCode, _lookup, Today.ToSunDate, m)

            End Using

        End Sub

        ''' <summary>
        ''' Reuses Insert, so every update rewrites the whole XML document whichever fields changed.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Builds a Criteria from the object's own code, so immediate and deferred deletion share
        ''' one query.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_tmdCode))
        End Sub

        ''' <summary>
        ''' Deletes every row matching entity, type tag and code in one SubmitChanges. When nothing
        ''' matches, nothing is deleted and no error is raised.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim q = From row In ctx.DataContext.velvatix_RFMSCs _
                        Where row.VELVATIX_DB = _DTB AndAlso row.VELVATIX_TB = bcg _
                         AndAlso row.KEY_FIELDS = criteria._tmdCode
                ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(q)
                ctx.DataContext.SubmitChanges()

            End Using

        End Sub

        ''' <summary>
        ''' Runs after each portal operation and clears the cache only when executing on the server,
        ''' in addition to the client-side call in Save.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then TMDInfoList.InvalidateCache()
        End Sub

#End Region

        ''' <summary>
        ''' Answers from the TMDInfoList cache. KeyDuplicated instead queries the table through
        ''' ExistsCommand.
        ''' </summary>
        Public Shared Function Exists(ByVal pTmdCode As String) As Boolean
            Dim xCode As String = pTmdCode
            Dim info As TMDInfo = Nothing
            Return TMDInfoList.ContainsCode(xCode, info)
        End Function

        Public Shared Function KeyDuplicated(ByVal pTmdCode As String) As Boolean
            Dim viewDuplicatedCommand = CSLA.DataPortal.Execute(Of ExistsCommand)( _
               New ExistsCommand(pTmdCode))
            Return viewDuplicatedCommand.Exists
        End Function

        ''' <summary>
        ''' Command object passed through the portal. The constructor captures the caller's entity
        ''' code and the key, DataPortal_Execute counts the matching rows, and Exists reports
        ''' whether any were found.
        ''' </summary>
        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase
            Public _DTB As String = String.Empty
            Public _tmdCode As String = String.Empty

            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Public Sub New(ByVal pTmdCode As String)
                _DTB = velvatixContext.CurrentBECode
                _tmdCode = pTmdCode
            End Sub

            Private mExists As Boolean

            Protected Overrides Sub DataPortal_Execute()
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                    Dim q = From _row In ctx.DataContext.velvatix_RFMSCs _
                            Where _row.VELVATIX_DB = _DTB AndAlso _row.VELVATIX_TB = bcg _
                    AndAlso _row.KEY_FIELDS = _tmdCode
                    mExists = (q.Count > 0)
                End Using
            End Sub

        End Class

#Region " Mirror Interface Support"

        ''' <summary>
        ''' The interface methods delegate to the typed methods, so cloning trims the id and
        ''' fetching goes through GetBO.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneTMD(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Appends a "|" entry and a "Test" command to the standard reference command list.
        ''' </summary>
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Dim myComm As List(Of String) = StandardReferenceCommands.ToList
            myComm.Add("|")
            myComm.Add("Test")
            Return myComm.ToArray
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(TMD).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(TMD).ToString.Leaf
        End Function

        Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
            Return TMDInfoList.GetTMDInfoList()
        End Function

#End Region


        ''' <summary>
        ''' Holds the last QD loaded by MyQD; it is not written to the stored XML.
        ''' </summary>
        Private _qd As QD = Nothing

        Public Function MyQD() As QD
            Try
                ' The loaded QD is cached and reused while its own QdId is non-empty and matches
                ' QdId. A failed load returns Nothing and leaves nothing cached.
                If _qd Is Nothing OrElse String.IsNullOrEmpty(_qd.QdId) OrElse _qd.QdId <> _qdId Then _qd = QD.GetQD(_qdId)
            Catch ex As Exception
                _qd = Nothing
            End Try
            Return _qd
        End Function
    End Class
End Namespace
