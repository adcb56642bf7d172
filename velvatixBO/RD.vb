' Loads, creates, clones, saves and deletes one report definition row in velvatix_RDLC, keyed by
' REPORT_DEFINITION, as a CSLA editable object. The shared factory methods go through DataPortal,
' which calls the matching DataPortal_ method; that method gets a connection from
' ConnectionManager and runs a query or the velvatix_RDLC1_InsertUpdate stored procedure. The
' output format has no column of its own: on every insert or update it is packed into the LAYOUT
' column as an XML attribute, and on fetch it is parsed back out. Save clears the RDInfoList cache
' before it writes. The IGenPartObject members let generic screens fetch, clone and list these
' objects.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla.Validation

<Serializable()> _
Public Class RD
    Inherits BusinessBase(Of RD)
    Implements IGenPartObject

#Region " Business Methods "

    Private _DTB As String = String.Empty
    Private _reportDefinition As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _layoutType As String = String.Empty
    ''' <summary>
    ''' Holds the XML text stored in the LAYOUT column; only its _outputFormat attribute is read or
    ''' written by this class.
    ''' </summary>
    Private _layout As String = String.Empty
    Private _dag As String = String.Empty
    ''' <summary>
    ''' Read from the database and sent back unchanged on update; an insert always sends an empty
    ''' stamp instead.
    ''' </summary>
    Private _updatedStamp As String = String.Empty
    Private _outputFormat As String = String.Empty

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ReportDefinition() As String
        Get
            ' With True, a denied read raises an exception instead of returning False.
            CanReadProperty("ReportDefinition", True)
            Return _reportDefinition
        End Get
    End Property

    Public Property Descriptn() As String
        Get
            CanReadProperty("Descriptn", True)
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            ' Nothing becomes an empty string, so the field is never Nothing and Equals below
            ' always has an object. PropertyHasChanged runs only on a real change; it marks the
            ' object dirty and reruns the rules for this property.
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property LayoutType() As String
        Get
            CanReadProperty("LayoutType", True)
            Return _layoutType
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LayoutType", True)
            If value Is Nothing Then value = String.Empty
            If Not _layoutType.Equals(value) Then
                _layoutType = value
                PropertyHasChanged("LayoutType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is checked by the regular expression rule added in AddSharedCommonRules and is
    ''' saved inside the LAYOUT XML, not in a column of its own.
    ''' </summary>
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

    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Dag", True)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property

    Public ReadOnly Property UpdatedStamp() As String
        Get
            Return _updatedStamp
        End Get
    End Property

    ''' <summary>
    ''' CSLA uses this key to identify the object, so two RD objects with the same REPORT_DEFINITION
    ''' count as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _reportDefinition
    End Function

    ''' <summary>
    ''' IComparable implementation to support sorted lists.
    ''' </summary>
    ''' <param name="ID">value to compare to</param>
    Public Function CompareTo(ByVal ID As Object) As Integer
        ' Uses VB string comparison on the key. For example, "A1" against "B" gives -1. A Nothing
        ' ID fails on ToString.
        If _reportDefinition < ID.ToString Then
            Return -1
        ElseIf _reportDefinition > ID.ToString Then
            Return 1
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Passes when some entry of the ReportLayoutsType list compares equal (0) to the current
    ''' layout type. Otherwise it writes a NOSUCHITEM message naming RD and the rejected value, and
    ''' fails. A Nothing target passes.
    ''' </summary>
    Private Shared Function ValidateReportType(ByVal target As RD, ByVal e As RuleArgs) As Boolean
        If target Is Nothing Then Return True
        For Each v As SimpleInfo In SimpleInfoLists.ReportLayoutsType.GetTypeList
            If v.CompareTo(target._layoutType) = 0 Then
                Return True
            End If
        Next
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("RD"), target._layoutType)
        Return False
    End Function

    ''' <summary>
    ''' Adds the business rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' An empty ReportDefinition or Descriptn breaks these rules, so a blank object is not
        ' savable.
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ReportDefinition")
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Descriptn")
        ValidationRules.AddRule(Of RD)(AddressOf ValidateReportType, "LayoutType")
        ' The character class allows only P, X, W, commas and whitespace, any number of them,
        ' including none. "P, X" passes, while "PDF" fails on the D.
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("OutputFormat", "^[P,X,W,\s]*$"))
    End Sub


    ''' <summary>
    ''' Adds the business rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' Registers this class's rules before the base class adds its own.
        Me.AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Allows to skip the authorization rules.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()
        'do any CanRead check on property, if field/property is not readable/writable directly set the authorization
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so new instances come from the factory methods or from DataPortal itself.
    ''' </summary>
    Private Sub New()
        ' require use of factory method
    End Sub

    ''' <summary>
    ''' Factory method. Creates a new <see cref="RD" /> object.
    ''' </summary>
    ''' <returns>A reference to the created <see cref="RD" /> object.</returns>
    Public Shared Function BlankRD() As Object
        ' Skips DataPortal_Create, so the key stays empty and no rules have been checked yet.
        Return New RD()
    End Function

    Public Shared Function NewRD(ByVal reportDefinition As String) As RD
        ' Checks the table directly so that a key already in the database is rejected with the
        ' NOACCESS message before any object is built.
        If KeyDuplicated(reportDefinition) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), reportDefinition)
        End If
        ' DataPortal_Create is marked RunLocal, so creation runs in the calling process.
        Return DataPortal.Create(Of RD)(New Criteria(reportDefinition))
    End Function
    Public Shared Function NewBO(ByVal ID As String) As RD
        Return NewRD(ID)
    End Function

    ''' <summary>
    '''  Create a <see cref="RD" /> object retrieving it's data from DB.
    ''' </summary>
    ''' <param name="reportDefinition">The reportDefinition.</param>
    ''' <returns>A reference to the fetched <see cref="RD" /> object.</returns>
    Public Shared Function GetRD(ByVal reportDefinition As String) As RD
        ' If no row matches, FetchObject leaves every field at its default, and the rules check
        ' then reports the empty required fields.
        Return DataPortal.Fetch(Of RD)(New Criteria(reportDefinition))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As RD
        Return GetRD(ID)
    End Function

    ''' <summary>
    ''' Deletes the specified report defenition.
    ''' </summary>
    ''' <param name="reportDefinition">The report defenition.</param>
    Public Shared Sub DeleteRD(ByVal reportDefinition As String)
        ' Deletes by key without loading the object first.
        DataPortal.Delete(New Criteria(reportDefinition))
    End Sub

    Public Overrides Function Save() As RD
        ' Rejects a save with no changes, then one that breaks a rule, each with a localized
        ' message.
        If Not Me.IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("RD")))
        ' The cached list is cleared before MyBase.Save runs, so the next list request reloads
        ' from the database.
        RDInfoList.InvalidateCache()
        ' Commits any open edit level so that the saved values are the ones written.
        Me.ApplyEdit()
        Return MyBase.Save()
    End Function

    Public Function CloneRD(ByVal reportDefinition As String) As RD
        ' Same duplicate check as NewRD, so a clone cannot take an existing key.
        If KeyDuplicated(reportDefinition) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), reportDefinition)
        End If

        ' The copy carries every field, including the layout, DAG and update stamp. Only the key
        ' is replaced below.
        Dim obj As RD = MyBase.Clone()
        obj._reportDefinition = reportDefinition
        ' MarkNew makes the next Save go to DataPortal_Insert rather than DataPortal_Update.
        obj.MarkNew()

        ' Rules rerun because the key changed and the copied broken-rule state belongs to the
        ' source.
        obj.ValidationRules.CheckRules()
        Return obj
    End Function

    ''' <summary>
    ''' Create a <see cref="RD" /> object retrieving it's data from DB.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _reportDefinition = criteria.ReportDefinition
        ' Running the rules here makes a new object report its empty required fields at once.
        Me.ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Load a <see cref="RD" /> object from the database.
    ''' </summary>
    ''' <param name="criteria">Required criteria for object data retrieve.</param>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            ExecuteFetch(mgr.Connection, criteria)
        End Using
    End Sub

    ''' <summary>
    ''' Load a <see cref="RD" /> object from the database.
    ''' </summary>
    ''' <param name="cn">A valid database connection object.</param>
    ''' <param name="criteria">Required criteria for object data retrieve.</param>
    Private Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
            ' The XML literal only carries the SQL text; the key goes in as a parameter.
            cm.CommandText = <Script>SELECT * FROM velvatix_RDLC WHERE REPORT_DEFINITION=@REPORT_DEFINITION</Script>.Value.Trim
            cm.Parameters.AddWithValue("@REPORT_DEFINITION", criteria.ReportDefinition)
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader())
                FetchObject(dr)
            End Using
            ' Rules are checked after loading, so a stored layout type missing from the allowed
            ' list shows up as a broken rule.
            Me.ValidationRules.CheckRules()
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        ' Only the first row is read; with no row nothing changes.
        If dr.Read() Then
            _reportDefinition = dr.GetString("REPORT_DEFINITION").Trim
            _descriptn = dr.GetString("DESCRIPTN").Trim
            _layoutType = dr.GetString("LAYOUT_TYPE").Trim
            _layout = dr.GetString("LAYOUT").Trim
            Try
                ' An empty LAYOUT is skipped. Otherwise the _outputFormat attribute is read, with
                ' String.Empty given as the fallback. A parse failure is swallowed and leaves
                ' _outputFormat empty.
                If Not String.IsNullOrEmpty(_layout) Then
                    Dim xl As XElement = XElement.Parse(_layout)
                    _outputFormat = StrUtilities.DNz(xl.@_outputFormat, String.Empty).Trim
                End If
            Catch ex As Exception
                'do nothing
            End Try
            ' These are read after the Try, so a bad layout never stops DAG and the stamp from
            ' loading.
            _dag = dr.GetString("DAG").Trim
            _updatedStamp = dr.GetString("UPDATED_STAMP").Trim
        End If
    End Sub

    ''' <summary>
    ''' Insert a <see cref="RD" /> object in database.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            ExecuteInsert(mgr.Connection)
        End Using
    End Sub

    ''' <summary>
    ''' Inserts a new <see cref="RD" /> object in the database.
    ''' </summary>
    ''' <param name="cn">A valid database connection object.</param>
    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            ' Insert and update call the same procedure; they differ only in the @UPDATED_STAMP
            ' value they pass.
            cm.CommandText = "velvatix_RDLC1_InsertUpdate"
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@REPORT_DEFINITION", _reportDefinition)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn)
        cm.Parameters.AddWithValue("@LAYOUT_TYPE", _layoutType)
        ' LAYOUT is rebuilt from OutputFormat on each save, so any other content in it is
        ' replaced. For example, "P,X" is stored as <l _outputFormat="P,X" />.
        Me._layout = <l _outputFormat=<%= _outputFormat.Trim %>/>.ToString
        cm.Parameters.AddWithValue("@LAYOUT", _layout)
        cm.Parameters.AddWithValue("@DAG", _dag)
        ' A new row always starts with an empty stamp.
        cm.Parameters.AddWithValue("@UPDATED_STAMP", String.Empty)
    End Sub


    ''' <summary>
    ''' Update a <see cref="RD" /> object in the database.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        ' Nothing is written when no property changed.
        If Me.IsDirty Then
            Using mgr As ConnectionManager = ConnectionManager.GetManager()
                ExecuteUpdate(mgr.Connection)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Updates in the database all changes made to the <see cref="RD" /> object.
    ''' </summary>
    ''' <param name="cn">A valid database connection object.</param>
    Private Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_RDLC1_InsertUpdate"
            AddUpdateParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddUpdateParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@REPORT_DEFINITION", _reportDefinition)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn)
        cm.Parameters.AddWithValue("@LAYOUT_TYPE", _layoutType)
        ' Same LAYOUT rebuild as on insert, so the stored XML always reflects the current
        ' OutputFormat.
        Me._layout = <l _outputFormat=<%= _outputFormat.Trim %>/>.ToString
        cm.Parameters.AddWithValue("@LAYOUT", _layout)
        cm.Parameters.AddWithValue("@DAG", _dag)
        ' Passes back the stamp that was read when the object was fetched.
        cm.Parameters.AddWithValue("@UPDATED_STAMP", _updatedStamp)
    End Sub

    ''' <summary>
    ''' Self deletes the <see cref="RD" /> object from database.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes the row with this object's current key.
        DataPortal_Delete(New Criteria(_reportDefinition))
    End Sub

    ''' <summary>
    ''' Delete a <see cref="RD" /> object from database.
    ''' </summary>
    ''' <param name="criteria">The criteria object.</param>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager()
            Using cn As SqlClient.SqlConnection = mgr.Connection
                ExecuteDelete(cn, criteria)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the <see cref="RD" /> object from database.
    ''' </summary>
    ''' <param name="cn">A valid database connection object.</param>
    Private Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
            ' Removes every row whose key matches; no row is not an error here.
            cm.CommandText = <script>DELETE FROM [velvatix_RDLC] WHERE [REPORT_DEFINITION]=@REPORT_DEFINITION</script>.Value.Trim
            cm.Parameters.AddWithValue("@REPORT_DEFINITION", criteria.ReportDefinition)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Check if velvatix_reportDefinition with specified id exist in InfoList.
    ''' </summary>
    Public Shared Function Exists(ByVal reportDefinition As String) As Boolean
        ' Looks only in the cached RDInfoList, so it can differ from the database until that cache
        ' is reloaded; KeyDuplicated queries the table instead.
        Dim strID As String = reportDefinition
        Dim info As RDInfo = Nothing
        Return RDInfoList.ContainsCode(strID, info)
    End Function

    ''' <summary>
    ''' Check if velvatix_reportDefinition with same id exist in DB
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal reportDefinition As String) As Boolean
        'no need to recreate rdInfoList just check it directly
        Dim stmtu As String = <Script>SELECT count(REPORT_DEFINITION) FROM velvatix_RDLC WHERE REPORT_DEFINITION='<%= If(reportDefinition, String.Empty).Replace("'", "''") %>'</Script>.Value.Trim
        ' The key is put into the SQL text with its single quotes doubled, and Nothing is treated
        ' as empty. For example, O'Brien becomes 'O''Brien'. Any count above zero means the key is
        ' taken.
        Return SQLCommander.GetScalarInteger(stmtu, "") > 0
    End Function

#End Region

    ''' <summary>
    ''' Serializable so that it can travel through DataPortal; it carries only the key.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public ReportDefinition As String
        Public Sub New(ByVal reportDefinition As String)
            Me.ReportDefinition = reportDefinition
        End Sub
    End Class

#Region " Factory Methods "

    ''' <summary>
    ''' Connects the generic clone command to CloneRD, with the same duplicate-key check.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneRD(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return GetRD(id)
    End Function

#End Region

#Region "Implementation of IGenPartObject"
    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        ' Copies the standard reference commands, then appends Seperator, Upload and Download in
        ' that order.
        Dim l As List(Of String) = Helper.Action.StandardReferenceCommands.ToList
        l.Add("Seperator")
        l.Add("Upload")
        l.Add("Download")
        Return l.ToArray
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        ' Returns the fully qualified runtime type name.
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return "RD"
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        ' Supplies RDInfoList as the list shown for queries on this object.
        Return RDInfoList.GetRDInfoList()
    End Function

#End Region

End Class
