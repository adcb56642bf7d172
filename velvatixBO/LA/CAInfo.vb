Imports Csla
Imports Csla.Data
Imports velvatix.Helper

Namespace LA
''' <summary>Read-only account (one SSRFACC row), cached by CAInfoList.</summary>
<Serializable()> _
Public Class CAInfo
    Inherits ReadOnlyBase(Of CAInfo)
    Implements IInfo

    ''' <summary>
    ''' Defaults are empty strings, so an EmptyCAInfo placeholder returns empty text, not Nothing,
    ''' from these properties.
    ''' </summary>
    Private _accntCode As String = String.Empty
    Private _lookup As String = String.Empty
    Private _accntName As String = String.Empty
    Private _accntType As String = String.Empty
    Private _suspend As String = String.Empty
    Private _convCntrl As String = String.Empty
    Private _convCode As String = String.Empty
    Private _addCode As String = String.Empty
    ''' <summary>
    ''' Zero on a placeholder, as is _paymntDay.
    ''' </summary>
    Private _accBalnce As Decimal
    Private _paymntTrm As String = String.Empty
    Private _paymntDay As Short
    Private _data1 As String = String.Empty
    Private _linkAcc As String = String.Empty
    Private _defBankCode As String = String.Empty
    Private _esrTemplate As String = String.Empty
    ''' <summary>
    ''' Ten slots each, indexed 0 to 9 for AnalA0..AnalA9 and T0..T9; the constructor fills every
    ''' slot with an empty string.
    ''' </summary>
    Private _anal(9) As String
    Private _requiredT(9) As String

    Public ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _accntCode
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            ' The stored name is converted with StrUtilities.VNI2UniCode on every read, while
            ' AccntCode and LookUp are returned as stored.
            Return StrUtilities.VNI2UniCode(_accntName)
        End Get
    End Property
    ''' <summary>Upper case, as CA stores it ("M" is a memo account).</summary>
    Public ReadOnly Property AccntType() As String
        Get
            Return _accntType
        End Get
    End Property
    ''' <summary>SUSPEND "S" is suspended and "C" closed; anything else is active.</summary>
    Public ReadOnly Property Status() As ItemStatus
        Get
            ' Trimmed and upper-cased here, so a lower-case "s" or "c" also counts; an empty value
            ' is active.
            Select Case _suspend.Trim.ToUpper
                Case "S" : Return ItemStatus.Suspended
                Case "C" : Return ItemStatus.Closed
                Case Else : Return ItemStatus.Active
            End Select
        End Get
    End Property
    ''' <summary>Only an exact "Y" reads as True, as in CA.</summary>
    Public ReadOnly Property ConvCntrl() As Boolean
        Get
            ' No case folding here, so "y" reads as False; surrounding spaces were already removed
            ' by Fetch.
            Return _convCntrl = "Y"
        End Get
    End Property
    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property
    Public ReadOnly Property AddCode() As String
        Get
            Return _addCode
        End Get
    End Property
    Public ReadOnly Property AccBalnce() As Decimal
        Get
            Return _accBalnce
        End Get
    End Property
    ''' <summary>Payment term: "" (days from the transaction date), "M" (days from the month end)
    ''' or "N" (months from today); PaymntDay gives the number.</summary>
    Public ReadOnly Property PaymntTrm() As String
        Get
            Return _paymntTrm
        End Get
    End Property
    Public ReadOnly Property PaymntDay() As Short
        Get
            Return _paymntDay
        End Get
    End Property
    Public ReadOnly Property DataAccessGroup() As String
        Get
            Return _data1
        End Get
    End Property
    Public ReadOnly Property LinkAcc() As String
        Get
            Return _linkAcc
        End Get
    End Property
    Public ReadOnly Property DefBankCode() As String
        Get
            Return _defBankCode
        End Get
    End Property
    Public ReadOnly Property EsrTemplate() As String
        Get
            Return _esrTemplate
        End Get
    End Property
    Public ReadOnly Property AnalA0() As String
        Get
            Return _anal(0)
        End Get
    End Property
    Public ReadOnly Property AnalA1() As String
        Get
            Return _anal(1)
        End Get
    End Property
    Public ReadOnly Property AnalA2() As String
        Get
            Return _anal(2)
        End Get
    End Property
    Public ReadOnly Property AnalA3() As String
        Get
            Return _anal(3)
        End Get
    End Property
    Public ReadOnly Property AnalA4() As String
        Get
            Return _anal(4)
        End Get
    End Property
    Public ReadOnly Property AnalA5() As String
        Get
            Return _anal(5)
        End Get
    End Property
    Public ReadOnly Property AnalA6() As String
        Get
            Return _anal(6)
        End Get
    End Property
    Public ReadOnly Property AnalA7() As String
        Get
            Return _anal(7)
        End Get
    End Property
    Public ReadOnly Property AnalA8() As String
        Get
            Return _anal(8)
        End Get
    End Property
    Public ReadOnly Property AnalA9() As String
        Get
            Return _anal(9)
        End Get
    End Property

    ''' <summary>
    ''' The account's own setting for analysis category "T0".."T9" (CA.RequiredTn): 1 when the
    ''' code must be entered ("Y"/"1"), 0 when it must not ("N"/"0"), -1 when the journal type
    ''' decides.
    ''' </summary>
    Public Function NeedT(ByVal TCategory As String) As Integer
        ' Nothing becomes empty and the input is trimmed and upper-cased, so " t3 " matches with
        ' digit 3, while "T10" or "A1" fail the pattern and give -1.
        Dim m = Text.RegularExpressions.Regex.Match(If(TCategory, String.Empty).Trim.ToUpper, "^T([0-9])$")
        If Not m.Success Then Return -1
        ' The single captured digit keeps the index within 0 to 9, and the stored value is never
        ' Nothing because the constructor and Fetch both assign strings; ToUpper lets "y" count as
        ' "Y", and a placeholder's empty value gives -1.
        Select Case _requiredT(CInt(m.Groups(1).Value)).ToUpper
            Case "Y", "1" : Return 1
            Case "N", "0" : Return 0
            Case Else : Return -1
        End Select
    End Function

    Protected Overrides Function GetIdValue() As Object
        ' Identity is the account code alone.
        Return _accntCode
    End Function


    ''' <summary>A placeholder that carries only the code.</summary>
    Public Shared Function EmptyCAInfo(Optional ByVal code As String = "") As CAInfo
        Dim info As New CAInfo
        ' Nothing becomes an empty code; every other field keeps its default.
        info._accntCode = If(code, String.Empty)
        Return info
    End Function

    Friend Shared Function GetCAInfo(ByVal dr As SafeDataReader) As CAInfo
        Dim info As New CAInfo
        ' Fetch runs on a fresh instance whose arrays the constructor has already filled.
        info.Fetch(dr)
        Return info
    End Function

    Private Sub New()
        ' Array elements start as Nothing, so without this loop NeedT's ToUpper would meet Nothing
        ' and the AnalA properties would return Nothing for a placeholder from EmptyCAInfo.
        For i As Integer = 0 To 9
            _anal(i) = String.Empty
            _requiredT(i) = String.Empty
        Next
    End Sub

    ''' <summary>Columns are read and trimmed as CA reads them; the required-analysis settings and
    ''' the ESR template are cut from ENTER_ANAL and USER_AREA by the CA schema.</summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        _accntCode = dr.GetString("ACCNT_CODE").Trim
        _lookup = dr.GetString("LOOKUP").Trim
        _accntName = dr.GetString("ACCNT_NAME").Trim
        ' Upper-cased at read, so a comparison with a memo type "M" also holds for rows stored in
        ' lower case.
        _accntType = dr.GetString("ACCNT_TYPE").Trim.ToUpper
        ' Kept as read after trimming; Status folds the case itself.
        _suspend = dr.GetString("SUSPEND").Trim
        _convCntrl = dr.GetString("CONV_CNTRL").Trim
        _convCode = dr.GetString("CONV_CODE").Trim
        _addCode = dr.GetString("ADD_CODE").Trim
        _accBalnce = dr.GetDecimal("ACC_BALNCE")
        _paymntTrm = dr.GetString("PAYMNT_TRM").Trim
        ' Read as a 16-bit integer to match the Short field.
        _paymntDay = dr.GetInt16("PAYMNT_DAY")
        _data1 = dr.GetString("DATA_1").Trim
        _linkAcc = dr.GetString("LINK_ACC").Trim
        _defBankCode = dr.GetString("DEF_BANK_CODE").Trim
        ' USER_AREA is passed untrimmed, so the CA schema's positions count from the column's
        ' first character; only the extracted piece is trimmed.
        _esrTemplate = ClassSchema(Of CA).GetSubData("_esrTemplate", dr.GetString("USER_AREA")).Trim
        ' Read once before the loop and sliced ten times.
        Dim enterAnal As String = dr.GetString("ENTER_ANAL")
        For i As Integer = 0 To 9
            ' Column names ANAL_A0 to ANAL_A9 are built from the index.
            _anal(i) = dr.GetString("ANAL_A" & i).Trim
            ' Schema field names _requiredT0 to _requiredT9 are built the same way, so the CA
            ' schema is asked for all ten.
            _requiredT(i) = ClassSchema(Of CA).GetSubData("_requiredT" & i, enterAnal).Trim
        Next
    End Sub
End Class
End Namespace
