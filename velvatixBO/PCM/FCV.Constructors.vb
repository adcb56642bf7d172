Imports Csla.Data

Namespace PCM

Partial Public Class FCV

    ''' <summary>A blank forecast line of the current business entity and site.</summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode : _SITE = Helper.Context.velvatixContext.MySite : _wbsId = String.Empty : _budgetCode = String.Empty : _referenceNo = String.Empty
        _descriptn = String.Empty : _apprStatus = String.Empty : _apprNotes = String.Empty : _apprBy = String.Empty : _convCode = String.Empty
        _analB0 = String.Empty : _analB1 = String.Empty : _analB2 = String.Empty : _analB3 = String.Empty : _analB4 = String.Empty
        _analB5 = String.Empty : _analB6 = String.Empty : _analB7 = String.Empty : _analB8 = String.Empty : _analB9 = String.Empty
        _entryBy = String.Empty
        _period = New Helper.SmartPeriod
    End Sub

    ''' <summary>A stored forecast line; with SuppressValidation its rules are not checked on load.</summary>
    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        Me.New()
        FetchObject(dr)
        MarkOld()
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

End Class

End Namespace
