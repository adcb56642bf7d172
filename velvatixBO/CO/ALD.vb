' Defines a CSLA business object for one reference record whose key is an ALD code plus a
' sequence. Each record is stored as one row of the shared velvatix_RFMSCs table, found by the
' current business-entity code, the table tag and a packed key string. Non-key fields are packed
' into a single data column. Static factories and the IGenPartObject members accept a
' "code:sequence" ID and split it with the same regex, and every save or data-portal call on the
' server clears the ALDInfoList cache. Source, Ratio and Target are validated together, and
' PostingOption is also exposed as four mutually exclusive boolean flags.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.LA

Namespace CO
    <Serializable()> _
    Public Class ALD
        Inherits BusinessBase(Of ALD)
        Implements Helper.IGenPartObject
        Implements IComparable

        ''' <summary>
        ''' Business-entity code taken from velvatixContext when the object is constructed; every
        ''' fetch, insert and delete filters or writes rows with it, so an object only ever reads
        ''' and writes rows of the entity that was current when it was created.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Table tag stored in VELVATIX_TB. Together with the entity code, it keeps these rows
        ''' apart from other kinds of rows in the shared reference table.
        ''' </summary>
        Friend Const zp As String = "ALD"
        Private _aldCode As String = String.Empty
        ''' <summary>
        ''' First half of the composite key and the part before the colon in GetIdValue; it is
        ''' read-only and set only by DataPortal_Create, DataPortal_Fetch or CloneALD.
        ''' </summary>
        <DataObjectField(True, False)> _
        Public ReadOnly Property AldCode() As String
            Get
                Return _aldCode
            End Get
        End Property

        Private _sequence As String = String.Empty
        ''' <summary>
        ''' Second half of the composite key; like AldCode it is assigned only inside the class.
        ''' </summary>
        <DataObjectField(True, False)> _
        Public ReadOnly Property Sequence() As String
            Get
                Return _sequence
            End Get
        End Property

        Private _descriptn As String = String.Empty
        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                ' Passing True makes CanWriteProperty throw instead of returning False when the
                ' user may not write this property; the setters of the other string properties
                ' follow the same pattern.
                CanWriteProperty("Descriptn", True)
                ' Nothing is stored as an empty string, so the Equals call below and the packing
                ' into the data column never see a null.
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        Private _source As String = String.Empty
        Public Property Source() As String
            Get
                Return _source
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Source", True)
                If value Is Nothing Then value = String.Empty
                If Not _source.Equals(value) Then
                    _source = value
                    ' PropertyHasChanged re-runs the rules of the named property, and
                    ' AllocationSetValidator looks at Source, Ratio and Target together. Notifying
                    ' all three lets a broken "all empty" rule on a sibling clear as soon as any
                    ' one of them gets a value.
                    PropertyHasChanged("Source")
                    PropertyHasChanged("Ratio")
                    PropertyHasChanged("Target")
                End If
            End Set
        End Property

        Private _ratio As String = String.Empty
        Public Property Ratio() As String
            Get
                Return _ratio
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ratio", True)
                If value Is Nothing Then value = String.Empty
                If Not _ratio.Equals(value) Then
                    _ratio = value
                    ' Same three-way notification as in Source, so the shared allocation rule is
                    ' re-evaluated on every member of the set.
                    PropertyHasChanged("Ratio")
                    PropertyHasChanged("Target")
                    PropertyHasChanged("Source")

                End If
            End Set
        End Property

        Private _target As String = String.Empty
        Public Property Target() As String
            Get
                Return _target
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Target", True)
                If value Is Nothing Then value = String.Empty
                If Not _target.Equals(value) Then
                    _target = value
                    ' Same three-way notification as in Source and Ratio.
                    PropertyHasChanged("Target")
                    PropertyHasChanged("Ratio")
                    PropertyHasChanged("Source")

                End If
            End Set
        End Property

        Private _updated As String = String.Empty
        Public Property Updated() As String
            Get
                Return _updated
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Updated", True)
                If value Is Nothing Then value = String.Empty
                If Not _updated.Equals(value) Then
                    _updated = value
                    PropertyHasChanged("Updated")
                End If
            End Set
        End Property

        Private _postingLedger As String = String.Empty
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

        Private _postingOption As String = String.Empty
        ''' <summary>
        ''' Raw one-letter posting code that is persisted; the Post, Hold, Rough and File flags
        ''' below are views over this single value.
        ''' </summary>
        Public Property PostingOption() As String
            Get
                Return _postingOption
            End Get
            Set(ByVal value As String)
                CanWriteProperty("PostingOption", True)
                If value Is Nothing Then value = String.Empty
                If Not _postingOption.Equals(value) Then
                    _postingOption = value
                    PropertyHasChanged("PostingOption")
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter compares case-insensitively, so a stored "p" also reads as Post. Setting the
        ''' flag True replaces any other code. Setting it False clears the code only when Post was
        ''' actually true: with the code "H", Post = False leaves "H" untouched because nothing
        ''' changed.
        ''' </summary>
        Public Property Post As Boolean
            Get
                Return _postingOption.Equals("P", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(value As Boolean)
                CanWriteProperty("PostingOption", True)
                If Not Post.Equals(value) Then
                    If value Then
                        _postingOption = "P"
                    Else
                        _postingOption = String.Empty
                    End If
                    ' All four flags and PostingOption are notified because a single assignment
                    ' can turn one flag off and another on.
                    PropertyHasChanged("PostingOption")
                    PropertyHasChanged("Post")
                    PropertyHasChanged("Rough")
                    PropertyHasChanged("File")
                    PropertyHasChanged("Hold")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Same rule as Post, using the code "H".
        ''' </summary>
        Public Property Hold As Boolean
            Get
                Return _postingOption.Equals("H", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(value As Boolean)
                CanWriteProperty("PostingOption", True)
                If Not Hold.Equals(value) Then
                    If value Then
                        _postingOption = "H"
                    Else
                        _postingOption = String.Empty
                    End If
                    PropertyHasChanged("PostingOption")
                    PropertyHasChanged("Post")
                    PropertyHasChanged("Hold")
                    PropertyHasChanged("Rough")
                    PropertyHasChanged("File")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Same rule as Post, using the code "R".
        ''' </summary>
        Public Property Rough As Boolean
            Get
                Return _postingOption.Equals("R", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(value As Boolean)
                CanWriteProperty("PostingOption", True)
                If Not Rough.Equals(value) Then
                    If value Then
                        _postingOption = "R"
                    Else
                        _postingOption = String.Empty
                    End If
                    PropertyHasChanged("PostingOption")
                    PropertyHasChanged("File")
                    PropertyHasChanged("Post")
                    PropertyHasChanged("Rough")
                    PropertyHasChanged("Hold")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Same rule as Post, using the code "F".
        ''' </summary>
        Public Property File As Boolean
            Get
                Return _postingOption.Equals("F", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(value As Boolean)
                CanWriteProperty("PostingOption", True)
                If Not File.Equals(value) Then
                    If value Then
                        _postingOption = "F"
                    Else
                        _postingOption = String.Empty
                    End If
                    PropertyHasChanged("PostingOption")
                    PropertyHasChanged("Post")
                    PropertyHasChanged("File")
                    PropertyHasChanged("Rough")
                    PropertyHasChanged("Hold")
                End If
            End Set
        End Property
        Private _treferenceSequenceCode As String = String.Empty
        Public Property TreferenceSequenceCode() As String
            Get
                Return _treferenceSequenceCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TreferenceSequenceCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _treferenceSequenceCode.Equals(value) Then
                    _treferenceSequenceCode = value
                    PropertyHasChanged("TreferenceSequenceCode")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Produces the "code:sequence" form, with each part trimmed, that NewBO, GetBO,
        ''' CloneALD(ID) and CompareTo split back apart. Example: code "A01 " with sequence " 7"
        ''' gives "A01:7".
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object

            Return String.Format("{0}:{1}", _aldCode.Trim, _sequence.Trim)

        End Function

        ''' <summary>
        ''' Compares this object with the ToString text of the argument, which is expected to hold
        ''' "code:sequence". Code is compared first and sequence second, both as strings, so
        ''' sequence "10" sorts before "9".
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim sortKey As String = IDObject.ToString
            ' The regex matches the text before the first colon and each run after a colon.
            ' "A01:002" yields "A01" and "002". An argument without a colon yields only one match,
            ' so reading mcl(1) fails.
            Dim mcl = Regex.Matches(sortKey, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim p1, p2 As String
            p1 = mcl(0).Value.Trim
            p2 = mcl(1).Value.Trim

            If _aldCode.Trim < p1 Then Return -1 Else If _aldCode.Trim > p1 Then Return 1
            If _sequence.Trim < p2 Then Return -1 Else If _sequence.Trim > p2 Then Return 1
            Return 0
        End Function

        ''' <summary>
        ''' Looks up the three codes, then fails only when Source, Target and Ratio are all empty.
        ''' Example: Source "" and Ratio "" with Target "T1" passes; all three "" fails with the
        ''' translated message.
        ''' </summary>
        Private Shared Function AllocationSetValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim ald As ALD = DirectCast(Target, ALD)
            Dim srcObj As ALSInfo
            Dim tgtObj As ALTInfo
            Dim rtoObj As ALRInfo

            srcObj = ALSInfoList.GetALSInfo(ald.Source)
            tgtObj = ALTInfoList.GetALTInfo(ald.Target)
            rtoObj = ALRInfoList.GetALRInfo(ald.Ratio)

            If (String.IsNullOrEmpty(ald.Source) AndAlso String.IsNullOrEmpty(ald.Target) AndAlso String.IsNullOrEmpty(ald.Ratio)) Then
                e.Description = ResStr("the source, ratio and target cannot be empty at the same time")
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Each of the three allocation properties first gets a lookup rule at priority 0 against
        ''' its own info list, then the combined emptiness rule at priority 1; CSLA runs rules in
        ''' priority order.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf ALSInfoList.ContainsCode, "Source", 0)
            ValidationRules.AddRule(AddressOf ALTInfoList.ContainsCode, "Target", 0)
            ValidationRules.AddRule(AddressOf ALRInfoList.ContainsCode, "Ratio", 0)

            ValidationRules.AddRule(AddressOf AllocationSetValidator, "Source", 1)
            ValidationRules.AddRule(AddressOf AllocationSetValidator, "Target", 1)
            ValidationRules.AddRule(AddressOf AllocationSetValidator, "Ratio", 1)

            ' PostingLedger is checked by BDInfoList.ValidBudgetCode; no priority is given, so it
            ' uses the CSLA default.
            ValidationRules.AddRule(AddressOf BDInfoList.ValidBudgetCode, "PostingLedger")

        End Sub


        ''' <summary>
        ''' Adds rules from the class schema's field list on top of the fixed rules: StringRequired
        ''' at priority 0 for required fields, a regex match at priority 1 when a pattern is set,
        ''' and a live-code lookup at priority 2 for fields listed in CATMAPInfoList.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each fld As BusinessRules.ClassField In ClassSchema(Of ALD)._fieldList
                If fld.Required Then
                    ValidationRules.AddRule( _
                    AddressOf Csla.Validation.CommonRules.StringRequired, fld.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                    ValidationRules.AddRule( _
                    AddressOf Csla.Validation.CommonRules.RegExMatch, _
                    New Csla.Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
                End If

                If CATMAPInfoList.ContainsCode(fld.FieldName) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)

            Next
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' Private so that objects come only from the factories, the data portal or cloning; it
        ''' captures the entity code before any data access.
        ''' </summary>
        Private Sub New()
            ' prevent direct create of new object.
            _DTB = velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Returns an object with empty keys and no rule check, built without going through the
        ''' data portal.
        ''' </summary>
        Public Shared Function BlankALD() As ALD
            Return New ALD()
        End Function

        ''' <summary>
        ''' Checks the database through ExistsCommand before creating. An existing code and sequence
        ''' pair is reported as a SecurityException carrying the NOACCESS text, not as a validation
        ''' error.
        ''' </summary>
        Public Shared Function NewALD(ByVal pAldCode As String, ByVal pSequence As String) As ALD
            If KeyDuplicated(pAldCode, pSequence) Then _
                Throw New Security.SecurityException( _
                    String.Format( _
                        ResStr("NOACCESS"), ResStr("ALD")))
            Return DataPortal.Create(Of ALD)( _
            New Criteria(pAldCode, pSequence))
        End Function
        ''' <summary>
        ''' Splits "code:sequence" with the same regex as CompareTo; text after a second colon is
        ''' ignored, so "A:B:C" creates A/B.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As ALD
            Dim mcl = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim p1, p2 As String
            p1 = mcl(0).Value.Trim
            p2 = mcl(1).Value.Trim
            Return NewALD(p1, p2)
        End Function



        ''' <summary>
        ''' The data portal runs DataPortal_Fetch with these key parts. If no row matches, the
        ''' returned object keeps its empty field values.
        ''' </summary>
        Public Shared Function GetALD(ByVal pAldCode As String, ByVal pSequence As String) As ALD
            Return DataPortal.Fetch(Of ALD)( _
            New Criteria(pAldCode, pSequence))
        End Function

        ''' <summary>
        ''' ID form of GetALD; "A01:002" fetches code "A01" with sequence "002".
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As ALD
            Dim mcl = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim p1, p2 As String
            p1 = mcl(0).Value.Trim
            p2 = mcl(1).Value.Trim
            Return GetALD(p1, p2)
        End Function


        ''' <summary>
        ''' Deletes by key without loading the object first; this goes through DataPortal_Delete
        ''' below.
        ''' </summary>
        Public Shared Sub DeleteALD(ByVal pAldCode As String, ByVal pSequence As String)
            DataPortal.Delete(New Criteria(pAldCode, pSequence))
        End Sub

        ''' <summary>
        ''' Rejects an unchanged object with NOTDIRTY and an object with broken rules with INVALID.
        ''' ApplyEdit then commits any open edit level before saving, and the list cache is cleared
        ''' before the base save runs.
        ''' </summary>
        Public Overrides Function Save() As ALD
            If Not IsDirty Then Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
            If Not IsSavable Then Throw New Csla.Validation.ValidationException( _
                String.Format( _
                    ResStr("INVALID"), ResStr("ALD")))
            Me.ApplyEdit()
            ALDInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' CSLA Clone makes a deep copy, _DTB included. The copy gets the new key, and MarkNew
        ''' makes its next Save go through DataPortal_Insert instead of updating the source row.
        ''' </summary>
        Public Function CloneALD(ByVal pAldCode As String, ByVal pSequence As String) As ALD
            Dim obj As ALD = MyBase.Clone
            obj._aldCode = pAldCode
            obj._sequence = pSequence
            obj.MarkNew()
            obj.ApplyEdit()
            Return obj

        End Function
        ''' <summary>
        ''' ID form of CloneALD; a missing colon fails the same way as in NewBO.
        ''' </summary>
        Public Function CloneALD(ByVal ID As String) As ALD
            Dim mcl = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim p1, p2 As String
            p1 = mcl(0).Value.Trim
            p2 = mcl(1).Value.Trim
            Return CloneALD(p1, p2)
        End Function

        ''' <summary>
        ''' RunLocal keeps creation on the client. Rules are checked at once so that a new object
        ''' shows its broken rules, such as the empty allocation set, before any edit.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _aldCode = criteria._aldCode
            _sequence = criteria._sequence


            ValidationRules.CheckRules()
        End Sub

#Region " Data Access "
        ''' <summary>
        ''' Carries the two key parts through the data portal. myKey packs them in the same order
        ''' and the same way as ExistsCommand and DataPortal_Insert, which the exact KEY_FIELDS
        ''' match in fetch and delete depends on.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _aldCode As String = String.Empty
            Public _sequence As String = String.Empty
            Public Sub New(ByVal pAldCode As String, ByVal pSequence As String)
                _aldCode = pAldCode
                _sequence = pSequence
            End Sub
            Public Function myKey() As String
                Dim key As String = String.Empty
                ClassSchema(Of ALD).SetSubData("_aldCode", _aldCode, key)
                ClassSchema(Of ALD).SetSubData("_sequence", _sequence, key)
                Return key
            End Function
        End Class
        ''' <summary>
        ''' Database existence check that runs through the data portal. It captures the entity code
        ''' in its constructor, so the value from the calling context goes along with the command.
        ''' </summary>
        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase

            Public _DTB As String = String.Empty
            Public _aldCode As String = String.Empty
            Public _sequence As String = String.Empty
            Private mExists As Boolean

            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Public Sub New(ByVal pAldCode As String, ByVal pSequence As String)
                _DTB = velvatixContext.CurrentBECode
                _aldCode = pAldCode
                _sequence = pSequence
            End Sub

            ''' <summary>
            ''' Rebuilds the packed key exactly as Criteria.myKey does and counts matching rows for
            ''' this entity and table tag. Any count above zero means the key is taken.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                    Dim key As String = String.Empty
                    ClassSchema(Of ALD).SetSubData("_aldCode", _aldCode, key)
                    ClassSchema(Of ALD).SetSubData("_sequence", _sequence, key)
                    With ctx.DataContext.velvatix_RFMSCs
                        Dim qry = From _row In .Where( _
                                  Function(_row) _row.VELVATIX_DB = _DTB AndAlso _
                                  _row.VELVATIX_TB = zp AndAlso _
                                  _row.KEY_FIELDS = key)
                        mExists = qry.Count > 0
                    End With
                End Using
            End Sub
        End Class

        ''' <summary>
        ''' Reads each matching row and unpacks the key parts from KEY_FIELDS and the other fields
        ''' from PSM_DATA, removing trailing spaces from each value. The exact key match means at
        ''' most the rows for this one key are read.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                With ctx.DataContext.velvatix_RFMSCs
                    Dim qry = From _ALD In .Where( _
                              Function(_ALD) _ALD.VELVATIX_DB = _DTB AndAlso _
                              _ALD.VELVATIX_TB = zp AndAlso _
                              _ALD.KEY_FIELDS = criteria.myKey)
                    For Each rfsc In qry
                        Dim keyS As String = rfsc.KEY_FIELDS.TrimEnd
                        Dim data As String = rfsc.PSM_DATA.TrimEnd
                        _aldCode = ClassSchema(Of ALD).GetSubData("_aldCode", rfsc.KEY_FIELDS).TrimEnd
                        _sequence = ClassSchema(Of ALD).GetSubData("_sequence", rfsc.KEY_FIELDS).TrimEnd
                        _descriptn = ClassSchema(Of ALD).GetSubData("_descriptn", data).TrimEnd
                        _source = ClassSchema(Of ALD).GetSubData("_source", data).TrimEnd
                        _ratio = ClassSchema(Of ALD).GetSubData("_ratio", data).TrimEnd
                        _target = ClassSchema(Of ALD).GetSubData("_target", data).TrimEnd
                        _updated = ClassSchema(Of ALD).GetSubData("_updated", data).TrimEnd
                        _postingLedger = ClassSchema(Of ALD).GetSubData("_postingLedger", data).TrimEnd
                        _postingOption = ClassSchema(Of ALD).GetSubData("_postingOption", data).TrimEnd
                        _treferenceSequenceCode = ClassSchema(Of ALD).GetSubData("_treferenceSequenceCode", data).TrimEnd
                    Next
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Packs the two key fields and the eight data fields and passes them to the InsertUpdate
        ''' procedure, together with the entity code, table tag, ALD code and today's date converted
        ''' by ToSunDate. Adding a persisted field needs a matching SetSubData here and a GetSubData
        ''' in DataPortal_Fetch.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim key As String = String.Empty
                ClassSchema(Of ALD).SetSubData("_aldCode", _aldCode, key)
                ClassSchema(Of ALD).SetSubData("_sequence", _sequence, key)
                Dim data As String = String.Empty
                ClassSchema(Of ALD).SetSubData("_descriptn", _descriptn, data)
                ClassSchema(Of ALD).SetSubData("_source", _source, data)
                ClassSchema(Of ALD).SetSubData("_ratio", _ratio, data)
                ClassSchema(Of ALD).SetSubData("_target", _target, data)
                ClassSchema(Of ALD).SetSubData("_updated", _updated, data)
                ClassSchema(Of ALD).SetSubData("_postingLedger", _postingLedger, data)
                ClassSchema(Of ALD).SetSubData("_postingOption", _postingOption, data)
                ClassSchema(Of ALD).SetSubData("_treferenceSequenceCode", _treferenceSequenceCode, data)
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, zp, key, _aldCode, Today.ToSunDate, data)
            End Using
        End Sub

        ''' <summary>
        ''' Updates reuse the insert path, so one InsertUpdate call serves both new and existing
        ''' rows.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Rebuilds criteria from the object's current key so that self-delete and the static
        ''' DeleteALD share one path.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_aldCode, _sequence))
        End Sub

        ''' <summary>
        ''' Removes every row matching the entity, tag and packed key, then submits the change
        ''' within the same data context.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                With ctx.DataContext.velvatix_RFMSCs
                    Dim qry = From _ALD In .Where( _
                              Function(_ALD) _ALD.VELVATIX_DB = _DTB AndAlso _
                              _ALD.VELVATIX_TB = zp AndAlso _
                              _ALD.KEY_FIELDS = criteria.myKey)
                    ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(qry)
                    ctx.DataContext.SubmitChanges()
                End With

            End Using

        End Sub

        ''' <summary>
        ''' Clears the cached ALDInfoList after each data-portal call that runs on the server, so
        ''' lists read later pick up inserts, updates and deletes.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete( _
            ByVal e As Csla.DataPortalEventArgs)
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
                ALDInfoList.InvalidateCache()
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Answers from ALDInfoList using the whole ID, without querying the database;
        ''' KeyDuplicated is the database check.
        ''' </summary>
        Public Shared Function Exists(ByVal ID As String) As Boolean
            Dim pID As String = ID
            Dim rst As ALDInfo = Nothing
            Return ALDInfoList.ContainsID(pID, rst)
        End Function

        ''' <summary>
        ''' Cached-list check by the separate code and sequence; the ALDInfo that is found is
        ''' discarded.
        ''' </summary>
        Public Shared Function Exists(ByVal pAldCode As String, ByVal pSequence As String) As Boolean
            Dim pAldCode1 As String = pAldCode
            Dim pSequence1 As String = pSequence
            Dim rst As ALDInfo = Nothing
            Return ALDInfoList.ContainsCode(pAldCode1, pSequence1, rst)
        End Function

        ''' <summary>
        ''' Runs ExistsCommand against the database; NewALD uses it to refuse keys that already
        ''' exist.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pAldCode As String, ByVal pSequence As String) As Boolean
            Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pAldCode, pSequence))
            Return cmd.Exists
        End Function
        ''' <summary>
        ''' IGenPartObject clone entry point; it parses "code:sequence" and returns the clone as
        ''' Object.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
            Dim mcl = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim p1, p2 As String
            p1 = mcl(0).Value.Trim
            p2 = mcl(1).Value.Trim
            Return CloneALD(p1, p2)

        End Function

        ''' <summary>
        ''' Delegates to the static GetBO so that generic callers can fetch through an instance.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function
        ''' <summary>
        ''' Returns the standard reference commands followed by a "|" entry and a "Test" command.
        ''' </summary>
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Dim cstNamesList = Action.StandardReferenceCommands.ToList
            cstNamesList.Add("|")
            cstNamesList.Add("Test")
            Return cstNamesList.ToArray

        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(ALD).ToString
        End Function


        ''' <summary>
        ''' Short type name, derived from the full name through the Leaf extension.
        ''' </summary>
        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(ALD).ToString.Leaf
        End Function


        ''' <summary>
        ''' Gives generic screens the ALD info list to query.
        ''' </summary>
        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return ALDInfoList.GetALDInfoList
        End Function
    End Class
End Namespace
