Imports velvatix.Helper.Context

Namespace RE

Partial Public Class PTI

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _data = String.Empty : _code = String.Empty : _lineNo = String.Empty
        _timeUnit = String.Empty : _quantity = String.Empty : _periodOffset = String.Empty
        _monthOfDueDate = String.Empty : _roundToMonthEnd = String.Empty : _roundingDay1 = String.Empty
        _roundingDay2 = String.Empty : _roundingDay3 = String.Empty : _roundingDay4 = String.Empty
        _roundingDay5 = String.Empty : _roundingDay6 = String.Empty : _roundingDay7 = String.Empty
        _analR0 = String.Empty : _analR1 = String.Empty : _analR2 = String.Empty
        _analR3 = String.Empty : _analR4 = String.Empty : _analR5 = String.Empty
        _analR6 = String.Empty : _analR7 = String.Empty : _analR8 = String.Empty
        _analR9 = String.Empty
    End Sub

End Class

End Namespace
