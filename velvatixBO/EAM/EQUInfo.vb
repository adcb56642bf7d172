Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace EAM

''' <summary>
''' Summary of one equipment: its place in the equipment tree and its two meters (last reading,
''' reading date, roll-over value and average use per day).
''' </summary>
<Serializable()> _
Public Class EQUInfo
    Inherits ReadOnlyBase(Of EQUInfo)
    Implements IComparable, IInfo

    Private _equNo As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _lookUp As String = String.Empty
    Private _location As String = String.Empty
    Private _parentEqu As String = String.Empty
    Private _treeCode As String = String.Empty
    Private _meterLab As String = String.Empty
    Private _meterUnit As String = String.Empty
    ''' <summary>
    ''' SmoothedAverage uses this weight percent. A value strictly between 0 and 100 blends the new
    ''' daily use into the average, and any other value makes the new use replace it.
    ''' </summary>
    Private _meterWeightPrcnt As Decimal
    Private _readingDate As SmartDate
    ''' <summary>
    ''' This is Friend so code elsewhere in the assembly can read the roll-over value of meter 1.
    ''' </summary>
    Friend _rollOver1 As Decimal
    Private _meterReading As Decimal
    Private _aveMeterUnit As Decimal
    Private _meterLab2 As String = String.Empty
    Private _meterUnit2 As String = String.Empty
    Private _meter2WeightPrcnt As Decimal
    Private _readingDate2 As SmartDate
    Friend _rollOver2 As Decimal
    Private _meterReading2 As Decimal
    Private _aveMeterUnit2 As Decimal

#Region " Properties "

    Public ReadOnly Property EquNo() As String
        Get
            Return _equNo
        End Get
    End Property

    Public ReadOnly Property Location() As String
        Get
            Return _location
        End Get
    End Property

    Public ReadOnly Property ParentEquNo() As String
        Get
            Return _parentEqu
        End Get
    End Property

    ''' <summary>The path of equipment numbers from the root, e.g. "A/B/C"; set by EQUInfoList.</summary>
    Public ReadOnly Property TreeCode() As String
        Get
            Return _treeCode
        End Get
    End Property

    Public ReadOnly Property MeterLab() As String
        Get
            Return _meterLab
        End Get
    End Property

    Public ReadOnly Property MeterUnit() As String
        Get
            Return _meterUnit
        End Get
    End Property

    Public ReadOnly Property ReadingDate() As String
        Get
            Return _readingDate.Text
        End Get
    End Property

    ''' <summary>
    ''' SReadingDate returns the SmartDate itself for date work, while ReadingDate gives only its
    ''' text.
    ''' </summary>
    Public Function SReadingDate() As SmartDate
        Return _readingDate
    End Function

    Public ReadOnly Property MeterReading() As Decimal
        Get
            Return _meterReading
        End Get
    End Property

    Public ReadOnly Property AveMeterUnit() As Decimal
        Get
            Return _aveMeterUnit
        End Get
    End Property

    Public ReadOnly Property MeterLab2() As String
        Get
            Return _meterLab2
        End Get
    End Property

    Public ReadOnly Property MeterUnit2() As String
        Get
            Return _meterUnit2
        End Get
    End Property

    Public ReadOnly Property ReadingDate2() As String
        Get
            Return _readingDate2.Text
        End Get
    End Property

    Public Function SReadingDate2() As SmartDate
        Return _readingDate2
    End Function

    Public ReadOnly Property MeterReading2() As Decimal
        Get
            Return _meterReading2
        End Get
    End Property

    Public ReadOnly Property AveMeterUnit2() As Decimal
        Get
            Return _aveMeterUnit2
        End Get
    End Property

    ''' <summary>Pending change of meter 1, entered on the equipment list and posted by AdjustMeters.</summary>
    Public Property Meter1Adjustment As Nullable(Of Decimal)

    ''' <summary>Pending change of meter 2, entered on the equipment list and posted by AdjustMeters.</summary>
    Public Property Meter2Adjustment As Nullable(Of Decimal)

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _equNo
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

#End Region

    Protected Overrides Function GetIdValue() As Object
        Return _equNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides are trimmed before comparing. A Nothing argument throws on ToString.
        Return _equNo.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>
    ''' This is Friend so EQUInfoList in the same assembly can write tree paths while the public
    ''' TreeCode stays read-only.
    ''' </summary>
    Friend Sub SetTreeCode(ByVal treeCode As String)
        _treeCode = treeCode
    End Sub

    ''' <summary>
    ''' The chain of parent equipment, nearest first (this equipment first when includeMe); it
    ''' stops at equipment without a known parent or when the chain comes back on itself.
    ''' </summary>
    Public Function GetMyAncestor(ByVal includeMe As Boolean) As List(Of String)
        Dim result As New List(Of String)
        ' For example, if A's parent is B, B's parent is C and C has none, GetMyAncestor(True) on
        ' A gives A, B, C. A parent missing from the list is still added and ends the walk, and a
        ' chain A→B→A stops before A is added again.
        If includeMe Then result.Add(_equNo)
        Dim parent As String = _parentEqu
        Dim info As EQUInfo = Nothing
        While Not String.IsNullOrEmpty(parent) AndAlso Not result.Contains(parent) AndAlso parent <> _equNo
            result.Add(parent)
            ' ContainsCode reads the cached equipment, so the walk follows parents as they were
            ' last loaded.
            If Not EQUInfoList.ContainsCode(parent, info) Then Exit While
            parent = info.ParentEquNo
        End While
        Return result
    End Function

    ''' <summary>
    ''' Posts the pending adjustments as one meter reading of today whose deltas are the
    ''' adjustments; saving it moves the equipment's readings. The adjustments are then cleared.
    ''' </summary>
    Public Sub AdjustMeters()
        Dim reading As Meter = Meter.BlankMETER
        reading.EquNo = _equNo
        ' The reading is dated today. Only a meter with a pending adjustment gets a delta, and the
        ' other keeps the blank reading's value.
        reading.ReadingDate = Today.ToSunDate
        If Meter1Adjustment.HasValue Then reading.Delta = Meter1Adjustment.Value
        If Meter2Adjustment.HasValue Then reading.Delta2 = Meter2Adjustment.Value
        reading.Notes = SatResourceProxy.ResStr("Adjust meter")
        reading.Save()
        ' The adjustments are cleared only after Save returns. If Save throws, they stay pending
        ' and PostRevision can post them again.
        Meter1Adjustment = Nothing
        Meter2Adjustment = Nothing
    End Sub

    ''' <summary>
    ''' Stores a saved reading as the equipment's last readings. The average use per day is
    ''' smoothed: the weight percent of the use since the previous reading plus the rest of the
    ''' former average (a weight of 0 takes the new use alone). A meter without a label is left as
    ''' it is.
    ''' </summary>
    Friend Shared Sub UpdateEquipmentMeters(ByVal reading As Meter)
        ' An equipment number that is not in the cache gives a placeholder with empty labels, so
        ' neither meter block below changes its starting values.
        Dim equ As EQUInfo = EQUInfoList.GetEQUInfo(reading.EquNo)
        Dim readDate As SmartDate = reading.SReadingDate
        ' Each value starts as the equipment's current one, so a meter without a label is written
        ' back unchanged. DBValue turns an empty SmartDate into a database null.
        Dim ave1 As Decimal = equ._aveMeterUnit, ave2 As Decimal = equ._aveMeterUnit2
        Dim m1 As Decimal = equ._meterReading, m2 As Decimal = equ._meterReading2
        Dim d1 As Object = equ._readingDate.DBValue, d2 As Object = equ._readingDate2.DBValue
        If Not String.IsNullOrEmpty(equ._meterLab) Then
            ' The average is computed before d1 is replaced. It uses the old reading date and the
            ' delta that the saved reading carries.
            ave1 = SmoothedAverage(equ._aveMeterUnit, equ._meterWeightPrcnt, reading._delta.Float, equ._readingDate, readDate)
            m1 = reading.SMeter.Float
            d1 = readDate.DBValue
        End If
        If Not String.IsNullOrEmpty(equ._meterLab2) Then
            ave2 = SmoothedAverage(equ._aveMeterUnit2, equ._meter2WeightPrcnt, reading._delta2.Float, equ._readingDate2, readDate)
            m2 = reading.SMeter2.Float
            d2 = readDate.DBValue
        End If
        ' One parameterized UPDATE writes both meters of this equipment within the current
        ' business entity.
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateCommand
                cm.CommandText = "UPDATE velvatix_EQUIPMENT SET METER_READING=@M1, READING_DATE=@D1, AVE_METER_UNIT=@A1," & _
                    " METER_READING2=@M2, READING_DATE2=@D2, AVE_METER_UNIT2=@A2 WHERE DTB=@DTB AND EQU_NO=@EQU_NO"
                cm.Parameters.AddWithValue("@M1", m1)
                cm.Parameters.AddWithValue("@D1", d1)
                cm.Parameters.AddWithValue("@A1", ave1)
                cm.Parameters.AddWithValue("@M2", m2)
                cm.Parameters.AddWithValue("@D2", d2)
                cm.Parameters.AddWithValue("@A2", ave2)
                cm.Parameters.AddWithValue("@DTB", velvatixContext.CurrentBECode)
                cm.Parameters.AddWithValue("@EQU_NO", equ._equNo)
                cm.ExecuteNonQuery()
            End Using
        End Using
        ' The cached EQUInfo objects are not modified here. Dropping the cache makes the next read
        ' load the new readings.
        EQUInfoList.InvalidateCache()
    End Sub

    Private Shared Function SmoothedAverage(ByVal average As Decimal, ByVal weightPrcnt As Decimal, ByVal delta As Decimal, ByVal lastDate As SmartDate, ByVal newDate As SmartDate) As Decimal
        ' Without both dates, or when the new date is not after the old one, the average is kept,
        ' and this also avoids dividing by zero days.
        If lastDate.IsEmpty OrElse newDate.IsEmpty Then Return average
        Dim days As Double = (newDate.Date - lastDate.Date).TotalDays
        If days <= 0 Then Return average
        ' This is the use per day. For example, a delta of 60 over 4 days gives 15, and TotalDays
        ' can be fractional.
        Dim rate As Decimal = delta / CDec(days)
        ' A weight of 100 or more, or an average of zero, also takes the rate alone.
        If weightPrcnt <= 0 OrElse weightPrcnt >= 100 OrElse average = 0 Then Return rate
        ' For example, an average of 10 with weight 20 and rate 15 gives 10 × 80 / 100 + 15 × 20 /
        ' 100 = 8 + 3 = 11.
        Return average * (100 - weightPrcnt) / 100 + rate * weightPrcnt / 100
    End Function

#Region " Factory Methods "

    ''' <summary>Same columns and trimming as EQU.FetchObject.</summary>
    Friend Shared Function GetEQUInfo(ByVal dr As SafeDataReader) As EQUInfo
        Dim info As New EQUInfo
        With info
            ' Columns are read by name. SafeDataReader supplies empty strings and zeros for nulls,
            ' and text columns lose only their trailing spaces.
            ._equNo = dr.GetString("EQU_NO").TrimEnd
            ._descriptn = dr.GetString("DESCRIPTN").TrimEnd
            ._lookUp = dr.GetString("LOOK_UP").TrimEnd
            ._location = dr.GetString("LOCATION").TrimEnd
            ._parentEqu = dr.GetString("PARENT_EQU").TrimEnd
            ._meterLab = dr.GetString("METER_LAB").TrimEnd
            ._meterUnit = dr.GetString("METER_UNIT").TrimEnd
            ._meterWeightPrcnt = dr.GetDecimal("METER_WEIGHT_PRCNT")
            ' The date column is an integer, and it is handed to SmartDate through its Text
            ' property; the same applies to READING_DATE2.
            ._readingDate.Text = dr.GetInt32("READING_DATE")
            ._rollOver1 = dr.GetDecimal("ROLL_OVER1")
            ._meterReading = dr.GetDecimal("METER_READING")
            ._aveMeterUnit = dr.GetDecimal("AVE_METER_UNIT")
            ._meterLab2 = dr.GetString("METER_LAB2").TrimEnd
            ._meterUnit2 = dr.GetString("METER_UNIT2").TrimEnd
            ._meter2WeightPrcnt = dr.GetDecimal("METER2_WEIGHT_PRCNT")
            ._readingDate2.Text = dr.GetInt32("READING_DATE2")
            ._rollOver2 = dr.GetDecimal("ROLL_OVER2")
            ._meterReading2 = dr.GetDecimal("METER_READING2")
            ._aveMeterUnit2 = dr.GetDecimal("AVE_METER_UNIT2")
        End With
        Return info
    End Function

    Friend Shared Function EmptyEQUInfo(Optional ByVal pEquNo As String = "") As EQUInfo
        ' The placeholder has only the number, with empty labels and zero readings, so
        ' UpdateEquipmentMeters leaves its meters unchanged.
        Return New EQUInfo With {._equNo = pEquNo}
    End Function

    ''' <summary>
    ''' This is Private, so within this class instances come only from GetEQUInfo and EmptyEQUInfo.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

End Class

End Namespace
