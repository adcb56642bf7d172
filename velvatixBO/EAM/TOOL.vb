' Two CSLA business classes live here. NORMInfoList is a read-only list of NORMInfo rows filtered
' by DTB. It is cached in shared fields, fetched again when the context's CurrentBECode changes,
' and indexed by a dictionary that backs the lookup, validation, XML export and report helpers.
' TOOL is an editable business object for one tool row, keyed by DTB and tool number, and exposes
' every stored value as a string property. Its factory methods go through DataPortal, which calls
' the matching DataPortal_Create, Fetch, Insert, Update or Delete method. Saving or finishing a
' server-side portal call clears the TOOLInfoList cache so that lists reload.
#Region " Imports "

Imports System.Text
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.DataAccess.DataPortalExtensions
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules

#End Region

Namespace EAM


    ''' <summary>
    ''' Only one loaded instance is kept per process, in _list. All code lookups go through
    ''' GetNORMDic, which is built from that instance, so both caches must be cleared together.
    ''' </summary>
    <Serializable()> _
    Public Class NORMInfoList
        Inherits Csla.ReadOnlyListBase(Of NORMInfoList, NORMInfo)


#Region " Common Code "

#Region " Business Methods "

        ' define a public shared method to provide access to the item list
        ' This data is cached for rapid re-load
        Public Shared Function GetNORMInfoList() As NORMInfoList
            ' this is static, but you can implement instance cache if you prefer
            If _list Is Nothing Or _DTB <> velvatixContext.CurrentBECode Then

                ' The code is recorded before the fetch because DataPortal_Fetch reads the shared
                ' _DTB as its @DTB parameter. The list is therefore loaded for the BE code that is
                ' current at this moment.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of NORMInfoList)(New FilterCriteria)
            End If
            ' Every caller gets the same instance until InvalidateCache runs or the BE code
            ' changes.
            Return _list

        End Function


        ''' <summary>
        ''' The list last fetched, shared by all callers in the process.
        ''' </summary>
        Private Shared _list As NORMInfoList
        ''' <summary>
        ''' Maps each NORMInfo.Code to its item. GetNORMDic rebuilds it from _list.
        ''' </summary>
        Private Shared _normDic As Dictionary(Of String, NORMInfo)  'LOADCODES
        ''' <summary>
        ''' The BE code the dictionary was built for. It is tracked apart from _DTB, so the
        ''' dictionary rebuilds on a code change even when the list has already been fetched again
        ''' by another path.
        ''' </summary>
        Private Shared _normDicDTB As String = String.Empty
        ''' <summary>
        ''' The BE code of the cached list. DataPortal_Fetch also reads it as the query filter.
        ''' </summary>
        Private Shared _DTB As String = String.Empty

        ''' <summary>
        ''' Only the cached objects are dropped; the recorded BE codes stay. The next
        ''' GetNORMInfoList or GetNORMDic call sees Nothing and reloads.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _normDic = Nothing
        End Sub

        ''' <summary>
        ''' RetInfo is ByRef, so a caller can get the matching item along with the Boolean result.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pLineNo As Integer, _
            Optional ByRef RetInfo As NORMInfo = Nothing) As Boolean


            ' The placeholder from EmptyNORMInfo is assigned first, so a miss still hands back an
            ' object built for the number that was asked for.
            RetInfo = NORMInfo.EmptyNORMInfo(pLineNo)
            ' Each GetNORMDic call checks the BE code and may rebuild the dictionary before
            ' answering.
            If GetNORMDic.ContainsKey(pLineNo) Then
                RetInfo = GetNORMDic.Item(pLineNo)
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' This is the CSLA rule-method signature. The value of the property named in e is read
        ''' through late binding, so the rule can be attached to any property that holds a code as
        ''' text.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim tmpString As String = CallByName(Target, e.PropertyName, CallType.Get)
            ' Empty input passes here so that only the Required rule reports it. Non-numeric text
            ' fails the rule like an unknown code.
            If String.IsNullOrEmpty(tmpString) Then Return True 'let Required deal with nullity
            Dim ID As Integer = 0

            Dim Info As NORMInfo = Nothing
            If (Integer.TryParse(tmpString, ID) AndAlso ContainsCode(ID, Info)) Then

                Return True
            Else
                ' The NOSUCHITEM resource is formatted with the NORM resource as {0} and the raw
                ' input as {1}. For input "99" that has no match, the message names 99.
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM") _
                    , SatResourceProxy.ResStr("NORM"), tmpString)

                Return False
            End If
        End Function

        ''' <summary>
        ''' Always returns an object: the stored item when the number is found, otherwise the
        ''' placeholder. The Boolean result of ContainsCode is ignored.
        ''' </summary>
        Public Shared Function GetNORMInfo(ByVal pLineNo As Integer) As NORMInfo

            Dim RetInfo As NORMInfo = NORMInfo.EmptyNORMInfo(pLineNo)
            ContainsCode(pLineNo, RetInfo)
            Return RetInfo
        End Function


        ''' <summary>
        ''' An unknown number yields whatever description the placeholder carries, not an error.
        ''' </summary>
        Public Shared Function GetDescription(ByVal pLineNo As Integer) As String
            Return GetNORMInfo(pLineNo).Description
        End Function

        ''' <summary>
        ''' Exports every NORM whose Code lies between Code_From and Code_To, both ends included, to
        ''' an XML file. It returns the number of rows written.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, _
                                           ByVal Code_To As String, _
                                           ByVal FileName As String) As Integer
            ' The table name becomes the element name of each row when WriteXml writes the file.
            Dim tb As DataTable = New DataTable(GetType(NORM).ToString)
            ' ObjectAdapter.Fill adds one row per object and creates columns from the object's
            ' properties.
            Dim ad As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

            ' The range test runs against the cached info list. Each match then loads its full
            ' NORM object, so one fetch is made per exported item.
            For Each e As NORMInfo In GetNORMInfoList()
                If e.Code >= Code_From AndAlso e.Code <= Code_To Then _
                ad.Fill(tb, NORM.GetBO(e.ToString))
            Next

            ' These removals keep CSLA's state properties out of the file. The empty Catch means
            ' that if one Remove throws, for example because no item matched and the table has no
            ' columns, the later removals are skipped and the export goes on.
            Try
                tb.Columns.Remove("IsNew")
                tb.Columns.Remove("IsValid")
                tb.Columns.Remove("IsSavable")
                tb.Columns.Remove("IsDeleted")
                tb.Columns.Remove("IsDirty")
                tb.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception

            End Try


            ' To remove any element level from the xml file
            For Each o As DataColumn In tb.Columns
                ' Attribute mapping writes each value as an attribute of its row element instead
                ' of as a child element.
                o.ColumnMapping = MappingType.Attribute
            Next
            tb.WriteXml(FileName)
            ' Zero means no code fell inside the range, and an XML file is still written.
            Return tb.Rows.Count
        End Function   'TransferOut

        ''' <summary>
        ''' The cache is cleared first so that the report reflects the database at call time rather
        ''' than an older cached list. ObjectShredder turns the items into one DataTable, returned
        ''' as the only entry of the list.
        ''' </summary>
        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            InvalidateCache()
            Dim lst As List(Of NORMInfo) = GetNORMInfoList.ToList
            Dim sh As New ObjectShredder(Of NORMInfo)() ' the helper to convert to DataTable
            Dim tList As New List(Of DataTable)
            tList.Add(sh.Shred(lst, Nothing, System.Data.LoadOption.OverwriteChanges))
            Return tList
        End Function


#Region " Data Access "

        ''' <summary>
        ''' This class carries no data. It only selects the DataPortal_Fetch overload, because the
        ''' filter value comes from the shared _DTB.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria

        End Class


        ''' <summary>
        ''' The constructor is private, which forces creation through DataPortal. Every new instance
        ''' also writes the current BE code into the shared _DTB.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' The lock serializes loads in this process. IsReadOnly is opened so that Add works, and
        ''' list-changed events are muted during the load; both are restored afterwards.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            SyncLock _lockObj
                RaiseListChangedEvents = False
                IsReadOnly = False
                Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                    cn.Open()
                    Using cm As SqlClient.SqlCommand = CreateSQLCommand(cn)
                        ' Each row of the table that matches the shared _DTB becomes one NORMInfo
                        ' built by NORMInfo.GetNORMInfo.
                        cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_NORM WHERE DTB=@DTB</SqlText>.Value.Trim
                        cm.Parameters.AddWithValue("@DTB", _DTB)
                        Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                            Dim Info As NORMInfo
                            While dr.Read()
                                Info = NORMInfo.GetNORMInfo(dr)
                                Me.Add(Info)
                            End While
                        End Using 'dr
                    End Using 'cmd
                End Using 'cn
                IsReadOnly = True
                RaiseListChangedEvents = True
            End SyncLock
        End Sub


#End Region

#End Region

        ''' <summary>
        ''' A lock object used only by NORMInfoList loads. TOOL has its own.
        ''' </summary>
        Private Shared _lockObj As New Object

        ''' <summary>
        ''' Retrieve the Dictionary collection in the cache, 
        ''' generates it all when it is empty (first call)
        ''' </summary>
        Private Shared Function GetNORMDic() As Dictionary(Of String, NORMInfo)  'LOADCODES
            ' The dictionary is rebuilt when it is missing or was built for another BE code.
            ' GetNORMInfoList refreshes the list itself first if needed. Codes must be unique
            ' within one BE code, because Dictionary.Add throws on a repeated key.
            If _normDic Is Nothing OrElse _normDicDTB <> velvatixContext.CurrentBECode Then
                _normDic = New Dictionary(Of String, NORMInfo)
                For Each b As NORMInfo In GetNORMInfoList()
                    _normDic.Add(b.Code, b)
                Next
                ' The BE code is recorded only after every item has been added.
                _normDicDTB = velvatixContext.CurrentBECode
            End If
            Return _normDic
        End Function

#End Region

    End Class

    <Serializable()> _
    Partial Public Class TOOL
        Inherits Csla.BusinessBase(Of TOOL)
        Implements velvatix.Helper.IGenPartObject, IComparable, IDocLink

#Region " Common Code "

        ''' <summary>
        ''' The DTB value that the fetch, insert and delete of this object filter or store by. Fetch
        ''' and delete send an empty string when it is Nothing.
        ''' </summary>
        Private _DTB As String

#Region " Business Methods "

        Private _toolNo As String
        Private _toolName As String
        Private _toolDescriptn As String
        ''' <summary>
        ''' These typed holders are exchanged as text through the public properties and sent to the
        ''' database through their DBValue.
        ''' </summary>
        Private _toolRate As SmartFloat
        Private _quantity As SmartInt32
        Private _stocked As String
        Private _outSide As String
        Private _suspend As String
        Private _vendor As String
        Private _ctrNo As String
        Private _accntCode As String
        Private _updated As SmartFloat
        Private _updatedBy As String
        Private _toolExtDesc1 As String
        Private _toolExtDesc2 As String
        Private _toolDate1 As SmartDate
        Private _toolDate2 As SmartDate
        Private _toolValue1 As SmartFloat
        Private _toolValue2 As SmartFloat


        ''' <summary>
        ''' The attribute marks the tool number as the primary key and not an identity column. It
        ''' has no setter and is set only by DataPortal_Create, FetchObject and CloneTOOL.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ToolNo() As String
            Get
                Return _toolNo
            End Get
        End Property

        ''' <summary>
        ''' The same setter pattern repeats for each editable property. CanWriteProperty with True
        ''' throws when the user may not write. Nothing becomes an empty string. PropertyHasChanged,
        ''' which marks the object dirty and reruns its rules, is raised only on a real change;
        ''' setting "Drill" over "Drill" changes nothing.
        ''' </summary>
        Public Property ToolName() As String
            Get
                Return _toolName
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolName", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolName.Equals(value) Then
                    _toolName = value
                    PropertyHasChanged("ToolName")
                End If
            End Set
        End Property

        Public Property ToolDescriptn() As String
            Get
                Return _toolDescriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolDescriptn", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolDescriptn.Equals(value) Then
                    _toolDescriptn = value
                    PropertyHasChanged("ToolDescriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Text in and out is converted by the SmartFloat holder, not here.
        ''' </summary>
        Public Property ToolRate() As String
            Get
                Return _toolRate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolRate", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolRate.Equals(value) Then
                    _toolRate.Text = value
                    PropertyHasChanged("ToolRate")
                End If
            End Set
        End Property

        Public Property Quantity() As String
            Get
                Return _quantity.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Quantity", True)
                If value Is Nothing Then value = String.Empty
                If Not _quantity.Equals(value) Then
                    _quantity.Text = value
                    PropertyHasChanged("Quantity")
                End If
            End Set
        End Property

        Public Property Stocked() As String
            Get
                Return _stocked
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Stocked", True)
                If value Is Nothing Then value = String.Empty
                If Not _stocked.Equals(value) Then
                    _stocked = value
                    PropertyHasChanged("Stocked")
                End If
            End Set
        End Property

        Public Property OutSide() As String
            Get
                Return _outSide
            End Get
            Set(ByVal value As String)
                CanWriteProperty("OutSide", True)
                If value Is Nothing Then value = String.Empty
                If Not _outSide.Equals(value) Then
                    _outSide = value
                    PropertyHasChanged("OutSide")
                End If
            End Set
        End Property

        Public Property Suspend() As String
            Get
                Return _suspend
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Suspend", True)
                If value Is Nothing Then value = String.Empty
                If Not _suspend.Equals(value) Then
                    _suspend = value
                    PropertyHasChanged("Suspend")
                End If
            End Set
        End Property

        Public Property Vendor() As String
            Get
                Return _vendor
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Vendor", True)
                If value Is Nothing Then value = String.Empty
                If Not _vendor.Equals(value) Then
                    _vendor = value
                    PropertyHasChanged("Vendor")
                End If
            End Set
        End Property

        Public Property CtrNo() As String
            Get
                Return _ctrNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty("CtrNo", True)
                If value Is Nothing Then value = String.Empty
                If Not _ctrNo.Equals(value) Then
                    _ctrNo = value
                    PropertyHasChanged("CtrNo")
                End If
            End Set
        End Property

        Public Property AccntCode() As String
            Get
                Return _accntCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AccntCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _accntCode.Equals(value) Then
                    _accntCode = value
                    PropertyHasChanged("AccntCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only here. On save the stored value is replaced by the current time from
        ''' Now.ToSunDate, not taken from this field.
        ''' </summary>
        Public ReadOnly Property Updated() As String
            Get
                Return _updated.Text
            End Get
        End Property

        ''' <summary>
        ''' Read-only here. Each save writes the context's CurrentUserCode in its place.
        ''' </summary>
        Public ReadOnly Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
        End Property

        Public Property ToolExtDesc1() As String
            Get
                Return _toolExtDesc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolExtDesc1", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolExtDesc1.Equals(value) Then
                    _toolExtDesc1 = value
                    PropertyHasChanged("ToolExtDesc1")
                End If
            End Set
        End Property

        Public Property ToolExtDesc2() As String
            Get
                Return _toolExtDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolExtDesc2", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolExtDesc2.Equals(value) Then
                    _toolExtDesc2 = value
                    PropertyHasChanged("ToolExtDesc2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The SmartDate holder handles the text form of the date.
        ''' </summary>
        Public Property ToolDate1() As String
            Get
                Return _toolDate1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolDate1", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolDate1.Equals(value) Then
                    _toolDate1.Text = value
                    PropertyHasChanged("ToolDate1")
                End If
            End Set
        End Property

        Public Property ToolDate2() As String
            Get
                Return _toolDate2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolDate2", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolDate2.Equals(value) Then
                    _toolDate2.Text = value
                    PropertyHasChanged("ToolDate2")
                End If
            End Set
        End Property

        Public Property ToolValue1() As String
            Get
                Return _toolValue1.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolValue1", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolValue1.Equals(value) Then
                    _toolValue1.Text = value
                    PropertyHasChanged("ToolValue1")
                End If
            End Set
        End Property

        Public Property ToolValue2() As String
            Get
                Return _toolValue2.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ToolValue2", True)
                If value Is Nothing Then value = String.Empty
                If Not _toolValue2.Equals(value) Then
                    _toolValue2.Text = value
                    PropertyHasChanged("ToolValue2")
                End If
            End Set
        End Property



        ' The base class uses this to set the value of the Id
        ' Use the public ID property to set the value via code
        '     as ID should be read-only to all other code
        Protected Overrides Function GetIdValue() As Object
            ' CSLA uses this value as the object's identity, so two TOOL objects with the same
            ' number count as the same object.
            Return _toolNo
        End Function

        ''' <summary>
        ''' Compares the trimmed tool number with the trimmed ToString of the other object. For
        ''' example, "T01 " against " T01" returns 0.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim temp As String = IDObject.ToString
            Dim check As String = temp.Trim
            If Me._toolNo.Trim < check Then
                Return -1
            ElseIf Me._toolNo.Trim > check Then
                Return 1
            End If
            Return 0 'default equal
        End Function

#End Region

#Region " Validation Rules "

        Private Sub AddSharedCommonRules()
            'Add the rules that are shared with all Criteria objects
        End Sub

        ''' <summary>
        ''' Rules come from the field metadata in ClassSchema(Of TOOL): StringRequired for required
        ''' fields, RegExMatch for fields with a pattern, and LKUInfoList.ContainsLiveCode for
        ''' fields known to CATMAPInfoList. The priorities 0, 1 and 2 make the required check run
        ''' before the format check, and the format check before the lookup.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            'Add here rules needed for the editable version.

            AddSharedCommonRules()

            Dim tmpCommonFieldInfo As ClassField
            For Each tmpCommonFieldInfo In ClassSchema(Of TOOL)._fieldList


                If tmpCommonFieldInfo.Required Then

                    ValidationRules.AddRule( _
                        AddressOf Csla.Validation.CommonRules.StringRequired _
                    , tmpCommonFieldInfo.FieldName, 0)


                End If

                If Not String.IsNullOrEmpty(tmpCommonFieldInfo.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                        New Csla.Validation.CommonRules.RegExRuleArgs(tmpCommonFieldInfo.FieldName, tmpCommonFieldInfo.RegexPattern), 1)
                End If

                If CATMAPInfoList.ContainsCode(tmpCommonFieldInfo.FieldName) Then

                    ValidationRules.AddRule( _
                        AddressOf LKUInfoList.ContainsLiveCode _
                        , tmpCommonFieldInfo.FieldName, 2)

                End If

            Next

            ' The base class rules are added after the ones driven by the schema.
            MyBase.AddBusinessRules()


        End Sub

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' This path skips DataPortal_Create, so no key is set and no rules are checked until
        ''' later.
        ''' </summary>
        Public Shared Function BlankTOOL() As TOOL

            Return New TOOL

        End Function

        ''' <summary>
        ''' A key that already exists for the current BE code is refused with a SecurityException
        ''' carrying the NOACCESS message. Otherwise DataPortal_Create builds the object.
        ''' </summary>
        Public Shared Function NewTOOL(ByVal pToolNo As String) As TOOL
            If KeyDuplicated(pToolNo) Then
                Throw New Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("TOOL")))
            End If

            Return DataPortal.Create(Of TOOL)(New Criteria(pToolNo))
        End Function

        ''' <summary>
        ''' The ID is trimmed before the duplicate check, so NewBO(" T1 ") checks and creates "T1".
        ''' </summary>
        Public Overloads Shared Function NewBO(ByVal ID As String) As TOOL

            Dim Cd As String = ID.Trim

            Return NewTOOL(Cd)

        End Function

        ''' <summary>
        ''' If no row matches, the object returned still has its fields at their initial values.
        ''' </summary>
        Public Shared Function GetTOOL(ByVal pToolNo As String) As TOOL
            Return DataPortal.Fetch(Of TOOL)(New Criteria(pToolNo))
        End Function

        Public Overloads Shared Function GetBO(ByVal ID As String) As TOOL
            Dim Cd As String = ID.Trim
            Return GetTOOL(Cd)
        End Function

        ''' <summary>
        ''' Deletes by key straight away, without loading the object first.
        ''' </summary>
        Public Shared Sub DeleteTOOL(ByVal pToolNo As String)
            DataPortal.Delete(New Criteria(pToolNo))
        End Sub

#End Region

        ''' <summary>
        ''' These checks give localized messages before the CSLA save runs: NOTDIRTY when nothing
        ''' changed, INVALID formatted with TOOL when rules are broken. The cache is cleared before
        ''' the save, so lists reload even if the save then fails.
        ''' </summary>
        Public Overrides Function Save() As TOOL

            If Not Me.IsDirty Then
                Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            ElseIf Not Me.IsSavable Then
                Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("TOOL")))
            Else
                Me.ApplyEdit()
                TOOLInfoList.InvalidateCache()
                Return MyBase.Save()
            End If

        End Function

        ''' <summary>
        ''' Copies this object with a new trimmed tool number and marks the copy new. Updated and
        ''' UpdatedBy carry over until the copy is saved. Rules are checked again against the new
        ''' values.
        ''' </summary>
        Public Function CloneTOOL(ByVal ID As String) As TOOL
            Dim TOOL As TOOL = MyBase.Clone()
            Dim Cd As String = ID.Trim
            TOOL._toolNo = Cd
            TOOL.MarkNew()
            TOOL.ApplyEdit()
            TOOL.ValidationRules.CheckRules()
            Return TOOL
        End Function

#Region " Data Access "

#Region " Criteria "

        ''' <summary>
        ''' Carries the tool number through the data portal. The DTB comes from the instance field.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria

            Public _toolNo As String = String.Empty

            Public Sub New(ByVal pToolNo As String)
                Me._toolNo = pToolNo
            End Sub

        End Class

#End Region

        ''' <summary>
        ''' RunLocal keeps creation on the client with no database access. It only sets the key and
        ''' runs the rules, so required fields show as broken at once.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _toolNo = criteria._toolNo
            Me.ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' A missing row leaves the fields untouched and MarkOld uncalled.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using ctm As ConnectionManager = ConnectionManager.GetManager()
                Using cmd As SqlClient.SqlCommand = CreateSQLCommand(ctm.Connection)
                    cmd.CommandText = <SqlText>SELECT * FROM velvatix_EAM_TOOL WHERE DTB=@DTB AND TOOL_NO =@TOOL_NO</SqlText>.Value.Trim
                    cmd.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    cmd.Parameters.AddWithValue("@TOOL_NO", If(criteria._toolNo, String.Empty))
                    Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader())
                        If dr.Read() Then
                            FetchObject(dr)

                            ' With the object marked old, a later Save goes to DataPortal_Update,
                            ' not DataPortal_Insert.
                            Me.MarkOld()
                        End If
                    End Using 'datareader

                End Using 'command

            End Using 'ConnectionManager

        End Sub

        Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)

            ' Trailing spaces are stripped from stored text. SafeDataReader returns empty or zero
            ' values for database nulls instead of throwing.
            _toolNo = dr.GetString("TOOL_NO").TrimEnd
            _toolName = dr.GetString("TOOL_NAME").TrimEnd
            _toolDescriptn = dr.GetString("TOOL_DESCRIPTN").TrimEnd
            ' Numeric column values are assigned to Text, and the holder converts them.
            _toolRate.Text = dr.GetDecimal("TOOL_RATE")
            _quantity.Text = dr.GetInt32("QUANTITY")
            _stocked = dr.GetString("STOCKED").TrimEnd
            _outSide = dr.GetString("OUT_SIDE").TrimEnd
            _suspend = dr.GetString("SUSPEND").TrimEnd
            _vendor = dr.GetString("VENDOR").TrimEnd
            _ctrNo = dr.GetString("CTR_NO").TrimEnd
            _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
            ' UPDATED is read as an integer and kept in a SmartFloat.
            _updated.Text = dr.GetInt32("UPDATED")
            _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
            _toolExtDesc1 = dr.GetString("TOOL_EXT_DESC1").TrimEnd
            _toolExtDesc2 = dr.GetString("TOOL_EXT_DESC2").TrimEnd
            _toolDate1.Text = dr.GetInt32("TOOL_DATE1")
            _toolDate2.Text = dr.GetInt32("TOOL_DATE2")
            _toolValue1.Text = dr.GetDecimal("TOOL_VALUE1")
            _toolValue2.Text = dr.GetDecimal("TOOL_VALUE2")

        End Sub

        ''' <summary>
        ''' Shared by every TOOL in the process, so inserts and updates run one at a time.
        ''' </summary>
        Private Shared _lockObj As New Object
        ''' <summary>
        ''' DataPortal_Update also calls this method, so one stored procedure handles both new and
        ''' existing rows.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()

            SyncLock _lockObj
                Using ctm As ConnectionManager = ConnectionManager.GetManager()
                    Using cmd As SqlClient.SqlCommand = CreateSQLCommand(ctm.Connection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "velvatix_TOOL_InsertUpdate"
                        AddInsertParameters(cmd)
                        cmd.ExecuteNonQuery()

                    End Using 'command
                End Using 'ConnectionManager
            End SyncLock
        End Sub

        ''' <summary>
        ''' Text fields are trimmed at both ends here, while FetchObject trims only the end. UPDATED
        ''' and UPDATED_BY always come from the current time and user, so the row records the last
        ''' writer.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

            With cm
                .Parameters.AddWithValue("@DTB", _DTB)
                .Parameters.AddWithValue("@TOOL_NO", _toolNo.Trim)
                .Parameters.AddWithValue("@TOOL_NAME", _toolName.Trim)
                .Parameters.AddWithValue("@TOOL_DESCRIPTN", _toolDescriptn.Trim)
                .Parameters.AddWithValue("@TOOL_RATE", _toolRate.DBValue)
                .Parameters.AddWithValue("@QUANTITY", _quantity.DBValue)
                .Parameters.AddWithValue("@STOCKED", _stocked.Trim)
                .Parameters.AddWithValue("@OUT_SIDE", _outSide.Trim)
                .Parameters.AddWithValue("@SUSPEND", _suspend.Trim)
                .Parameters.AddWithValue("@VENDOR", _vendor.Trim)
                .Parameters.AddWithValue("@CTR_NO", _ctrNo.Trim)
                .Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
                .Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
                .Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
                .Parameters.AddWithValue("@TOOL_EXT_DESC1", _toolExtDesc1.Trim)
                .Parameters.AddWithValue("@TOOL_EXT_DESC2", _toolExtDesc2.Trim)
                .Parameters.AddWithValue("@TOOL_DATE1", _toolDate1.DBValue)
                .Parameters.AddWithValue("@TOOL_DATE2", _toolDate2.DBValue)
                .Parameters.AddWithValue("@TOOL_VALUE1", _toolValue1.DBValue)
                .Parameters.AddWithValue("@TOOL_VALUE2", _toolValue2.DBValue)
            End With
        End Sub

        ''' <summary>
        ''' Update reuses the insert path, so saving a new or an existing object runs the same
        ''' procedure.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Reached when a deleted object is saved. It reuses the criteria-based delete with the
        ''' object's current number.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_toolNo))
        End Sub


        ''' <summary>
        ''' Deleting a key that has no row raises no error.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctm As ConnectionManager = ConnectionManager.GetManager()
                Using cmd As SqlClient.SqlCommand = CreateSQLCommand(ctm.Connection)
                    cmd.CommandText = <SqlText>DELETE velvatix_EAM_TOOL WHERE DTB=@DTB AND TOOL_NO=@TOOL_NO</SqlText>.Value.Trim
                    cmd.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    cmd.Parameters.AddWithValue("@TOOL_NO", If(criteria._toolNo, String.Empty))
                    cmd.ExecuteNonQuery()
                End Using 'command
            End Using 'ConnectionManager
        End Sub

#End Region

        ''' <summary>
        ''' This runs after every data portal operation, fetch included. Clearing the cache on the
        ''' server side matches the client-side clear done in Save.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)

            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then

                TOOLInfoList.InvalidateCache()
            End If
        End Sub

#Region " Special Methods "

        ''' <summary>
        ''' Answers from the cached TOOLInfoList. KeyDuplicated asks the database directly.
        ''' </summary>
        Public Shared Function Exists(ByVal pToolNo As String) As Boolean

            Return TOOLInfoList.ContainsCode(pToolNo)

        End Function

        ''' <summary>
        ''' Builds the SQL text inline with single quotes doubled, so a number like O'1 becomes
        ''' 'O''1'. It filters by the context's CurrentBECode, not the instance _DTB.
        ''' </summary>
        Shared Function KeyDuplicated(ByVal pToolNo As String) As Boolean

            Dim SQL As String = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_TOOL WHERE DTB='<%= If(velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND TOOL_NO='<%= If(pToolNo, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim()
            Return SQLCommander.GetScalarInteger(SQL, "") > 0

        End Function

#End Region

#Region " IGenpartObject "

        ''' <summary>
        ''' These IGenPartObject members let generic code clone, load and list TOOL objects by ID
        ''' without knowing the type.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return CloneTOOL(newId)
        End Function

        ''' <summary>
        ''' Goes through GetBO, so the ID is trimmed before fetching.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return getBO1(id)
        End Function

        Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands
        End Function

        Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(TOOL).ToString
        End Function

        Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            ' Returns the full type name passed through Leaf.
            Return Leaf(GetType(TOOL).ToString)
        End Function

        Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return TOOLInfoList.GetTOOLInfoList
        End Function
#End Region

#Region " IDocLink "

        ''' <summary>
        ''' The tool number serves as the document link reference.
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return _toolNo
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return String.Format(Leaf(Me.GetType.ToString))
        End Function

#End Region


    End Class

End Namespace
