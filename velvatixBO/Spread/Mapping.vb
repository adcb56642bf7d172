' Holds one field-mapping entry as plain string properties, and builds a display name from the
' description plus a key made from the mandatory flag and the id.
Namespace Spread
Public Class Mapping
#Region "private vars"
  Dim _id As String
  Dim _descriptn As String
  Dim _mapTo As String
  Dim _isMandatory As String
#End Region

  Public Property Id() As String
    Get
      Return _id
    End Get
    Set(ByVal value As String)
      _id = value
    End Set
  End Property

  Public Property Descriptn() As String
    Get
      Return _descriptn
    End Get
    Set(ByVal value As String)
      _descriptn = value
    End Set
  End Property

  Public ReadOnly Property Name() As String
    Get
      ' For Descriptn "Amount", Id "12" and IsMandatory "Y", this gives "Amount (d__12)".
      Return String.Format("{0} ({1})", Me._descriptn, GetFieldMapRange())
    End Get
  End Property

  Function GetFieldMapRange() As String
    ' Only an exact, case-sensitive "Y" selects "d"; any other value selects "f". If IsMandatory
    ' was never set, calling Equals on Nothing throws.
    Return String.Format("{0}__{1}", If(Me._isMandatory.Equals("Y"), "d", "f"), Me._id)
  End Function

  Public Property MapTo() As String
    Get
      Return _mapTo
    End Get
    Set(ByVal value As String)
      _mapTo = value
    End Set
  End Property

  Public Property IsMandatory() As String
    Get
      Return _isMandatory
    End Get
    Set(ByVal value As String)
      _isMandatory = value
    End Set
  End Property

End Class
End Namespace
