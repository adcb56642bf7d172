' Defines a CSLA editable business object for one maintenance schedule row in the velvatix_EAM_PM
' table, keyed by PM number within a DTB partition. FetchObject loads the values from a
' SafeDataReader, and they are exposed as text properties whose setters check write permission and
' call PropertyHasChanged. Both new and existing objects are written back through one
' insert-or-update stored procedure. Validation rules come from a shared class schema, plus a
' parent check that uses the cached PMInfoList to reject self-references and cycles; Save and
' server-side portal calls invalidate that cache. Read-only properties derive the next due date
' from the frequency and the relevant start date, and estimate meter-based due dates from the
' linked equipment's readings and average usage.
Imports System.Linq
Imports Csla
Imports velvatix.Helper
Imports System.Xml.Linq
Imports System.ComponentModel
Imports velvatix.BO.DataAccess
Imports Csla.Validation
Imports Csla.Validation.CommonRules
Imports System.Linq.Expressions

Namespace EAM
<Serializable()> _
Partial Public Class PM
    Inherits BusinessBase(Of PM)
    Implements velvatix.Helper.IGenPartObject
    Implements IComparable

#Region " Business Properties and Methods "
    Private _DTB As String

    ''' <summary>
    ''' Backing fields for the columns of velvatix_EAM_PM: text columns are plain strings, date
    ''' columns are SmartDate, and numeric columns use SmartInt32 or SmartFloat, so every public
    ''' property below exposes its value as text.
    ''' </summary>
    Private _pmNum As String
    Private _descriptn As String
    Private _equNo As String
    Private _firstDate As SmartDate
    Private _lastCompDate As SmartDate
    Private _lastStartDate As SmartDate
    Private _useTargetDate As String
    ''' <summary>
    ''' Interval count whose unit comes from _freqUnit; in GetNextDate an M unit means months and
    ''' any other unit means days.
    ''' </summary>
    Private _frequency As SmartInt32
    Private _freqUnit As String
    Private _meterFrequency As SmartFloat
    ''' <summary>
    ''' Meter reading recorded at the last PM; Delta and EstDueDate measure usage from this value.
    ''' </summary>
    Private _lastMeterReading As SmartFloat
    Private _lastMeterDate As SmartDate
    Private _meterFrequency2 As SmartFloat
    Private _lastMeterReading2 As SmartFloat
    Private _lastMeterDate2 As SmartDate
    ''' <summary>
    ''' Zero means the schedule has not run yet, in which case GetStartingDate falls back to the
    ''' first date; ClonePM resets it to zero.
    ''' </summary>
    Private _pmCounter As SmartInt32
    Private _priority As String
    Private _workType As String
    Private _jpNum As String
    Private _jpSeqInUse As String
    ''' <summary>
    ''' Loaded from NEXT_DATE but overwritten by GetNextDate each time NextDate is read, so the
    ''' value saved is whichever of the two happened last.
    ''' </summary>
    Private _nextDate As SmartDate
    Private _updated As SmartDate
    Private _updatedBy As String
    Private _pmExtDesc1 As String
    Private _pmExtDesc2 As String
    Private _pmExtDesc3 As String
    Private _pmExtDesc4 As String
    Private _supervisor As String
    Private _calendar As String
    Private _crewId As String
    Private _interruptable As String
    Private _downTime As String
    Private _location As String
    Private _storeRoom As String
    Private _parentPm As String
    Private _woSequence As SmartInt32
    Private _useFrequency As String
    Private _route As String
    Private _leadTime As SmartInt32
    Private _extDate As SmartDate
    ''' <summary>
    ''' Only the exact upper-case "Y" makes GetStartingDate and GetNextDate use _extDate; unlike the
    ''' other strings it is fully trimmed on fetch and sent untrimmed on insert.
    ''' </summary>
    Private _adjNextDueDate As String
    Private _masterPm As String
    Private _updTimeBasedFreq As String
    Private _updStartDate As String
    Private _updMeter1 As String
    Private _updMeter2 As String
    Private _updJpSeq As String
    Private _woStatus As String
    Private _pmActMeter As String
    ''' <summary>
    ''' Key of the object, marked for data binding as primary key and not identity; it is read-only
    ''' because only DataPortal_Create, FetchObject and ClonePM assign it.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property PmNum() As String
        Get
            Return _pmNum
        End Get
    End Property
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' Every setter follows this pattern: CanWriteProperty with True throws when the user
            ' may not write the property, Nothing becomes an empty string, and PropertyHasChanged
            ' (marking the object dirty and rerunning that property's rules) is raised only on a
            ' real change, so assigning the same text leaves IsDirty untouched.
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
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
                PropertyHasChanged("EquNo")
            End If
        End Set
    End Property
    Public Property FirstDate() As String
        Get
            Return _firstDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            ' SmartDate fields are compared with and assigned from text, so SmartDate itself
            ' converts the entered string to a date, and an empty string clears it.
            If Not _firstDate.Equals(value) Then
                _firstDate.Text = value
                PropertyHasChanged("FirstDate")
            End If
        End Set
    End Property
    Public Property LastCompDate() As String
        Get
            Return _lastCompDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _lastCompDate.Equals(value) Then
                _lastCompDate.Text = value
                PropertyHasChanged("LastCompDate")
            End If
        End Set
    End Property
    Public Property LastStartDate() As String
        Get
            Return _lastStartDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _lastStartDate.Equals(value) Then
                _lastStartDate.Text = value
                PropertyHasChanged("LastStartDate")
            End If
        End Set
    End Property
    Public Property UseTargetDate() As String
        Get
            Return _useTargetDate
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _useTargetDate.Equals(value) Then
                _useTargetDate = value
                PropertyHasChanged("UseTargetDate")
            End If
        End Set
    End Property
    Public Property Frequency() As String
        Get
            Return _frequency.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _frequency.Equals(value) Then
                _frequency.Text = value
                PropertyHasChanged("Frequency")
            End If
        End Set
    End Property
    Public Property FreqUnit() As String
        Get
            Return _freqUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _freqUnit.Equals(value) Then
                _freqUnit = value
                PropertyHasChanged("FreqUnit")
            End If
        End Set
    End Property
    Public Property MeterFrequency() As String
        Get
            Return _meterFrequency.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            ' Null input goes through StrUtilities.Nz with String.Empty as its second argument
            ' instead of the explicit Nothing check used in the other setters.
            value = StrUtilities.Nz(value, String.Empty)
            If Not _meterFrequency.Equals(value) Then
                _meterFrequency.Text = value
                PropertyHasChanged("MeterFrequency")
            End If
        End Set
    End Property
    Public Property LastMeterReading() As String
        Get
            Return _lastMeterReading.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            value = StrUtilities.Nz(value, String.Empty)
            If Not _lastMeterReading.Equals(value) Then
                _lastMeterReading.Text = value
                PropertyHasChanged("LastMeterReading")
            End If
        End Set
    End Property
    Public Property LastMeterDate() As String
        Get
            Return _lastMeterDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _lastMeterDate.Equals(value) Then
                _lastMeterDate.Text = value
                PropertyHasChanged("LastMeterDate")
            End If
        End Set
    End Property
    Public Property MeterFrequency2() As String
        Get
            Return _meterFrequency2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _meterFrequency2.Equals(value) Then
                _meterFrequency2.Text = value
                PropertyHasChanged("MeterFrequency2")
            End If
        End Set
    End Property
    Public Property LastMeterReading2() As String
        Get
            Return _lastMeterReading2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _lastMeterReading2.Equals(value) Then
                _lastMeterReading2.Text = value
                PropertyHasChanged("LastMeterReading2")
            End If
        End Set
    End Property
    Public Property LastMeterDate2() As String
        Get
            Return _lastMeterDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _lastMeterDate2.Equals(value) Then
                _lastMeterDate2.Text = value
                PropertyHasChanged("LastMeterDate2")
            End If
        End Set
    End Property
    Public Property PmCounter() As String
        Get
            Return _pmCounter.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _pmCounter.Equals(value) Then
                _pmCounter.Text = value
                PropertyHasChanged("PmCounter")
            End If
        End Set
    End Property
    Public Property Priority() As String
        Get
            Return _priority
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _priority.Equals(value) Then
                _priority = value
                PropertyHasChanged("Priority")
            End If
        End Set
    End Property
    Public Property WorkType() As String
        Get
            Return _workType
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _workType.Equals(value) Then
                _workType = value
                PropertyHasChanged("WorkType")
            End If
        End Set
    End Property
    Public Property JpNum() As String
        Get
            Return _jpNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _jpNum.Equals(value) Then
                _jpNum = value
                PropertyHasChanged("JpNum")
            End If
        End Set
    End Property
    Public Property JpSeqInUse() As String
        Get
            Return _jpSeqInUse
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _jpSeqInUse.Equals(value) Then
                _jpSeqInUse = value
                PropertyHasChanged("JpSeqInUse")
            End If
        End Set
    End Property
    Public ReadOnly Property NextDate() As String
        Get
            ' Recomputed on every read, and the result is also stored in _nextDate, so reading
            ' this property changes what AddInsertParameters later sends as @NEXT_DATE.
            _nextDate = GetNextDate()
            Return _nextDate.Text
        End Get
    End Property
    Public Property Updated() As String
        Get
            Return _updated.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updated.Equals(value) Then
                _updated.Text = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property
    Public Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updatedBy.Equals(value) Then
                _updatedBy = value
                PropertyHasChanged("UpdatedBy")
            End If
        End Set
    End Property
    Public Property PmExtDesc1() As String
        Get
            Return _pmExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _pmExtDesc1.Equals(value) Then
                _pmExtDesc1 = value
                PropertyHasChanged("PmExtDesc1")
            End If
        End Set
    End Property
    Public Property PmExtDesc2() As String
        Get
            Return _pmExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _pmExtDesc2.Equals(value) Then
                _pmExtDesc2 = value
                PropertyHasChanged("PmExtDesc2")
            End If
        End Set
    End Property
    Public Property PmExtDesc3() As String
        Get
            Return _pmExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _pmExtDesc3.Equals(value) Then
                _pmExtDesc3 = value
                PropertyHasChanged("PmExtDesc3")
            End If
        End Set
    End Property
    Public Property PmExtDesc4() As String
        Get
            Return _pmExtDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _pmExtDesc4.Equals(value) Then
                _pmExtDesc4 = value
                PropertyHasChanged("PmExtDesc4")
            End If
        End Set
    End Property
    Public Property Supervisor() As String
        Get
            Return _supervisor
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _supervisor.Equals(value) Then
                _supervisor = value
                PropertyHasChanged("Supervisor")
            End If
        End Set
    End Property
    Public Property Calendar() As String
        Get
            Return _calendar
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _calendar.Equals(value) Then
                _calendar = value
                PropertyHasChanged("Calendar")
            End If
        End Set
    End Property
    Public Property CrewId() As String
        Get
            Return _crewId
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _crewId.Equals(value) Then
                _crewId = value
                PropertyHasChanged("CrewId")
            End If
        End Set
    End Property
    Public Property Interruptable() As String
        Get
            Return _interruptable
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _interruptable.Equals(value) Then
                _interruptable = value
                PropertyHasChanged("Interruptable")
            End If
        End Set
    End Property
    Public Property DownTime() As String
        Get
            Return _downTime
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _downTime.Equals(value) Then
                _downTime = value
                PropertyHasChanged("DownTime")
            End If
        End Set
    End Property
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _location.Equals(value) Then
                _location = value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property
    Public Property StoreRoom() As String
        Get
            Return _storeRoom
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _storeRoom.Equals(value) Then
                _storeRoom = value
                PropertyHasChanged("StoreRoom")
            End If
        End Set
    End Property
    Public Property ParentPm() As String
        Get
            Return _parentPm
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _parentPm.Equals(value) Then
                _parentPm = value
                PropertyHasChanged("ParentPm")
            End If
        End Set
    End Property
    Public Property WoSequence() As String
        Get
            Return _woSequence.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            ' Here Nz receives 0 rather than String.Empty as its second argument before the value
            ' is compared with and assigned to the SmartInt32 text.
            value = StrUtilities.Nz(value, 0)
            If Not _woSequence.Equals(value) Then
                _woSequence.Text = value
                PropertyHasChanged("WoSequence")
            End If
        End Set
    End Property
    Public Property UseFrequency() As String
        Get
            Return _useFrequency
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _useFrequency.Equals(value) Then
                _useFrequency = value
                PropertyHasChanged("UseFrequency")
            End If
        End Set
    End Property
    Public Property Route() As String
        Get
            Return _route
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _route.Equals(value) Then
                _route = value
                PropertyHasChanged("Route")
            End If
        End Set
    End Property
    Public Property LeadTime() As String
        Get
            Return _leadTime.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _leadTime.Equals(value) Then
                _leadTime.Text = value
                PropertyHasChanged("LeadTime")
            End If
        End Set
    End Property
    Public Property ExtDate() As String
        Get
            Return _extDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate.Equals(value) Then
                _extDate.Text = value
                PropertyHasChanged("ExtDate")
            End If
        End Set
    End Property
    Public Property AdjNextDueDate() As String
        Get
            Return _adjNextDueDate
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _adjNextDueDate.Equals(value) Then
                _adjNextDueDate = value
                PropertyHasChanged("AdjNextDueDate")
            End If
        End Set
    End Property
    Public Property MasterPm() As String
        Get
            Return _masterPm
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _masterPm.Equals(value) Then
                _masterPm = value
                PropertyHasChanged("MasterPm")
            End If
        End Set
    End Property
    Public Property UpdTimeBasedFreq() As String
        Get
            Return _updTimeBasedFreq
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updTimeBasedFreq.Equals(value) Then
                _updTimeBasedFreq = value
                PropertyHasChanged("UpdTimeBasedFreq")
            End If
        End Set
    End Property
    Public Property UpdStartDate() As String
        Get
            Return _updStartDate
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updStartDate.Equals(value) Then
                _updStartDate = value
                PropertyHasChanged("UpdStartDate")
            End If
        End Set
    End Property
    Public Property UpdMeter1() As String
        Get
            Return _updMeter1
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updMeter1.Equals(value) Then
                _updMeter1 = value
                PropertyHasChanged("UpdMeter1")
            End If
        End Set
    End Property
    Public Property UpdMeter2() As String
        Get
            Return _updMeter2
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updMeter2.Equals(value) Then
                _updMeter2 = value
                PropertyHasChanged("UpdMeter2")
            End If
        End Set
    End Property
    Public Property UpdJpSeq() As String
        Get
            Return _updJpSeq
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _updJpSeq.Equals(value) Then
                _updJpSeq = value
                PropertyHasChanged("UpdJpSeq")
            End If
        End Set
    End Property
    Public Property WoStatus() As String
        Get
            Return _woStatus
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _woStatus.Equals(value) Then
                _woStatus = value
                PropertyHasChanged("WoStatus")
            End If
        End Set
    End Property
    Public Property PmActMeter() As String
        Get
            Return _pmActMeter
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            If value Is Nothing Then value = String.Empty
            If Not _pmActMeter.Equals(value) Then
                _pmActMeter = value
                PropertyHasChanged("PmActMeter")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Supplies the PM number as the identity CSLA uses for this object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _pmNum
    End Function
    ''' <summary>
    ''' Compares the trimmed PM number with the trimmed ToString of the argument using VB's string
    ''' &lt; and &gt;, which follow the Option Compare setting in effect. Example: " A1" against "A2
    ''' " compares "A1" with "A2" and returns -1. The argument must not be Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim myID As String
        Dim sMyidTrimed As String
        myID = IDObject.ToString
        sMyidTrimed = myID.Trim
        If Me._pmNum.Trim < sMyidTrimed Then
            Return -1
        ElseIf Me._pmNum.Trim > sMyidTrimed Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Rule for ParentPm. An empty value passes, but a PM cannot be its own parent, the parent must
    ''' exist in PMInfoList, and the parent's ancestor chain must not already contain this PM.
    ''' Example: if A is the parent of B, setting A's ParentPm to B fails because B's ancestors
    ''' include A.
    ''' </summary>
    Private Shared Function ParentValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim target1 As PM = DirectCast(Target, PM)
        If (String.IsNullOrEmpty(target1.ParentPm)) Then
            Return True
        End If
        If target1.ParentPm = target1.PmNum Then
            e.Description = String.Format(SatResourceProxy.ResStr("The parent PM can not be children of itself"))
            Return False
        End If
        If PMInfoList.ContainsCode(target1.ParentPm) = False Then
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("PM"), target1.ParentPm)
            Return False
        End If
        ' Clears the cache before the ancestor walk so it sees recently saved parent links rather
        ' than a stale list.
        PMInfoList.InvalidateCache()
        Dim parentInfo As PMInfo = PMInfoList.GetPMInfo(target1.ParentPm)
        Dim ancestors As List(Of String) = parentInfo.GetMyAncestor(False)
        If ancestors.Contains(target1.PmNum) Then
            e.Description = String.Format(SatResourceProxy.ResStr("Maintenance profile {0} can not be the parent of {1}. It's already one of {1} descendant"), target1.ParentPm, target1.PmNum)
            Return False
        End If
        Return True
    End Function

    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf ParentValidator, "ParentPm")
    End Sub

    ''' <summary>
    ''' Adds the parent rule, then goes through each field in the shared PM schema. It adds a
    ''' required-string rule at priority 0 for required fields, a regex rule at priority 1 when a
    ''' pattern is configured, and a live-lookup rule at priority 2 when CATMAPInfoList holds the
    ''' field name. A field can therefore carry all three rules, ranked by those numbers.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        Dim cf As BusinessRules.ClassField
        For Each cf In BusinessRules.ClassSchema(Of PM)._fieldList
            If cf.Required Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, cf.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(cf.RegexPattern) Then
                ValidationRules.AddRule(AddressOf RegExMatch, New RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
            End If
            If CATMAPInfoList.ContainsCode(cf.FieldName) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, cf.FieldName, 2)
        Next
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Builds an instance directly and bypasses the data portal, so DataPortal_Create does not run,
    ''' no key is set and no rules are checked.
    ''' </summary>
    Public Shared Function BlankPM() As PM
        Return New PM
    End Function
    ''' <summary>
    ''' Refuses to create a PM whose number already has a row for the current business entity,
    ''' raising a SecurityException with the NOACCESS message; otherwise creates through the data
    ''' portal, which runs DataPortal_Create locally.
    ''' </summary>
    Public Shared Function NewPM(ByVal pPmNum As String) As PM
        If PM.KeyDuplicated(pPmNum) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PM")))
        End If
        Return DataPortal.Create(Of PM)(New PM.Criteria(pPmNum))
    End Function
    ''' <summary>
    ''' Trims the ID before creating, so " P1 " and "P1" address the same key; the ID must not be
    ''' Nothing, and GetBO applies the same trimming before fetching.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As PM
        Dim tid As String
        tid = ID.Trim
        Return PM.NewPM(tid)
    End Function
    ''' <summary>
    ''' Fetches by the exact key given; the DTB filter comes from the new instance's _DTB field.
    ''' </summary>
    Public Shared Function GetPM(ByVal pPmNum As String) As PM
        Return DataPortal.Fetch(Of PM)(New PM.Criteria(pPmNum))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As PM
        Dim tid As String
        tid = ID.Trim
        Return PM.GetPM(tid)
    End Function
    ''' <summary>
    ''' Deletes the row at once by key through DataPortal_Delete without loading the object first.
    ''' </summary>
    Public Shared Sub DeletePM(ByVal pPmNum As String)
        DataPortal.Delete(New PM.Criteria(pPmNum))
    End Sub

    ''' <summary>
    ''' Rejects unchanged or invalid objects with a ValidationException before any database work. It
    ''' then commits pending edits with ApplyEdit and clears the PMInfoList cache, so that
    ''' ParentValidator, Exists and GetMyChildrenPM reload after this save.
    ''' </summary>
    Public Overrides Function Save() As PM
        If Not Me.IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not Me.IsSavable() Then Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PM")))
        Me.ApplyEdit()

        PMInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies this object under a new trimmed key and clears its run history: the last completion,
    ''' last start, next and extended dates return to their default value, and the counter goes to
    ''' 0. MarkNew makes the next save an insert, and rerunning all rules lets the parent rule judge
    ''' the copy under its new number.
    ''' </summary>
    Public Function ClonePM(ByVal ID As String) As PM
        Dim r As PM = MyBase.Clone()

        Dim tid As String
        tid = ID.Trim
        r._pmNum = tid
        r._lastCompDate = Nothing
        r._lastStartDate = Nothing
        r._nextDate = Nothing
        r._extDate = Nothing
        r._pmCounter.Int = 0

        r.MarkNew()
        r.ValidationRules.CheckRules()
        r.ApplyEdit()
        Return (r)
    End Function

    ''' <summary>
    ''' Serializable so the data portal can carry the key to wherever DataPortal_Create, Fetch or
    ''' Delete run.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _pmNum As String = String.Empty

        Public Sub New(ByVal pPmNum As String)
            _pmNum = pPmNum
        End Sub

    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the calling side; the key is stored and all rules run at once, so
    ''' a new object starts with its required fields flagged.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _pmNum = criteria._pmNum
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads one row by DTB and PM_NUM; when no row matches, FetchObject and MarkOld are skipped
    ''' and the object keeps its unset fields.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cm As ConnectionManager = ConnectionManager.GetManager()
            Using command As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                command.CommandText = "SELECT * FROM velvatix_EAM_PM WHERE DTB=@DTB AND  PM_NUM = @PM_NUM"
                command.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                command.Parameters.AddWithValue("@PM_NUM", If(criteria._pmNum, String.Empty))
                ' SafeDataReader turns database nulls into empty strings, zeros or default dates,
                ' so the TrimEnd calls in FetchObject never receive Nothing.
                Using dr As New Csla.Data.SafeDataReader(command.ExecuteReader)
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Copies every column into its field. String columns lose trailing blanks. Date columns other
    ''' than the two meter dates are read as integers and assigned to SmartDate text, and decimals
    ''' go into SmartFloat text. ADJ_NEXT_DUE_DATE alone is trimmed on both sides.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        _pmNum = dr.GetString("PM_NUM").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _equNo = dr.GetString("EQU_NO").TrimEnd
        _firstDate.Text = dr.GetInt32("FIRST_DATE")
        _lastCompDate.Text = dr.GetInt32("LAST_COMP_DATE")
        _lastStartDate.Text = dr.GetInt32("LAST_START_DATE")
        _useTargetDate = dr.GetString("USE_TARGET_DATE").TrimEnd
        _frequency.Text = dr.GetInt32("FREQUENCY")
        _freqUnit = dr.GetString("FREQ_UNIT").TrimEnd
        _meterFrequency.Text = dr.GetDecimal("METER_FREQUENCY")
        _lastMeterReading.Text = dr.GetDecimal("LAST_METER_READING")
        ' The two meter dates are true date columns, so they are set through Date rather than
        ' Text.
        _lastMeterDate.Date = dr.GetDateTime("LAST_METER_DATE")
        _meterFrequency2.Text = dr.GetDecimal("METER_FREQUENCY2")
        _lastMeterReading2.Text = dr.GetDecimal("LAST_METER_READING2")
        _lastMeterDate2.Date = dr.GetDateTime("LAST_METER_DATE2")
        _pmCounter.Text = dr.GetInt32("PM_COUNTER")
        _priority = dr.GetString("PRIORITY").TrimEnd
        _workType = dr.GetString("WORK_TYPE").TrimEnd
        _jpNum = dr.GetString("JP_NUM").TrimEnd
        _jpSeqInUse = dr.GetString("JP_SEQ_IN_USE").TrimEnd
        _nextDate.Text = dr.GetInt32("NEXT_DATE")
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _pmExtDesc1 = dr.GetString("PM_EXT_DESC1").TrimEnd
        _pmExtDesc2 = dr.GetString("PM_EXT_DESC2").TrimEnd
        _pmExtDesc3 = dr.GetString("PM_EXT_DESC3").TrimEnd
        _pmExtDesc4 = dr.GetString("PM_EXT_DESC4").TrimEnd
        _supervisor = dr.GetString("SUPERVISOR").TrimEnd
        _calendar = dr.GetString("CALENDAR").TrimEnd
        _crewId = dr.GetString("CREW_ID").TrimEnd
        _interruptable = dr.GetString("INTERRUPTABLE").TrimEnd
        _downTime = dr.GetString("DOWN_TIME").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _storeRoom = dr.GetString("STORE_ROOM").TrimEnd
        _parentPm = dr.GetString("PARENT_PM").TrimEnd
        _woSequence.Text = dr.GetInt32("WO_SEQUENCE")
        _useFrequency = dr.GetString("USE_FREQUENCY").TrimEnd
        _route = dr.GetString("ROUTE").TrimEnd
        _leadTime.Text = dr.GetInt32("LEAD_TIME")
        _extDate.Text = dr.GetInt32("EXT_DATE")
        _adjNextDueDate = dr.GetString("ADJ_NEXT_DUE_DATE").Trim
        _masterPm = dr.GetString("MASTER_PM").TrimEnd
        _updTimeBasedFreq = dr.GetString("UPD_TIME_BASED_FREQ").TrimEnd
        _updStartDate = dr.GetString("UPD_START_DATE").TrimEnd
        _updMeter1 = dr.GetString("UPD_METER1").TrimEnd
        _updMeter2 = dr.GetString("UPD_METER2").TrimEnd
        _updJpSeq = dr.GetString("UPD_JP_SEQ").TrimEnd
        _woStatus = dr.GetString("WO_STATUS").TrimEnd
        _pmActMeter = dr.GetString("PM_ACT_METER").TrimEnd
    End Sub

    ''' <summary>
    ''' Shared by all PM instances in the process, so only one insert-or-update call runs at a time
    ''' within this process.
    ''' </summary>
    Private Shared _lockObj As New Object
    ''' <summary>
    ''' New and changed objects both reach the same stored procedure, which receives every column;
    ''' the lock serialises the calls within this process only.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cm As ConnectionManager = ConnectionManager.GetManager
                Using command As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "velvatix_EAM_PM_InsertUpdate"
                    AddInsertParameters(command)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds one parameter per column in the order FetchObject reads them; strings are trimmed on
    ''' both sides, and the SmartDate and numeric fields pass their DBValue.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@PM_NUM", _pmNum.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@EQU_NO", _equNo.Trim)
        cm.Parameters.AddWithValue("@FIRST_DATE", _firstDate.DBValue)
        cm.Parameters.AddWithValue("@LAST_COMP_DATE", _lastCompDate.DBValue)
        cm.Parameters.AddWithValue("@LAST_START_DATE", _lastStartDate.DBValue)
        cm.Parameters.AddWithValue("@USE_TARGET_DATE", _useTargetDate.Trim)
        cm.Parameters.AddWithValue("@FREQUENCY", _frequency.DBValue)
        cm.Parameters.AddWithValue("@FREQ_UNIT", _freqUnit.Trim)
        cm.Parameters.AddWithValue("@METER_FREQUENCY", _meterFrequency.DBValue)
        cm.Parameters.AddWithValue("@LAST_METER_READING", _lastMeterReading.DBValue)
        cm.Parameters.AddWithValue("@LAST_METER_DATE", _lastMeterDate.DBValue)
        cm.Parameters.AddWithValue("@METER_FREQUENCY2", _meterFrequency2.DBValue)
        cm.Parameters.AddWithValue("@LAST_METER_READING2", _lastMeterReading2.DBValue)
        cm.Parameters.AddWithValue("@LAST_METER_DATE2", _lastMeterDate2.DBValue)
        cm.Parameters.AddWithValue("@PM_COUNTER", _pmCounter.DBValue)
        cm.Parameters.AddWithValue("@PRIORITY", _priority.Trim)
        cm.Parameters.AddWithValue("@WORK_TYPE", _workType.Trim)
        cm.Parameters.AddWithValue("@JP_NUM", _jpNum.Trim)
        cm.Parameters.AddWithValue("@JP_SEQ_IN_USE", _jpSeqInUse.Trim)
        cm.Parameters.AddWithValue("@NEXT_DATE", _nextDate.DBValue)
        cm.Parameters.AddWithValue("@UPDATED", _updated.DBValue)
        cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)
        cm.Parameters.AddWithValue("@PM_EXT_DESC1", _pmExtDesc1.Trim)
        cm.Parameters.AddWithValue("@PM_EXT_DESC2", _pmExtDesc2.Trim)
        cm.Parameters.AddWithValue("@PM_EXT_DESC3", _pmExtDesc3.Trim)
        cm.Parameters.AddWithValue("@PM_EXT_DESC4", _pmExtDesc4.Trim)
        cm.Parameters.AddWithValue("@SUPERVISOR", _supervisor.Trim)
        cm.Parameters.AddWithValue("@CALENDAR", _calendar.Trim)
        cm.Parameters.AddWithValue("@CREW_ID", _crewId.Trim)
        cm.Parameters.AddWithValue("@INTERRUPTABLE", _interruptable.Trim)
        cm.Parameters.AddWithValue("@DOWN_TIME", _downTime.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@STORE_ROOM", _storeRoom.Trim)
        cm.Parameters.AddWithValue("@PARENT_PM", _parentPm.Trim)
        cm.Parameters.AddWithValue("@WO_SEQUENCE", _woSequence.DBValue)
        cm.Parameters.AddWithValue("@USE_FREQUENCY", _useFrequency.Trim)
        cm.Parameters.AddWithValue("@ROUTE", _route.Trim)
        cm.Parameters.AddWithValue("@LEAD_TIME", _leadTime.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE", _extDate.DBValue)
        ' Sent as stored, without the Trim the other strings get; FetchObject trims it when
        ' loading.
        cm.Parameters.AddWithValue("@ADJ_NEXT_DUE_DATE", _adjNextDueDate)
        cm.Parameters.AddWithValue("@MASTER_PM", _masterPm.Trim)
        cm.Parameters.AddWithValue("@UPD_TIME_BASED_FREQ", _updTimeBasedFreq.Trim)
        cm.Parameters.AddWithValue("@UPD_START_DATE", _updStartDate.Trim)
        cm.Parameters.AddWithValue("@UPD_METER1", _updMeter1.Trim)
        cm.Parameters.AddWithValue("@UPD_METER2", _updMeter2.Trim)
        cm.Parameters.AddWithValue("@UPD_JP_SEQ", _updJpSeq.Trim)
        cm.Parameters.AddWithValue("@WO_STATUS", _woStatus.Trim)
        cm.Parameters.AddWithValue("@PM_ACT_METER", _pmActMeter.Trim)
    End Sub

    ''' <summary>
    ''' Delegates to DataPortal_Insert because the stored procedure handles both inserting and
    ''' updating.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Removes the row for this object's own key through the same command that DeletePM uses.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_pmNum))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cm As ConnectionManager = ConnectionManager.GetManager()
            Using command As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                command.CommandText = "DELETE velvatix_EAM_PM WHERE DTB=@DTB AND PM_NUM = @PM_NUM"
                command.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                command.Parameters.AddWithValue("@PM_NUM", If(criteria._pmNum, String.Empty))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clears the PMInfoList cache only when running on the server side of the data portal, so the
    ''' server's list does not go stale after a create, fetch, update or delete; on the client, Save
    ''' clears it.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = _
                ApplicationContext.ExecutionLocations.Server Then PMInfoList.InvalidateCache()
    End Sub
#End Region

#Region " Common Routines "

    ''' <summary>
    ''' Answers from the cached PMInfoList, whereas KeyDuplicated queries the table directly.
    ''' </summary>
    Public Shared Function Exists(ByVal pPmNum As String) As Boolean
        Return PMInfoList.ContainsCode(pPmNum)
    End Function

    ''' <summary>
    ''' Builds the COUNT query as text, doubling single quotes in the business-entity code and PM
    ''' number so they stay inside their literals; XElement.Value joins the pieces into one string.
    ''' Returns True when at least one row matches, and a Nothing number is searched as an empty
    ''' string.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pPmNum As String) As Boolean
        Dim sSQL As String
        sSQL = New XElement("SqlText", "SELECT COUNT(*) FROM velvatix_EAM_PM WHERE DTB='", If(Context.velvatixContext.CurrentBECode(), String.Empty).Replace("'", "''"), "' AND PM_NUM = '", If(pPmNum, String.Empty).Replace("'", "''"), "'").Value().Trim
        Return SQLCommander.GetScalarInteger(sSQL, "") > 0
    End Function

    ''' <summary>
    ''' Adapter for generic screens that forwards to ClonePM and returns the copy as Object.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return ClonePM(newId)
    End Function

    ''' <summary>
    ''' Adapter for generic screens that forwards to the shared GetBO, so the ID is trimmed before
    ''' the fetch.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Starts from a copy of the standard reference commands and appends the "Seperator" and
    ''' "Reset" entries, leaving the shared list unchanged.
    ''' </summary>
    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Dim aCmds As List(Of String)
        aCmds = velvatix.Helper.Action.StandardReferenceCommands.ToList
        aCmds.Add("Seperator")
        aCmds.Add("Reset")
        Return aCmds.ToArray
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(PM).ToString
    End Function

    ''' <summary>
    ''' Same type name as myFullName, passed through the Leaf extension.
    ''' </summary>
    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(PM).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return PMInfoList.GetPMInfoList
    End Function

    ''' <summary>
    ''' True when the unit is "M" in either case; GetNextDate performs its own test with
    ''' MatchesRegExp rather than calling this.
    ''' </summary>
    Private Function FrequencyInMonth() As Boolean
        Return _freqUnit.Equals("M", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Event handlers are not carried through serialization, so the PropertyChanged handler is
    ''' attached again after each data portal round trip.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        ' add a handler to be raised the property changed event
        AddHandler PropertyChanged, AddressOf PM_PropertyChanged
    End Sub

    ''' <summary>
    ''' Only reads the changed property name; any exception is logged rather than raised to the code
    ''' that set the property.
    ''' </summary>
    Private Sub PM_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' attach this sub with event handler to cover the case when object is deserialized
        Try
            Dim s As String = e.PropertyName
        Catch ex As Exception
            velvatix.Helper.TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the direct children from the cached list by comparing ParentPmNum with the given
    ''' number; an empty or Nothing number yields an empty list rather than the PMs without a
    ''' parent.
    ''' </summary>
    Public Shared Function GetMyChildrenPM(ByVal pPmNum As String) As List(Of PMInfo)
        Dim parentKey As String = pPmNum
        If String.IsNullOrEmpty(parentKey) Then Return New List(Of PMInfo)
        Return PMInfoList.GetPMInfoList.Where(Function(info) info.ParentPmNum = parentKey).ToList
    End Function

    ''' <summary>
    ''' Returns the linked equipment info, loading it from EQUInfoList and reusing it while its
    ''' EquNo is non-empty. Without an equipment number it substitutes an empty info, which is not
    ''' reused if its EquNo is empty.
    ''' </summary>
    Private Function GetEquNo() As EQUInfo
        If _equInfo IsNot Nothing AndAlso String.IsNullOrEmpty(_equInfo.EquNo) = False Then Return _equInfo
        If String.IsNullOrEmpty(_equNo) = False Then
            _equInfo = EQUInfoList.GetEQUInfo(_equNo)
        Else
            _equInfo = EQUInfo.EmptyEQUInfo("")
        End If
        Return _equInfo
    End Function

    ''' <summary>
    ''' Cache owned by GetEquNo; every meter property below reads the equipment through it.
    ''' </summary>
    Private _equInfo As EQUInfo

    ''' <summary>
    ''' Meter labels and units come from the linked equipment, not from this PM's own columns.
    ''' </summary>
    Public ReadOnly Property Meter1() As String
        Get
            Return GetEquNo.MeterLab
        End Get
    End Property

    Public ReadOnly Property Meter2() As String
        Get
            Return GetEquNo.MeterLab2
        End Get
    End Property

    Public ReadOnly Property MeterUnit1() As String
        Get
            Return GetEquNo.MeterUnit
        End Get
    End Property

    Public ReadOnly Property MeterUnit2() As String
        Get
            Return GetEquNo.MeterUnit2
        End Get
    End Property

    ''' <summary>
    ''' Meter usage since the last PM, computed as the equipment's current reading minus the
    ''' recorded last reading. Example: 1250 on the equipment and 1000 recorded gives 250, formatted
    ''' with ToFormatedStr(2). Unlike EstDueDate, no roll-over adjustment is made here.
    ''' </summary>
    Public ReadOnly Property Delta() As String
        Get
            Return (GetEquNo.MeterReading - _lastMeterReading.Float).ToFormatedStr(2)
        End Get
    End Property

    ''' <summary>
    ''' Same difference for the second meter, again without roll-over adjustment.
    ''' </summary>
    Public ReadOnly Property Delta2() As String
        Get
            Return (GetEquNo.MeterReading2 - _lastMeterReading2.Float).ToFormatedStr(2)
        End Get
    End Property

    ''' <summary>
    ''' Average usage rates come straight from the equipment and are shown through ToDec3Str.
    ''' </summary>
    Public ReadOnly Property AveMeterUnit1() As String
        Get
            Return GetEquNo.AveMeterUnit.ToDec3Str
        End Get
    End Property

    Public ReadOnly Property AveMeterUnit2() As String
        Get
            Return GetEquNo.AveMeterUnit2.ToDec3Str
        End Get
    End Property

    ''' <summary>
    ''' Nothing means not yet computed and an empty string means no estimate was possible; once set,
    ''' the value is kept for the life of this instance.
    ''' </summary>
    Private _estDueDate As String
    ''' <summary>
    ''' Adds meterDelta / aveRate days to GetStartingDate. Example: a current reading of 1200, a
    ''' last reading of 1000 and an average rate of 50 give 200 / 50 = 4 days after the starting
    ''' date. A zero average rate gives no estimate.
    ''' </summary>
    Public ReadOnly Property EstDueDate() As String
        Get
            If _estDueDate Is Nothing Then
                Dim aveRate As Decimal
                aveRate = GetEquNo.AveMeterUnit
                If aveRate <> 0 Then
                    Dim meterDelta As Decimal
                    meterDelta = GetEquNo.MeterReading - _lastMeterReading.Float
                    ' A negative difference is treated as a wrapped meter, so the roll-over value
                    ' is added. Example: last 9900, current 100 and roll-over 10000 give -9800 +
                    ' 10000 = 200.
                    If meterDelta < 0 Then meterDelta += GetEquNo._rollOver1
                    ' A zero difference, or one still not positive after the roll-over is added,
                    ' yields no estimate.
                    If meterDelta > 0 Then
                        _estDueDate = New SmartDate(GetStartingDate.Date.AddDays(meterDelta / aveRate)).Text
                    Else
                        _estDueDate = String.Empty
                    End If
                Else
                    _estDueDate = String.Empty
                End If
            End If
            Return _estDueDate
        End Get
    End Property

    Private _estDueDate2 As String
    ''' <summary>
    ''' Second-meter version with its own cache, average rate and roll-over value, counting from the
    ''' same starting date as EstDueDate.
    ''' </summary>
    Public ReadOnly Property EstDueDate2() As String
        Get
            If _estDueDate2 Is Nothing Then
                Dim aveRate As Decimal
                aveRate = GetEquNo.AveMeterUnit2
                If aveRate <> 0 Then
                    Dim meterDelta As Decimal
                    meterDelta = GetEquNo.MeterReading2 - _lastMeterReading2.Float
                    If meterDelta < 0 Then meterDelta += GetEquNo._rollOver2
                    If meterDelta > 0 Then
                        _estDueDate2 = _
                            New SmartDate(GetStartingDate.Date.AddDays((meterDelta) / aveRate)).Text
                    Else
                        _estDueDate2 = String.Empty
                    End If
                Else
                    _estDueDate2 = String.Empty
                End If
            End If
            Return _estDueDate2
        End Get
    End Property

    ''' <summary>
    ''' Chooses the date the next interval counts from, in this order: the extended date when
    ''' AdjNextDueDate is exactly "Y" and ExtDate is set; then the first date when the counter is 0;
    ''' then the last start date when UseTargetDate is "Y" in either case; otherwise the last
    ''' completion date.
    ''' </summary>
    Private Function GetStartingDate() As SmartDate
        ' The function name doubles as the result variable and starts as a default SmartDate, so
        ' two branches set only its Date.
        GetStartingDate = Nothing
        If _adjNextDueDate.Equals("Y") AndAlso _extDate.IsEmpty = False Then
            GetStartingDate = _extDate
        ElseIf _pmCounter.Int = 0 Then
            GetStartingDate.Date = _firstDate.Date
        Else
            If _useTargetDate.Equals("Y", StringComparison.OrdinalIgnoreCase) Then
                GetStartingDate.Date = _lastStartDate.Date
            Else
                GetStartingDate = _lastCompDate
            End If
        End If
    End Function
    ''' <summary>
    ''' Uses the extended date directly when the adjustment applies. Otherwise it adds Frequency
    ''' months to the starting date when the unit is M, and Frequency days for any other unit.
    ''' Example: Frequency 3 with unit M gives three calendar months after the starting date, and
    ''' with unit D three days after. Without a starting date, _nextDate returns to its default.
    ''' </summary>
    Private Function GetNextDate() As SmartDate
        If _adjNextDueDate.Equals("Y") AndAlso _extDate.IsEmpty = False Then
            _nextDate.Date = _extDate.Date
        Else
            Dim foreDate As SmartDate = GetStartingDate()
            If foreDate.IsEmpty = False Then
                ' Frequency here is the text property, converted to a number for AddMonths and
                ' AddDays.
                If _freqUnit.MatchesRegExp("^M$", True) Then
                    _nextDate.Date = foreDate.Date.AddMonths(Frequency)
                Else
                    _nextDate.Date = foreDate.Date.AddDays(Frequency)
                End If
            Else
                _nextDate = Nothing
            End If
        End If
        Return _nextDate
    End Function
#End Region

End Class
End Namespace
