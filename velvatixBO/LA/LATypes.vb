Namespace LA

''' <summary>Where a journal stands: NewJ until it is held, posted or loaded.</summary>
Public Enum JStatus
    NewJ
    Hold
    Rough
    toHold
    toPost
    toPostRough
End Enum

''' <summary>Where a loaded journal came from.</summary>
Public Enum JOrigin
    Created
    FromHeld
    FromRough
    Imported
End Enum

''' <summary>Effect of moving a line's allocation marker from one code to another on the
''' allocation balance. LA names the effects Accumulate/Reduce/Disallow, RE names them
''' CreditChange/DebitChange/DeniedChange.</summary>
Public Enum AMPairEffect
    None
    Accumulate
    Reduce
    Disallow
    CreditChange = Accumulate
    DebitChange = Reduce
    DeniedChange = Disallow
End Enum

''' <summary>Status of an analysis code (NCInfo.Status).</summary>
Public Enum eStatus As Byte
    Active
    Suspended
    Closed
End Enum

''' <summary>Status of an account (CAInfo.Status).</summary>
Public Enum ItemStatus As Byte
    Active
    Suspended
    Closed
End Enum

''' <summary>Journal types of the receivable ledger that LI reads.</summary>
Public Enum JrnalType
    DPS
    CRJ
End Enum

''' <summary>
''' Allocation marker pairs ("old" &amp; "new", "_" for blank): a line entering an allocated state
''' ("A" allocated, "Y" selected) adds to the allocation balance, one leaving it for blank or "W"
''' takes itself out, and paid ("P") or corrected ("C") lines cannot change any more.
''' </summary>
Public Module NVL_AM_Combination
    Public Function AM_ChangeEffect(ByVal pair As String) As AMPairEffect
        pair = If(pair, String.Empty).ToUpper
        If pair.Length <> 2 OrElse pair(0) = pair(1) Then Return AMPairEffect.None
        Dim oldCode As Char = pair(0), newCode As Char = pair(1)
        If "PC".IndexOf(oldCode) >= 0 Then Return AMPairEffect.Disallow
        Dim oldIn As Boolean = "AY".IndexOf(oldCode) >= 0, newIn As Boolean = "AY".IndexOf(newCode) >= 0
        If newIn AndAlso Not oldIn Then Return AMPairEffect.Accumulate
        If oldIn AndAlso "_W".IndexOf(newCode) >= 0 Then Return AMPairEffect.Reduce
        If oldIn AndAlso Not newIn Then Return AMPairEffect.Disallow
        Return AMPairEffect.None
    End Function
End Module

''' <summary>
''' Running total of the base amounts of the lines being allocated in one list (LQ, RE.ARLQ: both
''' expose the stored signed Amount). Allocation may be posted when the total nets to zero.
''' </summary>
<Serializable()> _
Public Class Cummulator
    Private _baseTotal As Decimal

    Public Sub Accumulate(ByVal line As Object)
        _baseTotal += CDec(line.Amount)
    End Sub

    Public Sub Decummulate(ByVal line As Object)
        _baseTotal -= CDec(line.Amount)
    End Sub

    Public Function isBalanceByBA() As Boolean
        Return _baseTotal = 0
    End Function
End Class

End Namespace
