Namespace PI

Partial Public Class PCH

    ''' <summary>A blank object of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode : _SITE = Helper.Context.velvatixContext.MySite : _pcCode = String.Empty : _pcSeq = String.Empty : _operatorId = String.Empty
        _notes = String.Empty : _pcCriteria = String.Empty
        _periodExtracted = New Helper.SmartPeriod
    End Sub

End Class

End Namespace
