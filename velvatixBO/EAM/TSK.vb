' Represents one task row of the work-order table as a CSLA editable business object, keyed by
' work order number plus task number and written as "wo:task" in string IDs. Shared factories go
' either through the CSLA data portal (create, fetch, delete, and Save, which ends in
' DataPortal_Insert or DataPortal_Update) or build child objects directly for a parent WO. That
' parent later calls Insert, Update or DeleteSelf on its own connection. Property setters turn
' Nothing into an empty string and mark the object dirty through PropertyHasChanged, and a
' ConvCode change refreshes the conversion rate through a PropertyChanged handler attached on the
' first change. Completing or cancelling a task bypasses Save and issues a direct UPDATE that only
' touches rows not already finished.
Imports System.Data.SqlClient
Imports System.Security
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Data
Imports Csla.Validation

Namespace EAM

<Serializable()> _
Partial Public Class TSK
    Inherits Csla.BusinessBase(Of TSK)
    Implements IComparable


    REM Fields EAM_WO Table

    Friend _DTB As String
    REM REGION PURE DATA *****************************************
    Friend _taskNum As String
    ''' <summary>
    ''' _woNum and _taskNum together form the identity returned by GetIdValue and the WHERE key of
    ''' every fetch, delete and status update; FetchObject loads both with trailing blanks removed.
    ''' </summary>
    Friend _woNum As String

    ''' <summary>
    ''' Kept as SmartInt32 but exposed only as text through WoSequence; FetchObject fills it from an
    ''' integer column and both parameter builders send its DBValue.
    ''' </summary>
    Friend _woSequence As SmartInt32
    Private _parentWo As String
    ''' <summary>
    ''' _status, _statusDate and _statusTime have no setters; FetchObject, MarkTaskAsActual and the
    ''' complete/cancel methods assign them directly without PropertyHasChanged, so those changes
    ''' alone do not make the object dirty.
    ''' </summary>
    Private _status As String
    Private _statusDate As SmartDate
    Private _statusTime As SmartTime

    Private _descriptn As String

    ' User inputs
    Friend _outLabCost As SmartFloat
    Friend _outMatCost As SmartFloat
    Friend _outToolCost As SmartFloat
    Friend _equNo As String
    ''' <summary>
    ''' Read-only to callers; loaded by FetchObject and sent back on every insert, where the child
    ''' path passes it through Nz together with the parent's location.
    ''' </summary>
    Friend _location As String

    REM Updated / Update By
    Private _updated As SmartDate
    ''' <summary>
    ''' _updatedBy is loaded from the row and re-sent by the child insert path, while the standalone
    ''' insert sends the current user code instead; both paths send Date.Now for UPDATED, not
    ''' _updated.
    ''' </summary>
    Private _updatedBy As String

    ''' <summary>
    ''' Edited as text through EstDuration; SEstDuration hands out the typed SmartDuration, and
    ''' FetchObject loads it from a decimal column converted with CStr.
    ''' </summary>
    Private _estDuration As SmartDuration
    Private _targComplDate As SmartDate
    Private _targStartDate As SmartDate

    'Duration
    Private _actStart As SmartDate
    ''' <summary>
    ''' The actual and scheduled start/finish fields are read from DateTime columns and written with
    ''' DBValueTime, unlike the other SmartDate fields, which are read from integer columns and
    ''' written with DBValue.
    ''' </summary>
    Private _actFinish As SmartDate
    Private _schedStart As SmartDate
    Private _schedFinish As SmartDate


    REM _3NcWoX NOT CLEAR
    Private _ncWo0 As String
    ''' <summary>
    ''' Ten text slots that map one-to-one to the NC_WO0 to NC_WO9 columns; they are trimmed on
    ''' write and lose trailing blanks on read.
    ''' </summary>
    Private _ncWo1 As String
    Private _ncWo2 As String
    Private _ncWo3 As String
    Private _ncWo4 As String
    Private _ncWo5 As String
    Private _ncWo6 As String
    Private _ncWo7 As String
    Private _ncWo8 As String
    Private _ncWo9 As String
    ' CM Not Completed Task

    Private _measurementValue As SmartFloat
    ''' <summary>
    ''' Read from an integer column like the status and target dates, so it round-trips through
    ''' SmartDate.Text and DBValue rather than DBValueTime.
    ''' </summary>
    Private _measureDate As SmartDate
    Private _observation As String
    Private _pointNum As String

    ' Only for EAM53
    Private _ctrNo As String
    ''' <summary>
    ''' _convRate is recalculated from the converter list whenever ConvCode changes (see
    ''' WPL_PropertyChanged), and it can also be typed directly through ConvRate.
    ''' </summary>
    Private _convCode As String
    Private _convRate As SmartFloat
    Private _vendor As String

    'Extend Fields
    Private _woExtDesc1 As String
    Private _woExtDesc2 As String
    Private _woExtDesc3 As String
    Private _woExtDesc4 As String
    Private _woExtDesc5 As String
    ''' <summary>
    ''' The five extension dates follow the integer-column SmartDate pattern; the five extension
    ''' values are plain Decimals with no text conversion.
    ''' </summary>
    Private _woExtDate1 As SmartDate
    Private _woExtDate2 As SmartDate
    Private _woExtDate3 As SmartDate
    Private _woExtDate4 As SmartDate
    Private _woExtDate5 As SmartDate
    Private _woExtVal1 As Decimal
    Private _woExtVal2 As Decimal
    Private _woExtVal3 As Decimal
    Private _woExtVal4 As Decimal
    Private _woExtVal5 As Decimal
    Private _woNotes As String
    Private _workType As String ' [WO0_WORK_TYPE]
    REM ENDREGION

    Private Shared _lockObj As New Object

    REM PROPERTIES _3NEW_CHANGES EAM_WO

#Region "PROPERTIES _3NEWCHANGES EAM_WO"


    ''' <summary>
    ''' DataObjectField(True) flags WoNum and TaskNum as key fields for data-bound tooling; both are
    ''' read-only because the key only changes through the factories, CloneTSK or a fetch.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True)> _
    Public ReadOnly Property WoNum() As String
        Get
            Return _woNum
        End Get
    End Property
    <System.ComponentModel.DataObjectField(True)> _
    Public ReadOnly Property TaskNum() As String
        Get
            Return _taskNum
        End Get
    End Property

    ''' <summary>
    ''' Returns the text form of the sequence; there is no setter, so the value comes only from the
    ''' database row.
    ''' </summary>
    Public ReadOnly Property WoSequence() As String
        Get
            Return _woSequence.Text
        End Get
    End Property

    Public Property ParentWo() As String
        Get
            Return _parentWo
        End Get
        Set(ByVal value As String)
            ' Every string setter follows this pattern: CanWriteProperty(True) makes CSLA throw
            ' when the current user may not write this property, Nothing becomes an empty string,
            ' and only a real change calls PropertyHasChanged, which marks the object dirty,
            ' re-runs this property's rules and raises PropertyChanged.
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            ' Equals is called on the field itself, so the field must already hold a string;
            ' assigning the same value again leaves IsDirty unchanged.
            If Not _parentWo.Equals(value) Then
                _parentWo = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property Status() As String
        Get
            Return _status
        End Get
    End Property

    ''' <summary>
    ''' Status date and time are exposed only as text built by their Smart types, because they are
    ''' set by the status methods and never by callers.
    ''' </summary>
    Public ReadOnly Property StatusDate() As String
        Get
            Return _statusDate.Text
        End Get
    End Property

    Public ReadOnly Property StatusTime() As String
        Get
            Return _statusTime.Text
        End Get
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property OutLabCost() As String
        Get
            Return _outLabCost.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            ' For Smart-typed fields the comparison is the Smart type's Equals against the raw
            ' string, and the assignment goes through .Text, so what gets stored is whatever the
            ' type makes of that text.
            If Not _outLabCost.Equals(value) Then
                _outLabCost.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property OutMatCost() As String
        Get
            Return _outMatCost.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _outMatCost.Equals(value) Then
                _outMatCost.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property OutToolCost() As String
        Get
            Return _outToolCost.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _outToolCost.Equals(value) Then
                _outToolCost.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property EquNo() As String
        Get
            Return _equNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _equNo.Equals(value) Then
                _equNo = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property Location() As String
        Get
            Return _location
        End Get
    End Property

    Public Property EstDuration() As String
        Get
            Return _estDuration.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _estDuration.Equals(value) Then
                _estDuration.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gives callers the typed duration rather than its text form, for example to do arithmetic; it
    ''' shares the same field as EstDuration.
    ''' </summary>
    Public ReadOnly Property SEstDuration() As SmartDuration
        Get
            Return _estDuration
        End Get
    End Property

    Public Property TargComplDate() As String
        Get
            Return _targComplDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _targComplDate.Equals(value) Then
                _targComplDate.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property TargStartDate() As String
        Get
            Return _targStartDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _targStartDate.Equals(value) Then
                _targStartDate.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property ActStart() As String
        Get
            Return _actStart.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _actStart.Equals(value) Then
                _actStart.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Derived from the actual start date through ToSunPeriod on every read; it has no backing
    ''' field, so it follows ActStart automatically.
    ''' </summary>
    Public ReadOnly Property ActPeriod() As String
        Get
            Return _actStart.Date.ToSunPeriod
        End Get
    End Property

    Public Property ActFinish() As String
        Get
            Return _actFinish.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _actFinish.Equals(value) Then
                _actFinish.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property SchedStart() As String
        Get
            Return _schedStart.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _schedStart.Equals(value) Then
                _schedStart.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property SchedFinish() As String
        Get
            Return _schedFinish.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _schedFinish.Equals(value) Then
                _schedFinish.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property MeasurementValue() As String
        Get
            Return _measurementValue.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _measurementValue.Equals(value) Then
                _measurementValue.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property MeasureDate() As String
        Get
            Return _measureDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _measureDate.Equals(value) Then
                _measureDate.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Observation() As String
        Get
            Return _observation
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _observation.Equals(value) Then
                _observation = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property PointNum() As String
        Get
            Return _pointNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _pointNum.Equals(value) Then
                _pointNum = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo0() As String
        Get
            Return _ncWo0
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo0.Equals(value) Then
                _ncWo0 = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Public Property NcWo1() As String
        Get
            Return _ncWo1
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo1.Equals(value) Then
                _ncWo1 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo2() As String
        Get
            Return _ncWo2
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo2.Equals(value) Then
                _ncWo2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo3() As String
        Get
            Return _ncWo3
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo3.Equals(value) Then
                _ncWo3 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo4() As String
        Get
            Return _ncWo4
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo4.Equals(value) Then
                _ncWo4 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo5() As String
        Get
            Return _ncWo5
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo5.Equals(value) Then
                _ncWo5 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo6() As String
        Get
            Return _ncWo6
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo6.Equals(value) Then
                _ncWo6 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo7() As String
        Get
            Return _ncWo7
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo7.Equals(value) Then
                _ncWo7 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo8() As String
        Get
            Return _ncWo8
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo8.Equals(value) Then
                _ncWo8 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property NcWo9() As String
        Get
            Return _ncWo9
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ncWo9.Equals(value) Then
                _ncWo9 = value
                PropertyHasChanged()
            End If
        End Set
    End Property


    Public Property CtrNo() As String
        Get
            Return _ctrNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _ctrNo.Equals(value) Then
                _ctrNo = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Public Property ConvRate() As String
        Get
            ' The getter returns the rate formatted by ToDec5Str from the Float value, not the
            ' text last typed, so a typed value comes back in that fixed format.
            Return _convRate.Float.ToDec5Str
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            ' Typing a rate stores it directly; note that a later ConvCode change overwrites it
            ' with the converter's default rate.
            If Not _convRate.Equals(value) Then
                _convRate.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Public Property Vendor() As String
        Get
            Return _vendor
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _vendor.Equals(value) Then
                _vendor = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDesc1() As String
        Get
            Return _woExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDesc1.Equals(value) Then
                _woExtDesc1 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDesc2() As String
        Get
            Return _woExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDesc2.Equals(value) Then
                _woExtDesc2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDesc3() As String
        Get
            Return _woExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDesc3.Equals(value) Then
                _woExtDesc3 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDesc4() As String
        Get
            Return _woExtDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDesc4.Equals(value) Then
                _woExtDesc4 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDesc5() As String
        Get
            Return _woExtDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDesc5.Equals(value) Then
                _woExtDesc5 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDate1() As String
        Get
            Return _woExtDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDate1.Equals(value) Then
                _woExtDate1.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDate2() As String
        Get
            Return _woExtDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDate2.Equals(value) Then
                _woExtDate2.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDate3() As String
        Get
            Return _woExtDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDate3.Equals(value) Then
                _woExtDate3.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDate4() As String
        Get
            Return _woExtDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDate4.Equals(value) Then
                _woExtDate4.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtDate5() As String
        Get
            Return _woExtDate5.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woExtDate5.Equals(value) Then
                _woExtDate5.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtVal1() As Decimal
        Get
            Return _woExtVal1
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            ' Decimal setters skip the Nothing check because a value type cannot be Nothing; an
            ' equal value does not mark the object dirty.
            If Not _woExtVal1.Equals(value) Then
                _woExtVal1 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtVal2() As Decimal
        Get
            Return _woExtVal2
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _woExtVal2.Equals(value) Then
                _woExtVal2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtVal3() As Decimal
        Get
            Return _woExtVal3
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _woExtVal3.Equals(value) Then
                _woExtVal3 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtVal4() As Decimal
        Get
            Return _woExtVal4
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _woExtVal4.Equals(value) Then
                _woExtVal4 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoExtVal5() As Decimal
        Get
            Return _woExtVal5
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty(True)
            If Not _woExtVal5.Equals(value) Then
                _woExtVal5 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property WoNotes() As String
        Get
            Return _woNotes
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woNotes.Equals(value) Then
                _woNotes = value
                PropertyHasChanged()
            End If
        End Set
    End Property


#End Region


    Protected Overrides Function GetIdValue() As Object
        ' Builds the "wo:task" identity, for example "WO100:T5"; GetBO, Exists and CloneTSK parse
        ' the same format back into its two parts.
        Return String.Format("{0}:{1}", _woNum, _taskNum)
    End Function

    ''' <summary>
    ''' Orders tasks by work order number only; the task part of the other object's string form is
    ''' ignored, so two tasks of the same order compare as equal.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim ID As String = _woNum.Trim
        ' Relies on the argument's string form starting with the work order number followed by an
        ' optional ":task" part; a Nothing argument throws here.
        Dim idObj As String = IDObject.ToString
        ' Split on ':' keeps only the first part, so "WO100:T5" yields "WO100" and a plain "WO100"
        ' yields itself.
        Dim idNew As String = idObj.Split(":"c)(0).Trim

        ' Uses the VB string comparison operators on the trimmed values, so the order follows the
        ' project's Option Compare setting.
        If ID < idNew Then
            Return -1
        ElseIf ID > idNew Then
            Return 1
        End If
        Return 0
    End Function


#Region " Validation Rules "

    ''' <summary>
    ''' Public entry point to re-run every registered rule, for example after fields were assigned
    ''' directly rather than through setters.
    ''' </summary>
    Public Sub CheckRules()
        ValidationRules.CheckRules()
    End Sub


    Private Sub AddSharedCommonRules()
        ' ValidationRule handlers
    End Sub

    ''' <summary>
    ''' Add ValidationRules
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub AddBusinessRules()
        ' ValidationRule handlers
        AddSharedCommonRules()

        ' Rules are driven by the class schema rather than hard-coded, so adding a required flag,
        ' regex or catalog mapping to a field's schema entry adds its rule here without code
        ' changes.
        For Each clsFld In ClassSchema(Of TSK)._fieldList

            If clsFld.Required Then
                ' Priority 0 runs first; CSLA runs the rules of a property in ascending priority,
                ' and with its default settings a broken rule at one level stops the
                ' higher-numbered ones, so an empty required field is not also reported for regex
                ' or lookup.
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, clsFld.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(clsFld.RegexPattern) Then
                ' The pattern comes from the schema entry and is wrapped in RegExRuleArgs so
                ' RegExMatch knows both the property and the expression.
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(clsFld.FieldName, clsFld.RegexPattern), 1)
            End If
            Dim catMap As CATMAPInfo = Nothing
            ' Only fields that have a catalog mapping get the lookup rule, which checks the value
            ' against live codes at priority 2, after format checks.
            If CATMAPInfoList.ContainsCode(clsFld.FieldName, catMap) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, clsFld.FieldName, 2)
            End If
        Next

        ' Calling the base last keeps any rules that the base class registers in addition to the
        ' schema rules.
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function BlankTSK() As TSK
        ' Returns a plain instance without the data portal, so no key is set, no rules have run
        ' and no duplicate check is done.
        Return New TSK()
    End Function


    Public Shared Function NewBO(ByVal ID As String) As TSK
        ' The pattern matches either the text before the first ':' or any run after a ':', so for
        ' "WO100:T5" the first match is "WO100".
        Dim idelms As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString()
        ' NextMatch gives the second segment, "T5" in the example; with no ':' there is no second
        ' match and the task number becomes an empty string. Unlike GetBO, neither part is trimmed
        ' here.
        Dim taskNum As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        Return NewTSK(idelms, taskNum)
    End Function

    Public Shared Function NewTSK(ByVal pWoNum As String, ByVal pTaskNum As String) As TSK
        ' Refuses to create a task whose key already exists, raising a security exception with the
        ' NOACCESS resource text formatted with the TSK label.
        If KeyDuplicated(pWoNum, pTaskNum) Then Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("TSK")))
        ' Goes through the data portal so DataPortal_Create sets the key and runs the rules before
        ' the caller sees the object.
        Return DataPortal.Create(Of TSK)(New Criteria(pWoNum, pTaskNum))
    End Function

    Public Shared Function GetTSK(ByVal pWoNum As String, ByVal pTaskNum As String) As TSK
        ' Fetches through the data portal; if no row matches, the object comes back unloaded and
        ' still flagged as new (see DataPortal_Fetch).
        Return DataPortal.Fetch(Of TSK)(New Criteria(pWoNum, pTaskNum))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As TSK
        ' Same pattern as NewBO; "WO100:T5" yields the matches "WO100" and "T5", which are trimmed
        ' before the fetch.
        Dim Parametros As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pWoNum As String = Parametros.Item(0).Value.Trim
        ' Item(1) requires a second match, so an ID without ':' throws here rather than fetching
        ' anything.
        Dim pTaskNum As String = Parametros.Item(1).Value.Trim
        Return GetTSK(pWoNum, pTaskNum)
    End Function
    Public Shared Sub DeleteTSK(ByVal pWoNum As String, ByVal pTaskNum As String)
        ' Deletes by key through the data portal, which reaches DataPortal_Delete without loading
        ' the object first.
        DataPortal.Delete(New Criteria(pWoNum, pTaskNum))
    End Sub

    Public Overloads Overrides Function Save() As TSK
        ' Checks dirtiness before validity, so an unchanged object reports NOTDIRTY even when it
        ' also has broken rules.
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("TSK")))

        ' ApplyEdit commits any open BeginEdit level so that the saved copy and the caller's state
        ' agree.
        ApplyEdit()

        ' The base Save picks DataPortal_Insert, DataPortal_Update or DataPortal_DeleteSelf from
        ' the object's new and deleted flags; the caller must use the returned object.
        Return MyBase.Save
    End Function

    Public Function CloneTSK(ByVal ID As String) As TSK
        ' The base Clone gives a separate copy of this object, whose key is then replaced so the
        ' copy can be saved as a different task.
        Dim obj As TSK = MyBase.Clone
        ' Parses "wo:task" like GetBO, so the ID needs a ':' and both parts are trimmed.
        Dim Parametros As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pWoNum As String = Parametros.Item(0).Value.Trim
        Dim pTaskNum As String = Parametros.Item(1).Value.Trim

        ' Assigns the key fields directly, bypassing the read-only properties; no duplicate-key
        ' check is done, unlike NewTSK.
        obj._woNum = pWoNum
        obj._taskNum = pTaskNum

        ' MarkNew makes the next save take the insert path for the new key instead of updating the
        ' source row.
        obj.MarkNew()
        obj.ApplyEdit()

        Return obj
    End Function

    Friend Shared Function NewChildTSK(ByVal pWoNum As String, ByVal pTaskNum As String) As TSK
        ' Child creation skips the data portal and the duplicate check; the parent WO is expected
        ' to save it later through Insert.
        Dim obj As TSK = New TSK(pTaskNum)
        obj._woNum = pWoNum
        Return obj
    End Function

    Friend Shared Function GetChildTSK(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As TSK
        ' Builds the child from the current reader row; SuppressValidation is passed on to the
        ' constructor.
        Return New TSK(dr, SuppressValidation)
    End Function

    Friend Sub SetAsNew()
        ' Lets code in the same assembly mark an object as new, so its next save inserts again.
        MarkNew()
    End Sub

#End Region '    " Factory Methods "


#Region " Data Access "


    ''' <summary>
    ''' Serializable so it can travel through the data portal; its fields start empty, and the
    ''' queries still map Nothing to an empty string.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _woNum As String = String.Empty
        Public _taskNum As String = String.Empty
        Public Sub New(ByVal pWoNum As String, ByVal pTaskNum As String)
            _woNum = pWoNum
            _taskNum = pTaskNum
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client side of the data portal, since no database access is
    ''' needed here.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _woNum = criteria._woNum
        _taskNum = criteria._taskNum

        ' Checking rules right after the key is set means a new object already shows its broken
        ' required fields before any edit.
        ValidationRules.CheckRules()
    End Sub


    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' The table name is the base name plus _DTB, so _DTB must hold the right suffix
                ' before fetching; the key values go in as parameters.
                cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_WO<%= _DTB %> WHERE WO_NUM=@WO_NUM AND TASK_NUM=@TASK_NUM </SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@WO_NUM", If(criteria._woNum, String.Empty))
                cm.Parameters.AddWithValue("@TASK_NUM", If(criteria._taskNum, String.Empty))

                Using dr = New SafeDataReader(cm.ExecuteReader)
                    ' Only the first row is read; if none matches, FetchObject and MarkOld are
                    ' skipped and the object stays in its created state.
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub


    Protected Overrides Sub DataPortal_Insert()
        ' The shared lock means that inside one process only one insert or update at a time runs
        ' the stored procedure, across all TSK instances.
        SyncLock _lockObj
            Using cn = ConnectionManager.GetManager
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    ' The same stored procedure, named with the _DTB suffix, serves both insert
                    ' and update, since DataPortal_Update calls this method.
                    cm.CommandText = <script>velvatix_EAM_WO1<%= _DTB %>_InsertUpdate</script>.Value.Trim
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Parameter set for the standalone path; every column this object does not hold is sent as an
    ''' empty string or zero, since there is no parent WO to copy from.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@WO_NUM", _woNum)
        ' The task number is trimmed, while the work order number, equipment and location go out
        ' as stored.
        cm.Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim())
        cm.Parameters.AddWithValue("@WO_SEQUENCE", _woSequence.DBValue)
        cm.Parameters.AddWithValue("@HAS_FOLOWUP", String.Empty)
        cm.Parameters.AddWithValue("@FOLLOWUP_FROM_WO", String.Empty)
        cm.Parameters.AddWithValue("@PARENT_WO", _parentWo.Trim)
        cm.Parameters.AddWithValue("@STATUS", _status.Trim)
        cm.Parameters.AddWithValue("@STATUS_DATE", _statusDate.DBValue)
        cm.Parameters.AddWithValue("@STATUS_TIME", _statusTime.DBValue)
        cm.Parameters.AddWithValue("@WORK_TYPE", String.Empty)
        cm.Parameters.AddWithValue("@LEAD_CRAFT", String.Empty)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@EQU_NO", _equNo)
        cm.Parameters.AddWithValue("@LOCATION", _location)
        cm.Parameters.AddWithValue("@JOB_PLAN_NO", String.Empty)
        cm.Parameters.AddWithValue("@FAIL_DATE", 0)
        ' UPDATED is always the server's current time at save, not the value loaded from the row.
        cm.Parameters.AddWithValue("@UPDATED", Date.Now)
        ' The standalone path records the current user as the updater; the child path re-sends the
        ' loaded _updatedBy instead.
        cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)

        cm.Parameters.AddWithValue("@EST_DURATION", _estDuration.DBValue)
        cm.Parameters.AddWithValue("@EST_LAB_HRS", 0)
        cm.Parameters.AddWithValue("@EST_MAT_COST", 0)
        cm.Parameters.AddWithValue("@EST_LAB_COST", 0)
        cm.Parameters.AddWithValue("@EST_TOOL_COST", 0)
        cm.Parameters.AddWithValue("@PM_NUM", String.Empty)

        cm.Parameters.AddWithValue("@ACT_LAB_HRS", 0)
        cm.Parameters.AddWithValue("@ACT_MAT_COST", 0)
        cm.Parameters.AddWithValue("@ACT_TOOL_COST", 0)
        cm.Parameters.AddWithValue("@HAS_CHILDREN", String.Empty)

        cm.Parameters.AddWithValue("@OUT_LAB_COST", _outLabCost.DBValue)
        cm.Parameters.AddWithValue("@OUT_MAT_COST", _outMatCost.DBValue)
        cm.Parameters.AddWithValue("@OUT_TOOL_COST", _outToolCost.DBValue)
        cm.Parameters.AddWithValue("@HISTORY_FLAG", String.Empty)
        cm.Parameters.AddWithValue("@CTR_NO", _ctrNo.Trim)

        cm.Parameters.AddWithValue("@WO_PRIORITY", String.Empty)
        cm.Parameters.AddWithValue("@TARG_COMPL_DATE", _targComplDate.DBValue)
        cm.Parameters.AddWithValue("@TARG_START_DATE", _targStartDate.DBValue)

        ' The start and finish fields use DBValueTime, keeping the time of day that their DateTime
        ' columns hold.
        cm.Parameters.AddWithValue("@ACT_START", _actStart.DBValueTime)
        cm.Parameters.AddWithValue("@ACT_FINISH", _actFinish.DBValueTime)
        cm.Parameters.AddWithValue("@SCHED_START", _schedStart.DBValueTime)
        cm.Parameters.AddWithValue("@SCHED_FINISH", _schedFinish.DBValueTime)
        cm.Parameters.AddWithValue("@CREW_ID", String.Empty)
        cm.Parameters.AddWithValue("@SUPERVISOR", String.Empty)
        cm.Parameters.AddWithValue("@INSPECTOR", String.Empty)

        cm.Parameters.AddWithValue("@NC_WO0", _ncWo0.Trim)
        cm.Parameters.AddWithValue("@NC_WO1", _ncWo1.Trim)
        cm.Parameters.AddWithValue("@NC_WO2", _ncWo2.Trim)
        cm.Parameters.AddWithValue("@NC_WO3", _ncWo3.Trim)
        cm.Parameters.AddWithValue("@NC_WO4", _ncWo4.Trim)
        cm.Parameters.AddWithValue("@NC_WO5", _ncWo5.Trim)
        cm.Parameters.AddWithValue("@NC_WO6", _ncWo6.Trim)
        cm.Parameters.AddWithValue("@NC_WO7", _ncWo7.Trim)
        cm.Parameters.AddWithValue("@NC_WO8", _ncWo8.Trim)
        cm.Parameters.AddWithValue("@NC_WO9", _ncWo9.Trim)

        cm.Parameters.AddWithValue("@PM_DUEDATE", 0)
        cm.Parameters.AddWithValue("@PM_EXT_DUEDATE", 0)
        cm.Parameters.AddWithValue("@PM_NEXT_DUEDATE", 0)

        cm.Parameters.AddWithValue("@MEASUREMENT_VALUE", _measurementValue.DBValue)
        cm.Parameters.AddWithValue("@MEASURE_DATE", _measureDate.DBValue)
        cm.Parameters.AddWithValue("@OBSERVATION", _observation.Trim)

        cm.Parameters.AddWithValue("@POINT_NUM", _pointNum.Trim)
        cm.Parameters.AddWithValue("@GENERATED_FOR_PO", String.Empty)
        cm.Parameters.AddWithValue("@WO_EXT_DESC1", _woExtDesc1.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC2", _woExtDesc2.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC3", _woExtDesc3.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC4", _woExtDesc4.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC5", _woExtDesc5.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DATE1", _woExtDate1.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_DATE2", _woExtDate2.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_DATE3", _woExtDate3.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_DATE4", _woExtDate4.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_DATE5", _woExtDate5.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_VAL1", _woExtVal1)
        cm.Parameters.AddWithValue("@WO_EXT_VAL2", _woExtVal2)
        cm.Parameters.AddWithValue("@WO_EXT_VAL3", _woExtVal3)
        cm.Parameters.AddWithValue("@WO_EXT_VAL4", _woExtVal4)
        cm.Parameters.AddWithValue("@WO_EXT_VAL5", _woExtVal5)
        cm.Parameters.AddWithValue("@WO_NOTES", _woNotes.Trim)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate.DBValue)
        cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
        cm.Parameters.AddWithValue("@REPORTED_BY", String.Empty)
        ' Reported date and time go out as DBNull here, while the child path sends 0 for the same
        ' parameters.
        cm.Parameters.AddWithValue("@REPORTED_DATE", DBNull.Value)
        cm.Parameters.AddWithValue("@REPORTED_TIME", DBNull.Value)
    End Sub


    Protected Overrides Sub DataPortal_Update()
        ' Update and insert share one path, so the stored procedure gets the full row every time.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Builds criteria from the current key so a deleted object is removed through the same SQL
        ' as a delete by key.
        DataPortal_Delete(New Criteria(_woNum, _taskNum))
    End Sub


    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' Uses the _DTB suffix like the fetch and insert, so all three target the same
                ' table only while _DTB is unchanged.
                cm.CommandText = <SqlText>DELETE velvatix_EAM_WO<%= _DTB %> WHERE WO_NUM=@WO_NUM AND TASK_NUM=@TASK_NUM</SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@WO_NUM", If(criteria._woNum, String.Empty))
                cm.Parameters.AddWithValue("@TASK_NUM", If(criteria._taskNum, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Loads a row and marks the object old, so the next save goes through the update path.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        FetchObject(dr)
        MarkOld()
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' TrimEnd removes trailing blanks from every string column, while the writers trim both
        ' ends, so values with leading blanks also change on a round trip.
        _woNum = dr.GetString("WO_NUM").TrimEnd
        _taskNum = dr.GetString("TASK_NUM").TrimEnd
        _woSequence.Text = dr.GetInt32("WO_SEQUENCE")
        _parentWo = dr.GetString("PARENT_WO").TrimEnd
        _status = dr.GetString("STATUS").TrimEnd
        ' Integer date and time columns are assigned to the Smart types' Text, which turns the
        ' number into their own date form.
        _statusDate.Text = dr.GetInt32("STATUS_DATE")
        _statusTime.Text = dr.GetInt32("STATUS_TIME")
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _equNo = dr.GetString("EQU_NO").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd

        ' UPDATED is read as a DateTime and kept in _updated, which nothing shown sends back to
        ' the database.
        _updated.Date = dr.GetDateTime("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd

        ' The decimal duration is passed through CStr because SmartDuration is filled from text.
        _estDuration.Text = CStr(dr.GetDecimal("EST_DURATION"))

        _outLabCost.Text = dr.GetDecimal("OUT_LAB_COST")
        _outMatCost.Text = dr.GetDecimal("OUT_MAT_COST")
        _outToolCost.Text = dr.GetDecimal("OUT_TOOL_COST")

        _ctrNo = dr.GetString("CTR_NO").TrimEnd
        _targComplDate.Text = dr.GetInt32("TARG_COMPL_DATE")
        _targStartDate.Text = dr.GetInt32("TARG_START_DATE")


        ' These four columns are read as DateTime, in contrast to the integer date columns above.
        _actStart.Date = dr.GetDateTime("ACT_START")
        _actFinish.Date = dr.GetDateTime("ACT_FINISH")
        _schedStart.Date = dr.GetDateTime("SCHED_START")
        _schedFinish.Date = dr.GetDateTime("SCHED_FINISH")

        _ncWo0 = dr.GetString("NC_WO0").TrimEnd
        _ncWo1 = dr.GetString("NC_WO1").TrimEnd
        _ncWo2 = dr.GetString("NC_WO2").TrimEnd
        _ncWo3 = dr.GetString("NC_WO3").TrimEnd
        _ncWo4 = dr.GetString("NC_WO4").TrimEnd
        _ncWo5 = dr.GetString("NC_WO5").TrimEnd
        _ncWo6 = dr.GetString("NC_WO6").TrimEnd
        _ncWo7 = dr.GetString("NC_WO7").TrimEnd
        _ncWo8 = dr.GetString("NC_WO8").TrimEnd
        _ncWo9 = dr.GetString("NC_WO9").TrimEnd

        _measurementValue.Text = dr.GetDecimal("MEASUREMENT_VALUE")
        _measureDate.Text = dr.GetInt32("MEASURE_DATE")
        _observation = dr.GetString("OBSERVATION").TrimEnd
        _pointNum = dr.GetString("POINT_NUM").TrimEnd

        _convCode = dr.GetString("CONV_CODE").TrimEnd
        ' Work type is not read here.
        _convRate.Text = dr.GetDecimal("CONV_RATE")
        _vendor = dr.GetString("VENDOR").TrimEnd

        _woExtDesc1 = dr.GetString("WO_EXT_DESC1").TrimEnd
        _woExtDesc2 = dr.GetString("WO_EXT_DESC2").TrimEnd
        _woExtDesc3 = dr.GetString("WO_EXT_DESC3").TrimEnd
        _woExtDesc4 = dr.GetString("WO_EXT_DESC4").TrimEnd
        _woExtDesc5 = dr.GetString("WO_EXT_DESC5").TrimEnd
        _woExtDate1.Text = dr.GetInt32("WO_EXT_DATE1")
        _woExtDate2.Text = dr.GetInt32("WO_EXT_DATE2")
        _woExtDate3.Text = dr.GetInt32("WO_EXT_DATE3")
        _woExtDate4.Text = dr.GetInt32("WO_EXT_DATE4")
        _woExtDate5.Text = dr.GetInt32("WO_EXT_DATE5")
        _woExtVal1 = dr.GetDecimal("WO_EXT_VAL1")
        _woExtVal2 = dr.GetDecimal("WO_EXT_VAL2")
        _woExtVal3 = dr.GetDecimal("WO_EXT_VAL3")
        _woExtVal4 = dr.GetDecimal("WO_EXT_VAL4")
        _woExtVal5 = dr.GetDecimal("WO_EXT_VAL5")
        _woNotes = dr.GetString("WO_NOTES").TrimEnd

    End Sub

    ''' <summary>
    ''' Insert only when Dirty. Called from WO.ExecuteInsert
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <param name="ParentWO"></param>
    ''' <remarks></remarks>
    Friend Sub Insert(ByVal cn As SqlConnection, ByVal ParentWO As WO)
        ' Skipping clean children lets the parent WO call this on every child and only write the
        ' changed ones.
        If Not IsDirty Then Exit Sub
        ExecuteInsert(cn, ParentWO)
        ' MarkOld clears the dirty and new flags, so a second save of the parent does not write
        ' this task again.
        MarkOld()
    End Sub

    ''' <summary>
    ''' Runs on the caller's connection, so the parent WO controls the connection and any
    ''' transaction around all its children.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlConnection, ByVal ParentWO As WO)
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = <script>velvatix_EAM_WO1<%= _DTB %>_InsertUpdate</script>.Value.Trim
            AddInsertParameters(cm, ParentWO)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlCommand, ByVal ParentWO As WO)
        ' The work order number comes from the parent, not from _woNum, so a child always writes
        ' under its parent's number.
        cm.Parameters.AddWithValue("@WO_NUM", ParentWO.WoNum)
        cm.Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim())
        cm.Parameters.AddWithValue("@WO_SEQUENCE", _woSequence.DBValue)
        ' Fields shared by the whole order (follow-up flags, work type, lead craft, job plan, fail
        ' date, PM data, crew and others) are copied from the parent onto each task row.
        cm.Parameters.AddWithValue("@HAS_FOLOWUP", ParentWO.HasFolowup.Trim)
        cm.Parameters.AddWithValue("@FOLLOWUP_FROM_WO", ParentWO.FollowupFromWo.Trim)
        cm.Parameters.AddWithValue("@PARENT_WO", _parentWo.Trim)
        cm.Parameters.AddWithValue("@STATUS", _status.Trim)
        cm.Parameters.AddWithValue("@STATUS_DATE", _statusDate.DBValue)
        cm.Parameters.AddWithValue("@STATUS_TIME", _statusTime.DBValue)
        cm.Parameters.AddWithValue("@WORK_TYPE", ParentWO.WorkType.Trim)
        cm.Parameters.AddWithValue("@LEAD_CRAFT", ParentWO.LeadCraft.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        ' Equipment and location pass the task's own value and the parent's value through Nz
        ' before trimming.
        cm.Parameters.AddWithValue("@EQU_NO", _equNo.Nz(ParentWO.EquNo).Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Nz(ParentWO.Location).Trim)
        cm.Parameters.AddWithValue("@JOB_PLAN_NO", ParentWO.JobPlanNo.Trim)
        cm.Parameters.AddWithValue("@FAIL_DATE", ParentWO._failDate.DBValue)
        cm.Parameters.AddWithValue("@UPDATED", Date.Now)
        ' Re-sends the loaded updater code rather than the current user, unlike the standalone
        ' path.
        cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)

        cm.Parameters.AddWithValue("@EST_DURATION", _estDuration.DBValue)
        cm.Parameters.AddWithValue("@EST_LAB_HRS", 0)
        cm.Parameters.AddWithValue("@EST_MAT_COST", 0)
        cm.Parameters.AddWithValue("@EST_LAB_COST", 0)
        cm.Parameters.AddWithValue("@EST_TOOL_COST", 0)
        cm.Parameters.AddWithValue("@PM_NUM", ParentWO.PmNum.Trim)

        cm.Parameters.AddWithValue("@ACT_LAB_HRS", 0)
        cm.Parameters.AddWithValue("@ACT_MAT_COST", 0)
        cm.Parameters.AddWithValue("@ACT_TOOL_COST", 0)
        cm.Parameters.AddWithValue("@HAS_CHILDREN", String.Empty)

        cm.Parameters.AddWithValue("@OUT_LAB_COST", _outLabCost.DBValue)
        cm.Parameters.AddWithValue("@OUT_MAT_COST", _outMatCost.DBValue)
        cm.Parameters.AddWithValue("@OUT_TOOL_COST", _outToolCost.DBValue)
        cm.Parameters.AddWithValue("@HISTORY_FLAG", ParentWO._historyFlag.Trim)
        cm.Parameters.AddWithValue("@CTR_NO", _ctrNo.Trim)

        cm.Parameters.AddWithValue("@WO_PRIORITY", ParentWO.WoPriority)
        cm.Parameters.AddWithValue("@TARG_COMPL_DATE", _targComplDate.DBValue)
        cm.Parameters.AddWithValue("@TARG_START_DATE", _targStartDate.DBValue)

        cm.Parameters.AddWithValue("@ACT_START", _actStart.DBValueTime)
        cm.Parameters.AddWithValue("@ACT_FINISH", _actFinish.DBValueTime)
        cm.Parameters.AddWithValue("@SCHED_START", _schedStart.DBValueTime)
        cm.Parameters.AddWithValue("@SCHED_FINISH", _schedFinish.DBValueTime)
        cm.Parameters.AddWithValue("@CREW_ID", ParentWO.CrewId.Trim)
        cm.Parameters.AddWithValue("@SUPERVISOR", ParentWO.Supervisor.Trim)
        cm.Parameters.AddWithValue("@INSPECTOR", ParentWO.Inspector.Trim)

        cm.Parameters.AddWithValue("@NC_WO0", _ncWo0.Trim)
        cm.Parameters.AddWithValue("@NC_WO1", _ncWo1.Trim)
        cm.Parameters.AddWithValue("@NC_WO2", _ncWo2.Trim)
        cm.Parameters.AddWithValue("@NC_WO3", _ncWo3.Trim)
        cm.Parameters.AddWithValue("@NC_WO4", _ncWo4.Trim)
        cm.Parameters.AddWithValue("@NC_WO5", _ncWo5.Trim)
        cm.Parameters.AddWithValue("@NC_WO6", _ncWo6.Trim)
        cm.Parameters.AddWithValue("@NC_WO7", _ncWo7.Trim)
        cm.Parameters.AddWithValue("@NC_WO8", _ncWo8.Trim)
        cm.Parameters.AddWithValue("@NC_WO9", _ncWo9.Trim)

        cm.Parameters.AddWithValue("@PM_DUEDATE", ParentWO._pmDuedate.DBValue)
        cm.Parameters.AddWithValue("@PM_EXT_DUEDATE", ParentWO._pmExtDuedate.DBValue)
        cm.Parameters.AddWithValue("@PM_NEXT_DUEDATE", ParentWO._pmNextDuedate.DBValue)

        cm.Parameters.AddWithValue("@MEASUREMENT_VALUE", _measurementValue.DBValue)
        cm.Parameters.AddWithValue("@MEASURE_DATE", _measureDate.DBValue)
        cm.Parameters.AddWithValue("@OBSERVATION", _observation.Trim)

        cm.Parameters.AddWithValue("@POINT_NUM", _pointNum.Trim)
        cm.Parameters.AddWithValue("@GENERATED_FOR_PO", ParentWO.GeneratedForPo.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC1", _woExtDesc1.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC2", _woExtDesc2.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC3", _woExtDesc3.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC4", _woExtDesc4.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DESC5", _woExtDesc5.Trim)
        cm.Parameters.AddWithValue("@WO_EXT_DATE1", _woExtDate1.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_DATE2", _woExtDate2.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_DATE3", _woExtDate3.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_DATE4", _woExtDate4.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_DATE5", _woExtDate5.DBValue)
        cm.Parameters.AddWithValue("@WO_EXT_VAL1", _woExtVal1)
        cm.Parameters.AddWithValue("@WO_EXT_VAL2", _woExtVal2)
        cm.Parameters.AddWithValue("@WO_EXT_VAL3", _woExtVal3)
        cm.Parameters.AddWithValue("@WO_EXT_VAL4", _woExtVal4)
        cm.Parameters.AddWithValue("@WO_EXT_VAL5", _woExtVal5)
        cm.Parameters.AddWithValue("@WO_NOTES", _woNotes.Trim)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate.DBValue)
        cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
        cm.Parameters.AddWithValue("@REPORTED_BY", String.Empty)
        ' Reported date and time are sent as 0 on this path rather than DBNull.
        cm.Parameters.AddWithValue("@REPORTED_DATE", 0)
        cm.Parameters.AddWithValue("@REPORTED_TIME", 0)
    End Sub


    ''' <summary>
    ''' Update when Dirty. Called from WO.Update
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <param name="ParentWO"></param>
    ''' <remarks></remarks>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal ParentWO As WO)
        If Not IsDirty Then Exit Sub
        ' Delegates to Insert, so updates reuse the same stored procedure and parameter set;
        ' Insert already marks the object old.
        Insert(cn, ParentWO)
        MarkOld()
    End Sub


    ''' <summary>
    ''' Delete only if Dirty. Called from WO.Delete
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <remarks></remarks>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection)
        ' CSLA marks an object dirty when it is marked for deletion, so a deleted child passes
        ' this check while an untouched one is skipped.
        If Not IsDirty Then Exit Sub
        ' A new child has no row yet, so there is nothing to delete.
        If IsNew Then Exit Sub
        ' The table suffix here comes from the current context's BE code, not from _DTB as in
        ' DataPortal_Delete.
        Dim be As String = velvatixContext.CurrentBECode()

        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandText = <SqlText>DELETE velvatix_EAM_WO<%= be %> WHERE WO_NUM=@WO_NUM AND TASK_NUM=@TASK_NUM</SqlText>.Value.Trim
            cm.Parameters.AddWithValue("@WO_NUM", If(_woNum, String.Empty))
            cm.Parameters.AddWithValue("@TASK_NUM", If(_taskNum, String.Empty))
            cm.ExecuteNonQuery()
        End Using
        ' After the row is gone the object is flagged new again, so saving it once more would
        ' insert it.
        MarkNew()
    End Sub


    ''' <summary>
    ''' Parses "wo:task" the same way as GetBO, so an ID without ':' throws on Item(1).
    ''' </summary>
    Public Shared Function Exists(ByVal Id As String) As Boolean
        Dim Parametros As MatchCollection = Regex.Matches(Id, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pWoNum As String = Parametros.Item(0).Value.Trim
        Dim pTaskNum As String = Parametros.Item(1).Value.Trim

        Return KeyDuplicated(pWoNum, pTaskNum)
    End Function

    Public Shared Function Exists(ByVal pWoNum As String, ByVal pTaskNum As String) As Boolean
        Return KeyDuplicated(pWoNum, pTaskNum)
    End Function

    Public Shared Function KeyDuplicated(ByVal pWoNum As String, ByVal pTaskNum As String) As Boolean
        ' Built as literal SQL rather than with parameters; quotes in both keys are doubled by
        ' SqlLiteral, and the table suffix comes from the current BE code.
        Dim Sql As String = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_WO<%= velvatixContext.CurrentBECode() %> WHERE WO_NUM ='<%= SqlLiteral(pWoNum) %>' AND TASK_NUM ='<%= SqlLiteral(pTaskNum) %>'</SqlText>.Value.Trim

        ' A count above zero means the key is already taken; NewTSK and both Exists overloads rely
        ' on this.
        Return SQLCommander.GetScalarInteger(Sql, "") > 0
    End Function

    Private Shared Function SqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        ' Doubles single quotes so a value such as O'Neil becomes O''Neil inside the quoted
        ' literal; Nothing becomes an empty string, so a missing key matches empty keys.
        Return value.Replace("'", "''")
    End Function

#End Region


    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
        ' Removing before adding keeps exactly one subscription of the handler however many
        ' properties change, so the handler never runs twice for one change.
        RemoveHandler Me.PropertyChanged, AddressOf WPL_PropertyChanged
        AddHandler Me.PropertyChanged, AddressOf WPL_PropertyChanged
        ' The base call raises PropertyChanged after the handler is attached, so the handler sees
        ' this same change.
        MyBase.PropertyHasChanged(propertyName)

    End Sub

    Private Sub WPL_PropertyChanged(ByVal sender As Object, _
  ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        Try

            ' Only a ConvCode change triggers work; every other property passes through untouched.
            If e.PropertyName = "ConvCode" Then
                ' Takes the default rate of the converter for the new code and the current period
                ' and writes the field directly, so this assignment does not raise another change
                ' event.
                _convRate.Float = velvatix.BO.LA.CVInfoList.GetConverter(ConvCode, SmartPeriod.CurrentPeriod, String.Empty).DefaultRate

            End If
        Catch ex As Exception
            ' Any failure of the lookup is logged and swallowed, leaving the previous rate in
            ' place and the ConvCode change itself intact.
            TextLogger.Log(ex)
        End Try
    End Sub


    Public Sub MarkTaskAsActual()
        ' Sets the status to ACT_TASK with today's date and the current time, only in memory;
        ' since nothing is marked dirty, Save still throws NOTDIRTY unless another property was
        ' changed.
        _status = "ACT_TASK"
        _statusDate.Date = Date.Today
        _statusTime.Date = Date.Now
    End Sub

    Public Function CompleteWorkOrderTask(ByVal completeDate As String) As Boolean
        ' Both key parts must be present; if either is empty the function ends without a Return
        ' and yields False.
        If _
            Not _
             (String.IsNullOrEmpty(WoNum) OrElse String.IsNullOrEmpty(_taskNum)) Then
            ' The shared overload does the database update; the in-memory status follows only when
            ' it reports a changed row.
            Dim res As Boolean = CompleteWorkOrderTask(WoNum, _taskNum, completeDate)
            If res Then
                _status = "ACT_DONE"
            End If
            ' A False result means the row was missing or already done or cancelled, and the
            ' in-memory status is left as it was.
            Return res
        End If
    End Function

    ''' <summary>
    ''' Same guard and flow as CompleteWorkOrderTask, but sets ACT_CANCEL and returns False when
    ''' either key is empty.
    ''' </summary>
    Public Function CancelWorkOrderTask(ByVal cancelDate As String) As Boolean
        If _
            Not _
             (String.IsNullOrEmpty(WoNum) OrElse String.IsNullOrEmpty(_taskNum)) Then
            Dim res As Boolean = CancelWorkOrderTask(WoNum, _taskNum, cancelDate)
            If res Then
                _status = "ACT_CANCEL"
            End If
            Return res
        End If
    End Function


    Private Shared Function CompleteWorkOrderTask(ByVal OrderNumber As String, ByVal TaskNo As String, ByVal completeDate As String) As Boolean
        ' The input is parsed with SmartDate and written in yyyy-MM-dd form, so any text
        ' SmartDate.Parse accepts can be passed in.
        Dim updDate As String = SmartDate.Parse(completeDate).ToString("yyyy-MM-dd")
        Dim FullDBName As String = String.Format("velvatix_EAM_WO{0}", velvatixContext.CurrentBECode)

        ' The extra status condition makes completion one-way: once a row is ACT_DONE or
        ' ACT_CANCEL, later calls match no row and keep the first finish date.
        Dim SQL As String = <Script>UPDATE <%= FullDBName %> SET STATUS='<%= "ACT_DONE" %>', ACT_FINISH='<%= updDate %>' WHERE [WO_NUM]='<%= SqlLiteral(OrderNumber) %>' AND [TASK_NUM] = '<%= SqlLiteral(TaskNo) %>' AND NOT (STATUS='<%= "ACT_DONE" %>' OR STATUS='<%= "ACT_CANCEL" %>')</Script>.Value

        ' True only when at least one row changed, for example False on a second call for a task
        ' that is already done.
        Return SQLCommander.RunInsertUpdate(SQL, "", 0) > 0
    End Function


    ''' <summary>
    ''' The parameter named completeDate holds the cancel date, which is written into ACT_FINISH
    ''' just like a completion date.
    ''' </summary>
    Private Shared Function CancelWorkOrderTask(ByVal OrderNumber As String, ByVal TaskNo As String, ByVal completeDate As String) As Boolean
        Dim updDate As String = SmartDate.Parse(completeDate).ToString("yyyy-MM-dd")
        Dim FullDBName As String = String.Format("velvatix_EAM_WO{0}", velvatixContext.CurrentBECode)

        ' Same guard as completion, so a task that is already done cannot be cancelled and a
        ' cancelled task cannot be completed.
        Dim SQL As String = <Script>UPDATE <%= FullDBName %> SET STATUS='<%= "ACT_CANCEL" %>', ACT_FINISH='<%= updDate %>' WHERE [WO_NUM]='<%= SqlLiteral(OrderNumber) %>' AND [TASK_NUM] = '<%= SqlLiteral(TaskNo) %>' AND NOT (STATUS='<%= "ACT_DONE" %>' OR STATUS='<%= "ACT_CANCEL" %>')</Script>.Value

        Return SQLCommander.RunInsertUpdate(SQL, "", 0) > 0
    End Function


End Class

End Namespace
