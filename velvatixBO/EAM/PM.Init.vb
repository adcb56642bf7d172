Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class PM

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _pmNum = String.Empty : _descriptn = String.Empty : _equNo = String.Empty
        _useTargetDate = String.Empty : _freqUnit = String.Empty : _priority = String.Empty
        _workType = String.Empty : _jpNum = String.Empty : _jpSeqInUse = String.Empty
        _updatedBy = String.Empty : _pmExtDesc1 = String.Empty : _pmExtDesc2 = String.Empty
        _pmExtDesc3 = String.Empty : _pmExtDesc4 = String.Empty : _supervisor = String.Empty
        _calendar = String.Empty : _crewId = String.Empty : _interruptable = String.Empty
        _downTime = String.Empty : _location = String.Empty : _storeRoom = String.Empty
        _parentPm = String.Empty : _useFrequency = String.Empty : _route = String.Empty
        _adjNextDueDate = String.Empty : _masterPm = String.Empty : _updTimeBasedFreq = String.Empty
        _updStartDate = String.Empty : _updMeter1 = String.Empty : _updMeter2 = String.Empty
        _updJpSeq = String.Empty : _woStatus = String.Empty : _pmActMeter = String.Empty
    End Sub

End Class

End Namespace
