Imports velvatix.Helper.Context

Namespace RE

Partial Public Class JP

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _jrnalType = String.Empty : _lookup = String.Empty : _updated = String.Empty
        _linePrompt = String.Empty : _period = String.Empty : _transDate = String.Empty
        _descriptn = String.Empty : _accntCode = String.Empty : _assetCode = String.Empty
        _subCode = String.Empty : _convCode = String.Empty : _otherAmt = String.Empty
        _amount = String.Empty : _force = String.Empty : _onlineAlloc = String.Empty
        _dueDate = String.Empty : _accntType1 = String.Empty : _accntType2 = String.Empty
        _vID = String.Empty : _convRate = String.Empty : _dc = String.Empty
        _analR0 = String.Empty : _analR1 = String.Empty : _analR2 = String.Empty
        _analR3 = String.Empty : _analR4 = String.Empty : _analR5 = String.Empty
        _analR6 = String.Empty : _analR7 = String.Empty : _analR8 = String.Empty
        _analR9 = String.Empty : _data = String.Empty
    End Sub

End Class

End Namespace
