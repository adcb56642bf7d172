Namespace LA
Partial Public Class J
    ''' <summary>A journal belongs to the business entity and ledger current when it is made or
    ''' loaded; a new one starts with no lines.</summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _LDG = Context.velvatixContext.CurrentLDG
        _locObj = New Object
        _jrnalType = String.Empty
        _period = New SmartPeriod
        _jrnalSrce = Context.velvatixContext.CurrentUserCode
        _treference = String.Empty
        _descriptn = String.Empty
        _accntCode = String.Empty
        _allocation = String.Empty
        _analT0 = String.Empty : _analT1 = String.Empty : _analT2 = String.Empty : _analT3 = String.Empty : _analT4 = String.Empty
        _analT5 = String.Empty : _analT6 = String.Empty : _analT7 = String.Empty : _analT8 = String.Empty : _analT9 = String.Empty
        _extDesc0 = String.Empty : _extDesc1 = String.Empty : _extDesc2 = String.Empty : _extDesc3 = String.Empty : _extDesc4 = String.Empty
        _docNumPref1 = String.Empty : _docNumPref2 = String.Empty : _docNumPref3 = String.Empty : _docNumPref4 = String.Empty
        _holdOpId = String.Empty
        _lines = JLines.NewJLines(Me)
    End Sub

    ''' <summary>A journal the system makes (type "SYSTM") from the given source, such as "PAYMT"
    ''' or "DEBIT" for generated payments.</summary>
    Public Shared Function NewSystemGeneratedJ(ByVal JrnalSrce As String) As J
        Dim j As J = NewJ("SYSTM")
        j._jrnalSrce = If(JrnalSrce, String.Empty)
        Return j
    End Function
End Class
End Namespace
