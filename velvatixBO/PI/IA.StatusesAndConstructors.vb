Imports Csla.Data

Namespace PI

Partial Public Class IA

    ''' <summary>Status of a receipt line still open for allocation once its document is out (MovStatus.Allocatable).</summary>
    Public Const Posted As String = MovStatus.Allocatable
    ''' <summary>Status of a receipt line open for allocation whose document is still to be printed.</summary>
    Public Const Saved As String = MovStatus.WaitReport_Allocatable

    ''' <summary>A blank child line with every text field empty.</summary>
    Private Sub New()
        ' Every text field starts as String.Empty rather than Nothing, so a field that Fetch never
        ' sets still reads back as empty text.
        _recType = String.Empty : _mvmntRef = String.Empty : _mvmntLine = String.Empty : _mmKeyId = String.Empty
        _location = String.Empty : _itemCode = String.Empty : _status = String.Empty : _riInd = String.Empty
        _batchNo = String.Empty : _batchLine = String.Empty : _recptRef = String.Empty : _units = String.Empty
        _mvmntType = String.Empty : _updtePhys = String.Empty : _updteOrdr = String.Empty : _allocRef = String.Empty
        _serialIdx = String.Empty : _linkedText = String.Empty : _idEntered = String.Empty : _idAlloc = String.Empty
        _accntCode = String.Empty : _assetCode = String.Empty : _assetSub = String.Empty : _origLineNo = String.Empty
        _analM0 = String.Empty : _analM1 = String.Empty : _analM2 = String.Empty : _analM3 = String.Empty : _analM4 = String.Empty
        _analM5 = String.Empty : _analM6 = String.Empty : _analM7 = String.Empty : _analM8 = String.Empty : _analM9 = String.Empty
        _analDescM0 = String.Empty : _analDescM1 = String.Empty : _analDescM2 = String.Empty : _analDescM3 = String.Empty : _analDescM4 = String.Empty
        _analDescM5 = String.Empty : _analDescM6 = String.Empty : _analDescM7 = String.Empty : _analDescM8 = String.Empty : _analDescM9 = String.Empty
        _lotNo = String.Empty : _serialNo = String.Empty : _barCode = String.Empty : _convCode = String.Empty : _toLocation = String.Empty
        _salesOrd = String.Empty : _salesOrdLine = String.Empty : _purchOrd = String.Empty : _purchOrdLine = String.Empty
        _workOrd = String.Empty : _workOrdTask = String.Empty : _invoiceNo = String.Empty : _invoiceLine = String.Empty
        _docPref1 = String.Empty : _docPref2 = String.Empty : _docPref3 = String.Empty : _docPref4 = String.Empty
        _movDesc1 = String.Empty : _movDesc2 = String.Empty : _movDesc3 = String.Empty : _movDesc4 = String.Empty : _movDesc5 = String.Empty
        ' Each line gets its own SmartPeriod instance, so changing one line's period cannot change
        ' another line's period.
        _period = New Helper.SmartPeriod
        ' As a CSLA child, the line is saved through its parent collection and not on its own.
        MarkAsChild()
    End Sub

    ''' <summary>A stored movement line (joined with its _EXT row).</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Chaining to the blank constructor first blanks every field and marks the line as a child
        ' before the reader overwrites the columns it carries; any field Fetch does not set stays
        ' empty.
        Me.New()
        ' Fetch reads the row the reader is already positioned on; it does not advance the reader.
        Fetch(dr)
    End Sub

End Class

End Namespace
