Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace PI
''' <summary>
'''             Represents the inventory Movement object.
''' Features: 
'''         Browse Detail of Existing Movement and allow to edit it.
'''         Post New Movement.         
'''         Import New Movement.
'''         Recall a posted Movement line for Editing.
'''         Save New Movement
'''         Hold Movement
''' </summary>
<Serializable()> _
Partial Public Class M
    Inherits Csla.BusinessBase(Of M)
    Implements IXML
    Public Const _RecType As String = "M"

    'Resource Constants
    Private Const STR_MD As String = "MD"
    ''' <summary>
    ''' Resource keys looked up through SatResourceProxy.ResStr. STR_Empty is used by Hold and Post,
    ''' STR_NOEXPLODING by ExplodeM, STR_EXPLODING and STR_BHELD by SaveExplodedM, and
    ''' STR_XfileNameIsEmpty by Import. A changed value changes which message text is found, and the
    ''' compiler will not catch it.
    ''' </summary>
    Private Const STR_NOHOLDING As String = "NOHOLDING"
    Private Const STR_Empty As String = "Empty"
    Private Const STR_NOEXPLODING As String = "NOEXPLODING"
    Private Const STR_EXPLODING As String = "EXPLODING"
    Private Const STR_BHELD As String = "BHELD"
    Private Const STR_NOPOSTING As String = "NOPOSTING"
    Private Const STR_XfileNameIsEmpty As String = "XfileNameIsEmpty"
#Region " Business Properties and Methods "
#Region " Free Flow Header Fields "
    ''' <summary>
    ''' Database code inserted into the table names used by the fetch, insert and delete SQL of this
    ''' instance. Hold and BeforePosting stop with a business-rule message when it differs from
    ''' velvatixContext.CurrentBECode, so a movement is not held or posted into another database
    ''' than the one it was created for.
    ''' </summary>
    Friend _DTB As String
    ''' <summary>
    ''' True while the movement is being saved as held. ExecuteInsert then numbers the batch from
    ''' the hold table, ProcessMovementLineNumber reads the hold table, Save skips transfer
    ''' receipts, allocation and the ledger interface, and UpdateAuditTrail logs 'Hold'. Hold sets
    ''' it to True and Post sets it to False, each just before saving.
    ''' </summary>
    Friend _hold As Boolean
    Private _mvmntType As String       'FK to MD
    Public Property MvmntType() As String
        Get
            Return _mvmntType
        End Get
        Set(ByVal value As String)
            ' Nothing becomes an empty string, so the field never stores Nothing through this
            ' setter and later Equals calls on it have an instance to run on.
            If value Is Nothing Then value = String.Empty
            ' PropertyHasChanged is raised only on a real change. It marks the object dirty,
            ' reruns the MvmntType rules and, when the handler is attached, lets M_PropertyChanged
            ' apply the type's preset header.
            If Not _mvmntType.Equals(value) Then
                _mvmntType = value
                PropertyHasChanged("MvmntType")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Resolves the movement type in one of three ways. Instances built by GenerateGRN use the GRN
    ''' getter, instances built by GeneratePickingList use the picking getter, and all others use
    ''' MDInfoList. Validation, posting, explosion, quantity checks and reference numbering all go
    ''' through this method.
    ''' </summary>
    Public Function MvmntTypeInfo() As MDInfo
        If _isGRN Then
            Return MDInfo.Get_GRN_MDinfo(_mvmntType)
        ElseIf _isPicking Then
            Return MDInfo.Get_PICK_MDinfo(_mvmntType)
        Else
            Return MDInfoList.GetMDinfo(_mvmntType)
        End If
    End Function

    Private _period As SmartPeriod
    Private _mvmntRef As String
    Public Property MvmntRef() As String
        Get
            ' With True as the second argument, CanReadProperty throws a security exception
            ' instead of returning False when the current user may not read the property.
            CanReadProperty("MvmntRef", True)
            Return _mvmntRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MvmntRef", True)
            If Not _mvmntRef.Equals(value) Then
                _mvmntRef = value
                ' Raising the change here lets M_PropertyChanged, when attached, replace the
                ' markers '+' and '?' with a sequence number or the latest reference for the type.
                PropertyHasChanged("MvmntRef")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text view of the SmartPeriod field. Both accessors go through its Text member. FetchObject
    ''' writes the PERIOD column straight into that Text without raising a change.
    ''' </summary>
    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal value As String)
            If Not _period.Equals(value) Then
                _period.Text = value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the SmartPeriod behind Period, for callers that need the period value rather than
    ''' its text.
    ''' </summary>
    Public Function SPeriod() As SmartPeriod
        Return _period
    End Function

    Private _status As String
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _status.Equals(value) Then
                _status = value
                PropertyHasChanged("Status")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Batch number. It is the CSLA identity returned by GetIdValue and the key for fetching,
    ''' deleting and replacing a held movement. FetchObject loads it, and ExecuteInsert assigns it
    ''' from either the hold table or the posted table. It is zero-padded to five characters
    ''' wherever it goes into SQL through Criteria.BatchNo or UpdateLastBatchNum.
    ''' </summary>
    Private _batchNo As String
    ''' <summary>
    ''' DataObjectField(True, False) marks BatchNo as the primary key, and not as a database
    ''' identity column, for data-binding designers and ObjectDataSource.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property BatchNo() As String
        Get
            Return _batchNo
        End Get
    End Property

#End Region

#Region " Analytical Fields "
    ''' <summary>
    ''' Ten header analysis codes. Each property below follows the same pattern: Nothing becomes an
    ''' empty string, and PropertyHasChanged is raised only when the value really differs.
    ''' FetchObject loads them right-trimmed from ANAL_M0 to ANAL_M9. NewWorkOrderMovement can fill
    ''' each one from a work-order property whose name is configured.
    ''' </summary>
    Private _analM0 As String
    Private _analM1 As String
    Private _analM2 As String
    Private _analM3 As String
    Private _analM4 As String
    Private _analM5 As String
    Private _analM6 As String
    Private _analM7 As String
    Private _analM8 As String
    Private _analM9 As String

    Public Property AnalM0() As String
        Get
            Return _analM0
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM0.Equals(value) Then
                _analM0 = value
                PropertyHasChanged("AnalM0")
            End If
        End Set
    End Property

    Public Property AnalM1() As String
        Get
            Return _analM1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM1.Equals(value) Then
                _analM1 = value
                PropertyHasChanged("AnalM1")
            End If
        End Set
    End Property

    Public Property AnalM2() As String
        Get
            Return _analM2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM2.Equals(value) Then
                _analM2 = value
                PropertyHasChanged("AnalM2")
            End If
        End Set
    End Property

    Public Property AnalM3() As String
        Get
            Return _analM3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM3.Equals(value) Then
                _analM3 = value
                PropertyHasChanged("AnalM3")
            End If
        End Set
    End Property

    Public Property AnalM4() As String
        Get
            Return _analM4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM4.Equals(value) Then
                _analM4 = value
                PropertyHasChanged("AnalM4")
            End If
        End Set
    End Property

    Public Property AnalM5() As String
        Get
            Return _analM5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM5.Equals(value) Then
                _analM5 = value
                PropertyHasChanged("AnalM5")
            End If
        End Set
    End Property

    Public Property AnalM6() As String
        Get
            Return _analM6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM6.Equals(value) Then
                _analM6 = value
                PropertyHasChanged("AnalM6")
            End If
        End Set
    End Property

    Public Property AnalM7() As String
        Get
            Return _analM7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM7.Equals(value) Then
                _analM7 = value
                PropertyHasChanged("AnalM7")
            End If
        End Set
    End Property

    Public Property AnalM8() As String
        Get
            Return _analM8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM8.Equals(value) Then
                _analM8 = value
                PropertyHasChanged("AnalM8")
            End If
        End Set
    End Property

    Public Property AnalM9() As String
        Get
            Return _analM9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analM9.Equals(value) Then
                _analM9 = value
                PropertyHasChanged("AnalM9")
            End If
        End Set
    End Property

    Friend _location As String
#End Region

#Region " Line Collection "
    ''' <summary>
    ''' Child line collection. IsValid, IsDirty, posting, costing, numbering, quantity checks and
    ''' export all iterate it. FetchChildren replaces it as a whole, and CloneMovementHeader clears
    ''' it on the clone.
    ''' </summary>
    Private _lines As MLines

    Public ReadOnly Property Mlines() As MLines
        Get
            Return _lines
        End Get
    End Property
#End Region

#Region "Movement Date Property"
    Private _mvmntDate As SmartDate
    Public Property MvmntDate() As String
        Get
            CanReadProperty("MvmntDate", True)
            Return _mvmntDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MvmntDate", True)
            ' Nz turns Nothing into an empty string before the comparison, in the same way as the
            ' other setters.
            value = Nz(value, String.Empty)
            ' A real change raises MvmntDate, and M_PropertyChanged then derives Period from the
            ' date if Period is still empty.
            If Not _mvmntDate.Equals(value) Then
                _mvmntDate.Text = value
                PropertyHasChanged("MvmntDate")
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Conversion code. CurrencyValidator looks it up in CNInfoList only when the movement type is
    ''' multi-currency and the code is not empty.
    ''' </summary>
    Private _convCode As String
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            value = Nz(value, String.Empty)
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Every sales, purchase, invoice, work-order, document-prefix, description and free-date
    ''' setter from here on follows the same pattern. CanWriteProperty with True throws when the
    ''' user may not write. Nothing becomes an empty string, and PropertyHasChanged is raised only
    ''' on a real change. FetchObject loads each field right-trimmed from the column of the matching
    ''' name.
    ''' </summary>
    Private _salesOrd As String
    Public Property SalesOrd() As String
        Get
            Return _salesOrd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SalesOrd", True)
            If value Is Nothing Then value = String.Empty
            If Not _salesOrd.Equals(value) Then
                _salesOrd = value
                PropertyHasChanged("SalesOrd")
            End If
        End Set
    End Property

    Private _salesOrdLine As String
    Public Property SalesOrdLine() As String
        Get
            Return _salesOrdLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SalesOrdLine", True)
            If value Is Nothing Then value = String.Empty
            If Not _salesOrdLine.Equals(value) Then
                _salesOrdLine = value
                PropertyHasChanged("SalesOrdLine")
            End If
        End Set
    End Property

    Private _purchOrd As String
    Public Property PurchOrd() As String
        Get
            Return _purchOrd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchOrd", True)
            If value Is Nothing Then value = String.Empty
            If Not _purchOrd.Equals(value) Then
                _purchOrd = value
                PropertyHasChanged("PurchOrd")
            End If
        End Set
    End Property

    Private _purchOrdLine As String
    Public Property PurchOrdLine() As String
        Get
            Return _purchOrdLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchOrdLine", True)
            If value Is Nothing Then value = String.Empty
            If Not _purchOrdLine.Equals(value) Then
                _purchOrdLine = value
                PropertyHasChanged("PurchOrdLine")
            End If
        End Set
    End Property

    Private _invoiceNo As String
    Public Property InvoiceNo() As String
        Get
            Return _invoiceNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvoiceNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _invoiceNo.Equals(value) Then
                _invoiceNo = value
                PropertyHasChanged("InvoiceNo")
            End If
        End Set
    End Property

    Private _invoiceLine As String
    Public Property InvoiceLine() As String
        Get
            Return _invoiceLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvoiceLine", True)
            If value Is Nothing Then value = String.Empty
            If Not _invoiceLine.Equals(value) Then
                _invoiceLine = value
                PropertyHasChanged("InvoiceLine")
            End If
        End Set
    End Property

    Private _workOrd As String
    Public Property WorkOrd() As String
        Get
            Return _workOrd
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkOrd", True)
            If value Is Nothing Then value = String.Empty
            If Not _workOrd.Equals(value) Then
                _workOrd = value
                PropertyHasChanged("WorkOrd")
            End If
        End Set
    End Property

    Private _workOrdTask As String
    Public Property WorkOrdTask() As String
        Get
            Return _workOrdTask
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkOrdTask", True)
            If value Is Nothing Then value = String.Empty
            If Not _workOrdTask.Equals(value) Then
                _workOrdTask = value
                PropertyHasChanged("WorkOrdTask")
            End If
        End Set
    End Property

    Private _docPref1 As String
    Public Property DocPref1() As String
        Get
            Return _docPref1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocPref1", True)
            If value Is Nothing Then value = String.Empty
            If Not _docPref1.Equals(value) Then
                _docPref1 = value
                PropertyHasChanged("DocPref1")
            End If
        End Set
    End Property

    Private _docPref2 As String
    Public Property DocPref2() As String
        Get
            Return _docPref2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocPref2", True)
            If value Is Nothing Then value = String.Empty
            If Not _docPref2.Equals(value) Then
                _docPref2 = value
                PropertyHasChanged("DocPref2")
            End If
        End Set
    End Property

    Private _docPref3 As String
    Public Property DocPref3() As String
        Get
            Return _docPref3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocPref3", True)
            If value Is Nothing Then value = String.Empty
            If Not _docPref3.Equals(value) Then
                _docPref3 = value
                PropertyHasChanged("DocPref3")
            End If
        End Set
    End Property

    Private _docPref4 As String
    Public Property DocPref4() As String
        Get
            Return _docPref4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocPref4", True)
            If value Is Nothing Then value = String.Empty
            If Not _docPref4.Equals(value) Then
                _docPref4 = value
                PropertyHasChanged("DocPref4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Document numbers are held in SmartInt32 and exposed as text through its Text member. The
    ''' setter compares and assigns text, while FetchObject writes the DOC_NO integer columns
    ''' straight into Text.
    ''' </summary>
    Private _docNo1 As SmartInt32
    Public Property DocNo1() As String
        Get
            Return _docNo1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNo1", True)
            If value Is Nothing Then value = String.Empty
            If Not _docNo1.Equals(value) Then
                _docNo1.Text = value
                PropertyHasChanged("DocNo1")
            End If
        End Set
    End Property

    Private _docNo2 As SmartInt32
    Public Property DocNo2() As String
        Get
            Return _docNo2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNo2", True)
            If value Is Nothing Then value = String.Empty
            If Not _docNo2.Equals(value) Then
                _docNo2.Text = value
                PropertyHasChanged("DocNo2")
            End If
        End Set
    End Property

    Private _docNo3 As SmartInt32
    Public Property DocNo3() As String
        Get
            Return _docNo3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNo3", True)
            If value Is Nothing Then value = String.Empty
            If Not _docNo3.Equals(value) Then
                _docNo3.Text = value
                PropertyHasChanged("DocNo3")
            End If
        End Set
    End Property

    Private _docNo4 As SmartInt32
    Public Property DocNo4() As String
        Get
            Return _docNo4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNo4", True)
            If value Is Nothing Then value = String.Empty
            If Not _docNo4.Equals(value) Then
                _docNo4.Text = value
                PropertyHasChanged("DocNo4")
            End If
        End Set
    End Property

    Private _movDesc1 As String
    Public Property MovDesc1() As String
        Get
            Return _movDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDesc1.Equals(value) Then
                _movDesc1 = value
                PropertyHasChanged("MovDesc1")
            End If
        End Set
    End Property

    Private _movDesc2 As String
    Public Property MovDesc2() As String
        Get
            Return _movDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDesc2.Equals(value) Then
                _movDesc2 = value
                PropertyHasChanged("MovDesc2")
            End If
        End Set
    End Property

    Private _movDesc3 As String
    Public Property MovDesc3() As String
        Get
            Return _movDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDesc3.Equals(value) Then
                _movDesc3 = value
                PropertyHasChanged("MovDesc3")
            End If
        End Set
    End Property

    Private _movDesc4 As String
    Public Property MovDesc4() As String
        Get
            Return _movDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDesc4.Equals(value) Then
                _movDesc4 = value
                PropertyHasChanged("MovDesc4")
            End If
        End Set
    End Property

    Private _movDesc5 As String
    Public Property MovDesc5() As String
        Get
            Return _movDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDesc5.Equals(value) Then
                _movDesc5 = value
                PropertyHasChanged("MovDesc5")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Friend SmartDate, exposed as text like the other free dates. FetchObject writes the
    ''' MOV_DATE1 integer column into Text, and NewWorkOrderMovement copies the work order's first
    ''' extra date into it through the property.
    ''' </summary>
    Friend _movDate1 As SmartDate
    Public Property MovDate1() As String
        Get
            Return _movDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDate1.Equals(value) Then
                _movDate1.Text = value
                PropertyHasChanged("MovDate1")
            End If
        End Set
    End Property
    Friend _movDate2 As SmartDate
    Public Property MovDate2() As String
        Get
            Return _movDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDate2.Equals(value) Then
                _movDate2.Text = value
                PropertyHasChanged("MovDate2")
            End If
        End Set
    End Property
    Friend _movDate3 As SmartDate
    Public Property MovDate3() As String
        Get
            Return _movDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDate3.Equals(value) Then
                _movDate3.Text = value
                PropertyHasChanged("MovDate3")
            End If
        End Set
    End Property
    Friend _movDate4 As SmartDate
    Public Property MovDate4() As String
        Get
            Return _movDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDate4.Equals(value) Then
                _movDate4.Text = value
                PropertyHasChanged("MovDate4")
            End If
        End Set
    End Property
    Friend _movDate5 As SmartDate
    Public Property MovDate5() As String
        Get
            Return _movDate5.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MovDate5", True)
            If value Is Nothing Then value = String.Empty
            If Not _movDate5.Equals(value) Then
                _movDate5.Text = value
                PropertyHasChanged("MovDate5")
            End If
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Lock target for Save's SyncLock. Costing, numbering and the base save of one instance are
    ''' serialised against other Save calls on that same instance.
    ''' </summary>
    Private _lockObj As Object
    ''' <summary>
    ''' When set, the MvmntRef and MvmntDate validators pass without checking. A movement flagged
    ''' this way can therefore be valid with no reference and no date.
    ''' </summary>
    Friend _IsBOM As Boolean
    ''' <summary>
    ''' True when any line carries _isRecalledLine, which Recall_A_Line sets on every fetched line.
    ''' Hold refuses such a movement. Post saves it in place and does not explode it again.
    ''' </summary>
    Private Function IsRecalled() As Boolean
        Return Mlines.Where(Function(line As MLine) line._isRecalledLine).Count > 0
    End Function
    ''' <summary>
    ''' Set by GenerateGRN. It sends MvmntTypeInfo to the GRN getter, makes the type and currency
    ''' validators pass, skips allocation and both quantity checks, and makes Save only mark the
    ''' batch as interfaced instead of running the ledger interface.
    ''' </summary>
    Private _isGRN As Boolean
    ''' <summary>
    ''' Picking counterpart of _isGRN, set by GeneratePickingList and so also by
    ''' NewWorkOrderMovement. It changes the same lookups, validations and save steps.
    ''' </summary>
    Friend _isPicking As Boolean

    ''' <summary>
    ''' A movement is valid only when its header rules and every line pass. Hold, Post and ExplodeM
    ''' all test this before doing any work.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso _lines.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Dirty when either the header or any line changed. Editing only a line is enough to pass the
    ''' NOTDIRTY checks in Hold and Post.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return MyBase.IsDirty OrElse _lines.IsDirty
        End Get
    End Property

    ''' <summary>
    ''' The batch number serves as the CSLA identity, so an unsaved movement reports whatever
    ''' _batchNo holds before numbering.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _batchNo
    End Function

    ''' <summary>
    ''' Builds the text for a ValidationException. The header's broken rules come first, then one
    ''' block for each invalid line, each followed by a newline. When the object is valid the result
    ''' is empty, so callers use it only after IsValid has already failed.
    ''' </summary>
    Private Function BrokenRulesMsg() As String
        If IsValid Then
            Return String.Empty
        Else
            Dim _msg As String = String.Empty
            If Not MyBase.IsValid Then _msg = BrokenRulesCollection.ToString & Environment.NewLine
            For Each _line As MLine In _lines
                If Not _line.IsValid Then _msg = _msg & _line.BrokenRulesCollection.ToString & Environment.NewLine
            Next
            Return _msg
        End If
    End Function

    ''' <summary>
    ''' MarkOld clears the new and dirty state of the header, and each line then cleans itself. Post
    ''' calls this on a held instance after its clone was saved, so the instance no longer reports
    ''' unsaved changes.
    ''' </summary>
    Private Sub MarkMeAsClean()
        MarkOld()
        For Each _line As MLine In Mlines
            _line.MarkMeAsClean()
        Next
    End Sub

    ''' <summary>
    ''' Saves the movement to the hold table and returns the batch number of the saved copy. The
    ''' checks run in this order: same database code, no recalled lines, something changed, all
    ''' rules valid, at least one line. Any failure throws before anything is written.
    ''' </summary>
    Public Function Hold() As String
        If _DTB <> velvatixContext.CurrentBECode Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Movement create for Database {0}. You can not Hold it to current Databade {1}"), _DTB, velvatixContext.CurrentBECode)
        End If
        If IsRecalled() Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Movement is recalled. You can not Hold a posted movement"))
        If Not IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsValid Then Throw New Csla.Validation.ValidationException(BrokenRulesMsg())
        If _lines Is Nothing Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr(STR_Empty))
        If _lines.Count = 0 Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr(STR_Empty))
        ' This must be set before Save, because ExecuteInsert, ProcessMovementLineNumber, Save
        ' itself and UpdateAuditTrail all read it during the save.
        _hold = True
        Return Save().BatchNo
    End Function

    ''' <summary>
    ''' Refreshes stock figures before anything is saved. For each distinct item and location pair
    ''' it recalculates the on-order balance, the physical quantity and the location average, and
    ''' then, once for each distinct item, the item average. For example, lines (A,L1), (A,L1) and
    ''' (A,L2) give two location refreshes and one item refresh. Errors are not caught, so a failure
    ''' here aborts Post before saving.
    ''' </summary>
    Private Sub BeforePosting()
        If _DTB <> velvatixContext.CurrentBECode Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Movement create for Database {0}. You can not post it to current Databade {1}"), _DTB, velvatixContext.CurrentBECode)
        End If
        ' Key fields give the anonymous type value equality, which is what lets Distinct collapse
        ' repeated item and location pairs.
        For Each _item In Mlines.Select(Function(ml) New With {Key ml.ItemCode, Key ml.Location}).Distinct
            PB.IBInfo.Update_On_Order_Bal(_item.ItemCode, _item.Location)
            PB.IBInfo.Update_PhysicalQty_Bal(_item.ItemCode, _item.Location)
            PB.IBInfo.Update_IB_AVE_Value(_item.ItemCode, _item.Location)
        Next
        For Each _itemCode As String In Mlines.Select(Function(ml) ml.ItemCode).Distinct
            PB.IRInfo.Update_IR_AVE_Value(_itemCode)
        Next
    End Sub

    ''' <summary>
    ''' Repeats the refreshes after saving so the balances include the new rows. Errors are only
    ''' logged, so a refresh problem does not make an already-saved post look failed.
    ''' </summary>
    Private Sub AfterPosting()
        Try
            For Each _item In Mlines.Select(Function(ml) New With {Key ml.ItemCode, Key ml.Location}).Distinct
                PB.IBInfo.Update_On_Order_Bal(_item.ItemCode, _item.Location)
                PB.IBInfo.Update_PhysicalQty_Bal(_item.ItemCode, _item.Location)
                PB.IBInfo.Update_IB_AVE_Value(_item.ItemCode, _item.Location)
            Next
            For Each _itemCode As String In Mlines.Select(Function(ml) ml.ItemCode).Distinct
                PB.IRInfo.Update_IR_AVE_Value(_itemCode)
            Next
        Catch ex As Exception
            TextLogger.Log("After Posting of Movement failed. {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the movement, refreshes balances, saves, and saves an exploded companion movement
    ''' when the type names an explode type. It returns the batch number with any explode message
    ''' appended. Clearing _hold before saving makes Save use posted numbering and run transfer
    ''' receipts, allocation and the ledger interface.
    ''' </summary>
    Public Function Post() As String
        If Not IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsValid Then Throw New Csla.Validation.ValidationException(BrokenRulesMsg())
        If _lines Is Nothing OrElse _lines.Count = 0 Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr(STR_Empty))
        _hold = False
        BeforePosting()
        Dim _ret As String = String.Empty
        Dim _recalled As Boolean = IsRecalled()
        ' An instance that is neither new nor recalled, such as a held movement loaded by
        ' GetHoldMovement, is not updated in place. A clone marked new is inserted as a posted
        ' batch, and the hold rows are then deleted by the old batch number.
        If Not (IsNew OrElse _recalled) Then
            'a held movement is posted as a new movement and the hold is removed
            Dim _posted As M = CloneM()
            _posted = _posted.Save()
            _ret = _posted.BatchNo
            ' The hold rows are removed only after the clone has saved, so a save that throws
            ' leaves the held movement intact.
            DeleteHoldMovement(_batchNo)
            If ExplodingMe Then
                Try
                    ' Explosion works from the saved clone rather than from this held instance. A
                    ' failure in exploding or saving is appended to the returned text instead of
                    ' being thrown, because the main batch is already posted.
                    Dim _exploded As M = _posted.ExplodeM()
                    _ret &= _exploded.SaveExplodedM(_posted.MvmntTypeInfo().ExplodePosting)
                Catch ex As Exception
                    _ret &= ex.Message
                End Try
            End If
            ' This held instance is marked clean because its contents now live in the posted
            ' clone.
            MarkMeAsClean()
        Else
            ' New movements and recalled lines are saved as they are. A recalled movement skips
            ' explosion, so amending a posted line does not create a second exploded movement.
            _ret = Save().BatchNo
            If Not _recalled AndAlso ExplodingMe Then
                Try
                    Dim _exploded As M = ExplodeM()
                    _ret &= _exploded.SaveExplodedM(MvmntTypeInfo().ExplodePosting)
                Catch ex As Exception
                    _ret &= ex.Message
                End Try
            End If
        End If
        ' Runs after either branch; its own failures are only logged.
        AfterPosting()
        Return _ret
    End Function

    ''' <summary>
    ''' Runs IAList.ProcessAllocation for a saved batch. GRN and picking movements are skipped, and
    ''' errors are logged rather than thrown, so allocation cannot make Save fail after the rows are
    ''' written.
    ''' </summary>
    Private Shared Sub ProcessAllocation(ByVal _pM As M)
        If _pM Is Nothing Then Exit Sub
        If _pM._isGRN OrElse _pM._isPicking Then Return
        Try
            IAList.ProcessAllocation(_pM.BatchNo, Nothing, Nothing)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands a saved batch to the ledger according to settings, tested in this order: immediate
    ''' post, immediate hold, then rough post when RoughMode equals '2'. Each branch converts the
    ''' batch with IC2LA, acts only when the result has rows, and marks the batch interfaced even
    ''' when it had none. With none of these settings nothing happens. Errors are logged, not
    ''' thrown.
    ''' </summary>
    Friend Shared Sub ProcessLedgerInterface(ByVal BatchNo As String)
        If String.IsNullOrEmpty(BatchNo) Then Exit Sub
        Try
            If BDInfo.GetBDInfo.LedgerPost_Immediately Then
                Dim _ji As LA.JI = LA.LI.IC2LA(BatchNo)
                If _ji.Count > 0 Then _ji.Post(False, False)
                LA.LI.MarkICAsInterfaced(New String() {BatchNo})
            ElseIf BDInfo.GetBDInfo.LedgerHold_Immediately Then
                Dim _ji As LA.JI = LA.LI.IC2LA(BatchNo)
                If _ji.Count > 0 Then _ji.Hold()
                LA.LI.MarkICAsInterfaced(New String() {BatchNo})
            ElseIf BDInfo.GetBDInfo.LedgerPostRough_Immediately AndAlso LA.LDInfo.GetLDInfo.RoughMode = "2" Then
                Dim _ji As LA.JI = LA.LI.IC2LA(BatchNo)
                If _ji.Count > 0 Then _ji.PostRough(False, False)
                LA.LI.MarkICAsInterfaced(New String() {BatchNo})
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order of steps matters. Line values are costed, statuses are set, transfer receipt lines
    ''' are added and line numbers are assigned, all before ApplyEdit and the base save, so the
    ''' stored rows contain them. Allocation, ledger handling and the audit trail then run on the
    ''' instance returned by the base save, which is also the one returned to the caller.
    ''' </summary>
    Public Overrides Function Save() As M
        TextLogger.Flush()
        Dim _saved As M = Me
        SyncLock _lockObj
            CostingProcess()
            SetLineStatus()
            ' Held movements get no transfer receipt lines. They are added when the held movement
            ' is later posted through its clone.
            If Not _hold Then ProcessTransferMovement()
            ProcessMovementLineNumber()
            ' ApplyEdit commits any open undo level; CSLA refuses to save an object that is still
            ' being edited.
            ApplyEdit()
            _saved = MyBase.Save()
            If Not _hold Then
                ProcessAllocation(_saved)
                ' GRN and picking batches are only marked as interfaced, so they never reach the
                ' ledger posting branches of ProcessLedgerInterface.
                If _isGRN OrElse _isPicking Then
                    LA.LI.MarkICAsInterfaced(New String() {_saved.BatchNo})
                Else
                    ProcessLedgerInterface(_saved.BatchNo)
                End If
            End If
            ' Called on the saved copy, so the log sees the state produced by the save.
            _saved.UpdateAuditTrail()
        End SyncLock
        Return _saved
    End Function

    ''' <summary>
    ''' Writes one audit entry per line with the action 'Hold' or 'Post' according to _hold, and
    ''' only when AudMline is enabled. Any error, including one raised while reading that setting,
    ''' is logged and swallowed.
    ''' </summary>
    Private Sub UpdateAuditTrail()
        Try
            If Not PS.AUDInfo.GetAUDInfo.AudMline Then Return
            Dim _action As String = String.Empty
            If _hold Then
                _action = "Hold"
            Else
                _action = "Post"
            End If
            For Each _line As MLine In Mlines
                ALOG.Log(_line, _action, "", Nothing)
            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a clone prepared for printing. Costing is applied and, for an unsaved movement, line
    ''' numbers and statuses are filled in as Save would, but no transfer receipts are added and
    ''' nothing is written. The database is still read to find the last line numbers.
    ''' </summary>
    Public Function GetReportableM() As M
        Dim _reportable As M = Clone()
        _reportable.CostingProcess()
        If _reportable.IsNew Then
            _reportable.ProcessMovementLineNumber()
            _reportable.SetLineStatus()
        End If
        Return _reportable
    End Function

    ''' <summary>
    ''' Recalled lines keep the status they were fetched with; every other line takes the status
    ''' that ICContext.GetStatus computes for it.
    ''' </summary>
    Private Sub SetLineStatus()
        For Each _line As MLine In Mlines
            If Not _line._isRecalledLine Then _line._status = ICContext.GetStatus(_line)
        Next
    End Sub

    ''' <summary>
    ''' When the type's Rit is 'T', each line whose RiInd is 'T' gets a companion line from
    ''' CloneTransferReceiptLine. The companions are collected first and added afterwards, because
    ''' adding to _lines inside the For Each over it would invalidate the enumeration.
    ''' </summary>
    Private Sub ProcessTransferMovement()
        If MvmntTypeInfo().Rit <> "T" Then Exit Sub
        Dim _receiptLines As New List(Of MLine)
        For Each _line As MLine In _lines
            If _line.RiInd = "T" Then _receiptLines.Add(_line.CloneTransferReceiptLine())
        Next
        For Each _receiptLine As MLine In _receiptLines
            _lines.AddNewLine(_receiptLine)
        Next
    End Sub

    ''' <summary>
    ''' Numbers all non-recalled lines, continuing after the last number already stored for each
    ''' reference. Recalled lines keep their numbers.
    ''' </summary>
    Private Sub ProcessMovementLineNumber()
        Dim _lastLine As Integer = 0
        Dim _currentRef As String = String.Empty
        ' Sorting by reference puts lines of the same reference next to each other. The loop
        ' depends on this: the database is queried once, on the first line of each reference, and
        ' later lines of that reference just increment.
        Dim _newLines As IOrderedEnumerable(Of MLine) = _lines.Where(Function(line) Not line._isRecalledLine).OrderByDescending(Function(line) line.MvmntRef)
        For Each _line As MLine In _newLines
            If _line.MvmntRef <> _currentRef Then
                _currentRef = _line.MvmntRef
                _line.MvmntLine = GetLastLineOfMvmntRef(_currentRef, _hold) + 1
            Else
                _line.MvmntLine = _lastLine + 1
            End If
            _lastLine = _line.MvmntLine
        Next
    End Sub

    ''' <summary>
    ''' Clears the IBDynamicInfo cache, then has every line, recalled or not, run
    ''' MapMovementLineValue. Save and GetReportableM both call this first.
    ''' </summary>
    Private Sub CostingProcess()
        PB.IBDynamicInfo.InvalidateCache()
        For Each _line As MLine In _lines
            _line.MapMovementLineValue()
        Next
    End Sub

    ''' <summary>
    ''' Deep copy that will insert rather than update. The header is marked new, each line is set as
    ''' new, and ApplyEdit commits so the copy can be saved at once. The copied batch number is
    ''' replaced by ExecuteInsert.
    ''' </summary>
    Public Function CloneM() As M
        Dim _clone As M = Clone()
        _clone.MarkNew()
        For Each _line As MLine In _clone._lines
            _line.SetAsNew()
        Next
        _clone.ApplyEdit()
        Return _clone
    End Function

    ''' <summary>
    ''' Deletes a held batch in the current database. Extension rows matching the batch's references
    ''' and line numbers go first, because they are found through the hold rows that the second
    ''' statement deletes. The number is trimmed and zero-padded, so '42' becomes '00042', and
    ''' quotes are doubled before it goes into the SQL.
    ''' </summary>
    Public Shared Function DeleteHoldMovement(ByVal HoldNumber As String) As Integer
        Dim _holdBatch As String = Replace(If(HoldNumber, String.Empty).Trim.PadLeft(5, "0"c), "'", "''")
        Dim _script As XElement = <Script>
            DELETE FROM SMMFMOH<%= velvatixContext.CurrentBECode %>_EXT 
            WHERE [MVMNT_REF] IN (SELECT DISTINCT MVMNT_REF FROM SMMFMOH<%= velvatixContext.CurrentBECode %> WHERE [BATCH_NO] = '<%= _holdBatch %>') 
            AND MVMNT_LINE IN (SELECT DISTINCT MVMNT_LINE FROM SMMFMOH<%= velvatixContext.CurrentBECode %> WHERE [BATCH_NO] = '<%= _holdBatch %>')
                              DELETE FROM SMMFMOH<%= velvatixContext.CurrentBECode %> WHERE [BATCH_NO] = '<%= _holdBatch %>'</Script>
        Dim _sql As String = _script.Value.Trim
        Return SQLCommander.RunInsertUpdate(_sql, "", 0)
    End Function

#Region " Validation Rules "

#Region " CommonRules "

#Region " Constructor-time Rules "

    ''' <summary>
    ''' GRN and picking movements accept any type. For all others, MDInfoList.ContainsCode decides
    ''' whether the type exists and supplies the rule result.
    ''' </summary>
    Private Shared Function MovementTypeValidator(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim _m As M = CType(target, M)
        If _m._isGRN OrElse _m._isPicking Then Return True
        Return MDInfoList.ContainsCode(target, e)
    End Function

    ''' <summary>
    ''' Passes for GRN and picking movements, for single-currency types and for an empty code.
    ''' Otherwise the code must be found in CNInfoList, and the failure text names the missing code.
    ''' </summary>
    Private Shared Function CurrencyValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim _m As M = CType(Target, M)
        If _m._isGRN OrElse _m._isPicking Then Return True
        If Not _m.MvmntTypeInfo.IsMultiCurrency Then Return True
        If String.IsNullOrEmpty(_m.ConvCode) Then Return True
        Dim _cn As LA.CNInfo = Nothing
        If Not LA.CNInfoList.ContainsCode(_m.ConvCode, _cn) Then
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CN"), _m.ConvCode)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A required-string rule on MvmntRef that is switched off while _IsBOM is set.
    ''' </summary>
    Private Shared Function MvmntRefValidator(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim _m As M = CType(target, M)
        If _m._IsBOM Then Return True
        Return Csla.Validation.CommonRules.StringRequired(target, e)
    End Function

    Private Shared Function MvmntDateValidator(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim _m As M = CType(target, M)
        If _m._IsBOM Then Return True
        Return Csla.Validation.CommonRules.StringRequired(target, e)
    End Function

    ''' <summary>
    ''' When _IsBOM is not set, LA.LDInfo.ContainsValidDate decides whether the movement date is
    ''' acceptable.
    ''' </summary>
    Private Shared Function MvmntDate2Validator(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim _m As M = CType(target, M)
        If _m._IsBOM Then Return True
        Return LA.LDInfo.ContainsValidDate(target, e)
    End Function

#End Region

#End Region

#Region " Rules Methods "

    ''' <summary>
    ''' The required-string checks are registered with priority 0 and the lookup checks without one.
    ''' CSLA runs lower priorities first and by default stops at priority 0 failures, so an empty
    ''' type or period is reported as required rather than also failing its lookup.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "MvmntType", 0)
        ValidationRules.AddRule(AddressOf MovementTypeValidator, "MvmntType")
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "Period", 0)
        ValidationRules.AddRule(AddressOf LA.LDInfo.ContainsValidPeriod, "Period")
        ValidationRules.AddRule(AddressOf MvmntRefValidator, "MvmntRef", 0)
        ValidationRules.AddRule(AddressOf MvmntDateValidator, "MvmntDate", 0)
        ValidationRules.AddRule(AddressOf MvmntDate2Validator, "MvmntDate")
        ValidationRules.AddRule(AddressOf CurrencyValidator, "ConvCode")
    End Sub

    ''' <summary>
    ''' The validators are Shared, so each one reads the GRN, picking and _IsBOM flags from the
    ''' target it receives, not from any instance captured at registration.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

#End Region

#Region " Factory Methods "

    'Returns a blank movement which is just good for listing
    Public Shared Function BlankM() As Object
        ' Built with New, bypassing the data portal, so DataPortal_Create and its rule check do
        ' not run on it.
        Return New M

    End Function
    ''' <summary>
    ''' Goes through the data portal with an empty criteria. DataPortal_Create is RunLocal, so on
    ''' the client it only checks rules and the new movement starts with its required-field errors.
    ''' </summary>
    Public Shared Function NewM() As M
        Return Csla.DataPortal.Create(Of M)(New Criteria())
    End Function

    ''' <summary>
    ''' The type is written to the field, so no change event, rule check or preset header runs. The
    ''' _isGRN flag then routes MvmntTypeInfo and relaxes validation, allocation and quantity
    ''' checks.
    ''' </summary>
    Public Shared Function GenerateGRN(ByVal pTransType As String) As M
        Dim _new As New M
        _new._mvmntType = pTransType
        _new._isGRN = True
        Return _new
    End Function

    ''' <summary>
    ''' Same as GenerateGRN but sets _isPicking. NewWorkOrderMovement builds its movements through
    ''' this method.
    ''' </summary>
    Public Shared Function GeneratePickingList(ByVal pTransType As String) As M
        Dim _new As New M
        _new._mvmntType = pTransType
        _new._isPicking = True
        Return _new
    End Function

    ''' <summary>
    ''' The type is written to the field, so the setter's change handling is skipped, and then only
    ''' the MvmntType rules are rechecked. TakeTreference returns an empty reference for 'SYSTM', so
    ''' '+' gives such a movement no sequence number.
    ''' </summary>
    Public Shared Function NewSystemM() As M
        Dim _new As M = Csla.DataPortal.Create(Of M)(New Criteria())
        _new._mvmntType = "SYSTM"
        _new.ValidationRules.CheckRules("MvmntType")
        Return _new
    End Function

    ''' <summary>
    ''' A criteria holding a batch number makes ExecuteFetch read the hold tables. The number is
    ''' zero-padded to five characters by Criteria.BatchNo.
    ''' </summary>
    Public Shared Function GetHoldMovement(ByVal batchNo As String) As M
        Return Csla.DataPortal.Fetch(Of M)(New Criteria(batchNo))
    End Function
    ''' <summary>
    ''' Loads one posted line by reference and line number for amending. Movements already
    ''' interfaced to the ledger are refused first. The recall is written to the audit log twice,
    ''' and every fetched line is flagged as recalled so Save keeps its number and status and Post
    ''' saves it in place.
    ''' </summary>
    Public Shared Function Recall_A_Line(ByVal _ia As IA) As M
        If _ia.IsInterfaced Then ExceptionThower.BusinessRuleStop("This movement is interfaced to accounting ledger | You cannot edit its value")
        Dim _mRef As String = _ia.MvmntRef
        Dim _lineNo As String = _ia.MvmntLine
        ALOG.Log("RecallMQ", _mRef, String.Format("Recall the movement line {0}-{1} for editing", _mRef, _lineNo), "AmendDetails")
        ALOG.Log(_ia, "AmendDetails", "", Nothing)

        ' Leaving the batch number empty is what makes ExecuteFetch read the posted tables by
        ' reference and line instead of the hold tables by batch.
        Dim _criteria As New Criteria()
        _criteria._mref = _mRef
        _criteria._lineNo = _lineNo
        Dim _nM As M = Csla.DataPortal.Fetch(Of M)(_criteria)
        For Each _line As MLine In _nM.Mlines
            _line._isRecalledLine = True
        Next
        Return _nM
    End Function
    ''' <summary>
    ''' Deletes by batch number through the data portal; ExecuteDelete removes rows only from the
    ''' hold tables.
    ''' </summary>
    Public Shared Sub DeleteM(ByVal batchNo As String)
        Csla.DataPortal.Delete(New Criteria(batchNo))
    End Sub

    ''' <summary>
    ''' Creates a movement with default header values and adds one line for each element named 'row'
    ''' at any depth, built by MLine.GetMLine from the reader. The root element's attributes are not
    ''' read. A null or empty file name throws before the file is opened.
    ''' </summary>
    Public Shared Function Import(ByVal IFile As String) As M
        If String.IsNullOrEmpty(IFile) Then Throw New Exception(SatResourceProxy.ResStr(STR_XfileNameIsEmpty))
        Dim _M As New M()

        Using reader As New Xml.XmlTextReader(IFile)
            Do While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "row" Then
                    Dim _line As MLine = MLine.GetMLine(reader)
                    _M._lines.AddNewLine(_line)
                End If
            Loop
        End Using
        Return _M
    End Function
    ''' <summary>
    ''' Writes the document from ToXMLRow to the file, replacing any existing file, and returns the
    ''' number of lines written.
    ''' </summary>
    Public Function Export(ByVal ExportFileName As String) As Integer
        Dim _xmlDoc As Xml.Linq.XElement = ToXMLRow()
        _xmlDoc.Save(ExportFileName)
        Return _lines.Count
    End Function

#End Region

#Region " Data Access "

#Region " Criteria "

    ''' <summary>
    ''' Key for fetch and delete. A non-empty _crBatchNo selects the hold tables by batch. Otherwise
    ''' _mref and _lineNo select rows in the posted tables. Serializable so it can cross the data
    ''' portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public Sub New(ByVal batchNo As String)
            _crBatchNo = batchNo
        End Sub
        Public Sub New()
        End Sub
        Friend _crBatchNo As String = String.Empty
        Friend _mref As String = String.Empty
        Friend _lineNo As String = String.Empty
        ''' <summary>
        ''' Left-pads with zeros to five characters, so '7' becomes '00007'. Longer values are left
        ''' unchanged, because PadLeft never truncates.
        ''' </summary>
        Friend Function BatchNo() As String
            Return _crBatchNo.PadLeft(5, "0"c)
        End Function

    End Class

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal keeps creation on the client. Only the rules run, and no database is touched.
    ''' </summary>
    <Csla.RunLocal()> _
    Private Sub DataPortal_Create(ByVal crit As Criteria)
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal crit As Criteria)
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlClient.SqlConnection = mgr.Connection
                ExecuteFetch(cn, crit)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Runs two queries on the same command. The first reads one header row (TOP 1) into the header
    ''' fields. The second reads every matching row into the line collection. A batch number reads
    ''' the hold tables. Otherwise the posted tables are read by reference and line number.
    ''' </summary>
    Private Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal crit As Criteria)
        Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
            If Not String.IsNullOrEmpty(crit._crBatchNo) Then
                ' The parameter stays on the command for both queries, because only CommandText
                ' changes between them.
                cmd.Parameters.AddWithValue("@BATCH_NO", crit.BatchNo())
                Dim _script As XElement = <Script>SELECT TOP 1 m.*, e.* FROM SMMFMOH<%= _DTB %> m 
                                      LEFT OUTER JOIN SMMFMOH<%= _DTB %>_EXT e ON m.MVMNT_REF = e.MVMNT_REF AND m.MVMNT_LINE = e.MVMNT_LINE
                                      WHERE m.[BATCH_NO] = @BATCH_NO</Script>
                Dim _cmdTxt As String = _script.Value
                cmd.CommandText = _cmdTxt.Trim
                Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
                    FetchObject(dr)
                End Using
                ' The extension table's LOCATION and ANAL_M columns also get TO_ aliases, so the
                ' lines can read them apart from the main table's columns of the same names, which
                ' e.* repeats.
                _script = <Script>SELECT m.*, e.LOCATION as TO_LOCATION, e.ANAL_M0 as TO_ANAL_M0, e.ANAL_M1 as TO_ANAL_M1,e.ANAL_M2 as TO_ANAL_M2,e.ANAL_M3 as TO_ANAL_M3,e.ANAL_M4 as TO_ANAL_M4,e.ANAL_M5 as TO_ANAL_M5,e.ANAL_M6 as TO_ANAL_M6,e.ANAL_M7 as TO_ANAL_M7,e.ANAL_M8 as TO_ANAL_M8,e.ANAL_M9 as TO_ANAL_M9,e.* 
FROM SMMFMOH<%= _DTB %> m LEFT OUTER JOIN SMMFMOH<%= _DTB %>_EXT e ON m.MVMNT_REF = e.MVMNT_REF AND m.MVMNT_LINE = e.MVMNT_LINE
                                      WHERE m.[BATCH_NO] = @BATCH_NO 
                                     </Script>
                _cmdTxt = _script.Value
                cmd.CommandText = _cmdTxt.Trim

                Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
                    FetchChildren(dr)
                End Using
            Else
                ' Nz turns missing values into empty strings, so both parameters always have a
                ' value.
                cmd.Parameters.AddWithValue("@MVMNT_REF", Nz(crit._mref, String.Empty))
                cmd.Parameters.AddWithValue("@MVMNT_LINE", Nz(crit._lineNo, String.Empty))
                Dim _script As XElement = <Script>SELECT TOP 1 m.*, e.* FROM SMMFMOV<%= _DTB %> m 
                                      LEFT OUTER JOIN SMMFMOV<%= _DTB %>_EXT e ON m.MVMNT_REF = e.MVMNT_REF AND m.MVMNT_LINE = e.MVMNT_LINE
                                      WHERE m.[MVMNT_REF] = @MVMNT_REF AND m.[MVMNT_LINE] = @MVMNT_LINE</Script>
                Dim _cmdTxt As String = _script.Value
                cmd.CommandText = _cmdTxt.Trim

                Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
                    FetchObject(dr)
                End Using
                _script = <Script>SELECT m.*, e.LOCATION as TO_LOCATION, e.ANAL_M0 as TO_ANAL_M0, e.ANAL_M1 as TO_ANAL_M1,e.ANAL_M2 as TO_ANAL_M2,e.ANAL_M3 as TO_ANAL_M3,e.ANAL_M4 as TO_ANAL_M4,e.ANAL_M5 as TO_ANAL_M5,e.ANAL_M6 as TO_ANAL_M6,e.ANAL_M7 as TO_ANAL_M7,e.ANAL_M8 as TO_ANAL_M8,e.ANAL_M9 as TO_ANAL_M9,e.* 
FROM SMMFMOV<%= _DTB %> m LEFT OUTER JOIN SMMFMOV<%= _DTB %>_EXT e  ON m.MVMNT_REF = e.MVMNT_REF AND m.MVMNT_LINE = e.MVMNT_LINE
                                      WHERE m.[MVMNT_REF] = @MVMNT_REF AND m.[MVMNT_LINE] = @MVMNT_LINE</Script>
                _cmdTxt = _script.Value
                cmd.CommandText = _cmdTxt.Trim

                Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
                    FetchChildren(dr)
                End Using
            End If
        End Using
    End Sub

    'load record of master table
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        ' Throws when no header row is found, so an unknown batch or line fails before any lines
        ' load. Fields are written directly, bypassing the setters, so no change events or rules
        ' run while loading. Keys are fully trimmed, while descriptive fields are trimmed only on
        ' the right.
        If Not dr.Read() Then Throw New Exception(SatResourceProxy.ResStr("Movement not found"))
        _status = dr.GetString("STATUS").Trim
        _batchNo = dr.GetString("BATCH_NO").Trim
        ' The integer column is assigned to the period's Text, which the Period property later
        ' returns.
        _period.Text = dr.GetInt32("PERIOD")

        _mvmntType = dr.GetString("MVMNT_TYPE").Trim
        _mvmntDate.Text = dr.GetInt32("MVMNT_DATE")

        _mvmntRef = dr.GetString("MVMNT_REF").Trim
        _convCode = dr.GetString("CONV_CODE").TrimEnd
        _salesOrd = dr.GetString("SALES_ORD").TrimEnd
        _salesOrdLine = dr.GetString("SALES_ORD_LINE").TrimEnd
        _purchOrd = dr.GetString("PURCH_ORD").TrimEnd
        _workOrd = dr.GetString("WORK_ORD").TrimEnd
        ' WorkOrdTask is loaded from the WORK_ORD_LINE column, and ToXMLRow writes it back out as
        ' WorkOrdLine.
        _workOrdTask = dr.GetString("WORK_ORD_LINE").TrimEnd
        _purchOrdLine = dr.GetString("PURCH_ORD_LINE").TrimEnd
        _invoiceNo = dr.GetString("INVOICE_NO").TrimEnd
        _invoiceLine = dr.GetString("INVOICE_LINE").TrimEnd
        _docPref1 = dr.GetString("DOC_PREF1").TrimEnd
        _docPref2 = dr.GetString("DOC_PREF2").TrimEnd
        _docPref3 = dr.GetString("DOC_PREF3").TrimEnd
        _docPref4 = dr.GetString("DOC_PREF4").TrimEnd

        _docNo1.Text = dr.GetInt32("DOC_NO1")
        _docNo2.Text = dr.GetInt32("DOC_NO2")
        _docNo3.Text = dr.GetInt32("DOC_NO3")
        _docNo4.Text = dr.GetInt32("DOC_NO4")
        _movDesc1 = dr.GetString("MOV_DESC1").TrimEnd
        _movDesc2 = dr.GetString("MOV_DESC2").TrimEnd
        _movDesc3 = dr.GetString("MOV_DESC3").TrimEnd
        _movDesc4 = dr.GetString("MOV_DESC4").TrimEnd
        _movDesc5 = dr.GetString("MOV_DESC5").TrimEnd
        _movDate1.Text = dr.GetInt32("MOV_DATE1")
        _movDate2.Text = dr.GetInt32("MOV_DATE2")
        _movDate3.Text = dr.GetInt32("MOV_DATE3")
        _movDate4.Text = dr.GetInt32("MOV_DATE4")
        _movDate5.Text = dr.GetInt32("MOV_DATE5")

        _analM0 = dr.GetString("ANAL_M0").TrimEnd
        _analM1 = dr.GetString("ANAL_M1").TrimEnd
        _analM2 = dr.GetString("ANAL_M2").TrimEnd
        _analM3 = dr.GetString("ANAL_M3").TrimEnd
        _analM4 = dr.GetString("ANAL_M4").TrimEnd
        _analM5 = dr.GetString("ANAL_M5").TrimEnd
        _analM6 = dr.GetString("ANAL_M6").TrimEnd
        _analM7 = dr.GetString("ANAL_M7").TrimEnd
        _analM8 = dr.GetString("ANAL_M8").TrimEnd
        _analM9 = dr.GetString("ANAL_M9").TrimEnd

    End Sub
    'load record of children table
    Private Sub FetchChildren(ByVal dr As Csla.Data.SafeDataReader)
        ' The whole collection is replaced by what MLines.GetMLines reads, with this movement
        ' passed as parent.
        _lines = MLines.GetMLines(dr, Me)
    End Sub

#End Region

#Region " Insert "

    ''' <summary>
    ''' A new movement is numbered first and its lines are written afterwards, both on the same
    ''' connection.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlClient.SqlConnection = mgr.Connection
                ExecuteInsert(cn)
                UpdateChildren(cn)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Held movements are numbered from the hold table only. Posted ones take the next number after
    ''' both the control table and the posted table, and then write it back.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
        If _hold Then
            'Get the max batch number from Hold file
            GetMaxHoldNumber(cn)
        Else
            Me.GetBatchNumber(cn)
            Me.UpdateLastBatchNum(cn)
        End If
    End Sub
    ''' <summary>
    ''' The next hold number is the highest BATCH_NO in the hold table plus one, or 1 when the table
    ''' is empty and MAX returns NULL. For example, '00041' gives 42, which is stored without
    ''' padding.
    ''' </summary>
    Private Sub GetMaxHoldNumber(ByVal cn As SqlClient.SqlConnection)
        Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
            Dim _script As XElement = <Script>SELECT MAX(BATCH_NO) FROM SMMFMOH<%= _DTB %></Script>
            cmd.CommandText = _script.Value.Trim
            Dim _result As Object = cmd.ExecuteScalar
            If IsDBNull(_result) Then
                _batchNo = 1
            Else
                _batchNo = CType(_result, Integer) + 1
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Takes the larger of HIGH_BATCH for this database and the highest posted BATCH_NO, plus one,
    ''' so the new number passes both. For example, 120 and 118 give 121. A NULL from either query
    ''' falls back to 0 through DNz.
    ''' </summary>
    Private Sub GetBatchNumber(ByVal cn As SqlClient.SqlConnection)
        Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
            Dim _script As XElement
            Dim _ScalarMink As Integer
            Dim _ScalarRoq As Integer
            _script = <Script>SELECT MAX(HIGH_BATCH) FROM SMMFMSC WHERE ([D_BASE] = '<%= _DTB %>')</Script>
            cmd.CommandText = _script.Value.Trim
            _ScalarMink = DNz(cmd.ExecuteScalar, 0)

            _script = <Script>SELECT MAX(BATCH_NO) FROM SMMFMOV<%= _DTB %></Script>
            cmd.CommandText = _script.Value.Trim
            _ScalarRoq = DNz(cmd.ExecuteScalar, 0)

            _batchNo = Math.Max(_ScalarMink, _ScalarRoq) + 1
        End Using
    End Sub
    Private Sub UpdateLastBatchNum(ByVal cn As SqlClient.SqlConnection)
        Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
            Dim _script As String = SQLBuilder.QDFactory.Movement.BuildSQL_UpdateNewBatchNumber
            _script = _script.Replace("{XXX}", _DTB)
            _script = _script.Replace("{@BN}", _batchNo.PadLeft(5, "0"c))
            cmd.CommandText = _script.Trim
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region " Update "

    ''' <summary>
    ''' An update writes only through the line collection. No header statement runs and no new batch
    ''' number is assigned.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlClient.SqlConnection = mgr.Connection
                UpdateChildren(cn)
            End Using
        End Using

    End Sub
    Private Sub UpdateChildren(ByVal cn As SqlClient.SqlConnection)
        _lines.Update(cn, Me)
    End Sub

#End Region

#Region " DeleteSelf "

    ''' <summary>
    ''' Deletes by this instance's batch number through the same criteria path as DeleteM.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_batchNo))
    End Sub
    Private Sub DataPortal_Delete(ByVal crit As Criteria)

        Using mgr As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlClient.SqlConnection = mgr.Connection
                ExecuteDelete(cn, crit)
            End Using
        End Using

    End Sub
    'Delete an existing Movement
    Private Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, ByVal crit As Criteria)
        Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
            cmd.Parameters.AddWithValue("@BATCH_NO", crit.BatchNo())
            ' Two statements in one batch. Extension rows are deleted first, located through the
            ' hold rows, and then the hold rows themselves. Reversing the order would leave the
            ' extension rows with nothing to match.
            Dim _script As XElement = <Script>DELETE FROM SMMFMOH<%= _DTB %>_EXT 
            WHERE [MVMNT_REF] IN (SELECT DISTINCT MVMNT_REF FROM SMMFMOH<%= _DTB %> WHERE [BATCH_NO] = @BATCH_NO) 
            AND MVMNT_LINE IN (SELECT DISTINCT MVMNT_LINE FROM SMMFMOH<%= _DTB %> WHERE [BATCH_NO] = @BATCH_NO)
                              DELETE FROM SMMFMOH<%= _DTB %> WHERE [BATCH_NO] = @BATCH_NO</Script>
            Dim _cmdTxt As String = _script.Value
            cmd.CommandText = _cmdTxt.Trim
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Attaches the property-change handler on instances created by deserialization, which includes
    ''' copies made by CSLA's Clone.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(context)
        AddHandler PropertyChanged, AddressOf M_PropertyChanged
    End Sub
    Private Sub M_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try

            'update dependent member base on Members which triggers changes in the dependent members
            Select Case e.PropertyName
                Case "MvmntType"
                    ' A new type applies that type's preset header values from MPInfoList to this
                    ' movement.
                    MPInfoList.GetMPInfo(MvmntType).ApplyPresetHeader(Me)
                Case "MvmntDate"
                    ' Period is derived from the movement date only while it is empty, so a period
                    ' already entered is never overwritten.
                    If Period = String.Empty Then Period = _mvmntDate.Date.ToSunPeriod()
                Case "MvmntRef"
                    ' '+' takes the next number from the type's sequence and advances it. '?'
                    ' fetches the latest reference used for the type. Any other value stays as
                    ' typed.
                    If _mvmntRef = "+" Then
                        ' Writing the field rather than the property avoids raising MvmntRef again
                        ' and re-entering this handler.
                        _mvmntRef = TakeTreference()
                    ElseIf _mvmntRef = "?" Then
                        _mvmntRef = LA.SNInfo.DetectMovementLatestRef(MvmntType)
                    End If
            End Select
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a picking movement for a work order. The type is set through the field, so no preset
    ''' header is applied. The reference is first set to '?', which the change handler replaces with
    ''' the latest reference when it is attached. If it still reads '?' or is empty, the work
    ''' order's own reference is used.
    ''' </summary>
    Public Shared Function NewWorkOrderMovement(ByVal _wo As velvatix.BO.EAM.WO, ByVal task As velvatix.BO.EAM.TSK) As M
        Dim _M As M = M.GeneratePickingList(_wo.MvmntType)
        _M.MvmntRef = "?"
        If _M.MvmntRef.Equals("?") OrElse String.IsNullOrEmpty(_M.MvmntRef) Then
            _M.MvmntRef = _wo.MvmntRef
        End If

        _M.Period = _wo.MvmntPeriod
        _M.MvmntDate = _wo.MvmntDate

        ' Task values replace the work order's date and period only when the task has an actual
        ' start.
        If task IsNot Nothing AndAlso Not String.IsNullOrEmpty(task.ActStart) Then
            _M.MvmntDate = task.ActStart
            _M.Period = task.ActPeriod
            _M.WorkOrdTask = task.TaskNum
        End If

        _M.WorkOrd = _wo.WoNum
        _M.MovDesc1 = _wo.WoExtDesc1
        _M.MovDesc2 = _wo.WoExtDesc2
        _M.MovDesc3 = _wo.WoExtDesc3
        _M.MovDesc4 = _wo.WoExtDesc4
        _M.MovDesc5 = _wo.WoExtDesc5
        _M.MovDate1 = _wo.WoExtDate1
        _M.MovDate2 = _wo.WoExtDate2
        _M.MovDate3 = _wo.WoExtDate3
        _M.MovDate4 = _wo.WoExtDate4
        _M.MovDate5 = _wo.WoExtDate5
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM0
            ' CallByName reads the configured work-order property at run time. A wrong name or a
            ' failed conversion only logs and leaves that analysis code unchanged.
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM0 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM1
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM1 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM2
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM2 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM3
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM3 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM4
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM4 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM5
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM5 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM6
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM6 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM7
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM7 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM8
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM8 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim propName As String = EAM.EAMBDInfo.GetBDInfo.AnalM9
            If Not String.IsNullOrEmpty(propName) Then _M.AnalM9 = CallByName(_wo, propName, CallType.Get)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Return _M
    End Function

    ''' <summary>
    ''' Adds one line per plan entry, copying item, location and quantity. Each entry must be a WPM,
    ''' because the For Each casts every element and throws InvalidCastException otherwise.
    ''' </summary>
    Public Shared Function NewWorkOrderMovementFromPlan(ByVal _wo As velvatix.BO.EAM.WO, ByVal task As velvatix.BO.EAM.TSK, ByVal plans As List(Of Object)) As M
        Dim _M As M = NewWorkOrderMovement(_wo, task)
        Dim nLine As MLine
        For Each pl As velvatix.BO.EAM.WPM In plans
            nLine = _M.Mlines.AddNew()
            nLine.ItemCode = pl.ItemCode
            nLine.Location = pl.Location
            nLine.Quantity = pl.Quantity
        Next
        Return _M
    End Function

    ''' <summary>
    ''' The root carries the header reference and date, and each line becomes a row element. Period,
    ''' date and audit date are written in their DBValue form, Cost and Val02 both carry line.Val02,
    ''' and Amount carries the DBValue of the latest value. In VB XML literals, an embedded value of
    ''' Nothing produces no attribute at all.
    ''' </summary>
    Public Function ToXMLRow() As XElement Implements IXML.ToXMLRow
        Dim _mvIO As XElement = <InventoryMovement MvmntRef=<%= Me.MvmntRef %> MvmntDate=<%= Me.MvmntDate %>>
                                    <%= From line In _lines
                                        Select <row MvmntType=<%= line.MvmntType %>
                                                   Period=<%= line.SPeriod.DBValue %>
                                                   MvmntDate=<%= line.SDate().DBValue %>
                                                   BatchLine=<%= line.BatchLine %>
                                                   MvmntRef=<%= line.MvmntRef %>
                                                   RecptRef=<%= line.RecptRef %>
                                                   Location=<%= line.Location %>
                                                   ItemCode=<%= line.ItemCode %>
                                                   Units=<%= line.Units %>
                                                   Quantity=<%= line.SQuantity %>
                                                   Cost=<%= line.Val02 %>
                                                   StdValue=<%= line._stdValue.Float %>
                                                   LatValue=<%= line._latValue.Float %>
                                                   AveValue=<%= line._aveValue.Float %>
                                                   AuditDate=<%= line._auditDate.DBValue %>
                                                   AccntCode=<%= line.AccntCode %>
                                                   AssetCode=<%= line.AssetCode %>
                                                   AssetSub=<%= line.AssetSub %>
                                                   AnalM0=<%= line.AnalM0 %>
                                                   AnalM1=<%= line.AnalM1 %>
                                                   AnalM2=<%= line.AnalM2 %>
                                                   AnalM3=<%= line.AnalM3 %>
                                                   AnalM4=<%= line.AnalM4 %>
                                                   AnalM5=<%= line.AnalM5 %>
                                                   AnalM6=<%= line.AnalM6 %>
                                                   AnalM7=<%= line.AnalM7 %>
                                                   AnalM8=<%= line.AnalM8 %>
                                                   AnalM9=<%= line.AnalM9 %>
                                                   BarCode=<%= line.BarCode %>
                                                   SerialNo=<%= line.SerialNo %>
                                                   LotNo=<%= line.LotNo %>
                                                   ProdDate=<%= line.ProdDate %>
                                                   ExpiryDate=<%= line.ExpiryDate %>
                                                   ConvCode=<%= line.ConvCode %>
                                                   ConvRate=<%= line.ConvRate %>
                                                   ToLocation=<%= line.ToLocation %>
                                                   SalesOrd=<%= line.SalesOrd %>
                                                   PurchOrd=<%= line.PurchOrd %>
                                                   WorkOrd=<%= line.WorkOrd %>
                                                   InvoiceNo=<%= line.InvoiceNo %>
                                                   MovDate1=<%= line.MovDate1 %>
                                                   MovDate2=<%= line.MovDate2 %>
                                                   MovDate3=<%= line.MovDate3 %>
                                                   MovDate4=<%= line.MovDate4 %>
                                                   MovDate5=<%= line.MovDate5 %>
                                                   MovDesc1=<%= line.MovDesc1 %>
                                                   MovDesc2=<%= line.MovDesc2 %>
                                                   MovDesc3=<%= line.MovDesc3 %>
                                                   MovDesc4=<%= line.MovDesc4 %>
                                                   MovDesc5=<%= line.MovDesc5 %>
                                                   DocPref1=<%= line.DocPref1 %>
                                                   DocPref2=<%= line.DocPref2 %>
                                                   DocPref3=<%= line.DocPref3 %>
                                                   DocPref4=<%= line.DocPref4 %>
                                                   InvoiceLine=<%= line.InvoiceLine %>
                                                   SalesOrdLine=<%= line.SalesOrdLine %>
                                                   PurchOrdLine=<%= line.PurchOrdLine %>
                                                   WorkOrdLine=<%= line.WorkOrdTask %>
                                                   Amount=<%= line._latValue.DBValue %>
                                                   TxnAmount=<%= line.TxnAmount %>
                                                   Val01=<%= line.Val01 %>
                                                   Val02=<%= line.Val02 %>
                                                   Val03=<%= line.Val03 %>
                                                   Val04=<%= line.Val04 %>
                                                   Val05=<%= line.Val05 %>
                                                   Val06=<%= line.Val06 %>
                                                   Val07=<%= line.Val07 %>
                                                   Val08=<%= line.Val08 %>
                                                   Val09=<%= line.Val09 %>
                                                   Val10=<%= line.Val10 %>
                                                   Val11=<%= line.Val11 %>
                                                   Val12=<%= line.Val12 %>
                                                   Val13=<%= line.Val13 %>
                                                   Val14=<%= line.Val14 %>
                                                   Val15=<%= line.Val15 %>
                                                   ToAnalM0=<%= line.ToAnalM0 %>
                                                   ToAnalM1=<%= line.ToAnalM1 %>
                                                   ToAnalM2=<%= line.ToAnalM2 %>
                                                   ToAnalM3=<%= line.ToAnalM3 %>
                                                   ToAnalM4=<%= line.ToAnalM4 %>
                                                   ToAnalM5=<%= line.ToAnalM5 %>
                                                   ToAnalM6=<%= line.ToAnalM6 %>
                                                   ToAnalM7=<%= line.ToAnalM7 %>
                                                   ToAnalM8=<%= line.ToAnalM8 %>
                                                   ToAnalM9=<%= line.ToAnalM9 %>/> %>
                                </InventoryMovement>

        Return _mvIO
    End Function

    ''' <summary>
    ''' True when the movement type names an explode type. Post uses it to decide whether to build
    ''' and save an exploded companion movement.
    ''' </summary>
    Friend ReadOnly Property ExplodingMe() As Boolean
        Get
            Return Not String.IsNullOrEmpty(MvmntTypeInfo().ExplodeType)
        End Get
    End Property

    ''' <summary>
    ''' Builds, but does not save, a second movement of the explode type. The header is copied by
    ''' CloneMovementHeader and the lines come from each line's Explode. One reference is taken from
    ''' the explode type's sequence, advancing it, and stamped on every exploded line. If that
    ''' reference is empty, the lines keep their own references.
    ''' </summary>
    Public Function ExplodeM() As M
        If Not IsValid Then Throw New Csla.Validation.ValidationException(BrokenRulesMsg())
        If Not ExplodingMe Then Throw New Exception(SatResourceProxy.ResStr(STR_NOEXPLODING))
        Dim _exploded As M = CloneMovementHeader(MvmntTypeInfo().ExplodeType)
        Dim _md As MDInfo = MDInfoList.GetMDinfo(MvmntTypeInfo().ExplodeType)
        Dim _sn As LA.SNInfo = LA.SNInfoList.GetSNInfoByCode(_md.SequenceCode)
        Dim _ref As String = _sn.TakeNumber(True)
        ASTInfoList.InvalidateCache()
        For Each _line As MLine In _lines
            For Each _explodedLine As MLine In _line.Explode()
                If Not String.IsNullOrEmpty(_ref) Then _explodedLine.MvmntRef = _ref
                _exploded._lines.AddNewLine(_explodedLine)
            Next
        Next
        Return _exploded
    End Function

    ''' <summary>
    ''' Clones the movement, switches it to the explode type, drops all lines and marks it new so it
    ''' will insert. The type is written to the field, so no change events or preset header run.
    ''' </summary>
    Private Function CloneMovementHeader(ByVal ExplType As String) As M
        Dim _header As M = Clone()
        _header._mvmntType = ExplType
        _header._lines.Clear()
        _header.MarkNew()
        _header.ApplyEdit()
        Return _header
    End Function

    ''' <summary>
    ''' The destination comes from the original type's ExplodePosting. 'P' saves the movement as
    ''' posted and reports the batch with the EXPLODING text. 'H' holds it and reports with the
    ''' BHELD text. Any other value returns an empty string, and so does an explosion with no lines.
    ''' The 'P' case calls Save directly, so the balance refreshes of Post do not run for it.
    ''' </summary>
    Private Function SaveExplodedM(ByVal Destination As String) As String
        Select Case Destination.ToUpper
            Case "P"
                If _lines Is Nothing OrElse _lines.Count = 0 Then Return String.Empty
                Dim _batch As String = String.Empty
                ' Only a new object is saved; ExplodeM returns one marked new by
                ' CloneMovementHeader, so the batch is filled in that path.
                If IsNew Then _batch = Save().BatchNo
                Return String.Format(SatResourceProxy.ResStr(STR_EXPLODING), _batch)
            Case "H"
                If _lines Is Nothing OrElse _lines.Count = 0 Then Return String.Empty
                Dim _heldBatch As String = Hold()
                Return String.Format(SatResourceProxy.ResStr(STR_BHELD), _heldBatch)
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Counts posted rows with the given reference in the current database; quotes are doubled
    ''' before the value is embedded.
    ''' </summary>
    Private Shared Function MReferenceExist(ByVal mref As String) As Boolean
        Dim _script As XElement = <Script>SELECT count(MVMNT_REF) FROM SMMFMOV<%= velvatixContext.CurrentBECode %>
                              WHERE [MVMNT_REF]='<%= Replace(mref, "'", "''") %>'</Script>
        Dim _sql As String = _script.Value.Trim
        Dim _count As Integer = SQLCommander.GetScalarInteger(_sql, "")
        Return _count > 0
    End Function

    ''' <summary>
    ''' Renames a posted reference in the main and extension tables in one batch, after refusing a
    ''' new reference that already exists. The new value is right-trimmed, but the old one is
    ''' matched exactly. The 0 is returned only if BusinessRuleStop returns without throwing.
    ''' </summary>
    Public Shared Function UpdateMReference(ByVal newRef As String, ByVal oldRef As String) As Integer
        If MReferenceExist(newRef) Then
            ExceptionThower.BusinessRuleStop("Movement Reference {0} already exists", newRef)
            Return 0
        Else
            Dim _script As XElement = <Script>UPDATE SMMFMOV<%= velvatixContext.CurrentBECode %> SET [MVMNT_REF]='<%= Replace(newRef.TrimEnd, "'", "''") %>'
                              WHERE [MVMNT_REF]='<%= Replace(oldRef, "'", "''") %>'
                                      UPDATE SMMFMOV<%= velvatixContext.CurrentBECode %>_EXT SET [MVMNT_REF]='<%= Replace(newRef.TrimEnd, "'", "''") %>'
                              WHERE [MVMNT_REF]='<%= Replace(oldRef, "'", "''") %>'</Script>
            Dim _sql As String = _script.Value.Trim
            Return SQLCommander.RunInsertUpdate(_sql, "", 0)
        End If
    End Function

    ''' <summary>
    ''' Renames a reference in the hold tables, limited to one held batch padded to five characters.
    ''' The extension rows are updated first because they are found through hold rows that still
    ''' carry the old reference.
    ''' </summary>
    Public Shared Function UpdateMReferenceInHoldFile(ByVal newRef As String, ByVal oldRef As String, ByVal HoldNo As String) As Integer
        Dim _holdBatch As String = Replace(If(HoldNo, String.Empty).PadLeft(5, "0"c), "'", "''")
        Dim _script As XElement = <Script>
                              UPDATE SMMFMOH<%= velvatixContext.CurrentBECode %>_EXT SET [MVMNT_REF]='<%= Replace(newRef.TrimEnd, "'", "''") %>'
                              WHERE [MVMNT_REF]='<%= Replace(oldRef, "'", "''") %>' AND MVMNT_LINE IN(SELECT DISTINCT MVMNT_LINE FROM SMMFMOH<%= velvatixContext.CurrentBECode %> WHERE [MVMNT_REF]='<%= Replace(oldRef, "'", "''") %>' AND BATCH_NO='<%= _holdBatch %>')
                              
                              UPDATE SMMFMOH<%= velvatixContext.CurrentBECode %> SET [MVMNT_REF]='<%= Replace(newRef.TrimEnd, "'", "''") %>'
                              WHERE [MVMNT_REF]='<%= Replace(oldRef, "'", "''") %>' AND BATCH_NO='<%= _holdBatch %>'
                              </Script>
        Dim _sql As String = _script.Value.Trim
        Return SQLCommander.RunInsertUpdate(_sql, "", 0)
    End Function

    ''' <summary>
    ''' Returns the highest stored line number for a reference, from the hold or the posted table,
    ''' counting only rows whose MVMNT_LINE compares below '5000'. ProcessMovementLineNumber
    ''' continues from it, and GetRefs_ToBeAppendTo treats any nonzero result as a reference that
    ''' already has lines.
    ''' </summary>
    Public Shared Function GetLastLineOfMvmntRef(ByVal pMvmntRef As String, Optional ByVal isHold As Boolean = False) As Integer
        Dim _sql As String = String.Empty
        Dim _script As XElement
        If isHold Then
            _script = <Script>SELECT MAX([MVMNT_LINE]) FROM SMMFMOH<%= velvatixContext.CurrentBECode %>
                              WHERE [MVMNT_REF]='<%= Replace(pMvmntRef, "'", "''") %>' AND [MVMNT_LINE]&lt;'5000'</Script>
            _sql = _script.Value.Trim
        Else
            _script = <Script>SELECT MAX([MVMNT_LINE]) FROM SMMFMOV<%= velvatixContext.CurrentBECode %>
                              WHERE [MVMNT_REF]='<%= Replace(pMvmntRef, "'", "''") %>' AND [MVMNT_LINE]&lt;'5000'</Script>
            _sql = _script.Value.Trim
        End If
        Dim _lastLine As Integer = SQLCommander.GetScalarInteger(_sql, "")
        Return _lastLine
    End Function

    ''' <summary>
    ''' Returns the greatest ID_ENTERED among rows of the reference entered by someone other than
    ''' the current user. With several other users, MAX gives the code that sorts last, not the
    ''' earliest or the latest entrant.
    ''' </summary>
    Public Shared Function GetMvmntOriginator(ByVal pMvmntRef As String, Optional ByVal isHold As Boolean = False) As String
        Dim _sql As String = String.Empty
        Dim _script As XElement
        If isHold Then
            _script = <Script>SELECT MAX([ID_ENTERED]) FROM SMMFMOH<%= velvatixContext.CurrentBECode %>
                              WHERE [MVMNT_REF]='<%= Replace(pMvmntRef, "'", "''") %>' AND NOT [ID_ENTERED]='<%= velvatixContext.CurrentUserCode %>'</Script>
            _sql = _script.Value.Trim
        Else
            _script = <Script>SELECT MAX([ID_ENTERED]) FROM SMMFMOV<%= velvatixContext.CurrentBECode %>
                              WHERE [MVMNT_REF]='<%= Replace(pMvmntRef, "'", "''") %>' AND NOT [ID_ENTERED]='<%= velvatixContext.CurrentUserCode %>'</Script>
            _sql = _script.Value.Trim
        End If
        Dim _originator As String = SQLCommander.GetScalarString(_sql, "")
        Return _originator
    End Function

    ''' <summary>
    ''' Distinct references across the lines, or an empty list when there are no lines.
    ''' </summary>
    Private Function GetMyMvmntRefs() As List(Of String)
        If _lines Is Nothing OrElse _lines.Count = 0 Then
            Return New List(Of String)
        Else
            Dim _refs As IEnumerable(Of String) = _lines.Select(Function(line) line.MvmntRef).Distinct
            Return _refs.ToList
        End If
    End Function

    ''' <summary>
    ''' Trailing spaces are ignored on both sides, so 'A1 ' and 'A1' count as the same reference.
    ''' </summary>
    Public Function GetLineCountByMvmntRef(ByVal pMvmntRef As String) As Integer
        Dim _count As Integer = Enumerable.Count(_lines, Function(line) line.MvmntRef.TrimEnd = pMvmntRef.TrimEnd)
        Return _count
    End Function

    ''' <summary>
    ''' Lists those of this movement's references that already have posted lines, so new lines for
    ''' them will be numbered after the existing ones. It runs one query per distinct reference.
    ''' </summary>
    Public Function GetRefs_ToBeAppendTo() As List(Of String)
        Dim _refs As New List(Of String)
        Dim _myRefs As List(Of String) = GetMyMvmntRefs()
        For Each _ref As String In _myRefs
            If GetLastLineOfMvmntRef(_ref, False) <> 0 Then _refs.Add(_ref)
        Next
        Return _refs
    End Function

    ''' <summary>
    ''' Returns the next number from the movement type's sequence. The result is empty when the type
    ''' is empty, is 'SYSTM', has no sequence code, or names a code missing from SNInfoList.
    ''' DoUpdate is passed to TakeNumber, and M_PropertyChanged relies on the default True.
    ''' </summary>
    Public Function TakeTreference(Optional ByVal DoUpdate As Boolean = True) As String
        Dim _seqCode As String = String.Empty
        If String.IsNullOrEmpty(_mvmntType) Then Return String.Empty
        If Not _mvmntType.Equals("SYSTM") Then
            Dim _md As MDInfo = MvmntTypeInfo()
            _seqCode = _md.SequenceCode
        End If
        If String.IsNullOrEmpty(_seqCode) Then Return String.Empty
        Dim _sn As LA.SNInfo = Nothing
        If LA.SNInfoList.ContainsCode(_seqCode, _sn) Then
            Return _sn.TakeNumber(DoUpdate)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' With no lines it returns True and leaves msg untouched. Otherwise msg is reset to the
    ''' heading and both checks append to it. Because of AndAlso, the on-order check runs only when
    ''' the physical check passed, so physical problems hide on-order ones.
    ''' </summary>
    Public Function IsQuantityValid(ByRef msg As String) As Boolean
        If _lines.Count = 0 Then
            Return True
        Else
            msg = SatResourceProxy.ResStr(".:|Please check movement quantity of line(s) listed below|:.")
            Return IsPhysicalQuantityValid(msg) AndAlso IsOnOrderQuantityValid(msg)
        End If
    End Function

    ''' <summary>
    ''' For each distinct item, unit and location, adds the free quantity to the summed line
    ''' quantity and fails when RoundBV of the result is below zero. For example, free 5 with lines
    ''' summing to -7 gives -2, and the message says only 5 remain. The check is skipped for GRN and
    ''' picking movements, for types whose Rit is 'R', and for types without PhBalance.
    ''' </summary>
    Private Function IsPhysicalQuantityValid(ByRef msg As String) As Boolean
        If _isGRN OrElse _isPicking Then Return True
        If MvmntTypeInfo().Rit = "R" Then Return True
        If Not MvmntTypeInfo().PhBalance Then Return True
        Dim _valid As Boolean = True
        If msg Is Nothing Then msg = String.Empty
        ' UnitStock is part of the key only so the message can show the stock unit; the sum below
        ' filters by item and location alone.
        Dim _items = _lines.Select(Function(line) New With {Key line.ItemCode, Key line.ItemInfo.UnitStock, Key line.Location}).Distinct
        For Each _item In _items
            Dim _dynInfo As PB.IBDynamicInfo = PB.IBDynamicInfo.GetIBDynamicInfo(_item.ItemCode, _item.Location, True)
            Dim _free As Decimal = _dynInfo.Free
            Dim _movQty As Decimal = _lines.Where(Function(line) line.ItemCode = _item.ItemCode AndAlso line.Location = _item.Location).Sum(Function(line) line.SQuantity)
            If AmountExtension.RoundBV(_free + _movQty) < 0 Then
                msg &= Environment.NewLine
                msg &= String.Format(SatResourceProxy.ResStr("Insufficent quantity. At {1}, Item {0} remains only {2} {3}"), _item.ItemCode, _item.Location, _free, _item.UnitStock)
                _valid = False
            End If
        Next
        ' The closing warning is added once, after all failing items are listed.
        If Not _valid Then msg = msg & Environment.NewLine & SatResourceProxy.ResStr("Posting this movement may cause negative balance")
        Return _valid
    End Function

    ''' <summary>
    ''' Fails when the summed line quantity for an item and location exceeds its on-order balance;
    ''' for example, 10 on order against lines totalling 12 fails. It is skipped for GRN and picking
    ''' movements, for types whose Rit is 'I', and for types without OrderBalance. Unlike the
    ''' physical check, it adds no closing warning.
    ''' </summary>
    Private Function IsOnOrderQuantityValid(ByRef msg As String) As Boolean
        If _isGRN OrElse _isPicking Then Return True
        If MvmntTypeInfo().Rit = "I" Then Return True
        If Not MvmntTypeInfo().OrderBalance Then Return True
        Dim _valid As Boolean = True
        If msg Is Nothing Then msg = String.Empty
        Dim _items = _lines.Select(Function(line) New With {Key line.ItemCode, Key line.ItemInfo.UnitStock, Key line.Location}).Distinct
        For Each _item In _items
            Dim _dynInfo As PB.IBDynamicInfo = PB.IBDynamicInfo.GetIBDynamicInfo(_item.ItemCode, _item.Location, True)
            Dim _onOrder As Decimal = _dynInfo.OnOrder
            Dim _movQty As Decimal = _lines.Where(Function(line) line.ItemCode = _item.ItemCode AndAlso line.Location = _item.Location).Sum(Function(line) line.SQuantity)
            If _onOrder < _movQty Then
                msg = msg & Environment.NewLine
                msg = msg & String.Format(SatResourceProxy.ResStr("EXCEEDS_ON_ORDER_BALANCE"), _onOrder)
                _valid = False
            End If
        Next
        Return _valid
    End Function

    ''' <summary>
    ''' Creates a reversing batch. Every row of the old batch is copied with REC_TYPE 'R', a new
    ''' SYSTM reference and batch number, quantity and values multiplied by -1, and RI_IND swapped
    ''' between 'R' and 'I'. Statuses of both batches are then updated, and the control table's
    ''' HIGH_BATCH is moved to the new batch. The new batch number is returned.
    ''' </summary>
    Public Shared Function ReverseBatchNumber(ByVal BatchNo As String, ByVal prd As SmartPeriod) As String
        ' The incoming number is converted through ToInteger and formatted to five digits, so '7'
        ' becomes '00007'.
        Dim _oldBatch As String = String.Format("{0:00000}", BatchNo.ToInteger)
        Dim _reverseRef As String
        Dim _rvsIssuing As String = BDInfo.GetBDInfo.RvsIssuing
        Dim _newBatch As String
        Dim _lastRef As String
        Dim _sql As String
        Dim _script As XElement = <Script>
SELECT MAX(MVMNT_REF) FROM SMMFMOV<%= velvatixContext.CurrentBECode %> WHERE REC_TYPE='R'
                         </Script>
        _sql = _script.Value.Trim
        _lastRef = SQLCommander.GetScalarString(_sql, "").Trim
        ' Keeps the first run of digits. With 'SYSTM00012' this is '00012', and the next line
        ' makes the new reference 'SYSTM00013'.
        _lastRef = System.Text.RegularExpressions.Regex.Match(_lastRef, "[0-9]+").Value
        _reverseRef = String.Format("SYSTM{0:00000}", CInt(Nz(_lastRef, 0)) + 1)

        _script = <Script>SELECT MAX(BATCH_NO) FROM SMMFMOV<%= velvatixContext.CurrentBECode %></Script>
        _sql = _script.Value.Trim
        ' The new batch is the highest posted batch plus one, formatted to five digits, so '00120'
        ' becomes '00121'.
        _newBatch = String.Format("{0:00000}", SQLCommander.GetScalarString(_sql, "").Trim.ToInteger + 1)

        ' With a period greater than zero, the reversal is dated today and placed in that period.
        ' Otherwise each row keeps its original date and period.
        If prd IsNot Nothing AndAlso prd.Period > 0 Then
            ' Insert first, then status updates. Rows without an allocation reference in both
            ' batches get one status, and allocated rows in the new batch get another.
            _script = <Script>
INSERT INTO SMMFMOV<%= velvatixContext.CurrentBECode %>
(REC_TYPE, MVMNT_REF, MVMNT_LINE, MM_KEY_ID, LOCATION, ITEM_CODE, MVMNT_DATE, [SEQUENCE], STATUS, RI_IND,
 BATCH_NO, BATCH_LINE, RECPT_REF, 
 QUANTITY , STD_VALUE , LAT_VALUE , AVE_VALUE , PERIOD, UNITS, MVMNT_TYPE, UPDTE_PHYS, UPDTE_ORDR, ALLOC_REF, 
 AUDIT_DATE, SERIAL_IDX, LINKED_TEXT, ID_ENTERED, ID_ALLOC, ACCNT_CODE, ASSET_CODE, ASSET_SUB, ANAL_M0, ANAL_M1, ANAL_M2, 
 ANAL_M3, ANAL_M4, ANAL_M5, ANAL_M6, ANAL_M7, ANAL_M8, ANAL_M9, ORIG_LINE_NO, PO_VALUE)
SELECT 'R', '<%= _reverseRef %>',  MVMNT_LINE, MM_KEY_ID, 
               LOCATION, ITEM_CODE, 
'<%= Today.ToSunDate %>', [SEQUENCE], 
               STATUS, 
(CASE RI_IND WHEN 'R' THEN 'I' ELSE 'R' END) as RI_IND, 
'<%= _newBatch %>', 
               BATCH_LINE, RECPT_REF, 
               QUANTITY*-1, STD_VALUE*-1, 
               LAT_VALUE*-1, AVE_VALUE*-1, 
'<%= prd.toSunPeriod() %>', 
               UNITS, MVMNT_TYPE, 
               UPDTE_PHYS, UPDTE_ORDR, 
               ALLOC_REF, AUDIT_DATE, 
               SERIAL_IDX, LINKED_TEXT, 
               'ME', ID_ALLOC, 
               ACCNT_CODE, ASSET_CODE, 
               ASSET_SUB, ANAL_M0, ANAL_M1, 
               ANAL_M2, ANAL_M3, ANAL_M4, 
               ANAL_M5, ANAL_M6, ANAL_M7, 
               ANAL_M8, ANAL_M9, 
               ORIG_LINE_NO, PO_VALUE
  FROM         SMMFMOV<%= velvatixContext.CurrentBECode %>
  WHERE     BATCH_NO = '<%= _oldBatch %>'

UPDATE SMMFMOV<%= velvatixContext.CurrentBECode %> SET STATUS='<%= "80" %>' 
WHERE (BATCH_NO='<%= _oldBatch %>' OR BATCH_NO='<%= _newBatch %>') AND ALLOC_REF=''

UPDATE SMMFMOV<%= velvatixContext.CurrentBECode %> SET STATUS='<%= "85" %>' 
WHERE BATCH_NO='<%= _newBatch %>' AND NOT ALLOC_REF=''
                     </Script>
            _sql = _script.Value.Trim
        Else
            ' Same statements as the dated branch, except that MVMNT_DATE and PERIOD are copied
            ' from the original rows.
            _script = <Script>
INSERT INTO SMMFMOV<%= velvatixContext.CurrentBECode %>
(REC_TYPE, MVMNT_REF, MVMNT_LINE, MM_KEY_ID, LOCATION, ITEM_CODE, MVMNT_DATE, [SEQUENCE], STATUS, RI_IND,
 BATCH_NO, BATCH_LINE, RECPT_REF, 
 QUANTITY , STD_VALUE , LAT_VALUE , AVE_VALUE , PERIOD, UNITS, MVMNT_TYPE, UPDTE_PHYS, UPDTE_ORDR, ALLOC_REF, 
 AUDIT_DATE, SERIAL_IDX, LINKED_TEXT, ID_ENTERED, ID_ALLOC, ACCNT_CODE, ASSET_CODE, ASSET_SUB, ANAL_M0, ANAL_M1, ANAL_M2, 
 ANAL_M3, ANAL_M4, ANAL_M5, ANAL_M6, ANAL_M7, ANAL_M8, ANAL_M9, ORIG_LINE_NO, PO_VALUE)
SELECT 'R', '<%= _reverseRef %>',  MVMNT_LINE, MM_KEY_ID, 
               LOCATION, ITEM_CODE, 
               MVMNT_DATE, [SEQUENCE], 
               STATUS, 
(CASE RI_IND WHEN 'R' THEN 'I' ELSE 'R' END) as RI_IND, 
'<%= _newBatch %>', 
               BATCH_LINE, RECPT_REF, 
               QUANTITY*-1, STD_VALUE*-1, 
               LAT_VALUE*-1, AVE_VALUE*-1, PERIOD, 
               UNITS, MVMNT_TYPE, 
               UPDTE_PHYS, UPDTE_ORDR, 
               ALLOC_REF, AUDIT_DATE, 
               SERIAL_IDX, LINKED_TEXT, 
               'ME', ID_ALLOC, 
               ACCNT_CODE, ASSET_CODE, 
               ASSET_SUB, ANAL_M0, ANAL_M1, 
               ANAL_M2, ANAL_M3, ANAL_M4, 
               ANAL_M5, ANAL_M6, ANAL_M7, 
               ANAL_M8, ANAL_M9, 
               ORIG_LINE_NO, PO_VALUE
  FROM         SMMFMOV<%= velvatixContext.CurrentBECode %>
  WHERE     BATCH_NO = '<%= _oldBatch %>'

UPDATE SMMFMOV<%= velvatixContext.CurrentBECode %> SET STATUS='<%= "80" %>' 
WHERE (BATCH_NO='<%= _oldBatch %>' OR BATCH_NO='<%= _newBatch %>') AND ALLOC_REF=''

UPDATE SMMFMOV<%= velvatixContext.CurrentBECode %> SET STATUS='<%= "85" %>' 
WHERE BATCH_NO='<%= _newBatch %>' AND NOT ALLOC_REF=''
                     </Script>
            _sql = _script.Value.Trim
        End If
        ' The insert and both status updates run together as one SQL batch.
        SQLCommander.RunInsertUpdate(_sql, "", 0)

        ' HIGH_BATCH is updated when this database already has a control row, and a row is
        ' inserted otherwise. Either way, GetBatchNumber will number after the reversal batch.
        _script = <script>
IF EXISTS (SELECT [D_BASE] FROM [SMMFMSC] WHERE [D_BASE]='<%= velvatixContext.CurrentBECode %>')
   BEGIN
    UPDATE [SMMFMSC] SET [HIGH_BATCH]='<%= _newBatch %>' WHERE ([D_BASE]='<%= velvatixContext.CurrentBECode %>')
   END
ELSE
   BEGIN
    INSERT INTO [SMMFMSC] ([D_BASE],[VERSION],[HIGH_BATCH],[HIGH_USAGE],[LANGUAGE_CODE]) VALUES ('<%= velvatixContext.CurrentBECode %>', 420, '<%= _newBatch %>', 00000,'')
END  </script>
        _sql = _script.Value.Trim
        SQLCommander.RunInsertUpdate(_sql, "", 0)
        Return _newBatch
    End Function

    ''' <summary>
    ''' True when the batch has no rows with REC_TYPE 'R', so a batch created by ReverseBatchNumber
    ''' is reported as not reversible. The number is matched as given, without padding.
    ''' </summary>
    Public Shared Function CheckReversable(ByVal bn As String) As Boolean
        Dim _script As XElement = <Script>
                              SELECT count(REC_TYPE) FROM SMMFMOV<%= velvatixContext.CurrentBECode %> WHERE BATCH_NO='<%= Replace(bn, "'", "''") %>' AND REC_TYPE='R'
                          </Script>
        Dim _sql As String = _script.Value.Trim
        Return SQLCommander.GetScalarInteger(_sql, "") = 0
    End Function

End Class

End Namespace
