' Holds one detail line of an appraisal as a CSLA editable business object backed by a
' velvatix_HR_APPRDET table, whose name is suffixed with _DTB in the instance SQL or with
' velvatixContext.CurrentBECode in the shared and status SQL. Factory methods wrap a line number
' in a Criteria and hand it to the CSLA data portal, which calls the DataPortal_ methods here to
' read, insert, update or delete the row. Insert and Update both run the same InsertUpdate stored
' procedure, filled by AddInsertParameters. A line whose UPDATED_BY matches DONE counts as closed:
' MarkedAsDone sets that marker under a lock, MarkedAsUnDone clears it, and isLocked reports it.
' Save and server-side portal calls both invalidate the EADInfoList cache.
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace HR
<Serializable()> _
  Public Class EAD
    Inherits BusinessBase(Of EAD)
    Implements IGenPartObject, IComparable
    Implements IDocLink
    Implements ILockable

#Region " Business Methods "

    ''' <summary>
    ''' Appended to the table and stored procedure names in every instance-level SQL statement
    ''' below, so the row is read and written in the table that this suffix selects.
    ''' </summary>
    Private _DTB As String
    ''' <summary>
    ''' Key of the row; DataPortal_Insert overwrites it with the next free number, so any value set
    ''' before an insert only matters for updates and deletes.
    ''' </summary>
    Private _lineNo As Integer
    Private _appraisalNo As Integer
    Private _code As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _descriptn1 As String = String.Empty
    Private _notes As String = String.Empty
    Private _rating As SmartFloat
    Private _supervisorRating As SmartFloat
    Private _actionBy As String = String.Empty
    Private _updatedBy As String = String.Empty
    ''' <summary>
    ''' Filled from the UPDATED integer column on fetch; on save the column is written from Today
    ''' rather than from this field.
    ''' </summary>
    Private _updated As SmartDate
    ''' <summary>
    ''' The five AprResult/AprComment/AprDate triples form numbered slots that are fetched, exposed
    ''' and saved one-to-one with the APR_*1 to APR_*5 columns.
    ''' </summary>
    Private _aprResult1 As String = String.Empty
    Private _aprComment1 As String = String.Empty
    Private _aprDate1 As SmartDate
    Private _aprResult2 As String = String.Empty
    Private _aprComment2 As String = String.Empty
    Private _aprDate2 As SmartDate
    Private _aprResult3 As String = String.Empty
    Private _aprComment3 As String = String.Empty
    Private _aprDate3 As SmartDate
    Private _aprResult4 As String = String.Empty
    Private _aprComment4 As String = String.Empty
    Private _aprDate4 As SmartDate
    Private _aprResult5 As String = String.Empty
    Private _aprComment5 As String = String.Empty
    Private _aprDate5 As SmartDate

    ''' <summary>
    ''' The two True arguments mark LineNo as both the primary key and the identity column for
    ''' data-bound designers.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)> _
    Public ReadOnly Property LineNo() As Integer
      Get
        Return _lineNo
      End Get
    End Property
    ''' <summary>
    ''' Each setter checks write permission, compares with the stored value and only calls
    ''' PropertyHasChanged on a real change, so unchanged assignments leave IsDirty and the rules
    ''' untouched.
    ''' </summary>
    Public Property AppraisalNo() As Integer
      Get
        Return _appraisalNo
      End Get
      Set(ByVal value As Integer)
        CanWriteProperty("AppraisalNo", True)
        If Not _appraisalNo.Equals(value) Then
          _appraisalNo = value
          PropertyHasChanged("AppraisalNo")

        End If
      End Set
    End Property
    Public Property Code() As String
      Get
        Return _code
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Code", True)
        ' Nothing is turned into an empty string, so the field never holds Nothing and the Equals
        ' call on it cannot fail.
        If value Is Nothing Then value = String.Empty
        If Not _code.Equals(value) Then
          _code = value
          PropertyHasChanged("Code")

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
    Public Property Descriptn1() As String
      Get
        Return _descriptn1
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Descriptn1", True)
        If value Is Nothing Then value = String.Empty
        If Not _descriptn1.Equals(value) Then
          _descriptn1 = value
          PropertyHasChanged("Descriptn1")

        End If
      End Set
    End Property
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
    ''' <summary>
    ''' Stored in a SmartFloat and exposed through its Text, so callers read and write the rating as
    ''' a string.
    ''' </summary>
    Public Property Rating() As String
      Get
        Return _rating.Text
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Rating", True)
        If value Is Nothing Then value = String.Empty
        If Not _rating.Equals(value) Then
          _rating.Text = value
          PropertyHasChanged("Rating")

        End If
      End Set
    End Property
    Public Property SupervisorRating() As String
      Get
        Return _supervisorRating.Text
      End Get
      Set(ByVal value As String)
        CanWriteProperty("SupervisorRating", True)
        If value Is Nothing Then value = String.Empty
        If Not _supervisorRating.Equals(value) Then
          _supervisorRating.Text = value
          PropertyHasChanged("SupervisorRating")

        End If
      End Set
    End Property
    Public Property ActionBy() As String
      Get
        Return _actionBy
      End Get
      Set(ByVal value As String)
        CanWriteProperty("ActionBy", True)
        If value Is Nothing Then value = String.Empty
        If Not _actionBy.Equals(value) Then
          _actionBy = value
          PropertyHasChanged("ActionBy")

        End If
      End Set
    End Property
    Public ReadOnly Property UpdatedBy() As String
      Get
        Return _updatedBy
      End Get
    End Property
    Public ReadOnly Property Updated() As String
      Get
        Return _updated.Text
      End Get
    End Property
    Public Property AprResult1() As String
      Get
        Return _aprResult1
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprResult1", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprResult1.Equals(value) Then
          _aprResult1 = value
          PropertyHasChanged("AprResult1")

        End If
      End Set
    End Property
    Public Property AprComment1() As String
      Get
        Return _aprComment1
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprComment1", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprComment1.Equals(value) Then
          _aprComment1 = value
          PropertyHasChanged("AprComment1")

        End If
      End Set
    End Property
    ''' <summary>
    ''' Unlike the other setters, the date setters go straight to the change check without calling
    ''' CanWriteProperty.
    ''' </summary>
    Public Property AprDate1() As String
      Get
        Return _aprDate1.Text
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        If Not _aprDate1.Equals(value) Then
          _aprDate1.Text = value
          PropertyHasChanged("AprDate1")

        End If
      End Set
    End Property
    Public Property AprResult2() As String
      Get
        Return _aprResult2
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprResult2", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprResult2.Equals(value) Then
          _aprResult2 = value
          PropertyHasChanged("AprResult2")

        End If
      End Set
    End Property
    Public Property AprComment2() As String
      Get
        Return _aprComment2
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprComment2", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprComment2.Equals(value) Then
          _aprComment2 = value
          PropertyHasChanged("AprComment2")

        End If
      End Set
    End Property
    Public Property AprDate2() As String
      Get
        Return _aprDate2.Text
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        If Not _aprDate2.Equals(value) Then
          _aprDate2.Text = value
          PropertyHasChanged("AprDate2")

        End If
      End Set
    End Property
    Public Property AprResult3() As String
      Get
        Return _aprResult3
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprResult3", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprResult3.Equals(value) Then
          _aprResult3 = value
          PropertyHasChanged("AprResult3")

        End If
      End Set
    End Property
    Public Property AprComment3() As String
      Get
        Return _aprComment3
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprComment3", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprComment3.Equals(value) Then
          _aprComment3 = value
          PropertyHasChanged("AprComment3")

        End If
      End Set
    End Property
    Public Property AprDate3() As String
      Get
        Return _aprDate3.Text
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        If Not _aprDate3.Equals(value) Then
          _aprDate3.Text = value
          PropertyHasChanged("AprDate3")

        End If
      End Set
    End Property
    Public Property AprResult4() As String
      Get
        Return _aprResult4
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprResult4", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprResult4.Equals(value) Then
          _aprResult4 = value
          PropertyHasChanged("AprResult4")

        End If
      End Set
    End Property
    Public Property AprComment4() As String
      Get
        Return _aprComment4
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprComment4", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprComment4.Equals(value) Then
          _aprComment4 = value
          PropertyHasChanged("AprComment4")

        End If
      End Set
    End Property
    Public Property AprDate4() As String
      Get
        Return _aprDate4.Text
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        If Not _aprDate4.Equals(value) Then
          _aprDate4.Text = value
          PropertyHasChanged("AprDate4")

        End If
      End Set
    End Property
    Public Property AprResult5() As String
      Get
        Return _aprResult5
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprResult5", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprResult5.Equals(value) Then
          _aprResult5 = value
          PropertyHasChanged("AprResult5")

        End If
      End Set
    End Property
    Public Property AprComment5() As String
      Get
        Return _aprComment5
      End Get
      Set(ByVal value As String)
        CanWriteProperty("AprComment5", True)
        If value Is Nothing Then value = String.Empty
        If Not _aprComment5.Equals(value) Then
          _aprComment5 = value
          PropertyHasChanged("AprComment5")

        End If
      End Set
    End Property
    Public Property AprDate5() As String
      Get
        Return _aprDate5.Text
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        If Not _aprDate5.Equals(value) Then
          _aprDate5.Text = value
          PropertyHasChanged("AprDate5")

        End If
      End Set
    End Property

    Protected Overloads Overrides Function GetIdValue() As Object
      Return String.Format("{0:00000000}", _lineNo)
    End Function

#Region " IComparable Members "
    Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
      Dim checkedObject As String = IDObject.ToString
      Dim checkObject As Integer = checkedObject.Trim.ToInteger
      If _lineNo < checkObject Then
        Return -1
      ElseIf _lineNo > checkObject Then
        Return 1
      Else
        Return 0
      End If
    End Function
#End Region

#End Region
    ''' <summary>
    ''' Priority 1 means this runs after the priority 0 required-field checks that AddBusinessRules
    ''' adds.
    ''' </summary>
    Private Sub AddSharedCommonRules()
      ValidationRules.AddRule(AddressOf EAHInfoList.ContainsCode, "AppraisalNo", 1)
    End Sub
    ''' <summary>
    ''' Rules are created from the ClassSchema field list rather than per property. Each required
    ''' field gets a StringRequired rule at priority 0, and each field with a pattern gets a
    ''' RegExMatch rule at priority 1. Each field that CATMAPInfoList.ContainsCode finds also gets
    ''' LKUInfoList.ContainsLiveCode at priority 2.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      AddSharedCommonRules()
      For Each pField As ClassField In ClassSchema(Of EAD)._fieldList
        If pField.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, pField.FieldName, 0)
        If Not String.IsNullOrEmpty(pField.RegexPattern) Then _
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(pField.FieldName, pField.RegexPattern), 1)
        Dim _CATFInfo As CATMAPInfo = Nothing
        If CATMAPInfoList.ContainsCode(pField.FieldName, _CATFInfo) Then
          ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, pField.FieldName, 2)
        End If
      Next

      ' Called last so the base class rules are added after the schema-driven ones.
      MyBase.AddBusinessRules()
    End Sub


#Region " Data Access Factory Methods "

    Public Shared Function BlankEAD() As EAD
      Return New EAD
    End Function
    Public Shared Function NewEAD(ByVal pLineNo As String) As EAD
      Dim iLineNo As Integer
      If pLineNo.ToInteger < 0 Then iLineNo = pLineNo.ToInteger
      Return Csla.DataPortal.Create(Of EAD)(New Criteria(iLineNo))
    End Function
    Public Shared Function NewBO(ByVal ID As String) As EAD
      ' ID.Trim is converted implicitly to Integer and then back to String for NewEAD, so a
      ' non-numeric ID throws here rather than falling through to 0.
      Dim iLineNo As Integer = ID.Trim
      Return NewEAD(iLineNo)
    End Function
    Public Shared Function GetEAD(ByVal pLineNo As String) As EAD
      Return Csla.DataPortal.Fetch(Of EAD)(New Criteria(pLineNo.ToInteger))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As EAD
      Dim iLineNo As Integer = ID.Trim
      Return GetEAD(iLineNo)
    End Function
    Public Shared Sub DeleteEAD(ByVal pLineNo As String)
      DataPortal.Delete(New Criteria(pLineNo.ToInteger))
    End Sub
    ''' <summary>
    ''' Refuses to save an unchanged or invalid object, each with a localised message. It then
    ''' commits any pending edit level and clears the list cache before the portal call, so a later
    ''' list read reloads from the table.
    ''' </summary>
    Public Overrides Function Save() As EAD
      If Not Me.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
      If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("EAD")))
      Me.ApplyEdit()
      EADInfoList.InvalidateCache()
      Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Writes the field directly without PropertyHasChanged, so the object is not marked dirty and
    ''' the AppraisalNo rule is not rerun. The string argument is converted implicitly to Integer.
    ''' </summary>
    Friend Sub UpdateChildAppraisalNoBeforeImporting(ByVal pEAHNo As String)
      _appraisalNo = pEAHNo
    End Sub
    ''' <summary>
    ''' Makes a copy, gives it the new line number and empties UPDATED_BY so the copy is not treated
    ''' as DONE. MarkNew makes the next Save go through DataPortal_Insert, which replaces the line
    ''' number with GetNextID.
    ''' </summary>
    Public Function CloneEAD(ByVal ID As String) As EAD
      Dim _EAD As EAD = Clone()
      Dim _lineNo As Integer = ID.Trim
      _EAD._lineNo = _lineNo
      _EAD._updatedBy = String.Empty
      _EAD.MarkNew()
      _EAD.ApplyEdit()
      Return _EAD
    End Function

    <Serializable()> _
    Private Class Criteria
      Public _lineNo As Integer
      Public Sub New(ByVal pLineNo As Integer)
        Me._lineNo = pLineNo
      End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client, so a new object gets its line number and initial rule
    ''' check without a trip to the server.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
      _lineNo = criteria._lineNo
      ' Runs all rules at once so broken required fields are reported before the user edits
      ' anything.
      ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
      Using cm_Man As ConnectionManager = ConnectionManager.GetManager
        Using cm As SqlClient.SqlCommand = cm_Man.Connection.CreateSQLCommand()
          cm.CommandText = _
          <SqlText>SELECT * FROM velvatix_HR_APPRDET<%= _DTB %>
                       WHERE LINE_NO=<%= criteria._lineNo %>
          </SqlText>.Value.Trim
          Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
            ' Only the first row is read; LINE_NO is expected to be unique.
            If dr.Read Then
              Me.FetchObject(dr)
            End If
          End Using
        End Using
      End Using
    End Sub
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
      _lineNo = dr.GetInt32("LINE_NO")
      _appraisalNo = dr.GetInt32("APPRAISAL_NO")
      ' The main text columns lose only trailing spaces while the APR_* columns are trimmed on
      ' both sides.
      _code = dr.GetString("CODE").TrimEnd
      _descriptn = dr.GetString("DESCRIPTN").TrimEnd
      _descriptn1 = dr.GetString("DESCRIPTN1").TrimEnd
      _notes = dr.GetString("NOTES").TrimEnd
      _rating.Text = dr.GetDecimal("RATING")
      _supervisorRating.Text = dr.GetDecimal("SUPERVISOR_RATING")
      _actionBy = dr.GetString("ACTION_BY").TrimEnd
      _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
      ' The integer column is converted to text and given to the SmartDate, so the date format is
      ' whatever SmartDate accepts from that text.
      _updated.Text = dr.GetInt32("UPDATED")
      _aprResult1 = dr.GetString("APR_RESULT1").Trim
      _aprComment1 = dr.GetString("APR_COMMENT1").Trim
      _aprDate1.Text = dr.GetInt32("APR_DATE1")
      _aprResult2 = dr.GetString("APR_RESULT2").Trim
      _aprComment2 = dr.GetString("APR_COMMENT2").Trim
      _aprDate2.Text = dr.GetInt32("APR_DATE2")
      _aprResult3 = dr.GetString("APR_RESULT3").Trim
      _aprComment3 = dr.GetString("APR_COMMENT3").Trim
      _aprDate3.Text = dr.GetInt32("APR_DATE3")
      _aprResult4 = dr.GetString("APR_RESULT4").Trim
      _aprComment4 = dr.GetString("APR_COMMENT4").Trim
      _aprDate4.Text = dr.GetInt32("APR_DATE4")
      _aprResult5 = dr.GetString("APR_RESULT5").Trim
      _aprComment5 = dr.GetString("APR_COMMENT5").Trim
      _aprDate5.Text = dr.GetInt32("APR_DATE5")
    End Sub
    Protected Overrides Sub DataPortal_Insert()
      Using cm_Man As ConnectionManager = ConnectionManager.GetManager
        _lineNo = GetNextID(cm_Man.Connection)
        Using cm As SqlClient.SqlCommand = cm_Man.Connection.CreateSQLCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = _
          <Script>velvatix_EAD1<%= _DTB %>_InsertUpdate
          </Script>.Value.Trim
          AddInsertParameters(cm)
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Adds one to the highest LINE_NO, read through DNz with 0 as its second argument, so a table
    ''' whose maximum is 41 gives the new row 42.
    ''' </summary>
    Private Function GetNextID(ByVal cn As SqlClient.SqlConnection) As Integer
      Using cmGetNextID As SqlClient.SqlCommand = cn.CreateSQLCommand
        cmGetNextID.CommandText = _
                         <Script>SELECT MAX(LINE_NO) FROM velvatix_HR_APPRDET<%= _DTB %>
                         </Script>.Value.Trim
        Return DNz(cmGetNextID.ExecuteScalar, 0).ToInteger + 1
      End Using
    End Function
    ''' <summary>
    ''' Shared by insert and update; text is trimmed before sending, and SmartFloat and SmartDate
    ''' values go through DBValue.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
      cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
      cm.Parameters.AddWithValue("@APPRAISAL_NO", _appraisalNo)
      cm.Parameters.AddWithValue("@CODE", _code.Trim)
      cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
      cm.Parameters.AddWithValue("@DESCRIPTN1", _descriptn1.Trim)
      cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
      cm.Parameters.AddWithValue("@RATING", _rating.DBValue)
      cm.Parameters.AddWithValue("@SUPERVISOR_RATING", _supervisorRating.DBValue)
      cm.Parameters.AddWithValue("@ACTION_BY", _actionBy.Trim)
      cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)
      ' UPDATED is always stamped with today's date through ToSunDate on every save, independent
      ' of the _updated field.
      cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
      cm.Parameters.AddWithValue("@APR_RESULT1", _aprResult1.Trim)
      cm.Parameters.AddWithValue("@APR_COMMENT1", _aprComment1.Trim)
      cm.Parameters.AddWithValue("@APR_DATE1", _aprDate1.DBValue)
      cm.Parameters.AddWithValue("@APR_RESULT2", _aprResult2.Trim)
      cm.Parameters.AddWithValue("@APR_COMMENT2", _aprComment2.Trim)
      cm.Parameters.AddWithValue("@APR_DATE2", _aprDate2.DBValue)
      cm.Parameters.AddWithValue("@APR_RESULT3", _aprResult3.Trim)
      cm.Parameters.AddWithValue("@APR_COMMENT3", _aprComment3.Trim)
      cm.Parameters.AddWithValue("@APR_DATE3", _aprDate3.DBValue)
      cm.Parameters.AddWithValue("@APR_RESULT4", _aprResult4.Trim)
      cm.Parameters.AddWithValue("@APR_COMMENT4", _aprComment4.Trim)
      cm.Parameters.AddWithValue("@APR_DATE4", _aprDate4.DBValue)
      cm.Parameters.AddWithValue("@APR_RESULT5", _aprResult5.Trim)
      cm.Parameters.AddWithValue("@APR_COMMENT5", _aprComment5.Trim)
      cm.Parameters.AddWithValue("@APR_DATE5", _aprDate5.DBValue)
    End Sub
    ''' <summary>
    ''' Runs the same InsertUpdate procedure as DataPortal_Insert but keeps the existing _lineNo, so
    ''' the procedure sees the current key.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
      Using cm_Man As ConnectionManager = ConnectionManager.GetManager
        Using cm As SqlClient.SqlCommand = cm_Man.Connection.CreateSQLCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = _
          <Script>velvatix_EAD1<%= _DTB %>_InsertUpdate
          </Script>.Value.Trim
          AddInsertParameters(cm)
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Reuses the criteria-based delete with this object's own line number, so deleting through
    ''' Save and through DeleteEAD run the same SQL.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
      DataPortal_Delete(New Criteria(_lineNo))
    End Sub
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
      Using cm_Man As ConnectionManager = ConnectionManager.GetManager
        Using cm As SqlClient.SqlCommand = cm_Man.Connection.CreateSQLCommand()
          cm.CommandText = _
          <SqlText>DELETE velvatix_HR_APPRDET<%= _DTB %>
                       WHERE LINE_NO=<%= criteria._lineNo %>
          </SqlText>.Value.Trim
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Only invalidates when running on the server, because Save has already cleared the cache on
    ''' the client side.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
      If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
        EADInfoList.InvalidateCache()
      End If
    End Sub

    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
      Return KeyDuplicated(pLineNo.ToInteger)
    End Function
    ''' <summary>
    ''' The table suffix comes from velvatixContext.CurrentBECode rather than _DTB, and any count
    ''' above zero counts as a duplicate.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
      Dim scm As String = _
              <SqlText>SELECT COUNT(LINE_NO) FROM velvatix_HR_APPRDET<%= velvatixContext.CurrentBECode %>
                       WHERE LINE_NO=<%= pLineNo %>
              </SqlText>.Value.Trim
      Return SQLCommander.GetScalarInteger(scm, "") > 0
    End Function

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
      Return CloneEAD(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
      Return GetBO(id)
    End Function

    ''' <summary>
    ''' Starts from the standard reference commands and appends a separator entry and a Lock
    ''' command, in that order.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
      Dim itemCommands As List(Of String) = Action.StandardReferenceCommands.ToList
      itemCommands.Add("Seperator")
      itemCommands.Add("Lock")
      Return itemCommands.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
      Return GetType(EAD).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
      ' Returns the Leaf of the full type name that myFullName returns.
      Return GetType(EAD).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
      Return EADInfoList.GetEADInfoList
    End Function


    ''' <summary>
    ''' Looks up the header by the stored appraisal number, so the result depends on AppraisalNo
    ''' having been set or fetched.
    ''' </summary>
    Public Function GetHeaderInfo() As EAHInfo
      Return EAHInfoList.GetEAHInfo(_appraisalNo)
    End Function
    ''' <summary>
    ''' Builds "&lt;trans type&gt;#&lt;employee code&gt;", using the header's EmplCode, so an
    ''' employee E100 gives a reference ending in "#E100"; it needs GetHeaderInfo to find a header.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
      Return String.Format("{0}#{1}", Get_TransType(), GetHeaderInfo.EmplCode)
    End Function

    ''' <summary>
    ''' Reports the EAH type name rather than EAD, so document links from this line are filed under
    ''' the header's transaction type.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
      Return GetType(EAH).ToString.Leaf
    End Function
    ''' <summary>
    ''' Call before an edit or delete; a line whose UPDATED_BY matches DONE stops with a
    ''' business-rule error.
    ''' </summary>
    Public Sub CheckStatusBeforeEditing()
      If _updatedBy.MatchesRegExp("DONE", True) Then ExceptionThower.BusinessRuleStop("Appraisal has been closed. You can not edit/delete it anymore")
    End Sub
    ''' <summary>
    ''' Refuses when already DONE; otherwise it takes an object lock, writes DONE and the current
    ''' date straight to the row, and mirrors DONE into _updatedBy. The Finally releases the lock
    ''' even if the update fails, and a refused lock reports who holds it.
    ''' </summary>
    Public Sub MarkedAsDone()
      If _updatedBy.MatchesRegExp("DONE", True) Then
        ExceptionThower.BusinessRuleStop("Appraisal has been completed")
      Else
        Dim _lockedBy As String = String.Empty
        If LOCK.LockObject(Me, _lockedBy) Then
          Try
          Dim pSCM As String = _
                  <Script>UPDATE velvatix_HR_APPRDET<%= velvatixContext.CurrentBECode %>
                          SET UPDATED_BY='DONE', UPDATED=<%= Now.ToSunDate %>
                          WHERE LINE_NO=<%= _lineNo %></Script>.Value.Trim
          SQLCommander.RunInsertUpdate(pSCM, "", 0)
          _updatedBy = "DONE"
          Finally
          LOCK.UnLock(Me)
          End Try
        Else
          ExceptionThower.BusinessRuleStop("Entry is locked for editing by {0}. Please wait until he/she finish", _lockedBy)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Clears the DONE marker without taking a lock or checking the current state, setting the
    ''' field before the SQL runs, so the object shows undone even if the update then fails.
    ''' </summary>
    Public Sub MarkedAsUnDone()
      Dim pSCM As String = _
              <Script>UPDATE velvatix_HR_APPRDET<%= velvatixContext.CurrentBECode %>
                       SET UPDATED_BY='', UPDATED=<%= Now.ToSunDate %>
                       WHERE LINE_NO=<%= _lineNo %></Script>.Value.Trim
      _updatedBy = ""
      SQLCommander.RunInsertUpdate(pSCM, "", 0)
    End Sub
#Region " Lock & UnLock "
    ''' <summary>
    ''' Locking is tied to the DONE marker rather than to a separate lock record, so a closed
    ''' appraisal line always reports as locked.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
      Return _updatedBy.MatchesRegExp("DONE", True)
    End Function

    ''' <summary>
    ''' The remaining ILockable members return fixed values: no lock holder name, never locked in
    ''' the family, LockMe False and LockMyFamily True.
    ''' </summary>
    Public Function isLockedBy() As String Implements ILockable.isLockedBy
      Return String.Empty
    End Function
    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
      Return False
    End Function
    Public Function LockingMessage() As String Implements ILockable.LockingMessage
      Return String.Format("Employee Appraisal has been locked by")
    End Function
    Public Function LockMe() As Boolean Implements ILockable.LockMe
      Return False
    End Function
    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
      Return True
    End Function
#End Region
#End Region

  End Class
End Namespace
