Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace HR

''' <summary>
''' Read-only labour contract (velvatix_HR_EMPL_CONTRACT) for lists and reports. Identity and Code
''' are the contract number without its version, as in ELC.
''' </summary>
<Serializable()> _
Public Class ELCInfo
    Inherits Csla.ReadOnlyBase(Of ELCInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Holds only the number part of the packed CTR_NO column; the version part goes to _version.
    ''' </summary>
    Private _ctrNo As String = String.Empty
    Private _version As String = String.Empty
    Private _emplCode As String = String.Empty
    Private _ctrType As String = String.Empty
    ''' <summary>
    ''' Dates are loaded from integer columns through Text, and their properties return the Text
    ''' form.
    ''' </summary>
    Private _issuedDate As New SmartDate
    Private _expiryDate As New SmartDate
    Private _ctrStatus As String = String.Empty
    Private _suspend As String = String.Empty
    ''' <summary>
    ''' Loaded from the decimal column through Text; BaseSalary returns its Float value.
    ''' </summary>
    Private _baseSalary As New SmartFloat
    Private _convCode As String = String.Empty
    Private _notes As String = String.Empty
    Private _effectiveDate As New SmartDate

    Public ReadOnly Property CtrNo() As String
        Get
            Return _ctrNo
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return _version
        End Get
    End Property
    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property
    Public ReadOnly Property EmplName() As String
        Get
            ' Looked up on every read through the employee dictionary, so an unknown employee code
            ' gives an empty string.
            Return EMPInfoList.GetDescription(_emplCode)
        End Get
    End Property
    Public ReadOnly Property CtrType() As String
        Get
            Return _ctrType
        End Get
    End Property
    Public ReadOnly Property IssuedDate() As String
        Get
            Return _issuedDate.Text
        End Get
    End Property
    Public ReadOnly Property ExpiryDate() As String
        Get
            Return _expiryDate.Text
        End Get
    End Property
    Public ReadOnly Property CtrStatus() As String
        Get
            Return _ctrStatus
        End Get
    End Property
    Public ReadOnly Property Suspend() As String
        Get
            Return _suspend
        End Get
    End Property
    Public ReadOnly Property BaseSalary() As Decimal
        Get
            Return _baseSalary.Float
        End Get
    End Property
    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property
    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property
    Public ReadOnly Property EffectiveDate() As String
        Get
            Return _effectiveDate.Text
        End Get
    End Property

    ''' <summary>
    ''' Identity uses the contract number without the version, so two versions of one contract share
    ''' the same identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _ctrNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides are trimmed and compared ordinally, so "C01 " against "C01" gives 0 and "C10"
        ' sorts before "C9".
        Return String.CompareOrdinal(_ctrNo.Trim, IDObject.ToString.Trim)
    End Function

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _ctrNo
        End Get
    End Property
    ''' <summary>
    ''' LookUp is the employee code and Description the employee's name, so contract pickers show
    ''' who the contract belongs to.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _emplCode
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return EmplName
        End Get
    End Property

    Friend Shared Function GetELCInfo(ByVal dr As SafeDataReader) As ELCInfo
        Return New ELCInfo(dr)
    End Function

    Friend Shared Function EmptyELCInfo(Optional ByVal pCtrNo As String = "") As ELCInfo
        ' Only the key is set; every other field keeps its initial empty value, and a call with no
        ' argument gives an empty key.
        Return New ELCInfo With {._ctrNo = pCtrNo}
    End Function

    Private Sub New()
    End Sub

    ''' <summary>Same columns and key layout as ELC.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' CTR_NO packs the number and the version; ClassSchema(Of ELC).GetSubData takes the part
        ' named by each field, and both parts are trimmed.
        Dim s As String = dr.GetString("CTR_NO")
        _ctrNo = ClassSchema(Of ELC).GetSubData("_ctrNo", s).Trim
        _version = ClassSchema(Of ELC).GetSubData("_version", s).Trim
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _ctrType = dr.GetString("CTR_TYPE").TrimEnd
        ' Date columns are stored as integers and handed to SmartDate as text to parse.
        _issuedDate.Text = CStr(dr.GetInt32("ISSUED_DATE"))
        _expiryDate.Text = CStr(dr.GetInt32("EXPIRY_DATE"))
        ' CTR_STATUS packs the status and the suspend flag in the same way as CTR_NO.
        s = dr.GetString("CTR_STATUS")
        _ctrStatus = ClassSchema(Of ELC).GetSubData("_ctrStatus", s).Trim
        _suspend = ClassSchema(Of ELC).GetSubData("_suspend", s).Trim
        _baseSalary.Text = CStr(dr.GetDecimal("BASE_SALARY"))
        _convCode = dr.GetString("CONV_CODE").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
        ' EffectiveDate is taken from the UPDATED column.
        _effectiveDate.Text = CStr(dr.GetInt32("UPDATED"))
    End Sub

End Class

End Namespace
