Imports System.Xml
Imports Csla.Data

Namespace PI

Partial Public Class MLine

    ''' <summary>A blank child line: every text field empty, entered by the current user.</summary>
    Private Sub New()
        ' Every text field starts as an empty string, not Nothing, so a line that is never filled
        ' in still holds empty text in each of its fields.
        _mvmntRef = String.Empty : _mvmntLine = String.Empty : _mmKeyId = String.Empty : _status = String.Empty
        _batchLine = String.Empty : _location = String.Empty : _itemCode = String.Empty : _recptRef = String.Empty
        _units = String.Empty : _mvmntType = String.Empty : _riInd = String.Empty : _allocRef = String.Empty
        _serialIdx = String.Empty : _linkedText = String.Empty : _idAlloc = String.Empty
        _accntCode = String.Empty : _assetCode = String.Empty : _assetSub = String.Empty : _origLineNo = String.Empty
        _analM0 = String.Empty : _analM1 = String.Empty : _analM2 = String.Empty : _analM3 = String.Empty : _analM4 = String.Empty
        _analM5 = String.Empty : _analM6 = String.Empty : _analM7 = String.Empty : _analM8 = String.Empty : _analM9 = String.Empty
        _toLocation = String.Empty
        _toAnalM0 = String.Empty : _toAnalM1 = String.Empty : _toAnalM2 = String.Empty : _toAnalM3 = String.Empty : _toAnalM4 = String.Empty
        _toAnalM5 = String.Empty : _toAnalM6 = String.Empty : _toAnalM7 = String.Empty : _toAnalM8 = String.Empty : _toAnalM9 = String.Empty
        _lotNo = String.Empty : _serialNo = String.Empty : _barCode = String.Empty : _convCode = String.Empty
        _salesOrd = String.Empty : _salesOrdLine = String.Empty : _purchOrd = String.Empty : _purchOrdLine = String.Empty
        _workOrd = String.Empty : _workOrdTask = String.Empty : _invoiceNo = String.Empty : _invoiceLine = String.Empty
        _docPref1 = String.Empty : _docPref2 = String.Empty : _docPref3 = String.Empty : _docPref4 = String.Empty
        _movDesc1 = String.Empty : _movDesc2 = String.Empty : _movDesc3 = String.Empty : _movDesc4 = String.Empty : _movDesc5 = String.Empty
        _itemBalance = String.Empty : _tips = String.Empty
        ' The period object must exist here, because the typed constructor sets its Text right
        ' after calling this one.
        _period = New Helper.SmartPeriod
        _idEntered = Helper.Context.velvatixContext.CurrentUserCode()
        ' Marks the line as a CSLA child, so it is saved through its parent list (MLines.Update
        ' calls Insert, Update or DeleteSelf) and not on its own.
        MarkAsChild()
    End Sub

    ''' <summary>A new line of the movement type in the period, with its rules checked.</summary>
    Private Sub New(ByVal mtype As String, ByVal period As String)
        ' Me.New runs first, so all the blank defaults are set before the type and period are
        ' applied.
        Me.New()
        ' A type of Nothing is stored as an empty string.
        _mvmntType = If(mtype, String.Empty)
        _period.Text = period
        ' The rules are checked only after the type and period are set, so any broken rules
        ' reflect those values.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>A stored line (movement joined with its _EXT row).</summary>
    Private Sub New(ByVal dr As SafeDataReader, ByVal parentM As M)
        ' Fetch then overwrites the blank defaults with what it reads; any field it does not set
        ' keeps its empty value.
        Me.New()
        Fetch(dr)
    End Sub

    ''' <summary>A line read from an exported movement ("row" element).</summary>
    Private Sub New(ByVal XmlRD As XmlReader)
        Me.New()
        ' As with the reader constructor, fields missing from the XML row keep their blank
        ' defaults.
        Fetch(XmlRD)
    End Sub

End Class

End Namespace
