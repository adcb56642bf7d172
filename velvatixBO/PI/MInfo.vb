' A read-only, serializable row holding one grouped stock movement line: movement reference, date,
' indicator, batch, quantity, three values, period, movement type, entering id, and ten analysis
' codes with their descriptions. MInfoList creates each instance by calling GetMInfo for the
' current reader row. The private constructor runs Fetch, then FetchObject, which copies and trims
' the columns. After that, only the ten description fields can change, because MInfoList writes
' them directly as Friend fields. Several interface members share fields: Description and the
' document-link reference return the movement reference, Code returns the batch number, and both
' LookUp members return the movement type.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Namespace PI
<Serializable()> Public Class MInfo
    Inherits ReadOnlyBase(Of MInfo)
    Implements IDocLink
    Implements velvatix.Helper.IInfo

#Region " Variables "

    ''' <summary>
    ''' Backs MvmntRef, Description and Get_DOL_Reference, so all three always return the same
    ''' trimmed text.
    ''' </summary>
    Private _mvmntRef As String = String.Empty
    ''' <summary>
    ''' Filled in FetchObject from an integer column turned into text. It is read back both as a
    ''' formatted string and as DBValue inside the identity key.
    ''' </summary>
    Private _mvmntDate As velvatix.Helper.SmartDate
    Private _riInd As String = String.Empty
    Private _batchNo As String = String.Empty
    Private _quantity As Decimal
    Private _stdValue As Decimal
    Private _latValue As Decimal
    Private _aveValue As Decimal
    ''' <summary>
    ''' Created up front so FetchObject can assign its Text directly.
    ''' </summary>
    Private _period As New SmartPeriod
    ''' <summary>
    ''' Backs both the public LookUp and the private IInfo.LookUp implementation.
    ''' </summary>
    Private _mvmntType As String = String.Empty
    Private _idEntered As String = String.Empty
    Private _analM0 As String = String.Empty
    Private _analM1 As String = String.Empty
    Private _analM2 As String = String.Empty
    Private _analM3 As String = String.Empty
    Private _analM4 As String = String.Empty
    Private _analM5 As String = String.Empty
    Private _analM6 As String = String.Empty
    Private _analM7 As String = String.Empty
    Private _analM8 As String = String.Empty
    Private _analM9 As String = String.Empty
    ''' <summary>
    ''' Friend so MInfoList.Add_M_Code_Descriptions can set these after the fetch. They stay empty
    ''' unless that method runs and finds the matching code in its dictionary.
    ''' </summary>
    Friend _analDescM0 As String = String.Empty
    Friend _analDescM1 As String = String.Empty
    Friend _analDescM2 As String = String.Empty
    Friend _analDescM3 As String = String.Empty
    Friend _analDescM4 As String = String.Empty
    Friend _analDescM5 As String = String.Empty
    Friend _analDescM6 As String = String.Empty
    Friend _analDescM7 As String = String.Empty
    Friend _analDescM8 As String = String.Empty
    Friend _analDescM9 As String = String.Empty
#End Region

#Region " Properties "

    Public ReadOnly Property MvmntRef() As String
        Get
            Return _mvmntRef
        End Get
    End Property

    ''' <summary>
    ''' Returns the movement reference rather than a separate description column.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _mvmntRef
        End Get
    End Property

    ''' <summary>
    ''' Passes a year-month-day pattern to SmartDate's ToString, so callers get text, not a date
    ''' value.
    ''' </summary>
    Public ReadOnly Property MvmntDate() As String
        Get
            Return _mvmntDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public ReadOnly Property RiInd() As String
        Get
            Return _riInd
        End Get
    End Property

    ''' <summary>
    ''' Marks BatchNo as the key for data-bound controls. The list queries group by more than the
    ''' batch, so several rows can share one batch number.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)>
    Public ReadOnly Property BatchNo() As String
        Get
            Return _batchNo
        End Get
    End Property

    ''' <summary>
    ''' Exposes the batch number as the IInfo code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _batchNo
        End Get
    End Property

    Public ReadOnly Property Quantity() As Decimal
        Get
            Return _quantity
        End Get
    End Property

    ''' <summary>
    ''' Value1, Value2 and Value3 map to the STD_VALUE, LAT_VALUE and AVE_VALUE columns, which the
    ''' list queries sum per group.
    ''' </summary>
    Public ReadOnly Property Value1() As Decimal
        Get
            Return _stdValue
        End Get
    End Property

    Public ReadOnly Property Value2() As Decimal
        Get
            Return _latValue
        End Get
    End Property

    Public ReadOnly Property Value3() As Decimal
        Get
            Return _aveValue
        End Get
    End Property

    ''' <summary>
    ''' The pattern is interpreted by SmartPeriod itself. The Text it was loaded with came from the
    ''' integer PERIOD column.
    ''' </summary>
    Public ReadOnly Property Period() As String
        Get
            Return _period.ToString("yyyy-ppp")
        End Get
    End Property

    ''' <summary>
    ''' Private so the member is reached only through IInfo. It gives the same value as the public
    ''' LookUp.
    ''' </summary>
    Private ReadOnly Property IInfo_LookUp() As String Implements IInfo.LookUp
        Get
            Return _mvmntType
        End Get
    End Property

    Public ReadOnly Property IdEntered() As String
        Get
            Return _idEntered
        End Get
    End Property

    ''' <summary>
    ''' AnalM0 to AnalM9 hold the raw trimmed codes. Readable text comes from the matching AnalDesc
    ''' properties.
    ''' </summary>
    Public ReadOnly Property AnalM0() As String
        Get
            Return _analM0
        End Get
    End Property

    Public ReadOnly Property AnalM1() As String
        Get
            Return _analM1
        End Get
    End Property

    Public ReadOnly Property AnalM2() As String
        Get
            Return _analM2
        End Get
    End Property

    Public ReadOnly Property AnalM3() As String
        Get
            Return _analM3
        End Get
    End Property

    Public ReadOnly Property AnalM4() As String
        Get
            Return _analM4
        End Get
    End Property

    Public ReadOnly Property AnalM5() As String
        Get
            Return _analM5
        End Get
    End Property

    Public ReadOnly Property AnalM6() As String
        Get
            Return _analM6
        End Get
    End Property

    Public ReadOnly Property AnalM7() As String
        Get
            Return _analM7
        End Get
    End Property

    Public ReadOnly Property AnalM8() As String
        Get
            Return _analM8
        End Get
    End Property

    Public ReadOnly Property AnalM9() As String
        Get
            Return _analM9
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string until Add_M_Code_Descriptions supplies a description for AnalM0.
    ''' </summary>
    Public ReadOnly Property AnalDescM0() As String
        Get
            Return _analDescM0
        End Get
    End Property

    Public ReadOnly Property AnalDescM1() As String
        Get
            Return _analDescM1
        End Get
    End Property

    Public ReadOnly Property AnalDescM2() As String
        Get
            Return _analDescM2
        End Get
    End Property

    Public ReadOnly Property AnalDescM3() As String
        Get
            Return _analDescM3
        End Get
    End Property

    Public ReadOnly Property AnalDescM4() As String
        Get
            Return _analDescM4
        End Get
    End Property

    Public ReadOnly Property AnalDescM5() As String
        Get
            Return _analDescM5
        End Get
    End Property

    Public ReadOnly Property AnalDescM6() As String
        Get
            Return _analDescM6
        End Get
    End Property

    Public ReadOnly Property AnalDescM7() As String
        Get
            Return _analDescM7
        End Get
    End Property

    Public ReadOnly Property AnalDescM8() As String
        Get
            Return _analDescM8
        End Get
    End Property

    Public ReadOnly Property AnalDescM9() As String
        Get
            Return _analDescM9
        End Get
    End Property

    Public ReadOnly Property LookUp() As String
        Get
            Return _mvmntType
        End Get
    End Property

#End Region

#Region " Base Overrides "

    Protected Overrides Function GetIdValue() As Object

        Return String.Format("{0}:{1}:{2}:{3}:{4}",
            _batchNo, _mvmntRef, _mvmntDate.DBValue, _riInd, _idEntered)

    End Function

    Public Shadows Sub InvalidateCache()

    End Sub

#End Region


#Region " Factory Methods "

    ''' <summary>
    ''' Called once per row by MInfoList.ExecuteFetch. The reader must already be positioned on a
    ''' row by Read.
    ''' </summary>
    Friend Shared Function GetMInfo(ByVal dr As SafeDataReader) As MInfo

        Return New MInfo(dr)

    End Function

    ''' <summary>
    ''' Private, so instances come only from a reader through GetMInfo.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)

        Fetch(dr)

    End Sub

#End Region

#Region " Data Access & Evnts"

    Private Sub Fetch(ByVal dr As SafeDataReader)

        FetchObject(dr)

    End Sub

    ''' <summary>
    ''' Reads each column by name, so the query must return every column named here. Both MInfoList
    ''' queries do, summing the amounts and taking MAX of each analysis code. Descriptions are not
    ''' read here.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)

        With dr
            _mvmntRef = .GetString("MVMNT_REF").Trim
            ' The integer is converted with CStr, so a value of 20210305 becomes the text
            ' "20210305" before SmartDate parses it.
            _mvmntDate.Text = CStr(.GetInt32("MVMNT_DATE"))
            _riInd = .GetString("RI_IND").Trim
            _batchNo = .GetString("BATCH_NO").Trim
            _quantity = .GetDecimal("QUANTITY")
            _stdValue = .GetDecimal("STD_VALUE")
            _latValue = .GetDecimal("LAT_VALUE")
            _aveValue = .GetDecimal("AVE_VALUE")
            ' Same integer-to-text handoff as the date, this time into SmartPeriod.
            _period.Text = CStr(.GetInt32("PERIOD"))
            _mvmntType = .GetString("MVMNT_TYPE").Trim
            _idEntered = .GetString("ID_ENTERED").Trim
            _analM0 = .GetString("ANAL_M0").Trim
            _analM1 = .GetString("ANAL_M1").Trim
            _analM2 = .GetString("ANAL_M2").Trim
            _analM3 = .GetString("ANAL_M3").Trim
            _analM4 = .GetString("ANAL_M4").Trim
            _analM5 = .GetString("ANAL_M5").Trim
            _analM6 = .GetString("ANAL_M6").Trim
            _analM7 = .GetString("ANAL_M7").Trim
            _analM8 = .GetString("ANAL_M8").Trim
            _analM9 = .GetString("ANAL_M9").Trim
        End With

    End Sub


#End Region

#Region " Interface Implementation "

    ''' <summary>
    ''' The document-link reference is the movement reference.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return _mvmntRef
    End Function

    ''' <summary>
    ''' Returns the same transaction type for every row, whatever its movement type.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "INV"
    End Function
#End Region

End Class
End Namespace
