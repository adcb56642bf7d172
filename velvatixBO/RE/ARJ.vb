' Represents one journal as a Csla editable object: header values (client, agent, property,
' contract, type, analysis and document fields) plus an ARJLines collection, read from the
' velvatix_ARLDG table whose name ends with the _DTB code and its joined _EXT table. Fetch reads
' the header from one matching row, then rebuilds the lines from the joined tables. Insert takes
' the next number under _jrnalNoLock, records it in SALFMSC and lets the lines write themselves,
' while update only rewrites lines. Beyond saving, a journal can be held as XML in velvatix_RFMSC
' and reloaded, posted or rough-posted, reversed, or locked for a user. A held journal is cloned
' before posting so it gets a real number, and a reversal posts a clone with debit and credit
' swapped. Locking works through the ALLOC_IN_PROGRESS and HOLD_OP_ID columns. _status, set along
' these paths, decides whether Hold is allowed and whether posting clones, and the totals carry
' values only after RecalculateBalance has run.
Imports System.Text.RegularExpressions
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports velvatix.BO.DataAccess

Namespace RE
''' <summary>
''' Marked Serializable because the Csla data portal and Clone, used by CloneARJ, move the object by
''' serialization. IComparable orders journals by the text of their number, and ILockable is served
''' by the ALLOC_IN_PROGRESS and HOLD_OP_ID values.
''' </summary>
<Serializable()> _
Public Class ARJ
    Inherits Csla.BusinessBase(Of ARJ)
    Implements Global.System.IComparable
    Implements ILockable
    ''' <summary>
    ''' _DTB is the database code appended to the velvatix_ARLDG table names and used as the D_BASE
    ''' and hold keys.
    ''' </summary>
    Friend _DTB As String
#Region " Business Properties "

    ''' <summary>
    ''' Created empty by the constructor and replaced wholesale by FetchChildren. Validity, totals,
    ''' XML, holding, posting and reversal all work from this collection.
    ''' </summary>
    Private WithEvents _lines As ARJLines
    Public ReadOnly Property Lines() As ARJLines
        Get
            Return _lines
        End Get
    End Property

    Private _clientId As String
    Public Property ClientId() As String
        Get
            Return _clientId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ClientId", True)
            ' Nothing is turned into an empty string so the Equals check below, made on a field
            ' the constructor sets to empty, never meets a null. PropertyHasChanged runs only on a
            ' real change, so assigning the same value leaves the journal clean. The other string
            ' properties follow the same pattern.
            If Value Is Nothing Then Value = String.Empty
            If Not _clientId.Equals(Value) Then
                _clientId = Value
                PropertyHasChanged("ClientId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the Address1 field of the client looked up by _clientId, fetched from CLInfoList on
    ''' every read with nothing cached on the journal.
    ''' </summary>
    Public ReadOnly Property ClientName() As String
        Get
            Return (CLInfoList.GetCLInfo(_clientId).Address1)
        End Get
    End Property

    Private _agentId As String
    Public Property AgentId() As String
        Get
            Return _agentId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AgentId", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _agentId.Equals(Value) Then
                _agentId = Value
                PropertyHasChanged("AgentId")
            End If
        End Set
    End Property

    Private _propertyId As String
    Public Property PropertyId() As String
        Get
            Return _propertyId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PropertyId", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _propertyId.Equals(Value) Then
                _propertyId = Value
                PropertyHasChanged("PropertyId")
            End If
        End Set
    End Property

    Private _contractId As String
    Public Property ContractId() As String
        Get
            Return _contractId
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ContractId", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _contractId.Equals(Value) Then
                _contractId = Value
                PropertyHasChanged("ContractId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Looked up afresh from CTRInfoList on each call, so it always follows the current ContractId.
    ''' </summary>
    Public Function ContractInfo() As CTRInfo
        Return CTRInfoList.GetCTRInfo(_contractId)
    End Function

    ''' <summary>
    ''' Int32.MinValue marks a journal with no number yet, as set by DataPortal_Create and CloneARJ,
    ''' while BlankARJ leaves it at 0. Fetch, GetJournalNumber and FromXML (the held key) set real
    ''' values, and Hold uses "&gt; 0" to tell a reloaded held journal from a fresh one.
    ''' </summary>
    Private _jrnalNo As Int32
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JrnalNo() As Int32
        Get
            Return _jrnalNo
        End Get
    End Property

    Private _jrnalType As String
    Public Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JrnalType", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _jrnalType.Equals(Value) Then
                _jrnalType = Value
                PropertyHasChanged("JrnalType")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Read-only to callers; filled from JRNAL_SRCE on fetch and overwritten with the current user
    ''' code on a reversal clone.
    ''' </summary>
    Private _jrnalSrce As String
    Public ReadOnly Property JrnalSrce() As String
        Get
            Return _jrnalSrce
        End Get
    End Property

    Private _analR0 As String
    Public Property AnalR0() As String
        Get
            Return _analR0
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR0", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR0.Equals(Value) Then
                _analR0 = Value
                PropertyHasChanged("AnalR0")
            End If
        End Set
    End Property

    Private _analR1 As String
    Public Property AnalR1() As String
        Get
            Return _analR1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR1.Equals(Value) Then
                _analR1 = Value
                PropertyHasChanged("AnalR1")
            End If
        End Set
    End Property

    Private _analR2 As String
    Public Property AnalR2() As String
        Get
            Return _analR2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR2.Equals(Value) Then
                _analR2 = Value
                PropertyHasChanged("AnalR2")
            End If
        End Set
    End Property

    Private _analR3 As String
    Public Property AnalR3() As String
        Get
            Return _analR3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR3.Equals(Value) Then
                _analR3 = Value
                PropertyHasChanged("AnalR3")
            End If
        End Set
    End Property

    Private _analR4 As String
    Public Property AnalR4() As String
        Get
            Return _analR4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR4.Equals(Value) Then
                _analR4 = Value
                PropertyHasChanged("AnalR4")
            End If
        End Set
    End Property

    Private _analR5 As String
    Public Property AnalR5() As String
        Get
            Return _analR5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR5.Equals(Value) Then
                _analR5 = Value
                PropertyHasChanged("AnalR5")
            End If
        End Set
    End Property

    Private _analR6 As String
    Public Property AnalR6() As String
        Get
            Return _analR6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR6.Equals(Value) Then
                _analR6 = Value
                PropertyHasChanged("AnalR6")
            End If
        End Set
    End Property

    Private _analR7 As String
    Public Property AnalR7() As String
        Get
            Return _analR7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR7.Equals(Value) Then
                _analR7 = Value
                PropertyHasChanged("AnalR7")
            End If
        End Set
    End Property

    Private _analR8 As String
    Public Property AnalR8() As String
        Get
            Return _analR8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR8", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR8.Equals(Value) Then
                _analR8 = Value
                PropertyHasChanged("AnalR8")
            End If
        End Set
    End Property

    Private _analR9 As String
    Public Property AnalR9() As String
        Get
            Return _analR9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR9", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR9.Equals(Value) Then
                _analR9 = Value
                PropertyHasChanged("AnalR9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' "Y" means a lock is recorded for this journal; together with _holdOpId it drives isLocked
    ''' and LockMe.
    ''' </summary>
    Private _allocInProgress As String
    Public ReadOnly Property AllocInProgress() As String
        Get
            Return _allocInProgress
        End Get
    End Property

    ''' <summary>
    ''' The user code of the lock holder, or "N/A" when LockMe found the row locked by another user
    ''' without reading who.
    ''' </summary>
    Private _holdOpId As String
    Public ReadOnly Property HoldOpId() As String
        Get
            Return _holdOpId
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Csla takes this as the object's identity value, so every journal not yet numbered shares
    ''' Int32.MinValue until it is inserted.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _jrnalNo
    End Function

    ''' <summary>
    ''' Compares the journal number as text with the argument's ToString, so ordering is by string:
    ''' journal 10 against "9" gives a negative result because "1" sorts before "9". The argument
    ''' must not be Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim strToCompare As String = IDObject.ToString
        Return _jrnalNo.ToString.CompareTo(strToCompare)
    End Function

#Region " Validation Rules "

    ''' <summary>
    ''' Created by the constructor; the setter hands the text to SmartPeriod without the Nothing
    ''' guard the string properties apply.
    ''' </summary>
    Private _period As SmartPeriod
    Public Property Period() As String
        Get
            CanReadProperty("Period", True)
            Return _period.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Period", True)
            If Not _period.Equals(Value) Then
                _period.Text = Value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    Private _transDate As SmartDate
    Public Property TransDate() As String
        Get
            CanReadProperty("TransDate", True)
            Return _transDate.DBValueInt
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TransDate", True)
            If Not _transDate.Equals(Value) Then
                _transDate.Text = Value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the fields above, Treference and Descriptn also check CanReadProperty when read.
    ''' </summary>
    Private _treference As String
    Public Property Treference() As String
        Get
            CanReadProperty("Treference", True)
            Return _treference
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Treference", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _treference.Equals(Value) Then
                _treference = Value
                PropertyHasChanged("Treference")
            End If
        End Set
    End Property

    Private _descriptn As String
    Public Property Descriptn() As String
        Get
            CanReadProperty("Descriptn", True)
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Descriptn", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Friend, so other code in the assembly can set the field directly and bypass CanWriteProperty
    ''' and dirty tracking; only the public property does both.
    ''' </summary>
    Friend _docNumPref1 As String
    Public Property DocNumPref1() As String
        Get
            Return _docNumPref1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumPref1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref1.Equals(Value) Then
                _docNumPref1 = Value
                PropertyHasChanged("DocNumPref1")
            End If
        End Set
    End Property

    Friend _docNumPref2 As String
    Public Property DocNumPref2() As String
        Get
            Return _docNumPref2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumPref2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref2.Equals(Value) Then
                _docNumPref2 = Value
                PropertyHasChanged("DocNumPref2")
            End If
        End Set
    End Property

    Friend _docNumPref3 As String
    Public Property DocNumPref3() As String
        Get
            Return _docNumPref3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumPref3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref3.Equals(Value) Then
                _docNumPref3 = Value
                PropertyHasChanged("DocNumPref3")
            End If
        End Set
    End Property

    Friend _docNumPref4 As String
    Public Property DocNumPref4() As String
        Get
            Return _docNumPref4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumPref4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _docNumPref4.Equals(Value) Then
                _docNumPref4 = Value
                PropertyHasChanged("DocNumPref4")
            End If
        End Set
    End Property

    Friend _docNumber1 As SmartInt32
    Public Property DocNumber1() As String
        Get
            Return _docNumber1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumber1", True)
            ' The incoming text passes through StrUtilities.Nz with 0 as fallback before it is
            ' compared with and written to the SmartInt32; the getter returns the SmartInt32's
            ' Text.
            Value = StrUtilities.Nz(Value, 0)
            If Not _docNumber1.Equals(Value) Then
                _docNumber1.Text = Value
                PropertyHasChanged("DocNumber1")
            End If
        End Set
    End Property

    Friend _docNumber2 As SmartInt32
    Public Property DocNumber2() As String
        Get
            Return _docNumber2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumber2", True)
            Value = StrUtilities.Nz(Value, 0)
            If Not _docNumber2.Equals(Value) Then
                _docNumber2.Text = Value
                PropertyHasChanged("DocNumber2")
            End If
        End Set
    End Property

    Friend _docNumber3 As SmartInt32
    Public Property DocNumber3() As String
        Get
            Return _docNumber3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumber3", True)
            Value = StrUtilities.Nz(Value, 0)
            If Not _docNumber3.Equals(Value) Then
                _docNumber3.Text = Value
                PropertyHasChanged("DocNumber3")
            End If
        End Set
    End Property

    Friend _docNumber4 As SmartInt32
    Public Property DocNumber4() As String
        Get
            Return _docNumber4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DocNumber4", True)
            Value = StrUtilities.Nz(Value, 0)
            If Not _docNumber4.Equals(Value) Then
                _docNumber4.Text = Value
                PropertyHasChanged("DocNumber4")
            End If
        End Set
    End Property

    Friend _extDesc0 As String
    Public Property ExtDesc0() As String
        Get
            Return _extDesc0
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc0", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc0.Equals(Value) Then
                _extDesc0 = Value
                PropertyHasChanged("ExtDesc0")
            End If
        End Set
    End Property

    Friend _extDesc1 As String
    Public Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc1.Equals(Value) Then
                _extDesc1 = Value
                PropertyHasChanged("ExtDesc1")
            End If
        End Set
    End Property

    Friend _extDesc2 As String
    Public Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc2.Equals(Value) Then
                _extDesc2 = Value
                PropertyHasChanged("ExtDesc2")
            End If
        End Set
    End Property

    Friend _extDesc3 As String
    Public Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc3.Equals(Value) Then
                _extDesc3 = Value
                PropertyHasChanged("ExtDesc3")
            End If
        End Set
    End Property

    Friend _extDesc4 As String
    Public Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDesc4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDesc4.Equals(Value) Then
                _extDesc4 = Value
                PropertyHasChanged("ExtDesc4")
            End If
        End Set
    End Property


    Friend _extDate0 As SmartDate
    Public Property ExtDate0() As String
        Get
            Return _extDate0.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate0", True)
            ' Nothing becomes an empty string before it reaches SmartDate.Text.
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate0.Equals(Value) Then
                _extDate0.Text = Value
                PropertyHasChanged("ExtDate0")
            End If
        End Set
    End Property

    Friend _extDate1 As SmartDate
    Public Property ExtDate1() As String
        Get
            Return _extDate1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate1.Equals(Value) Then
                _extDate1.Text = Value
                PropertyHasChanged("ExtDate1")
            End If
        End Set
    End Property

    Friend _extDate2 As SmartDate
    Public Property ExtDate2() As String
        Get
            Return _extDate2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate2.Equals(Value) Then
                _extDate2.Text = Value
                PropertyHasChanged("ExtDate2")
            End If
        End Set
    End Property

    Friend _extDate3 As SmartDate
    Public Property ExtDate3() As String
        Get
            Return _extDate3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate3.Equals(Value) Then
                _extDate3.Text = Value
                PropertyHasChanged("ExtDate3")
            End If
        End Set
    End Property

    Friend _extDate4 As SmartDate
    Public Property ExtDate4() As String
        Get
            Return _extDate4.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExtDate4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _extDate4.Equals(Value) Then
                _extDate4.Text = Value
                PropertyHasChanged("ExtDate4")
            End If
        End Set
    End Property

    'gros total amount to be displayed on grid
    Private _amountTotal, _otherTotal, _bamountTotal, _botherTotal, _ctrlAmt, _ctrlOth As Decimal
    ''' <summary>
    ''' Workflow state: Hold accepts only NewJ or Hold, GetHeld sets Hold so Post and PostRough
    ''' clone instead of saving in place, and Post, PostRough and Recall set Post or PostRough.
    ''' </summary>
    Friend _status As ARJStatus

#End Region

#Region " Shared Common Rules "

    ''' <summary>
    ''' Shared by every instance and quoted through SqlText into the SITE filter of the fetch and
    ''' Exists queries.
    ''' </summary>
    Private Shared _SITE As String = String.Empty


    ''' <summary>
    ''' ClientId and JrnalType are both required, and JrnalType must also pass
    ''' JDInfoList.ContainsLiveCode; AddBusinessRules adds these before its own rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "ClientId", 0)
        ValidationRules.AddRule(AddressOf JDInfoList.ContainsLiveCode, "JrnalType")
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "JrnalType", 0)
    End Sub

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' For ContractId and ClientId, a CATMAPInfoList entry under the plain name or the "ARJUI."
    ''' name switches the check to LKUInfoList.ContainsLiveCode; without one, the code must exist in
    ''' CTRInfoList or CLInfoList respectively.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        If CATMAPInfoList.ContainsCode("ContractId") OrElse CATMAPInfoList.ContainsCode("ARJUI.ContractId") Then
            ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, "ContractId", 2)
        Else
            ValidationRules.AddRule(AddressOf CTRInfoList.ContainsCode, "ContractId")
        End If

        If CATMAPInfoList.ContainsCode("ClientId") OrElse CATMAPInfoList.ContainsCode("ARJUI.ClientId") Then
            ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, "ClientId", 2)
        Else
            ValidationRules.AddRule(AddressOf CLInfoList.ContainsCode, "ClientId")
        End If

        MyBase.AddBusinessRules()
    End Sub


#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Calls the private constructor directly: no data portal and no rule check, and _jrnalNo stays
    ''' at 0 rather than Int32.MinValue.
    ''' </summary>
    Public Shared Function BlankARJ() As ARJ
        'NOTE: This is not data access, so no factory required
        Return New ARJ
    End Function

    ''' <summary>
    ''' Goes through DataPortal_Create, which is RunLocal, so nothing leaves the client; the result
    ''' carries the given journal type, has no number yet and already reports its broken rules.
    ''' </summary>
    Public Shared Function NewARJ(ByVal pTransType As String) As ARJ
        Dim criteria As New Criteria
        criteria._transType = pTransType
        Return Csla.DataPortal.Create(Of ARJ)(criteria)
    End Function


    ''' <summary>
    ''' Fetches through the data portal by journal number only; the table is chosen by the business
    ''' entity code the constructor captured.
    ''' </summary>
    Public Shared Function GetARJ(ByVal pJrnalNo As Int32) As ARJ
        Dim criteria As New Criteria
        criteria._jrnalNo = pJrnalNo
        Return Csla.DataPortal.Fetch(Of ARJ)(criteria)
    End Function

    Public Shared Sub DeleteARJ(ByVal pJrnalNo As Int32)
    End Sub


    ''' <summary>
    ''' Hands a clean journal to ExceptionThower.NotDirty and an unsavable one to BusinessRuleStop.
    ''' IsSavable includes the overridden IsValid, so a broken line also blocks saving. A new
    ''' journal invalidates the ARJInfoTable cache first, and ApplyEdit closes any open edit level.
    ''' Csla's Save returns a new object, so callers must use the returned instance.
    ''' </summary>
    Public Overloads Overrides Function Save() As ARJ
        If Not Me.IsDirty Then
            ExceptionThower.NotDirty(SatResourceProxy.ResStr("journal"))
        End If
        If Not Me.IsSavable Then
            ExceptionThower.BusinessRuleStop(BrokenRulesCollection.ToString)
        End If
        If IsNew Then ARJInfoTable.InvalidateCache()
        ApplyEdit()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Csla Clone copies the whole graph, lines included. Resetting the number and marking the
    ''' header and each line new makes the next Save run DataPortal_Insert and take a fresh journal
    ''' number, leaving the source journal untouched. _status and the control amounts are carried
    ''' over as they are.
    ''' </summary>
    Public Function CloneARJ() As ARJ
        Dim clonedLdg As ARJ = MyBase.Clone()
        clonedLdg._jrnalNo = Int32.MinValue
        clonedLdg.MarkNew()
        For Each ldgl As ARJLine In clonedLdg._lines
            ldgl.SetAsNew()
        Next
        clonedLdg.ApplyEdit()
        Return clonedLdg
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries the journal number for fetch or the journal type for create; Serializable so it can
    ''' cross the data portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _jrnalNo As Int32
        Public _transType As String
    End Class

    ''' <summary>
    ''' Private, so instances come only from the factories, Clone and FromXML. _DTB is fixed here
    ''' from the current business entity code and later picks the velvatix_ARLDG table and the
    ''' SALFMSC row. Every string field starts empty so the setters' Equals checks never meet
    ''' Nothing.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _period = New SmartPeriod
        _clientId = String.Empty : _agentId = String.Empty : _propertyId = String.Empty : _contractId = String.Empty : _jrnalType = String.Empty : _jrnalSrce = String.Empty
        _analR0 = String.Empty : _analR1 = String.Empty : _analR2 = String.Empty : _analR3 = String.Empty : _analR4 = String.Empty : _analR5 = String.Empty
        _analR6 = String.Empty : _analR7 = String.Empty : _analR8 = String.Empty : _analR9 = String.Empty : _allocInProgress = String.Empty : _holdOpId = String.Empty
        _treference = String.Empty : _descriptn = String.Empty : _docNumPref1 = String.Empty : _docNumPref2 = String.Empty : _docNumPref3 = String.Empty : _docNumPref4 = String.Empty
        _extDesc0 = String.Empty : _extDesc1 = String.Empty : _extDesc2 = String.Empty : _extDesc3 = String.Empty : _extDesc4 = String.Empty
        _lines = ARJLines.NewARJLines(Me)
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value stays inside its SQL literal, for example ab'c becomes
    ''' ab''c; Nothing becomes an empty string. Numbers are concatenated without it.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client. The journal gets Int32.MinValue as its unnumbered
    ''' marker and the requested type, then rules run so a missing ClientId shows at once.
    ''' </summary>
    <Csla.RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

        _jrnalNo = System.Int32.MinValue
        _jrnalType = criteria._transType
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' ConnectionManager supplies the connection and disposes it when the Using block ends; both
    ''' reads happen inside it.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx As ConnectionManager = ConnectionManager.GetManager
            ExecuteFetch(ctx.Connection, criteria)
        End Using
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)

        ' Each XElement content item is joined into Value, so the journal number is written as
        ' plain digits and _DTB becomes part of the table name. For example, _DTB "01" reads from
        ' velvatix_ARLDG01.
        Dim CMDTXT_QUERY As String = New XElement("Script" _
    , " SELECT TOP 1 l.* FROM velvatix_ARLDG", _DTB, " l WHERE JRNAL_NO = ", criteria._jrnalNo, " AND SITE ='", SqlText(_SITE), "'").Value

        ' The left outer join keeps lines that have no row in the _EXT table, and ORDER BY
        ' JRNAL_LINE hands the rows to ARJLines in line order.
        Dim CMDTXT_JLL_QUERY As String = New XElement("Script" _
    , "SELECT l.*,e.* FROM velvatix_ARLDG", _DTB, " l LEFT OUTER JOIN velvatix_ARLDG", _DTB, "_EXT e ON l.JRNAL_NO = e.JRNAL_NO AND l.JRNAL_LINE = e.JRNAL_LINE " & vbLf & "                              WHERE l.JRNAL_NO=", criteria._jrnalNo, " AND l.SITE ='", SqlText(_SITE), "' ORDER BY l.JRNAL_LINE").Value


        Using cmd As SqlClient.SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
            cmd.CommandType = System.Data.CommandType.Text

            ' The header query runs first, and its reader is closed before the same command is
            ' reused for the line query.
            cmd.CommandText = CMDTXT_QUERY.Trim
            Using dr As New SafeDataReader(cmd.ExecuteReader)
                FetchObject(dr)
            End Using

            cmd.CommandText = CMDTXT_JLL_QUERY.Trim
            Using dr As New SafeDataReader(cmd.ExecuteReader)
                FetchChildren(dr)
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Takes its values from whichever single row the TOP 1 query returned, since the header
    ''' columns are read from the same table as the lines, and trims every string. Period, dates,
    ''' reference and document fields are not read here. Rules are checked afterwards so the loaded
    ''' journal reports broken rules in its stored data.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)

        dr.Read()
        _clientId = dr.GetString("CLIENT_ID").Trim
        _agentId = dr.GetString("AGENT_ID").Trim
        _propertyId = dr.GetString("PROPERTY_ID").Trim
        _contractId = dr.GetString("CONTRACT_ID").Trim
        _jrnalNo = dr.GetInt32("JRNAL_NO")
        _jrnalType = dr.GetString("JRNAL_TYPE").Trim
        _jrnalSrce = dr.GetString("JRNAL_SRCE").Trim
        _analR0 = dr.GetString("ANAL_R0").Trim
        _analR1 = dr.GetString("ANAL_R1").Trim
        _analR2 = dr.GetString("ANAL_R2").Trim
        _analR3 = dr.GetString("ANAL_R3").Trim
        _analR4 = dr.GetString("ANAL_R4").Trim
        _analR5 = dr.GetString("ANAL_R5").Trim
        _analR6 = dr.GetString("ANAL_R6").Trim
        _analR7 = dr.GetString("ANAL_R7").Trim
        _analR8 = dr.GetString("ANAL_R8").Trim
        _analR9 = dr.GetString("ANAL_R9").Trim
        _allocInProgress = dr.GetString("ALLOC_IN_PROGRESS").Trim
        _holdOpId = dr.GetString("HOLD_OP_ID").Trim

        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Replaces the collection the constructor made with one built from the reader, passing Me as
    ''' the parent.
    ''' </summary>
    Private Sub FetchChildren(ByVal dr As SafeDataReader)
        _lines = ARJLines.GetARJLines(dr, Me)
    End Sub

    ''' <summary>
    ''' Held by every save that numbers receivable journals (ARJ, ARJI, ARLQList) from reading the
    ''' highest journal number until the journal is written, so saves in this process take numbers
    ''' one at a time. It does not reach other processes.
    ''' </summary>
    Friend Shared _jrnalNoLock As Object = New Object

    ''' <summary>
    ''' Inside the lock the order is fixed: read the next number into _jrnalNo, record it in
    ''' SALFMSC, then write the lines on the same connection. There is no separate header insert
    ''' here; all journal rows are written through _lines.Update.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _jrnalNoLock
            Using LocalContext As ConnectionManager = ConnectionManager.GetManager()
                Using cmd As SqlClient.SqlCommand = DataPortalExtensions.CreateSQLCommand(LocalContext.Connection)
                    GetJournalNumber(LocalContext.Connection)
                    UpdateLastJournalNum(LocalContext.Connection)
                    UpdateChildren(LocalContext.Connection)
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' The next number is one above the larger of SALFMSC.HIGH_JRNAL for this D_BASE with A_B 'Z'
    ''' and the highest JRNAL_NO in the table, with a missing value counting as 0. For example,
    ''' HIGH_JRNAL '0000120' and a MAX of 118 give 121; with neither present the first journal gets
    ''' 1.
    ''' </summary>
    Private Sub GetJournalNumber(ByVal cn As SqlClient.SqlConnection)
        Dim cmdTextGetH As String = New XElement("Script" _
        , "SELECT [HIGH_JRNAL] " _
        & " FROM [SALFMSC] WHERE ([D_BASE] = '", SqlText(_DTB), "')" _
        & "AND([A_B]= 'Z')").Value

        Dim cmdTextGetS As String = New XElement("Script" _
                              , "SELECT MAX(JRNAL_NO) FROM velvatix_ARLDG", _DTB _
                             ).Value

        Using cmd As SqlClient.SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
            cmd.CommandType = System.Data.CommandType.Text

            cmd.CommandText = cmdTextGetH.Trim
            Dim highAP As Object = cmd.ExecuteScalar()

            cmd.CommandText = cmdTextGetS.Trim
            Dim highLedg As Object = cmd.ExecuteScalar()

            _jrnalNo = Math.Max(CInt(StrUtilities.DNz(highAP, 0)), CInt(StrUtilities.DNz(highLedg, 0))) + 1
        End Using
    End Sub

    ''' <summary>
    ''' Writes the new number back as seven zero-padded digits, for example 121 becomes '0000121'.
    ''' It updates the D_BASE 'Z' row if one exists, or else inserts that row with fixed values for
    ''' the other columns. A number longer than seven digits is written in full, because the format
    ''' only pads.
    ''' </summary>
    Private Sub UpdateLastJournalNum(ByVal cn As SqlClient.SqlConnection)

        Dim sqlUpdateText As String = New XElement("Script" _
, vbLf _
, "IF EXISTS (SELECT [D_BASE] FROM [SALFMSC] WHERE ([D_BASE] = '", SqlText(_DTB), "') AND ([A_B] = 'Z'))" & vbLf _
& vbTab & "BEGIN" & vbLf _
& vbTab & vbTab & "UPDATE    SALFMSC" & vbLf _
& vbTab & vbTab & "SET              HIGH_JRNAL = '", String.Format("{0:0000000}", JrnalNo), "'" & vbLf _
& vbTab & vbTab & "WHERE     ([D_BASE] =  '", SqlText(_DTB), "') AND ([A_B] = 'Z') " & vbLf _
& vbTab & "END" & vbLf _
& "ELSE" & vbLf _
& vbTab & "BEGIN" & vbLf _
& vbTab & vbTab & "INSERT INTO [SALFMSC] " & vbLf _
& vbTab & vbTab & "([D_BASE], [A_B], [HIGH_JRNAL], [HIGH_CLRDN], [VERSION], [LANG_CODE], [FIRST_ROUGH_JNL])" & vbLf _
& vbTab & vbTab & "VALUES" & vbLf _
& vbTab & vbTab & "('", SqlText(_DTB), "','Z',  '", String.Format("{0:0000000}", JrnalNo), "', '00000', '420', '01', '')" & vbLf _
& vbTab & "END" & vbLf _
).Value

        Using cmd As SqlClient.SqlCommand = DataPortalExtensions.CreateSQLCommand(cn)
            cmd.CommandType = System.Data.CommandType.Text

            cmd.CommandText = sqlUpdateText.Trim
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' The lines write themselves through ARJLines.Update on the caller's connection, with Me as
    ''' their parent.
    ''' </summary>
    Private Sub UpdateChildren(ByVal cn As SqlClient.SqlConnection)
        _lines.Update(cn, Me)
    End Sub

    ''' <summary>
    ''' An update only rewrites the lines: no number is taken and _jrnalNoLock is not held.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using LocalContext As ConnectionManager = ConnectionManager.GetManager()
            UpdateChildren(LocalContext.Connection)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        'do nothing
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
    End Sub

#End Region

    ''' <summary>
    ''' Shared, so it uses the current business entity code rather than an instance's _DTB.
    ''' Non-numeric input such as "12a" returns False without a query; otherwise any count above
    ''' zero means the journal exists.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim journalNo As Integer
        If Integer.TryParse(ID, journalNo) Then

            Dim SQLCmdTextExists As String = New XElement("Script", _
            "SELECT COUNT(*) FROM velvatix_ARLDG", Context.velvatixContext.CurrentBECode, _
            " " & vbLf & "                                                             WHERE JRNAL_NO=", journalNo, " AND SITE ='", SqlText(_SITE), "'").Value

            Return (SQLCommander.GetScalarInteger(SQLCmdTextExists) > 0)
        Else
            Return False
        End If
    End Function

#Region " ILockable Support "

    ''' <summary>
    ''' Locked only against other users: "Y" with a different holder counts as locked, so the holder
    ''' sees False. After a failed LockMe the holder is "N/A" and this returns True.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        Return (_allocInProgress = "Y" AndAlso _
                Not _holdOpId.Equals(Context.velvatixContext.CurrentUserCode))
    End Function

    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        Return _holdOpId
    End Function

    ''' <summary>
    ''' The journal has no wider family to check, so this is the same test as isLocked.
    ''' </summary>
    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return isLocked()
    End Function

    'Get locking error message, which is suitable to display
    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        ' The resource text is used as a format string with the holder's code in {0}, which is
        ' "N/A" when LockMe could not read the holder.
        Return String.Format(SatResourceProxy.ResStr("Account receivable journal has been locked by {0}"), isLockedBy)
    End Function

    ''' <summary>
    ''' Checks its own fields first: if this object already records the current user's lock, it
    ''' returns True without a query. Otherwise it counts rows of this journal locked by another
    ''' user and, if there are any, records a foreign lock with holder "N/A" and returns False. Only
    ''' then does it write the current user's lock, as a statement separate from the check. The
    ''' table name uses the current business entity code, not _DTB.
    ''' </summary>
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        If _holdOpId = Context.velvatixContext.CurrentUserCode AndAlso _allocInProgress = "Y" Then Return True

        Dim velvatixTable As String = String.Format("velvatix_ARLDG{0}", Context.velvatixContext.CurrentBECode)
        Dim sqlCheckLockedstm As String = New XElement("Script" _
, vbLf _
, "SELECT COUNT(*) FROM  ", velvatixTable, " WHERE [JRNAL_NO] = ", _jrnalNo, " AND [ALLOC_IN_PROGRESS]='Y' AND [HOLD_OP_ID] <> '", SqlText(Context.velvatixContext.CurrentUserCode), "'" & vbLf & "                           ").Value
        If SQLCommander.GetScalarInteger(sqlCheckLockedstm) > 0 Then
            _allocInProgress = "Y"
            _holdOpId = "N/A"
            Return False
        End If

        _allocInProgress = "Y"
        _holdOpId = Context.velvatixContext.CurrentUserCode

        Dim sqlCommand As String = New XElement("Script" _
, vbLf _
, "UPDATE  ", velvatixTable, " SET [ALLOC_IN_PROGRESS] = 'Y',  HOLD_OP_ID = '", SqlText(_holdOpId), "' WHERE [JRNAL_NO] = ", _jrnalNo
).Value
        SQLCommander.RunInsertUpdate(sqlCommand)
        Return True
    End Function

    ''' <summary>
    ''' No child locks are taken; locking the family is just LockMe.
    ''' </summary>
    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        Return LockMe()
    End Function

#End Region

#Region "Broken Rule Propagation"
    ''' <summary>
    ''' Adds the lines' validity to the header's, so Save through IsSavable, CheckBeforeHolding and
    ''' BrokenRulesMsg all treat an invalid line as an invalid journal.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso _lines.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Builds one entry per invalid line: the localised "Line {0}" heading followed by that line's
    ''' broken rules. The header's own broken rules are not included, and a valid journal gives an
    ''' empty string.
    ''' </summary>
    Public Function BrokenRulesMsg() As String
        If IsValid Then Return String.Empty

        Dim errMsg As New System.Text.StringBuilder
        For Each ldLine As ARJLine In Lines
            If ldLine.IsValid = False Then
                errMsg.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), ldLine.JrnalLine)
                errMsg.AppendLine()
                errMsg.AppendFormat("---- {0}", ldLine.BrokenRulesCollection.ToString)
                errMsg.AppendLine()
            End If
        Next
        Return errMsg.ToString
    End Function

    ''' <summary>
    ''' These format fields that only RecalculateBalance fills, so before it runs they show 0.
    ''' </summary>
    Public ReadOnly Property Total() As String
        Get
            Return _amountTotal.ToFinancialAmountWithDC()
        End Get
    End Property

    Public ReadOnly Property OtherTotal() As String
        Get
            Return _otherTotal.ToFinancialAmountWithDC()
        End Get
    End Property

    Public ReadOnly Property BTotal() As String
        Get
            Return _bamountTotal.ToFinancialAmountWithDC()
        End Get
    End Property

    Public ReadOnly Property BOtherTotal() As String
        Get
            Return _botherTotal.ToFinancialAmountWithDC()
        End Get
    End Property

#End Region

#Region "Recalculate Balance"

    ''' <summary>
    ''' Sums SAmount and SOtherAmt over all lines, then adds the control amounts for the B totals;
    ''' lines summing -150 with _ctrlAmt 150 leave _amountTotal -150 and _bamountTotal 0.
    ''' PropertyHasChanged marks the journal dirty and notifies bindings for the four total
    ''' properties.
    ''' </summary>
    Public Sub RecalculateBalance()
        Dim totals = Aggregate line In Lines Into AMT = Sum(line.SAmount), OTH = Sum(line.SOtherAmt)

        _amountTotal = totals.AMT
        _otherTotal = totals.OTH

        _bamountTotal = _amountTotal + _ctrlAmt
        _botherTotal = _otherTotal + _ctrlOth

        PropertyHasChanged("Total")
        PropertyHasChanged("OtherTotal")
        PropertyHasChanged("BTotal")
        PropertyHasChanged("BOtherTotal")
    End Sub

    ''' <summary>
    ''' Set only by CollectCash, to the negated total of the selected items; CloneARJ copies it
    ''' along with the rest.
    ''' </summary>
    Public ReadOnly Property CtrlAmt() As Decimal
        Get
            Return _ctrlAmt
        End Get
    End Property

    Public ReadOnly Property CtrlOth() As Decimal
        Get
            Return _ctrlOth
        End Get
    End Property

#End Region


#Region "XML property"

    ''' <summary>
    ''' Header fields are not written as separate elements; only each line's ToXMLRow goes in, and
    ''' FromXML reads the header back from the first row. A journal with no lines gives an empty ARJ
    ''' element.
    ''' </summary>
    Public Function ToXML() As XElement
        Dim toR As XElement
        toR = <ARJ></ARJ>
        If Not Lines Is Nothing AndAlso Lines.Count <> 0 Then
            toR = <ARJ><%= From lineARJ As ARJLine In Lines Select lineARJ.ToXMLRow %></ARJ>
        End If
        Return toR

    End Function

    ''' <summary>
    ''' Header values come from the first row only (Exit For), then every row, the first included,
    ''' becomes a line. Setting through properties marks the new journal dirty, and pHelpNo becomes
    ''' its number so Hold reuses the held key. The private constructor fills _DTB from the current
    ''' context.
    ''' </summary>
    Public Shared Function FromXML(ByVal xEle As XElement, ByVal pHelpNo As Integer) As ARJ
        Dim pARJ As New ARJ
        For Each xRow In xEle...<row>
            With pARJ
                .JrnalType = StrUtilities.DNz(xRow.@JrnalType, String.Empty)
                .ContractId = StrUtilities.DNz(xRow.@ContractId, String.Empty)
                .ClientId = StrUtilities.DNz(xRow.@ClientId, String.Empty)
                .AgentId = StrUtilities.DNz(xRow.@AgentId, String.Empty)
                .PropertyId = StrUtilities.DNz(xRow.@PropertyId, String.Empty)
                ._jrnalNo = pHelpNo
            End With
            Exit For
        Next
        For Each xRow In xEle...<row>
            Dim oneItem As ARJLine = ARJLine.GetFromXML(xRow)
            pARJ.Lines.AddNewLine(oneItem)
        Next

        Return pARJ
    End Function

#End Region

#Region " Holding and recall "

#Region " Helper "

    ''' <summary>
    ''' Requires at least one line and re-runs header rules before testing IsValid, which includes
    ''' the lines; on failure it throws a ValidationException carrying BrokenRulesMsg.
    ''' </summary>
    Private Sub CheckBeforeHolding()
        CheckLineExists()
        ValidationRules.CheckRules()
        If Not IsValid Then
            Throw New Csla.Validation.ValidationException(BrokenRulesMsg)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Only new or already held journals without rough lines can be held. One with a positive
    ''' number, as reloaded by GetHeld, has its old entry cleared and is saved again under the same
    ''' key. Otherwise the key is one above the highest ARJ key for _DTB, so a highest key of 7
    ''' gives 8. The key used is returned.
    ''' </summary>
    Public Function Hold() As Integer
        CheckBeforeHolding()

        If (_status <> ARJStatus.Hold AndAlso _status <> ARJStatus.NewJ) OrElse hasRoughFlag() Then
            Throw New Exception(SatResourceProxy.ResStr("NOTHOLDABLE"))
        End If
        _status = ARJStatus.Hold
        Dim RHUpdater As New RFMSCRepository("ARJ")
        If _jrnalNo > 0 Then
            ClearHoldJournal(_jrnalNo)
            RHUpdater.SaveToRepository(_jrnalNo, ToXML.ToString, False)
            Return _jrnalNo
        Else
            Dim HoldCmd As String = New XElement("Script", _
            "SELECT MAX(KEY_FIELDS) FROM velvatix_RFMSC WHERE VELVATIX_DB='", SqlText(_DTB), "' AND VELVATIX_TB='ARJ'").Value
            Dim holdNo As Integer = SQLCommander.GetScalarInteger(HoldCmd)
            RHUpdater.SaveToRepository(holdNo + 1, ToXML.ToString, False)
            Return holdNo + 1
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the journal from the stored XML, numbered with the held key, and sets Hold so a
    ''' later Hold overwrites that key and Post clones it.
    ''' </summary>
    Public Shared Function GetHeld(ByVal pHeldNo As Integer) As ARJ
        Dim RH As New RFMSCRepository("ARJ")
        Dim StrToParse As String = RH.LoadFromRepository(pHeldNo.ToString)
        Dim XElem As XElement = XElement.Parse(StrToParse)
        Dim toR As ARJ = FromXML(XElem, pHeldNo)
        toR._status = ARJStatus.Hold
        Return toR
    End Function

    ''' <summary>
    ''' Lists held journals for the current business entity code, with KEY_FIELDS as the code and
    ''' LOOKUP as the description; database nulls become empty strings.
    ''' </summary>
    Public Shared Function GetHeldList() As List(Of SimpleInfo)
        Dim toR As New List(Of SimpleInfo)
        Dim sqlTxt As String = New XElement("Script" _
, "SELECT KEY_FIELDS, LOOKUP, UPDATED FROM  velvatix_RFMSC WHERE VELVATIX_DB='", SqlText(Context.velvatixContext.CurrentBECode), "' AND VELVATIX_TB='ARJ'").Value.Trim
        Dim dt As DataTable = SQLCommander.Extract(sqlTxt)
        For Each dr As DataRow In dt.Rows
            toR.Add(New SimpleInfo With {._Code = StrUtilities.DNz(dr(0), String.Empty).Trim _
                                     , ._Description = StrUtilities.DNz(dr(1), String.Empty).Trim})
        Next
        Return toR
    End Function

    ''' <summary>
    ''' Deletes the repository row for the held key under the current business entity code and
    ''' passes back the result of RunInsertUpdate unchanged.
    ''' </summary>
    Public Shared Function ClearHoldJournal(ByVal pHoldNo As Integer) As Integer
        Dim sqlClearHold As String = New XElement("Script", "DELETE velvatix_RFMSC WHERE VELVATIX_DB='", SqlText(Context.velvatixContext.CurrentBECode), "' AND VELVATIX_TB='ARJ' AND KEY_FIELDS='", pHoldNo, "' ").Value.Trim
        Return SQLCommander.RunInsertUpdate(sqlClearHold)
    End Function

#End Region

#Region " Posting "

    ''' <summary>
    ''' Recomputes totals, then marks every line "W" only when both amount and other amount balance
    ''' to zero with the control amounts, for example lines of -150 with _ctrlAmt 150. An unbalanced
    ''' journal leaves its lines unchanged.
    ''' </summary>
    Public Sub PutWaitingMarker()
        RecalculateBalance()
        If _amountTotal + _ctrlAmt = 0 AndAlso _otherTotal + _ctrlOth = 0 Then

            For Each lineARJ As ARJLine In Lines
                lineARJ.Allocation = "W"
            Next

        End If
    End Sub


    Private Sub AfterPostingTask()

    End Sub


    ''' <summary>
    ''' Holding and posting both call this, so an empty journal can be neither held nor posted.
    ''' </summary>
    Public Sub CheckLineExists()
        If Lines.Count = 0 Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal must has atleast one line to post or hold"))
        End If

    End Sub

    ''' <summary>
    ''' _DTB was fixed when the object was built, so posting is stopped if the user has since
    ''' switched to another business entity code; lines never land in another database's tables.
    ''' </summary>
    Private Sub PrePostingTask()
        CheckLineExists()

        If _DTB <> Context.velvatixContext.CurrentBECode Then
            ExceptionThower.BusinessRuleStop("Journal create for Database {0}. You can not post it to current Databade {1}", _DTB, Context.velvatixContext.CurrentBECode)
        End If

    End Sub

    ''' <summary>
    ''' Stamps every line's source with the current user. Post and PostRough call it before
    ''' PrePostingTask, so the stamp is applied even when posting is then stopped.
    ''' </summary>
    Private Sub ReplaceJournalSource()
        For Each ldLine As ARJLine In Lines
            ldLine._jrnalSrce = Context.velvatixContext.CurrentUserCode
        Next
    End Sub


    ''' <summary>
    ''' A held journal is not saved in place. Instead a clone gets a new number and is saved as
    ''' Post, then the hold record keyed by this object's number is cleared, and the held object
    ''' itself stays as it was. Otherwise this object is saved, and the number is read from the
    ''' object Save returns.
    ''' </summary>
    Public Function Post(Optional ByVal overrideBalance As Boolean = False) As Integer

        ReplaceJournalSource()
        PrePostingTask()
        Dim ajournal As ARJ
        Dim toR As Integer

        If _status = ARJStatus.Hold Then
            Dim jrnl As ARJ = CloneARJ()
            jrnl._status = ARJStatus.Post
            ajournal = jrnl.Save()
            toR = ajournal.JrnalNo()
            ClearHoldJournal(JrnalNo)
        Else
            _status = ARJStatus.Post
            ajournal = Save()
            toR = ajournal.JrnalNo()
        End If

        ajournal.AfterPostingTask()

        Return toR

    End Function

    ''' <summary>
    ''' Same flow as Post, but the saved journal carries PostRough status, which Hold refuses.
    ''' </summary>
    Public Function PostRough() As Integer

        ReplaceJournalSource()
        PrePostingTask()
        Dim ajournal As ARJ
        Dim toR As Integer

        If _status = ARJStatus.Hold Then
            Dim jrnl As ARJ = CloneARJ()
            jrnl._status = ARJStatus.PostRough
            ajournal = jrnl.Save()
            toR = ajournal.JrnalNo()
            ClearHoldJournal(JrnalNo)
        Else
            _status = ARJStatus.PostRough
            ajournal = Save()
            toR = ajournal.JrnalNo()
        End If

        ajournal.AfterPostingTask()

        Return toR

    End Function

#End Region

#Region " Reverse "
    ''' <summary>
    ''' Check if the journal can be reversed
    ''' </summary>
    ''' <returns>false if any of the invoice is allocated</returns>
    ''' <remarks></remarks>
    Public Function CheckReversable() As Boolean
        ' The first line that has an allocation code A, P, C or R, a ProfInvNo or an InvoiceNo
        ' makes the journal not reversible. Only the lines in memory are checked, not the ARLQ
        ' rows that PostReversal examines.
        For Each ldLine As ARJLine In _lines
            If ldLine.Allocation.MatchesRegExp("[A,P,C,R]", True) Then
                Return False
            ElseIf Not String.IsNullOrEmpty(ldLine.ProfInvNo) Then
                Return False
            ElseIf Not String.IsNullOrEmpty(ldLine.InvoiceNo) Then
                Return False
            End If

        Next

        Return True

    End Function

#End Region

#Region " Rough flag & recall "

    ''' <summary>
    ''' True when any line reports isRough.
    ''' </summary>
    Private Function hasRoughFlag() As Boolean
        Dim roughItem = Lines.Where(Function(line) line.isRough)
        Return roughItem.Count > 0
    End Function

    ''' <summary>
    ''' Fetches the posted journal and allows the recall only if some line is rough; the result is
    ''' set to PostRough, so it cannot be held.
    ''' </summary>
    Public Shared Function Recall(ByVal JournalNo As Integer) As ARJ
        Dim AJ As ARJ = ARJ.GetARJ(JournalNo)
        If Not AJ.hasRoughFlag Then Throw New Exception(String.Format(SatResourceProxy.ResStr("CANNOTRECALLHARDPOSTED"), JournalNo))
        AJ._status = ARJStatus.PostRough
        Return AJ
    End Function

#End Region

#Region " Postreversal "

    ''' <summary>
    '''  Reverse AR Journal . 
    ''' </summary>
    ''' <param name="JrnalNo"></param>
    ''' <returns>Reversed Journal Number</returns>
    ''' <remarks></remarks>
    Public Shared Function PostReversal(ByVal JrnalNo As Integer, ByVal pPeriod As SmartPeriod) As Integer

        ' Loads the journal; one without lines ends here and returns 0.
        Dim currentARJ As ARJ = ARJ.GetARJ(JrnalNo)
        If currentARJ._lines.Count = 0 Then Exit Function

        ' Every ARLQ row of the journal must be free of an A, P or C allocation. Each checked row
        ' is set to "C" in memory, and a later match throws before anything is saved.
        Dim QList As ARLQList = ARLQList.GetByJrnalNo(JrnalNo)
        For Each qRow As ARLQ In QList
            If Text.RegularExpressions.Regex.IsMatch(qRow.Allocation, "[A,P,C]") Then
                Throw New Exception(String.Format(SatResourceProxy.ResStr("CANNOTREVERSEALLOCATED"), currentARJ.JrnalNo))
            End If
            qRow.Allocation = "C"

        Next

        ' The clone takes a new number when posted, and its source becomes the current user.
        Dim REVARJ As ARJ = currentARJ.CloneARJ
        REVARJ._jrnalSrce = Context.velvatixContext.CurrentUserCode


        ' Each line's D_C is flipped, D to C and any other value to D, and its period is replaced
        ' when pPeriod holds a positive period. It is then marked allocated "C" today in the
        ' current period with its own new reference from GetNextAllocationReference.
        For Each lineARJ As ARJLine In REVARJ._lines
            lineARJ.D_C = IIf(lineARJ.D_C = "D", "C", "D")
            If Not pPeriod Is Nothing AndAlso pPeriod.Period > 0 Then
                lineARJ.Period = pPeriod.DBValue
            End If
            lineARJ.Allocation = "C"
            lineARJ.AllocDate = (New SmartDate(Today)).DBValue
            lineARJ.AllocPeriod = SmartPeriod.CurrentPeriod.DBValue
            lineARJ._allocRef = BO.LA.LD.GetNextAllocationReference
        Next
        ' Post saves the clone and returns its new number; only after that are the ARLQ rows,
        ' already set to "C", passed to ZPostRevision.
        Dim RHno As Integer = REVARJ.Post()
        QList.ZPostRevision()
        Return RHno
    End Function

#End Region

#Region " Treference taking "

    ''' <summary>
    ''' Looked up from JDInfoList on each call using the current JrnalType.
    ''' </summary>
    Public Function JrnalTypeInfo() As JDInfo
        Return JDInfoList.GetJDInfo(_jrnalType)
    End Function


    ''' <summary>
    ''' Returns an empty string when there is no journal type, when the type is "SYSTM", when the
    ''' type has no TrefSequence, or when SNInfoList lacks that sequence; otherwise SNI.TakeNumber
    ''' supplies the number, with DoUpdate passed through.
    ''' </summary>
    Public Function TakeTreference(Optional ByVal DoUpdate As Boolean = True) As String
        Dim seq As String = String.Empty

        If String.IsNullOrEmpty(_jrnalType) Then Return String.Empty
        If Not _jrnalType.Equals("SYSTM") Then
            Dim jrnlType As JDInfo = JrnalTypeInfo()
            seq = jrnlType.TrefSequence
        End If
        If String.IsNullOrEmpty(seq) Then Return String.Empty

        Dim SNI As SNInfo = Nothing
        If SNInfoList.ContainsCode(seq, SNI) Then
            Return SNI.TakeNumber(DoUpdate)
        End If
        Return String.Empty
    End Function

#End Region

#Region "Collect Cash and AutoInvoice"

    ''' <summary>
    '''  Make a Cash collect journal from a batch of selected INVQ .
    ''' </summary>
    ''' <param name="pARLQList">Only one Client and INVQ is acceptable as they may ends up diffrent currency. </param>
    ''' <remarks>Cash collect cannot mix different ContractId. </remarks>
    Public Shared Function CollectCash(ByVal pARLQList As IEnumerable(Of ARLQ)) As ARJ

        ' An empty selection returns Nothing. The items must share one ClientId and one ProfInvNo,
        ' and their summed Amount and OtherAmt must each be zero or below.
        If pARLQList.Count = 0 Then Return Nothing
        Dim distClientId = pARLQList.Select(Function(line) line.ClientId).Distinct
        If distClientId.Count > 1 Then
            ExceptionThower.BusinessRuleStop("Please select only one client for cash collect journal")
        End If
        Dim distINVN = pARLQList.Select(Function(line) line.ProfInvNo).Distinct
        If distINVN.Count > 1 Then
            ExceptionThower.BusinessRuleStop("Please select only one invoice for cash collect journal")
        End If
        Dim CTRLList = Aggregate line In pARLQList Into AMT = Sum(line.Amount), OTH = Sum(line.OtherAmt)
        If CTRLList.AMT > 0 OrElse CTRLList.OTH > 0 Then
            ExceptionThower.BusinessRuleStop("Please select Debit transactions for cash collect journal")
        End If
        ' A single distinct ConvCode lets the line below carry the other amount; with mixed codes
        ' OtherAmt and ConvCode are left unset.
        Dim distCONV = pARLQList.Select(Function(line) line.ConvCode).Distinct
        Dim distTREF = pARLQList.Select(Function(line) line.Treference).Distinct


        ' Make Cheque Deposit with Chequing transaction type , ref to the first INVQ
        Dim NewARJ As ARJ = ARJ.NewARJ("CRJ")

        ' The control amounts are the negated totals, so items of -100 and -50 give _ctrlAmt 150,
        ' and the line below gets Amount 150.
        NewARJ._ctrlAmt = CTRLList.AMT * -1
        NewARJ._ctrlOth = CTRLList.OTH * -1
        Dim LINE1 As ARJLine

        ' The header copies client, contract, property, agent and analysis codes from the first
        ' item only.
        With pARLQList(0)
            NewARJ.ClientId = .ClientId
            NewARJ.ContractId = .ContractId
            NewARJ.PropertyId = .PropertyId
            NewARJ.AgentId = .AgentId
            NewARJ.AnalR0 = .AnalR0
            NewARJ.AnalR1 = .AnalR1
            NewARJ.AnalR2 = .AnalR2
            NewARJ.AnalR3 = .AnalR3
            NewARJ.AnalR4 = .AnalR4
            NewARJ.AnalR5 = .AnalR5
            NewARJ.AnalR6 = .AnalR6
            NewARJ.AnalR7 = .AnalR7
            NewARJ.AnalR8 = .AnalR8
            NewARJ.AnalR9 = .AnalR9
        End With

        ' One line stands for all selected items and refers to the first item's invoice numbers
        ' and dates.
        LINE1 = NewARJ.Lines.AddNew
        LINE1.ProfInvNo = pARLQList(0).ProfInvNo
        LINE1.ProfInvDate = pARLQList(0).ProfInvDate
        LINE1.InvoiceNo = pARLQList(0).InvoiceNo
        LINE1.InvoiceDate = pARLQList(0).InvoiceDate
        LINE1.Period = "C"
        LINE1.TransDate = Today.ToSunDate
        ' References are joined with commas, so T1 and T2 give "Cash Collect: T1,T2". Allocation
        ' is set to "W" directly, and the journal is returned unsaved.
        LINE1.Descriptn = String.Format("Cash Collect: {0}", String.Join(",", distTREF.ToArray))
        LINE1.Allocation = "W"
        If distCONV.Count = 1 Then
            LINE1.ConvCode = distCONV(0)
            LINE1.OtherAmt = CTRLList.OTH * -1
        End If
        LINE1.Amount = CTRLList.AMT * -1
        Return NewARJ
    End Function

#End Region

End Class

End Namespace
