' Holds one read-only rule record and applies it to JILine collections. The record's key becomes
' the code, and its packed data string is split into named text fields. FillJI clones each pRJI
' line and overrides its account, amounts, debit/credit side and analysis codes with the rule's
' non-empty values. It can also add offset lines: clones of those results when the offset option
' is Allocation, or re-priced clones of the pSJI lines when it is Original. All collected lines
' are then sorted, normalized, optionally reversed, and the non-zero ones are appended to the
' caller's list.
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports velvatix.DAL
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports system.Reflection.MethodInfo


Namespace CO

  ''' <summary>
  ''' Both constructors are private, so instances come only from GetALTInfo or EmptyALTInfo. Every
  ''' field is a string, and Reverse and OfsOption interpret theirs on each read rather than storing
  ''' a typed value.
  ''' </summary>
  <Serializable()> _
  Public Class ALTInfo
    Inherits ReadOnlyBase(Of ALTInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo

#Region " Properties and Methods "

#Region " Properties "

    Public ReadOnly Property AltCode() As String
      Get
        Return _altCode
      End Get
    End Property
    Public ReadOnly Property Reverse() As Boolean
      Get
        ' True only when the trimmed flag is "Y" or "y". An empty flag or any other text gives
        ' False.
        Return _reverse.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase)
      End Get
    End Property
    Public ReadOnly Property Comments() As String
      Get
        Return _comments
      End Get
    End Property
    Public ReadOnly Property Updated() As String
      Get
        Return _updated
      End Get
    End Property
    Public ReadOnly Property AccntCode() As String
      Get
        Return _accntCode
      End Get
    End Property
    Public ReadOnly Property Descriptn() As String
      Get
        Return _descriptn
      End Get
    End Property
    Public ReadOnly Property Amount() As String
      Get
        Return _amount
      End Get
    End Property
    Public ReadOnly Property OtherAmt() As String
      Get
        Return _otherAmt
      End Get
    End Property
    Public ReadOnly Property ConvCode() As String
      Get
        Return _convCode
      End Get
    End Property
    Public ReadOnly Property D_C() As String
      Get
        Return _dC
      End Get
    End Property
    Public ReadOnly Property AnalT0() As String
      Get
        Return _analT0
      End Get
    End Property
    Public ReadOnly Property AnalT1() As String
      Get
        Return _analT1
      End Get
    End Property
    Public ReadOnly Property AnalT2() As String
      Get
        Return _analT2
      End Get
    End Property
    Public ReadOnly Property AnalT3() As String
      Get
        Return _analT3
      End Get
    End Property
    Public ReadOnly Property AnalT4() As String
      Get
        Return _analT4
      End Get
    End Property
    Public ReadOnly Property AnalT5() As String
      Get
        Return _analT5
      End Get
    End Property
    Public ReadOnly Property AnalT6() As String
      Get
        Return _analT6
      End Get
    End Property
    Public ReadOnly Property AnalT7() As String
      Get
        Return _analT7
      End Get
    End Property
    Public ReadOnly Property AnalT8() As String
      Get
        Return _analT8
      End Get
    End Property
    Public ReadOnly Property AnalT9() As String
      Get
        Return _analT9
      End Get
    End Property
    Public ReadOnly Property OfsOption() As OffsetOptions
      Get
        ' The trimmed code " a " maps to Allocation and "o" maps to Original. Empty or any other
        ' text gives NoOffset, which makes FillJI add no offset lines at all.
        Select Case _ofsOption.Trim
          Case "A", "a"
            Return OffsetOptions.Allocation
          Case "O", "o"
            Return OffsetOptions.Original
          Case Else
            Return OffsetOptions.NoOffset
        End Select
      End Get
    End Property
    Public ReadOnly Property OfsAccntCode() As String
      Get
        Return _ofsAccntCode
      End Get
    End Property
    Public ReadOnly Property OfsDescriptn() As String
      Get
        Return _ofsDescriptn
      End Get
    End Property
    Public ReadOnly Property OfsConvCode() As String
      Get
        Return _ofsConvCode
      End Get
    End Property
    Public ReadOnly Property OfsDC() As String
      Get
        Return _ofsDC
      End Get
    End Property
    Public ReadOnly Property OfsAnalT0() As String
      Get
        Return _ofsAnalT0
      End Get
    End Property
    Public ReadOnly Property OfsAnalT1() As String
      Get
        Return _ofsAnalT1
      End Get
    End Property
    Public ReadOnly Property OfsAnalT2() As String
      Get
        Return _ofsAnalT2
      End Get
    End Property
    Public ReadOnly Property OfsAnalT3() As String
      Get
        Return _ofsAnalT3
      End Get
    End Property
    Public ReadOnly Property OfsAnalT4() As String
      Get
        Return _ofsAnalT4
      End Get
    End Property
    Public ReadOnly Property OfsAnalT5() As String
      Get
        Return _ofsAnalT5
      End Get
    End Property
    Public ReadOnly Property OfsAnalT6() As String
      Get
        Return _ofsAnalT6
      End Get
    End Property
    Public ReadOnly Property OfsAnalT7() As String
      Get
        Return _ofsAnalT7
      End Get
    End Property
    Public ReadOnly Property OfsAnalT8() As String
      Get
        Return _ofsAnalT8
      End Get
    End Property
    Public ReadOnly Property OfsAnalT9() As String
      Get
        Return _ofsAnalT9
      End Get
    End Property

#End Region

#Region " Public functions "

    ''' <summary>
    ''' retLines is ByRef, so a Nothing list is replaced by a new one that the caller then sees. Any
    ''' lines already in the list are kept and the new ones are appended after them.
    ''' </summary>
    Friend Sub FillJI(ByVal pPeriod As SmartPeriod, ByRef retLines As List(Of JILine), ByVal pSJI As JI, ByVal pRJI As JI)

      ' Lines are gathered here first so that rule lines and offset lines can be sorted together
      ' before any reach retLines.
      Dim JILines As New List(Of JILine) ' temporray holder for lines to add.
      For Each aL As JILine In pRJI

        ' The clone is what gets edited. aL itself is still read below for SAmount and SOtherAmt.
        Dim BL As JILine = aL.Clone

        ' project ALT stuff..

        With BL
          ' An empty rule value keeps the cloned value, and "-" gets no special meaning here.
          ' ConvCode is applied again by DecorateAnalysisCodes, where "-" clears it, so a ConvCode
          ' of "-" still ends up empty.
          If Not String.IsNullOrEmpty(AccntCode) Then .AccntCode = AccntCode
          If Not String.IsNullOrEmpty(ConvCode) Then .ConvCode = ConvCode
          If Not String.IsNullOrEmpty(Descriptn) Then .Descriptn = Descriptn

          ' "O" takes the source SOtherAmt, "B" takes SAmount and "-" gives zero. Empty or any
          ' other code keeps the cloned Amount. For example, with "O" and a source SOtherAmt of
          ' 50, Amount becomes 50.
          Select Case _amount.ToUpper
            Case "O" : .Amount = aL.SOtherAmt
            Case "B" : .Amount = aL.SAmount
            Case "-" : .Amount = 0
          End Select

          ' This uses the same codes as Amount, chosen independently. An Amount of "O" with an
          ' OtherAmt of "B" therefore swaps the two source values on the output line.
          Select Case _otherAmt.ToUpper
            Case "O" : .OtherAmt = aL.SOtherAmt
            Case "B" : .OtherAmt = aL.SAmount
            Case "-" : .OtherAmt = 0
          End Select

          ' "R" always flips the line. "D" or "C" flips it only when its current D_C differs,
          ' compared ignoring case, so the line ends on the requested side. For example, a rule
          ' "d" on a "C" line calls ReverseMe once. Empty leaves the side alone.
          Select Case _dC.ToUpper
            Case "R" : .ReverseMe()
            Case "D", "C"
              If Not .D_C.Equals(_dC, StringComparison.OrdinalIgnoreCase) Then
                .ReverseMe()
              End If
          End Select

          ' This runs before the allocation clone below, so the offset line inherits the rule's
          ' analysis codes and ConvCode. Decorate_OffsetLine then overrides only those offset
          ' fields it has set.
          DecorateAnalysisCodes(BL)

          ' add line to temp collection
          JILines.Add(BL)

          ' if we have an allocation entry then lets create a line for it...
          If Me.OfsOption = OffsetOptions.Allocation Then
            ' The offset starts from the finished BL, so it carries BL's account, amounts and
            ' side. If OfsDC is empty, the offset stays on the same side as BL; "R" puts it on the
            ' other side.
            Dim AL1 As JILine = BL.Clone
            Decorate_OffsetLine(AL1)
            JILines.Add(AL1)
          End If

        End With
      Next

      ' With Original, offsets are built from the pSJI lines, not from processed pRJI lines. Only
      ' the amount codes and the offset fields are applied to them; the rule's main account, D/C
      ' and analysis codes are not. With Allocation this block is skipped.
      If OfsOption = OffsetOptions.Original Then
        For Each sL As JILine In pSJI

          Dim AL1 As JILine = sL.Clone

          ' The same code table is used as for the pRJI lines, but read from the pSJI line's own
          ' SAmount and SOtherAmt.
          Select Case _amount.ToUpper
            Case "O" : AL1.Amount = sL.SOtherAmt
            Case "B" : AL1.Amount = sL.SAmount
            Case "-" : AL1.Amount = 0
          End Select

          Select Case _otherAmt.ToUpper
            Case "O" : AL1.OtherAmt = sL.SOtherAmt
            Case "B" : AL1.OtherAmt = sL.SAmount
            Case "-" : AL1.OtherAmt = 0
          End Select

          Decorate_OffsetLine(AL1)

          ' add line to temp collection
          JILines.Add(AL1)

        Next

      End If

      ' This creates the list only when the caller passed none, so repeated calls can accumulate
      ' into one list.
      If retLines Is Nothing Then
        retLines = New List(Of JILine)
      End If

      ' here we process each line and add it to retLines
      For Each l As JILine In From ji As JILine In JILines Order By ji._importkey
        ' Normalize_DC runs before the Reverse flag, and Reverse applies to every collected line,
        ' offsets included. A reversed rule therefore flips the main lines and their offsets
        ' together.
        l.Normalize_DC()

        If Reverse Then
          l.ReverseMe()
        End If

        ' The zero test runs after all overrides, so it sees the amounts the rule chose rather
        ' than those of the source line.
        If Not l.IsZero Then
          retLines.Add(l)
        End If

      Next

    End Sub

    ''' <summary>
    ''' This applies to ConvCode and AnalT0 through AnalT9 alike. An empty rule value keeps the
    ''' line's value, exactly "-" clears it to empty, and anything else replaces it. No trimming is
    ''' needed because the constructor already trimmed these fields.
    ''' </summary>
    Private Sub DecorateAnalysisCodes(ByVal pline As JILine)
      If Not String.IsNullOrEmpty(ConvCode) Then
        If ConvCode.Equals("-") Then
          pline.ConvCode = String.Empty
        Else
          pline.ConvCode = ConvCode
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT0) Then
        If AnalT0.Equals("-") Then
          pline.AnalT0 = String.Empty
        Else
          pline.AnalT0 = AnalT0
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT1) Then
        If AnalT1.Equals("-") Then
          pline.AnalT1 = String.Empty
        Else
          pline.AnalT1 = AnalT1
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT2) Then
        If AnalT2.Equals("-") Then
          pline.AnalT2 = String.Empty
        Else
          pline.AnalT2 = AnalT2
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT3) Then
        If AnalT3.Equals("-") Then
          pline.AnalT3 = String.Empty
        Else
          pline.AnalT3 = AnalT3
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT4) Then
        If AnalT4.Equals("-") Then
          pline.AnalT4 = String.Empty
        Else
          pline.AnalT4 = AnalT4
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT5) Then
        If AnalT5.Equals("-") Then
          pline.AnalT5 = String.Empty
        Else
          pline.AnalT5 = AnalT5
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT6) Then
        If AnalT6.Equals("-") Then
          pline.AnalT6 = String.Empty
        Else
          pline.AnalT6 = AnalT6
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT7) Then
        If AnalT7.Equals("-") Then
          pline.AnalT7 = String.Empty
        Else
          pline.AnalT7 = AnalT7
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT8) Then
        If AnalT8.Equals("-") Then
          pline.AnalT8 = String.Empty
        Else
          pline.AnalT8 = AnalT8
        End If
      End If
      If Not String.IsNullOrEmpty(AnalT9) Then
        If AnalT9.Equals("-") Then
          pline.AnalT9 = String.Empty
        Else
          pline.AnalT9 = AnalT9
        End If
      End If

    End Sub

    ''' <summary>
    ''' ConvCode and the analysis codes follow the same empty, "-" or replace convention as
    ''' DecorateAnalysisCodes, but use the Ofs fields. OfsAccntCode and OfsDescriptn only replace
    ''' when non-empty and have no "-" case.
    ''' </summary>
    Private Sub Decorate_OffsetLine(ByVal oline As JILine)
      If Not String.IsNullOrEmpty(OfsConvCode) Then
        If OfsConvCode.Equals("-") Then
          oline.ConvCode = String.Empty
        Else
          oline.ConvCode = OfsConvCode
        End If
      End If

      ' set offset stuff...

      If Not String.IsNullOrEmpty(OfsAccntCode) Then
        oline.AccntCode = OfsAccntCode
      End If
      If Not String.IsNullOrEmpty(OfsDescriptn) Then
        oline.Descriptn = OfsDescriptn
      End If
      ' This is measured against the offset line's current side, which for an allocation offset is
      ' BL's final side. For example, if BL was forced to "D", an OfsDC of "C" flips the clone to
      ' give an opposite-side offset.
      Select Case OfsDC.ToUpper
        Case "R" : oline.ReverseMe()
        Case "D", "C"
          If Not oline.D_C.Equals(OfsDC, StringComparison.OrdinalIgnoreCase) Then
            oline.ReverseMe()
          End If
      End Select

      ' set analysis codes if necessary (only those that are explicitly set to something)...
      If Not String.IsNullOrEmpty(OfsAnalT0) Then
        If OfsAnalT0.Equals("-") Then
          oline.AnalT0 = String.Empty
        Else
          oline.AnalT0 = OfsAnalT0
        End If
      End If
      If Not String.IsNullOrEmpty(OfsAnalT1) Then
        If OfsAnalT1.Equals("-") Then
          oline.AnalT1 = String.Empty
        Else
          oline.AnalT1 = OfsAnalT1
        End If
      End If
      If Not String.IsNullOrEmpty(OfsAnalT2) Then
        If OfsAnalT2.Equals("-") Then
          oline.AnalT2 = String.Empty
        Else
          oline.AnalT2 = OfsAnalT2
        End If
      End If
      If Not String.IsNullOrEmpty(OfsAnalT3) Then
        If OfsAnalT3.Equals("-") Then
          oline.AnalT3 = String.Empty
        Else
          oline.AnalT3 = OfsAnalT3
        End If
      End If
      If Not String.IsNullOrEmpty(OfsAnalT4) Then
        If OfsAnalT4.Equals("-") Then
          oline.AnalT4 = String.Empty
        Else
          oline.AnalT4 = OfsAnalT4
        End If
      End If
      If Not String.IsNullOrEmpty(OfsAnalT5) Then
        If OfsAnalT5.Equals("-") Then
          oline.AnalT5 = String.Empty
        Else
          oline.AnalT5 = OfsAnalT5
        End If
      End If
      If Not String.IsNullOrEmpty(OfsAnalT6) Then
        If OfsAnalT6.Equals("-") Then
          oline.AnalT6 = String.Empty
        Else
          oline.AnalT6 = OfsAnalT6
        End If
      End If
      If Not String.IsNullOrEmpty(OfsAnalT7) Then
        If OfsAnalT7.Equals("-") Then
          oline.AnalT7 = String.Empty
        Else
          oline.AnalT7 = OfsAnalT7
        End If
      End If
      If Not String.IsNullOrEmpty(OfsAnalT8) Then
        If OfsAnalT8.Equals("-") Then
          oline.AnalT8 = String.Empty
        Else
          oline.AnalT8 = OfsAnalT8
        End If

      End If
      If Not String.IsNullOrEmpty(OfsAnalT9) Then
        If OfsAnalT9.Equals("-") Then
          oline.AnalT9 = String.Empty
        Else
          oline.AnalT9 = OfsAnalT9
        End If
      End If

    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Implements IComparable
    ''' </summary>
    ''' <param name="IDObject"></param>
    ''' <returns></returns>
    ''' <remarks>Added to allow indexof to properly find the category</remarks>
    Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
      ' This class will sort ascending  -1 = before,  0= equal, 1= after

      Dim mCompToCode As String
      ' Any object is compared through its ToString, so a plain code string can be passed
      ' directly, which lets IndexOf-style searches match on code.
      mCompToCode = IDObject.ToString
      Dim idx As Integer = 0

      ' Check for Equals first!
      If _altCode.Trim.Equals(mCompToCode.Trim) Then
        idx = 0
      ElseIf _altCode.Trim < mCompToCode.Trim Then
        idx = -1
      Else
        idx = 1
      End If

      Return idx
    End Function


#Region " Public Property Definitions "
    ''' <summary>
    ''' This returns the same key as GetIdValue, so base-class identity, Code and CompareTo all rest
    ''' on _altCode.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
      Get
        Return _altCode
      End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
      Get
        ' Always empty, since the record has no separate lookup value.
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
      Get
        ' Comments returns the raw stored text, while Description returns the same text after
        ' ToUnicode.
        Return _comments.ToUnicode
      End Get
    End Property

#End Region

#Region " Private properties / methods "

    ''' <summary>
    ''' Every field starts as String.Empty, so the Trim and ToUpper calls in the properties and
    ''' FillJI never meet Nothing on an empty instance. With all fields empty, FillJI adds no
    ''' offsets and changes pRJI clones only through Normalize_DC.
    ''' </summary>
    Private _altCode As String = String.Empty
    Private _reverse As String = String.Empty
    Private _comments As String = String.Empty
    Private _updated As String = String.Empty
    Private _accntCode As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _amount As String = String.Empty
    Private _otherAmt As String = String.Empty
    Private _convCode As String = String.Empty
    Private _dC As String = String.Empty
    Private _analT0 As String = String.Empty
    Private _analT1 As String = String.Empty
    Private _analT2 As String = String.Empty
    Private _analT3 As String = String.Empty
    Private _analT4 As String = String.Empty
    Private _analT5 As String = String.Empty
    Private _analT6 As String = String.Empty
    Private _analT7 As String = String.Empty
    Private _analT8 As String = String.Empty
    Private _analT9 As String = String.Empty
    Private _ofsOption As String = String.Empty
    Private _ofsAccntCode As String = String.Empty
    Private _ofsDescriptn As String = String.Empty
    Private _ofsConvCode As String = String.Empty
    Private _ofsDC As String = String.Empty
    Private _ofsAnalT0 As String = String.Empty
    Private _ofsAnalT1 As String = String.Empty
    Private _ofsAnalT2 As String = String.Empty
    Private _ofsAnalT3 As String = String.Empty
    Private _ofsAnalT4 As String = String.Empty
    Private _ofsAnalT5 As String = String.Empty
    Private _ofsAnalT6 As String = String.Empty
    Private _ofsAnalT7 As String = String.Empty
    Private _ofsAnalT8 As String = String.Empty
    Private _ofsAnalT9 As String = String.Empty

    ''' <summary>
    ''' The base class identifies instances by this code.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
      Return _altCode
    End Function

    Friend Shared Function GetALTInfo(ByVal dr As velvatix_RFMSC) As ALTInfo
      Return New ALTInfo(dr)
    End Function

    ''' <summary>
    ''' Unlike the loading constructor, this stores pAltCode untrimmed, so Code may carry spaces
    ''' that CompareTo ignores but GetIdValue does not.
    ''' </summary>
    Friend Shared Function EmptyALTInfo(Optional ByVal pAltCode As String = "") As ALTInfo
      Dim retval As New ALTInfo
      With retval
        ._altCode = pAltCode
      End With
      Return retval
    End Function

    Private Sub New(ByVal _ALT As velvatix_RFMSC)
      ' KEY_FIELDS supplies the code. PSM_DATA is right-trimmed once and each field is then pulled
      ' out by name through ClassSchema(Of ALT).GetSubData, so each name string must match an
      ' entry that schema knows.
      _altCode = _ALT.KEY_FIELDS.Trim
      Dim obStr As String = _ALT.PSM_DATA.TrimEnd
      _reverse = ClassSchema(Of ALT).GetSubData("_reverse", obStr).Trim
      ' Comments keeps leading spaces, since only trailing ones are removed.
      _comments = ClassSchema(Of ALT).GetSubData("_comments", obStr).TrimEnd
      _updated = ClassSchema(Of ALT).GetSubData("_updated", obStr).Trim
      _accntCode = ClassSchema(Of ALT).GetSubData("_accntCode", obStr).Trim
      _descriptn = ClassSchema(Of ALT).GetSubData("_descriptn", obStr).Trim
      _amount = ClassSchema(Of ALT).GetSubData("_amount", obStr).Trim
      _otherAmt = ClassSchema(Of ALT).GetSubData("_otherAmt", obStr).Trim
      _convCode = ClassSchema(Of ALT).GetSubData("_convCode", obStr).Trim
      _dC = ClassSchema(Of ALT).GetSubData("_dC", obStr).Trim
      _analT0 = ClassSchema(Of ALT).GetSubData("_analT0", obStr).Trim
      _analT1 = ClassSchema(Of ALT).GetSubData("_analT1", obStr).Trim
      _analT2 = ClassSchema(Of ALT).GetSubData("_analT2", obStr).Trim
      _analT3 = ClassSchema(Of ALT).GetSubData("_analT3", obStr).Trim
      _analT4 = ClassSchema(Of ALT).GetSubData("_analT4", obStr).Trim
      _analT5 = ClassSchema(Of ALT).GetSubData("_analT5", obStr).Trim
      _analT6 = ClassSchema(Of ALT).GetSubData("_analT6", obStr).Trim
      _analT7 = ClassSchema(Of ALT).GetSubData("_analT7", obStr).Trim
      _analT8 = ClassSchema(Of ALT).GetSubData("_analT8", obStr).Trim
      _analT9 = ClassSchema(Of ALT).GetSubData("_analT9", obStr).Trim
      _ofsOption = ClassSchema(Of ALT).GetSubData("_ofsOption", obStr).Trim
      _ofsAccntCode = ClassSchema(Of ALT).GetSubData("_ofsAccntCode", obStr).Trim
      ' OfsDescriptn is only right-trimmed, unlike Descriptn, so leading spaces reach the offset
      ' line's description.
      _ofsDescriptn = ClassSchema(Of ALT).GetSubData("_ofsDescriptn", obStr).TrimEnd
      _ofsConvCode = ClassSchema(Of ALT).GetSubData("_ofsConvCode", obStr).Trim
      _ofsDC = ClassSchema(Of ALT).GetSubData("_ofsDC", obStr).Trim
      _ofsAnalT0 = ClassSchema(Of ALT).GetSubData("_ofsAnalT0", obStr).Trim
      _ofsAnalT1 = ClassSchema(Of ALT).GetSubData("_ofsAnalT1", obStr).Trim
      _ofsAnalT2 = ClassSchema(Of ALT).GetSubData("_ofsAnalT2", obStr).Trim
      _ofsAnalT3 = ClassSchema(Of ALT).GetSubData("_ofsAnalT3", obStr).Trim
      _ofsAnalT4 = ClassSchema(Of ALT).GetSubData("_ofsAnalT4", obStr).Trim
      _ofsAnalT5 = ClassSchema(Of ALT).GetSubData("_ofsAnalT5", obStr).Trim
      _ofsAnalT6 = ClassSchema(Of ALT).GetSubData("_ofsAnalT6", obStr).Trim
      _ofsAnalT7 = ClassSchema(Of ALT).GetSubData("_ofsAnalT7", obStr).Trim
      _ofsAnalT8 = ClassSchema(Of ALT).GetSubData("_ofsAnalT8", obStr).Trim
      _ofsAnalT9 = ClassSchema(Of ALT).GetSubData("_ofsAnalT9", obStr).Trim

    End Sub

    ''' <summary>
    ''' This constructor is used only by EmptyALTInfo, leaving every field at its String.Empty
    ''' default.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region


    ''' <summary>
    ''' This forwards to the shared list cache and does not depend on this instance's data.
    ''' </summary>
    Public Sub InvalidateCache()
      ALTInfoList.InvalidateCache()
    End Sub

  End Class

End Namespace
