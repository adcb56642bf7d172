' Represents one budget record of record type "A" in the WBS budget table as an editable CSLA
' business object, keyed by an integer Id within a DTB and SITE scope. Property setters turn null
' into empty, round the amount fields and raise PropertyHasChanged. A PropertyChanged handler,
' attached after deserialization, then recomputes the period, the conversion rate and the paired
' base and transaction amounts through a currency converter. Validation combines fixed rules with
' rules taken from a class schema field list. Save reconciles WbsId with BudgetCode, checks the
' dirty and savable state and invalidates the FCAInfoList cache before CSLA sends the call to the
' insert or update method. Approve and ZClear take a record lock, stamp the approval fields, save,
' and release the lock in a Finally block.
Imports GenericParsing
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.BO.LA
Imports velvatix.Helper
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports System.Xml.Linq
Namespace PCM
    <Serializable()> _
    Partial Public Class FCA
      Inherits BusinessBase(Of FCA)
        Implements IGenPartObject, IComparable, ICurrencyConvertable, IDocLink
#Region " Business Properties and Methods "

#Region "General"
#Region "    Table Header Information"
        Private _DTB As String
        Private _SITE As String
#End Region

#Region "  Attributes "
        ''' <summary>
        ''' Record-type discriminator: the fetch filters on REC_TYPE = "A" and insert/update write
        ''' it, so rows of other types in the same table are not loaded as this object.
        ''' </summary>
        Friend Const _REC_TYPE = "A"

        ''' <summary>
        ''' Integer key. It is set from Criteria on create and fetch, replaced by MAX(ID)+1 on
        ''' insert and reset to 0 by CloneFCA.
        ''' </summary>
        Private _id As Integer
        Private _wbsId As String
        Private _budgetCode As String
        Private _referenceNo As String
        Private _descriptn As String
        Private _apprStatus As String
        ''' <summary>
        ''' The SmartDate, SmartPeriod and SmartFloat fields are exposed as text through their
        ''' properties. Calculations use their Date or Float members, and persistence uses DBValue.
        ''' </summary>
        Private _apprDate As New SmartDate
        Private _apprNotes As String
        Private _apprBy As String
        Private _effectiveDate As New SmartDate
        Private _period As New SmartPeriod
        Private _convCode As String
        Private _transAmount As New SmartFloat
        Private _amount As New SmartFloat
        ''' <summary>
        ''' The setter and the change handler store absolute values and the getter returns Math.Abs,
        ''' so callers never see a negative rate even if the fetched column holds one.
        ''' </summary>
        Private _convRate As Decimal
        Private _value1 As New SmartFloat
        Private _value2 As New SmartFloat
        Private _value3 As New SmartFloat
        Private _value4 As New SmartFloat
        Private _value5 As New SmartFloat
        ''' <summary>
        ''' Ten analysis codes. AddSharedCommonRules adds a live-code lookup rule for each one whose
        ''' code, with "Anal" removed, is listed in NDInfoList.
        ''' </summary>
        Private _analB0 As String
        Private _analB1 As String
        Private _analB2 As String
        Private _analB3 As String
        Private _analB4 As String
        Private _analB5 As String
        Private _analB6 As String
        Private _analB7 As String
        Private _analB8 As String
        Private _analB9 As String
        Private _entryBy As String
        Private _entryDate As New SmartDate

#End Region

#End Region

#Region "  Properties and Methods "

#Region "Public Properties"
        ''' <summary>
        ''' Marks Id as the primary identity key for data-bound designers. It has no setter because
        ''' the key comes from Criteria or from the insert.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, True)> _
        Public ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' Setter pattern used throughout: CanWriteProperty(True) checks write permission, null
        ''' becomes empty, and PropertyHasChanged runs only when the value differs, so assigning the
        ''' same value again leaves IsDirty and the rules untouched.
        ''' </summary>
        Public Property WbsId() As String
            Get
                Return _wbsId
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _wbsId.Equals(value) Then
                    _wbsId = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Looks up the WBS info for the current _wbsId. GetFCA, Convert_WBI_BudgetCode and
        ''' NewEFC_Adjustment copy its WbsCode into _budgetCode.
        ''' </summary>
        Public Function GetWbsInfo() As WBIInfo
            Return WBIInfoList.GetWBIInfo(_wbsId)
        End Function

        ''' <summary>
        ''' BudgetCode is the code counterpart of WbsId. It is never read from or written to the
        ''' table; it is derived from WbsId after a fetch and reconciled with it on Save.
        ''' </summary>
        Public Property BudgetCode() As String
            Get
                Return _budgetCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _budgetCode.Equals(value) Then
                    _budgetCode = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property ReferenceNo() As String
            Get
                Return _referenceNo
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _referenceNo.Equals(value) Then
                    _referenceNo = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The approval fields have no setters; Approve, ZClear, CloneFCA and FetchObject assign
        ''' the backing fields directly.
        ''' </summary>
        Public ReadOnly Property ApprStatus() As String
            Get
                Return _apprStatus
            End Get
        End Property

        Public ReadOnly Property ApprDate() As String
            Get
                Return _apprDate.Text
            End Get
        End Property

        Public ReadOnly Property ApprNotes() As String
            Get
                Return _apprNotes
            End Get
        End Property

        Public ReadOnly Property ApprBy() As String
            Get
                Return _apprBy
            End Get
        End Property

        ''' <summary>
        ''' Once the handler from OnDeserialized is attached, a change here makes
        ''' FCA_PropertyChanged derive Period from the new date.
        ''' </summary>
        Public Property EffectiveDate() As String
            Get
                Return _effectiveDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _effectiveDate.Equals(value) Then
                    _effectiveDate.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Period is also written by the EffectiveDate change handler through ToSunPeriod. Setting
        ''' it directly overrides that derived value until the date changes again.
        ''' </summary>
        Public Property Period() As String
            Get
                Return _period.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _period.Equals(value) Then
                    _period.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Changing the currency code makes FCA_PropertyChanged reset the rate to the converter's
        ''' default and zero both amounts, so amounts entered before choosing the currency are
        ''' discarded.
        ''' </summary>
        Public Property ConvCode() As String
            Get
                Return _convCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _convCode.Equals(value) Then
                    _convCode = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Transaction-currency amount: the text is parsed, then rounded by RoundOA for the current
        ''' ConvCode. After that the change handler derives Amount from it and the rate.
        ''' </summary>
        Public Property TransAmount() As String
            Get
                Return _transAmount.Float.ToFormatedStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _transAmount.Equals(value) Then
                    _transAmount.Text = value
                    _transAmount.Float = AmountExtension.RoundOA(_transAmount.Float, ConvCode)
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Base amount, rounded by RoundBA with no currency code. Afterwards the handler fills
        ''' TransAmount if that is zero, or otherwise derives a spot ConvRate from the two amounts.
        ''' </summary>
        Public Property Amount() As String
            Get
                Return _amount.Float.ToFormatedStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _amount.Equals(value) Then
                    _amount.Text = value
                    _amount.Float = AmountExtension.RoundBA(_amount.Float)
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The rate is kept non-negative because both sides of the comparison use Math.Abs. Setting
        ''' -1.5 when the rate is 1.5 counts as no change, and setting -2 stores 2.
        ''' </summary>
        Public Property ConvRate() As Decimal
            Get
                Return Math.Abs(_convRate)
            End Get
            Set(ByVal value As Decimal)
                CanWriteProperty(True)
                If Math.Abs(_convRate) <> Math.Abs(value) Then
                    _convRate = Math.Abs(value)
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Value1 to Value5 are plain numeric values with no rounding or conversion. Each counts
        ''' toward the non-zero requirement of AmountValidation.
        ''' </summary>
        Public Property Value1() As String
            Get
                Return _value1.Float.ToFormatedStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _value1.Equals(value) Then
                    _value1.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Value2() As String
            Get
                Return _value2.Float.ToFormatedStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _value2.Equals(value) Then
                    _value2.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Value3() As String
            Get
                Return _value3.Float.ToFormatedStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _value3.Equals(value) Then
                    _value3.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Value4() As String
            Get
                Return _value4.Float.ToFormatedStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _value4.Equals(value) Then
                    _value4.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Value5() As String
            Get
                Return _value5.Float.ToFormatedStr
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _value5.Equals(value) Then
                    _value5.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB0() As String
            Get
                Return _analB0
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB0.Equals(value) Then
                    _analB0 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB1() As String
            Get
                Return _analB1
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB1.Equals(value) Then
                    _analB1 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB2() As String
            Get
                Return _analB2
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB2.Equals(value) Then
                    _analB2 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB3() As String
            Get
                Return _analB3
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB3.Equals(value) Then
                    _analB3 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB4() As String
            Get
                Return _analB4
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB4.Equals(value) Then
                    _analB4 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB5() As String
            Get
                Return _analB5
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB5.Equals(value) Then
                    _analB5 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB6() As String
            Get
                Return _analB6
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB6.Equals(value) Then
                    _analB6 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB7() As String
            Get
                Return _analB7
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB7.Equals(value) Then
                    _analB7 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB8() As String
            Get
                Return _analB8
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB8.Equals(value) Then
                    _analB8 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalB9() As String
            Get
                Return _analB9
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _analB9.Equals(value) Then
                    _analB9 = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' EntryBy can be set, but CloneFCA overwrites it with the current user code. EntryDate is
        ''' read back from the row, but insert and update always write today's date.
        ''' </summary>
        Public Property EntryBy() As String
            Get
                Return _entryBy
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _entryBy.Equals(value) Then
                    _entryBy = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EntryDate() As String
            Get
                Return _entryDate.Text
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _entryDate.Equals(value) Then
                    _entryDate.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property
#End Region
#End Region

#Region " Key primitive for ObjectInfo "
        ''' <summary>
        ''' CSLA identity value is the Id padded to eight digits, e.g. 42 gives "00000042".
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0:00000000}", _id)
        End Function

        ''' <summary>
        ''' Compares by numeric Id. The other object's ToString is trimmed and converted through Nz
        ''' with 0 as default. Another FCA compares through its padded id text, e.g. Id 5 against
        ''' "00000007" returns -1.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim RHV As String = IDObject.ToString
            Dim RHValue As Integer = Nz(RHV.Trim, 0)
            If _id < RHValue Then Return -1
            If _id > RHValue Then Return 1
            Return 0
        End Function

#End Region

#End Region

#Region "Validation Rules "
        ''' <summary>
        ''' Adds a live lookup-code check at priority 2 for one analysis property, but only when the
        ''' code with "Anal" removed (e.g. "AnalB3" becomes "B3") is known to NDInfoList.
        ''' </summary>
        Private Sub InsertAnalysisValidation(ByVal NCode As String)
            If NDInfoList.ContainsCode(NCode.Replace("Anal", String.Empty)) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, NCode, 2)
            End If
        End Sub

        ''' <summary>
        ''' Rule attached to Amount but covering all seven amounts. It breaks only when their
        ''' absolute values sum to zero. All zeros fails, while Value3 = -5 alone passes because the
        ''' sum becomes 5.
        ''' </summary>
        Private Shared Function AmountValidation(ByVal target As Object, ByVal e As RuleArgs) As Boolean
            Dim SRC As FCA = DirectCast(target, FCA)
            If Math.Abs(SRC._amount.Float) + Math.Abs(SRC._transAmount.Float) + Math.Abs(SRC._value1.Float) _
                + Math.Abs(SRC._value2.Float) + Math.Abs(SRC._value3.Float) + Math.Abs(SRC._value4.Float) _
                + Math.Abs(SRC._value5.Float) = 0 Then
                e.Description = SatResourceProxy.ResStr("You must enter value to atleast one of value boxes.")
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Fixed rules: BudgetCode is required at priority 0 and must exist in WBIInfoList at
        ''' priority 1. Period and EffectiveDate are checked by LDInfo.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "BudgetCode", 0)
            ValidationRules.AddRule(AddressOf WBIInfoList.ContainsBudgetCode, "BudgetCode", 1)

            ValidationRules.AddRule(AddressOf LDInfo.ContainsValidPeriod, "Period")
            ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "EffectiveDate")
            ValidationRules.AddRule(AddressOf AmountValidation, "Amount")

            ' These dependencies re-run the Amount rule when any Value or TransAmount changes, so
            ' its error clears as soon as one of them becomes non-zero.
            ValidationRules.AddDependantProperty("Value1", "Amount")
            ValidationRules.AddDependantProperty("Value2", "Amount")
            ValidationRules.AddDependantProperty("Value3", "Amount")
            ValidationRules.AddDependantProperty("Value4", "Amount")
            ValidationRules.AddDependantProperty("Value5", "Amount")
            ValidationRules.AddDependantProperty("TransAmount", "Amount")

            InsertAnalysisValidation("AnalB0")
            InsertAnalysisValidation("AnalB1")
            InsertAnalysisValidation("AnalB2")
            InsertAnalysisValidation("AnalB3")
            InsertAnalysisValidation("AnalB4")
            InsertAnalysisValidation("AnalB5")
            InsertAnalysisValidation("AnalB6")
            InsertAnalysisValidation("AnalB7")
            InsertAnalysisValidation("AnalB8")
            InsertAnalysisValidation("AnalB9")

        End Sub

        ''' <summary>
        ''' Adds the fixed rules, then schema rules for each field: required, regex pattern, and a
        ''' live-code lookup for fields mapped in CATMAPInfoList. AnalB0 to AnalB9 are left out of
        ''' the lookup here, which keeps them from getting a second copy of the rule added by
        ''' InsertAnalysisValidation.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each fld In BusinessRules.ClassSchema(Of FCA)._fieldList
                If fld.Required Then
                    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
                End If
                Dim mapInfo As CATMAPInfo = Nothing
                If CATMAPInfoList.ContainsCode(fld.FieldName, mapInfo) AndAlso Not fld.FieldName.MatchesRegExp("AnalB[0-9]", True) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
                End If
            Next
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region "  Data Access Portal "

#Region "  Factory Methods "
        ''' <summary>
        ''' Creates an instance directly, without the data portal and without the rule check that
        ''' NewFCA performs.
        ''' </summary>
        Public Shared Function BlankFCA() As FCA
            Return New FCA()
        End Function

        ''' <summary>
        ''' Creates the object through the data portal, then checks the rules so broken rules show
        ''' from the start. pId must convert with CInt in Criteria, e.g. "12"; NewEFC_Adjustment
        ''' passes 0.
        ''' </summary>
        Public Shared Function NewFCA(ByVal pId As String) As FCA
            Dim Res As FCA = DataPortal.Create(Of FCA)(New Criteria(pId))
            Res.ValidationRules.CheckRules()
            Return Res
        End Function

        ''' <summary>
        ''' Generic entry point used through IGenPartObject; it trims the id, then delegates.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As FCA
            Dim LID As String = ID.Trim
            Return NewFCA(LID)
        End Function


        ''' <summary>
        ''' Fetches the row, then sets _budgetCode from the WBS code of the fetched WbsId, because
        ''' FetchObject reads no budget code column.
        ''' </summary>
        Public Shared Function GetFCA(ByVal pId As String) As FCA
            Dim Res As FCA = DataPortal.Fetch(Of FCA)(New Criteria(pId))
            Dim WBINFO As WBIInfo = Res.GetWbsInfo
            Res._budgetCode = Res.GetWbsInfo.WbsCode
            Return Res
        End Function

        Public Shared Function GetBO(ByVal ID As String) As FCA
            Dim LID As String = ID.Trim
            Return GetFCA(LID)
        End Function

        ''' <summary>
        ''' Deletes by id without loading the object, then invalidates the cached info list so lists
        ''' stop showing the row.
        ''' </summary>
        Public Shared Sub DeleteFCA(ByVal pId As String)
            DataPortal.Delete(New Criteria(pId))
            FCAInfoList.InvalidateCache()
        End Sub

        ''' <summary>
        ''' WbsId wins when both are set: BudgetCode is overwritten from the WBS info. With only a
        ''' BudgetCode, WbsId is looked up in the code dictionary and stays empty if the code is
        ''' absent. The rules are re-checked so the BudgetCode rules see the reconciled value.
        ''' </summary>
        Private Sub Convert_WBI_BudgetCode()
            'To assure data consistency, any WBI data input can be the Wbs_Id or Wbs_Code, by this procedure we convert the 
            'corresponding data to one another.
            If Not String.IsNullOrEmpty(_wbsId) Then
                Dim WInfo As WBIInfo = GetWbsInfo()
                _budgetCode = WInfo.WbsCode
            ElseIf Not String.IsNullOrEmpty(_budgetCode) Then
                If WBIInfoList.GetWBICodeDic.ContainsKey(_budgetCode) Then
                    Me._wbsId = WBIInfoList.GetWBICodeDic(_budgetCode).WbsId
                End If
            End If
            Me.ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Reconciliation runs before the dirty and savable checks so the rules see the final
        ''' codes. An unchanged object raises NOTDIRTY instead of saving, and a broken one stops
        ''' with the text of its broken rules.
        ''' </summary>
        Public Overrides Function Save() As FCA
            Convert_WBI_BudgetCode()
            If Not IsDirty Then
                Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then ExceptionThower.BusinessRuleStop(BrokenRulesCollection.ToString)
            ' ApplyEdit commits any open edit level, since CSLA refuses to save a root object that
            ' is still being edited.
            ApplyEdit()
            FCAInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Copies this record as new and points the copy at another WBS id. The copy's BudgetCode
        ''' keeps the source value until Save reconciles it from the new WbsId.
        ''' </summary>
        Public Function CloneFCA(ByVal pWbsId As String) As FCA
            Dim res As FCA = Me.CloneFCA
            res._wbsId = pWbsId
            Return res
        End Function

        ''' <summary>
        ''' Produces an unsaved copy: Id 0, approval data cleared so the copy does not start out
        ''' approved, and the entry user set to the current user.
        ''' </summary>
        Public Function CloneFCA() As FCA
            Dim Res As FCA = MyBase.Clone
            Res._id = 0
            Res._apprStatus = String.Empty
            Res._apprNotes = String.Empty
            Res._apprDate.Text = String.Empty
            Res._apprBy = String.Empty
            Res._entryBy = Context.velvatixContext.CurrentUserCode
            ' MarkNew makes the later Save run DataPortal_Insert instead of Update.
            Res.MarkNew()
            Res.ApplyEdit()
            Return Res
        End Function

        ''' <summary>
        ''' Builds a new record for a WBS id with Id 0 and fills BudgetCode from that WBS. Setting
        ''' WbsId through the property marks the object changed.
        ''' </summary>
        Public Shared Function NewEFC_Adjustment(ByVal pWBI As String) As FCA
            Dim Res As FCA = NewFCA(0)
            Res.WbsId = pWBI
            Dim WInfo As WBIInfo = Res.GetWbsInfo
            Res._budgetCode = WInfo.WbsCode
            Return Res
        End Function

        ''' <summary>
        ''' RunLocal keeps creation on the client. Only the criteria id is stored, and the other
        ''' fields keep their initial values.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _id = criteria._id
            ' The rules are checked here and again by NewFCA once the portal returns.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Loads one row matching scope, record type "A" and id. The SQL text is built by
        ''' concatenating the pieces as the Value of an XElement.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
          Using Cnm As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = Cnm.Connection.CreateSQLCommand
              cm.CommandText = New XElement("Script", _
                            "SELECT * FROM velvatix_WBI_BUDGET WHERE DTB='", _DTB, _
                            "' AND SITE='", _SITE, _
                            "' AND REC_TYPE='", _REC_TYPE, _
                            "' AND ID='", criteria._id, _
                            "'").Value.Trim()

              Using dr As New SafeDataReader(cm.ExecuteReader)
                FetchObject(dr)
              End Using
            End Using
          End Using
        End Sub

        ''' <summary>
        ''' Reads only the first row. Strings are trimmed, and the integer date and period columns
        ''' go into the Smart* text. BudgetCode is not read here; GetFCA fills it afterwards.
        ''' </summary>
        Private Overloads Sub FetchObject(ByVal dr As SafeDataReader)
            dr.Read()
            _id = dr.GetInt32("ID")
            _wbsId = dr.GetString("WBS_ID").Trim
            _referenceNo = dr.GetString("REFERENCE_NO").Trim
            _descriptn = dr.GetString("DESCRIPTN").Trim
            _apprStatus = dr.GetString("APPR_STATUS").Trim
            _apprDate.Text = dr.GetInt32("APPR_DATE")
            _apprNotes = dr.GetString("APPR_NOTES").Trim
            _apprBy = dr.GetString("APPR_BY").Trim
            _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
            _period.Text = dr.GetInt32("PERIOD")
            _amount.Text = dr.GetDecimal("AMOUNT")
            _transAmount.Text = dr.GetDecimal("TRANS_AMOUNT")
            _convCode = dr.GetString("CONV_CODE").Trim
            _convRate = dr.GetDecimal("CONV_RATE")
            _value1.Text = dr.GetDecimal("VALUE_1")
            _value2.Text = dr.GetDecimal("VALUE_2")
            _value3.Text = dr.GetDecimal("VALUE_3")
            _value4.Text = dr.GetDecimal("VALUE_4")
            _value5.Text = dr.GetDecimal("VALUE_5")
            _analB0 = dr.GetString("ANAL_B0").Trim
            _analB1 = dr.GetString("ANAL_B1").Trim
            _analB2 = dr.GetString("ANAL_B2").Trim
            _analB3 = dr.GetString("ANAL_B3").Trim
            _analB4 = dr.GetString("ANAL_B4").Trim
            _analB5 = dr.GetString("ANAL_B5").Trim
            _analB6 = dr.GetString("ANAL_B6").Trim
            _analB7 = dr.GetString("ANAL_B7").Trim
            _analB8 = dr.GetString("ANAL_B8").Trim
            _analB9 = dr.GetString("ANAL_B9").Trim
            _entryBy = dr.GetString("ENTRY_BY").Trim
            _entryDate.Text = dr.GetInt32("ENTRY_DATE")
        End Sub

        ''' <summary>
        ''' Insert assigns the next id as MAX(ID)+1 across DTB and SITE regardless of record type.
        ''' An existing maximum of 41 gives 42, and an empty scope gives 1 through DNz's default of
        ''' 0. Both commands share one ConnectionManager connection.
        ''' </summary>
        Protected Overloads Overrides Sub DataPortal_Insert()
          Using Cnm As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = Cnm.Connection.CreateSQLCommand
              cm.CommandText = New XElement("Script", _
              "SELECT MAX(ID) FROM velvatix_WBI_BUDGET WHERE DTB='", _DTB, "' AND SITE='", _SITE, "'").Value.Trim()
              _id = CInt(DNz(cm.ExecuteScalar(), 0)) + 1
            End Using
            ' Insert and update call the same stored procedure with the same parameters; the newly
            ' assigned _id must already be set when the parameters are built.
            Using cm As SqlCommand = Cnm.Connection.CreateSQLCommand
              cm.CommandType = CommandType.StoredProcedure
              cm.CommandText = "velvatix_BIV_InsertUpdate"
              AddInsertParameters(cm)
              cm.ExecuteNonQuery()
            End Using
          End Using
        End Sub

        ''' <summary>
        ''' Parameter set shared by insert and update. Strings are trimmed and Smart* values are
        ''' passed as DBValue. BudgetCode is not sent, and ENTRY_DATE is always today's date through
        ''' ToSunDate, so each update stamps the entry date again.
        ''' </summary>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@ID", _id)
            cm.Parameters.AddWithValue("@REC_TYPE", _REC_TYPE)
            cm.Parameters.AddWithValue("@WBS_ID", _wbsId.Trim)
            cm.Parameters.AddWithValue("@REFERENCE_NO", _referenceNo.Trim)
            cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
            cm.Parameters.AddWithValue("@APPR_STATUS", _apprStatus.Trim)
            cm.Parameters.AddWithValue("@APPR_DATE", _apprDate.DBValue)
            cm.Parameters.AddWithValue("@APPR_NOTES", _apprNotes.Trim)
            cm.Parameters.AddWithValue("@APPR_BY", _apprBy.Trim)
            cm.Parameters.AddWithValue("@EFFECTIVE_DATE", _effectiveDate.DBValue)
            cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
            cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
            cm.Parameters.AddWithValue("@TRANS_AMOUNT", _transAmount.DBValue)
            cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
            cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
            cm.Parameters.AddWithValue("@VALUE_1", _value1.DBValue)
            cm.Parameters.AddWithValue("@VALUE_2", _value2.DBValue)
            cm.Parameters.AddWithValue("@VALUE_3", _value3.DBValue)
            cm.Parameters.AddWithValue("@VALUE_4", _value4.DBValue)
            cm.Parameters.AddWithValue("@VALUE_5", _value5.DBValue)
            cm.Parameters.AddWithValue("@ANAL_B0", _analB0.Trim)
            cm.Parameters.AddWithValue("@ANAL_B1", _analB1.Trim)
            cm.Parameters.AddWithValue("@ANAL_B2", _analB2.Trim)
            cm.Parameters.AddWithValue("@ANAL_B3", _analB3.Trim)
            cm.Parameters.AddWithValue("@ANAL_B4", _analB4.Trim)
            cm.Parameters.AddWithValue("@ANAL_B5", _analB5.Trim)
            cm.Parameters.AddWithValue("@ANAL_B6", _analB6.Trim)
            cm.Parameters.AddWithValue("@ANAL_B7", _analB7.Trim)
            cm.Parameters.AddWithValue("@ANAL_B8", _analB8.Trim)
            cm.Parameters.AddWithValue("@ANAL_B9", _analB9.Trim)
            cm.Parameters.AddWithValue("@ENTRY_BY", _entryBy.Trim)
            cm.Parameters.AddWithValue("@ENTRY_DATE", Today.ToSunDate)
        End Sub

        ''' <summary>
        ''' Update reuses the insert parameters and procedure, identifying the row by the existing
        ''' Id.
        ''' </summary>
        Protected Overloads Overrides Sub DataPortal_Update()
          Using Cnm As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = Cnm.Connection.CreateSQLCommand
              cm.CommandType = CommandType.StoredProcedure
              cm.CommandText = "velvatix_BIV_InsertUpdate"
              AddInsertParameters(cm)
              cm.ExecuteNonQuery()
            End Using
          End Using
        End Sub

        ''' <summary>
        ''' Deletes this object's own row through the criteria path. The Integer Id is passed to the
        ''' String constructor of Criteria and converted back by CInt.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_id))
        End Sub

        ''' <summary>
        ''' Deletes by DTB, SITE and id, without a filter on REC_TYPE.
        ''' </summary>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
          Using Cnm As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = Cnm.Connection.CreateSQLCommand
              cm.CommandText = New XElement("Script", _
                  "DELETE velvatix_WBI_BUDGET WHERE DTB='", _DTB, "' AND SITE='", _SITE, _
                                                  "' AND ID='", criteria._id, _
                                                  "'").Value.Trim
              cm.ExecuteNonQuery()
            End Using
          End Using
        End Sub

        ''' <summary>
        ''' Invalidates the info-list cache after each data portal call that runs on the server. The
        ''' client-side cache is cleared separately in Save and DeleteFCA.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                FCAInfoList.InvalidateCache()
            End If
        End Sub


#End Region

#End Region

#Region "GenPart"
        ''' <summary>
        ''' Answers from the cached FCAInfoList rather than the database.
        ''' </summary>
        Public Shared Function Exists(ByVal pId As String) As Boolean
            Dim id As String = pId
            Dim info As BIVInfo = Nothing
            Return FCAInfoList.ContainsCode(id, info)
        End Function

        ''' <summary>
        ''' Counts matching rows directly in the database, using the current context's BE code and
        ''' site. A non-numeric id parses to 0 through TryParse, and any count above zero means
        ''' duplicated.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pId As String) As Boolean
            Dim keyId As Integer = 0
            Integer.TryParse(pId, keyId)
            Dim selectCount As New XElement("Script", _
                "SELECT COUNT(*) FROM velvatix_WBI_BUDGET WHERE DTB='", velvatix.Helper.Context.velvatixContext.CurrentBECode, _
                                                        "' AND SITE='", velvatix.Helper.Context.velvatixContext.MySite, _
                                                      "' AND ID='", keyId, _
                                                      "'")
            Return (SQLCommander.GetScalarInteger(selectCount.Value.Trim, "") > 0)
        End Function

        ''' <summary>
        ''' Returns the CloneFCA copy. newId is not applied; the copy's Id comes from MAX(ID)+1 at
        ''' insert.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return CloneFCA()
        End Function

        Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return New String() {"Create", "Amend", "Examine", "Delete", "Copy", "TransferIn", "TransferOut", "|", "Approve", "|", "Document"}
        End Function

        Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(FCA).ToString
        End Function

        Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return GetType(FCA).ToString.Leaf
        End Function

        Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return FCAInfoList.GetFCAInfoList
        End Function

#End Region

#Region "ICurrencyConvertable"
        Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
            Get
                Return "dummy"
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        ''' <summary>
        ''' Supplies the effective date to currency conversion, and SPeriod supplies the period, so
        ''' converter lookups follow the record's current values.
        ''' </summary>
        Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
            Return _effectiveDate
        End Function

        Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
            Return _period
        End Function

        Private _converter As ICurrencyConverter
        ''' <summary>
        ''' Gets a converter on first use and replaces it whenever the trimmed ConvCode no longer
        ''' matches the converter's currency code. A change of currency therefore forces a new
        ''' CNInfoList.GetConverter call on the next read.
        ''' </summary>
        Public ReadOnly Property CurrencyConverter() As ICurrencyConverter
            Get
                If _converter Is Nothing OrElse _convCode.Trim <> _converter.CurrencyCode.Trim Then
                    _converter = CNInfoList.GetConverter(_convCode, Me)
                End If
                Return _converter
            End Get
        End Property

        ''' <summary>
        ''' The change handler is attached only here, so the recalculations in FCA_PropertyChanged
        ''' run on objects that have passed through serialization, such as portal results and CSLA
        ''' clones.
        ''' </summary>
        Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.OnDeserialized(context)
            AddHandler PropertyChanged, AddressOf FCA_PropertyChanged
        End Sub

        ''' <summary>
        ''' Keeps the derived fields consistent after each property change. Except for Period, it
        ''' writes backing fields directly, so most recalculations raise no further change events.
        ''' Any exception is logged and swallowed, leaving fields updated only as far as the code
        ''' got.
        ''' </summary>
        Private Sub FCA_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Try
                Select Case e.PropertyName
                    Case "EffectiveDate"
                        ' Derives the period from the new effective date. The resulting "Period"
                        ' change has no case here.
                        Period = _effectiveDate.Date.ToSunPeriod
                    Case "ConvCode"
                        ' A new currency restarts the entry with the default rate and both amounts
                        ' zero.
                        _convRate = Math.Abs(CurrencyConverter.DefaultRate)
                        _amount.Float = 0
                        _transAmount.Float = 0
                    Case "TransAmount"
                        ' Rounds again with the current currency code, then derives the base
                        ' amount from the transaction amount and the rate.
                        _transAmount.Float = AmountExtension.RoundOA(_transAmount.Float, _convCode)
                        _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)
                    Case "ConvRate"
                        ' When only the base amount is filled, a rate change recomputes the
                        ' transaction amount; otherwise the base amount follows the transaction
                        ' amount.
                        If _amount.Float <> 0 AndAlso _transAmount.Float = 0 Then
                            _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                        Else
                            _amount.Float = CurrencyConverter.Convert2BaseAmount(_transAmount.Float, ConvRate)
                        End If
                    Case "Amount"
                        ' With no transaction amount, derives it from Amount. With both present,
                        ' the rate is recalculated from the pair and neither amount changes.
                        If _transAmount.Float = 0 Then
                            ' Following statement used when user wants to work based on amount
                            _transAmount.Float = CurrencyConverter.Convert2OtherAmount(_amount.Float, ConvRate)
                        Else
                            _convRate = Math.Abs(CurrencyConverter.SpotRate(_amount.Float, _transAmount.Float))
                        End If
                End Select
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub

#End Region

#Region "Status"
        ''' <summary>
        ''' Guard for callers before editing: the status "Approved" stops with a business rule
        ''' error.
        ''' </summary>
        Public Sub CheckStatusBeforeEditing()
            If _apprStatus = "Approved" Then
                ExceptionThower.BusinessRuleStop("Item has been approved. You can not edit it anymore")
            End If
        End Sub
        ''' <summary>
        ''' Rejects a second approval. Under a record lock it stamps status, today's date, the
        ''' current user and the notes, then calls MarkDirty so Save does not throw NOTDIRTY. The
        ''' Finally releases the lock even when Save fails, and a lock held elsewhere produces an
        ''' error naming its holder.
        ''' </summary>
        Public Sub Approve(ByVal pNotes As String)
            If _apprStatus = "Approved" Then
                ExceptionThower.BusinessRuleStop("Item has been approved already")
                Exit Sub
            End If
            Dim LockedBy As String = String.Empty
            If LOCK.LockObject(Me, LockedBy) Then
                _apprStatus = "Approved"
                _apprDate.Text = Today.ToSunDate
                _apprBy = Context.velvatixContext.CurrentUserCode
                Try
                    _apprNotes = pNotes
                    MarkDirty()
                    Save()
                Finally
                    LOCK.UnLock(Me)
                End Try
            Else
                ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", LockedBy)
            End If
        End Sub
        ''' <summary>
        ''' Reverses approval using the same locking pattern: status is emptied and notes become
        ''' "Clear". Date and user are still stamped with today and the current user, so the
        ''' clearing itself is recorded.
        ''' </summary>
        Public Sub ZClear()
            Dim LockedBy As String = String.Empty
            If LOCK.LockObject(Me, LockedBy) Then
                _apprStatus = String.Empty
                _apprDate.Text = Today.ToSunDate
                _apprBy = Context.velvatixContext.CurrentUserCode
                Try
                    _apprNotes = "Clear"
                    MarkDirty()
                    Save()
                Finally
                    LOCK.UnLock(Me)
                End Try
            Else
                ExceptionThower.BusinessRuleStop("Record is locked for editing by {0}. Please wait until he/she finish", LockedBy)
            End If
        End Sub
#End Region

#Region "IdocLink"
        ''' <summary>
        ''' Document-link key is the reference number, paired with the fixed transaction type "FCA".
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return _referenceNo
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return "FCA"
        End Function
#End Region

#Region "Criteria"
        ''' <summary>
        ''' Carries the integer key through the data portal. pId is converted with CInt, so a
        ''' non-numeric string throws instead of defaulting, unlike the TryParse in KeyDuplicated.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _id As Integer
            Public Sub New(ByVal pId As String)
                _id = CInt(pId)
            End Sub
        End Class
#End Region

    End Class
End Namespace
