Imports velvatix.Helper.Context

Namespace LA

Partial Public Class CN

    ''' <summary>A currency of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' The entity code is captured at construction, so a currency built before the current
        ' entity changes keeps the earlier entity's code.
        _DTB = velvatixContext.CurrentBECode
        ' All text fields start as String.Empty, not Nothing, so a new currency reads back empty
        ' strings. Numeric-looking fields such as _decPlaces are also stored as text.
        _code = String.Empty : _lookup = String.Empty : _convName = String.Empty : _currName = String.Empty : _useDaily = String.Empty : _netAcctReal = String.Empty
        _lossAcctReal = String.Empty : _gainAcctReal = String.Empty : _netAcctNonReal = String.Empty : _lossAcctNonReal = String.Empty : _gainAcctNonReal = String.Empty : _paymentAc = String.Empty
        _debitAc = String.Empty : _decPlaces = String.Empty : _currUnitName = String.Empty : _currGender = String.Empty : _euroZeroTol = String.Empty
    End Sub

End Class

End Namespace
