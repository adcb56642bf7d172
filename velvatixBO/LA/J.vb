' Models one ledger journal as a CSLA editable root object: header fields, a JLines child
' collection, validation rules, and the hold, post, rough-post, reversal, import and export
' operations. Reads go through GetJ. It runs DataPortal_Fetch against header and line tables named
' from the ledger letter and _DTB, then derives the header reference and attaches ESR data to each
' line. Writes go through Save, which checks validity, fills sequence numbers, calls JCA.ProcessJE
' and ApplyEdit, runs DataPortal_Insert or DataPortal_Update, and then rewrites ESR rows, unlocks
' the user and writes the audit trail. Hold, Post and PostRough set _status before calling Save
' (Hold also sets _LDG to "H"), and posting a held journal saves a new clone and only then deletes
' the held rows. Apart from Hold assigning _LDG, nothing here assigns _DTB or _LDG, so callers
' must set both before table names and journal numbers can be built.
Imports velvatix.Helper
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Csla.Validation
Imports velvatix.BO.PS
Imports velvatix.BO.DataAccess
Imports velvatix.BO.FA

Namespace LA
''' <summary>
''' Serializable because the CSLA data portal moves the object across its boundary and because
''' CSLA's Clone, used by CloneJ, copies the object through serialization, including the public _DTB
''' and _LDG fields and the line collection.
''' </summary>
<Serializable()> _
Public Class J
    Inherits BusinessBase(Of J)
#Region " Business Methods "
#Region " Property Definitions "
    ''' <summary>
    ''' Of these constants only STR_A is read, in CheckBalance: the ledger it names is never
    ''' exempted from balance checks, while other ledgers may be exempted through
    ''' BDInfo.AllowsUnbalanceJournal.
    ''' </summary>
    Private Const STR_A As String = "A"
    Private Const STR_P As String = "P"
    Private Const STR_C As String = "C"
    Private Const STR_D As String = "D"
    Public _DTB As String
    ''' <summary>
    ''' Ledger letter. Table names use it after replacing "A" with "L": with _DTB "XYZ", ledger "A"
    ''' gives SALFLDGXYZ and "H" gives SAHFLDGXYZ. The value "H" marks held journals: Hold sets it,
    ''' UpdateAuditTrail logs "Hold" for it, and only held rows can be deleted through the portal.
    ''' </summary>
    Public _LDG As String
    ''' <summary>
    ''' Stays 0 until fetched or until DataPortal_Insert assigns the next free number; it is also
    ''' the CSLA identity returned by GetIdValue.
    ''' </summary>
    Private _jrnalNo As Integer = 0
    ''' <summary>
    ''' DataObjectField(True, False) tells data-binding designers this is the primary key and not an
    ''' identity column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JrnalNo() As Integer
        Get
            ' The only getter that names its property explicitly; the others let CSLA work out the
            ' name. Passing True makes a denied read throw rather than return False.
            CanReadProperty("JrnalNo", True)
            Return Me._jrnalNo
        End Get
    End Property
    Private _jrnalType As String
    Public Property JrnalType() As String
        Get
            CanReadProperty(True)
            Return Me._jrnalType
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            ' A null value is stored as an empty string, so later Equals calls on the field have a
            ' non-null receiver.
            If Value Is Nothing Then Value = String.Empty
            ' The comparison uses the untrimmed value but the stored one is trimmed, so assigning
            ' "GEN " when "GEN" is stored still counts as a change and raises PropertyHasChanged.
            If Not _jrnalType.Equals(Value) Then
                Me._jrnalType = Value.Trim
                ' PropertyHasChanged marks the object dirty and reruns the JrnalType rules
                ' (StringRequired, then JTypeValidator) for the new code.
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks the current type code up in JDInfoList on every call rather than caching it;
    ''' TakeTreference and Take_TCode_Sequence depend on it to find sequence codes.
    ''' </summary>
    Public Function JrnalTypeInfo() As JDInfo
        Return JDInfoList.GetJDInfo(_jrnalType)
    End Function

    ''' <summary>
    ''' FetchObject does not load the header period or transaction date, so on a fetched journal
    ''' this SmartPeriod holds only what a caller has set; per-line periods are gathered by Periods.
    ''' </summary>
    Private _period As SmartPeriod
    ''' <summary>
    ''' Exposed as text so that UI binding can work with strings; the value is read and written
    ''' through the SmartPeriod's Text.
    ''' </summary>
    Public Property Period() As String
        Get
            CanReadProperty(True)
            Return Me._period.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Not _period.Equals(Value) Then
                Me._period.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _transDate As SmartDate
    Public Property TransDate() As String
        Get
            CanReadProperty(True)
            Return Me._transDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Not _transDate.Equals(Value) Then
                Me._transDate.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Header journal source. ReplaceJournalSource writes the user code into each line's source,
    ''' not into this field, and PostReversalJ sets it on the reversing clone.
    ''' </summary>
    Private _jrnalSrce As String
    Public Property JrnalSrce() As String
        Get
            CanReadProperty(True)
            Return Me._jrnalSrce
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _jrnalSrce.Equals(Value) Then
                Me._jrnalSrce = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' GetJ overwrites this after fetching, using the lines' references, so the TREFERENCE value
    ''' read from the header row does not survive a normal fetch.
    ''' </summary>
    Private _treference As String
    Public Property Treference() As String
        Get
            CanReadProperty(True)
            Return Me._treference
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _treference.Equals(Value) Then
                Me._treference = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _descriptn As String
    Public Property Descriptn() As String
        Get
            CanReadProperty(True)
            Return Me._descriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                Me._descriptn = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _accntCode As String
    Public Property AccntCode() As String
        Get
            CanReadProperty(True)
            Return Me._accntCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode.Equals(Value) Then
                Me._accntCode = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _allocation As String
    Public Property Allocation() As String
        Get
            CanReadProperty(True)
            Return Me._allocation
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _allocation.Equals(Value) Then
                Me._allocation = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' AnalT0 to AnalT9 are the ten header analysis fields; the balance checks read the matching
    ''' fields on each line, not these header values.
    ''' </summary>
    Private _analT0 As String
    Public Property AnalT0() As String
        Get
            CanReadProperty(True)
            Return Me._analT0
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT0.Equals(Value) Then
                Me._analT0 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT1 As String
    Public Property AnalT1() As String
        Get
            CanReadProperty(True)
            Return Me._analT1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT1.Equals(Value) Then
                Me._analT1 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT2 As String
    Public Property AnalT2() As String
        Get
            CanReadProperty(True)
            Return Me._analT2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT2.Equals(Value) Then
                Me._analT2 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT3 As String
    Public Property AnalT3() As String
        Get
            CanReadProperty(True)
            Return Me._analT3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT3.Equals(Value) Then
                Me._analT3 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT4 As String
    Public Property AnalT4() As String
        Get
            CanReadProperty(True)
            Return Me._analT4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT4.Equals(Value) Then
                Me._analT4 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT5 As String
    Public Property AnalT5() As String
        Get
            CanReadProperty(True)
            Return Me._analT5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT5.Equals(Value) Then
                Me._analT5 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT6 As String
    Public Property AnalT6() As String
        Get
            CanReadProperty(True)
            Return Me._analT6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT6.Equals(Value) Then
                Me._analT6 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT7 As String
    Public Property AnalT7() As String
        Get
            CanReadProperty(True)
            Return Me._analT7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT7.Equals(Value) Then
                Me._analT7 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT8 As String
    Public Property AnalT8() As String
        Get
            CanReadProperty(True)
            Return Me._analT8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT8.Equals(Value) Then
                Me._analT8 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _analT9 As String
    Public Property AnalT9() As String
        Get
            CanReadProperty(True)
            Return Me._analT9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analT9.Equals(Value) Then
                Me._analT9 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' ExtDate0 to ExtDate4 are Friend so other classes in the assembly can set the SmartDate
    ''' directly; unlike the properties above, their setters do not call CanWriteProperty, so no
    ''' write authorization is checked for them.
    ''' </summary>
    Friend _extDate0 As SmartDate
    Public Property ExtDate0() As String
        Get
            Return Me._extDate0.Text
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate0.Equals(Value) Then
                Me._extDate0.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Friend _extDate1 As SmartDate
    Public Property ExtDate1() As String
        Get
            Return Me._extDate1.Text
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate1.Equals(Value) Then
                Me._extDate1.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Friend _extDate2 As SmartDate
    Public Property ExtDate2() As String
        Get
            Return Me._extDate2.Text
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate2.Equals(Value) Then
                Me._extDate2.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Friend _extDate3 As SmartDate
    Public Property ExtDate3() As String
        Get
            Return Me._extDate3.Text
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate3.Equals(Value) Then
                Me._extDate3.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Friend _extDate4 As SmartDate
    Public Property ExtDate4() As String
        Get
            Return Me._extDate4.Text
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate4.Equals(Value) Then
                Me._extDate4.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The ExtDesc and DocNumPref setters also skip CanReadProperty and CanWriteProperty, and
    ''' FetchObject does not load them from the header row.
    ''' </summary>
    Private _extDesc0 As String
    Public Property ExtDesc0() As String
        Get
            Return Me._extDesc0
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc0.Equals(Value) Then
                Me._extDesc0 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _extDesc1 As String
    Public Property ExtDesc1() As String
        Get
            Return Me._extDesc1
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc1.Equals(Value) Then
                Me._extDesc1 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _extDesc2 As String
    Public Property ExtDesc2() As String
        Get
            Return Me._extDesc2
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc2.Equals(Value) Then
                Me._extDesc2 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _extDesc3 As String
    Public Property ExtDesc3() As String
        Get
            Return Me._extDesc3
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc3.Equals(Value) Then
                Me._extDesc3 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _extDesc4 As String
    Public Property ExtDesc4() As String
        Get
            Return Me._extDesc4
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc4.Equals(Value) Then
                Me._extDesc4 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Private _docNumPref1 As String
    Public Property DocNumPref1() As String
        Get
            Return Me._docNumPref1
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref1.Equals(Value) Then
                Me._docNumPref1 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _docNumPref2 As String
    Public Property DocNumPref2() As String
        Get
            Return Me._docNumPref2
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref2.Equals(Value) Then
                Me._docNumPref2 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _docNumPref3 As String
    Public Property DocNumPref3() As String
        Get
            Return Me._docNumPref3
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref3.Equals(Value) Then
                Me._docNumPref3 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Private _docNumPref4 As String
    Public Property DocNumPref4() As String
        Get
            Return Me._docNumPref4
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref4.Equals(Value) Then
                Me._docNumPref4 = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike the string setters, a null document number is replaced with "0" rather than an empty
    ''' string, so clearing the field sets the SmartInt32 text to zero.
    ''' </summary>
    Friend _docNumber1 As SmartInt32
    Public Property DocNumber1() As String
        Get
            Return Me._docNumber1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = CStr(0)
            If Not _docNumber1.Equals(Value) Then
                Me._docNumber1.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Friend _docNumber2 As SmartInt32
    Public Property DocNumber2() As String
        Get
            Return Me._docNumber2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = CStr(0)
            If Not _docNumber2.Equals(Value) Then
                Me._docNumber2.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Friend _docNumber3 As SmartInt32
    Public Property DocNumber3() As String
        Get
            Return Me._docNumber3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = CStr(0)
            If Not _docNumber3.Equals(Value) Then
                Me._docNumber3.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    Friend _docNumber4 As SmartInt32
    Public Property DocNumber4() As String
        Get
            Return Me._docNumber4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = CStr(0)
            If Not _docNumber4.Equals(Value) Then
                Me._docNumber4.Text = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Object that DataPortal_Insert locks on while it reads the next journal number and writes the
    ''' counter back.
    ''' </summary>
    Private _locObj As Object
    ''' <summary>
    ''' Loaded from HOLD_OP_ID by FetchObject.
    ''' </summary>
    Private _holdOpId As String
    Public Property HoldOpId() As String
        Get
            CanReadProperty(True)
            Return Me._holdOpId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty(True)
            If Value Is Nothing Then Value = String.Empty
            If Not _holdOpId.Equals(Value) Then
                Me._holdOpId = Value
                PropertyHasChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Lifecycle state that drives Save (cache invalidation), FillSequenceNumber, Hold's
    ''' eligibility check, the branch taken in Post and PostRough, ClearHoldJournal and the audit
    ''' action. DataPortal_Fetch sets Hold or Rough from the ledger fetched.
    ''' </summary>
    Friend _status As JStatus
    ''' <summary>
    ''' When True, Take_TCode_Sequence asks for a number with TakeNumber(False) whatever DoUpdate
    ''' says; nothing in this class sets it.
    ''' </summary>
    Friend _sequenceNumberTaken As Boolean
    ''' <summary>
    ''' When True, Post and PostRough call CreateNextPeriodReverse on the journal being saved; as a
    ''' field it is carried into the clone that CloneJ makes.
    ''' </summary>
    Public _ReverseInNextPeriodConfirmed As Boolean
    ''' <summary>
    ''' Set to FromHeld or FromRough by DataPortal_Fetch and to Imported by Import; read through
    ''' MyOrigin.
    ''' </summary>
    Private _origin As JOrigin
    ''' <summary>
    ''' Child collection, filled by FetchChildren; saved through UpdateChildren, which passes this
    ''' journal as parent.
    ''' </summary>
    Private _lines As JLines
    Public ReadOnly Property Lines() As JLines
        Get
            Return Me._lines
        End Get
    End Property

    ''' <summary>
    ''' Combines header and line validity so that a single broken line blocks Save and
    ''' CheckBeforeHolding.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso _lines.IsValid
        End Get
    End Property
    ''' <summary>
    ''' Edits made only inside lines also count, which matters because Post and PostRough return
    ''' early on a journal that is not dirty.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return MyBase.IsDirty OrElse _lines.IsDirty
        End Get
    End Property
    ''' <summary>
    ''' CSLA uses this value for equality of business objects, so two unsaved journals, both
    ''' numbered 0, compare as equal.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _jrnalNo
    End Function
#End Region 'Property Definitions
#End Region 'Business Methods
#Region " Validation Code "
    ''' <summary>
    ''' The code "SYSTM" is accepted without consulting JDInfoList; every other code must be found
    ''' by JDInfoList.ContainsCode, which receives the same rule arguments.
    ''' </summary>
    Public Shared Function JTypeValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        If DirectCast(Target, J)._jrnalType = "SYSTM" Then
            Return True
        End If
        Return JDInfoList.ContainsCode(Target, e)
    End Function
    ''' <summary>
    ''' The priorities matter: CSLA runs priority 0 first and, by default, skips higher priorities
    ''' once a lower one is broken, so an empty type reports only "required" and is never looked up
    ''' in JDInfoList.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "JrnalType", 0)
        ValidationRules.AddRule(AddressOf JTypeValidator, "JrnalType", 1)
    End Sub
    ''' <summary>
    ''' The shared rules are registered before the base class gets its turn.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub
#End Region 'Validation Code
#Region " Factory Methods "
#Region " Criteria "
    ''' <summary>
    ''' Carries fetch, create and delete parameters through the data portal, so it must stay
    ''' serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        ''' <summary>
        ''' Defaults to the held ledger, so a Criteria built without a ledger, as
        ''' DataPortal_DeleteSelf does, targets the held tables.
        ''' </summary>
        Public _LDG As String = "H"
        Public JrnalNo As Integer = 0
        Public _jrnalType As String = String.Empty
        ''' <summary>
        ''' Used by NewJ(TransType); only the type matters for DataPortal_Create.
        ''' </summary>
        Public Sub New(ByVal JrnalType As String)
            _jrnalType = JrnalType
        End Sub
        Public Sub New(ByVal jrnalNo As Integer)
            Me.JrnalNo = jrnalNo
        End Sub
        ''' <summary>
        ''' Used by GetJ; the Char ledger is stored as a one-character string, which ExecuteFetch
        ''' and ExecuteDelete use as the table letter.
        ''' </summary>
        Public Sub New(ByVal jrnalNo As Integer, ByVal Ledger As Char)
            Me.JrnalNo = jrnalNo
            _LDG = Ledger
        End Sub
        Public Sub New()
        End Sub
    End Class
#End Region 'Criteria
    ''' <summary>
    ''' DataPortal.Create runs DataPortal_Create locally with an empty type, so the new journal
    ''' starts with its StringRequired rule broken.
    ''' </summary>
    Public Shared Function NewJ() As J
        Return DataPortal.Create(Of J)(New Criteria())
    End Function
    Public Shared Function NewJ(ByVal TransType As String) As J
        Return DataPortal.Create(Of J)(New Criteria(TransType))
    End Function

    ''' <summary>
    ''' The text goes through StrUtilities.Nz with "0" as fallback and then CInt, so text that is
    ''' not numeric makes CInt throw.
    ''' </summary>
    Public Shared Function GetHoldJ(ByVal jrnalNo As String) As J
        Return GetHoldJ(CInt(StrUtilities.Nz(jrnalNo, CStr(0))))
    End Function
    ''' <summary>
    ''' Always fetches from the held ledger "H", which DataPortal_Fetch turns into status Hold and
    ''' origin FromHeld.
    ''' </summary>
    Public Shared Function GetHoldJ(ByVal jrnalNo As Integer) As J
        Return GetJ(jrnalNo, "H"c)
    End Function
    ''' <summary>
    ''' Fetches the journal, then sets the header reference from its lines: if every line carries
    ''' the same Treference, the header takes it; otherwise it becomes empty. Lines "INV1","INV1"
    ''' give "INV1"; "INV1","INV2" give "". Distinct uses ordinary case-sensitive string equality,
    ''' so "inv1" and "INV1" count as two references. The field is assigned directly, so the journal
    ''' is not marked dirty.
    ''' </summary>
    Public Shared Function GetJ(ByVal jrnalNo As Integer, ByVal Ledger As Char) As J
        Dim theTrx As J = DataPortal.Fetch(Of J)(New Criteria(jrnalNo, Ledger))
        If theTrx IsNot Nothing AndAlso theTrx.Lines IsNot Nothing Then
            Dim j As List(Of String) = (From line As JLine In theTrx.Lines Select (line.Treference)).Distinct.ToList
            If j.Count = 1 Then
                theTrx._treference = j(0)
            Else
                theTrx._treference = String.Empty
            End If

            For Each line As JLine In theTrx.Lines
                ' Attaches ESR data to each line, looked up by account, line reference, journal
                ' number, line number and the ledger that was fetched.
                line.AssignESR(ESR.GetESR(line.AccntCode, line.Treference, theTrx._jrnalNo, line._jrnalLine, Ledger))
            Next
        End If
        Return theTrx
    End Function
    ''' <summary>
    ''' Returns at once if the user holds the permission formed from this type's full name plus
    ''' ".AmendJournalOfOtherUser". Otherwise it stops if any JInfo with this number has a non-empty
    ''' Description that differs from the current user code; an empty Description never blocks.
    ''' </summary>
    Private Shared Sub CheckIfICanDeleteJournalOfOtherUser(ByVal HoldNo As Integer)

        If velvatix.UsrMan.Permission.isPermited(String.Format("{0}.{1}", GetType(J).ToString, "AmendJournalOfOtherUser")) Then
            Return

        End If
        Dim ilist As List(Of JInfo) = JInfoList.GetJInfoList.Where(Function(info As JInfo) Not String.IsNullOrEmpty(info.Description) AndAlso Not (info.Description.Equals(Context.velvatixContext.CurrentUserCode)) AndAlso info.JrnalNo.Equals(HoldNo)).ToList
        If ilist.Count > 0 Then
            ExceptionThower.BusinessRuleStop("You don't have permission to edit a journal. Created by other user. Check OP - Operator Permission")
        End If

    End Sub
    ''' <summary>
    ''' The permission check runs first, then the header and extension rows are removed through the
    ''' portal with an "H" criteria, then ESR.DeleteHoldESR. If the delete throws, the ESR step is
    ''' not reached.
    ''' </summary>
    Public Shared Sub DeleteHoldJournal(ByVal HoldNo As Integer)
        CheckIfICanDeleteJournalOfOtherUser(HoldNo)
        DataPortal.Delete(New Criteria(HoldNo, "H"c))

        ESR.DeleteHoldESR(HoldNo)
    End Sub
    ''' <summary>
    ''' Saves in a fixed order: validation, cache invalidation for postings, a temporary-table
    ''' check, sequence numbers, JCA.ProcessJE, ApplyEdit, the portal save, and then unlock, ESR and
    ''' audit on the returned object.
    ''' </summary>
    Public Overloads Overrides Function Save() As J
        ' Only line rules appear in the message (see BrokenRulesMsg), although header rules also
        ' make IsValid false.
        If Not IsValid Then Throw New ValidationException(BrokenRulesMsg())
        If _status = JStatus.toPost OrElse _status = JStatus.toPostRough Then
            ' Only postings (toPost, toPostRough) invalidate the JInfoTable cache; holds do not.
            JInfoTable.InvalidateCache()
        End If


        ' Runs before the portal save because DataPortal_Insert and DataPortal_Update both finish
        ' with LedgerPosting commits.
        LedgerPosting.CheckTemporaryTable()

        ' Must come before JCA.ProcessJE and the save so that any sequence number written into the
        ' lines is persisted with them.
        FillSequenceNumber()

        ' Called before ApplyEdit, so anything it changes on the journal is included in the save.
        velvatix.BO.LA.JCA.ProcessJE(Me)
        ' CSLA refuses to save an object that still has an open edit level (for example from data
        ' binding), so pending edits are committed first.
        MyBase.ApplyEdit()
        ' The portal returns the saved object, which need not be Me, so every later step works on
        ' theTrx, whose JrnalNo holds any number just assigned by DataPortal_Insert.
        Dim theTrx As J = MyBase.Save
        ' Reached only after a successful save, so a failed save leaves the user's locks in place.
        JInfoList.UnlockTransForUser(Context.velvatixContext.CurrentUserCode)

        ' Existing ESR data for the journal is cleared before each line writes its own under the
        ' saved journal number and ledger, so lines removed from the journal leave no ESR rows
        ' behind.
        ESR.ClearESRForJournal(theTrx)
        For Each line As JLine In theTrx.Lines
            line.SaveESR(theTrx.JrnalNo, theTrx._LDG)
        Next
        ' Audit runs last and swallows its own errors, so it cannot undo a save that already
        ' succeeded.
        theTrx.UpdateAuditTrail()
        Return theTrx

    End Function
    ''' <summary>
    ''' Does nothing unless AUDInfo enables line auditing. The action is "Hold" for ledger "H",
    ''' "Rough" for status toPostRough, and "Post" otherwise; one ALOG entry is written per line.
    ''' Any exception is logged and swallowed.
    ''' </summary>
    Private Sub UpdateAuditTrail()
        Try
            If Not AUDInfo.GetAUDInfo.AudJline Then
                Return
            End If
            Dim action As String = String.Empty

            If _LDG.Equals("H") Then
                action = "Hold"
            ElseIf _status = JStatus.toPostRough Then
                action = "Rough"
            Else
                action = "Post"
            End If
            For Each _line As JLine In Lines
                ALOG.Log(_line, action, "", Nothing)
            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Makes a deep copy marked as new, so its Save goes through DataPortal_Insert and gets a fresh
    ''' journal number, while the original object is left untouched. Each line is also marked new so
    ''' it is inserted rather than updated, and ApplyEdit closes any edit level copied from the
    ''' original.
    ''' </summary>
    Private Function CloneJ() As J
        Dim JClone As J = Clone()

        JClone.MarkNew()
        For Each jLine As JLine In JClone._lines
            jLine.SetAsNew()
        Next
        JClone.ApplyEdit()
        Return JClone
    End Function
#End Region 'Factory Methods
#Region " Data Access "
#Region " Data Access - Create "
    ''' <summary>
    ''' RunLocal keeps creation on the client. Running the rules right away makes the missing or
    ''' unknown journal type show as a broken rule before the user edits anything.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _jrnalType = criteria._jrnalType
        ValidationRules.CheckRules()
    End Sub
#End Region 'Data Access - Create
#Region " Data Access - Fetch "
    ''' <summary>
    ''' Status and origin follow the ledger asked for: "H" gives Hold and FromHeld, and any other
    ''' letter gives Rough and FromRough. Both are set only after ExecuteFetch returns without
    ''' error.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
            If criteria._LDG = "H" Then
                _status = JStatus.Hold
                _origin = JOrigin.FromHeld
            Else
                _status = JStatus.Rough
                _origin = JOrigin.FromRough
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Runs two queries on one command: the header from the first matching row of the ledger table,
    ''' then every line left-joined to the _EXT table on journal and line number and ordered by
    ''' JRNAL_LINE. Lines without an extension row still come back, with the e.* columns null.
    ''' Wrapping the text in an XElement and reading Value returns the concatenated SQL unchanged.
    ''' </summary>
    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        Dim sql_to_FetchRoot As String = New XElement("Script", _
                                                        " SELECT TOP 1 * FROM SA" & criteria._LDG.Replace("A", "L") & "FLDG" & _DTB & _
                                                        " WHERE JRNAL_NO = " & criteria.JrnalNo).Value

        Dim sql_to_FetchChildren As String = New XElement("Script", _
                                                        vbNewLine & "SELECT l.*,e.*" & _
                                                        " FROM SA" & criteria._LDG.Replace("A", "L") & "FLDG" & _DTB & " l" & _
                                                        " LEFT OUTER JOIN SA" & criteria._LDG.Replace("A", "L") & "FLDG" & _DTB & "_EXT e ON" & _
                                                        " l.JRNAL_NO = e.JRNAL_NO AND l.JRNAL_LINE = e.JRNAL_LINE " & _
                                                        vbNewLine & "WHERE l.JRNAL_NO=" & criteria.JrnalNo & " ORDER BY l.[JRNAL_LINE]" & _
                                                        vbNewLine & "                          ").Value

        Using cmd As SqlCommand = CreateSQLCommand(cn)
            cmd.CommandText = sql_to_FetchRoot.Trim
            Using dr As New SafeDataReader(cmd.ExecuteReader)
                ' The result of Read is not checked, so a header row must exist for FetchObject to
                ' read its columns.
                dr.Read()
                Me.FetchObject(dr)
            End Using
            cmd.CommandText = sql_to_FetchChildren.Trim
            ' SafeDataReader turns null columns from the outer join into default values, so line
            ' loading does not have to test for DBNull.
            Using dr As New SafeDataReader(cmd.ExecuteReader)
                Me.FetchChildren(dr)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Only these six header columns are loaded. Reference and description lose only trailing
    ''' spaces, while the codes are trimmed on both sides.
    ''' </summary>
    Private Overloads Sub FetchObject(ByVal dr As SafeDataReader)
        _jrnalNo = dr.GetInt32("JRNAL_NO")
        _jrnalType = dr.GetString("JRNAL_TYPE").Trim
        _jrnalSrce = dr.GetString("JRNAL_SRCE").Trim
        _treference = dr.GetString("TREFERENCE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _holdOpId = dr.GetString("HOLD_OP_ID").Trim

    End Sub
    ''' <summary>
    ''' JLines.GetJLines consumes every remaining row of the reader and receives this journal as
    ''' parent.
    ''' </summary>
    Private Sub FetchChildren(ByVal dr As SafeDataReader)
        _lines = JLines.GetJLines(dr, Me)
    End Sub
#End Region 'Data Access - Fetch
#Region " Data Access - Insert "
    ''' <summary>
    ''' Uses one connection for the whole insert. The number is read and the counter written back
    ''' inside the lock, and only then are the lines written, so they are saved after JrnalNo has
    ''' its new value. LedgerPosting.CommitInsert runs last with the same connection.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            SyncLock _locObj
                GetJournalNumber(cn)
                UpdateLastJournalNum(cn)
            End SyncLock
            UpdateChildren(cn)
            LedgerPosting.CommitInsert(_DTB, _LDG, cn)
        End Using
    End Sub

    Private Sub GetJournalNumber(ByVal cn As SqlConnection)
        Dim sql_to_ldg_journal_number As String = New XElement("Script", _
                                                        "SELECT [HIGH_JRNAL] " & _
                                                        " FROM [SALFMSC] WHERE ([D_BASE] = @DTB)AND([A_B]= @LDG)").Value

        Dim sql_to_last_journal_number As String = New XElement("Script", _
                                                        "SELECT MAX(JRNAL_NO) FROM SA" & _LDG.Replace("A", "L") & "FLDG" & _DTB).Value

        Using cmd As SqlCommand = CreateSQLCommand(cn)
            cmd.CommandText = sql_to_ldg_journal_number.Trim
            cmd.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
            cmd.Parameters.AddWithValue("@LDG", If(_LDG, String.Empty))
            ' ExecuteScalar returns Nothing when no counter row exists, which DNz then handles
            ' together with a null MAX from an empty table.
            Dim v1 As Object = cmd.ExecuteScalar
            cmd.CommandText = sql_to_last_journal_number.Trim
            ' The @DTB and @LDG parameters stay on the command for the second query, which does
            ' not use them.
            Dim v2 As Object = cmd.ExecuteScalar
            _jrnalNo = Math.Max(CInt(StrUtilities.DNz(v1, CStr(0))), CInt(StrUtilities.DNz(v2, CStr(0)))) + 1
        End Using
    End Sub
    Private Sub UpdateLastJournalNum(ByVal cn As SqlConnection)
        Dim sql_to_update_last_journal_num As String = New XElement("Script", _
                                "" & vbNewLine & _
                                "IF EXISTS (SELECT [D_BASE] FROM [SALFMSC] WHERE ([D_BASE] = @DTB) AND ([A_B] = @LDG))" & vbNewLine & _
                                "	BEGIN" & vbNewLine & _
                                "		UPDATE    SALFMSC" & vbNewLine & _
                                "		SET              HIGH_JRNAL = '" & String.Format("{0:0000000}", JrnalNo) & "'" & vbNewLine & _
                                "		WHERE     ([D_BASE] =  @DTB) AND ([A_B] = @LDG) " & vbNewLine & _
                                "	END" & vbNewLine & _
                                "ELSE" & vbNewLine & _
                                "	BEGIN" & vbNewLine & _
                                "		INSERT INTO [SALFMSC] " & vbNewLine & _
                                "		([D_BASE], [A_B], [HIGH_JRNAL], [HIGH_CLRDN], [VERSION], [LANG_CODE], [FIRST_ROUGH_JNL])" & vbNewLine & _
                                "		VALUES" & vbNewLine & _
                                "		(@DTB,@LDG,  '" & String.Format("{0:0000000}", JrnalNo) & "', '00000', '420', '01', '')" & vbNewLine & _
                                "	END" & vbNewLine).Value
        Using cmd As SqlCommand = CreateSQLCommand(cn)
            cmd.CommandText = sql_to_update_last_journal_num.Trim
            cmd.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
            cmd.Parameters.AddWithValue("@LDG", If(_LDG, String.Empty))
            cmd.ExecuteNonQuery()
        End Using
    End Sub
#End Region 'Data Access - Insert
#Region " Data Access - Update "
    ''' <summary>
    ''' An existing journal keeps its number: only the lines are written, followed by
    ''' LedgerPosting.CommitInsertUpdate. Header fields are not written here.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            UpdateChildren(cn)
            LedgerPosting.CommitInsertUpdate(_DTB, _LDG, cn)
        End Using
    End Sub
    ''' <summary>
    ''' Shared by insert and update; the lines receive the connection and this journal as parent.
    ''' </summary>
    Private Sub UpdateChildren(ByVal cn As SqlConnection)
        _lines.Update(cn, Me)
    End Sub
#End Region 'Data Access - Update
#Region " Data Access - Delete "
    ''' <summary>
    ''' Criteria(_jrnalNo) defaults to ledger "H", so deleting a journal through CSLA affects held
    ''' rows only.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_jrnalNo))
    End Sub
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteDelete(cn, criteria)
        End Using
    End Sub
    ''' <summary>
    ''' Returns without doing anything for any ledger but "H". For held journals it deletes the
    ''' header/line rows and their _EXT rows in one batch, for example SAHFLDGXYZ and SAHFLDGXYZ_EXT
    ''' when _DTB is "XYZ".
    ''' </summary>
    Private Overloads Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        If Not criteria._LDG.Equals("H") Then Return

        Using cmd As SqlCommand = CreateSQLCommand(cn)

            Dim sql_to_delete_journal_hold As String = New XElement("Script", _
                                                            vbNewLine & "DELETE FROM SA" & CChar("H") & "FLDG" & _DTB & _
                                                            " WHERE [JRNAL_NO] = " & criteria.JrnalNo & _
                                                             vbNewLine & "DELETE FROM SA" & CChar("H") & "FLDG" & _DTB & "_EXT WHERE [JRNAL_NO] = " & criteria.JrnalNo).Value
            cmd.CommandText = sql_to_delete_journal_hold.Trim
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Runs the command through the portal and reads the flag from the instance the portal returns,
    ''' not from the one that was passed in.
    ''' </summary>
    Public Shared Function Exists(ByVal jrnalNo As Integer) As Boolean
        Dim cmd As New ExistsCommand(jrnalNo)
        cmd = DataPortal.Execute(Of ExistsCommand)(cmd)
        Return cmd.Exists
    End Function
    <Serializable()> _
    Private Class ExistsCommand
        Inherits Csla.CommandBase

        Public _DTB As String = String.Empty
        Public _LDG As String = String.Empty
        Public JrnalNo As Integer

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        ''' <summary>
        ''' Business entity and ledger are captured from the context when the command is built, so
        ''' DataPortal_Execute uses those values rather than reading the context itself.
        ''' </summary>
        Public Sub New(ByVal jrnalNo As Integer)
            Me.JrnalNo = jrnalNo
            _DTB = Context.velvatixContext.CurrentBECode
            _LDG = Context.velvatixContext.CurrentLDG
        End Sub


        ''' <summary>
        ''' Counts rows for the journal number in the current ledger's table; Exists is True when at
        ''' least one line row exists.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlCommand = CreateSQLCommand(cn)
                    cm.CommandText = New XElement("Script", _
                                                    "SELECT Count(*) FROM SA" & _LDG.Replace("A", "L") & "FLDG" & _DTB & " WHERE [JRNAL_NO] = '" & JrnalNo & "'").Value.Trim
                    Dim Count As Integer = CInt(cm.ExecuteScalar)
                    mExists = (Count > 0)
                End Using
            End Using
        End Sub
    End Class
#End Region 'Data Access - Delete
#End Region 'Data Access


#Region "Virtual Property"
    ''' <summary>
    ''' Returns an empty string for a valid journal. Otherwise it lists each invalid line with its
    ''' number and broken rules. Header rules are not listed, so a journal that is invalid only
    ''' because of its type produces an empty message even though IsValid is False.
    ''' </summary>
    Public Function BrokenRulesMsg() As String
        If Me.IsValid Then
            Return String.Empty
        End If
        Dim ErrMesg As New System.Text.StringBuilder()
        For Each _line As JLine In Lines
            If Not _line.IsValid Then
                ' The format text is localised through SatResourceProxy before the line number is
                ' inserted.
                ErrMesg.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), _line.JrnalLine)
                ErrMesg.AppendLine()
                ErrMesg.AppendFormat("---- {0}", _line.BrokenRulesCollection.ToString)
                ErrMesg.AppendLine()
            End If
        Next

        Return ErrMesg.ToString
    End Function
    Public Function MyOrigin() As JOrigin
        Return Me._origin
    End Function

    ''' <summary>
    ''' Display totals for base and other amounts. They are filled only by RecalculateBalance, stay
    ''' stale until it runs, and are not persisted.
    ''' </summary>
    Private _debit As Decimal
    Private _credit As Decimal

    Private _oDebit As Decimal
    Private _oCredit As Decimal

    Public ReadOnly Property Debit() As String
        Get
            Return _debit.ToFinancialAmountStr
        End Get
    End Property

    Public ReadOnly Property Credit() As String
        Get
            Return _credit.ToFinancialAmountStr
        End Get
    End Property
    ''' <summary>
    ''' Debit minus credit, formatted with a debit/credit marker by ToFinancialAmountWithDC.
    ''' </summary>
    Public ReadOnly Property UnBalance() As String
        Get
            Return (_debit - _credit).ToFinancialAmountWithDC
        End Get
    End Property

    Public ReadOnly Property oDebit() As String
        Get
            Return _oDebit.ToBusinessAmountStr
        End Get
    End Property

    Public ReadOnly Property oCredit() As String
        Get
            Return _oCredit.ToBusinessAmountStr
        End Get
    End Property
    Public ReadOnly Property oUnBalance() As String
        Get
            Return (_oDebit - _oCredit).ToBusinessAmountStr
        End Get
    End Property

    ''' <summary>
    ''' Compares the cached totals, so RecalculateBalance must run first for the answer to match the
    ''' current lines.
    ''' </summary>
    Public Function IsBalanceByAmount() As Boolean
        Return _debit = _credit
    End Function

    ''' <summary>
    ''' Totals lines by their D_C flag using absolute amounts, skipping base lines and accounts of
    ''' type "M". A line with D_C "D" and amount -100 adds 100 to debits. Lines whose flag is
    ''' neither D nor C are ignored. The closing PropertyHasChanged("UnBalance") also marks the
    ''' journal dirty under CSLA, which keeps Post from taking its early return.
    ''' </summary>
    Public Sub RecalculateBalance()
        _debit = 0
        _credit = 0
        _oDebit = 0
        _oCredit = 0
        For Each jl As JLine In _lines
            If jl._isBaseLine Then
                Continue For
            End If
            ' And (not AndAlso) evaluates AccntInfo even when the D_C test fails, so every
            ' non-base line needs account info.
            If jl.D_C.Trim.ToUpper = "D" And jl.AccntInfo.AccntType <> "M" Then
                _debit += Math.Abs(jl.SAmount)
                _oDebit += Math.Abs(jl.SOtherAmt)
            ElseIf jl.D_C.Trim.ToUpper = "C" And jl.AccntInfo.AccntType <> "M" Then
                _credit += Math.Abs(jl.SAmount)
                _oCredit += Math.Abs(jl.SOtherAmt)
            End If
        Next
        MyBase.PropertyHasChanged("UnBalance")
    End Sub
    ''' <summary>
    ''' Distinct line periods, in the order they first appear.
    ''' </summary>
    Public Function Periods() As List(Of String)
        Dim q = (From line As JLine In Me.Lines Select line.Period).Distinct

        Return q.ToList
    End Function
    ''' <summary>
    ''' Builds a new journal from an XML file: every "row" element at any depth and in no namespace
    ''' becomes a line through JLine.GetJLine. The journal is created with an empty type, so it
    ''' starts invalid until a type is set, and XDocument.Load throws if the file is missing or is
    ''' not well-formed.
    ''' </summary>
    Public Overloads Shared Function Import(ByVal ImportFileName As String) As J
        If String.IsNullOrEmpty(ImportFileName) Then
            Throw New Exception(SatResourceProxy.ResStr("IfileNameIsEmpty"))
        End If
        Dim nj As J = J.NewJ
        nj._origin = JOrigin.Imported
        Dim importDoc As XDocument = XDocument.Load(ImportFileName)
        Dim _line As JLine
        For Each LineE As XElement In importDoc.Descendants(XName.Get("row"))
            _line = JLine.GetJLine(LineE)
            nj.Lines.AddNewLine(_line)
        Next
        Return nj
    End Function
    ''' <summary>
    ''' Writes one element per line, made by ToXMLRow, under a LedgerJournal root and returns the
    ''' number of lines. With no lines it writes no file and returns 0.
    ''' </summary>
    Public Function Export(ByVal ExportFileName As String) As Integer
        If Me.Lines Is Nothing OrElse Me.Lines.Count = 0 Then
            Return 0
        End If
        Dim exportDoc As XDocument = New XDocument( _
                     New XDeclaration("1.0", Nothing, Nothing), Nothing, _
                    New XElement("LedgerJournal", _
                                 From line As JLine In Me.Lines _
                                 Select line.ToXMLRow()))
        exportDoc.Save(ExportFileName)
        Return Me.Lines.Count
    End Function
#End Region
    ''' <summary>
    ''' LDInfo.SequenceND names the line field that receives the number; if it is empty, nothing
    ''' happens. One number is taken for the whole journal and copied to every line. Errors are
    ''' logged and swallowed, so a numbering failure does not stop Save.
    ''' </summary>
    Private Sub FillSequenceNumber()
        Try
            Dim tcode_field_seq As String = LDInfo.GetLDInfo.SequenceND
            If String.IsNullOrEmpty(tcode_field_seq) Then
                Return
            End If
            ' Numbers are taken only for new journals that are not being held. Holding (toHold)
            ' skips; posting a new journal takes one; saving a fetched rough journal (not new)
            ' skips. A posted held journal gets one because Post saves a clone marked as new.
            If Not (Me.IsNew AndAlso _status <> JStatus.toHold) Then
                Return
            End If
            Dim SNcode As String = Take_TCode_Sequence()
            If Not String.IsNullOrEmpty(SNcode) Then
                For Each jline In _lines
                    jline.Fill_SequenceNumber(tcode_field_seq, SNcode)
                Next
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finds a sequence for the transaction reference: empty type gives "", "SYSTM" finds no code
    ''' and gives "", and other types use JDInfo.TrefSequence with SequenceCode as fallback. The
    ''' number comes from the SNInfo entry matching that code and the ledger, with DoUpdate passed
    ''' through to TakeNumber; an unknown code gives "".
    ''' </summary>
    Public Function TakeTreference(Optional ByVal DoUpdate As Boolean = True) As String
        Dim SNCode As String = String.Empty
        If String.IsNullOrEmpty(_jrnalType) Then
            Return String.Empty
        End If
        If Not _jrnalType.Equals("SYSTM") Then
            Dim jdInfo As JDInfo = JrnalTypeInfo()
            SNCode = jdInfo.TrefSequence
            If String.IsNullOrEmpty(SNCode) Then
                SNCode = JrnalTypeInfo.SequenceCode
            End If
        End If
        If String.IsNullOrEmpty(SNCode) Then
            Return String.Empty
        End If

        Dim SNInfo As SNInfo = Nothing
        If SNInfoList.ContainsCode(SNCode, _LDG, SNInfo) Then
            Return SNInfo.TakeNumber(DoUpdate)
        End If
        Return String.Empty

    End Function
    ''' <summary>
    ''' Picks the sequence code for the journal number. For "SYSTM", source "PAYMT" uses GpSequence,
    ''' "DEBIT" uses GdSequence, and any other source leaves the code empty. Other types use the
    ''' JDInfo SequenceCode and return "" when it is empty.
    ''' </summary>
    Public Function Take_TCode_Sequence(Optional ByVal DoUpdate As Boolean = True) As String
        Dim sn As String = String.Empty

        If String.IsNullOrEmpty(_jrnalType) Then
            If String.IsNullOrEmpty(JrnalTypeInfo.SequenceCode) Then

                Return String.Empty
            End If
        ElseIf _jrnalType.Equals("SYSTM") Then
            Select Case _jrnalSrce
                Case "PAYMT"
                    sn = LDInfo.GetLDInfo.GpSequence
                Case "DEBIT"
                    sn = LDInfo.GetLDInfo.GdSequence
            End Select
        Else
            If String.IsNullOrEmpty(JrnalTypeInfo.SequenceCode) Then

                Return String.Empty
            End If
            sn = JrnalTypeInfo.SequenceCode
        End If


        Dim SNInfo As SNInfo = Nothing
        If SNInfoList.ContainsCode(sn, _LDG, SNInfo) Then
            ' Once a number has been marked as taken, TakeNumber(False) is used whatever DoUpdate
            ' says.
            If _sequenceNumberTaken Then
                Return SNInfo.TakeNumber(False)
            End If
            Return SNInfo.TakeNumber(DoUpdate)
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Reruns every rule before checking validity, so a rule that depends on other data is
    ''' evaluated against the current state.
    ''' </summary>
    Private Sub CheckBeforeHolding()
        CheckLineExists()

        ValidationRules.CheckRules()
        If Not IsValid Then Throw New ValidationException(BrokenRulesMsg())
    End Sub
    ''' <summary>
    ''' Allowed only from Hold, toHold or NewJ; a fetched rough journal (status Rough) is rejected.
    ''' Setting ledger "H" before Save makes an insert write to the held tables and the audit log
    ''' record "Hold". A journal that is already held and not new goes through DataPortal_Update and
    ''' keeps its number.
    ''' </summary>
    Public Function Hold() As Integer
        CheckBeforeHolding()

        If Not (_status = JStatus.Hold OrElse _status = JStatus.toHold OrElse _status = JStatus.NewJ) Then
            Throw New Exception(SatResourceProxy.ResStr("NOTHOLDABLE"))
        End If
        _status = JStatus.toHold
        _LDG = "H"
        Return Save.JrnalNo
    End Function
    ''' <summary>
    ''' Runs only when the current object is a held journal. It deletes the held header/line and
    ''' _EXT rows for JrnalNo with a direct SQL batch. Unlike DeleteHoldJournal it neither checks
    ''' the other-user permission nor calls ESR.DeleteHoldESR.
    ''' </summary>
    Private Sub ClearHoldJournal()
        If _status <> JStatus.Hold Then
            Return
        End If

        Dim sql_to_delete_journal_hold As String = New XElement("Script", _
                                                "" & vbNewLine & "DELETE FROM SA" & CChar("H") & "FLDG" & _DTB & _
                                                " WHERE [JRNAL_NO] = " & JrnalNo & _
                                                 vbNewLine & "DELETE FROM SA" & CChar("H") & "FLDG" & _DTB & "_EXT WHERE [JRNAL_NO] = " & JrnalNo).Value.Trim
        SQLCommander.RunInsertUpdate(sql_to_delete_journal_hold, "", 0)
    End Sub
    ''' <summary>
    ''' Stops through ExceptionThower.BusinessRuleStop when the journal has no lines; both holding
    ''' and posting call it first.
    ''' </summary>
    Public Sub CheckLineExists()
        If Me.Lines.Count = 0 Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal must has atleast one line to post or hold"))
        End If
    End Sub
    ''' <summary>
    ''' Runs only when LDInfo.NeedBalanceByRF is set. It groups non-base lines not of account type
    ''' "M" by Treference and sums SAmount with its sign: +50 and -50 under "INV1" give 0, while +50
    ''' and +50 give 100 and stop. All group totals go into the message before the first non-zero
    ''' group stops. The query is deferred, so each For Each reruns it.
    ''' </summary>
    Private Sub CheckBalanceByReference()
        If Not LDInfo.GetLDInfo.NeedBalanceByRF Then Return
        Dim r = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.Treference Group By Line.Treference Into _
                   p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.Treference, .total = refTotal}

        Dim Msg As New System.Text.StringBuilder()
        For Each p In r
            Msg.AppendFormat("{0} - {1}", p.ref, p.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each p In r
            If p.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by Transaction Reference.{0} {1}"), Environment.NewLine, Msg.ToString)
            End If
        Next

        ' The per-currency check in other amounts runs only after the base amounts have passed.
        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByReference_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' Same grouping rule as the reference check, but keyed on each line's AnalT0. The period shown
    ''' beside each group is taken from the group's first line only; periods do not split groups.
    ''' </summary>
    Private Sub CheckBalanceByT0()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT0 Group By Line.AnalT0 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT0, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T0"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT0_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT1; the stop message names the field through the localised
    ''' "T1" text.
    ''' </summary>
    Private Sub CheckBalanceByT1()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT1 Group By Line.AnalT1 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT1, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T1"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT1_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT2.
    ''' </summary>
    Private Sub CheckBalanceByT2()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT2 Group By Line.AnalT2 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT2, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T2"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT2_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT3.
    ''' </summary>
    Private Sub CheckBalanceByT3()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT3 Group By Line.AnalT3 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT3, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T3"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT3_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT4.
    ''' </summary>
    Private Sub CheckBalanceByT4()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT4 Group By Line.AnalT4 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT4, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T4"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT4_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT5.
    ''' </summary>
    Private Sub CheckBalanceByT5()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT5 Group By Line.AnalT5 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT5, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T5"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT5_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT6.
    ''' </summary>
    Private Sub CheckBalanceByT6()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT6 Group By Line.AnalT6 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT6, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T6"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT6_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT7.
    ''' </summary>
    Private Sub CheckBalanceByT7()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT7 Group By Line.AnalT7 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT7, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T7"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT7_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT8.
    ''' </summary>
    Private Sub CheckBalanceByT8()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT8 Group By Line.AnalT8 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT8, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T8"))
            End If
        Next

        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT8_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0, keyed on AnalT9.
    ''' </summary>
    Private Sub CheckBalanceByT9()
        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.AnalT9 Group By Line.AnalT9 Into _
            p = Group, refTotal = Sum(Line.SAmount) Select New With {.ref = p.First.AnalT9, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In q
            Msg.AppendFormat("{0}/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T9"))
            End If
        Next
        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByT9_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' Groups by reference and ConvCode together and sums SOtherAmt, so each currency must balance
    ''' on its own: INV1/USD +10 and INV1/EUR -10 form two groups, 10 and -10, and stop even though
    ''' the reference nets to zero. Amounts in the message are formatted per currency by
    ''' Formating.ToOtherAmountString.
    ''' </summary>
    Private Sub CheckBalanceByReference_OtherAmt()
        If Not LDInfo.GetLDInfo.NeedBalanceByRF Then Return
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.Treference Group By Line.Treference, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.Treference, .conv = p.First.ConvCode, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()
        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({1}) - {2}", jp.ref, jp.conv, Formating.ToOtherAmountString(jp.total, jp.conv))
            Msg.AppendLine()
        Next


        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by Transaction Reference.{0} {1}"), Environment.NewLine, Msg.ToString)
            End If
        Next


    End Sub
    ''' <summary>
    ''' Per-currency other-amount check keyed on AnalT0 and ConvCode. Each message entry reads
    ''' "ref(conv)/period - total", with the period taken from the group's first line.
    ''' </summary>
    Private Sub CheckBalanceByT0_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.AnalT0 Group By Line.AnalT0, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.AnalT0, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T0"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT1 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT1_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.AnalT1 Group By Line.AnalT1, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.AnalT1, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T1"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT2 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT2_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                   Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                   Order By Line.AnalT2 Group By Line.AnalT2, Line.ConvCode Into _
                  p = Group, refTotal = Sum(Line.SOtherAmt) _
                      Select New With {.ref = p.First.AnalT2, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T2"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT3 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT3_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.AnalT3 Group By Line.AnalT3, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.AnalT3, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T3"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT4 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT4_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.AnalT4 Group By Line.AnalT4, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.AnalT4, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T4"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT5 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT5_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.AnalT5 Group By Line.AnalT5, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.AnalT5, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T5"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT6 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT6_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.AnalT6 Group By Line.AnalT6, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.AnalT6, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T6"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT7 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT7_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                   Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                   Order By Line.AnalT7 Group By Line.AnalT7, Line.ConvCode Into _
                  p = Group, refTotal = Sum(Line.SOtherAmt) _
                      Select New With {.ref = p.First.AnalT7, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T7"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT8 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT8_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.AnalT8 Group By Line.AnalT8, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.AnalT8, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T8"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' As CheckBalanceByT0_OtherAmt, keyed on AnalT9 and ConvCode.
    ''' </summary>
    Private Sub CheckBalanceByT9_OtherAmt()
        Dim OtherAmtConvRate = From Line As JLine In Lines _
                    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
                    Order By Line.AnalT9 Group By Line.AnalT9, Line.ConvCode Into _
                   p = Group, refTotal = Sum(Line.SOtherAmt) _
                       Select New With {.ref = p.First.AnalT9, .conv = p.First.ConvCode, .p = p.First.Period, .total = refTotal}
        Dim Msg As New System.Text.StringBuilder()

        For Each jp In OtherAmtConvRate
            Msg.AppendFormat("{0}({3})/{1} - {2}", jp.ref, jp.p, jp.total.ToFinancialAmountWithDC, jp.conv)
            Msg.AppendLine()
        Next

        For Each jp In OtherAmtConvRate
            If jp.total <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by {2}.{0} {1}"), Environment.NewLine, Msg.ToString, SatResourceProxy.ResStr("T9"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each line period must net to zero in signed SAmount over non-base, non-"M" lines. The
    ''' message builder starts with a newline so the list of periods begins on its own line after
    ''' the localised heading.
    ''' </summary>
    Private Sub CheckBalanceByPeriod()

        Dim q = From Line As JLine In Lines _
            Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
            Order By Line.Period Group By Line.Period Into _
            p = Group, periodTotal = Sum(Line.SAmount) Select New With {._period = p.First.Period, ._periodTotal = periodTotal}
        Dim Msg As New System.Text.StringBuilder(Environment.NewLine)

        For Each jp In q
            Msg.AppendFormat("{0} - {1}", jp._period, jp._periodTotal.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next
        For Each jp In q
            If jp._periodTotal <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by periods {0}"), Msg.ToString)
            End If
        Next
        If LDInfo.GetLDInfo.NeedBalanceByOtherAmt Then
            CheckBalanceByPeriod_OtherAmt()
        End If
    End Sub
    ''' <summary>
    ''' Unlike the reference and T-code checks, other amounts are not split by ConvCode here: USD
    ''' +10 and EUR -10 in the same period sum to 0 and pass.
    ''' </summary>
    Private Sub CheckBalanceByPeriod_OtherAmt()
        Dim q = From Line As JLine In Lines _
    Where Line.AccntInfo.AccntType <> "M" AndAlso Not Line._isBaseLine _
    Order By Line.Period Group By Line.Period Into _
    p = Group, periodTotal = Sum(Line.SOtherAmt) Select New With {._period = p.First.Period, ._periodTotal = periodTotal}
        Dim Msg As New System.Text.StringBuilder(Environment.NewLine)

        For Each jp In q
            Msg.AppendFormat("{0} - {1}", jp._period, jp._periodTotal.ToFinancialAmountWithDC)
            Msg.AppendLine()
        Next

        For Each jp In q
            If jp._periodTotal <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal is not balance by periods {0}"), Msg.ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ledgers other than STR_A may skip every balance check through BDInfo.AllowsUnbalanceJournal.
    ''' Otherwise: the reference check if BalanceBy is "RF", then at most one T-code check (the
    ''' first of T0 to T9 matching BalanceBy or BalanceByTCode), then always the period check.
    ''' BalanceBy "RF" with TCode "T3" runs reference, T3 and period; BalanceBy "T1" with TCode "T4"
    ''' runs T1 and period. Both settings are compared after ToUpper and Trim.
    ''' </summary>
    Private Sub CheckBalance()
        If Context.velvatixContext.CurrentLDG <> STR_A Then
            Dim bdInfo As BDInfo = BDInfoList.GetBDInfo(Context.velvatixContext.CurrentLDG)
            If bdInfo.AllowsUnbalanceJournal Then
                Return
            End If
        End If


        Dim BClBy As String = LDInfo.GetLDInfo.BalanceBy.ToUpper.Trim

        If BClBy = "RF" Then
            CheckBalanceByReference()
        End If

        Dim TReserved As String = LDInfo.GetLDInfo.BalanceByTCode.ToUpper.Trim

        If BClBy = "T0" OrElse TReserved = "T0" Then
            CheckBalanceByT0()
        ElseIf BClBy = "T1" OrElse TReserved = "T1" Then
            CheckBalanceByT1()
        ElseIf BClBy = "T2" OrElse TReserved = "T2" Then
            CheckBalanceByT2()
        ElseIf BClBy = "T3" OrElse TReserved = "T3" Then
            CheckBalanceByT3()
        ElseIf BClBy = "T4" OrElse TReserved = "T4" Then
            CheckBalanceByT4()
        ElseIf BClBy = "T5" OrElse TReserved = "T5" Then
            CheckBalanceByT5()
        ElseIf BClBy = "T6" OrElse TReserved = "T6" Then
            CheckBalanceByT6()
        ElseIf BClBy = "T7" OrElse TReserved = "T7" Then
            CheckBalanceByT7()
        ElseIf BClBy = "T8" OrElse TReserved = "T8" Then
            CheckBalanceByT8()
        ElseIf BClBy = "T9" OrElse TReserved = "T9" Then
            CheckBalanceByT9()
        End If
        CheckBalanceByPeriod()
    End Sub
    ''' <summary>
    ''' A journal can be posted only into the database and ledger it was built for: _DTB and _LDG
    ''' must equal the current context values. Post and PostRough run this after the balance check.
    ''' </summary>
    Private Sub PrePostingTask()
        CheckLineExists()
        If _DTB <> Context.velvatixContext.CurrentBECode Then
            ExceptionThower.BusinessRuleStop("Journal create for Database {0}. You can not post it to current Databade {1}", _DTB, Context.velvatixContext.CurrentBECode)
        End If
        If _LDG <> Context.velvatixContext.CurrentLDG Then
            ExceptionThower.BusinessRuleStop("Journal create for Ledger {0}. You can not post it to current ledger {1}", _LDG, Context.velvatixContext.CurrentLDG)
        End If
    End Sub
    ''' <summary>
    ''' Two independent blocks, each logging and swallowing its own errors so a posted journal is
    ''' not undone. The first passes distinct quoted codes of lines that have both AssetCode and
    ''' AssetInd to DI.UpdateAssetRecord; the second passes codes of lines with source "DSPSL" to
    ''' DI.UpdateAssetRecordAsDisposed.
    ''' </summary>
    Private Sub AfterPostingTask()
        Try
            Dim AssetIDs = (From j As JLine In Lines
                Where Not String.IsNullOrEmpty(j.AssetCode) AndAlso Not String.IsNullOrEmpty(j.AssetInd)
                Select String.Format("'{0}'", j.AssetCode)).Distinct.ToList
            velvatix.BO.FA.DI.UpdateAssetRecord(AssetIDs)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Try
            Dim AssetIDs = (From j As JLine In Lines
                            Where j.JrnalSrce = "DSPSL" AndAlso Not String.IsNullOrEmpty(j.AssetCode)
                            Select String.Format("'{0}'", j.AssetCode)).Distinct.ToList
            velvatix.BO.FA.DI.UpdateAssetRecordAsDisposed(AssetIDs)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Iterates over a snapshot of the lines, so any lines the call adds to _lines are neither
    ''' reversed again nor able to break the enumeration.
    ''' </summary>
    Private Sub CreateNextPeriodReverse()
        Dim linesToReverse As New List(Of JLine)
        For Each _line As JLine In _lines
            linesToReverse.Add(_line)
        Next

        For Each _line As JLine In linesToReverse
            _line.CloneReverseLineInNextPeriod()
        Next
    End Sub
    ''' <summary>
    ''' For every type except "SYSTM", when LDInfo.ForceJS is "P" (any case), each line's source
    ''' becomes the current user code. The header JrnalSrce is not changed.
    ''' </summary>
    Private Sub ReplaceJournalSource()
        If Me.JrnalType = "SYSTM" Then
            Return
        End If

        If LDInfo.GetLDInfo.ForceJS.Equals("P", StringComparison.OrdinalIgnoreCase) Then
            For Each _line As JLine In Lines
                _line.JrnalSrce = Context.velvatixContext.CurrentUserCode
            Next
        End If
    End Sub
    ''' <summary>
    ''' A journal that is not dirty returns its current number without saving. Otherwise the order
    ''' is: balance check (unless overridden), source replacement, pre-posting checks, then save. A
    ''' held journal is posted through a new clone, so it receives a new number; only after that
    ''' save succeeds are the held rows removed. Held 57 might post as 121, in which case 121 is
    ''' returned and the rows of 57 are deleted.
    ''' </summary>
    Public Function Post(Optional ByVal overrideBalance As Boolean = False) As Integer
        If Not IsDirty Then
            Return JrnalNo
        End If
        If Not overrideBalance Then
            CheckBalance()
        End If
        ReplaceJournalSource()

        Dim retJ As J
        Dim retNo As Integer
        PrePostingTask()
        If _status = JStatus.Hold Then

            ' The clone carries _ReverseInNextPeriodConfirmed, so the next-period reversal lines
            ' are added to the clone, not to the held original.
            Dim tmpJ As J = CloneJ()
            If tmpJ._ReverseInNextPeriodConfirmed Then
                tmpJ.CreateNextPeriodReverse()
            End If
            tmpJ._status = JStatus.toPost
            retJ = tmpJ.Save
            retJ.AfterPostingTask()
            retNo = retJ.JrnalNo
            ' Runs on the original held object, whose status is still Hold; if it throws, the
            ' posted journal remains and so do the held rows.
            ClearHoldJournal()
        Else
            ' A new journal is inserted and gets a number; a fetched rough journal goes through
            ' DataPortal_Update and keeps its number.
            _status = JStatus.toPost
            If Me._ReverseInNextPeriodConfirmed Then
                CreateNextPeriodReverse()
            End If
            retJ = Save()
            retJ.AfterPostingTask()
            retNo = retJ.JrnalNo

        End If
        Return retNo

    End Function
    ''' <summary>
    ''' Posts without the balance check; PostReversalJ relies on it for reversing journals.
    ''' </summary>
    Public Function zPost() As Integer
        Return Post(True)
    End Function
    ''' <summary>
    ''' Falls back to a normal Post when LDInfo.RoughMode is empty. Otherwise it follows Post step
    ''' for step but saves with status toPostRough, which UpdateAuditTrail records as "Rough". The
    ''' dirty check comes first, so a clean journal returns its number even in rough mode.
    ''' </summary>
    Public Function PostRough(Optional ByVal overrideBalance As Boolean = False) As Integer

        Dim retJ As J
        Dim retNo As Integer
        If Not IsDirty Then
            Return JrnalNo
        End If
        If String.IsNullOrEmpty(LDInfo.GetLDInfo.RoughMode) Then
            Return Post(overrideBalance)
        End If
        If Not overrideBalance Then
            CheckBalance()
        End If
        ReplaceJournalSource()
        PrePostingTask()
        If _status = JStatus.Hold Then
            Dim tmpJ As J = CloneJ()
            If tmpJ._ReverseInNextPeriodConfirmed Then
                tmpJ.CreateNextPeriodReverse()
            End If
            tmpJ._status = JStatus.toPostRough
            retJ = tmpJ.Save
            retJ.AfterPostingTask()
            retNo = retJ.JrnalNo
            ClearHoldJournal()
        Else
            _status = JStatus.toPostRough
            If Me._ReverseInNextPeriodConfirmed Then
                CreateNextPeriodReverse()
            End If
            retJ = Save()
            retJ.AfterPostingTask()
            retNo = retJ.JrnalNo

        End If
        Return retNo
    End Function
    ''' <summary>
    ''' True when at least one line has its rough flag set; Recall depends on it.
    ''' </summary>
    Private Function hasRoughFlag() As Boolean
        Dim _rougedLine = From line As JLine In Lines Where line.isRough
        Return _rougedLine.Count > 0
    End Function

    ''' <summary>
    ''' "[A,P,C,R]" is a character class, so any A, P, C, R or comma anywhere in a line's Allocation
    ''' makes the journal non-reversible: "" passes, while "P" or "," fails.
    ''' </summary>
    Public Function CheckReversable() As Boolean

        For Each _line As JLine In _lines
            If Regex.IsMatch(_line.Allocation, "[A,P,C,R]") Then
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Reverses a posted journal of the current ledger. A journal with no lines returns Nothing,
    ''' which reads as 0 for Integer. Any LQ entry whose Allocation contains A, P, C or a comma
    ''' stops the reversal; the rest are set to "C" in memory and saved only by ZPostRevision after
    ''' the reversal posts. The reversing clone swaps D and C on each line, optionally moves each
    ''' line to pPeriod, marks it allocated with today's date, and is posted without a balance
    ''' check.
    ''' </summary>
    Public Shared Function PostReversalJ(ByVal JrnalNo As Integer, ByVal pPeriod As SmartPeriod) As Integer
        ' CChar keeps only the first character of the current ledger code.
        Dim orgJ As J = J.GetJ(JrnalNo, CChar(Context.velvatixContext.CurrentLDG))
        If orgJ._lines.Count = 0 Then
            Return Nothing
        End If

        Dim LQs As LQList = LQList.GetByJournalNo(CStr(JrnalNo))

        For Each LQ As LQ In LQs
            If Regex.IsMatch(LQ.Allocation, "[A,P,C]") Then
                Throw New Exception(String.Format(SatResourceProxy.ResStr("CANNOTREVERSEALLOCATED"), orgJ.JrnalNo))
            End If
            LQ.Allocation = "C"
        Next

        Dim rJ As J = orgJ.CloneJ
        rJ.JrnalSrce = Context.velvatixContext.CurrentUserCode

        For Each _line As JLine In rJ._lines
            ' Anything other than "D", including "C" or an empty flag, becomes "D".
            _line.D_C = IIf(_line.D_C = "D", "C", "D")
            ' The period is moved only when a period is given and its Period value is above zero;
            ' otherwise each line keeps the original period.
            If Not pPeriod Is Nothing AndAlso pPeriod.Period > 0 Then
                _line.Period = pPeriod.DBValue
            End If
            _line.Allocation = "C"
            _line.AllocDate = (New SmartDate(Today)).DBValue
            _line.AllocPeriod = GetAllocationPeriod()
            ' Called once per line, so each reversed line receives its own allocation reference.
            _line.AllocRef = LD.GetNextAllocationReference()
        Next
        Dim ReverseJNo As Integer = rJ.zPost
        LQs.ZPostRevision()
        Return ReverseJNo

    End Function
    ''' <summary>
    ''' Fetches from the current ledger and returns the journal unchanged, but only when at least
    ''' one line carries the rough flag; a journal with no rough lines throws
    ''' CANNOTRECALLHARDPOSTED.
    ''' </summary>
    Public Shared Function Recall(ByVal JournalNo As Integer) As J
        Dim theTrx As J = J.GetJ(JournalNo, CChar(Context.velvatixContext.CurrentLDG))
        If Not theTrx.hasRoughFlag Then
            Throw New Exception(String.Format(SatResourceProxy.ResStr("CANNOTRECALLHARDPOSTED"), JournalNo))
        End If
        Return theTrx
    End Function
    ''' <summary>
    ''' With UseSystemDateAsAllocPeriod set, today's date is turned into a period by ToSunPeriod and
    ''' passed through CInt and CStr; otherwise the current SmartPeriod's DBValue is returned.
    ''' </summary>
    Friend Shared Function GetAllocationPeriod() As String
        If LDInfo.GetLDInfo.UseSystemDateAsAllocPeriod Then
            Return CStr(CInt(Today.ToSunPeriod))
        End If
        Return SmartPeriod.CurrentPeriod().DBValue
    End Function
End Class

End Namespace
