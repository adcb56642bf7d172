' Represents one row of the company's timesheet table as an editable CSLA business object, keyed
' by an integer line number. String properties wrap the raw fields, which are plain strings or
' SmartDate, SmartPeriod and SmartFloat holders, and each check read or write permission and raise
' change notification. Validation rules come from ClassSchema field metadata. Factory methods go
' through DataPortal to create, fetch and delete rows, while Save screens approval status and
' all-zero amounts before the base Save runs DataPortal_Insert or DataPortal_Update. Line numbers
' come either from MAX+1 or from an identity column, chosen by the shared flag that
' CheckTableIsIdentity sets. Approve, reject and unapprove write the status columns with direct
' SQL under a record lock, outside the object's own save path.
Option Strict Off

Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.SatResourceProxy

Namespace HR
    <Serializable()> _
    Partial Public Class TSH
        Inherits BusinessBase(Of TSH)
        Implements IGenPartObject, IComparable, IDocLink, velvatix.BO.ILockable

#Region "Data Declaration"

        ''' <summary>
        ''' Suffix on the table and stored procedure names used by fetch, insert, update and delete.
        ''' The lookup, existence and status queries use Context.velvatixContext.CurrentBECode
        ''' instead.
        ''' </summary>
        Private _DTB As String
        Private _SITE As String
        ''' <summary>
        ''' Stays 0 until create criteria, a fetch or an insert assigns it; 0 is also what CloneTSH
        ''' resets a copy to.
        ''' </summary>
        Private _lineNo As Integer = 0
        Private _emplCode As String = String.Empty
        Private _timesheetNo As String = String.Empty
        Private _descriptn As String = String.Empty
        ''' <summary>
        ''' The date, period and numeric fields live in helper holders: properties read and write
        ''' their Text (or SignedText), and the parameter builders send their DBValue.
        ''' </summary>
        Private _timesheetDate As New velvatix.Helper.SmartDate()
        Private _period As New velvatix.Helper.SmartPeriod()
        Private _qty As New velvatix.Helper.SmartFloat()
        Private _unit As String = String.Empty
        Private _value1 As New velvatix.Helper.SmartFloat()
        Private _value2 As New velvatix.Helper.SmartFloat()
        Private _value3 As New velvatix.Helper.SmartFloat()
        Private _value4 As New velvatix.Helper.SmartFloat()
        Private _value5 As New velvatix.Helper.SmartFloat()
        Private _ts0 As String = String.Empty
        Private _ts1 As String = String.Empty
        Private _ts2 As String = String.Empty
        Private _ts3 As String = String.Empty
        Private _ts4 As String = String.Empty
        Private _ts5 As String = String.Empty
        Private _ts6 As String = String.Empty
        Private _ts7 As String = String.Empty
        Private _ts8 As String = String.Empty
        Private _ts9 As String = String.Empty
        ''' <summary>
        ''' Both values come from the row on fetch, but inserts and updates ignore them and send
        ''' today's date and the current user code instead.
        ''' </summary>
        Private _updated As New velvatix.Helper.SmartDate()
        Private _updatedBy As String = String.Empty
        ''' <summary>
        ''' From the code shown, the status is empty, "Approved", "Approved.LR" or "Reject"; this
        ''' file only changes the field on fetch, in CloneTSH and in ZClear, while the approval
        ''' methods change the column directly.
        ''' </summary>
        Private _tsStatus As String = String.Empty
        Private _apprDate As New velvatix.Helper.SmartDate()
        Private _apprBy As String = String.Empty
        Private _apprNotes As String = String.Empty

#End Region
#Region " Properties "
        ''' <summary>
        ''' Marks LineNo as the primary key and not an identity for data-bound controls, whichever
        ''' way DataPortal_Insert actually gets the number.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property LineNo() As Integer
            Get
                Return _lineNo
            End Get
        End Property
        ''' <summary>
        ''' Every writable property follows this pattern: a null value becomes an empty string, and
        ''' PropertyHasChanged runs only on a real change, so assigning the current value leaves
        ''' IsDirty and the validation state untouched.
        ''' </summary>
        Public Property EmplCode() As String
            Get
                CanReadProperty("EmplCode", True)
                Return _emplCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("EmplCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _emplCode.Equals(value) Then
                    _emplCode = value
                    PropertyHasChanged("EmplCode")
                End If
            End Set
        End Property
        Public Property TimesheetNo() As String
            Get
                CanReadProperty("TimesheetNo", True)
                Return _timesheetNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TimesheetNo", True)
                If value Is Nothing Then value = String.Empty
                If Not _timesheetNo.Equals(value) Then
                    _timesheetNo = value
                    PropertyHasChanged("TimesheetNo")
                End If
            End Set
        End Property
        Public Property Descriptn() As String
            Get
                CanReadProperty("Descriptn", True)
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
        ''' <summary>
        ''' Get returns the holder's Text and set assigns Text, so the SmartDate holder does the
        ''' parsing and formatting; comparison uses the holder's own Equals against the incoming
        ''' string.
        ''' </summary>
        Public Property TimesheetDate() As String
            Get
                CanReadProperty("TimesheetDate", True)
                Return _timesheetDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TimesheetDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _timesheetDate.Equals(value) Then
                    _timesheetDate.Text = value
                    PropertyHasChanged("TimesheetDate")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Period is the property that AddSharedCommonRules checks with
        ''' HRBDInfo.ContainsValidPeriod.
        ''' </summary>
        Public Property Period() As String
            Get
                CanReadProperty("Period", True)
                Return _period.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Period", True)
                If value Is Nothing Then value = String.Empty
                If Not _period.Equals(value) Then
                    _period.Text = value
                    PropertyHasChanged("Period")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Quantity and the five values are read through SignedText but written through Text, so
        ''' the shown and the stored form may differ in sign formatting.
        ''' </summary>
        Public Property Qty() As String
            Get
                CanReadProperty("Qty", True)
                Return _qty.SignedText
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Qty", True)
                If value Is Nothing Then value = String.Empty
                If Not _qty.Equals(value) Then
                    _qty.Text = value
                    PropertyHasChanged("Qty")
                End If
            End Set
        End Property
        Public Property Unit() As String
            Get
                CanReadProperty("Unit", True)
                Return _unit
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Unit", True)
                If value Is Nothing Then value = String.Empty
                If Not _unit.Equals(value) Then
                    _unit = value
                    PropertyHasChanged("Unit")
                End If
            End Set
        End Property
        Public Property Value1() As String
            Get
                CanReadProperty("Value1", True)
                Return _value1.SignedText
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value1", True)
                If value Is Nothing Then value = String.Empty
                If Not _value1.Equals(value) Then
                    _value1.Text = value
                    PropertyHasChanged("Value1")
                End If
            End Set
        End Property
        Public Property Value2() As String
            Get
                CanReadProperty("Value2", True)
                Return _value2.SignedText
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value2", True)
                If value Is Nothing Then value = String.Empty
                If Not _value2.Equals(value) Then
                    _value2.Text = value
                    PropertyHasChanged("Value2")
                End If
            End Set
        End Property
        Public Property Value3() As String
            Get
                CanReadProperty("Value3", True)
                Return _value3.SignedText
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value3", True)
                If value Is Nothing Then value = String.Empty
                If Not _value3.Equals(value) Then
                    _value3.Text = value
                    PropertyHasChanged("Value3")
                End If
            End Set
        End Property
        Public Property Value4() As String
            Get
                CanReadProperty("Value4", True)
                Return _value4.SignedText
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value4", True)
                If value Is Nothing Then value = String.Empty
                If Not _value4.Equals(value) Then
                    _value4.Text = value
                    PropertyHasChanged("Value4")
                End If
            End Set
        End Property
        Public Property Value5() As String
            Get
                CanReadProperty("Value5", True)
                Return _value5.SignedText
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Value5", True)
                If value Is Nothing Then value = String.Empty
                If Not _value5.Equals(value) Then
                    _value5.Text = value
                    PropertyHasChanged("Value5")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Ts0 through Ts9 are plain strings mapped one to one to columns TS0 to TS9; they are
        ''' trailing-trimmed on fetch and fully trimmed when sent to the database.
        ''' </summary>
        Public Property Ts0() As String
            Get
                CanReadProperty("Ts0", True)
                Return _ts0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts0", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts0.Equals(value) Then
                    _ts0 = value
                    PropertyHasChanged("Ts0")
                End If
            End Set
        End Property
        Public Property Ts1() As String
            Get
                CanReadProperty("Ts1", True)
                Return _ts1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts1", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts1.Equals(value) Then
                    _ts1 = value
                    PropertyHasChanged("Ts1")
                End If
            End Set
        End Property
        Public Property Ts2() As String
            Get
                CanReadProperty("Ts2", True)
                Return _ts2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts2", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts2.Equals(value) Then
                    _ts2 = value
                    PropertyHasChanged("Ts2")
                End If
            End Set
        End Property
        Public Property Ts3() As String
            Get
                CanReadProperty("Ts3", True)
                Return _ts3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts3", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts3.Equals(value) Then
                    _ts3 = value
                    PropertyHasChanged("Ts3")
                End If
            End Set
        End Property
        Public Property Ts4() As String
            Get
                CanReadProperty("Ts4", True)
                Return _ts4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts4", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts4.Equals(value) Then
                    _ts4 = value
                    PropertyHasChanged("Ts4")
                End If
            End Set
        End Property
        Public Property Ts5() As String
            Get
                CanReadProperty("Ts5", True)
                Return _ts5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts5", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts5.Equals(value) Then
                    _ts5 = value
                    PropertyHasChanged("Ts5")
                End If
            End Set
        End Property
        Public Property Ts6() As String
            Get
                CanReadProperty("Ts6", True)
                Return _ts6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts6", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts6.Equals(value) Then
                    _ts6 = value
                    PropertyHasChanged("Ts6")
                End If
            End Set
        End Property
        Public Property Ts7() As String
            Get
                CanReadProperty("Ts7", True)
                Return _ts7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts7", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts7.Equals(value) Then
                    _ts7 = value
                    PropertyHasChanged("Ts7")
                End If
            End Set
        End Property
        Public Property Ts8() As String
            Get
                CanReadProperty("Ts8", True)
                Return _ts8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts8", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts8.Equals(value) Then
                    _ts8 = value
                    PropertyHasChanged("Ts8")
                End If
            End Set
        End Property
        Public Property Ts9() As String
            Get
                CanReadProperty("Ts9", True)
                Return _ts9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ts9", True)
                If value Is Nothing Then value = String.Empty
                If Not _ts9.Equals(value) Then
                    _ts9 = value
                    PropertyHasChanged("Ts9")
                End If
            End Set
        End Property
        ''' <summary>
        ''' A value set here does not reach the database: AddInsertParameters and
        ''' AddUpdateParameters always send today's date for UPDATED.
        ''' </summary>
        Public Property Updated() As String
            Get
                CanReadProperty("Updated", True)
                Return _updated.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Updated", True)
                If value Is Nothing Then value = String.Empty
                If Not _updated.Equals(value) Then
                    _updated.Text = value
                    PropertyHasChanged("Updated")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Holds only the user-code part of UPDATED_BY; saves overwrite that part with the current
        ''' user's code.
        ''' </summary>
        Public Property UpdatedBy() As String
            Get
                CanReadProperty("UpdatedBy", True)
                Return _updatedBy
            End Get
            Set(ByVal value As String)
                CanWriteProperty("UpdatedBy", True)
                If value Is Nothing Then value = String.Empty
                If Not _updatedBy.Equals(value) Then
                    _updatedBy = value
                    PropertyHasChanged("UpdatedBy")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Read-only and without a permission check; Save, CheckStatusBeforeEditing and the
        ''' approval methods all branch on this value.
        ''' </summary>
        Public ReadOnly Property TsStatus() As String
            Get
                Return _tsStatus
            End Get
        End Property
        ''' <summary>
        ''' Filled on fetch and cleared by CloneTSH; ZClear sets it to today before saving.
        ''' </summary>
        Public ReadOnly Property ApprDate() As String
            Get
                Return _apprDate.Text
            End Get
        End Property
        Public ReadOnly Property ApprBy() As String
            Get
                Return _apprBy
            End Get
        End Property
        ''' <summary>
        ''' Writable, but DoApprove, Reject and UnApprove compute their own notes through
        ''' ClassSchema.SetSubData and write them with SQL, bypassing this field.
        ''' </summary>
        Public Property ApprNotes() As String
            Get
                CanReadProperty("ApprNotes", True)
                Return _apprNotes
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ApprNotes", True)
                If value Is Nothing Then value = String.Empty
                If Not _apprNotes.Equals(value) Then
                    _apprNotes = value
                    PropertyHasChanged("ApprNotes")
                End If
            End Set
        End Property
        ''' <summary>
        ''' The line number is the object's CSLA identity value, so new objects all report 0 until
        ''' an insert assigns a number.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _lineNo
        End Function
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim ID As String = IDObject.ToString().Trim()
            Dim idLineNo As Integer = velvatix.Helper.StrUtilities.Nz(ID, 0)
            If _lineNo < idLineNo Then
                Return -1
            ElseIf _lineNo > idLineNo Then
                Return 1
            Else
                Return 0
            End If
        End Function
#End Region

#Region " Validation Rules "
        ''' <summary>
        ''' Kept separate from the schema-driven loop so that the Period check is always added at
        ''' priority 0, whatever the field metadata says.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule( _
                AddressOf HRBDInfo.ContainsValidPeriod, "Period", 0)
        End Sub

        ''' <summary>
        ''' Builds rules from ClassSchema metadata for each field: a required check at priority 0, a
        ''' regex check at priority 1, and then a code-list check. Fields that CATMAPInfoList maps
        ''' get the lookup check at priority 2. Only unmapped EmplCode gets the employee check,
        ''' because of the ElseIf. CSLA runs lower priority numbers first.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each field As BusinessRules.ClassField In ClassSchema(Of TSH)._fieldList
                If field.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, field.FieldName, 0)


                If Not String.IsNullOrEmpty(field.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                        New CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
                End If

                If CATMAPInfoList.ContainsCode(field, Nothing) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
                ElseIf field.FieldName = "EmplCode" Then
                    ValidationRules.AddRule(AddressOf EMPInfoList.ContainsLiveCode, "EmplCode", 1)
                End If

            Next
            ' Base rules are added after this class's own rules.
            MyBase.AddBusinessRules()
        End Sub
#End Region

#Region "rules"
        ''' <summary>
        ''' Returns True when at least one row in the current company's table carries any of the
        ''' given timesheet numbers. Each reference becomes an N'' literal with single quotes
        ''' doubled, so {"A1", "O'K"} becomes N'A1',N'O''K' inside the IN list.
        ''' </summary>
        Public Shared Function TimeSheetNo_Exists(ByVal refs As List(Of String)) As Boolean
            Dim _ref As String = String.Join(",", (From m As String In refs Select "N'" & Replace(m, "'", "''") & "'").ToArray)
            Dim sql As String

            sql = <Script>
                              SELECT count(LINE_NO) FROM velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode %> WHERE TIMESHEET_NO IN(<%= _ref %>)
                          </Script>.Value.Trim

            ' The count of matching rows is compared with zero, so any duplicate count still gives
            ' True.
            Return SQLCommander.GetScalarInteger(sql, "") <> 0
        End Function
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Skips DataPortal entirely, so no rules are checked and the line number stays 0.
        ''' </summary>
        Public Shared Function BlankTSH() As TSH
            Return New TSH()
        End Function
        ''' <summary>
        ''' Goes through DataPortal_Create, which is RunLocal, so the object is built on the client
        ''' with the given line number and its rules already checked.
        ''' </summary>
        Public Shared Function NewTSH(ByVal pLineNo As Integer) As TSH
            Return DataPortal.Create(Of TSH)(New Criteria(pLineNo))
        End Function
        Public Shared Function NewTSM() As TSH
            Dim item As TSH = DataPortal.Create(Of TSH)(New Criteria(0))
            item._SITE = "TSM"
            Return item
        End Function
        Public Shared Function NewBO(ByVal ID As String) As TSH
            Return NewTSH(velvatix.Helper.StrUtilities.Nz(ID.Trim, 0))
        End Function
        Public Shared Function GetTSH(ByVal pLineNo As Integer) As TSH
            Return DataPortal.Fetch(Of TSH)(New Criteria(pLineNo))
        End Function
        ''' <summary>
        ''' Under Option Strict Off the trimmed string is converted implicitly to Integer, so a
        ''' non-numeric id throws an InvalidCastException, unlike NewBO, which falls back to 0.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As TSH
            Dim pLineNo As Integer
            pLineNo = ID.Trim()
            Return GetTSH(pLineNo)
        End Function
        ''' <summary>
        ''' Besides the delete, the cached TSHInfoList is invalidated here on the calling side;
        ''' DataPortal_OnDataPortalInvokeComplete covers the server side.
        ''' </summary>
        Public Shared Sub DeleteTSH(ByVal pLineNo As Integer)
            DataPortal.Delete(New Criteria(pLineNo))
            TSHInfoList.InvalidateCache()
        End Sub
        ''' <summary>
        ''' True only when the quantity and all five values are 0; Save uses it to return without
        ''' writing anything.
        ''' </summary>
        Public Function IsZero() As Boolean
            Return (_qty.Float = 0 AndAlso _
                  _value1.Float = 0 AndAlso _
                  _value2.Float = 0 AndAlso _
                  _value3.Float = 0 AndAlso _
                  _value4.Float = 0 AndAlso _
                  _value5.Float = 0)
        End Function
        ''' <summary>
        ''' Checks run in a fixed order. A status matching "Approved" stops the save first. An
        ''' all-zero entry then returns this same instance without any database call, even if it is
        ''' dirty. Otherwise an unchanged or invalid object throws, and only then does ApplyEdit
        ''' commit pending edits and the base Save go on to insert or update.
        ''' </summary>
        Public Overrides Function Save() As TSH
            If _tsStatus.MatchesRegExp("Approved", True) Then ExceptionThower.BusinessRuleStop("TimeSheet Entry has been approved. You cannot edit it anymore")

            If IsZero() Then
                Return Me
            End If
            If Not Me.IsDirty Then
                Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
            ElseIf Not Me.IsSavable Then
                Throw New Csla.Validation.ValidationException( _
                    String.Format(ResStr("INVALID"), ResStr("TSH")))
            Else
                ApplyEdit()
                Return MyBase.Save()
            End If
        End Function


        ''' <summary>
        ''' Clone copies the whole object graph. The copy then loses its line number and approval
        ''' state, MarkNew makes its next save an insert, ApplyEdit commits the copied edit level,
        ''' and rules are rechecked. ApprNotes is cleared through the property, so that one change
        ''' raises notification and needs write permission.
        ''' </summary>
        Public Function CloneTSH(ByVal ID As String) As TSH
            Dim clonedTSH As TSH = Clone()
            clonedTSH._lineNo = 0
            clonedTSH._tsStatus = String.Empty
            clonedTSH.ApprNotes = String.Empty
            clonedTSH._apprBy = String.Empty
            clonedTSH._apprDate.Text = String.Empty
            clonedTSH.MarkNew()
            clonedTSH.ApplyEdit()
            clonedTSH.ValidationRules.CheckRules()
            Return clonedTSH
        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Carries only the line number, which is all that create, fetch and delete need.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _lineNo As Integer
            Public Sub New(ByVal pLineNo As Integer)
                _lineNo = pLineNo
            End Sub
        End Class

        ''' <summary>
        ''' RunLocal keeps creation on the client, with no database access. The line number is just
        ''' stored, and the rules are checked so a new object reports its broken rules at once.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _lineNo = criteria._lineNo
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Reads one row by line number. When no row matches, BusinessRuleStop reports the number
        ''' before any field is touched.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandText = <Script>SELECT * FROM velvatix_HR_TIMESHEET<%= _DTB %> WHERE LINE_NO=<%= criteria._lineNo %></Script>.Value
                    Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                        If Not dr.Read() Then ExceptionThower.BusinessRuleStop("Timesheet Entry {0} not found", criteria._lineNo.ToString)
                        Fetch(dr)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' MarkOld after loading clears IsNew and IsDirty, so the next Save goes to
        ''' DataPortal_Update instead of inserting.
        ''' </summary>
        Private Overloads Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)
            FetchObject(dr)
            MyBase.MarkOld()
        End Sub

        ''' <summary>
        ''' Character columns are trailing-trimmed. Integer date and period columns and decimal
        ''' amounts are assigned to the holders' Text or Float, relying on the implicit conversions
        ''' that Option Strict Off allows.
        ''' </summary>
        Private Overloads Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
            _lineNo = dr.GetInt32("LINE_NO")
            _emplCode = dr.GetString("EMPL_CODE").TrimEnd
            _timesheetNo = dr.GetString("TIMESHEET_NO").TrimEnd
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            _timesheetDate.Text = dr.GetInt32("TIMESHEET_DATE")
            _period.Text = dr.GetInt32("PERIOD")
            _qty.Text = dr.GetDecimal("QTY")
            _unit = dr.GetString("UNIT").TrimEnd
            _value1.Float = dr.GetDecimal("VALUE_1")
            _value2.Float = dr.GetDecimal("VALUE_2")
            _value3.Float = dr.GetDecimal("VALUE_3")
            _value4.Float = dr.GetDecimal("VALUE_4")
            _value5.Float = dr.GetDecimal("VALUE_5")
            _ts0 = dr.GetString("TS0").TrimEnd
            _ts1 = dr.GetString("TS1").TrimEnd
            _ts2 = dr.GetString("TS2").TrimEnd
            _ts3 = dr.GetString("TS3").TrimEnd
            _ts4 = dr.GetString("TS4").TrimEnd
            _ts5 = dr.GetString("TS5").TrimEnd
            _ts6 = dr.GetString("TS6").TrimEnd
            _ts7 = dr.GetString("TS7").TrimEnd
            _ts8 = dr.GetString("TS8").TrimEnd
            _ts9 = dr.GetString("TS9").TrimEnd
            _updated.Text = dr.GetInt32("UPDATED")
            ' UPDATED_BY packs the saving user's code into its first three characters and a lock
            ' flag after them; both parts are split out here and joined again when saving.
            Dim updatedByRaw = dr.GetString("UPDATED_BY")
            _updatedBy = velvatix.Helper.StrUtilities.FitRight(updatedByRaw, 3, " "c).Trim
            ' The lookbehind skips exactly three characters and keeps the rest: "ABCY" gives "Y",
            ' while a value of three characters or fewer gives an empty flag, so isLocked is
            ' False.
            _isLocked = System.Text.RegularExpressions.Regex.Match(updatedByRaw, "(?<=^.{3}).+", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Value.Trim
            _tsStatus = dr.GetString("TS_STATUS").TrimEnd
            _apprDate.Text = dr.GetInt32("APPR_DATE")
            _apprBy = dr.GetString("APPR_BY").TrimEnd
            _apprNotes = dr.GetString("APPR_NOTES").TrimEnd
            _SITE = dr.GetString("SITE").TrimEnd
        End Sub

        ''' <summary>
        ''' Bypasses Save and DataPortal, so the approval, zero and validity checks do not run, and
        ''' the object stays marked new afterwards.
        ''' </summary>
        Friend Sub Insert_Child_From_TSM()
            _SITE = "TSM"
            Me.DataPortal_Insert()
        End Sub
        Protected Overrides Sub DataPortal_Insert()
            Using cn As ConnectionManager = ConnectionManager.GetManager
                If Not _isIdentity Then
                    ' _lockObj is an instance field, so this lock serializes only concurrent
                    ' inserts on the same object.
                    SyncLock _lockObj
                        Using cm = cn.Connection.CreateSQLCommand
                            cm.CommandType = CommandType.Text
                            cm.CommandText = _
                                <SqlText>SELECT MAX(LINE_NO) FROM velvatix_HR_TIMESHEET<%= _DTB %></SqlText>.Value.Trim
                            Dim st As String
                            st = velvatix.Helper.StrUtilities.DNz(cm.ExecuteScalar, 0)
                            _lineNo = st + 1
                        End Using
                        Using cm = cn.Connection.CreateSQLCommand
                            cm.CommandType = CommandType.StoredProcedure
                            cm.CommandText = <Script>velvatix_TSH<%= _DTB %>_InsertUpdate</Script>.Value
                            AddInsertParameters(cm)
                            cm.ExecuteNonQuery()
                        End Using
                    End SyncLock
                Else
                    Using cm = cn.Connection.CreateSQLCommand
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = <Script>velvatix_TSH<%= _DTB %>_Insert</Script>.Value
                        AddInsertParameters(cm)
                        cm.ExecuteNonQuery()
                        ' The output parameter is read back after execution, so the object learns
                        ' the number the table generated.
                        _lineNo = cm.Parameters("@LINE_NO").Value
                    End Using
                End If
            End Using
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            If _isIdentity Then
                cm.Parameters.AddWithValue("@LINE_NO", _lineNo).Direction = ParameterDirection.Output
            Else
                cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
            End If
            cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
            cm.Parameters.AddWithValue("@TIMESHEET_NO", _timesheetNo.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@TIMESHEET_DATE", _timesheetDate.DBValue)
            cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
            cm.Parameters.AddWithValue("@QTY", _qty.DBValue)
            cm.Parameters.AddWithValue("@UNIT", _unit.Trim)
            cm.Parameters.AddWithValue("@VALUE_1", _value1.DBValue)
            cm.Parameters.AddWithValue("@VALUE_2", _value2.DBValue)
            cm.Parameters.AddWithValue("@VALUE_3", _value3.DBValue)
            cm.Parameters.AddWithValue("@VALUE_4", _value4.DBValue)
            cm.Parameters.AddWithValue("@VALUE_5", _value5.DBValue)
            cm.Parameters.AddWithValue("@TS0", _ts0.Trim)
            cm.Parameters.AddWithValue("@TS1", _ts1.Trim)
            cm.Parameters.AddWithValue("@TS2", _ts2.Trim)
            cm.Parameters.AddWithValue("@TS3", _ts3.Trim)
            cm.Parameters.AddWithValue("@TS4", _ts4.Trim)
            cm.Parameters.AddWithValue("@TS5", _ts5.Trim)
            cm.Parameters.AddWithValue("@TS6", _ts6.Trim)
            cm.Parameters.AddWithValue("@TS7", _ts7.Trim)
            cm.Parameters.AddWithValue("@TS8", _ts8.Trim)
            cm.Parameters.AddWithValue("@TS9", _ts9.Trim)
            cm.Parameters.AddWithValue("@UPDATED", Date.Today.ToSunDate)
            ' The current user code is fitted to three characters and the stored lock flag is
            ' appended, keeping the layout that FetchObject splits. A never-fetched object has a
            ' Nothing flag, which & treats as empty, so only the code is written.
            Dim updatedByCode = velvatix.Helper.StrUtilities.FitLeft(Context.velvatixContext.CurrentUserCode, 3, " "c) & _isLocked
            cm.Parameters.AddWithValue("@UPDATED_BY", updatedByCode)
            cm.Parameters.AddWithValue("@TS_STATUS", _tsStatus.Trim)
            cm.Parameters.AddWithValue("@APPR_DATE", _apprDate.DBValue)
            cm.Parameters.AddWithValue("@APPR_BY", _apprBy.Trim)
            cm.Parameters.AddWithValue("@APPR_NOTES", _apprNotes.Trim)
        End Sub

        ''' <summary>
        ''' Like Insert_Child_From_TSM, this calls the update directly, with no status, zero or
        ''' dirty check.
        ''' </summary>
        Friend Sub Update_Child_From_TSM()
            _SITE = "TSM"
            Me.DataPortal_Update()
        End Sub
        ''' <summary>
        ''' Without an identity column, the same InsertUpdate procedure used by inserts receives the
        ''' existing line number. With one, the separate Update procedure is used. Both get an
        ''' identical parameter set.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm = cn.Connection.CreateSQLCommand
                    If Not _isIdentity Then
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = <Script>velvatix_TSH<%= _DTB %>_InsertUpdate</Script>.Value
                        AddUpdateParameters(cm)
                        cm.ExecuteNonQuery()
                    Else
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandText = <Script>velvatix_TSH<%= _DTB %>_Update</Script>.Value
                        AddUpdateParameters(cm)
                        cm.ExecuteNonQuery()
                    End If
                End Using
            End Using
        End Sub

        Private Sub AddUpdateParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
            cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
            cm.Parameters.AddWithValue("@TIMESHEET_NO", _timesheetNo.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@TIMESHEET_DATE", _timesheetDate.DBValue)
            cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
            cm.Parameters.AddWithValue("@QTY", _qty.DBValue)
            cm.Parameters.AddWithValue("@UNIT", _unit.Trim)
            cm.Parameters.AddWithValue("@VALUE_1", _value1.DBValue)
            cm.Parameters.AddWithValue("@VALUE_2", _value2.DBValue)
            cm.Parameters.AddWithValue("@VALUE_3", _value3.DBValue)
            cm.Parameters.AddWithValue("@VALUE_4", _value4.DBValue)
            cm.Parameters.AddWithValue("@VALUE_5", _value5.DBValue)
            cm.Parameters.AddWithValue("@TS0", _ts0.Trim)
            cm.Parameters.AddWithValue("@TS1", _ts1.Trim)
            cm.Parameters.AddWithValue("@TS2", _ts2.Trim)
            cm.Parameters.AddWithValue("@TS3", _ts3.Trim)
            cm.Parameters.AddWithValue("@TS4", _ts4.Trim)
            cm.Parameters.AddWithValue("@TS5", _ts5.Trim)
            cm.Parameters.AddWithValue("@TS6", _ts6.Trim)
            cm.Parameters.AddWithValue("@TS7", _ts7.Trim)
            cm.Parameters.AddWithValue("@TS8", _ts8.Trim)
            cm.Parameters.AddWithValue("@TS9", _ts9.Trim)
            cm.Parameters.AddWithValue("@UPDATED", Date.Today.ToSunDate)
            Dim updatedByCode = velvatix.Helper.StrUtilities.FitLeft(Context.velvatixContext.CurrentUserCode, 3, " "c) & _isLocked
            cm.Parameters.AddWithValue("@UPDATED_BY", updatedByCode)
            cm.Parameters.AddWithValue("@TS_STATUS", _tsStatus.Trim)
            cm.Parameters.AddWithValue("@APPR_DATE", _apprDate.DBValue)
            cm.Parameters.AddWithValue("@APPR_BY", _apprBy.Trim)
            cm.Parameters.AddWithValue("@APPR_NOTES", _apprNotes.Trim)
        End Sub

        ' Called to delete an existing object
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Deletes by the object's current line number through the same SQL as the shared
            ' DeleteTSH path.
            DataPortal_Delete(New Criteria(_lineNo))
        End Sub

        ' Called to delete an existing object
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

            ' A line number with no row deletes nothing and raises no error.
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandText = _
                     <SqlText>DELETE velvatix_HR_TIMESHEET<%= _DTB %> WHERE LINE_NO=<%= criteria._lineNo %></SqlText>.Value.Trim
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs after every data portal call. Only server-side execution clears the info-list
        ''' cache, so a RunLocal create on the client leaves it alone.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = _
                ApplicationContext.ExecutionLocations.Server Then
                TSHInfoList.InvalidateCache()
            End If
        End Sub

        ''' <summary>
        ''' A blank or non-numeric text is converted to 0 before the lookup.
        ''' </summary>
        Public Shared Function Exists(ByVal pLineNo As String) As Boolean
            Return KeyDuplicated(velvatix.Helper.StrUtilities.Nz(pLineNo.Trim, 0))
        End Function

        ''' <summary>
        ''' Looks in the current company's table, named by CurrentBECode, and is True when at least
        ''' one row has that line number.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
            Dim sql As String = <SqlText>SELECT COUNT(*) FROM velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode %> WHERE LINE_NO=<%= pLineNo %></SqlText>.Value.Trim
            Return SQLCommander.GetScalarInteger(sql, "") > 0
        End Function

#Region "interface"
        ''' <summary>
        ''' The clone's line number is 0 whatever newId holds; the number is set when the clone is
        ''' inserted.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return Me.CloneTSH(newId)
        End Function

        ''' <summary>
        ''' Instance wrapper over the shared GetBO, so the IGenPartObject interface can fetch
        ''' through an existing object.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return Me.getBO1(id)
        End Function

        ''' <summary>
        ''' Offers the standard reference command set from velvatix.Helper.Action.
        ''' </summary>
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(TSH).ToString
        End Function

        ''' <summary>
        ''' The short name is the leaf of the full type name that myFullName returns.
        ''' </summary>
        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(TSH).ToString.Leaf
        End Function

        ''' <summary>
        ''' Returns the shared timesheet info list, the list whose cache DeleteTSH and the
        ''' server-side completion hook invalidate.
        ''' </summary>
        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return TSHInfoList.GetTSHInfoList
        End Function
        ''' <summary>
        ''' Applies the same status test as Save, so callers can refuse an edit or delete before any
        ''' change is made.
        ''' </summary>
        Public Sub CheckStatusBeforeEditing()
            If _tsStatus.MatchesRegExp("Approved", True) Then ExceptionThower.BusinessRuleStop("Timesheet Entry is finished. You can not edit/delete it anymore")
        End Sub
        ''' <summary>
        ''' Sets the status to "Approved.LR", which still matches the "Approved" tests in Save,
        ''' DoApprove and UnApprove.
        ''' </summary>
        Public Sub ApproveLeavesRequest(ByVal pNotes As String)
            DoApprove("Approved.LR", pNotes)
        End Sub
        Public Sub Approved(ByVal pNotes As String)
            DoApprove("Approved", pNotes)
        End Sub

        ''' <summary>
        ''' The in-memory status blocks a repeat approval first. The record lock must then be
        ''' obtained, and the SQL updates the row only when its stored status differs from pStatus.
        ''' The user code and notes have quotes doubled. The lock is released in Finally even if the
        ''' update fails. The object's own fields stay as they were, so fetch again to see the new
        ''' status.
        ''' </summary>
        Private Sub DoApprove(ByVal pStatus As String, ByVal pNotes As String)
            Dim notes As String = String.Empty
            ClassSchema(Of TSH).SetSubData("_apprNotes", pNotes, notes)
            If _tsStatus.MatchesRegExp("Approved", True) Then
                ExceptionThower.BusinessRuleStop("Timesheet Entry has been approved already")
            Else
                Dim lockedBy As String = String.Empty
                If LOCK.LockObject(Me, lockedBy) Then
                    Dim sql As String
                    sql = <Script>UPDATE velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode %> 
SET TS_STATUS='<%= pStatus %>', APPR_DATE=<%= Date.Today.ToSunDate %>, APPR_BY='<%= Replace(Context.velvatixContext.CurrentUserCode(), "'", "''") %>',APPR_NOTES='<%= Replace(notes, "'", "''") %>'
WHERE LINE_NO='<%= _lineNo %>' AND TS_STATUS &lt;&gt;'<%= pStatus %>'</Script>.Value.Trim
                    Try
                        SQLCommander.RunInsertUpdate(sql, "", 0)
                    Finally
                        LOCK.UnLock(Me)
                    End Try
                Else
                    ExceptionThower.BusinessRuleStop("Entry is locked for editing by {0}. Please wait until he/she finish", lockedBy)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Refuses anything already approved or rejected in memory. In the database, the SQL
        ''' changes the row only while its stored status is still empty, so a row whose status has
        ''' changed since the fetch is left alone.
        ''' </summary>
        Public Sub Reject(ByVal pNotes As String)
            Dim notes As String = String.Empty
            ClassSchema(Of TSH).SetSubData("_apprNotes", pNotes, notes)
            If _tsStatus.MatchesRegExp("Approved|Reject", True) Then
                ExceptionThower.BusinessRuleStop("Timesheet Entry has been finished already")
            Else
                Dim lockedBy As String = String.Empty
                If LOCK.LockObject(Me, lockedBy) Then
                    Dim sql As String
                    sql = <Script>UPDATE velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode %> 
SET TS_STATUS='Reject', APPR_DATE=<%= Date.Today.ToSunDate %>, APPR_BY='<%= Replace(Context.velvatixContext.CurrentUserCode(), "'", "''") %>',APPR_NOTES='<%= Replace(notes, "'", "''") %>'
WHERE LINE_NO='<%= _lineNo %>' AND TS_STATUS=''</Script>.Value.Trim
                    Try
                        SQLCommander.RunInsertUpdate(sql, "", 0)
                    Finally
                        LOCK.UnLock(Me)
                    End Try
                Else
                    ExceptionThower.BusinessRuleStop("Entry is locked for editing by {0}. Please wait until he/she finish", lockedBy)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Takes no lock and has no in-memory check. The WHERE clause alone limits it to rows whose
        ''' status starts with "Approved", covering "Approved.LR" too. It sets APPR_DATE to 0,
        ''' blanks APPR_BY, and writes the notes that SetSubData derives from an empty input.
        ''' </summary>
        Public Sub UnApprove()

            Dim notes As String = String.Empty
            ClassSchema(Of TSH).SetSubData("_apprNotes", String.Empty, notes)
            Dim sql As String
            sql = <Script>UPDATE velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode %> 
SET TS_STATUS='', APPR_DATE=0, APPR_BY='',APPR_NOTES='<%= Replace(notes, "'", "''") %>'
WHERE LINE_NO='<%= _lineNo %>' AND TS_STATUS like 'Approved%'</Script>.Value.Trim
            SQLCommander.RunInsertUpdate(sql, "", 0)

        End Sub
        ''' <summary>
        ''' Under the record lock, this clears the status and stamps today's date and the current
        ''' user as approver, then saves through Save. Save's rules still apply, so an all-zero
        ''' entry returns without writing. The lock is always released in Finally, and if locking
        ''' fails the holder's code is reported.
        ''' </summary>
        Public Sub ZClear()
            Dim lockedBy As String = String.Empty
            If LOCK.LockObject(Me, lockedBy) Then
                Try
                    _tsStatus = String.Empty
                    _apprDate.Date = Date.Today
                    _apprBy = Context.velvatixContext.CurrentUserCode
                    Me.MarkDirty()
                    Me.Save()
                Finally
                    LOCK.UnLock(Me)
                End Try
            Else
                ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", lockedBy)
            End If
        End Sub
#End Region

#Region "Doc Link"

        ''' <summary>
        ''' The reference is the type's leaf name, "#", then the employee code, so every entry for
        ''' one employee shares the same document link.
        ''' </summary>
        Function Get_DOL_Reference() As String Implements velvatix.BO.IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}", Me.GetType.ToString.Leaf, _emplCode)
        End Function

        ''' <summary>
        ''' With a single argument and no braces, String.Format returns the leaf type name
        ''' unchanged.
        ''' </summary>
        Function Get_TransType() As String Implements velvatix.BO.IDocLink.Get_TransType
            Return String.Format(Me.GetType.ToString.Leaf)
        End Function

#End Region

#Region " ILockable "

        ''' <summary>
        ''' Used only by the SyncLock around line-number allocation in DataPortal_Insert.
        ''' </summary>
        Dim _lockObj As New Object
        ''' <summary>
        ''' Holds the text after the first three characters of UPDATED_BY, and is written back after
        ''' the user code on every insert and update.
        ''' </summary>
        Dim _isLocked As String
#Region " Sql Script "
        ''' <summary>
        ''' True when the stored flag matches "Y", ignoring case.
        ''' </summary>
        Public Function isLocked() As Boolean Implements velvatix.BO.ILockable.isLocked
            Return _isLocked.MatchesRegExp("Y", True)
        End Function
        ''' <summary>
        ''' Reports the user-code part of UPDATED_BY, that is the last user who saved the row.
        ''' </summary>
        Public Function isLockedBy() As String Implements velvatix.BO.ILockable.isLockedBy
            Return _updatedBy
        End Function
        ''' <summary>
        ''' Each of these lock members returns a constant False, and LockMe and LockMyFamily do not
        ''' lock anything; record locking in this class goes through LOCK.LockObject instead.
        ''' </summary>
        Public Function isLockedsomeWhereInFamily() As Boolean Implements velvatix.BO.ILockable.isLockedsomeWhereInFamily
            Return False
        End Function
        Public Function LockingMessage() As String Implements velvatix.BO.ILockable.LockingMessage
            Return ResStr("Timesheet is locked, no more editing")

        End Function
        Public Function LockMe() As Boolean Implements velvatix.BO.ILockable.LockMe
            Return False
        End Function
        Public Function LockMyFamily() As Boolean Implements velvatix.BO.ILockable.LockMyFamily
            Return False
        End Function
#End Region
#End Region

        ''' <summary>
        ''' Shared across all instances and all companies in the process. It starts False, so line
        ''' numbers come from MAX+1 until CheckTableIsIdentity finds an identity column; a check for
        ''' another company sets it again from that company's table.
        ''' </summary>
        Private Shared _isIdentity As Boolean
        ''' <summary>
        ''' Records which company's table the identity flag was last computed for.
        ''' </summary>
        Private Shared _identityBECode As String
        ''' <summary>
        ''' Must run before inserts and updates, because both choose their procedures by
        ''' _isIdentity.
        ''' </summary>
        Public Shared Sub CheckTableIsIdentity()
            Dim sql As String
            ' Skips the query only when the flag is already True for the current company. A False
            ' result is queried again on every call, and a True result for another company is
            ' rechecked. For example, after company A reports an identity column, switching to
            ' company B repeats the query and overwrites both shared fields.
            If _isIdentity AndAlso _identityBECode = Context.velvatixContext.CurrentBECode Then Exit Sub
            sql = <Script>SELECT OBJECTPROPERTY(object_id('velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode %>'), 'TableHasIdentity')</Script>.Value.Trim
            ' OBJECTPROPERTY returns 1 only when the current company's table has an identity
            ' column; 0, or NULL when the table is not found, sets the flag False.
            _isIdentity = (SQLCommander.GetScalarInteger(sql, "") = 1)
            _identityBECode = Context.velvatixContext.CurrentBECode
        End Sub
#End Region

    End Class

End Namespace
