Imports Csla.Data
Imports velvatix.Helper.Context

Namespace HR

Partial Public Class EPR

    ''' <summary>A blank payroll line of the current site, every text field empty.</summary>
    Private Sub New()
        _SITE = velvatixContext.MySite
        _treference = String.Empty : _descriptn = String.Empty : _emplCode = String.Empty
        _entryBy = String.Empty : _postedBy = String.Empty : _convCode = String.Empty
        _analY0 = String.Empty : _analY1 = String.Empty : _analY2 = String.Empty : _analY3 = String.Empty : _analY4 = String.Empty
        _analY5 = String.Empty : _analY6 = String.Empty : _analY7 = String.Empty : _analY8 = String.Empty : _analY9 = String.Empty
        _extDesc1 = String.Empty : _extDesc2 = String.Empty : _extDesc3 = String.Empty : _extDesc4 = String.Empty : _extDesc5 = String.Empty
        _otherName = String.Empty : _firstName = String.Empty : _midName = String.Empty : _lastName = String.Empty
    End Sub

    ''' <summary>A stored line read from the reader; rules run unless suppressed.</summary>
    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        Me.New()
        Fetch(dr)
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
