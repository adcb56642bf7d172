Namespace PCM

Partial Public Class MST

    ''' <summary>A blank object of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' _DTB is read once, when the object is built, and fetch, insert and delete later filter
        ' or write rows under it.
        _DTB = Helper.Context.velvatixContext.CurrentBECode : _code = String.Empty : _lineNo = String.Empty : _timeUnit = String.Empty : _quantity = String.Empty
        ' Every text field starts empty, not Nothing, because the setters and the Boolean getters
        ' call Equals on the stored string and would fail on Nothing.
        _periodOffset = String.Empty : _monthOfDueDate = String.Empty : _roundToMonthEnd = String.Empty : _roundingDay1 = String.Empty : _roundingDay2 = String.Empty
        _roundingDay3 = String.Empty : _roundingDay4 = String.Empty : _roundingDay5 = String.Empty : _roundingDay6 = String.Empty : _roundingDay7 = String.Empty
        _analB0 = String.Empty : _analB1 = String.Empty : _analB2 = String.Empty : _analB3 = String.Empty : _analB4 = String.Empty
        _analB5 = String.Empty : _analB6 = String.Empty : _analB7 = String.Empty : _analB8 = String.Empty : _analB9 = String.Empty
        _presetDesc = String.Empty : _presetNotes = String.Empty : _data = String.Empty
    End Sub

End Class

End Namespace
