' Holds one read-only supplier item record for lookups, keyed by an item code plus a one-character
' ranking. GetIdValue builds the "code:ranking" key, and CompareTo parses that same form back out
' of its argument's text. The list can therefore match records against either a key string or a
' probe instance. EmptyITSInfo makes key-only instances that serve as search probes and as
' not-found results.
Imports velvatix.Helper
Imports System.Data.Linq
Imports System.Linq.Expressions
Imports System.Text.RegularExpressions

Namespace PO

<Serializable()> _
Partial Public Class ITSInfo
  Inherits Csla.ReadOnlyBase(Of ITSInfo)
  Implements IComparable
  Implements IInfo


#Region " Business Properties "
  Private _itemCode As String
  Private _ranking As String
  Private _lookup As String
  Private _updated As String
  Private _descriptn1 As String
  Private _suppItemCode As String
  Private _leadTime As String
  Private _purchCost As SmartFloat
  Private _unitPurch As String
  Private _minQty As SmartFloat
  Private _wholeUnit As String
  Private _supplier As String
  Private _descriptn2 As String

  Public ReadOnly Property ItemCode() As String
    Get
      Return _itemCode
    End Get
  End Property

  Public ReadOnly Property Ranking() As String
    Get
      Return _ranking
    End Get
  End Property

  Public ReadOnly Property Updated() As String
    Get
      Return _updated
    End Get
  End Property

  Public ReadOnly Property Descriptn1() As String
    Get
      Return _descriptn1
    End Get
  End Property

  Public ReadOnly Property SuppItemCode() As String
    Get
      Return _suppItemCode
    End Get
  End Property

  Public ReadOnly Property LeadTime() As String
    Get
      Return _leadTime
    End Get
  End Property

  Public ReadOnly Property PurchCost() As Decimal
    Get
      Return _purchCost.Float
    End Get
  End Property

  Public ReadOnly Property UnitPurch() As String
    Get
      Return _unitPurch
    End Get
  End Property

  Public ReadOnly Property MinQty() As String
    Get
      Return _minQty.Text
    End Get
  End Property

  Public ReadOnly Property WholeUnit() As String
    Get
      Return _wholeUnit
    End Get
  End Property

  Public ReadOnly Property Supplier() As String
    Get
      Return _supplier
    End Get
  End Property

  Public ReadOnly Property Descriptn2() As String
    Get
      Return _descriptn2
    End Get
  End Property

#End Region

#Region "Business Methods"

  ' Override this method to change the
  ' Criteria properties used To find the item in the collection
  Protected Overrides Function GetIdValue() As Object

    ' The item code is trimmed but the ranking is not; code "A10  " with ranking "B" gives
    ' "A10:B".
    Return String.Format("{0}:{1}", _itemCode.Trim, _ranking)

  End Function

  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    ' Any argument is compared by its text, which must be in the "code:ranking" form.
    Dim s As String = IDObject.ToString()

    ' The anchored alternative matches the text before the first colon, and the lookbehind
    ' alternative matches each segment after a colon; "A10:B" yields "A10" then "B".
    Dim ms As MatchCollection = Regex.Matches(s, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim pItemCode As String = ms(0).Value.Trim
    ' Only the first character of the ranking segment is kept.
    Dim pRanking As Char = CChar(ms(1).Value.Trim)

    ' Item codes decide the order first, and rankings break ties only when the trimmed codes are
    ' equal.
    If _itemCode.Trim < pItemCode Then
      Return -1
    ElseIf _itemCode.Trim > pItemCode Then
      Return 1
    Else
      If _ranking.Trim < pRanking Then
        Return -1
      ElseIf _ranking.Trim > pRanking Then
        Return 1
      End If
    End If

    Return 0
  End Function

#End Region

#Region " IInfo Members "

  Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
    Get
      Return _itemCode
    End Get
  End Property

  Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
    Get
      ' Joins the first description and the supplier item code; "Bolt" and "AB12" give
      ' "Bolt-AB12".
      Return String.Format("{0}-{1}", _descriptn1, SuppItemCode)
    End Get
  End Property

  Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
    Get
      Return _lookup
    End Get
  End Property

#End Region

#Region " Cache mgmt "

  Public Sub InvalidateCache()
    ' Clears the shared list cache, so the next list request reloads from the database.
    ITSInfoList.InvalidateCache()
  End Sub

#End Region

#Region "Factory Methods"

  Friend Shared Function GetITSInfo(ByVal dr As SSRFITS) As ITSInfo

    Return New ITSInfo(dr)

  End Function

  ''' <summary>
  ''' Sets only the key fields, leaving all other fields unset.
  ''' </summary>
  Friend Shared Function EmptyITSInfo(Optional ByVal pItemCode As String = "", Optional ByVal pRanking As Char = vbNullChar) As ITSInfo

    ' The Char ranking is stored as a one-character string, so GetIdValue and CompareTo handle it
    ' like a loaded ranking.
    Return New ITSInfo() With {._itemCode = pItemCode,
                                  ._ranking = pRanking}
  End Function

#End Region

End Class
End Namespace
