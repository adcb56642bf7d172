' Stores a dashboard as one row of velvatix_RFMSC, keyed by business-entity code and a four-digit
' page key, with its body kept as compressed XML in PSM_DATA. Reads go through the CSLA data
' portal to DataPortal_Fetch, which picks the newer or older row format from the criteria or
' RunVersion; FetchObject then unpacks the LOOKUP column and the XML through RestoreFromXML.
' Writes go through Save, which allocates a page key when none is set, and then DataPortal_Insert,
' which rebuilds the XML with SaveToXml plus a format-specific layout element. The eleven
' parameters P1–P10 and L1 are mirrored in a lazily built variables dictionary, which the setters,
' UpdateVariables and the XML restore keep in step. Saves and deletes invalidate the DDBInfoList
' cache, which the Exists checks and link-text lookups read.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports Csla.Security
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.Context
Imports System.ComponentModel
Imports velvatix.UsrMan
Imports velvatix.Helper.Extensions

Namespace Gadget
''' <summary>
''' CSLA editable root for one dashboard. It is serializable so the data portal can carry it between
''' client and server, and it is comparable against an id string of the form
''' &lt;database&gt;:&lt;page&gt;.
''' </summary>
<Serializable()> _
Public Class DDB
    Inherits BusinessBase(Of DDB)
    Implements IGenPartObject, IComparable

    ''' <summary>
    ''' Business-entity code of the row (VELVATIX_DB). The constructor and CloneDDB set it from the
    ''' current context, DataPortal_Create from the criteria, and FetchObject from the row. It forms
    ''' the first half of every id string.
    ''' </summary>
    Public _DTB As String = String.Empty
    ''' <summary>
    ''' VELVATIX_TB values that mark the older and newer storage formats in velvatix_RFMSC.
    ''' </summary>
    Public Const _TBL As String = "DDB"
    ''' <summary>
    ''' Every fetch, delete and page-key query names one or both of these values, so a key is found
    ''' and removed whichever format it was saved in.
    ''' </summary>
    Public Const _DDB2 As String = "DD4"

    ''' <summary>
    ''' Set only by NotAccessibleDDB, so callers can tell a placeholder for a dashboard hidden by
    ''' security apart from the plain blank one from BlankDDB.
    ''' </summary>
    Public _IsHiddenBySecuritySetting As Boolean = False

#Region " Business Methods "


#Region " Mandatory header "

	Private _owner As String = String.Empty
	<System.ComponentModel.DataObjectField(True, False)> _
	Public Property Owner() As String
		Get
			Return _owner
		End Get
		Set(ByVal value As String)
			value = Nz(value, String.Empty)
			' Comparing before assigning keeps an unchanged value from calling PropertyHasChanged,
			' which in CSLA marks the object dirty and reruns rules; every setter below follows
			' this pattern.
			If Not value = _owner Then
				_owner = value
				PropertyHasChanged("Owner")
			End If
		End Set
	End Property

	Private _dag As String = String.Empty
	Public Property DataAccessGroup() As String
		Get
			Return _dag
		End Get
		Set(ByVal value As String)
			If value Is Nothing Then value = String.Empty
			If Not value.Equals(_dag) Then
				_dag = value
				PropertyHasChanged("DataAccessGroup")
			End If
		End Set
	End Property

	Private _share As String = String.Empty
	Public Property Share() As Boolean
		Get
			' Stored as the text Y or as empty, the same text written into LOOKUP; the
			' case-insensitive compare means a stored lowercase y also reads as shared.
			Return _share.Equals("Y", StringComparison.OrdinalIgnoreCase)
		End Get
		Set(ByVal value As Boolean)
			' Compares against the Boolean getter, not the raw text, so setting False while the
			' text is empty changes nothing.
			If Not value.Equals(Share) Then
				_share = If(value, "Y", String.Empty)
				PropertyHasChanged("Share")
			End If
		End Set
	End Property

#End Region


    ''' <summary>
    ''' Serialized XML of the newer-format layout. FetchObject fills it from the first element under
    ''' _settings when a DD4 row is read, and AddInsertParameters_DDB2 writes it back through
    ''' DDBLayout.
    ''' </summary>
    Public _ddbLayout As String = String.Empty
    ''' <summary>
    ''' KEY_FIELDS page key. It stays empty until Save allocates one, and CloneDDB empties it again
    ''' so the copy gets its own key on save.
    ''' </summary>
    Private _ddbPage As String = String.Empty
	<System.ComponentModel.DataObjectField(True, False)> _
	Public ReadOnly Property DdbPage() As String
		Get
			Return _ddbPage
		End Get
	End Property

    Private _description As String = String.Empty
	Public Property Description() As String
		Get
            ' The fallback label comes from SatResourceProxy: a new object gets the new-dashboard
            ' text, any other gets the page-numbered text, e.g. page 0042 fills {0} with 0042.
            Return Nz(Me._description, If(Me.IsNew, SatResourceProxy.ResStr("New Dashboard"), String.Format(SatResourceProxy.ResStr("Dashboard # {0}"), _ddbPage)))
		End Get
		Set(ByVal value As String)
			If value Is Nothing Then value = String.Empty
			If Not value.Equals(_description) Then
				_description = value
				PropertyHasChanged("Description")
			End If
		End Set
	End Property
    Private _group As String = String.Empty
	Public Property Group() As String
		Get
			Return _group
		End Get
		Set(ByVal value As String)
			If value Is Nothing Then value = String.Empty
			If Not value.Equals(_group) Then
				_group = value
				PropertyHasChanged("Group")
			End If
		End Set
    End Property
    ''' <summary>
    ''' Fills placeholders in Description in two passes. Each pass runs only if GetBoxedVariables
    ''' still reports some: first against the caller's dictionary, then against this dashboard's own
    ''' P1–P10/L1 dictionary.
    ''' </summary>
    Public Function DecoratedDescription(ByVal initialdictionary As Dictionary(Of String, String)) As String
        Dim Expr = Me.Description
        If Expr.GetBoxedVariables(False).Count > 0 Then Expr = Expr.DecorateWithDictionary(initialdictionary, False, "")
        If Expr.GetBoxedVariables(False).Count > 0 Then Expr = Expr.DecorateWithDictionary(Me.GetDashboardVariables, False, "")
        Return Expr
    End Function

    Public Property DDBLayout() As XElement
        Get
            Try
                ' An empty or malformed _ddbLayout makes Parse throw, and the catch returns an
                ' empty element named _ddbLayout, so callers always receive an XElement.
                Return XElement.Parse(_ddbLayout)
            Catch ex As Exception
                Dim result As New XElement("_ddbLayout")
                result.Add("")
                Return result
            End Try
        End Get
        Set(ByVal value As XElement)
            ' A Nothing value is replaced by the same empty element the getter falls back to, so
            ' the stored text is never null.
            If value Is Nothing Then
                Dim result As New XElement("_ddbLayout")
                result.Add("")
                value = result
            End If
            ' Change detection works on the serialized text, so two trees with identical markup
            ' count as unchanged.
            If Not value.ToString.Equals(_ddbLayout) Then
                _ddbLayout = value.ToString
                PropertyHasChanged("DDBLayout")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gadget placements keyed by layout item name. SaveToXml writes them for both formats, but
    ''' FetchObject rebuilds them only from DD4 rows.
    ''' </summary>
    Public _gadgets As New Dictionary(Of String, ChildGadget)

    ''' <summary>
    ''' Last-update date, filled from the UPDATED column in FetchObject and exposed as text.
    ''' </summary>
    Private _updated As velvatix.Helper.SmartDate
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property
    ''' <summary>
    ''' Persisted as an attribute on the XML root by SaveToXml and read back by RestoreFromXML.
    ''' </summary>
    Private _suspend As String = String.Empty
    Public Property Suspend() As String
        Get
            Return _suspend
        End Get
        Set(ByVal value As String)

            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_suspend) Then
                _suspend = value
                PropertyHasChanged("Suspend")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When set, it overrides the assembly-version choice in RunVersion. SaveAsVersion35 sets it,
    ''' and so does a fetch that requested DD4, and it stays set for the life of the instance.
    ''' </summary>
    Private _forceDDBVersion As String = String.Empty

    ''' <summary>
    ''' VELVATIX_TB of the row last read; FetchObject uses it to choose how the XML body is
    ''' interpreted.
    ''' </summary>
    Public _readVersion As String = String.Empty

    Protected Overrides Function GetIdValue() As Object
		' Produces the <database>:<page> id used by CompareTo and the GetBO parsers, e.g. database
		' ABC and page 0042 give ABC:0042.
		Return String.Format("{0}:{1}", _DTB, _ddbPage.Trim)
    End Function

    ''' <summary>
    ''' Orders this dashboard against an id string, first by database and then by page number.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        '	Id Object : <Database>:<PageNo>
        Dim ID As String = IDObject.ToString

        Dim BE As String = String.Empty
        Dim PageNo As Integer = 0
        Dim result As Integer

        ' MatchesRegExp only checks that a colon is present. The pattern then splits around it:
        ' for ABC:0012 the anchored branch matches ABC and the look-behind branch matches 0012.
        If ID.MatchesRegExp(":", True) Then
            Dim matches = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
            BE = matches(0).Value.Trim
            PageNo = Nz(matches(1).Value.Trim, 0)
        Else
            ' Without a colon the whole id is taken as the page number and the current
            ' business-entity code is assumed. PageNo is an Integer, so the id must convert to a
            ' number.
            PageNo = ID
            BE = velvatixContext.CurrentBECode
        End If

		' A different database decides the order on its own. Only equal databases reach the page
		' step, which compares integers, so page 0012 against id ABC:12 gives 0.
		result = _DTB.Trim.CompareTo(BE)
		If result <> 0 Then Return result

		Dim tmpPageNo As Integer = _ddbPage.ToInteger
		result = tmpPageNo.CompareTo(PageNo)
		Return result

	End Function

    Public Function GetLayoutCode() As String
        ' Key for this dashboard's stored layout, e.g. database ABC and page 0042 give
        ' DDB_ABC#0042.
        Return String.Format("DDB_{0}", String.Format("{0}#{1}", _DTB, _ddbPage.Trim))
    End Function

    Public Function GetBackupLayoutCode() As String
        ' Uses the current context's business-entity code rather than _DTB, plus a timestamp from
        ' ToDateTimeString, so repeated calls for one dashboard can yield different names ending
        ' in .dlo.
        Return String.Format("DDB_{0}#{1}_{2}.dlo", velvatixContext.CurrentBECode, DdbPage, ToDateTimeString(Now))
    End Function

    ''' <summary>
    ''' Marks the dashboard shared and saves it. Unsaved dashboards and dashboards owned by another
    ''' user are refused through BusinessRuleStop.
    ''' </summary>
    Public Sub DoShare()
        If Me.IsNew Then
            ExceptionThower.BusinessRuleStop("Please save the dashboard first")

            Exit Sub
        End If

        If Owner = velvatixContext.CurrentUserCode Then
            ' Save runs only when the flag actually flips, so sharing an already shared dashboard
            ' writes nothing.
            If Not Share Then
                Share = True
                Save()
            End If
        Else
            ExceptionThower.BusinessRuleStop("You only can share the dashboard of your own")
        End If
    End Sub

    ''' <summary>
    ''' Deletes through DeleteDDB, which also logs the action and clears the cache. Only the owner
    ''' may delete, and a dashboard that was never saved is refused.
    ''' </summary>
    Public Sub DoDelete()
        If Me.IsNew Then
            ExceptionThower.BusinessRuleStop("Not suppose to delete a new dashboard")
            Exit Sub
        End If
        If Owner = velvatixContext.CurrentUserCode Then
            DeleteDDB(_ddbPage, _DTB)
        Else
            ExceptionThower.BusinessRuleStop("You only can delete the dashboard of your own")
        End If
    End Sub

    Private Sub AddSharedCommonRules()
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
	End Sub


	Public Shared Function CanDesign() As Boolean
		' Checks the permission named <full type name>.Amend for the current user.
		Return Permission.isPermited(String.Format("{0}.Amend", GetType(DDB).ToString))
	End Function

    Public Shared Function OwnerEditOnly() As Boolean
        ' Checks the permission named <full type name>.OwnerEditOnly; this class itself does not
        ' consult it.
        Return Permission.isPermited(String.Format("{0}.OwnerEditOnly", GetType(DDB).ToString))
    End Function
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only from the factories, the data portal or deserialization. New
    ''' instances default to the current business-entity code and user as owner.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _owner = velvatixContext.CurrentUserCode
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function BlankDDB() As DDB
        Return New DDB
    End Function

    Public Shared Function NotAccessibleDDB() As DDB
        ' Same defaults as BlankDDB, but flagged as hidden by security.
        Dim res As New DDB
        res._IsHiddenBySecuritySetting = True
        Return res
    End Function

    Public Shared Function NewDDB(ByVal pDdbPage As String) As DDB
        ' Creates through DataPortal_Create with an empty page key; the key is assigned only when
        ' Save runs.
        Return DataPortal.Create(Of DDB)(New Criteria(String.Empty, velvatixContext.CurrentBECode))
    End Function

	Public Shared Function NewBO(ByVal ID As String) As DDB
		Return NewDDB(ID)
	End Function

    Public Shared Function GetDDB35(ByVal pDdbPage As String, ByVal database As String) As DDB
        Dim newCriteria As New Criteria(pDdbPage, database)
        ' Forcing FetchVersion to DDB makes DataPortal_Fetch skip the newer-format query and read
        ' only the older-format row.
        newCriteria.FetchVersion = DDB._TBL
        Return DataPortal.Fetch(Of DDB)(newCriteria)
    End Function

    Public Shared Function GetDDB45(ByVal pDdbPage As String, ByVal database As String) As DDB
        Dim newCriteria As New Criteria(pDdbPage, database)
        ' Forcing DD4 makes DataPortal_Fetch try the newer-format row first, whatever the assembly
        ' version, and fall back to the older format if none exists.
        newCriteria.FetchVersion = DDB._DDB2
        Return DataPortal.Fetch(Of DDB)(newCriteria)
    End Function

    Public Shared Function GetDDB(ByVal pDdbPage As String, ByVal database As String) As DDB
        ' With no FetchVersion, RunVersion decides whether the newer-format row is tried before
        ' the older one.
        Return DataPortal.Fetch(Of DDB)(New Criteria(pDdbPage, database))
    End Function


    ''' <summary>
    ''' Parses &lt;database&gt;:&lt;page&gt; or a bare page as CompareTo does, but keeps the page as
    ''' text and fetches only the older format. Any match count other than two takes the bare-page
    ''' branch.
    ''' </summary>
    Public Shared Function GetBO35(ByVal ID As String) As DDB
        '	Id Object : <Database>:<PageNo>
        Dim matches = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim BE As String = String.Empty
        Dim PageNo As String = String.Empty
        If matches.Count = 2 Then
            BE = matches(0).Value.Trim
            PageNo = Nz(matches(1).Value.Trim, 0)
        Else
            BE = velvatixContext.CurrentBECode
            PageNo = Nz(matches(0).Value.Trim, 0)
        End If
        Return GetDDB35(PageNo, BE)
    End Function

    ''' <summary>
    ''' Same id parsing as GetBO35, but the format is chosen by GetDDB and RunVersion.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As DDB
        '	Id Object : <Database>:<PageNo>
        Dim matches = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim BE As String = String.Empty
        Dim PageNo As String = String.Empty
        If matches.Count = 2 Then
            BE = matches(0).Value.Trim
            PageNo = Nz(matches(1).Value.Trim, 0)
        Else
            BE = velvatixContext.CurrentBECode
            PageNo = Nz(matches(0).Value.Trim, 0)
        End If
        Return GetDDB(PageNo, BE)
    End Function

    ''' <summary>
    ''' Logs the delete through ALOG before the data portal call. The cache is invalidated
    ''' afterwards so lists stop showing the removed key.
    ''' </summary>
    Public Shared Sub DeleteDDB(ByVal pDdbPage As String, ByVal database As String)
        ALOG.Log("Dashboard", String.Format("{0}:{1}", database, pDdbPage), "User delete dashboard", "Delete")
        DataPortal.Delete(New Criteria(pDdbPage, database))
        DDBInfoList.InvalidateCache()
    End Sub

    Public Overrides Function Save() As DDB
        ' A blank page key means the dashboard has never been stored. The next key is one above
        ' the highest KEY_FIELDS across both formats and all databases, since the query has no
        ' VELVATIX_DB filter. Zero padding keeps the text MAX in numeric order: a highest key of
        ' 0041 yields 42, stored as 0042.
        If String.IsNullOrEmpty(Me._ddbPage) Then
            Dim stmt = <Script>
                                    SELECT MAX(KEY_FIELDS) FROM velvatix_RFMSC WHERE VELVATIX_TB = '<%= DDB._TBL %>' OR VELVATIX_TB = '<%= DDB._DDB2 %>' 
                                </Script>.Value.Trim
            Dim pageno As Integer = SQLCommander.GetScalarInteger(stmt, "") + 1
            Me._ddbPage = String.Format("{0:0000}", pageno)
            ' MarkNew makes CSLA route this save to DataPortal_Insert.
            Me.MarkNew()
        End If
        ' Forcing the dirty flag means changes made through lazy parameters, which never call
        ' PropertyHasChanged, are still written.
        Me.MarkDirty()

        If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        ' IsSavable also requires the business rules to pass, so an invalid object stops here with
        ' a localized message instead of reaching the data portal.
        If Not Me.IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(_TBL)))
        ' Commits any open edit level so the saved state includes pending edits.
        Me.ApplyEdit()
        DDBInfoList.InvalidateCache()
        ' Callers should keep the object returned here, since CSLA's Save returns the saved
        ' instance.
        Return MyBase.Save
    End Function

    Public Function SaveAsVersion35() As DDB
        ' The forced format stays on this instance, so later saves, RunVersion and IsDDBV45 also
        ' report the older format.
        _forceDDBVersion = _TBL
        Return Save()
    End Function

    ''' <summary>
    ''' Copies the whole dashboard through CSLA cloning, then detaches it from the source row. The
    ''' page key is emptied so Save allocates a new one, the database and owner are reset to the
    ''' current context, and MarkNew makes the first save an insert.
    ''' </summary>
    Public Function CloneDDB(ByVal pDdbPage As String) As DDB
        Dim res = MyBase.Clone
        res._ddbPage = String.Empty
        res._DTB = velvatixContext.CurrentBECode
        res.Owner = velvatixContext.CurrentUserCode
        res.MarkNew()
        res.ApplyEdit()
        Return res
    End Function

    ''' <summary>
    ''' Resolves a command's target dashboard. The cached link-text lookup comes first, then the
    ''' older-format row, then the newer-format row, and finally a blank dashboard, so the result is
    ''' never Nothing.
    ''' </summary>
    Public Shared Function GetDashboard(ByVal args As velvatixCmdArgs) As DDB
        Dim database As String = velvatixContext.CurrentBECode
        Dim entity As String = velvatixContext.CurrentLDG

        Dim id = args.GetDefaultParameter
        Dim decoratedDCode = args.GetEntityCode
        Dim res = DDBInfoList.GetDDB_ByLinkText(id, decoratedDCode)
        If res Is Nothing Then
            ' Takes the last colon-free segment of the id and pads it to four digits, e.g. id
            ' ABC:7 gives 7 and then key 0007.
            Dim pgNo = Regex.Match(id, "[^:]+", RegexOptions.RightToLeft).Value
            Dim ddbKey = String.Format("{0:0000}", pgNo.ToInteger)
            ' UC-part requests skip the older-format check. The newer-format check is passed the
            ' raw id, not the padded key.
            If Not args.IsUCPart AndAlso KeyDuplicated(decoratedDCode, ddbKey) Then '35
                res = GetDDB35(ddbKey, decoratedDCode)
            ElseIf KeyDuplicatedV45(decoratedDCode, id) Then '45
                res = GetDDB45(id, decoratedDCode)
            End If
        End If
        If res Is Nothing Then res = BlankDDB()
        Return res
    End Function

    ''' <summary>
    ''' Chooses the storage format in this order: a forced value, then DD4 when the assembly's major
    ''' version is 4, otherwise DDB.
    ''' </summary>
    Private Function RunVersion() As String
        If Not String.IsNullOrEmpty(_forceDDBVersion) Then Return _forceDDBVersion
        If My.Application.Info.Version.Major = 4 Then Return _DDB2
        Return _TBL
    End Function

    Public Function IsDDBV45() As Boolean
        Return (RunVersion() = _DDB2)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal keeps creation on the client, since it only copies criteria values and runs the
    ''' rules without touching the database.
    ''' </summary>
    <RunLocal()> _
Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _ddbPage = criteria._ddbPage
        _DTB = criteria._database
        ValidationRules.CheckRules()
    End Sub
    ''' <summary>
    ''' Loads one dashboard row. The newer-format row is tried first unless the criteria ask for the
    ''' older format or RunVersion does not select DD4; on a miss it falls through to the
    ''' older-format row. When neither exists, the object keeps its constructor defaults.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using cn = ConnectionManager.GetManager
            Using cm = cn.Connection.CreateSQLCommand
                ' Forcing here makes RunVersion return DD4 for the rest of this fetch and for
                ' later saves of this instance.
                If criteria.FetchVersion = _DDB2 Then _forceDDBVersion = _DDB2
                If Not criteria.FetchVersion = DDB._TBL Then
                    If RunVersion() = _DDB2 Then

                        cm.CommandText = <SqlText>SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB='<%= _DDB2 %>' AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                        ' This query falls back to _DTB for the database, while the older-format
                        ' query below uses an empty string.
                        cm.Parameters.AddWithValue("@VELVATIX_DB", Nz(criteria._database, _DTB))
                        cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._ddbPage, String.Empty))
                        Using dr As New SafeDataReader(cm.ExecuteReader)
                            If dr.Read Then
                                FetchObject(dr)
                                Me.MarkOld()
                                ' Leaving here keeps the older-format query below from overwriting
                                ' a newer-format hit.
                                Exit Sub
                            End If
                        End Using
                    End If
                End If

                ' The command object is reused, so without clearing, the second set of
                ' AddWithValue calls would add duplicate parameter names.
                cm.Parameters.Clear()
                cm.CommandText = <SqlText>SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB='<%= _TBL %>' AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@VELVATIX_DB", If(criteria._database, String.Empty))
                cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._ddbPage, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    If dr.Read Then
                        FetchObject(dr)
                        Me.MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Copies one row into the fields. The owner, share flag and access group are unpacked from
    ''' LOOKUP under the same names AddInsertParameters uses to pack them.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _ddbPage = dr.GetString("KEY_FIELDS").TrimEnd
        Dim lookup = dr.GetString("LOOKUP").TrimEnd
        _DTB = dr.GetString("VELVATIX_DB").TrimEnd
        _owner = ClassSchema(Of DDB).GetSubData("_owner", lookup).TrimEnd
        _share = ClassSchema(Of DDB).GetSubData("_share", lookup)
        _dag = ClassSchema(Of DDB).GetSubData("_dag", lookup).TrimEnd
        _readVersion = dr.GetString("VELVATIX_TB").TrimEnd
        Dim data = dr.GetString("PSM_DATA").TrimEnd
        ' An empty PSM_DATA skips decompression, and the Parse below then throws into the catch,
        ' leaving the XML-backed fields as they were.
        If Not String.IsNullOrEmpty(data) Then data = Compressor.Decompress(data)
        Try
            Dim dataele = XElement.Parse(data)
            RestoreFromXML(dataele)
            ' The row's VELVATIX_TB decides the shape, not the XML root, which is named DDB in
            ' both formats. DD4 keeps the first element inside _settings as the layout and
            ' rebuilds the gadget map; DDB keeps the first Cell element as Settings.
            If _readVersion = _DDB2 Then
                _ddbLayout = dataele.Descendants("_settings").Descendants.First.ToString
                _gadgets.Clear()
                For Each ele In dataele.Descendants("_gadget")
                    Dim layoutItemName As String = ele.@LayoutItemName
                    ' ControlID must convert to an integer. If it does not, or the layout element
                    ' is missing, the catch ends the loop and the gadget map stays partly filled.
                    Dim g = New ChildGadget With {.GadgetId = CInt(ele.@ControlID), .GadgetType = ele.@ControlType}
                    ' When two gadgets share a layout item name, the first one read is kept.
                    If Not _gadgets.ContainsKey(layoutItemName) Then _gadgets.Add(layoutItemName, g)
                Next
            Else
                ' Older format: the first Cell element anywhere in the body becomes Settings.
                _settings = dataele.Descendants("Cell").First.ToString
            End If
        Catch ex As Exception

        End Try
        ' Read after the try, so the update date is set even when the XML body fails to parse.
        _updated.Text = dr.GetString("UPDATED").TrimEnd
    End Sub

    ''' <summary>
    ''' Shared across all instances, so inserts and updates from this process run one at a time.
    ''' </summary>
    Private Shared _lockObj As Object = New Object

    ''' <summary>
    ''' Writes the row through the velvatix_RFMSC_InsertUpdate stored procedure; DataPortal_Update
    ''' reuses this same call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cn = ConnectionManager.GetManager
                Using cm = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                    ' The format written follows RunVersion at save time, not the format the row
                    ' was read in, so on version 4 a dashboard read from an older-format row is
                    ' written with VELVATIX_TB set to the newer type.
                    If RunVersion() = _DDB2 Then
                        AddInsertParameters_DDB2(cm)
                    Else
                        AddInsertParameters(cm)
                    End If
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds stored-procedure parameters for the older format. The body is SaveToXml plus a
    ''' _settings element holding Settings, compressed before sending.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        Dim ddbPage As String = _ddbPage
        Dim dataele = SaveToXml()
        dataele.Add(<_settings><%= Settings %></_settings>)
        Dim lookup As String = String.Empty
        ' The three SetSubData calls build lookup under the names FetchObject later reads back
        ' with GetSubData.
        ClassSchema(Of DDB).SetSubData("_owner", _owner, lookup)
        ClassSchema(Of DDB).SetSubData("_share", _share, lookup)
        ClassSchema(Of DDB).SetSubData("_dag", _dag, lookup)
        With cm
            .Parameters.AddWithValue("@VELVATIX_DB", _DTB)
            .Parameters.AddWithValue("@VELVATIX_TB", _TBL)
            .Parameters.AddWithValue("@KEY_FIELDS", _ddbPage)
            .Parameters.AddWithValue("@LOOKUP", lookup)
            .Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            .Parameters.AddWithValue("@PSM_DATA", Compressor.Compress(dataele.ToString))
        End With
    End Sub
    ''' <summary>
    ''' Newer-format counterpart of AddInsertParameters. The _settings element holds DDBLayout,
    ''' whose first child FetchObject reads back as the layout, and VELVATIX_TB is DD4.
    ''' </summary>
    Private Sub AddInsertParameters_DDB2(ByVal cm As SqlClient.SqlCommand)
        Dim ddbPage As String = _ddbPage
        Dim dataele = SaveToXml()
        dataele.Add(<_settings><%= DDBLayout %></_settings>)
        Dim lookup As String = String.Empty
        ClassSchema(Of DDB).SetSubData("_owner", _owner, lookup)
        ClassSchema(Of DDB).SetSubData("_share", _share, lookup)
        ClassSchema(Of DDB).SetSubData("_dag", _dag, lookup)
        With cm
            .Parameters.AddWithValue("@VELVATIX_DB", _DTB)
            .Parameters.AddWithValue("@VELVATIX_TB", _DDB2)
            .Parameters.AddWithValue("@KEY_FIELDS", _ddbPage)
            .Parameters.AddWithValue("@LOOKUP", lookup)
            .Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            .Parameters.AddWithValue("@PSM_DATA", Compressor.Compress(dataele.ToString))
        End With
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Updates take the same insert-or-update path, so the format written follows the current
        ' RunVersion.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by this object's own key, using the same query as an explicit delete.
        DataPortal_Delete(New Criteria(_ddbPage, _DTB))
    End Sub
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn = ConnectionManager.GetManager
            Using cm = cn.Connection.CreateSQLCommand
                ' Removes rows of both formats for the key, so a dashboard saved in both formats
                ' disappears in one call.
                cm.CommandText = <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND (VELVATIX_TB='<%= _TBL %>' OR VELVATIX_TB='<%= _DDB2 %>') AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@VELVATIX_DB", If(criteria._database, String.Empty))
                cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._ddbPage, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' Only the server side clears the cache here; client-side callers such as Save and
        ' DeleteDDB clear their own copy themselves.
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            DDBInfoList.InvalidateCache()
        End If
    End Sub


    Public Shared Function Exists(ByVal pDatabase As String, ByVal PageNo As String) As Boolean
        ' Checks the cached DDBInfoList rather than the table, so a row written since the cache
        ' was last invalidated can be missed.
        Return DDBInfoList.ContainsCode(pDatabase, PageNo, Nothing)
    End Function

    ''' <summary>
    ''' Parses the id as GetBO does, then checks the cached list for that database and page.
    ''' </summary>
    Public Shared Function ExistsID(ByVal ID As String) As Boolean
        Dim matches = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim BE As String = String.Empty
        Dim PageNo As String = String.Empty
        If matches.Count = 2 Then
            BE = matches(0).Value.Trim
            PageNo = Nz(matches(1).Value.Trim, 0)
        Else
            BE = velvatixContext.CurrentBECode
            PageNo = Nz(matches(0).Value.Trim, 0)
        End If
        Return DDBInfoList.ContainsCode(BE, PageNo, Nothing)
    End Function

    ''' <summary>
    ''' Counts older-format rows for the database and key. Single quotes are doubled because both
    ''' values are placed inside quoted SQL literals.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pDatabase As String, ByVal pDdbPage As String) As Boolean
        Dim stmt = <Script>
                              SELECT count(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= Nz(pDatabase, String.Empty).Replace("'", "''") %>' AND VELVATIX_TB='<%= DDB._TBL %>' AND KEY_FIELDS='<%= Nz(pDdbPage, String.Empty).Replace("'", "''") %>'
                          </Script>.Value.Trim
        Return SQLCommander.GetScalarInteger(stmt, "") > 0
    End Function

    ''' <summary>
    ''' Newer-format counterpart of KeyDuplicated. GetDashboard passes it the raw id rather than a
    ''' padded key.
    ''' </summary>
    Public Shared Function KeyDuplicatedV45(ByVal pDatabase As String, ByVal pDdbPage As String) As Boolean
        Dim stmt = <Script>
                              SELECT count(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= Nz(pDatabase, String.Empty).Replace("'", "''") %>' AND VELVATIX_TB='<%= DDB._DDB2 %>' AND KEY_FIELDS='<%= Nz(pDdbPage, String.Empty).Replace("'", "''") %>'
                          </Script>.Value.Trim
        Return SQLCommander.GetScalarInteger(stmt, "") > 0
    End Function

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        ' Generic-part entry point; forwards to CloneDDB.
        Return CloneDDB(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        ' Generic-part entry point; forwards to the shared GetBO, so the id must use the
        ' <database>:<page> form or be a bare page.
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(DDB).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(DDB).ToString.Leaf
    End Function

    Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
        ' Returns the cached dashboard list used for querying.
        Return DDBInfoList.GetDDBInfoList
    End Function

#End Region
#Region "Extensions"
    ''' <summary>
    ''' Deserialization does not run the constructor, which is where the Handles clause wires
    ''' DDB_PropertyChanged, so the handler is attached again here to keep _parametersChanged
    ''' tracking on the copy.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        AddHandler Me.PropertyChanged, AddressOf DDB_PropertyChanged
    End Sub

    ''' <summary>
    ''' Serializes the shared part of the body, common to both formats. The format-specific
    ''' _settings element is added later by the insert parameter builders.
    ''' </summary>
    Public Function SaveToXml() As XElement
        Dim ele, element As XElement
        ' The root is named after _TBL in both formats, so only VELVATIX_TB tells the formats
        ' apart when reading.
        element = <<%= _TBL %>>
                      <_description><%= _description %></_description>
                      <_group><%= _group %></_group>
                      <_entities><%= _entities %></_entities>

                      <_gadgets>
                          <%= From gad In _gadgets
                          Select
                          <_gadget LayoutItemName=<%= gad.Key %> ControlID=<%= gad.Value.GadgetId %> ControlType=<%= gad.Value.GadgetType %>/>
                          %>
                      </_gadgets>
                      <_p1><%= _p1 %></_p1>
                      <_p2><%= _p2 %></_p2>
                      <_p3><%= _p3 %></_p3>
                      <_p4><%= _p4 %></_p4>
                      <_p5><%= _p5 %></_p5>
                      <_p6><%= _p6 %></_p6>
                      <_p7><%= _p7 %></_p7>
                      <_p8><%= _p8 %></_p8>
                      <_p9><%= _p9 %></_p9>
                      <_p10><%= _p10 %></_p10>
                      <_l1><%= _l1 %></_l1>
                      <_p1IsLazy><%= _p1IsLazy %></_p1IsLazy>
                      <_p2IsLazy><%= _p2IsLazy %></_p2IsLazy>
                      <_p3IsLazy><%= _p3IsLazy %></_p3IsLazy>
                      <_p4IsLazy><%= _p4IsLazy %></_p4IsLazy>
                      <_p5IsLazy><%= _p5IsLazy %></_p5IsLazy>
                      <_p6IsLazy><%= _p6IsLazy %></_p6IsLazy>
                      <_p7IsLazy><%= _p7IsLazy %></_p7IsLazy>
                      <_p8IsLazy><%= _p8IsLazy %></_p8IsLazy>
                      <_p9IsLazy><%= _p9IsLazy %></_p9IsLazy>
                      <_p10IsLazy><%= _p10IsLazy %></_p10IsLazy>
                      <_l1IsLazy><%= _l1IsLazy %></_l1IsLazy>
                  </>
        ele = element
        ' The variables dictionary is written only once it has been built, as a Base64 payload in
        ' a Variables element.
        If _variables IsNot Nothing Then ele.SetElementValue("Variables", _variables.Base64Serializer)
        ele.SetAttributeValue("_suspend", _suspend)
        Return ele
    End Function

    Public Sub RestoreFromXML(ByVal dataEle As XElement)
        ' Restores the scalar fields; missing elements fall back through DNz, and the parameters
        ' are restored separately.
        _suspend = Nz(dataEle.@_suspend, String.Empty)
        _description = DNz(dataEle.Elements("_description").Value, String.Empty)
        _group = DNz(dataEle.Elements("_group").Value, String.Empty)
        _entities = DNz(dataEle.Elements("_entities").Value, String.Empty)
        RestoreParametersFromXML(dataEle)
    End Sub

    ''' <summary>
    ''' Restores P1–P10, L1 and their lazy flags straight into the fields, so no change
    ''' notifications fire. Then the dictionary is rebuilt if a Variables element is present.
    ''' </summary>
    Public Sub RestoreParametersFromXML(ByVal dataEle As XElement)
        _p1 = DNz(dataEle.Elements("_p1").Value, String.Empty)
        _p2 = DNz(dataEle.Elements("_p2").Value, String.Empty)
        _p3 = DNz(dataEle.Elements("_p3").Value, String.Empty)
        _p4 = DNz(dataEle.Elements("_p4").Value, String.Empty)
        _p5 = DNz(dataEle.Elements("_p5").Value, String.Empty)
        _p6 = DNz(dataEle.Elements("_p6").Value, String.Empty)
        _p7 = DNz(dataEle.Elements("_p7").Value, String.Empty)
        _p8 = DNz(dataEle.Elements("_p8").Value, String.Empty)
        _p9 = DNz(dataEle.Elements("_p9").Value, String.Empty)
        _p10 = DNz(dataEle.Elements("_p10").Value, String.Empty)
        _l1 = DNz(dataEle.Elements("_l1").Value, String.Empty)
        _p1IsLazy = DNz(dataEle.Elements("_p1IsLazy").Value, String.Empty)
        _p2IsLazy = DNz(dataEle.Elements("_p2IsLazy").Value, String.Empty)
        _p3IsLazy = DNz(dataEle.Elements("_p3IsLazy").Value, String.Empty)
        _p4IsLazy = DNz(dataEle.Elements("_p4IsLazy").Value, String.Empty)
        _p5IsLazy = DNz(dataEle.Elements("_p5IsLazy").Value, String.Empty)
        _p6IsLazy = DNz(dataEle.Elements("_p6IsLazy").Value, String.Empty)
        _p7IsLazy = DNz(dataEle.Elements("_p7IsLazy").Value, String.Empty)
        _p8IsLazy = DNz(dataEle.Elements("_p8IsLazy").Value, String.Empty)
        _p9IsLazy = DNz(dataEle.Elements("_p9IsLazy").Value, String.Empty)
        _p10IsLazy = DNz(dataEle.Elements("_p10IsLazy").Value, String.Empty)
        _l1IsLazy = DNz(dataEle.Elements("_l1IsLazy").Value, String.Empty)
        ' With no Variables element, _variables keeps its current value, and GetDashboardVariables
        ' builds it later from the fields.
        Dim xvariables As Dictionary(Of String, String) = CType(DNz(dataEle.Elements("Variables").Value, String.Empty).Base64DeSerializer, Dictionary(Of String, String))
        If xvariables IsNot Nothing Then
            ' The dedicated elements override any stale dictionary entries and add any that are
            ' missing, so a restored dictionary always holds all eleven keys that UpdateVariables
            ' reads.
            If xvariables.ContainsKey("P1") Then xvariables("P1") = _p1 Else xvariables.Add("P1", _p1)
            If xvariables.ContainsKey("P2") Then xvariables("P2") = _p2 Else xvariables.Add("P2", _p2)
            If xvariables.ContainsKey("P3") Then xvariables("P3") = _p3 Else xvariables.Add("P3", _p3)
            If xvariables.ContainsKey("P4") Then xvariables("P4") = _p4 Else xvariables.Add("P4", _p4)
            If xvariables.ContainsKey("P5") Then xvariables("P5") = _p5 Else xvariables.Add("P5", _p5)
            If xvariables.ContainsKey("P6") Then xvariables("P6") = _p6 Else xvariables.Add("P6", _p6)
            If xvariables.ContainsKey("P7") Then xvariables("P7") = _p7 Else xvariables.Add("P7", _p7)
            If xvariables.ContainsKey("P8") Then xvariables("P8") = _p8 Else xvariables.Add("P8", _p8)
            If xvariables.ContainsKey("P9") Then xvariables("P9") = _p9 Else xvariables.Add("P9", _p9)
            If xvariables.ContainsKey("P10") Then xvariables("P10") = _p10 Else xvariables.Add("P10", _p10)
            If xvariables.ContainsKey("L1") Then xvariables("L1") = _l1 Else xvariables.Add("L1", _l1)
            _variables = xvariables
        End If
    End Sub

    ''' <summary>
    ''' Set by DDB_PropertyChanged on the first matching parameter change. Nothing in this class
    ''' clears it.
    ''' </summary>
    Public _parametersChanged As Boolean
    Private Sub DDB_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
        If _parametersChanged Then Exit Sub
        ' The case-insensitive pattern matches any property name containing P or L followed by a
        ' digit from 1 to 9, or P10. P1 through P9, P10 and L1 all match, and so do names such as
        ' P1IsLazy.
        If (e.PropertyName.MatchesRegExp("[P,L][1-9]|P10", True)) Then
            _parametersChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Records the first value given to each variable by a non-lazy UpdateVariables call; later
    ''' changes to the same name do not replace that entry.
    ''' </summary>
    Public _dirtyVariables As New Dictionary(Of String, String)

    ''' <summary>
    ''' Sets one dashboard variable and pushes all eleven parameter values back through their
    ''' property setters. Example: UpdateVariables("p3", "X") with P3IsLazy off upper-cases the name
    ''' to P3, stores X, records P3 in _dirtyVariables, and the P3 setter then updates _p3 and
    ''' raises a change.
    ''' </summary>
    Public Sub UpdateVariables(ByVal varName As String, ByVal Value As String, Optional ByVal IsLazyMode As Boolean = False)
        Dim xdictionary = Me.GetDashboardVariables
        ' Parameter names match case-insensitively and are upper-cased so they share keys with the
        ' dictionary. Their lazy flag is read by name from the matching IsLazy property.
        If varName.MatchesRegExp("^P10$|^P[0-9]$|^L1$", True) Then
            varName = varName.ToUpper
            If Not IsLazyMode Then IsLazyMode = CallByName(Me, varName.ToUpper.Trim & "IsLazy", CallType.Get)
        End If
        If xdictionary.ContainsKey(varName) Then
            If Not xdictionary(varName).Equals(Value) Then
                xdictionary(varName) = Value
                ' Lazy updates change the value but are not recorded as dirty.
                If Not IsLazyMode Then If Not _dirtyVariables.ContainsKey(varName) Then _dirtyVariables.Add(varName, Value)
            End If
        Else
            xdictionary.Add(varName, Value)
            If Not IsLazyMode Then If Not _dirtyVariables.ContainsKey(varName) Then _dirtyVariables.Add(varName, Value)
        End If
        ' The dictionary must hold all eleven keys here, which both GetDashboardVariables and
        ' RestoreParametersFromXML ensure. Each setter skips its notification when the value is
        ' unchanged or the parameter is lazy.
        P1 = xdictionary("P1")
        P2 = xdictionary("P2")
        P3 = xdictionary("P3")
        P4 = xdictionary("P4")
        P5 = xdictionary("P5")
        P6 = xdictionary("P6")
        P7 = xdictionary("P7")
        P8 = xdictionary("P8")
        P9 = xdictionary("P9")
        P10 = xdictionary("P10")
        L1 = xdictionary("L1")
    End Sub

    ''' <summary>
    ''' Variables dictionary shared by GetDashboardVariables, the parameter setters,
    ''' RestoreParametersFromXML, UpdateVariables and SaveToXml. Once built, it is the same instance
    ''' everywhere.
    ''' </summary>
    Dim _variables As Dictionary(Of String, String)

    ''' <summary>
    ''' Builds the dictionary from the current parameter values on first use only. Later calls
    ''' return the same instance, which the setters keep current.
    ''' </summary>
    Public Function GetDashboardVariables() As Dictionary(Of String, String)
        If _variables Is Nothing Then
            _variables = New Dictionary(Of String, String)
            _variables.Add("P1", P1)
            _variables.Add("P2", P2)
            _variables.Add("P3", P3)
            _variables.Add("P4", P4)
            _variables.Add("P5", P5)
            _variables.Add("P6", P6)
            _variables.Add("P7", P7)
            _variables.Add("P8", P8)
            _variables.Add("P9", P9)
            _variables.Add("P10", P10)
            _variables.Add("L1", L1)
        End If
        Return _variables
    End Function

    Private _entities As String = String.Empty
    ''' <summary>
    ''' Persisted in the _entities element of the XML body.
    ''' </summary>
    Public Property Entities() As String
        Get
            Return _entities
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_entities) Then
                _entities = value
                PropertyHasChanged("Entities")
            End If
        End Set
    End Property

    Private _p1 As String = String.Empty
    ''' <summary>
    ''' Each parameter setter also writes the new value into _variables once that dictionary exists.
    ''' When the matching IsLazy flag is on, PropertyHasChanged is skipped, so the object is not
    ''' marked dirty and no PropertyChanged event reaches DDB_PropertyChanged.
    ''' </summary>
    Public Property P1() As String
        Get
            Return _p1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p1) Then
                _p1 = value
                If Not _variables Is Nothing Then
                    If _variables.ContainsKey("P1") Then _variables("P1") = value Else _variables.Add("P1", value)
                End If
                ' A lazy P1 still updates the field and dictionary; only the notification is
                ' withheld.
                If Not P1IsLazy Then PropertyHasChanged("P1")
            End If
        End Set
    End Property

    Private _p2 As String = String.Empty
    Public Property P2() As String
        Get
            Return _p2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p2) Then
                _p2 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("P2") Then _variables("P2") = value Else _variables.Add("P2", value)
                If Not P2IsLazy Then PropertyHasChanged("P2")
            End If
        End Set
    End Property

    Private _p3 As String = String.Empty
    Public Property P3() As String
        Get
            Return _p3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p3) Then
                _p3 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("P3") Then _variables("P3") = value Else _variables.Add("P3", value)
                If Not P3IsLazy Then PropertyHasChanged("P3")
            End If
        End Set
    End Property

    Private _p4 As String = String.Empty
    Public Property P4() As String
        Get
            Return _p4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p4) Then
                _p4 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("P4") Then _variables("P4") = value Else _variables.Add("P4", value)
                If Not P4IsLazy Then PropertyHasChanged("P4")
            End If
        End Set
    End Property

    Private _p5 As String = String.Empty
    Public Property P5() As String
        Get
            Return _p5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p5) Then
                _p5 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("P5") Then _variables("P5") = value Else _variables.Add("P5", value)
                If Not P5IsLazy Then PropertyHasChanged("P5")
            End If
        End Set
    End Property

    Private _p6 As String = String.Empty
    Public Property P6() As String
        Get
            Return _p6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p6) Then
                _p6 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("P6") Then _variables("P6") = value Else _variables.Add("P6", value)
                If Not P6IsLazy Then PropertyHasChanged("P6")
            End If
        End Set
    End Property

    Private _p7 As String = String.Empty
    Public Property P7() As String
        Get
            Return _p7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p7) Then
                ' P7 updates the dictionary before the field; the outcome after the setter is the
                ' same as for the other parameters.
                If Not _variables Is Nothing Then If _variables.ContainsKey("P7") Then _variables("P7") = value Else _variables.Add("P7", value)

                _p7 = value
                If Not P7IsLazy Then PropertyHasChanged("P7")
            End If
        End Set
    End Property

    Private _p8 As String = String.Empty
    Public Property P8() As String
        Get
            Return _p8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p8) Then
                _p8 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("P8") Then _variables("P8") = value Else _variables.Add("P8", value)
                If Not P8IsLazy Then PropertyHasChanged("P8")
            End If
        End Set
    End Property

    Private _p9 As String = String.Empty
    Public Property P9() As String
        Get
            Return _p9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p9) Then
                _p9 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("P9") Then _variables("P9") = value Else _variables.Add("P9", value)
                If Not P9IsLazy Then PropertyHasChanged("P9")
            End If
        End Set
    End Property

    Private _p10 As String = String.Empty
    Public Property P10() As String
        Get
            Return _p10
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_p10) Then
                _p10 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("P10") Then _variables("P10") = value Else _variables.Add("P10", value)
                If Not P10IsLazy Then PropertyHasChanged("P10")
            End If
        End Set
    End Property

    Private _l1 As String = String.Empty
    Public Property L1() As String
        Get
            Return _l1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not value.Equals(_l1) Then
                _l1 = value
                If Not _variables Is Nothing Then If _variables.ContainsKey("L1") Then _variables("L1") = value Else _variables.Add("L1", value)
                If Not L1IsLazy Then PropertyHasChanged("L1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each lazy flag is stored as Y or empty, like Share, and serialized under its _pNIsLazy
    ''' element. Changing a flag itself always raises PropertyHasChanged.
    ''' </summary>
    Private _p1IsLazy As String = String.Empty
    Public Property P1IsLazy() As Boolean
        Get
            Return _p1IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P1IsLazy) Then
                _p1IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P1IsLazy")
            End If
        End Set
    End Property

    Private _p2IsLazy As String = String.Empty
    Public Property P2IsLazy() As Boolean
        Get
            Return _p2IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P2IsLazy) Then
                _p2IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P2IsLazy")
            End If
        End Set
    End Property

    Private _p3IsLazy As String = String.Empty
    Public Property P3IsLazy() As Boolean
        Get
            Return _p3IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P3IsLazy) Then
                _p3IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P3IsLazy")
            End If
        End Set
    End Property

    Private _p4IsLazy As String = String.Empty
    Public Property P4IsLazy() As Boolean
        Get
            Return _p4IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P4IsLazy) Then
                _p4IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P4IsLazy")
            End If
        End Set
    End Property

    Private _p5IsLazy As String = String.Empty
    Public Property P5IsLazy() As Boolean
        Get
            Return _p5IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P5IsLazy) Then
                _p5IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P5IsLazy")
            End If
        End Set
    End Property

    Private _p6IsLazy As String = String.Empty
    Public Property P6IsLazy() As Boolean
        Get
            Return _p6IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P6IsLazy) Then
                _p6IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P6IsLazy")
            End If
        End Set
    End Property

    Private _p7IsLazy As String = String.Empty
    Public Property P7IsLazy() As Boolean
        Get
            Return _p7IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P7IsLazy) Then
                _p7IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P7IsLazy")
            End If
        End Set
    End Property

    Private _p8IsLazy As String = String.Empty
    Public Property P8IsLazy() As Boolean
        Get
            Return _p8IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P8IsLazy) Then
                _p8IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P8IsLazy")
            End If
        End Set
    End Property

    Private _p9IsLazy As String = String.Empty
    Public Property P9IsLazy() As Boolean
        Get
            Return _p9IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P9IsLazy) Then
                _p9IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P9IsLazy")
            End If
        End Set
    End Property

    Private _p10IsLazy As String = String.Empty
    Public Property P10IsLazy() As Boolean
        Get
            Return _p10IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(P10IsLazy) Then
                _p10IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("P10IsLazy")
            End If
        End Set
    End Property

    Private _l1IsLazy As String = String.Empty
    Public Property L1IsLazy() As Boolean
        Get
            Return _l1IsLazy.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(L1IsLazy) Then
                _l1IsLazy = If(value, "Y", String.Empty)
                PropertyHasChanged("L1IsLazy")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Older-format layout XML. FetchObject fills it from the first Cell element of a DDB row, and
    ''' AddInsertParameters writes it into _settings.
    ''' </summary>
    Private _settings As String = String.Empty
    Public Property Settings() As XElement
        Get
            Try
                ' An empty or malformed _settings makes Parse throw, and the catch returns an
                ' empty element named _settings.
                Return XElement.Parse(_settings)
            Catch ex As Exception
                Dim result As New XElement("_settings")
                result.Add("")
                Return result
            End Try
        End Get
        Set(ByVal value As XElement)
            If value Is Nothing Then
                Dim result As New XElement("_settings")
                result.Add("")
                value = result
            End If
            ' Like DDBLayout, it compares serialized text and replaces a Nothing value with the
            ' empty fallback element.
            If Not value.ToString.Equals(_settings) Then
                _settings = value.ToString
                PropertyHasChanged("Settings")
            End If
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Data-portal criteria carrying the page key and database. It must be serializable to cross to
    ''' the server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _ddbPage As String = String.Empty
        Public _database As String = String.Empty
        ''' <summary>
        ''' Empty leaves the choice to RunVersion. DDB restricts the fetch to the older format, and
        ''' DD4 forces the newer format to be tried first.
        ''' </summary>
        Public FetchVersion As String = String.Empty
        Public Sub New(ByVal pDdbPage As String, ByVal pDTB As String)
            _ddbPage = pDdbPage
            _database = pDTB
        End Sub
    End Class
End Class
End Namespace
