' Read-only snapshot of one mapping row, built from a velvatix_RFMSC record by unpacking PSM_DATA
' with the same ClassSchema keys that the editable CATMAP uses. Instances come from the friend
' factory methods, which CATMAPInfoList can call. Header and description lookups fall back from
' the row's own text to the linked category and then to a resource string, while the IInfo members
' expose the stored values unchanged.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports System.Linq

<Serializable()> _
Public Class CATMAPInfo
  Inherits Csla.ReadOnlyBase(Of CATMAPInfo)
  Implements IComparable, velvatix.Helper.IInfo

  Public ReadOnly Property FieldId() As String
    Get
      Return _fieldId
    End Get
  End Property
  Private _fieldId As String = String.Empty

  Public ReadOnly Property LookupCategory() As String
    Get
      Return _lookupCategory
    End Get
  End Property
  Private _lookupCategory As String = String.Empty

  ''' <summary>
  ''' Returns the stored description if set, otherwise the linked category's description, otherwise
  ''' the resource string keyed by the field id; for example, an empty description with lookup
  ''' category "X" gives the Descriptn of category "X".
  ''' </summary>
  Public Function FieldDescriptn() As String
    If Not String.IsNullOrEmpty(_fieldDescriptn) Then Return _fieldDescriptn
    If Not String.IsNullOrEmpty(_lookupCategory) Then Return GetLinkedCategoryInfo.Descriptn
    Return ResStr(_fieldId)
  End Function
  Private _fieldDescriptn As String = String.Empty

  ''' <summary>
  ''' Same fallback order as FieldDescriptn, using the linked category's Header instead.
  ''' </summary>
  Public Function FieldHeader() As String
    If Not String.IsNullOrEmpty(_fieldHeader) Then Return _fieldHeader
    If Not String.IsNullOrEmpty(_lookupCategory) Then
      Dim _catLink As CATEGORYInfo = GetLinkedCategoryInfo()
      Return _catLink.Header
    End If
    Return ResStr(_fieldId)
  End Function
  Private _fieldHeader As String = String.Empty

  Public ReadOnly Property NonValidated() As Boolean
    Get
      Return _nonValidated.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property
  Private _nonValidated As String = String.Empty

  Public ReadOnly Property IsMultiValue() As Boolean
    Get
      Return _isMultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property
  Private _isMultiValue As String = String.Empty

  Protected Overrides Function GetIdValue() As Object
    Return _fieldId
  End Function

  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim tmpStr As String = IDObject.ToString
    Dim tstr As String = tmpStr.Trim
    If Me._fieldId.Trim < tstr Then Return -1
    If Me._fieldId.Trim > tstr Then Return 1
    Return 0
  End Function

  ''' <summary>
  ''' Code, LookUp and Description satisfy IInfo; Description returns the stored text without the
  ''' fallbacks of FieldDescriptn.
  ''' </summary>
  Public ReadOnly Property Code() As String Implements IInfo.Code
    Get
      Return _fieldId
    End Get
  End Property

  Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
    Get
      Return _lookupCategory
    End Get
  End Property

  ''' <summary>
  ''' Resolves the lookup category through the category info list, so an empty lookup category is
  ''' passed through as is.
  ''' </summary>
  Public Function GetLinkedCategoryInfo() As CATEGORYInfo
    Return CATEGORYInfoList.GetCATEGORYInfo(_lookupCategory)
  End Function

  Public ReadOnly Property Description() As String Implements IInfo.Description
    Get
      Return _fieldDescriptn
    End Get
  End Property

  Public Sub InvalidateCache()
    CATMAPInfoList.InvalidateCache()
  End Sub

  #Region " Private Ctors "
  Friend Shared Function GetCATMAPInfo(ByVal dr As velvatix_RFMSC) As CATMAPInfo
      Return New CATMAPInfo(dr)
  End Function

  ''' <summary>
  ''' Placeholder that holds only an id, with every other field left empty.
  ''' </summary>
  Friend Shared Function EmptyCATMAPInfo(Optional ByVal pFieldId As String = "") As CATMAPInfo
        Dim smp As CATMAPInfo = New CATMAPInfo
        With smp
            ._fieldId = pFieldId
        End With
        Return smp
    End Function

  Private Sub New(ByVal _CATMAP As velvatix_RFMSC)
    ' Only trailing spaces are removed from the key here, whereas the CATMAP fetch trims both
    ' ends.
    _fieldId = _CATMAP.KEY_FIELDS.TrimEnd
    _lookupCategory = ClassSchema(Of CATMAP).GetSubData("_lookupCategory", _CATMAP.PSM_DATA).Trim
    _fieldHeader = ClassSchema(Of CATMAP).GetSubData("_fieldHeader", _CATMAP.PSM_DATA).Trim
    _fieldDescriptn = ClassSchema(Of CATMAP).GetSubData("_fieldDescriptn", _CATMAP.PSM_DATA).Trim
    _nonValidated = ClassSchema(Of CATMAP).GetSubData("_nonValidated", _CATMAP.PSM_DATA).Trim
    _isMultiValue = ClassSchema(Of CATMAP).GetSubData("_isMultiValue", _CATMAP.PSM_DATA).Trim
  End Sub

  Private Sub New()
  End Sub

  #End Region

End Class
