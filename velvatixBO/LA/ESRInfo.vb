' Represents one read-only ESR reference entry, keyed by account code, reference, journal number
' and journal line, and carrying the ledger and six extended descriptions. An entry is built in
' one of two ways: from an SSRFMSC row, with keys read from KEY_FIELDS and descriptions from
' SUN_DATA, or as a key-only probe by EmptyESRInfo. GetIdValue joins the four keys with colons,
' and CompareTo splits such text back apart. This lets the list find entries from either a probe
' or its key string. The IInfo members expose the account code, the reference and the first
' description to generic lookup code.
Imports Csla
Imports System.Linq
Imports velvatix.Helper
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace LA
<Serializable()> _
Public Class ESRInfo
  Inherits ReadOnlyBase(Of ESRInfo)
  Implements IComparable
  Implements IInfo

#Region " Properties "

  Private _accntCode As String = String.Empty
  Public ReadOnly Property AccntCode() As String
    Get
      Return _accntCode
    End Get
  End Property

  Private _treference As String = String.Empty
  Public ReadOnly Property Treference() As String
    Get
      Return _treference
    End Get
  End Property

  Private _jrnalNo As String = String.Empty
  Public ReadOnly Property JrnalNo() As String
    Get
      Return _jrnalNo
    End Get
  End Property

  Private _jrnalLine As String = String.Empty
  Public ReadOnly Property JrnalLine() As String
    Get
      Return _jrnalLine
    End Get
  End Property

 
   Private _ldg As String = String.Empty
  Public ReadOnly Property Ldg() As String
    Get
      Return _ldg
    End Get
  End Property

  Private _extDescriptn1 As String = String.Empty
  Public ReadOnly Property ExtDescriptn1() As String
    Get
      Return _extDescriptn1
    End Get
  End Property
  Private _extDescriptn2 As String = String.Empty
  Public ReadOnly Property ExtDescriptn2() As String
    Get
      Return _extDescriptn2
    End Get
  End Property
  Private _extDescriptn3 As String = String.Empty
  Public ReadOnly Property ExtDescriptn3() As String
    Get
      Return _extDescriptn3
    End Get
  End Property
  Private _extDescriptn4 As String = String.Empty
  Public ReadOnly Property ExtDescriptn4() As String
    Get
      Return _extDescriptn4
    End Get
  End Property
  Private _extDescriptn5 As String = String.Empty
  Public ReadOnly Property ExtDescriptn5() As String
    Get
      Return _extDescriptn5
    End Get
  End Property
  Private _extDescriptn6 As String = String.Empty
  Public ReadOnly Property ExtDescriptn6() As String
    Get
      Return _extDescriptn6
    End Get
  End Property

  ''' <summary>
  ''' Builds the identity key account:reference:journal:line. The reference keeps its leading
  ''' spaces, while the other parts are fully trimmed. For example, account ' 123 ', reference ' AB
  ''' ', journal '45' and line '1' give '123: AB:45:1'. CSLA's ToString returns this text, and
  ''' lookups compare against it.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return String.Format("{0}:{1}:{2}:{3}", _
        _accntCode.Trim(), _
        _treference.TrimEnd() _
      , _jrnalNo.Trim _
      , _jrnalLine.Trim _
        )
  End Function

  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    ' Accepts either a key string or an ESRInfo, because both reduce to the same colon-joined text
    ' through ToString.
    Dim KeyVal As String = IDObject.ToString
    ' The pattern takes the text before the first colon, then each run after a colon, so
    ' '123:AB:45:1' gives four matches in key order. A key with fewer than four parts makes the
    ' indexing below throw.
    Dim colMatch As MatchCollection = Regex.Matches(KeyVal, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim ret_AccCode As String = colMatch(0).Value.Trim
    Dim ret_Treference As String = colMatch(1).Value.TrimEnd
    Dim ret_JrnalNo As String = colMatch(2).Value.Trim
    Dim ret_JrnalLine As String = colMatch(3).Value.Trim

    ' Compares field by field in key order, as text, so journal '10' sorts before '9'. Returns 0
    ' only when all four trimmed parts are equal.
    If _accntCode.Trim < ret_AccCode Then Return -1
    If _accntCode.Trim > ret_AccCode Then Return 1
    If _treference.TrimEnd < ret_Treference Then Return -1
    If _treference.TrimEnd > ret_Treference Then Return 1
    If _jrnalNo.Trim < ret_JrnalNo Then Return -1
    If _jrnalNo.Trim > ret_JrnalNo Then Return 1
    If _jrnalLine.Trim < ret_JrnalLine Then Return -1
    If _jrnalLine.Trim > ret_JrnalLine Then Return 1
    Return 0
  End Function

  Public ReadOnly Property Code() As String Implements IInfo.Code
    Get
      Return _accntCode
    End Get
  End Property

  Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
    Get
      Return _treference
    End Get
  End Property

  Public ReadOnly Property Description() As String Implements IInfo.Description
    Get
      Return _extDescriptn1
    End Get
  End Property

#End Region

#Region " Invalidate Cache "

  ''' <summary>
  ''' Clears the shared list cache for every instance, so the next GetESRInfoList call reloads from
  ''' the database.
  ''' </summary>
  Public Sub InvalidateCache()
    ESRInfoList.InvalidateCache()
  End Sub


#End Region

#Region " Factory Methods "
  Friend Shared Function GetESRInfo(ByVal dr As velvatix.BO.SSRFMSC) As ESRInfo

    Return New ESRInfo(dr)

  End Function

 
  ''' <summary>
  ''' Creates a key-only instance stamped with the current ledger and with empty descriptions. The
  ''' list uses it as a lookup probe and as the fallback result when nothing matches.
  ''' </summary>
  Friend Shared Function EmptyESRInfo(Optional ByVal pAccntCode As String = "" _
    , Optional ByVal pTreference As String = "" _
    , Optional ByVal pJrnalNo As String = "" _
    , Optional ByVal pJrnalLine As String = _
      "") As ESRInfo
    Dim MyESRInfo As New ESRInfo
    With MyESRInfo
      ._accntCode = pAccntCode
      ._treference = pTreference
      ._jrnalNo = pJrnalNo
      ._jrnalLine = pJrnalLine
      ._ldg = velvatix.Helper.Context.velvatixContext.CurrentLDG
    End With
    Return MyESRInfo
  End Function
#End Region

#Region " Constructors "

  Private Sub New(ByVal _ESR As velvatix.BO.SSRFMSC)
    ' Key parts come from the row's KEY_FIELDS and descriptions from SUN_DATA, each read by field
    ' name through the ESR schema, with trailing padding removed.
    Me._accntCode = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_accntCode", _ESR.KEY_FIELDS).TrimEnd
    Me._treference = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_treference", _ESR.KEY_FIELDS).TrimEnd
    Me._jrnalNo = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_jrnalNo", _ESR.KEY_FIELDS).TrimEnd
    Me._jrnalLine = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_jrnalLine", _ESR.KEY_FIELDS).TrimEnd
  
    ' The ledger comes from the row's LOOKUP column, the same column the list filters on when it
    ' loads.
    Me._ldg = _ESR.LOOKUP.TrimEnd
    Me._extDescriptn1 = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_extDescriptn1", _ESR.SUN_DATA).TrimEnd
    Me._extDescriptn2 = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_extDescriptn2", _ESR.SUN_DATA).TrimEnd
    Me._extDescriptn3 = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_extDescriptn3", _ESR.SUN_DATA).TrimEnd
    Me._extDescriptn4 = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_extDescriptn4", _ESR.SUN_DATA).TrimEnd
    Me._extDescriptn5 = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_extDescriptn5", _ESR.SUN_DATA).TrimEnd
    Me._extDescriptn6 = velvatix.BO.BusinessRules.ClassSchema(Of ESR).GetSubData("_extDescriptn6", _ESR.SUN_DATA).TrimEnd
  End Sub

  Private Sub New()
    ' prevent direct create
  End Sub

#End Region


End Class
End Namespace
