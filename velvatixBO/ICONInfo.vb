' Read-only snapshot of one icon row, carrying the same key, regex value and icon key as ICON,
' built from a velvatix_RFMSC row. The constructor unpacks KEY_FIELDS and PSM_DATA with
' ClassSchema(Of ICON), so it reads the exact layout ICON writes. Identity and ordering use ICON's
' colCode:iconNo form, and the IInfo members expose the column code, its root and the resource
' text of the icon key.
Imports System.Linq
Imports System.Data.Linq
Imports Csla
Imports velvatix.Helper.spcExtensions
Imports System.Text.RegularExpressions
Imports velvatix.Helper

<Serializable> _
Public Class ICONInfo
  Inherits ReadOnlyBase(Of ICONInfo)
  Implements IComparable
  Implements IInfo

#Region " Private Fields "
  Private _colCode As String = String.Empty
  Private _iconNo As String = String.Empty
  Private _regexValue As String = String.Empty
  Private _iconKey As String = String.Empty
  ''' <summary>
  ''' Image cache, filled on the first Picture read.
  ''' </summary>
  Private _picture As Image
#End Region

#Region " Business Properties and Methods "
  Public ReadOnly Property ColCode() As String
    Get
      Return _colCode
    End Get
  End Property
  Public ReadOnly Property IconNo() As String
    Get
      Return _iconNo
    End Get
  End Property
  Public ReadOnly Property RegexValue() As String
    Get
      Return _regexValue
    End Get
  End Property
  Public ReadOnly Property IconKey() As String
    Get
      Return _iconKey
    End Get
  End Property

  Public ReadOnly Property Picture() As Image
    Get
      ' Caching is safe here because the icon key cannot change after construction.
      If _picture Is Nothing Then
        _picture = velvatix.Helper.SatResourceProxy.ResImg(_iconKey)
      End If
      Return _picture
    End Get
  End Property

  Protected Overrides Function GetIdValue() As Object
    Return String.Format("{0}:{1}", _colCode.Trim, _iconNo.Trim)
  End Function

  ''' <summary>
  ''' Same ordering as ICON: column code first, icon number on ties, with the argument parsed as a
  ''' colCode:iconNo string.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim ID As String = IDObject.ToString
    Dim k As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim _colCode_ = k.Item(0).Value.Trim
    Dim _iconNo_ = k.Item(1).Value.Trim

    If _colCode.Trim < _colCode_ Then
      Return -1
    ElseIf _colCode.Trim > _colCode_ Then
      Return 1
    End If
    If _iconNo.Trim < _iconNo_ Then
      Return -1
    ElseIf _iconNo.Trim > _iconNo_ Then
      Return 1
    End If
    Return 0
  End Function

#Region " IInfo Interface "
  ReadOnly Property Code As String Implements IInfo.Code
    Get
      Return _colCode
    End Get
  End Property

  ReadOnly Property LookUp As String Implements IInfo.LookUp
    Get
      Return _colCode.Root
    End Get
  End Property

  ReadOnly Property Description As String Implements IInfo.Description
    Get
      ' The description is the resource string named by the icon key, not stored text.
      Return SatResourceProxy.ResStr(_iconKey)
    End Get
  End Property

  Public Sub InvalidateCache()
    ICONInfoList.InvalidateCache()
  End Sub

#End Region

#End Region

#Region " Factory Methods "
  ''' <summary>
  ''' Placeholder carrying only the key parts; regex value and icon key stay empty, so Picture
  ''' resolves an empty key.
  ''' </summary>
  Friend Shared Function EmptyICONInfo(Optional ByVal pColCode As String = "", Optional ByVal pIconNo As String = "") As ICONInfo
    Return New ICONInfo() With {._colCode = pColCode, ._iconNo = pIconNo}
  End Function
  Friend Shared Function GetICONInfo(ByVal dr As velvatix_RFMSC) As ICONInfo
    Return New ICONInfo(dr)
  End Function
  Private Sub New(ByVal rd As velvatix_RFMSC)
    'Called from Query

    With rd
      ' Uses the ICON field layout so the unpacked values match what ICON.DataPortal_Insert
      ' packed.
      _colCode = ClassSchema(Of ICON).GetSubData("_colCode", .KEY_FIELDS).TrimEnd
      _iconNo = ClassSchema(Of ICON).GetSubData("_iconNo", .KEY_FIELDS).TrimEnd
      _regexValue = ClassSchema(Of ICON).GetSubData("_regexValue", .PSM_DATA).TrimEnd
      _iconKey = ClassSchema(Of ICON).GetSubData("_iconKey", .PSM_DATA).TrimEnd
    End With
  End Sub

  Private Sub New()
    'Called from InfoList ( EmptyInfo )
  End Sub
#End Region

End Class
