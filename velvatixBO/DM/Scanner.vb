' Models a scanner profile as a CSLA editable object (Scanner) and a read-only view of it
' (ScannerInfo). Both are stored as rows of the shared velvatix_RFMSC table, keyed by
' business-entity code, the SCN tag and the profile code. Each row's settings are kept as an XML
' fragment in PSM_DATA, passed through Compressor on write and read. Scanner is reached only
' through its shared factories. Create, fetch, save and delete then go through the CSLA data
' portal into the DataPortal_* methods, and each save or completed server-side portal call empties
' the ScannerInfoList cache.
Imports Csla
Imports Csla.Data

Imports System.Xml.Serialization
Imports System.IO

Imports velvatix.Helper
Imports velvatix.BO.System
Imports velvatix.BO.BusinessRules


Namespace DM
    ''' <summary>
    ''' Editable scanner profile whose key is ScanProfile. Apart from the table columns, every
    ''' setting lives in private fields that are copied into and out of one compressed XML element.
    ''' </summary>
    <Serializable()> _
    Public Class Scanner
        Inherits BusinessBase(Of Scanner)
        Implements IGenPartObject, IComparable, IDocLink
#Region " Business Methods "

#Region " Properties "
        ''' <summary>
        ''' Marks this class's rows in the shared velvatix_RFMSC table through VELVATIX_TB, and
        ''' names the XML root element.
        ''' </summary>
        Public Const STR_SCN As String = "SCN"
        Private _DTB As String = String.Empty
        Private _scanProfile As String = String.Empty
        Private _name As String = String.Empty
        ''' <summary>
        ''' The three flag fields hold "Y" for true and an empty string for false. Their getters
        ''' accept "Y" in any case, but the setters only ever write the upper-case "Y".
        ''' </summary>
        Private _showUi As String = String.Empty
        Private _useAdf As String = String.Empty
        Private _useDuplex As String = String.Empty
        Private _pixelType As Integer
        ''' <summary>
        ''' These defaults (bit depth 1, resolution 300) apply only to an object built in memory. A
        ''' fetched row overwrites them with whatever its XML holds.
        ''' </summary>
        Private _bitDepth As Integer = 1
        Private _resolution As Integer = 300
        Private _outputType As Integer
        Private _outputFormat As String = String.Empty
        Private _updated As New SmartDate
        Private _suspend As String = String.Empty
        ''' <summary>
        ''' Shared by every Scanner in the process, so inserts and key generation from this process
        ''' run one at a time.
        ''' </summary>
        Private Shared _lockObj As New Object


        ''' <summary>
        ''' Declares ScanProfile as the primary key for data binding and not as an identity column.
        ''' The property is read-only because the key is set only by the data portal methods or by
        ''' CloneScanner.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ScanProfile() As String
            Get
                Return _scanProfile
            End Get
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                ' Passing True makes CSLA throw when the current user may not write the property,
                ' instead of returning False.
                CanWriteProperty("Name", True)
                If value Is Nothing Then value = String.Empty
                ' Only a real change calls PropertyHasChanged, so assigning the same value leaves
                ' IsDirty and the validation state untouched.
                If Not _name.Equals(value) Then
                    _name = value
                    PropertyHasChanged("Name")
                End If
            End Set
        End Property

        Public Property ShowUi() As Boolean
            Get
                Return _showUi.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("ShowUi", True)
                ' Compares the stored flag with the requested value and acts only when they
                ' differ. For example, with _showUi at "" and value True, (False = True) is False,
                ' so "Y" is stored and the change is raised.
                If ((_showUi = "Y") = value) = False Then
                    If value Then
                        _showUi = "Y"
                    Else
                        _showUi = String.Empty
                    End If
                    PropertyHasChanged("ShowUi")
                End If
            End Set
        End Property

        Public Property UseAdf() As Boolean
            Get
                Return _useAdf.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("UseAdf", True)
                If ((_useAdf = "Y") = value) = False Then
                    If value Then
                        _useAdf = "Y"
                    Else
                        _useAdf = String.Empty
                    End If
                    PropertyHasChanged("UseAdf")
                End If
            End Set
        End Property

        Public Property UseDuplex() As Boolean
            Get
                Return _useDuplex.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("UseDuplex", True)
                If ((_useDuplex = "Y") = value) = False Then
                    If value Then
                        _useDuplex = "Y"
                    Else
                        _useDuplex = String.Empty
                    End If
                    PropertyHasChanged("UseDuplex")
                End If
            End Set
        End Property

        Public Property PixelType() As PixelType
            Get
                ' The enum is stored as its Integer value, so the XML holds a number such as 0,
                ' not a member name.
                Return CType(_pixelType, PixelType)
            End Get
            Set(ByVal value As PixelType)
                CanWriteProperty("PixelType", True)
                If Not _pixelType.Equals(CInt(value)) Then
                    _pixelType = CInt(value)
                    PropertyHasChanged("PixelType")
                End If
            End Set
        End Property

        Public Property BitDepth() As BitDepth
            Get
                Return CType(_bitDepth, BitDepth)
            End Get
            Set(ByVal value As BitDepth)
                CanWriteProperty("BitDepth", True)
                ' A zero bit depth is coerced to BitDepth.BW before the comparison, so zero never
                ' reaches the field through this setter.
                If value = 0 Then value = BitDepth.BW
                If Not _bitDepth.Equals(CInt(value)) Then
                    _bitDepth = CInt(value)
                    PropertyHasChanged("BitDepth")
                End If
            End Set
        End Property

        Public Property Resolution() As Integer
            Get
                Return _resolution
            End Get
            Set(ByVal value As Integer)
                CanWriteProperty("Resolution", True)
                If Not _resolution.Equals(value) Then
                    _resolution = value
                    PropertyHasChanged("Resolution")
                End If
            End Set
        End Property

        Public Property OutputType() As Integer
            Get
                Return _outputType
            End Get
            Set(ByVal value As Integer)
                CanWriteProperty("OutputType", True)
                If Not _outputType.Equals(value) Then
                    _outputType = value
                    PropertyHasChanged("OutputType")
                End If
            End Set
        End Property

        Public Property OutputFormat() As String
            Get
                Return _outputFormat
            End Get
            Set(ByVal value As String)
                CanWriteProperty("OutputFormat", True)
                If value Is Nothing Then value = String.Empty
                If Not _outputFormat.Equals(value) Then
                    _outputFormat = value
                    PropertyHasChanged("OutputFormat")
                End If
            End Set
        End Property


        Public Property Updated() As String
            Get
                Return _updated.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Updated", True)
                If value Is Nothing Then value = String.Empty
                ' Updated holds the SmartDate text. Save never sends it, because
                ' AddInsertParameters always writes today's date to UPDATED.
                If Not _updated.Equals(value) Then
                    _updated.Text = value
                    PropertyHasChanged("Updated")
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
#End Region

        ''' <summary>
        ''' The key that CSLA uses for equality and identity, and that DataPortal_Insert checks for
        ''' the "?" placeholder.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _scanProfile
        End Function

        ''' <summary>
        ''' Orders by the trimmed profile against the trimmed ToString of any object passed in, so a
        ''' raw code string works as well as another Scanner. For example, "00002" against " 00010 "
        ''' gives -1.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim s As String = IDObject.ToString
            Dim st As String = s.Trim
            If _scanProfile.Trim < st Then
                Return -1
            ElseIf _scanProfile.Trim > st Then
                Return 1
            Else
                Return 0
            End If
        End Function
#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Empty hook, called first so that shared rules would be registered before the
        ''' schema-driven ones.
        ''' </summary>
        Private Sub AddSharedCommonRules()
        End Sub

        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()

            ' Rules come from the field metadata in ClassSchema, not from code here. Each required
            ' field gets a StringRequired rule at priority 0, each regex pattern a RegExMatch at
            ' priority 1, and each field known to CATMAPInfoList a ContainsLiveCode lookup at
            ' priority 2.
            For Each dd As ClassField In ClassSchema(Of Scanner)._fieldList
                If dd.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, dd.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(dd.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(dd.FieldName, dd.RegexPattern), 1)
                End If
                If CATMAPInfoList.ContainsCode(dd.FieldName) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, dd.FieldName, 2)
                End If
            Next

            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Every query is scoped by _DTB, which is taken from the current business entity at
        ''' construction. A fetched row then replaces it with its own VELVATIX_DB value.
        ''' </summary>
        Private Sub New()
            _DTB = Context.velvatixContext.CurrentBECode
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Builds an object directly, without the data portal. Its key stays empty and no
        ''' validation rules are run.
        ''' </summary>
        Public Shared Function BlankScanner() As Scanner
            Return New Scanner
        End Function

        Public Shared Function NewScanner(ByVal pScanProfile As String) As Scanner
            ' Refuses a profile code that already has a row for the current business entity,
            ' before any data portal call is made.
            If KeyDuplicated(pScanProfile) = True Then
                Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("Scanner")))
            End If
            ' Runs DataPortal_Create, which sets the key and runs the validation rules.
            Return DataPortal.Create(Of Scanner)(New Criteria(pScanProfile))
        End Function

        Public Shared Function NewBO(ByVal ID As String) As Scanner
            Dim sID As String = ID
            ' Trims the code before the duplicate check, so " 00001 " and "00001" are treated as
            ' the same profile.
            Return NewScanner(sID.Trim)
        End Function

        Public Shared Function GetScanner(ByVal pScanProfile As String) As Scanner
            ' If no row matches, the fetched object stays new with an empty key instead of an
            ' exception being raised.
            Return DataPortal.Fetch(Of Scanner)(New Criteria(pScanProfile))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As Scanner
            Dim sID As String = ID
            Return GetScanner(sID.Trim)
        End Function

        Public Shared Sub DeleteScanner(ByVal pScanProfile As String)
            DataPortal.Delete(New Criteria(pScanProfile))
        End Sub


        ''' <summary>
        ''' The order matters. A clean or invalid object is rejected with a localized
        ''' ValidationException, and only then is the edit applied, the list cache emptied and the
        ''' base save run.
        ''' </summary>
        Public Overrides Function Save() As Scanner
            If Not Me.IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not Me.IsSavable Then
                Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("Scanner")))
            End If
            ApplyEdit()
            ScannerInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        Public Function CloneScanner(ByVal pScanProfile As String) As Scanner
            Dim o As Scanner = Clone()
            With o
                ' The clone keeps every setting and its _DTB, takes the new key, and clears
                ' Suspend so the copy starts active.
                ._scanProfile = pScanProfile
                ._suspend = String.Empty
                ' MarkNew makes the next Save run DataPortal_Insert for the new key. ApplyEdit
                ' commits any open edit level carried over by the clone.
                .MarkNew()
                .ApplyEdit()
            End With
            Return o
        End Function

        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneScanner(newId)
        End Function

        ''' <summary>
        ''' RunLocal keeps creation on the client, since it only sets the key and checks rules
        ''' without touching the database.
        ''' </summary>
        <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _scanProfile = criteria._scanProfile
            ValidationRules.CheckRules()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' Queries by the business entity held in _DTB, the SCN tag and the requested
                    ' profile, so the same code can exist for several entities.
                    cm.CommandText = <SqlText>SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB  AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS </SqlText>.Value.Trim
                    cm.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                    cm.Parameters.AddWithValue("@VELVATIX_TB", STR_SCN)
                    cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._scanProfile, String.Empty))
                    Using dr As SafeDataReader = New SafeDataReader(cm.ExecuteReader)
                        ' Only the first matching row is read, and MarkOld is called only when a
                        ' row is found, so later saves take the update path.
                        If dr.Read Then
                            FetchObject(dr)
                            MarkOld()
                        End If
                    End Using
                End Using
            End Using
        End Sub

        Private Sub FetchObject(ByVal dr As SafeDataReader)
            ' Database values are right-trimmed, so padding from fixed-width columns does not
            ' reach the key or the entity code.
            _scanProfile = dr.GetString("KEY_FIELDS").TrimEnd
            _DTB = dr.GetString("VELVATIX_DB").TrimEnd
            ' PSM_DATA is passed to Compressor.Decompress before it is parsed. It must therefore
            ' have been written through Compressor.Compress, as AddInsertParameters does.
            Dim cData As String = Compressor.Decompress(dr.GetString("PSM_DATA").TrimEnd)

            Try
                Dim xBO As XElement = XElement.Parse(cData)
                ' Suspend is found at any depth under the root, while every other setting must be
                ' a direct child. A missing element yields Nothing, which the Nz/DNz helpers are
                ' given a default for.
                _suspend = Nz(xBO.Descendants("_suspend").Value, String.Empty)
                _name = DNz(xBO.Elements("_name").Value, String.Empty)
                _showUi = DNz(xBO.Elements("_showUi").Value, String.Empty)
                _useAdf = DNz(xBO.Elements("_useAdf").Value, String.Empty)
                _useDuplex = DNz(xBO.Elements("_useDuplex").Value, String.Empty)
                ' Numeric settings are read as text and converted with CInt, with 0 given as the
                ' fallback for an absent value.
                _pixelType = CInt(DNz(xBO.Elements("_pixelType").Value, 0))
                _bitDepth = CInt(DNz(xBO.Elements("_bitDepth").Value, 0))
                _resolution = CInt(DNz(xBO.Elements("_resolution").Value, 0))
                _outputType = CInt(DNz(xBO.Elements("_outputType").Value, 0))
                _outputFormat = DNz(xBO.Elements("_outputFormat").Value, String.Empty)
            Catch ex As Exception

            End Try
            _updated.Text = dr.GetString("UPDATED").TrimEnd
        End Sub

        Protected Overrides Sub DataPortal_Insert()
            ' If changing a key field's datatype then convert the key's value to the
            ' appropriate type when invoking GetIdValue(), using a syntax like
            ' CInt(GetIdValue()) for an Integer key field type.
            ' enclose all database retrieval/update code within Using...End Using
            ' block to ensure that the SqlConnection is disposed
            ' do the following if scanprofile is to be automatically assigned
            SyncLock _lockObj
                Using cn As ConnectionManager = ConnectionManager.GetManager
                    ' A key of "?" asks for the next code to be generated. This happens inside the
                    ' lock, so two inserts from this process cannot compute the same value.
                    If GetIdValue.ToString = "?" Then
                        Using tc As SqlClient.SqlCommand = cn.Connection.CreateCommand
                            _scanProfile = GetNextCode(tc)
                        End Using
                    End If
                    Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                        ' Insert and update both use the same stored procedure, which receives
                        ' every column plus the compressed XML.
                        AddInsertParameters(cm)
                        cm.ExecuteNonQuery()
                    End Using
                End Using
            End SyncLock
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB.Trim)
            cm.Parameters.AddWithValue("@VELVATIX_TB", STR_SCN)
            cm.Parameters.AddWithValue("@KEY_FIELDS", _scanProfile.Trim)
            cm.Parameters.AddWithValue("@LOOKUP", String.Empty)
            ' UPDATED is always stamped with today's date, whatever the Updated property holds.
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)

            ' The root element is named by STR_SCN. Each child element name matches the field name
            ' that FetchObject and the ScannerInfo constructor look up, so renaming one side
            ' breaks reading.
            Dim cData As String = <<%= STR_SCN %>>
                                      <_name><%= _name %></_name>
                                      <_bitDepth><%= _bitDepth %></_bitDepth>
                                      <_outputFormat><%= _outputFormat %></_outputFormat>
                                      <_outputType><%= _outputType %></_outputType>
                                      <_pixelType><%= _pixelType %></_pixelType>
                                      <_resolution><%= _resolution %></_resolution>
                                      <_showUi><%= _showUi %></_showUi>
                                      <_useAdf><%= _useAdf %></_useAdf>
                                      <_useDuplex><%= _useDuplex %></_useDuplex>
                                      <_suspend><%= _suspend %></_suspend>
                                  </>.ToString

            ' Compressed to match the Decompress call on the read side.
            cm.Parameters.AddWithValue("@PSM_DATA", Compressor.Compress(cData))

        End Sub

        Protected Overrides Sub DataPortal_Update()
            ' If changing a key field's datatype then convert the key's value to the
            ' appropriate type when invoking GetIdValue(), using a syntax like
            ' CInt(GetIdValue()) for an Integer key field type.
            ' enclose all database retrieval/update code within Using...End Using
            ' block to ensure that the SqlConnection is disposed

            DataPortal_Insert()
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Deleting an existing object reuses the criteria delete with the object's own key and
            ' _DTB.
            DataPortal_Delete(New Criteria(_scanProfile))
        End Sub

        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            ' enclose all database retrieval/update code within Using...End Using
            ' block to ensure that the SqlConnection is disposed
            Using cn As ConnectionManager = ConnectionManager.GetManager
                ' When reached through DeleteScanner, _DTB comes from the new instance's
                ' constructor, so only the current business entity's row is deleted.
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS </SqlText>.Value.Trim
                    cm.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                    cm.Parameters.AddWithValue("@VELVATIX_TB", STR_SCN)
                    cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._scanProfile, String.Empty))
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            ' Runs only on the server side of the data portal, emptying the cached list after
            ' every portal operation, fetches included.
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                ScannerInfoList.InvalidateCache()
            End If
        End Sub

        Private Function GetNextCode(ByVal cm As SqlClient.SqlCommand) As String
            cm.CommandType = CommandType.Text
            ' Takes the largest existing key for this entity and tag. The result depends on how
            ' the codes sort as text in the database.
            cm.CommandText = <SqlText>SELECT MAX(KEY_FIELDS) FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB  AND VELVATIX_TB=@VELVATIX_TB</SqlText>.Value.Trim
            cm.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
            cm.Parameters.AddWithValue("@VELVATIX_TB", STR_SCN)
            Dim mysdata As String = StrUtilities.DNz(cm.ExecuteScalar, String.Empty).Trim
            If String.IsNullOrEmpty(mysdata) Then
                ' With no existing rows the first code is "00001", because 1 is formatted with
                ' five digits.
                mysdata = $"{1:00000}"
            Else
                ' Otherwise the next code is derived from the current maximum by GuessNextString.
                mysdata = StrUtilities.GuessNextString(mysdata)
            End If
            Return mysdata
        End Function

        Public Shared Function Exists(ByVal pScanProfile As String) As Boolean
            ' Answers from the cached ScannerInfoList rather than the database, unlike
            ' KeyDuplicated.
            Return ScannerInfoList.ContainsCode(pScanProfile)
        End Function

        Public Shared Function KeyDuplicated(ByVal pScanProfile As String) As Boolean
            ' The SQL text is built inline, with single quotes doubled in the entity code and the
            ' profile. It counts the rows that already use the code for the current business
            ' entity.
            Dim mysql As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= If(Context.velvatixContext.CurrentBECode, String.Empty).Replace("'", "''") %>' AND VELVATIX_TB='<%= STR_SCN %>' AND KEY_FIELDS='<%= If(pScanProfile, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
            Return (SQLCommander.GetScalarInteger(mysql, "") > 0)
        End Function
#End Region

#Region " Interfaces Implementaions "
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
            Return ScannerInfoList.GetScannerInfoList
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            ' The same type-name Leaf is used by Get_TransType, so the generic name and the
            ' document-link type agree.
            Return GetType(Scanner).ToString.Leaf
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(Scanner).ToString
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return Action.StandardReferenceCommands
        End Function


        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' The link is the transaction type, a "#", then the raw profile. For profile 00007 it
            ' ends in "#00007".
            Return String.Format("{0}#{1}", Get_TransType, _scanProfile)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return String.Format(Me.GetType.ToString.Leaf)
        End Function
#End Region

        ''' <summary>
        ''' Serializable so that it can travel with the data portal call to wherever the
        ''' DataPortal_* methods run.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _scanProfile As String = String.Empty

            Sub New(ByVal pScanProfile As String)
                _scanProfile = pScanProfile
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Read-only row view used by ScannerInfoList. It decodes the same compressed XML as Scanner,
    ''' and through IInfo it exposes the profile as Code, OutputFormat as LookUp and Name as
    ''' Description.
    ''' </summary>
    <Serializable()> _
    Public Class ScannerInfo
        Inherits ReadOnlyBase(Of ScannerInfo)
        Implements IComparable, IInfo, IDocLink
#Region " Business Methods "
        Private _dtb As String = String.Empty
        Private _scanProfile As String = String.Empty
        Private _name As String = String.Empty
        Private _showUi As String = String.Empty
        Private _useAdf As String = String.Empty
        Private _useDuplex As String = String.Empty
        Private _pixelType As Integer
        ''' <summary>
        ''' Unlike Scanner, these start at 0, which matters only for objects built by
        ''' EmptyScannerInfo.
        ''' </summary>
        Private _bitDepth As Integer
        Private _resolution As Integer
        Private _outputType As Integer
        Private _outputFormat As String = String.Empty
        Private _updated As New SmartDate
        Private _suspend As String = String.Empty

        Public ReadOnly Property ScanProfile() As String
            Get
                Return _scanProfile
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property ShowUi() As Boolean
            Get
                Return _showUi.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property UseAdf() As Boolean
            Get
                Return _useAdf.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property UseDuplex() As Boolean
            Get
                Return _useDuplex.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' PixelType and BitDepth are returned here as raw Integers rather than as the enums used
        ''' by Scanner.
        ''' </summary>
        Public ReadOnly Property PixelType() As Integer
            Get
                Return _pixelType
            End Get
        End Property

        Public ReadOnly Property BitDepth() As Integer
            Get
                Return _bitDepth
            End Get
        End Property

        Public ReadOnly Property Resolution() As Integer
            Get
                Return _resolution
            End Get
        End Property

        Public ReadOnly Property OutputType() As Integer
            Get
                Return _outputType
            End Get
        End Property

        Public ReadOnly Property OutputFormat() As String
            Get
                Return _outputFormat
            End Get
        End Property

        Public ReadOnly Property Updated() As String
            Get
                Return _updated.Text
            End Get
        End Property

        Public ReadOnly Property Suspend() As String
            Get
                Return _suspend
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            Return _scanProfile
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim s As String = IDObject.ToString
            Dim st As String = s.Trim
            If _scanProfile.Trim < st Then
                Return -1
            ElseIf _scanProfile.Trim > st Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _scanProfile
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _outputFormat
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Instance-level entry to the shared cache reset, so that code holding only an item can
        ''' force the list to reload.
        ''' </summary>
        Public Sub InvalidateCache()
            ScannerInfoList.InvalidateCache()
        End Sub
#End Region

        Friend Shared Function GetScannerInfo(ByVal dr As SafeDataReader) As ScannerInfo
            Return New ScannerInfo(dr)
        End Function

        ''' <summary>
        ''' Produces a placeholder item with just a key, and an empty entity code, name and
        ''' settings. It is not read from the database.
        ''' </summary>
        Friend Shared Function EmptyScannerInfo(Optional ByVal pScanProfile As String = "") As ScannerInfo
            Return New ScannerInfo With {._scanProfile = pScanProfile}
        End Function

        ''' <summary>
        ''' Reads the same columns and XML elements as Scanner.FetchObject. A change to the stored
        ''' layout must be made in both places.
        ''' </summary>
        Private Sub New(ByVal dr As SafeDataReader)
            _scanProfile = dr.GetString("KEY_FIELDS").TrimEnd
            _dtb = dr.GetString("VELVATIX_DB").TrimEnd
            Dim cData As String = Compressor.Decompress(dr.GetString("PSM_DATA").TrimEnd)
            ' As in Scanner, a parse or conversion failure is swallowed, leaving the later
            ' settings at their defaults while UPDATED is still read.
            Try
                Dim xBO As XElement = XElement.Parse(cData)
                _suspend = Nz(xBO.Descendants("_suspend").Value, String.Empty)
                _name = DNz(xBO.Elements("_name").Value, String.Empty)
                _showUi = DNz(xBO.Elements("_showUi").Value, String.Empty)
                _useAdf = DNz(xBO.Elements("_useAdf").Value, String.Empty)
                _useDuplex = DNz(xBO.Elements("_useDuplex").Value, String.Empty)
                _pixelType = CInt(DNz(xBO.Elements("_pixelType").Value, 0))
                _bitDepth = CInt(DNz(xBO.Elements("_bitDepth").Value, 0))
                _resolution = CInt(DNz(xBO.Elements("_resolution").Value, 0))
                _outputType = CInt(DNz(xBO.Elements("_outputType").Value, 0))
                _outputFormat = DNz(xBO.Elements("_outputFormat").Value, String.Empty)
            Catch ex As Exception

            End Try
            _updated.Text = dr.GetString("UPDATED").TrimEnd
        End Sub

        Private Sub New()
        End Sub

        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}", Get_TransType, _scanProfile)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return String.Format(Me.GetType.ToString.Leaf)
        End Function
    End Class
End Namespace
