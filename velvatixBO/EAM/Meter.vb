' Represents one meter-reading record for an equipment item as a CSLA business object, holding two
' parallel readings, each with its own delta and roll-over value. Validation rules check a new
' reading, roll-over and date against the equipment's last recorded values from GetEquInfo. A
' PropertyChanged handler, attached on deserialization, keeps each reading and its delta in step.
' Inserts and updates both go through DataPortal_Insert, which first writes a negative roll-over
' offset record when a roll-over is set. Save then pushes ordinary readings, those with an empty
' record type, into the equipment's stored meters.
Imports System.Data.SqlClient
Imports velvatix.BO.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.SatResourceProxy
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.Action
Imports Csla
Imports Csla.Validation

Namespace EAM
<Serializable()> _
Partial Public Class Meter
    Inherits BusinessBase(Of Meter)
    Implements IGenPartObject, IComparable

    ''' <summary>
    ''' Record-type codes stored in REC_TYPE; Save only updates the equipment meters when the type
    ''' equals the empty _Reading code, so reset records leave them alone.
    ''' </summary>
    Public Const _Reset As String = "R"
    Public Const _Reading As String = ""
    Public Const _RollOver As String = "O"

#Region " Business Methods "
    ''' <summary>
    ''' Suffix spliced into the table name and the stored-procedure name in the SQL built by the
    ''' data-access methods.
    ''' </summary>
    Private _DTB As String
    Private _lineNo As Integer = 0
    ''' <summary>
    ''' Marked as the key field for data binding; the line number is also the CSLA identity
    ''' (GetIdValue) and the sort key (CompareTo).
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property

    Private _equNo As String = String.Empty
    Public Property EquNo() As String
        Get
            Return _equNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("EquNo", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _equNo.Equals(Value) Then
                _equNo = Value
                ' Drops the cached equipment lookup so the next GetEquInfo call loads the record
                ' for the new equipment number.
                _equInfo = Nothing
                PropertyHasChanged("EquNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is exposed as text so bindings pass raw input; SReadingDate hands out the
    ''' SmartDate itself for the date comparisons in the validators.
    ''' </summary>
    Private _readingDate As New SmartDate(True)
    Public Property ReadingDate() As String
        Get
            Return _readingDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ReadingDate", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _readingDate.Equals(Value) Then
                _readingDate.Text = Value
                PropertyHasChanged("ReadingDate")
            End If
        End Set
    End Property
    Public Function SReadingDate() As SmartDate
        Return _readingDate
    End Function

    Private _readingTime As New SmartTime
    Public Property ReadingTime() As String
        Get
            Return _readingTime.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ReadingTime", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _readingTime.Equals(Value) Then
                _readingTime.Text = Value
                PropertyHasChanged("ReadingTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing field for the first reading, exposed as cyl; its setter reports changes under the
    ''' name "Meter". The "Meter" validation rule, the dependant properties and the handler's
    ''' "Meter" branch therefore all fire when cyl is set.
    ''' </summary>
    Private _meter As New SmartFloat(0)
    Public Property cyl() As String
        Get
            Return _meter.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Meter", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _meter.Equals(Value) Then
                _meter.Text = Value
                PropertyHasChanged("Meter")
            End If
        End Set
    End Property
    Public Function SMeter() As SmartFloat
        Return _meter
    End Function

    ''' <summary>
    ''' Second, independent reading, validated and delta-tracked against the equipment's second
    ''' stored reading.
    ''' </summary>
    Private _meter2 As New SmartFloat(0)
    Public Property Meter2() As String
        Get
            Return _meter2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Meter2", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _meter2.Equals(Value) Then
                _meter2.Text = Value
                PropertyHasChanged("Meter2")
            End If
        End Set
    End Property
    Public Function SMeter2() As SmartFloat
        Return _meter2
    End Function

    Private _recType As String = String.Empty
    Public Property RecType() As String
        Get
            Return _recType
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RecType", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _recType.Equals(Value) Then
                _recType = Value
                PropertyHasChanged("RecType")
            End If
        End Set
    End Property

    Private _woNum As String = String.Empty
    Public Property WoNum() As String
        Get
            Return _woNum
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("WoNum", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _woNum.Equals(Value) Then
                _woNum = Value
                PropertyHasChanged("WoNum")
            End If
        End Set
    End Property

    Private _taskNum As String = String.Empty
    Public Property TaskNum() As String
        Get
            Return _taskNum
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TaskNum", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _taskNum.Equals(Value) Then
                _taskNum = Value
                PropertyHasChanged("TaskNum")
            End If
        End Set
    End Property

    Private _notes As String = String.Empty
    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Notes", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _notes.Equals(Value) Then
                _notes = Value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property

    Private _readBy As String = String.Empty
    Public Property ReadBy() As String
        Get
            Return _readBy
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ReadBy", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _readBy.Equals(Value) Then
                _readBy = Value
                PropertyHasChanged("ReadBy")
            End If
        End Set
    End Property

    Private _updatedBy As String = String.Empty
    Public Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("UpdatedBy", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _updatedBy.Equals(Value) Then
                _updatedBy = Value
                PropertyHasChanged("UpdatedBy")
            End If
        End Set
    End Property

    Private _updated As New SmartDate(True)
    Public Property Updated() As String
        Get
            Return _updated.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Updated", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _updated.Equals(Value) Then
                _updated.Text = Value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value for object identity, so two instances with the same line number count
    ''' as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim _ID As String = IDObject.ToString
        Dim _pLineNo As Integer = spcExtensions.ToInteger(_ID.Trim)
        If _lineNo < _pLineNo Then
            Return -1
        ElseIf _lineNo > _pLineNo Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Private _equInfo As EQUInfo
    ''' <summary>
    ''' Lazily loads and caches the equipment record; it reloads when nothing is cached or the
    ''' cached record has an empty equipment number. The validators and the change handler call this
    ''' repeatedly, so the cache avoids a lookup each time.
    ''' </summary>
    Public Function GetEquInfo() As EQUInfo
        If _equInfo Is Nothing OrElse _equInfo.EquNo = String.Empty Then
            _equInfo = EQUInfoList.GetEQUInfo(_equNo)
        End If
        Return _equInfo
    End Function
    ''' <summary>
    ''' The equipment's stored first reading, formatted with two decimals, shown next to the new
    ''' reading being entered.
    ''' </summary>
    Public ReadOnly Property LastReading() As String
        Get
            Return GetEquInfo.MeterReading.ToFormatedStr(2)
        End Get
    End Property
    Public ReadOnly Property LastReading2() As String
        Get
            Return GetEquInfo.MeterReading2.ToFormatedStr(2)
        End Get
    End Property

    ''' <summary>
    ''' Friend so other types in the assembly can set deltas directly without raising property
    ''' changes.
    ''' </summary>
    Friend _delta As New SmartFloat(0)
    Friend _delta2 As New SmartFloat(0)
    Private _rollOver1 As New SmartFloat(0)
    Private _rollOver2 As New SmartFloat(0)
    Public Property Delta() As String
        Get
            Return _delta.SignedText
        End Get
        Set(ByVal value As String)
            ' Unlike the other setters, this one raises PropertyHasChanged even when the value is
            ' unchanged. That way the handler always recomputes the reading from the delta.
            value = Nz(value, "0")
            If Not _delta.Equals(value) Then
                _delta.Text = value
            End If
            PropertyHasChanged("Delta")
        End Set
    End Property
    Public Property Delta2() As String
        Get
            Return _delta2.SignedText
        End Get
        Set(ByVal value As String)
            value = Nz(value, "0")
            If Not _delta2.Equals(value) Then
                _delta2.Text = value
            End If
            PropertyHasChanged("Delta2")
        End Set
    End Property

    Public Property RollOver1() As String
        Get
            Return _rollOver1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RollOver1", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _rollOver1.Equals(Value) Then
                _rollOver1.Text = Value
                PropertyHasChanged("RollOver1")
            End If
        End Set
    End Property
    Public Function SRollOver1() As SmartFloat
        Return _rollOver1
    End Function
    Public Property RollOver2() As String
        Get
            Return _rollOver2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("RollOver2", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _rollOver2.Equals(Value) Then
                _rollOver2.Text = Value
                PropertyHasChanged("RollOver2")
            End If
        End Set
    End Property
    Public Function SRollOver2() As SmartFloat
        Return _rollOver2
    End Function
    ''' <summary>
    ''' A roll-over counts only when it is both filled in and nonzero; a blank or 0 value means no
    ''' roll-over.
    ''' </summary>
    Public ReadOnly Property IsRollOver() As Boolean
        Get
            Return Not _rollOver1.IsEmpty AndAlso Not _rollOver1.Float = 0
        End Get
    End Property
    Public ReadOnly Property IsRollOver2() As Boolean
        Get
            Return Not _rollOver2.IsEmpty AndAlso Not _rollOver2.Float = 0
        End Get
    End Property
#End Region ' Business Methods

#Region " Validation Rules "
    ''' <summary>
    ''' Blank or zero readings pass. Otherwise the reading plus the roll-over must not fall below
    ''' the stored reading. Example: stored 950, new reading 30 with roll-over 1000 gives 1030 and
    ''' passes; the same reading with no roll-over gives 30 &lt; 950 and fails.
    ''' </summary>
    Private Shared Function NewReading1_Validator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim rTarget As Meter = CType(Target, Meter)
        If rTarget._meter.IsEmpty OrElse rTarget._meter.Float = 0 Then Return True
        If rTarget._meter.Float + rTarget._rollOver1.Float < rTarget.GetEquInfo.MeterReading Then
            e.Description = String.Format(ResStr("New reading value {0}: {1} must greater current value"), rTarget.GetEquInfo.MeterLab, rTarget._meter.DBzeroValue)
            Return False
        Else : Return True
        End If
    End Function

    Private Shared Function NewReading2_Validator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim rTarget As Meter = CType(Target, Meter)
        If rTarget._meter2.IsEmpty OrElse rTarget._meter2.Float = 0 Then Return True
        If rTarget._meter2.Float + rTarget._rollOver2.Float < rTarget.GetEquInfo.MeterReading2 Then
            e.Description = String.Format(ResStr("New reading value {0}: {1} must greater current value"), rTarget.GetEquInfo.MeterLab2, rTarget._meter2.DBzeroValue)
            Return False
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' The date is required and must not be earlier than the equipment's last first-meter reading
    ''' date; an equal date passes because only a strictly earlier date fails.
    ''' </summary>
    Private Shared Function NewReadingDate1_Validator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim rTarget As Meter = CType(Target, Meter)
        If rTarget._readingDate.IsEmpty Then
            e.Description = String.Format(ResStr("New reading date {0} is required"), rTarget.GetEquInfo.MeterLab)
            Return False
        ElseIf rTarget._readingDate < rTarget.GetEquInfo.SReadingDate() Then
            e.Description = String.Format(ResStr("New reading date {0}: must later than latest reading date {1}"), rTarget._readingDate.Text, rTarget.GetEquInfo.ReadingDate)
            Return False
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' Same check against the second meter's last reading date. Both date rules are registered on
    ''' ReadingDate, so one date must satisfy both meters.
    ''' </summary>
    Private Shared Function NewReadingDate2_Validator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim rTarget As Meter = CType(Target, Meter)
        If rTarget._readingDate.IsEmpty Then
            e.Description = String.Format(ResStr("New reading date {0} is required"), rTarget.GetEquInfo.MeterLab)
            Return False
        ElseIf rTarget._readingDate < rTarget.GetEquInfo.SReadingDate2 Then
            e.Description = String.Format(ResStr("New reading date {0}: must later than latest reading date 2 {1}"), rTarget._readingDate.Text, rTarget.GetEquInfo.ReadingDate2)
            Return False
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' When set, the roll-over must be strictly greater than the stored reading. Example: stored
    ''' 950 fails with a roll-over of 950 and passes with 1000.
    ''' </summary>
    Private Shared Function RollOver1_Validator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim rTarget As Meter = CType(Target, Meter)
        If rTarget._rollOver1.IsEmpty OrElse rTarget._rollOver1.Float = 0 Then Return True
        If rTarget._rollOver1.Float <= rTarget.GetEquInfo.MeterReading Then
            e.Description = String.Format(ResStr("{0} roll-over value: {1} must greater current value"), rTarget.GetEquInfo.MeterLab, rTarget._rollOver1.Float)
            Return False
        Else : Return True
        End If
    End Function

    Private Shared Function RollOver2_Validator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim rTarget As Meter = CType(Target, Meter)
        If rTarget._rollOver2.IsEmpty OrElse rTarget._rollOver2.Float = 0 Then Return True
        If rTarget._rollOver2.Float <= rTarget.GetEquInfo.MeterReading2 Then
            e.Description = String.Format(ResStr("{0} roll-over value: {1} must greater current value"), rTarget.GetEquInfo.MeterLab2, rTarget._rollOver2.Float)
            Return False
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' Rules are keyed by the property names passed to PropertyHasChanged, so the first reading's
    ''' rules use "Meter" rather than the cyl property name.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf EQUInfoList.ContainsCode, "EquNo")
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "EquNo")
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ReadingDate")
        ValidationRules.AddRule(AddressOf NewReadingDate1_Validator, "ReadingDate")
        ValidationRules.AddRule(AddressOf NewReadingDate2_Validator, "ReadingDate")
        ValidationRules.AddRule(AddressOf NewReading1_Validator, "Meter")
        ValidationRules.AddRule(AddressOf NewReading2_Validator, "Meter2")
        ValidationRules.AddRule(AddressOf RollOver1_Validator, "RollOver1")
        ValidationRules.AddRule(AddressOf RollOver2_Validator, "RollOver2")

        ' With the bidirectional flag, a change to either property of a pair rechecks the other's
        ' rules. For example, editing the reading rechecks the date rules, and editing a roll-over
        ' rechecks the reading rule that adds it in.
        ValidationRules.AddDependantProperty("ReadingDate", "EquNo", True)
        ValidationRules.AddDependantProperty("ReadingDate", "Meter", True)
        ValidationRules.AddDependantProperty("ReadingDate", "Meter2", True)
        ValidationRules.AddDependantProperty("RollOver1", "Meter", True)
        ValidationRules.AddDependantProperty("RollOver2", "Meter2", True)
        ValidationRules.AddDependantProperty("Delta", "Meter", True)
        ValidationRules.AddDependantProperty("Delta2", "Meter2", True)

    End Sub

    ''' <summary>
    ''' Registers this class's rules before the base class adds its own.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub
#End Region ' Validation Rules

#Region " Factory Methods "
    ''' <summary>
    ''' Plain constructor with no data-portal create, so the line number stays 0 and no rules have
    ''' been checked yet.
    ''' </summary>
    Public Shared Function BlankMETER() As Meter
        Return New Meter()
    End Function

    ''' <summary>
    ''' Refuses a line number that already exists in the table by throwing a security exception with
    ''' the no-access message; otherwise it creates the object through the portal, which runs
    ''' DataPortal_Create.
    ''' </summary>
    Public Shared Function NewMETER(ByVal pLineNo As Integer) As Meter
        If KeyDuplicated(pLineNo) Then
            Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("METER")))
        End If
        Return DataPortal.Create(Of Meter)(New Criteria(pLineNo))
    End Function

    ''' <summary>
    ''' CInt on the trimmed ID throws for text that is not numeric; valid text goes on to NewMETER
    ''' and its duplicate check.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As Meter
        Dim _pLineNo As Integer = CInt(ID.Trim)
        Return NewMETER(_pLineNo)
    End Function

    ''' <summary>
    ''' When no row matches, the fetch leaves the object with default values and it is not marked
    ''' old.
    ''' </summary>
    Public Shared Function GetMETER(ByVal pLineNo As Integer) As Meter
        Return DataPortal.Fetch(Of Meter)(New Criteria(pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As Meter
        Dim _pLineNo As Integer = CInt(ID.Trim)
        Return GetMETER(_pLineNo)
    End Function

    Public Shared Sub DeleteMETER(ByVal pLineNo As Integer)
        DataPortal.Delete(New Criteria(pLineNo))
    End Sub

    ''' <summary>
    ''' Rejects unchanged or invalid objects first and commits pending edits before the base save
    ''' runs the insert or update. Only a saved record with an empty record type is pushed into the
    ''' equipment meters; reset records such as those from ResetMeters are not.
    ''' </summary>
    Public Overloads Overrides Function Save() As Meter
        If Not Me.IsDirty Then Throw New ValidationException(ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then
            Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("METER")))
        End If
        Me.ApplyEdit()
        Dim _result As Meter = MyBase.Save()
        If _result._recType = "" Then
            EQUInfo.UpdateEquipmentMeters(_result)
        End If
        Return _result
    End Function
#End Region ' Factory Methods

    ''' <summary>
    ''' Copies every value but resets the line number to 0 and marks the copy new, so saving it
    ''' inserts a new record instead of updating the source.
    ''' </summary>
    Public Function CloneMETER() As Meter
        Dim _result As Meter = Clone()
        Dim _blankLineno As Integer = 0
        _result._lineNo = _blankLineno
        _result.MarkNew()
        _result.ApplyEdit()
        Return _result
    End Function
    ''' <summary>
    ''' Writes a reset record with zero readings and negated adjustments as deltas; for example,
    ''' AdjMeter1 of 1200 is stored as delta -1200. The reading fields are set directly, which
    ''' raises no property changes, so the handler cannot recompute the deltas. The "R" record type
    ''' means Save does not push these values into the equipment meters.
    ''' </summary>
    Public Shared Sub ResetMeters(ByVal AdjMeter1 As Decimal, ByVal AdjMeter2 As Decimal, ByVal pWONum As String, ByVal pEquNo As String, ByVal pResetDate As String)
        Dim theNewRecord As Meter = Meter.BlankMETER
        theNewRecord._equNo = pEquNo
        theNewRecord._meter.Float = 0
        theNewRecord._meter2.Float = 0
        theNewRecord._delta.Float = -AdjMeter1
        theNewRecord._delta2.Float = -AdjMeter2
        theNewRecord.RecType = Meter._Reset
        theNewRecord.Notes = ResStr("Reset meter")
        theNewRecord._readingDate.Text = pResetDate
        theNewRecord._woNum = pWONum
        theNewRecord.Save()
    End Sub

#Region " Data Access "

    ''' <summary>
    ''' Carries the line number through the data portal, which is why it must be serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _lineNo As Integer

        Public Sub New(ByVal pLineNo As Integer)
            Me._lineNo = pLineNo
        End Sub
    End Class

    ''' <summary>
    ''' Runs on the client; checking all rules here makes a new object report its broken rules, such
    ''' as the missing equipment number and date, immediately.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' The criteria line number is an integer, embedded directly in the SQL through the
                ' XML literal.
                cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_METER<%= _DTB %> WHERE LINE_NO = <%= criteria._lineNo %></SqlText>.Value.Trim
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    If dr.Read() Then
                        FetchObject(dr)
                        Me.MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Dates and times are stored as integers and turned into text for SmartDate and SmartTime to
    ''' parse. Trailing blanks are trimmed from the strings. Roll-over values are not read, so a
    ''' fetched record keeps zero roll-overs.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' Value properties
        Me._lineNo = dr.GetInt32("LINE_NO")
        Me._equNo = dr.GetString("EQU_NO").TrimEnd
        Me._readingDate.Text = CStr(dr.GetInt32("READING_DATE"))
        Me._readingTime.Text = CStr(dr.GetInt32("READING_TIME"))
        Me._meter.Text = CStr(dr.GetDecimal("METER"))
        Me._meter2.Text = CStr(dr.GetDecimal("METER2"))
        Me._delta.Text = CStr(dr.GetDecimal("DELTA"))
        Me._delta2.Text = CStr(dr.GetDecimal("DELTA2"))
        Me._recType = dr.GetString("REC_TYPE").TrimEnd
        Me._woNum = dr.GetString("WO_NUM").TrimEnd
        Me._taskNum = dr.GetString("TASK_NUM").TrimEnd
        Me._notes = dr.GetString("NOTES").TrimEnd
        Me._readBy = dr.GetString("READ_BY").TrimEnd
        Me._updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        Me._updated.Text = CStr(dr.GetInt32("UPDATED"))
    End Sub

    ''' <summary>
    ''' Shared across all instances, so inserts from this process run one at a time.
    ''' </summary>
    Private Shared _lockObj As New Object
    Protected Overloads Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cn As ConnectionManager = ConnectionManager.GetManager
                ' When either meter rolled over, an offset record is written first through the
                ' same connection manager, before the reading itself is inserted.
                If _rollOver1.Float <> 0D OrElse _rollOver2.Float <> 0D Then
                    Using cm1 As SqlCommand = cn.Connection.CreateSQLCommand
                        InsertNegativeRollOver(cm1)
                    End Using
                End If
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = String.Format("velvatix_EAM_METER{0}_InsertUpdate", _DTB)

                    cm.Parameters.AddWithValue("@METER", _meter.DBzeroValue)
                    cm.Parameters.AddWithValue("@METER2", _meter2.DBzeroValue)
                    cm.Parameters.AddWithValue("@DELTA", _delta.DBzeroValue)
                    cm.Parameters.AddWithValue("@DELTA2", _delta2.DBzeroValue)
                    cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
                    cm.Parameters.AddWithValue("@REC_TYPE", _recType.Trim)

                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the offset record with zero readings and the roll-over values negated as deltas,
    ''' typed as a reset. Example: roll-over 1 of 1000 and roll-over 2 of 0 give DELTA -1000 and
    ''' DELTA2 0.
    ''' </summary>
    Private Sub InsertNegativeRollOver(ByVal cm As SqlCommand)
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = String.Format("velvatix_EAM_METER{0}_InsertUpdate", _DTB)

        If _rollOver1.Float <> 0D Then
            cm.Parameters.AddWithValue("@METER", 0)
            cm.Parameters.AddWithValue("@DELTA", _rollOver1.DBzeroValue * -1)
        Else
            cm.Parameters.AddWithValue("@METER", 0)
            cm.Parameters.AddWithValue("@DELTA", 0)
        End If
        If _rollOver2.Float <> 0D Then
            cm.Parameters.AddWithValue("@METER2", 0)
            cm.Parameters.AddWithValue("@DELTA2", _rollOver2.DBzeroValue * -1)
        Else
            cm.Parameters.AddWithValue("@METER2", 0)
            cm.Parameters.AddWithValue("@DELTA2", 0)
        End If

        cm.Parameters.AddWithValue("@NOTES", "Roll over offset")
        cm.Parameters.AddWithValue("@REC_TYPE", _Reset)

        AddInsertParameters(cm)
        cm.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Shared by the reading and the offset record, so both carry the same line number, equipment,
    ''' date, time and work order. The updater comes from the current context user and the stamp is
    ''' today's date, not the UpdatedBy and Updated values.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
        cm.Parameters.AddWithValue("@EQU_NO", _equNo.Trim)
        cm.Parameters.AddWithValue("@READING_DATE", _readingDate.DBValue)
        cm.Parameters.AddWithValue("@READING_TIME", _readingTime.DBValue)
        cm.Parameters.AddWithValue("@WO_NUM", _woNum.Trim)
        cm.Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim)
        cm.Parameters.AddWithValue("@READ_BY", _readBy.Trim)
        cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
    End Sub

    ''' <summary>
    ''' One stored procedure handles both insert and update, so an update reuses the insert path,
    ''' including any roll-over offset record.
    ''' </summary>
    Protected Overloads Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes by this object's own line number through the same SQL as the shared delete.
    ''' </summary>
    Protected Overloads Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = <SqlText>DELETE velvatix_EAM_METER<%= _DTB %> WHERE LINE_NO = <%= criteria._lineNo %></SqlText>.Value.Trim
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region ' Data Access

#Region " KeyDuplicated / StoredProcedure "
    ''' <summary>
    ''' Converts the text key with the ToInteger extension before the duplicate check.
    ''' </summary>
    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
        Return KeyDuplicated(pLineNo.ToInteger)
    End Function
    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
        ' The table suffix here comes from the current business-entity code in the context; the
        ' count is compared against zero.
        Dim selectStr As String = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_METER<%= velvatixContext.CurrentBECode %> WHERE LINE_NO = <%= pLineNo %></SqlText>.Value.Trim()
        Return SQLCommander.GetScalarInteger(selectStr, "") > 0
    End Function
#End Region 'KeyDuplicated


#Region "IGenPartObject"
    ''' <summary>
    ''' The new ID is ignored; the clone always gets line number 0 from CloneMETER.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneMETER()
    End Function
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return StandardReferenceCommands()
    End Function
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(Meter).ToString
    End Function
    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(Meter).ToString.Leaf
    End Function
    ''' <summary>
    ''' Returns no query list for this type.
    ''' </summary>
    Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' After deserialization the event wiring is re-attached here, because the handler must run for
    ''' reading and delta to stay in step.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        AddHandler Me.PropertyChanged, AddressOf Meter_PropertyChanged
    End Sub

    ''' <summary>
    ''' Keeps reading and delta consistent. Changing the reading or roll-over sets delta = reading +
    ''' roll-over - stored reading; for example, 30 + 1000 - 950 = 80. Changing the delta rebuilds
    ''' the reading: 80 + 950 = 1030, which is at least the roll-over of 1000, so the reading
    ''' becomes 30. Values are written to the fields directly, so no further change events fire and
    ''' no loop occurs.
    ''' </summary>
    Private Sub Meter_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            Dim _PropName As String = e.PropertyName
            If _PropName = "Meter" OrElse _PropName = "RollOver1" Then
                If _meter.IsEmpty Then
                    _delta.Float = 0D
                Else : _delta.Float = _meter.Float + _rollOver1.Float - GetEquInfo.MeterReading
                End If
            ElseIf _PropName = "Meter2" OrElse _PropName = "RollOver2" Then
                If _meter2.IsEmpty Then
                    _delta2.Float = 0D
                Else : _delta2.Float = _meter2.Float + _rollOver2.Float - GetEquInfo.MeterReading2
                End If
            ElseIf _PropName = "Delta" Then
                Dim _AdjReading As Decimal = _delta.Float + GetEquInfo.MeterReading
                If _AdjReading >= _rollOver1.Float Then
                    _meter.Float = _AdjReading - _rollOver1.Float
                Else : _meter.Float = _AdjReading
                End If
            ElseIf _PropName = "Delta2" Then
                Dim _AdjReading2 As Decimal = _delta2.Float + GetEquInfo.MeterReading2
                If _AdjReading2 >= _rollOver2.Float Then
                    _meter2.Float = _AdjReading2 - _rollOver2.Float
                Else : _meter2.Float = _AdjReading2
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed. For example, a failed equipment lookup leaves the
            ' readings and deltas as they were instead of breaking the edit.
            TextLogger.Log(ex)
        End Try
    End Sub
End Class
End Namespace
