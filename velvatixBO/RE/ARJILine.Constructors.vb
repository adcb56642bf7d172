Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace RE

Partial Public Class ARJILine

    ''' <summary>A blank import line entered today by the current user, in the current period.</summary>
    Private Sub New()
        ' Each text field starts as an empty string, never Nothing, before any load.
        _importkey = String.Empty : _accntCode = String.Empty : _dc = String.Empty
        _allocation = String.Empty : _jrnalType = String.Empty : _jrnalSrce = String.Empty
        _treference = String.Empty : _descriptn = String.Empty : _assetInd = String.Empty
        _assetCode = String.Empty : _assetSub = String.Empty : _convCode = String.Empty
        _otherDp = String.Empty : _roughFlag = String.Empty : _AnalR0 = String.Empty
        _AnalR1 = String.Empty : _AnalR2 = String.Empty : _AnalR3 = String.Empty
        _AnalR4 = String.Empty : _AnalR5 = String.Empty : _AnalR6 = String.Empty
        _AnalR7 = String.Empty : _AnalR8 = String.Empty : _AnalR9 = String.Empty
        _holdOpId = String.Empty : _clientId = String.Empty : _agentId = String.Empty
        _propertyId = String.Empty : _contractId = String.Empty : _profInvNo = String.Empty
        _invoiceNo = String.Empty : _cleardown = String.Empty : _docNumPref1 = String.Empty
        _docNumPref2 = String.Empty : _docNumPref3 = String.Empty : _docNumPref4 = String.Empty
        _extDesc0 = String.Empty : _extDesc1 = String.Empty : _extDesc2 = String.Empty
        _extDesc3 = String.Empty : _extDesc4 = String.Empty
        _period = New SmartPeriod
        _allocPeriod = New SmartPeriod
        ' A new line is dated today in the current period. Its posting and allocation periods
        ' start empty.
        _entryPrd = SmartPeriod.CurrentPeriod
        _entryDate = New SmartDate(Today)
        ' This overwrites the empty _jrnalSrce set above, so the current user code is what
        ' remains.
        _jrnalSrce = velvatixContext.CurrentUserCode
        ' The line is a CSLA child, saved through its parent and not on its own.
        MarkAsChild()
    End Sub

    ''' <summary>
    ''' The journal type is set after the blank constructor runs. Rules are checked only when
    ''' validation is not suppressed, so a suppressed line carries no broken rules yet.
    ''' </summary>
    Private Sub New(ByVal pJrnalType As String, ByVal SuppressValidation As Boolean)
        Me.New()
        _jrnalType = If(pJrnalType, String.Empty)
        _suppressValidation = SuppressValidation
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' The XML load runs no rule check here.
    ''' </summary>
    Private Sub New(ByVal xele As XElement)
        Me.New()
        Fetch(xele)
    End Sub

    Private Sub New(ByVal dr As DataRow, ByVal SuppressValidation As Boolean)
        Me.New()
        ' The flag is stored before Fetch, and Fetch receives it as well.
        _suppressValidation = SuppressValidation
        Fetch(dr, SuppressValidation)
    End Sub

End Class

End Namespace
