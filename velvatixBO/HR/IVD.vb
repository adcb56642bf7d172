' Defines an editable CSLA business object for rows of the velvatix_HR_ITV_DETAIL table and a
' read-only counterpart that carries the same columns. Rows are keyed by the DTB value taken from
' the current context plus a numeric line number, and every SQL statement in the editable type
' filters on both. Factory methods go through the CSLA DataPortal, which calls the private
' DataPortal_* methods; inserts compute the next line number with MAX(LINE_NO)+1 and then call a
' stored procedure that the update path shares. Saves and server-side portal calls clear the
' IVDInfoList cache, so lists built from the read-only type are reloaded. Option Strict Off is
' relied on throughout, since integer columns are stored in String fields and line numbers are
' added to and compared with strings.
Option Strict Off
Option Explicit On
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.BO.DataAccess
Imports System.Data.SqlClient
Imports velvatix.BO.BusinessRules

Namespace HR
    ''' <summary>
    ''' Editable detail row whose public properties wrap private String fields, with persistence
    ''' running through the Criteria class and the DataPortal_* methods below. It also implements
    ''' IGenPartObject and IDocLink, so generic screens can fetch, clone and list it and link it to
    ''' its ITV header.
    ''' </summary>
    <Serializable()> _
   Public Class IVD
        Inherits BusinessBase(Of IVD)
        Implements IGenPartObject, IComparable, IDocLink

        ''' <summary>
        ''' Orders by line number against any object whose ToString gives a line number. The
        ''' ToInteger result of the argument is stored in a String, and under Option Strict Off the
        ''' relational operators convert it back to a number, so the comparison is numeric: with
        ''' this line at 9 and an argument of "10" the result is -1, where a text comparison would
        ''' have put "9" after "10".
        ''' </summary>
        Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            ' A Nothing argument throws NullReferenceException here, before any comparison.
            Dim id As String = IDObject.ToString
            Dim code As String = id.Trim.ToInteger
            If _lineNo.ToInteger < code Then
                Return -1
            ElseIf _lineNo.ToInteger > code Then
                Return 1
            Else
                Return 0
            End If
        End Function


        ''' <summary>
        ''' Builds rules from the field list in ClassSchema(Of IVD) rather than naming properties
        ''' here, so a field's rules follow its schema entry. For each field, the Required flag adds
        ''' a string-required rule at priority 0, a non-empty RegexPattern adds a pattern rule at
        ''' priority 1, and a field name that CATMAPInfoList.ContainsCode accepts gets a lookup rule
        ''' at priority 2; CSLA checks lower priorities first.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each ff As ClassField In ClassSchema(Of IVD)._fieldList
                'Csla
                If ff.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, ff.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(ff.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(ff.FieldName, ff.RegexPattern), 1)
                End If
                'CATMAP
                If CATMAPInfoList.ContainsCode(ff.FieldName) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, ff.FieldName, 2)
                End If
            Next
            MyBase.AddBusinessRules()
        End Sub

        Private Sub AddSharedCommonRules()
        End Sub

#Region " Properties & Methods "

        'Fields
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Line number kept as text; it is set from the criteria on create, read from an integer
        ''' column on fetch, and reassigned by DataPortal_Insert.
        ''' </summary>
        Private _lineNo As String = String.Empty
        Private _itvNo As String = String.Empty
        Private _roundNo As String = String.Empty
        ''' <summary>
        ''' SmartDate fields are read and written through Text; fetch assigns the integer column to
        ''' Text, and saves send DBValue.
        ''' </summary>
        Private _itvDate As New SmartDate
        Private _descriptn As String = String.Empty
        Private _notes As String = String.Empty
        Private _comments1 As String = String.Empty
        Private _comments2 As String = String.Empty
        Private _comments3 As String = String.Empty
        Private _comments4 As String = String.Empty
        Private _comments5 As String = String.Empty
        Private _result1 As String = String.Empty
        Private _result2 As String = String.Empty
        Private _result3 As String = String.Empty
        Private _result4 As String = String.Empty
        Private _result5 As String = String.Empty
        Private _interviewer As String = String.Empty
        ''' <summary>
        ''' The audit values are only loaded from the database; nothing in this class assigns them
        ''' otherwise.
        ''' </summary>
        Private _updatedBy As String = String.Empty
        Private _updated As New SmartDate
        Private _userData As String = String.Empty


        ''' <summary>
        ''' DataObjectField(True, False) marks LineNo as a primary key that is not an identity
        ''' column for data-bound designers. It is read-only because the line number comes only from
        ''' the criteria or from DataPortal_Insert.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
                Public ReadOnly Property LineNo() As String
            Get
                Return _lineNo
            End Get
        End Property

        ''' <summary>
        ''' Holds the ITV header number as text; GetHeaderInfo passes it to CInt, so it must hold a
        ''' whole number before the IDocLink members are used.
        ''' </summary>
        Public Property ItvNo() As String
            Get
                Return _itvNo
            End Get
            Set(ByVal Value As String)
                ' Every setter follows the same steps: CanWriteProperty(True) checks write access
                ' for the calling property and throws if it is denied, Nothing is stored as an
                ' empty string, and PropertyHasChanged, which marks the object dirty and reruns
                ' that property's rules, fires only when the value differs, so assigning the same
                ' text leaves IsDirty unchanged.
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _itvNo.Equals(Value) Then
                    _itvNo = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property RoundNo() As String
            Get
                Return _roundNo
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _roundNo.Equals(Value) Then
                    _roundNo = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The value is kept in a SmartDate, so an assigned string is parsed as a date through Text
        ''' rather than stored verbatim, and the getter returns SmartDate's formatted text.
        ''' </summary>
        Public Property ItvDate() As String
            Get
                Return _itvDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _itvDate.Equals(Value) Then
                    _itvDate.Text = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _descriptn.Equals(Value) Then
                    _descriptn = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Notes() As String
            Get
                Return _notes
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _notes.Equals(Value) Then
                    _notes = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Comments1() As String
            Get
                Return _comments1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _comments1.Equals(Value) Then
                    _comments1 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Comments2() As String
            Get
                Return _comments2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _comments2.Equals(Value) Then
                    _comments2 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Comments3() As String
            Get
                Return _comments3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _comments3.Equals(Value) Then
                    _comments3 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Comments4() As String
            Get
                Return _comments4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _comments4.Equals(Value) Then
                    _comments4 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Comments5() As String
            Get
                Return _comments5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _comments5.Equals(Value) Then
                    _comments5 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Result1() As String
            Get
                Return _result1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _result1.Equals(Value) Then
                    _result1 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Result2() As String
            Get
                Return _result2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _result2.Equals(Value) Then
                    _result2 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Result3() As String
            Get
                Return _result3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _result3.Equals(Value) Then
                    _result3 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Result4() As String
            Get
                Return _result4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _result4.Equals(Value) Then
                    _result4 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Result5() As String
            Get
                Return _result5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _result5.Equals(Value) Then
                    _result5 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Interviewer() As String
            Get
                Return _interviewer
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _interviewer.Equals(Value) Then
                    _interviewer = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only, because saves always send the current user instead of this value; it keeps
        ''' the value loaded at fetch until the object is fetched again.
        ''' </summary>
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

        Public Property UserData() As String
            Get
                Return _userData
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If (Value Is Nothing) Then Value = String.Empty
                If Not _userData.Equals(Value) Then
                    _userData = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        'identity
        Protected Overrides Function GetIdValue() As Object
            ' CSLA uses this value as the object's identity, so objects are told apart by line
            ' number alone, not by DTB.
            Return _lineNo
        End Function


#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' _DTB is captured from the context whenever an object is built, including the
            ' instances the DataPortal builds for fetch and delete. Every SQL statement in this
            ' class filters on it, so rows under other DTB values are not read, changed or removed
            ' through this object.
            _DTB = velvatixContext.CurrentBECode
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Returns an object without going through the DataPortal, so no criteria are applied and
        ''' no rules are checked; LineNo stays empty.
        ''' </summary>
        Public Shared Function BlankIVD() As IVD
            Return New IVD()
        End Function

        ''' <summary>
        ''' Refuses a line number that already has a row under the current DTB by throwing
        ''' SecurityException with the NOACCESS resource text. Otherwise DataPortal.Create runs
        ''' DataPortal_Create locally, giving a new object whose line number is pLineNo until the
        ''' insert replaces it.
        ''' </summary>
        Public Shared Function NewIVD(ByVal pLineNo As String) As IVD
            If KeyDuplicated(pLineNo) Then
                Throw New System.Security.SecurityException( _
                    String.Format(ResStr("NOACCESS"), ResStr("IVD")))
            Else
                Return DataPortal.Create(Of IVD)(New Criteria(pLineNo))
            End If
        End Function

        ''' <summary>
        ''' Trims the ID before delegating; a Nothing ID throws at Trim, whereas NewIVD passes its
        ''' argument on unchanged.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As IVD
            Dim code As String = ID.Trim
            Return NewIVD(code)
        End Function

        ''' <summary>
        ''' If no row matches, DataPortal_Fetch loads nothing and the returned object keeps its
        ''' empty defaults, including an empty LineNo, instead of throwing.
        ''' </summary>
        Public Shared Function GetIVD(ByVal pLineNo As String) As IVD
            Return DataPortal.Fetch(Of IVD)(New Criteria(pLineNo))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As IVD
            Dim code As String = ID.Trim
            Return GetIVD(code)
        End Function

        ''' <summary>
        ''' Deletes straight from the database by line number without fetching the object first; the
        ''' DTB filter comes from the instance the DataPortal builds for the call.
        ''' </summary>
        Public Shared Sub DeleteIVD(ByVal pLineNo As String)
            DataPortal.Delete(New Criteria(pLineNo))
        End Sub
#End Region

#Region " Save "
        ''' <summary>
        ''' Both checks throw ValidationException instead of returning, so callers must catch it for
        ''' an unchanged or invalid object. ApplyEdit commits any open edit level so that the
        ''' current values are the ones saved. The base Save then routes to DataPortal_Insert for a
        ''' new object or to DataPortal_Update otherwise, and returns the object the portal sends
        ''' back, which callers should use in place of this one.
        ''' </summary>
        Public Overloads Overrides Function Save() As IVD
            If Not IsDirty Then
                Throw New ValidationException(ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("IVD")))
            End If

            ApplyEdit()

            ' Success, time to invalidate stale data.
            IVDInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Copies every field through CSLA cloning, sets the line number to "0" and calls MarkNew,
        ''' so the next Save takes the insert path, where DataPortal_Insert overwrites "0" with
        ''' MAX(LINE_NO)+1. CheckRules refreshes the broken-rules collection so the copy's validity
        ''' reflects the copied data.
        ''' </summary>
        Public Function CloneIVD(ByVal ID As String) As IVD
            Dim dupIVD As IVD = MyBase.Clone
            Dim NewLineNo As String = "0"

            dupIVD._lineNo = NewLineNo
            dupIVD.MarkNew()
            dupIVD.ApplyEdit()

            ' Check the rules and refresh the broken rules collection
            dupIVD.ValidationRules.CheckRules()
            Return dupIVD
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Carries the line number from the shared factory methods to the DataPortal_* methods; it
        ''' is Serializable because the portal may pass it across a process boundary.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _lineNo As String = String.Empty
            Public Sub New(ByVal pLineNo As String)
                _lineNo = pLineNo
            End Sub
        End Class

        ''' <summary>
        ''' RunLocal makes Create run on the calling side with no database trip. It only stores the
        ''' line number and checks rules, so a new object starts with its broken rules already
        ''' listed, such as empty required fields.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _lineNo = criteria._lineNo

            ValidationRules.CheckRules()
        End Sub

#Region " Shared Fetch methods "


        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ConnectionManager.GetManager()
                Using cm = ctx.Connection.CreateSQLCommand
                    ' SELECT * returns every column, and FetchObject picks its columns by name, so
                    ' column order doesn't matter.
                    cm.CommandText = <SqlText>SELECT * FROM velvatix_HR_ITV_DETAIL WHERE DTB=@DTB AND LINE_NO = @LINE_NO</SqlText>.Value.Trim
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    cm.Parameters.AddWithValue("@LINE_NO", criteria._lineNo)
                    Using dr As New SafeDataReader(cm.ExecuteReader())
                        ' Only the first returned row is loaded; any further rows are ignored.
                        If dr.Read Then
                            FetchObject(dr)
                        End If
                    End Using
                End Using
            End Using
        End Sub


#End Region

#Region " Update / Delete methods "

        ''' <summary>
        ''' Integer columns are read with GetInt32 and stored in String fields through Option Strict
        ''' Off conversion, so a LINE_NO of 42 becomes "42", while text columns are TrimEnd'ed to
        ''' drop trailing padding. SafeDataReader returns empty strings and zero for NULL columns
        ''' instead of throwing.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            _lineNo = dr.GetInt32("LINE_NO")
            _itvNo = dr.GetInt32("ITV_NO")
            _roundNo = dr.GetString("ROUND_NO").TrimEnd
            _itvDate.Text = dr.GetInt32("ITV_DATE")
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _notes = dr.GetString("NOTES").TrimEnd
            _comments1 = dr.GetString("COMMENTS1").TrimEnd
            _comments2 = dr.GetString("COMMENTS2").TrimEnd
            _comments3 = dr.GetString("COMMENTS3").TrimEnd
            _comments4 = dr.GetString("COMMENTS4").TrimEnd
            _comments5 = dr.GetString("COMMENTS5").TrimEnd
            _result1 = dr.GetString("RESULT1").TrimEnd
            _result2 = dr.GetString("RESULT2").TrimEnd
            _result3 = dr.GetString("RESULT3").TrimEnd
            _result4 = dr.GetString("RESULT4").TrimEnd
            _result5 = dr.GetString("RESULT5").TrimEnd
            _interviewer = dr.GetString("INTERVIEWER").TrimEnd
            _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
            _updated.Text = dr.GetInt32("UPDATED")
            _userData = dr.GetString("USER_DATA").TrimEnd
        End Sub

        ''' <summary>
        ''' Computes the new line number inside the same ConnectionManager scope as the write, then
        ''' sends the full row through the stored procedure that updates also use.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Dim LatestNo As String
            Using ctx = ConnectionManager.GetManager()
                Using cm = ctx.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = <SqlText>SELECT MAX(LINE_NO) FROM velvatix_HR_ITV_DETAIL WHERE DTB=@DTB</SqlText>.Value.Trim
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    ' LatestNo holds the current maximum as text, with CStr(0) given to DNz as the
                    ' alternative for a NULL result. Adding 1 to a String works because Option
                    ' Strict Off converts it to a number: a maximum of 41 gives 42, which is
                    ' stored in _lineNo as "42" before the parameters are built.
                    LatestNo = DNz(cm.ExecuteScalar, CStr(0))
                    _lineNo = LatestNo + 1
                End Using

                Using cm = ctx.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_IVD_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using

            End Using
        End Sub

        ''' <summary>
        ''' Used by both insert and update, so both send the same full row to
        ''' velvatix_IVD_InsertUpdate. Text is trimmed on the way out to match the TrimEnd on fetch.
        ''' Adding or renaming a column means changing this list, FetchObject and the IVDInfo
        ''' constructor together.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@LINE_NO", _lineNo.Trim)
            cm.Parameters.AddWithValue("@ITV_NO", _itvNo.Trim)
            cm.Parameters.AddWithValue("@ROUND_NO", _roundNo.Trim)
            ' SmartDate.DBValue sends DBNull for an empty date rather than a default date.
            cm.Parameters.AddWithValue("@ITV_DATE", _itvDate.DBValue)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
            cm.Parameters.AddWithValue("@COMMENTS1", _comments1.Trim)
            cm.Parameters.AddWithValue("@COMMENTS2", _comments2.Trim)
            cm.Parameters.AddWithValue("@COMMENTS3", _comments3.Trim)
            cm.Parameters.AddWithValue("@COMMENTS4", _comments4.Trim)
            cm.Parameters.AddWithValue("@COMMENTS5", _comments5.Trim)
            cm.Parameters.AddWithValue("@RESULT1", _result1.Trim)
            cm.Parameters.AddWithValue("@RESULT2", _result2.Trim)
            cm.Parameters.AddWithValue("@RESULT3", _result3.Trim)
            cm.Parameters.AddWithValue("@RESULT4", _result4.Trim)
            cm.Parameters.AddWithValue("@RESULT5", _result5.Trim)
            cm.Parameters.AddWithValue("@INTERVIEWER", _interviewer.Trim)
            ' The audit columns always take the current user code and today's date. USER_DATA
            ' receives the UserData value.
            cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            cm.Parameters.AddWithValue("@USER_DATA", _userData.Trim)
        End Sub

        ''' <summary>
        ''' Sends the same parameter set as the insert path but keeps the existing _lineNo, so the
        ''' line number sent is the one loaded or assigned at insert.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            Using ctx = ConnectionManager.GetManager()
                Using cm = ctx.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_IVD_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Reached when an object marked for deletion is saved; it reuses the criteria-based delete
        ''' with this object's own line number.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_lineNo))
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx = ConnectionManager.GetManager()
                Using cm = ctx.Connection.CreateSQLCommand
                    ' Affects only the row matching both DTB and line number; when no row matches,
                    ' ExecuteNonQuery simply affects nothing and no error is raised.
                    cm.CommandText = <SqlText>DELETE velvatix_HR_ITV_DETAIL WHERE DTB=@DTB AND LINE_NO = @LINE_NO</SqlText>.Value.Trim
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    cm.Parameters.AddWithValue("@LINE_NO", criteria._lineNo)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub


#End Region

        ''' <summary>
        ''' Runs after each portal call; the ExecutionLocation check limits the clearing to calls
        ''' executing on the server, while Save also clears the cache on the calling side before
        ''' saving.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                IVDInfoList.InvalidateCache()
            End If
        End Sub

#End Region

#Region " Exists "
        ''' <summary>
        ''' Answers from the IVDInfoList data rather than the database, unlike KeyDuplicated, so it
        ''' reflects the list's current contents.
        ''' </summary>
        Public Shared Function Exists(ByVal pLineNo As String) As Boolean
            Return IVDInfoList.ContainsCode(pLineNo)
        End Function

        ''' <summary>
        ''' Queries the table directly, counting rows for the current DTB and for the line number
        ''' after ToInteger, and returns True for any count above zero.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pLineNo As String) As Boolean
            Dim sqlStr As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_ITV_DETAIL WHERE DTB='<%= velvatixContext.CurrentBECode %>' AND LINE_NO=<%= pLineNo.ToInteger %></SqlText>.Value.Trim
            Return SQLCommander.GetScalarInteger(sqlStr, "") > 0
        End Function
#End Region

#Region "IGenPartObject Members"

        ''' <summary>
        ''' Generic clone entry point; the result is a new, unsaved copy as built by CloneIVD.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return CloneIVD(newId)
        End Function

        ''' <summary>
        ''' Forwards to the shared GetBO, so the ID is trimmed before the fetch.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands()
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(IVD).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(IVD).ToString.Leaf
        End Function

        ''' <summary>
        ''' Returns the whole IVDInfoList for generic query screens.
        ''' </summary>
        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return IVDInfoList.GetIVDInfoList()
        End Function

#End Region

#Region "IDocLink Members"

        ''' <summary>
        ''' CInt converts the stored ITV number; an empty or non-numeric value throws
        ''' InvalidCastException, so the IDocLink members fail for an object without a numeric
        ''' ItvNo.
        ''' </summary>
        Public Function GetHeaderInfo() As ITVInfo
            Return ITVInfoList.GetITVInfo(CInt(_itvNo))
        End Function

        ''' <summary>
        ''' Points at the ITV header rather than this row: for a header whose CddCode is C01, the
        ''' result is the transaction type from Get_TransType, then "#", then C01.
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}", Get_TransType(), GetHeaderInfo.CddCode)
        End Function

        ''' <summary>
        ''' Reports the ITV type rather than IVD, so a detail row gives the same transaction type as
        ''' its header.
        ''' </summary>
        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return GetType(ITV).ToString.Leaf
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Read-only snapshot of one row with the same columns as IVD, built from a data reader or as
    ''' an empty item. It adds IInfo members so generic lookups can show it by code, lookup value
    ''' and description.
    ''' </summary>
    <Serializable()> _
 Public Class IVDInfo
        Inherits ReadOnlyBase(Of IVDInfo)
        Implements IComparable, IInfo, IDocLink

        ''' <summary>
        ''' Uses the same numeric line-number ordering as IVD.CompareTo, with the same Option Strict
        ''' Off conversion.
        ''' </summary>
        Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim id As String = IDObject.ToString
            Dim code As String = id.Trim.ToInteger
            If _lineNo.ToInteger < code Then
                Return -1
            ElseIf _lineNo.ToInteger > code Then
                Return 1
            Else
                Return 0
            End If
        End Function

#Region " Properties & Methods "

        ' fields
        Private _lineNo As String = String.Empty
        Private _itvNo As String = String.Empty
        Private _roundNo As String = String.Empty
        Private _itvDate As New SmartDate
        Private _descriptn As String = String.Empty
        Private _notes As String = String.Empty
        Private _comments1 As String = String.Empty
        Private _comments2 As String = String.Empty
        Private _comments3 As String = String.Empty
        Private _comments4 As String = String.Empty
        Private _comments5 As String = String.Empty
        Private _result1 As String = String.Empty
        Private _result2 As String = String.Empty
        Private _result3 As String = String.Empty
        Private _result4 As String = String.Empty
        Private _result5 As String = String.Empty
        Private _interviewer As String = String.Empty
        Private _updatedBy As String = String.Empty
        Private _updated As New SmartDate
        Private _userData As String = String.Empty

        Public ReadOnly Property LineNo() As String
            Get
                Return _lineNo
            End Get
        End Property

        Public ReadOnly Property ItvNo() As String
            Get
                Return _itvNo
            End Get
        End Property

        Public ReadOnly Property RoundNo() As String
            Get
                Return _roundNo
            End Get
        End Property

        Public ReadOnly Property ItvDate() As String
            Get
                Return _itvDate.Text
            End Get
        End Property

        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                Return _notes
            End Get
        End Property

        Public ReadOnly Property Comments1() As String
            Get
                Return _comments1
            End Get
        End Property

        Public ReadOnly Property Comments2() As String
            Get
                Return _comments2
            End Get
        End Property

        Public ReadOnly Property Comments3() As String
            Get
                Return _comments3
            End Get
        End Property

        Public ReadOnly Property Comments4() As String
            Get
                Return _comments4
            End Get
        End Property

        Public ReadOnly Property Comments5() As String
            Get
                Return _comments5
            End Get
        End Property

        Public ReadOnly Property Result1() As String
            Get
                Return _result1
            End Get
        End Property

        Public ReadOnly Property Result2() As String
            Get
                Return _result2
            End Get
        End Property

        Public ReadOnly Property Result3() As String
            Get
                Return _result3
            End Get
        End Property

        Public ReadOnly Property Result4() As String
            Get
                Return _result4
            End Get
        End Property

        Public ReadOnly Property Result5() As String
            Get
                Return _result5
            End Get
        End Property

        Public ReadOnly Property Interviewer() As String
            Get
                Return _interviewer
            End Get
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

        Public ReadOnly Property UserData() As String
            Get
                Return _userData
            End Get
        End Property

        'identity
        Protected Overrides Function GetIdValue() As Object
            Return _lineNo
        End Function


#End Region

#Region " From BO "

        ''' <summary>
        ''' IInfo mapping: Code is the line number, LookUp is the ITV number and Description is the
        ''' description text.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
            Get
                Return _lineNo
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
            Get
                Return _itvNo
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property

        ''' <summary>
        ''' Instance method that clears the shared IVDInfoList cache, so calling it on one item
        ''' affects every list built from that cache.
        ''' </summary>
        Public Sub InvalidateCache()
            IVDInfoList.InvalidateCache()
        End Sub

#End Region

#Region " Shared Factory Methods & Constructors "

        ''' <summary>
        ''' Friend, so only code in this assembly can build items from a reader; the reader must be
        ''' positioned on a row that has every column the constructor reads.
        ''' </summary>
        Friend Shared Function GetIVDInfo(ByVal dr As SafeDataReader) As IVDInfo
            Return New IVDInfo(dr)
        End Function

        ''' <summary>
        ''' Builds an item carrying only a line number, with every other field at its empty default,
        ''' without touching the database.
        ''' </summary>
        Friend Shared Function EmptyIVDInfo(Optional ByVal pLineNo As String = "") As IVDInfo
            Dim item As New IVDInfo
            With item
                ._lineNo = pLineNo
            End With
            Return item
        End Function

        ''' <summary>
        ''' Mirrors IVD.FetchObject column by column, with the same integer-to-text conversions and
        ''' TrimEnd, so both types show the same values for a row.
        ''' </summary>
        Private Sub New(ByVal dr As SafeDataReader)
            _lineNo = dr.GetInt32("LINE_NO")
            _itvNo = dr.GetInt32("ITV_NO")
            _roundNo = dr.GetString("ROUND_NO").TrimEnd
            _itvDate.Text = dr.GetInt32("ITV_DATE")
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _notes = dr.GetString("NOTES").TrimEnd
            _comments1 = dr.GetString("COMMENTS1").TrimEnd
            _comments2 = dr.GetString("COMMENTS2").TrimEnd
            _comments3 = dr.GetString("COMMENTS3").TrimEnd
            _comments4 = dr.GetString("COMMENTS4").TrimEnd
            _comments5 = dr.GetString("COMMENTS5").TrimEnd
            _result1 = dr.GetString("RESULT1").TrimEnd
            _result2 = dr.GetString("RESULT2").TrimEnd
            _result3 = dr.GetString("RESULT3").TrimEnd
            _result4 = dr.GetString("RESULT4").TrimEnd
            _result5 = dr.GetString("RESULT5").TrimEnd
            _interviewer = dr.GetString("INTERVIEWER").TrimEnd
            _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
            _updated.Text = dr.GetInt32("UPDATED")
            _userData = dr.GetString("USER_DATA").TrimEnd
        End Sub

        Private Sub New() ' require use of factory methods
        End Sub
#End Region

#Region "IDocLink Members"

        ''' <summary>
        ''' Same header lookup as IVD, with the same CInt failure on an empty or non-numeric ItvNo.
        ''' </summary>
        Public Function GetHeaderInfo() As ITVInfo
            Return ITVInfoList.GetITVInfo(CInt(_itvNo))
        End Function

        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}", Get_TransType(), GetHeaderInfo.CddCode)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return GetType(ITV).ToString.Leaf
        End Function

#End Region

    End Class

End Namespace
