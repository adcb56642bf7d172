Imports Csla.Data

Namespace PO

Partial Public Class POLine

    ''' <summary>A blank child line: every text field empty.</summary>
    Private Sub New()
        ' Each text field starts as an empty string rather than Nothing. Every other constructor
        ' chains here first, so a new or fetched line never holds a null string.
        _suppCode = String.Empty : _suppName = String.Empty : _recType = String.Empty : _transRef = String.Empty : _transLine = String.Empty
        _location = String.Empty : _itemCode = String.Empty : _itmType = String.Empty : _highRef = String.Empty : _transCd = String.Empty
        _linkText = String.Empty : _idOrder = String.Empty : _idGrn = String.Empty : _idInv = String.Empty : _suppDescr = String.Empty
        _suppItemCode = String.Empty : _purchUnit = String.Empty : _grnRef = String.Empty : _delAdvisd = String.Empty : _transType = String.Empty
        _stockUpd = String.Empty : _reason = String.Empty : _accntCode = String.Empty : _assetCode = String.Empty : _assetSub = String.Empty
        _assetInd = String.Empty : _receiptRef = String.Empty : _analM0 = String.Empty : _analM1 = String.Empty : _analM2 = String.Empty
        _analM3 = String.Empty : _analM4 = String.Empty : _analM5 = String.Empty : _analM6 = String.Empty : _analM7 = String.Empty
        _analM8 = String.Empty : _analM9 = String.Empty : _origLineNo = String.Empty : _miscDocPrint1 = String.Empty : _miscDocPrint2 = String.Empty
        _miscDocPrint3 = String.Empty : _miscDocPrint4 = String.Empty : _miscDocPrint5 = String.Empty : _addCostVoucher1 = String.Empty : _addCostVoucher2 = String.Empty
        _addCostVoucher3 = String.Empty : _addCostVoucher4 = String.Empty
        ' Each line gets its own SmartPeriod instances for both period fields.
        _stockPrdPosted = New Helper.SmartPeriod
        _periodOrdered = New Helper.SmartPeriod
        ' As a child, the line is saved through its parent list's Update, not by itself.
        MarkAsChild()
    End Sub

    ''' <summary>A new line of the order, with its rules checked.</summary>
    Private Sub New(ByVal transRef As String, ByVal transLine As String)
        Me.New()
        ' A null reference or line number is stored as empty text.
        _transRef = If(transRef, String.Empty)
        _transLine = If(transLine, String.Empty)
        ' The rules are checked at once, so a new line's broken rules show before anyone edits it.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>A stored line (SPMFDET); with SuppressValidation the validators pass until it is cleared.</summary>
    Private Sub New(ByVal dr As SafeDataReader, ByVal SuppressValidation As Boolean)
        Me.New()
        ' The flag is set before Fetch, so any rule run while the fields load already sees it.
        _suppressValidation = SuppressValidation
        Fetch(dr)
        ' A suppressed line skips this check entirely, and its broken rules stay unknown until the
        ' rules are checked later.
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

    ''' <summary>The signed quantity received on the line (what a GRN brings into stock).</summary>
    Friend ReadOnly Property SQuantity() As Decimal
        Get
            ' The received quantity is returned as stored, with no sign or unit conversion applied
            ' here.
            Return _receivedQty
        End Get
    End Property

End Class

End Namespace
