Imports velvatix.Helper

Namespace HR

''' <summary>
''' Read-only health check-up page (velvatix_HR_EMPL_HEALTH) for lists. Identity and Code are the
''' page number.
''' </summary>
<Serializable()> _
Public Class EHRInfo
    Inherits Csla.ReadOnlyBase(Of EHRInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Only the key, employee, doctor, notes and update columns are kept, so list rows carry none
    ''' of the medical fields that EHR holds.
    ''' </summary>
    Private _pageNo As Integer
    ''' <summary>
    ''' Text fields start empty so an info built by EmptyEHRInfo, which sets only the page number,
    ''' yields empty strings rather than Nothing.
    ''' </summary>
    Private _emplCode As String = String.Empty
    Private _doctorName As String = String.Empty
    Private _notes As String = String.Empty
    Private _updated As New SmartDate
    Private _updatedBy As String = String.Empty

    Public ReadOnly Property PageNo() As Integer
        Get
            Return _pageNo
        End Get
    End Property
    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property
    Public ReadOnly Property DoctorName() As String
        Get
            Return _doctorName
        End Get
    End Property
    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    ''' <summary>
    ''' Identity is the page number alone, as in EHR.GetIdValue; the database code is not part of
    ''' it.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _pageNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The candidate is trimmed and converted with ToInteger, so either an integer or numeric
        ' text can be passed; a Nothing candidate throws at ToString.
        Return _pageNo.CompareTo(IDObject.ToString.Trim.ToInteger)
    End Function

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            ' Page 42 gives the code "42"; LookUp gives the employee code instead.
            Return _pageNo.ToString
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _emplCode
        End Get
    End Property
    ''' <summary>The name of the employee, from the cached employee list.</summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return EMPInfoList.GetDescription(_emplCode)
        End Get
    End Property

    Friend Shared Function GetEHRInfo(ByVal row As velvatix_HR_EHR) As EHRInfo
        Return New EHRInfo(row)
    End Function

    Friend Shared Function EmptyEHRInfo(Optional ByVal pPageNo As Integer = 0) As EHRInfo
        ' With no argument this gives page 0, every text field empty and Updated from a fresh
        ' SmartDate.
        Return New EHRInfo With {._pageNo = pPageNo}
    End Function

    Private Sub New()
    End Sub

    ''' <summary>Same trimming as EHR.DataPortal_Fetch.</summary>
    Private Sub New(ByVal row As velvatix_HR_EHR)
        _pageNo = row.PAGE_NO
        _emplCode = row.EMPL_CODE.Trim
        _doctorName = row.DOCTOR_NAME.Trim
        _notes = row.NOTES.Trim
        ' UPDATED is passed to SmartDate's Text setter and is not trimmed like the text columns.
        _updated.Text = row.UPDATED
        _updatedBy = row.UPDATED_BY.Trim
    End Sub

End Class

End Namespace
