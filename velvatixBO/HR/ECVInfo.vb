' Holds a read-only snapshot of one CV page row for lists and lookups, filled either from a
' data-context row or left empty with only a page number. Its values match the editable ECV
' fields, and the Helper.IInfo members map page number, employee code and notes to Code, LookUp
' and Description. The employee name is not stored and is looked up again on every read.
Option Strict Off
Namespace HR
<Serializable()> Public Class ECVInfo
  Inherits Csla.ReadOnlyBase(Of ECVInfo)

  Implements IComparable
  Implements Helper.IInfo
#Region " Properties "

  Private _pageNo As Integer
  Public ReadOnly Property PageNo() As Integer
    Get
      Return _pageNo
    End Get

  End Property

  Private _emplCode As String = String.Empty
  Public ReadOnly Property EmplCode() As String
    Get
      Return _emplCode
    End Get

  End Property
  ''' <summary>
  ''' Resolved through EMPInfoList on each access, so it reflects that list's current content
  ''' instead of a stored value.
  ''' </summary>
  Public ReadOnly Property EmplName() As String
    Get
      Return EMPInfoList.GetDescription(_emplCode)
    End Get
  End Property

  Private _fromDate As Helper.SmartDate
  Public ReadOnly Property FromDate() As String
    Get
      Return _fromDate.Text
    End Get

  End Property

  Private _toDate As Helper.SmartDate
  Public ReadOnly Property ToDate() As String
    Get
      Return _toDate.Text
    End Get

  End Property

  Private _workPosition As String = String.Empty
  Public ReadOnly Property WorkPosition() As String
    Get
      Return _workPosition
    End Get

  End Property

  Private _company As String = String.Empty
  Public ReadOnly Property Company() As String
    Get
      Return _company
    End Get

  End Property

  Private _project As String = String.Empty
  Public ReadOnly Property Project() As String
    Get
      Return _project
    End Get

  End Property

  Private _achivements As String = String.Empty
  Public ReadOnly Property Achivements() As String
    Get
      Return _achivements
    End Get

  End Property

  Private _reference As String = String.Empty
  Public ReadOnly Property Reference() As String
    Get
      Return _reference
    End Get

  End Property

  Private _notes As String = String.Empty
  Public ReadOnly Property Notes() As String
    Get
      Return _notes
    End Get

  End Property

  Private _updated As Integer
  Public ReadOnly Property Updated() As Integer
    Get
      Return _updated
    End Get

  End Property

  Private _updatedBy As String = String.Empty
  Public ReadOnly Property UpdatedBy() As String
    Get
      Return _updatedBy
    End Get

  End Property

#End Region

  Protected Overrides Function GetIdValue() As Object

    Return _pageNo

  End Function

  ''' <summary>
  ''' Matches ECV.CompareTo: the argument is trimmed, converted through Nz with a fallback of 0, and
  ''' compared with the page number.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim strID As String = IDObject.ToString.Trim
    Dim intID As Integer = Helper.StrUtilities.Nz(strID, 0)
    If _pageNo < intID Then
      Return -1
    ElseIf _pageNo > intID Then
      Return 1
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' The integer page number is returned as text through the implicit conversion that Option Strict
  ''' Off allows; page 42 becomes "42".
  ''' </summary>
  Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
    Get
      Return _pageNo
    End Get
  End Property

  Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
    Get
      Return _emplCode
    End Get
  End Property

  Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
    Get
      Return _notes
    End Get
  End Property
  ''' <summary>
  ''' An instance entry point to the shared cache clear; it affects the whole list, not only this
  ''' item.
  ''' </summary>
  Public Sub InvalidateCache()
    ECVInfoList.InvalidateCache()
  End Sub
#Region " Factory Methods "

  Friend Shared Function GetECVInfo(ByVal dr As velvatix_HR_EMPL_CV) As ECVInfo

    Return New ECVInfo(dr)

  End Function
  ''' <summary>
  ''' An omitted page argument is Nothing, which for an Integer is 0; all other fields keep their
  ''' empty defaults.
  ''' </summary>
  Friend Shared Function EmptyECVInfo(Optional ByVal pPageNo As Integer = Nothing) As ECVInfo
    Dim empty As New ECVInfo
    With empty
      ._pageNo = pPageNo
    End With
    Return empty
  End Function
  ''' <summary>
  ''' Mirrors the field mapping of ECV.DataPortal_Fetch: text columns are trimmed and dates are
  ''' assigned through SmartDate.Text.
  ''' </summary>
  Private Sub New(ByVal _row As velvatix_HR_EMPL_CV)

    _pageNo = _row.PAGE_NO
    _emplCode = _row.EMPL_CODE.Trim
    _fromDate.Text = _row.FROM_DATE
    _toDate.Text = _row.TO_DATE
    _workPosition = _row.WORK_POSITION.Trim
    _company = _row.COMPANY.Trim
    _project = _row.PROJECT.Trim
    _achivements = _row.ACHIVEMENTS.Trim
    _reference = _row.REFERENCE.Trim
    _notes = _row.NOTES.Trim
    _updated = _row.UPDATED
    _updatedBy = _row.UPDATED_BY.Trim

  End Sub

  ''' <summary>
  ''' Used by EmptyECVInfo; it leaves every field at its declared default.
  ''' </summary>
  Private Sub New()
    '' accessor
  End Sub

#End Region

End Class
End Namespace
