' Holds one mail template read from a reference-data row: its code, the lookup value used for
' access checks, the updated value and the decompressed body. The dictionary overload of
' GenerateMailBody builds the base text. It rewrites image and link prefixes and fills dictionary,
' user and time placeholders. The recipient overload calls it first, then fills recipient fields
' and moves dol_id link numbers into the caller's list. Instances come only from the factory
' methods, and they are kept in the shared cache in MCTInfoList.
Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace Mail
<Serializable()> _
Public Class MCTInfo
  Inherits Csla.ReadOnlyBase(Of velvatix.BO.Mail.MCTInfo)
  Implements IComparable, Helper.IInfo

#Region " Constructors "

  ''' <summary>
  ''' Used by the list fetch, one call per row that passes the table filter.
  ''' </summary>
  Friend Shared Function GetMCTInfo(ByVal dr As velvatix_RFMSC) As MCTInfo
    Return New MCTInfo(dr)
  End Function

  ''' <summary>
  ''' Returns a template with the given code and empty lookup, updated value and body, so lookups
  ''' that find nothing still hand back a usable object.
  ''' </summary>
  Friend Shared Function EmptyMCTInfo(Optional ByVal pTemplateCode As String = "") As MCTInfo
    Dim result As New MCTInfo With {._templateCode = pTemplateCode}
    Return result
  End Function

  ''' <summary>
  ''' Key, lookup and updated values are trimmed, so later code lookups must use trimmed codes. The
  ''' body is stored after Compressor.Decompress of the trimmed data column.
  ''' </summary>
  Private Sub New(ByVal _row As velvatix_RFMSC)
    Me._templateCode = _row.KEY_FIELDS.Trim
    Me._dag = _row.LOOKUP.Trim
    Me._updated = _row.UPDATED.Trim
    _Body = velvatix.Helper.Compressor.Decompress(_row.PSM_DATA.Trim)
  End Sub

  Private Sub New()
    ' require use of factory methods
  End Sub

#End Region

#Region " Core-behavior "

  'Properties

  Private _templateCode As String = String.Empty
  ReadOnly Property TemplateCode() As String
    Get
      Return _templateCode
    End Get
  End Property

  ''' <summary>
  ''' The template code is the identity CSLA uses for this object.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _templateCode
  End Function

  Private _updated As String = String.Empty
  ReadOnly Property Updated() As String
    Get
      Return Me._updated
    End Get
  End Property

  Private _dag As String = String.Empty
  Public ReadOnly Property Dag() As String
    Get
      Return _dag
    End Get
  End Property

  Private _Body As String = String.Empty

  Function Body() As String
    Return _Body
  End Function

  ''' <summary>
  ''' Compares this trimmed code with the trimmed text of the argument, using Visual Basic string
  ''' comparison as set by Option Compare. A Nothing argument throws on ToString.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
    Dim p As String = IDObject.ToString
    Dim o As String = p.Trim
    If Me._templateCode.Trim < o Then
      Return -1
    ElseIf Me._templateCode.Trim > o Then
      Return 1
    Else
      Return 0
    End If
  End Function

  ReadOnly Property Code() As String Implements Helper.IInfo.Code
    Get
      Return Me._templateCode
    End Get
  End Property

  ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
    Get
      Return Me._dag
    End Get
  End Property

  ''' <summary>
  ''' Through IInfo the description is the updated value, not text from the template.
  ''' </summary>
  ReadOnly Property Description() As String Implements Helper.IInfo.Description
    Get
      Return Me._updated
    End Get
  End Property

#End Region

#Region " Shared Methods "

  ''' <summary>
  ''' Clears the shared list and dictionary for all templates, not just this one, so the next lookup
  ''' fetches again.
  ''' </summary>
  Sub InvalidateCache()
    MCTInfoList.InvalidateCache()
  End Sub
#End Region

#Region " Methods "

  ''' <summary>
  ''' Placeholders are collected once, in lower case, from the text after the dictionary pass. Each
  ''' Pn, Name and Email is replaced only if found there. Tokens such as {dol_id=...} are not
  ''' collected, because "=" is outside the token pattern.
  ''' </summary>
  Function GenerateMailBody(ByVal pReceipient As Receipient, ByVal AttachedDocLinks As List(Of Integer), Optional ByVal dic As Generic.Dictionary(Of String, String) = Nothing) As String

    Dim mailBody = GenerateMailBody(dic)

        Dim Mtcs As MatchCollection = Regex.Matches(mailBody, "\{[A-Za-z0-9,_,\.]+\}")
        Dim strMtcs As List(Of String) = (From m As Match In Mtcs Let v = m.Value.ToLower Select v).ToList

    ' The presence check and these patterns both ignore case, so {P1} to {P20} are replaced in any
    ' case.
    If strMtcs.Contains("{p10}") Then mailBody = Regex.Replace(mailBody, "\{P10\}", pReceipient.P10, RegexOptions.IgnoreCase)

    If strMtcs.Contains("{p1}") Then mailBody = Regex.Replace(mailBody, "\{P1\}", pReceipient.P1, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p2}") Then mailBody = Regex.Replace(mailBody, "\{P2\}", pReceipient.P2, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p3}") Then mailBody = Regex.Replace(mailBody, "\{P3\}", pReceipient.P3, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p4}") Then mailBody = Regex.Replace(mailBody, "\{P4\}", pReceipient.P4, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p5}") Then mailBody = Regex.Replace(mailBody, "\{P5\}", pReceipient.P5, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p6}") Then mailBody = Regex.Replace(mailBody, "\{P6\}", pReceipient.P6, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p7}") Then mailBody = Regex.Replace(mailBody, "\{P7\}", pReceipient.P7, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p8}") Then mailBody = Regex.Replace(mailBody, "\{P8\}", pReceipient.P8, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p9}") Then mailBody = Regex.Replace(mailBody, "\{P9\}", pReceipient.P9, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p11}") Then mailBody = Regex.Replace(mailBody, "\{P11\}", pReceipient.P11, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p12}") Then mailBody = Regex.Replace(mailBody, "\{P12\}", pReceipient.P12, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p13}") Then mailBody = Regex.Replace(mailBody, "\{P13\}", pReceipient.P13, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p14}") Then mailBody = Regex.Replace(mailBody, "\{P14\}", pReceipient.P14, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p15}") Then mailBody = Regex.Replace(mailBody, "\{P15\}", pReceipient.P15, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p16}") Then mailBody = Regex.Replace(mailBody, "\{P16\}", pReceipient.P16, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p17}") Then mailBody = Regex.Replace(mailBody, "\{P17\}", pReceipient.P17, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p18}") Then mailBody = Regex.Replace(mailBody, "\{P18\}", pReceipient.P18, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p19}") Then mailBody = Regex.Replace(mailBody, "\{P19\}", pReceipient.P19, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{p20}") Then mailBody = Regex.Replace(mailBody, "\{P20\}", pReceipient.P20, RegexOptions.IgnoreCase)

    ' Runs with no presence check: {Key} and {KeyCols}, in any case, both become the recipient's
    ' KeyCols.
    mailBody = Regex.Replace(mailBody, "\{Key\}|\{KeyCols\}", pReceipient.KeyCols, RegexOptions.IgnoreCase)

    If strMtcs.Contains("{name}") Then mailBody = Regex.Replace(mailBody, "\{Name\}", pReceipient.Name, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{email}") Then mailBody = Regex.Replace(mailBody, "\{Email\}", pReceipient.Email, RegexOptions.IgnoreCase)

        'dol_id
        If Not AttachedDocLinks Is Nothing Then
            '  document link is special case
            Helper.TextLogger.Debug("Search document links and attached to the email: '{dol_id=linkNumbers}'")
            ' If AttachedDocLinks is Nothing this block is skipped and any dol_id markup stays in
            ' the body.
            Dim RgxDOL_ID As String = "\{dol_id=[^\}]*\}"
            Dim RgxVal As String = "(?<=\{dol_id=)[^\}]*"
            ' Only the first dol_id markup supplies numbers, but the next line removes every one
            ' of them.
            Dim LinkNumbers As String = System.Text.RegularExpressions.Regex.Match(mailBody, RgxVal).Value
            mailBody = Regex.Replace(mailBody, RgxDOL_ID, String.Empty)

            If Not String.IsNullOrEmpty(LinkNumbers) Then
                ' For example "{dol_id=12|7;12}" splits into 12, 7 and 12, and adds 12 then 7 once
                ' each. Values that are not above zero are skipped.
                For Each LinkNumber As String In LinkNumbers.Split(New Char() {"|"c, ";"c, ","c})
                    Dim iLinkNumber As Integer = LinkNumber.ToInteger
                    If iLinkNumber > 0 AndAlso Not AttachedDocLinks.Contains(iLinkNumber) Then AttachedDocLinks.Add(iLinkNumber)
                Next
            Else
                Helper.TextLogger.Debug("Template does not have '{dol_id=linkNumbers}' markup")
            End If
        End If

    Return mailBody

  End Function

  ''' <summary>
  ''' The text is built from the stored body, so repeated calls start from the same template.
  ''' </summary>
  Function GenerateMailBody(ByVal dic As Generic.Dictionary(Of String, String)) As String
    Dim mailBody = Body()

    ' Anything without whitespace between "<img src='" and "/Images/" is cut, which leaves a
    ' relative "Images/" path.
    mailBody = Regex.Replace(mailBody, "\<img src\=\'[^\s]+\/Images\/", "<img src='Images/")
    mailBody = Regex.Replace(mailBody, "link://", "\\")

      Dim Mtcs As MatchCollection = Regex.Matches(mailBody, "\{[A-Za-z0-9,_,\.]+\}")
      Dim strMtcs As List(Of String) = (From m As Match In Mtcs Let v = m.Value.ToLower Select v).ToList

	  ' Dictionary values are put in before user and time placeholders, so a value that contains
	  ' such a token is also replaced.
	  If dic IsNot Nothing Then
		  For Each kvp As KeyValuePair(Of String, String) In dic
      ' The key is escaped in the pattern and "$" in the value is doubled, so both are taken
      ' literally.
      If strMtcs.Contains("{" & kvp.Key.ToLower & "}") Then mailBody = Regex.Replace(mailBody, "\{" & Regex.Escape(kvp.Key) & "\}", kvp.Value.Replace("$", "$$"), RegexOptions.IgnoreCase)
		  Next
	  End If

    If strMtcs.Contains("{userid}") Then mailBody = Regex.Replace(mailBody, "\{UserId\}", Helper.Context.velvatixContext.CurrentUserCode, RegexOptions.IgnoreCase)
    If strMtcs.Contains("{useremplcode}") Then mailBody = Regex.Replace(mailBody, "\{UserEmplCode\}", Helper.Context.velvatixContext.EmplCode, RegexOptions.IgnoreCase)
    ' HH is the 24-hour clock: 14:05:09 is written as "14:05:09".
    If strMtcs.Contains("{t}") Then mailBody = Regex.Replace(mailBody, "\{t\}", String.Format("{0:yyyy-MM-dd HH:mm:ss}", Now), RegexOptions.IgnoreCase)
    ' Same as {t} but with only the zero-padded four-digit year, month and day, in local time.
    If strMtcs.Contains("{d}") Then mailBody = Regex.Replace(mailBody, "\{d\}", String.Format("{0:yyyy-MM-dd}", Now), RegexOptions.IgnoreCase)

    Return mailBody

  End Function

#End Region

End Class
End Namespace
