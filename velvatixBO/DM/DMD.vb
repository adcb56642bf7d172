' Loads, edits and saves one settings object per business entity (the current BE code), which
' holds document storage and monitoring folders, three Y/empty flags and two reference names. It
' stores them as one XML document in the velvatix_RFMSC table. Reads go through a shared cache
' that is reloaded when the BE code changes and cleared after each Save. ExecuteFetch unpacks the
' stored XML into fields, and PrepareXML packs the fields back before insert or update. Shared
' helpers also build SQL text for document links and move stored document URLs to a new storage
' location.
#Region " Imports "
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports System.ComponentModel
Imports Csla.Validation
Imports System.Data.Linq.SqlClient
#End Region

Namespace DM
<Serializable()> _
Public Class DMD
	Inherits BusinessBase(Of DMD)
	Implements velvatix.Helper.IGenPartObject

    ''' <summary>
    ''' Serves as the VELVATIX_TB key of the settings row, as the root element name of the default
    ''' XML, and as the resource key in Save's error message.
    ''' </summary>
    Public Const _TBL As String = "DMD"
#Region " Shared "

    ''' <summary>
    ''' Cached instance shared by all callers, so it is only valid for the BE code it was fetched
    ''' under.
    ''' </summary>
    Shared _DMDInfo As DMD = Nothing
    ''' <summary>
    ''' Held by each instance: the constructor sets it, and GetIdValue, CompareTo and
    ''' ExecuteFetch all read this object's own value.
    ''' </summary>
    Private _DTB As String = String.Empty


    Public Shared Function GetDMDInfo() As DMD
        ' Refetches when nothing is cached or the cached object's BE code differs from the current
        ' one, e.g. cached under "A" and now running under "B".
        If _DMDInfo Is Nothing OrElse _DMDInfo._DTB <> Context.velvatixContext.CurrentBECode Then
            _DMDInfo = GetDMD()
        End If
        Return _DMDInfo
    End Function

    ''' <summary>
    ''' Called by Save so the next GetDMDInfo reads the saved values instead of the stale copy.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _DMDInfo = Nothing
    End Sub


    ''' <summary>
    ''' Splits Reference on "|", doubles apostrophes and wraps each piece as a Unicode literal, so
    ''' "A|B'C" becomes N'A',N'B''C'; an empty Reference still yields one piece, N''.
    ''' </summary>
    Public Shared Function SQLSelectDocByReference(Reference As String) As String
        Dim sReference = "''"
        Dim l = (From itm In Reference.Split("|") Select String.Format("N'{0}'", itm.Replace("'", "''"))).ToArray

        If l.Count > 0 Then sReference = String.Join(",", l)

        Dim xe As XElement
        ' The embedded expression puts the SQL into an XML literal, and xe.Value returns it as
        ' plain text wrapped in line feeds.
        xe = <Script>
                 <%= vbLf & String.Format("SELECT L.*, D.TITLE,D.KEYWORDS, D.COMMENTS " _
                                             & "FROM  velvatix_DOCLINK L LEFT OUTER JOIN velvatix_DOC D ON L.DOC_ID = D.ID " _
                                             & "WHERE L.[DTB] = '{0}' AND L.[REFERENCE] IN ({1})" _
                                             & vbLf, Context.velvatixContext.CurrentBECode, sReference) %>
             </Script>

        Return xe.Value
    End Function

    Public Shared Function SQLSelectDocByDic(dic As Dictionary(Of String, String)) As String
        Dim bd = SQLBuilder.QDFactory.DOL.BuilDOLs
        ' A non-empty "reference" entry clears the builder's preset filters first, so only the
        ' dictionary's filters apply.
        Dim r = dic.GetValueByKey("reference", String.Empty)
        If Not String.IsNullOrEmpty(r) Then bd.Filters.Clear()
        bd.AddFilterDictionary(dic)
        Return bd.BuildSQL("", "")
    End Function

    ''' <summary>
    ''' Same quoting as SQLSelectDocByReference, but without the N prefix, and it returns a row
    ''' count for the current BE code.
    ''' </summary>
    Public Shared Function SQLNumberOfDOLs_ByReference(Reference As String) As String
        Dim sReference = "''"
        Dim l = (From itm In Reference.Split("|") Select String.Format("'{0}'", itm.Replace("'", "''"))).ToArray

        If l.Count > 0 Then sReference = String.Join(",", l)

        Dim xe As XElement
        xe = <Script>
                 <%= vbLf & String.Format("SELECT count(*) " _
                                             & "FROM velvatix_DOCLINK " _
                                             & "WHERE [DTB] = '{0}' AND [REFERENCE] IN ({1})" _
                                             & vbLf, Context.velvatixContext.CurrentBECode, sReference) %>
             </Script>

        Return xe.Value
    End Function


    ''' <summary>
    ''' Updates the DOC paths from the old location to the new specified storage location
    ''' </summary>
    ''' <param name="newStorageLocation"></param>
    ''' <returns>Number of rows impacted</returns>
    ''' <remarks></remarks>
    Function UpdateStorageLocation(newStorageLocation As String) As Integer
        ' Returns 0 without touching the database when the new location equals the current one,
        ' ignoring case and surrounding spaces on the current value.
        If newStorageLocation.Equals(StorageLoc.Trim, StringComparison.OrdinalIgnoreCase) Then Return 0
        Dim xe As XElement
        ' Replaces the old location wherever it occurs in URLs that start with it, e.g. old
        ' "C:\Docs" and new "D:\Store" turn "C:\Docs\a.pdf" into "D:\Store\a.pdf".
        xe = <Script>
                 <%= vbLf & _
                 String.Format("UPDATE velvatix_DOC SET URL = Replace(URL,'{0}','{1}') WHERE URL like '{0}%'", StorageLoc.Replace("'", "''"), newStorageLocation.Replace("'", "''")) _
                 & vbLf %>
             </Script>
        UpdateStorageLocation = SQLCommander.RunInsertUpdate(xe.Value, "", 0)
    End Function

    'read only xml
    Public Function XMLData() As XElement
        ' Any parse failure returns an empty root element named after _TBL instead of throwing.
        Try
            Dim xe = XElement.Parse(_XMLData)
            Return xe
        Catch ex As Exception
            Dim xeerror As XElement = <<%= _TBL %>></>
            Return xeerror
        End Try
    End Function
#End Region    '//////////////////////////////////////////// END OF SHARED /////////////////////////////////////////////

#Region " Fields "

    Dim _monitoringLoc As String = String.Empty

    Public Property MonitoringLoc() As String
        Get
            ' When no location is set, the getter returns Documents_In_Process under the app
            ' folder and creates it if missing. It never stores this path, so the saved value
            ' stays empty.
            If String.IsNullOrEmpty(_monitoringLoc) Then
                Dim mfolder = My.Computer.FileSystem.CombinePath(FileRepository.GetAppFolder, "Documents_In_Process")
                If Not My.Computer.FileSystem.DirectoryExists(mfolder) Then
                    TextLogger.Log("Attempt to create 'Documents_In_Process folder' {0}", mfolder)
                    My.Computer.FileSystem.CreateDirectory(mfolder)
                    TextLogger.Log("Created folder 'Documents_In_Process' {0}", mfolder)
                End If
                Return mfolder
            End If
            Return _monitoringLoc
        End Get
        Set(ByVal value As String)
            ' Nothing is normalized to empty so the comparison and the stored XML never see
            ' Nothing from this setter.
            If value Is Nothing Then value = String.Empty
            If Not _monitoringLoc.Equals(value) Then
                _monitoringLoc = value
                PropertyHasChanged("MonitoringLoc")
            End If
        End Set
    End Property

    Dim _storageLoc As String = String.Empty
    Public Property StorageLoc() As String
        Get
            Return _storageLoc
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _storageLoc.Equals(value) Then
                _storageLoc = value
                PropertyHasChanged("StorageLoc")
            End If
        End Set
    End Property

    Dim _overwrite As String = String.Empty
    ''' <summary>
    ''' Stored as "Y" or empty string, while the getter accepts any case and padding of "Y".
    ''' </summary>
    Public Property Overwrite() As Boolean
        Get
            Return _overwrite.ToUpper.Trim = "Y"
        End Get
        Set(ByVal value As Boolean)
            ' Compares against the getter's reading, so a loaded lowercase or padded "y" set to
            ' False is cleared and marks the object dirty.
            If (Overwrite <> value) Then
                If value Then
                    _overwrite = "Y"
                Else
                    _overwrite = String.Empty
                End If
                PropertyHasChanged("Overwrite")
            End If
        End Set
    End Property

    Dim _clearSource As String = String.Empty
    Public Property ClearSource() As Boolean
        Get
            Return _clearSource.ToUpper.Trim = "Y"
        End Get
        Set(ByVal value As Boolean)
            ' Compares the raw field to an exact "Y", so a loaded "y" set to True is rewritten as
            ' "Y" and marks the object dirty.
            If ((_clearSource = "Y") <> value) Then
                If value Then
                    _clearSource = "Y"
                Else
                    _clearSource = String.Empty
                End If
                PropertyHasChanged("ClearSource")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default reference name, which ExecuteFetch also restores when the stored value is empty.
    ''' </summary>
    Dim _LAReference As String = "TREF"
    Public Property LAReference As String
        Get
            Return _LAReference
        End Get
        Set(value As String)
            ' With True, CSLA throws when the current user may not write this property, so the
            ' value is never assigned.
            CanWriteProperty("LAReference", True)
            If value Is Nothing Then value = String.Empty
            If Not _LAReference.Equals(value) Then
                _LAReference = value
                PropertyHasChanged("LAReference")
            End If

        End Set
    End Property

    Dim _ICReference As String = "MREF"
    Public Property ICReference As String
        Get
            Return _ICReference
        End Get
        Set(value As String)
            CanWriteProperty("ICReference", True)
            If value Is Nothing Then value = String.Empty
            If Not _ICReference.Equals(value) Then
                _ICReference = value
                PropertyHasChanged("ICReference")
            End If
        End Set
    End Property

    Dim _applyDAG As String = String.Empty
    Public Property ApplyDAG() As Boolean
        Get
            Return _applyDAG.ToUpper.Trim = "Y"
        End Get
        Set(ByVal value As Boolean)
            ' Same exact-"Y" comparison as ClearSource.
            If ((_applyDAG = "Y") <> value) Then
                If value Then
                    _applyDAG = "Y"
                Else
                    _applyDAG = String.Empty
                End If
                PropertyHasChanged("ApplyDAG")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Raw XML behind the fields; fetch replaces it with the stored document and PrepareXML writes
    ''' into it, so elements the fields don't cover are carried through saves.
    ''' </summary>
    Private _XMLData As String = (<<%= _TBL %>></>).ToString()
#End Region    '//////////////////////////////////////////// END OF FIELDS /////////////////////////////////////////////

#Region " Property methods "

	Protected Overrides Function GetIdValue() As Object
		' Built from the BE code alone, giving one identity per business entity.
		Return String.Format("DMD-{0}", _DTB)
	End Function
	
    'compare the current object (self) to another
	Public Function CompareTo(ID As String) As Integer
		If _DTB < ID Then Return -1
		If _DTB > ID Then Return 1
		Return 0
    End Function


#End Region    '//////////////////////////////////////////// END OF PROPERTY METHODS ////////////////////////////////////////////

    ''' <summary>
    ''' Adds rules from the schema's field list: required fields get StringRequired, and fields with
    ''' a pattern get RegExMatch.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        For Each fld In ClassSchema(Of DMD)._fieldList
            With fld
                If .Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, .FieldName)
                If Not String.IsNullOrEmpty(.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(.FieldName, .RegexPattern))
            End With
        Next
    End Sub

	Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
		MyBase.AddBusinessRules()
    End Sub


#Region " Constructor / Destructor "

    ''' <summary>
    ''' Captures the BE code at construction and defaults StorageLoc to DocumentLinkStorageLocation
    ''' under the app folder; a fetched row overwrites these values.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _storageLoc = FileRepository.GetAppFolder
        _storageLoc = My.Computer.FileSystem.CombinePath(_storageLoc, "DocumentLinkStorageLocation")
    End Sub

#End Region    '//////////////////////////////////////////// END OF CONSTRUCTOR / DESTRUCTOR ////////////////////////////////////////////


#Region " Factory Methods "

    '/////////////////////////////////////////// DO NOT USE THESE FUNCTIONS FROM NEW CODE AS THEY WILL BE DEPRECIATED IN THE NEXT VERSION ///////////////////////////////////
    Public Shared Function BlankDMD() As Object
        Return New DMD()
    End Function
    '/////////////////////////////////////////// DO NOT USE THESE FUNCTIONS FROM NEW CODE AS THEY WILL BE DEPRECIATED IN THE NEXT VERSION ///////////////////////////////////

	Public Shared Function NewDMD() As DMD
        ' DataPortal.Create calls the RunLocal DataPortal_Create, which only runs validation on
        ' the defaults set by the constructor.
        Return DataPortal.Create(Of DMD)(New Criteria())
	End Function
	
    Public Shared Function NewBO() As DMD
        Return NewDMD()
    End Function

	Public Shared Function GetDMD() As DMD
        Return DataPortal.Fetch(Of DMD)(New Criteria())
	End Function

	Public Shared Function GetBO() As DMD
        Return GetDMD()
	End Function
	
	Public Shared Sub DeleteDMD()
		
	End Sub
	
    Public Overrides Function Save() As DMD
        ' Refuses unchanged or invalid objects with a ValidationException before anything reaches
        ' the data portal.
        If Not IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr(_TBL)))

        ' Commits pending edit levels so the saved copy holds the latest values.
        ApplyEdit()
        Dim newDMD = MyBase.Save()
        ' Clears the shared cache only after the base save returns, so a failed save leaves the
        ' cache as it was.
        InvalidateCache()
        Return newDMD
    End Function

#End Region    '//////////////////////////////////////////// END OF FACTORY METHODS ////////////////////////////////////////////


#Region " Criteria "

    ''' <summary>
    ''' Carries no data, because the row is chosen by the BE code captured in the constructor.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

    End Class

#End Region    '//////////////////////////////////////////// END OF CRITERIA //////////////////////////////////////////////

#Region "Data Access Methods"
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ValidationRules.CheckRules()
    End Sub

	Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using Ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ExecuteFetch(Ctx.DataContext, criteria)
        End Using

    End Sub

    Private Sub ExecuteFetch(ByVal pDC As REF_DATADataContext, ByVal criteria As Criteria)

        ' Matches the trimmed BE code and table name; only the first matching row is used, and
        ' with no row the constructor defaults and the default XML remain.
        Dim z = From _setting In pDC.velvatix_RFMSCs Where _setting.VELVATIX_DB.Trim = _DTB.Trim AndAlso _setting.VELVATIX_TB.Trim = _TBL
        Dim xe As XElement
        xe = XElement.Parse(_XMLData)

        For Each itm In z
            Try
                ' If PSM_DATA fails to parse, xe keeps the previous XML and the fields keep their
                ' earlier values, since the exception is swallowed.
                xe = XElement.Parse(itm.PSM_DATA)
                '---------------------------------------------
                _storageLoc = xe.Descendants(XName.Get("StorageLoc")).Value
                _monitoringLoc = xe.Descendants(XName.Get("MonitoringLoc")).Value

                _overwrite = xe.Descendants(XName.Get("Overwrite")).Value
                _clearSource = xe.Descendants(XName.Get("ClearSource")).Value
                _LAReference = xe.Descendants(XName.Get("LAReference")).Value
                If String.IsNullOrEmpty(_LAReference) Then _LAReference = "TREF"
                _ICReference = xe.Descendants(XName.Get("ICReference")).Value
                If String.IsNullOrEmpty(_ICReference) Then _ICReference = "MREF"
                ' The element is named "_applyDAG", matching the name PrepareXML writes, so the
                ' two must change together.
                _applyDAG = DNz(xe.Descendants(XName.Get("_applyDAG")).Value, String.Empty)
                '---------------------------------------------
            Catch ex As Exception

            End Try
            _XMLData = xe.ToString()
            Exit For
        Next

        ' Runs validation after loading so IsValid reflects the stored values.
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Writes every field into the XML under the element names ExecuteFetch reads back.
    ''' </summary>
    Private Sub PrepareXML()
        Dim xe As XElement
        xe = XElement.Parse(_XMLData)
        '---------------------------------------------
        xe.InsertUpdate(<StorageLoc><%= _storageLoc %></StorageLoc>)
        xe.InsertUpdate(<MonitoringLoc><%= _monitoringLoc %></MonitoringLoc>)
        xe.InsertUpdate(<Overwrite><%= _overwrite %></Overwrite>)
        xe.InsertUpdate(<ClearSource><%= _clearSource %></ClearSource>)
        xe.InsertUpdate(<LAReference><%= _LAReference %></LAReference>)
        xe.InsertUpdate(<ICReference><%= _ICReference %></ICReference>)
        xe.InsertUpdate(<_applyDAG><%= _applyDAG %></_applyDAG>)
        '---------------------------------------------

        _XMLData = xe.ToString()
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        PrepareXML()
        Using Ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Calls the same insert-or-update procedure as DataPortal_Update, keyed by BE code and
            ' table name, with a timestamp from Now.
            Ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _TBL, String.Empty, String.Empty, Now.ToSunDate, _XMLData)
        End Using
    End Sub

	Protected Overrides Sub DataPortal_Update()
        ' Same as DataPortal_Insert: the XML is rebuilt and then written through the same
        ' procedure.
        PrepareXML()
        Using Ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _TBL, String.Empty, String.Empty, Now.ToSunDate, _XMLData)
        End Using
	End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)

        If (ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server) Then
        End If
    End Sub

    Public Shared Function Exists() As Boolean
        ' Runs ExistsCommand through the data portal and returns true when a settings row exists
        ' for the current BE code.
        Dim find = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand())
        Return find.Exists
    End Function

    Public Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
        ' Returns this same instance rather than a copy, and newId is not used.
        Return Me
    End Function

    Public Function GetBO(id As String) As Object Implements IGenPartObject.GetBO
        ' Ignores id and fetches the current BE's settings directly, bypassing the shared cache.
        Return GetDMD()
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' Names the commands this object offers through IGenPartObject.
        Return New String() {"Amend", "ChangeRoot"}
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return Me.GetType().ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return _TBL
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return Nothing
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Dim _DTB As String = String.Empty
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property
        Public Sub New()
            ' The BE code is read when the command is created, and DataPortal_Execute uses that
            ' value.
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using Ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Uses the same row filter as ExecuteFetch, with _TBL taken from the outer class.
                Dim z = From _setting In Ctx.DataContext.velvatix_RFMSCs Where _setting.VELVATIX_DB.Trim = _DTB.Trim AndAlso _setting.VELVATIX_TB.Trim = _TBL
                mExists = z.Count > 0
            End Using
        End Sub
    End Class

#End Region

End Class
End Namespace
