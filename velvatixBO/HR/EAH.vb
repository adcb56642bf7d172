' Implements an appraisal header business object on CSLA: it loads one row of velvatix_HR_APPRHDR
' plus a company-suffixed table name, keeps a list of EAD detail lines, validates both, and writes
' them back through a stored procedure. Shared factory methods wrap each Criteria key in a
' DataPortal call, which dispatches to the matching DataPortal_* method. Save persists the header
' first so that the insert can assign the key, then saves each line with that key. Other members
' set or clear the DONE status directly in the database, export sample XML and report tables, and
' build header objects with their lines from Excel or DataTable imports.
Imports System.Text
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix
Imports System.Xml.Linq

Namespace HR
<Serializable()> _
Partial Public Class EAH
    Inherits BusinessBase(Of EAH)
    Implements IGenPartObject, IComparable, IDocLink

#Region " Business Methods "
    ''' <summary>
    ''' Primary key. It stays 0 until DataPortal_Insert assigns MAX+1 from the table, and CloneEAH
    ''' resets it to 0.
    ''' </summary>
    Private _appraisalNo As Integer
    Private _emplCode As String = String.Empty
    Private _appraisalType As String = String.Empty
    ''' <summary>
    ''' The date is held as a SmartDate and exposed as text. It is read from an integer column in
    ''' FetchObject and written back as the SmartDate's DBValue.
    ''' </summary>
    Private _appraisalDate As New velvatix.Helper.SmartDate
    ''' <summary>
    ''' Works like the date fields: text for the UI, an integer column on load, and DBValue on save.
    ''' </summary>
    Private _performanceReviewCycle As New velvatix.Helper.SmartPeriod
    Private _wloId As String = String.Empty
    Private _yearInPosition As String = String.Empty
    Private _superior As String = String.Empty
    Private _superiorWloId As String = String.Empty
    Private _superiorPosition As String = String.Empty
    Private _apprStatus As String = String.Empty
    Private _dueDate As New velvatix.Helper.SmartDate
    Private _userData As String = String.Empty

    ''' <summary>
    ''' Name of the column that the imported header and detail tables must share. Build_EAHs groups
    ''' header rows by it, and the Excel import error message quotes it.
    ''' </summary>
    Public Const _joinCol As String = "AppraisalNo"
    Friend _join As String = ""
     
#Region " Spec of Properties & Methods "
    ''' <summary>
    ''' Marks the key as primary key and identity for designer data binding. There is no setter
    ''' because only fetch, insert and clone change the key.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)> _
    Public ReadOnly Property AppraisalNo() As Integer
        Get
            Return _appraisalNo
        End Get
    End Property

    Public Property EmplCode() As String
        Get
            Return _emplCode
        End Get
        Set(ByVal value As String)
            ' Every setter below follows the same steps: check write permission, turn Nothing into
            ' an empty string, and call PropertyHasChanged only when the value really differs, so
            ' the object is marked dirty and its rules rerun only on actual edits.
            CanWriteProperty(True)
            ' Keeping the fields non-Nothing lets the Equals call below work and lets
            ' AddInsertParameters call Trim without a null check.
            If value Is Nothing Then value = String.Empty
            If Not _emplCode.Equals(value) Then
                _emplCode = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property AppraisalType() As String
        Get
            Return _appraisalType
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _appraisalType.Equals(value) Then
                _appraisalType = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property AppraisalDate() As String
        Get
            Return _appraisalDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            ' The comparison uses the SmartDate's own Equals against the incoming text, not a
            ' plain string comparison.
            If Not _appraisalDate.Equals(value) Then
                _appraisalDate.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property PerformanceReviewCycle() As String
        Get
            Return _performanceReviewCycle.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _performanceReviewCycle.Equals(value) Then
                _performanceReviewCycle.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property WloId() As String
        Get
            Return _wloId
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _wloId.Equals(value) Then
                _wloId = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property YearInPosition() As String
        Get
            Return _yearInPosition
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _yearInPosition.Equals(value) Then
                _yearInPosition = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property Superior() As String
        Get
            Return _superior
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _superior.Equals(value) Then
                _superior = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property SuperiorWloId() As String
        Get
            Return _superiorWloId
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _superiorWloId.Equals(value) Then
                _superiorWloId = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property SuperiorPosition() As String
        Get
            Return _superiorPosition
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _superiorPosition.Equals(value) Then
                _superiorPosition = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property ApprStatus() As String
        Get
            Return _apprStatus
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _apprStatus.Equals(value) Then
                _apprStatus = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property DueDate() As String
        Get
            Return _dueDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _dueDate.Equals(value) Then
                _dueDate.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    
    Public Property UserData() As String
        Get
            Return _userData
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _userData.Equals(value) Then
                _userData = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    

    Protected Overrides Function GetIdValue() As Object
        ' CSLA identity is the key padded to eight digits, so key 42 gives "00000042".
        Return String.Format("{0:00000000}", Me._appraisalNo)
    End Function
    ''' <summary>
    ''' The argument is compared through its text, trimmed and converted with ToInteger. Both 42 and
    ''' " 00000042" therefore compare as 42. A Nothing argument fails at ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim iObj As String = IDObject.ToString
        Dim compValue As Integer = iObj.Trim.ToInteger
        If Me._appraisalNo < compValue Then
            Return -1
        ElseIf Me._appraisalNo > compValue Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' The header is valid only if its own rules pass and every detail line is valid. The loop
    ''' returns False at the first invalid line.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            If Not MyBase.IsValid Then Return False
            If Not Me.Lines Is Nothing Then
                Dim detail As EAD
                For Each detail In Lines
                    If Not detail.IsValid Then Return False
                Next
            End If
            Return True
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The employee code must exist in EMPInfoList. These rules run at priority 1.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)
    End Sub
    ''' <summary>
    ''' Rules come from the ClassSchema field list. Required fields get StringRequired at priority
    ''' 0, fields with a pattern get RegExMatch at priority 1, and fields listed in CATMAPInfoList
    ''' must hold a live LKUInfoList code at priority 2, so lower-numbered checks run first.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Dynamically add other common rules
        For Each fld As ClassField In ClassSchema(Of EAH)._fieldList
            If fld.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, fld.FieldName, 0)
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)

            ' This add a rule for CATMAP to validate the value entered by user
            If CATMAPInfoList.ContainsCode(fld.FieldName) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            End If

        Next
        ' The base rules are added after the schema-driven ones.
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Returns an empty string for a valid object. Otherwise it lists the header's broken rules,
    ''' then for each invalid line a localized "Line n contains invalid data :" heading followed by
    ''' that line's rules prefixed with "---- ".
    ''' </summary>
    Public Function BrokenRulesMsg() As String
        If Me.IsValid Then Return String.Empty

        Dim msg As New StringBuilder
        If Not Me.IsValid Then
            msg.Append(Me.BrokenRulesCollection.ToString)
            msg.AppendLine()
            For Each detail As EAD In Me.Lines
                If Not detail.IsValid Then
                    msg.AppendFormat(ResStr("Line {0} contains invalid data :"), detail.LineNo)
                    msg.AppendLine()
                    msg.AppendFormat("---- {0}", detail.BrokenRulesCollection.ToString)
                    msg.AppendLine()
                End If
            Next
        End If
        Return msg.ToString
    End Function


#Region " Factory Methods "
    ''' <summary>
    ''' This suffix comes from the current context when the object is constructed. Every table and
    ''' procedure name this instance builds uses that captured value, and the employee report query
    ''' also uses it as the DTB filter.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' The constructor is private, so instances come only from the shared factories or the data
    ''' portal.
    ''' </summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
        ' require use of factory methods
    End Sub
    ''' <summary>
    ''' Builds an instance without going through DataPortal_Create, so no rules are checked and the
    ''' key stays 0.
    ''' </summary>
    Public Shared Function BlankEAH() As EAH
        Return New EAH
    End Function
    ''' <summary>
    ''' The text key is converted with ToInteger. DataPortal.Create then runs DataPortal_Create
    ''' locally, as RunLocal requires.
    ''' </summary>
    Public Shared Function NewEAH(pAppraisalNo As String) As EAH
        Dim iD As Integer = pAppraisalNo.ToInteger()
        Return DataPortal.Create(Of EAH)(New Criteria(iD))
    End Function
    ''' <summary>
    ''' The trimmed text is converted implicitly to an integer and then passed back as text. For
    ''' example, " 12 " becomes 12 and then "12". Non-numeric input fails at this conversion.
    ''' </summary>
    Public Shared Function NewBO(ID As String) As EAH
        Dim idNo As Integer = ID.Trim
        Return EAH.NewEAH(idNo)
    End Function
    ''' <summary>
    ''' Loads through DataPortal_Fetch. If the key has no row, the object keeps its default values.
    ''' </summary>
    Public Shared Function GetEAH(pAppraisalNo As String) As EAH
        Return DataPortal.Fetch(Of EAH)(New Criteria(pAppraisalNo.ToInteger()))
    End Function
    Public Shared Function GetBO(ID As String) As EAH
        Dim idNo As Integer = ID.Trim
        Return EAH.GetEAH(idNo)
    End Function
    ''' <summary>
    ''' Deletes by key through DataPortal_Delete(Criteria), which removes both the header and its
    ''' detail rows.
    ''' </summary>
    Public Shared Sub DeleteEAH(pAppraisalNo As String)
        DataPortal.Delete(New Criteria(pAppraisalNo.ToInteger()))
    End Sub

    ''' <summary>
    ''' Saving refuses an object that is not dirty or not savable. The header must be saved before
    ''' the lines, because the insert assigns the key that every line then receives.
    ''' </summary>
    Public Overrides Function Save() As EAH
        If Not Me.IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), _
        ResStr("EAH")))
        ' Commits any pending edit level so the saved state matches the current values.
        Me.ApplyEdit()
        ' Cached EAHInfoList data is dropped before the write. It is dropped again on the server
        ' when the portal call completes.
        EAHInfoList.InvalidateCache()
        ' MyBase.Save returns the persisted object, and its AppraisalNo holds the key from
        ' GetNextID on a first insert.
        Dim parent As EAH = MyBase.Save()

        ' Save all children
        If Not Me.Lines Is Nothing Then
            For Each ditem As EAD In Lines
                ' Lines built from a sample or an import carry this object's old key, for example
                ' 0 for a new header, until they are stamped here.
                ditem.UpdateChildAppraisalNoBeforeImporting(parent.AppraisalNo)
                ditem.ApplyEdit()
                ditem.Save()
            Next
        End If
        Return parent
    End Function
    ''' <summary>
    ''' The copy gets key 0 and is marked new, so its next Save inserts a row and receives a fresh
    ''' MAX+1 key instead of overwriting the source row.
    ''' </summary>
    Public Function CloneEAH(ID As String) As EAH
        Dim _Obj As EAH = MyBase.Clone()
        Dim idNo As Integer = ID.Trim
        _Obj._appraisalNo = 0
        _Obj.MarkNew()
        _Obj.ApplyEdit()
        Return _Obj
    End Function
#End Region

#Region " Data Access "
    ''' <summary>
    ''' Carries the key through the data portal. It must be serializable to cross to a remote
    ''' server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _appraisalNo As Integer


        Public Sub New(pAppraisalNo As Integer)
            _appraisalNo = pAppraisalNo
        End Sub
    End Class

    ''' <summary>
    ''' Runs on the client without a database call. It only sets the key and evaluates all rules, so
    ''' a new object reports its broken rules at once.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(criteria As Criteria)
        _appraisalNo = criteria._appraisalNo
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads the row for the key from the suffixed header table. When no row matches, FetchObject
    ''' is skipped and the fields keep their defaults.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                ' The XML literal serves as a text template. .Value takes its inner text and Trim
                ' removes the surrounding whitespace.
                cm.CommandText = <Script>SELECT * FROM velvatix_HR_APPRHDR<%= _DTB %> WHERE APPRAISAL_NO=<%= criteria._appraisalNo %></Script>.Value.Trim

                ' The CSLA SafeDataReader returns empty or zero values for database nulls, so the
                ' string and integer reads below do not need null checks.
                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader())
                    If dr.Read Then
                        FetchObject(dr)
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' String columns are TrimEnd-ed to drop trailing padding. Date and period columns are stored
    ''' as integers, converted to text, and then parsed by the Smart types.
    ''' </summary>
    Private Sub FetchObject(dr As Csla.Data.SafeDataReader)
        _appraisalNo = dr.GetInt32("APPRAISAL_NO")
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _appraisalType = dr.GetString("APPRAISAL_TYPE").TrimEnd
        _appraisalDate.Text = dr.GetInt32("APPRAISAL_DATE")
        _performanceReviewCycle.Text = dr.GetInt32("PERFORMANCE_REVIEW_CYCLE")
        _wloId = dr.GetString("WLO_ID").TrimEnd
        _yearInPosition = dr.GetString("YEAR_IN_POSITION").TrimEnd
        _superior = dr.GetString("SUPERIOR").TrimEnd
        _superiorWloId = dr.GetString("SUPERIOR_WLO_ID").TrimEnd
        _superiorPosition = dr.GetString("SUPERIOR_POSITION").TrimEnd
        _apprStatus = dr.GetString("APPR_STATUS").TrimEnd
        _dueDate.Text = dr.GetInt32("DUE_DATE")
        _userData = dr.GetString("USER_DATA").TrimEnd
    End Sub
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            _appraisalNo = GetNextID(cn.Connection)
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = <Script>velvatix_EAH2<%= _DTB %>_InsertUpdate</Script>
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ' This method perform better when the parent record is not added yet.
    ' Specially in case of MS SQL Express - No Auto Increase Primary Key
    ' We have to find this own value of a table.
    Private Function GetNextID(cn As SqlClient.SqlConnection) As Integer
        ' Returns the highest stored key plus one. An empty table gives a NULL maximum, which DNz
        ' turns into 0, so the first key is 1. A maximum of 57 gives 58.
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandText = <Script>SELECT MAX(APPRAISAL_NO) FROM velvatix_HR_APPRHDR<%= _DTB %></Script>.Value.Trim
            Return StrUtilities.DNz(cm.ExecuteScalar, 0).ToInteger + 1
        End Using
    End Function
    ''' <summary>
    ''' Shared by insert and update. Text fields are sent trimmed except USER_DATA, which is sent
    ''' unchanged, and the date fields are sent as their DBValue.
    ''' </summary>
    Private Sub AddInsertParameters(cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@APPRAISAL_NO", _appraisalNo)
        cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
        cm.Parameters.AddWithValue("@APPRAISAL_TYPE", _appraisalType.Trim)
        cm.Parameters.AddWithValue("@APPRAISAL_DATE", _appraisalDate.DBValue)
        cm.Parameters.AddWithValue("@PERFORMANCE_REVIEW_CYCLE", _performanceReviewCycle.DBValue)
        cm.Parameters.AddWithValue("@WLO_ID", _wloId.Trim)
        cm.Parameters.AddWithValue("@YEAR_IN_POSITION", _yearInPosition.Trim)
        cm.Parameters.AddWithValue("@SUPERIOR", _superior.Trim)
        cm.Parameters.AddWithValue("@SUPERIOR_WLO_ID", _superiorWloId.Trim)
        cm.Parameters.AddWithValue("@SUPERIOR_POSITION", _superiorPosition.Trim)
        cm.Parameters.AddWithValue("@APPR_STATUS", _apprStatus.Trim)
        cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
        cm.Parameters.AddWithValue("@USER_DATA", _userData)
    End Sub
    ''' <summary>
    ''' Sends the same parameter set as the insert, with the existing key unchanged.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = <Script>velvatix_EAH2<%= _DTB %>_InsertUpdate</Script>
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Deleting a loaded object goes through the same criteria-based delete as the shared
    ''' DeleteEAH.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_appraisalNo))
    End Sub
    Private Overloads Sub DataPortal_Delete(criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                ' One batch removes the header row and then all detail rows with the same key from
                ' the suffixed tables.
                cm.CommandText = <SqlText>
DELETE velvatix_HR_APPRHDR<%= _DTB %> WHERE APPRAISAL_NO=<%= criteria._appraisalNo %>
DELETE velvatix_HR_APPRDET<%= _DTB %> WHERE APPRAISAL_NO=<%= criteria._appraisalNo %></SqlText>.Value.Trim
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Remove any references to Lookup table or list of value that 
    ' may be affected due to insert, delete or update ...
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(e As Csla.DataPortalEventArgs)
        ' The cache is cleared only when the portal call ran on the server, which skips calls that
        ' ran on the client.
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            EAHInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Text form of KeyDuplicated. The key is converted with ToInteger first.
    ''' </summary>
    Public Shared Function Exists(pAppraisalNo As String) As Boolean
        Return KeyDuplicated(pAppraisalNo.ToInteger)
    End Function
    Public Shared Function KeyDuplicated(pAppraisalNo As Integer) As Boolean
        ' This shared method has no instance _DTB, so it reads the company code from the current
        ' context. Any count above zero means the key is taken.
        Dim SQL As String = <SqlText>SELECT COUNT(APPRAISAL_NO) FROM velvatix_HR_APPRHDR<%= velvatix.Helper.Context.velvatixContext.CurrentBECode %> WHERE APPRAISAL_NO=<%= pAppraisalNo %></SqlText>.Value.Trim

        Dim kCount As Integer = SQLCommander.GetScalarInteger(SQL)
        Return (kCount > 0)
    End Function
#End Region

#End Region
#Region " IGenPartObject "
    ''' <summary>
    ''' Generic-part entry point for cloning. It returns a new unsaved copy from CloneEAH.
    ''' </summary>
    Public Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneEAH(newId)
    End Function

    ''' <summary>
    ''' Generic-part entry point for loading. It goes through GetBO, so the id must be numeric text.
    ''' </summary>
    Public Function getBO1(id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Returns the standard reference commands followed by "Seperator" and "AmendDetails", in that
    ''' order.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim l As List(Of String) = Action.StandardReferenceCommands.ToList
        l.Add("Seperator") : l.Add("AmendDetails")
        Return l.ToArray
    End Function
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        ' The type's ToString gives the namespace-qualified class name.
        Return GetType(EAH).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(EAH).ToString.Leaf
    End Function

    ''' <summary>
    ''' The query list comes from EAHInfoList, the same list whose cache Save and the portal hook
    ''' invalidate.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return EAHInfoList.GetEAHInfoList()
    End Function

#End Region

#Region "IDocLinks"
    ''' <summary>
    ''' Builds three report tables named EAH, EAD and EMP: the header row, its detail rows, and the
    ''' employee row matching DTB and EmplCode.
    ''' </summary>
    Public Function GetMyReportDataset() As List(Of DataTable)

        Dim myTables As New List(Of DataTable)
        Dim tbl As DataTable
        Dim srcCommand As String = String.Empty

        srcCommand = <Script>SELECT * FROM velvatix_HR_APPRHDR<%= _DTB %> WHERE APPRAISAL_NO=<%= _appraisalNo %></Script>.Value.Trim
        tbl = SecureSQLCommander.Extract(srcCommand, GetType(EAH).ToString)
        tbl.TableName = "EAH"
        myTables.Add(tbl)

        srcCommand = <Script>SELECT * FROM velvatix_HR_APPRDET<%= _DTB %> WHERE APPRAISAL_NO=<%= _appraisalNo %></Script>.Value.Trim
        tbl = SecureSQLCommander.Extract(srcCommand, GetType(EAD).ToString)
        tbl.TableName = "EAD"
        myTables.Add(tbl)

        ' Single quotes in the employee code are doubled so the value stays inside the SQL string
        ' literal.
        srcCommand = <Script>SELECT * FROM velvatix_HR_EMPL WHERE DTB='<%=_DTB %>' AND EMPL_CODE='<%= _emplCode.Replace("'", "''") %>'</Script>.Value.Trim
        tbl = SecureSQLCommander.Extract(srcCommand, GetType(EMP).ToString)
        tbl.TableName = "EMP"
        myTables.Add(tbl)

        Return myTables
    End Function

    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' The reference is the transaction type, a "#", and the employee code.
        Return String.Format("{0}#{1}", Me.Get_TransType, Me._emplCode)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return GetType(EAH).ToString.Leaf
    End Function

#End Region

#Region " Support for EADs "
    Private _lines As List(Of EAD)

    ''' <summary>
    ''' The list is created on first access, so callers always receive a list, empty if no lines
    ''' were added.
    ''' </summary>
    Public ReadOnly Property Lines() As List(Of EAD)
        Get
            If _lines Is Nothing Then _lines = New List(Of EAD)
            Return _lines
        End Get
    End Property

#End Region

End Class


Partial Public Class EAH

#Region "Populating from Sample"
    ''' <summary>
    ''' Loads the stored detail lines for this key and returns XML shaped as &lt;EAH
    ''' AppraisalType=...&gt; holding one &lt;line Code Descriptn Descriptn1/&gt; per line.
    ''' BuildTopicsFromSample reads this shape back.
    ''' </summary>
    Public Function GetSample() As XElement
        Dim allstations = (From allLine In EADInfoList.GetEADInfoListByAppraisalNo(AppraisalNo) Select allLine).ToList
        Dim workStations = (From line In allstations Select line)

        Dim mySample = <EAH AppraisalType=<%= AppraisalType %>>
                           <%= From f In workStations Select <line Code=<%= f.Code %> Descriptn=<%= f.Descriptn %> Descriptn1=<%= f.Descriptn1 %>/> %>
                       </EAH>
        Return mySample
    End Function

    ''' <summary>
    ''' Turns every descendant element at any depth into a new EAD carrying this key and the
    ''' element's Code, Descriptn and Descriptn1, with missing attributes becoming empty. Line
    ''' numbers are the negated positions, so three elements give 0, -1 and -2. A Nothing sample
    ''' gives an empty list.
    ''' </summary>
    Public Function BuildTopicsFromSample(sample As XElement) As List(Of EAD)
        Dim mySampleLines As New List(Of EAD)
        If Not sample Is Nothing Then
            Dim qDescendants = From element In sample.Descendants Select element
            Dim entries = qDescendants.ToList
            Dim child As XElement
            For Each child In entries
                Dim aLine As EAD = EAD.NewEAD(-1 * entries.IndexOf(child))
                With aLine
                    .AppraisalNo = AppraisalNo
                    .Code = StrUtilities.DNz(child.@Code, String.Empty)
                    .Descriptn = StrUtilities.DNz(child.@Descriptn, String.Empty)
                    .Descriptn1 = StrUtilities.DNz(child.@Descriptn1, String.Empty)
                End With
                mySampleLines.Add(aLine)
            Next
        End If
        Return mySampleLines
    End Function

#End Region

    ''' <summary>
    ''' The check is an exact, case-sensitive match on "DONE", using the status this object loaded.
    ''' </summary>
    Public Sub CheckStatusBeforeEditing()
        If _apprStatus = "DONE" Then ExceptionThower.BusinessRuleStop("Appraisal has been closed. You can not edit/delete it anymore")
    End Sub
    ''' <summary>
    ''' The status is set only while the object is locked through LOCK. The UPDATE goes straight to
    ''' the table without Save, so this object's _apprStatus keeps its old value. The lock is
    ''' released in Finally even if the UPDATE fails.
    ''' </summary>
    Public Sub MarkedAsDone()
        If _apprStatus = "DONE" Then
            ExceptionThower.BusinessRuleStop("Appraisal has been completed")
            Exit Sub
        End If
        ' Start Locking
        Dim BoLock As String = String.Empty
        Dim isGranted As Boolean = LOCK.LockObject(Me, BoLock)
        If isGranted Then
            Dim SQLRectifying As String = <Script>UPDATE velvatix_HR_APPRHDR<%= _DTB %> 
SET APPR_STATUS='DONE' WHERE APPRAISAL_NO=<%= _appraisalNo %></Script>.Value.Trim
            Try
                SQLCommander.RunInsertUpdate(SQLRectifying)
            Finally
                LOCK.UnLock(Me)
            End Try
        Else
            ' When the lock is refused, BoLock holds the lock holder's details, which fill {0} in
            ' this message.
            Dim msg As String = "Entry is locked for editing by {0}. Please wait until he/she finish"
            ExceptionThower.BusinessRuleStop(msg, BoLock)
        End If
    End Sub
    ''' <summary>
    ''' Works without a lock. The WHERE clause changes only a row that is currently DONE, so any
    ''' other status is left as it is.
    ''' </summary>
    Public Sub MarkedAsUnDone()
        Dim SQLRectifying As String = <Script>UPDATE velvatix_HR_APPRHDR<%= _DTB %> 
SET APPR_STATUS='' WHERE APPRAISAL_NO=<%= _appraisalNo %> AND APPR_STATUS='DONE'</Script>.Value.Trim
        SQLCommander.RunInsertUpdate(SQLRectifying)
    End Sub

End Class


#Region " Importing "
Partial Public Class EAH
    ''' <summary>
    ''' Each of the "H" and "D" tables is read from the named range when the workbook has one,
    ''' otherwise from mapping ranges. Only the header table is checked here, and it must exist and
    ''' have at least one column.
    ''' </summary>
    Public Shared Function ImportFromExcelFile(FileName As String) As EAHList
        Dim xl As New ExcelReader(FileName)
        Dim MainTable As DataTable
        If xl.HasNameRange("H") Then
            MainTable = xl.ReadExcelRange("H")
        Else
            MainTable = xl.ReadMappingRanges("H")
        End If
        Dim sTable As DataTable
        If xl.HasNameRange("D") Then
            sTable = xl.ReadExcelRange("D")
        Else
            sTable = xl.ReadMappingRanges("D")
        End If

        Dim ic As Integer = 0
        If MainTable Is Nothing OrElse MainTable.Columns.Count = 0 Then
            ic = 1 'set this flag on when the header table is missing or empty
        End If
        If ic <> 0 Then ExceptionThower.BusinessRuleStop("Importing from an excel file to Appraisal table requires that: header table mapped as H range, detail table mapped as D range. Both H and D table must have a joint column named: {0}", _joinCol)
        Return EAH.ImportFromDataTable(MainTable, sTable)
    End Function

    ''' <summary>
    ''' After CheckJoin, Build_EAHs creates one header object per join-column value. Each object
    ''' then takes its detail rows by that key, and every object is filled before any is added to
    ''' the returned list.
    ''' </summary>
    Public Shared Function ImportFromDataTable(header As DataTable, detail As DataTable) As EAHList
        TextLogger.Debug("Importing to Appraisal Header table:")
        TextLogger.Debug(header)
        TextLogger.Debug("Importing to Appraisal Detail table:")
        TextLogger.Debug(detail)
        CheckJoin(header, detail)
        Dim coll As New EAHList
        Dim mainObj As Dictionary(Of String, EAH) = header.Build_EAHs(_joinCol)
        Dim kvp As KeyValuePair(Of String, EAH)
        For Each kvp In mainObj
            kvp.Value.ImportDetailTable(detail, kvp.Key)
        Next

        For Each kvp In mainObj
            coll.Add(kvp.Value)
        Next
        TextLogger.Debug("Creating {0} Advance", coll.Count)
        Return coll
    End Function

End Class

#End Region

End Namespace
