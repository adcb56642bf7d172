Imports velvatix.Helper.Context

Namespace LA

Partial Public Class CV

    ''' <summary>A conversion rate of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' The entity code is taken from the context once, when the object is built.
        _DTB = velvatixContext.CurrentBECode
        ' Every text field starts as String.Empty, not Nothing, including account codes and the
        ' operator, so a new rate reads back empty strings.
        _code = String.Empty : _fromAcct = String.Empty : _toAcct = String.Empty : _lookup = String.Empty : _name = String.Empty : _operator = String.Empty
        _decPlaces = String.Empty : _netAcctReal = String.Empty : _lossAcctReal = String.Empty : _gainAcctReal = String.Empty : _currency = String.Empty : _netAcctNonReal = String.Empty
        _lossAcctNonReal = String.Empty : _gainAcctNonReal = String.Empty
    End Sub

End Class

End Namespace
