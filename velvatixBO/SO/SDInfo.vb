' Holds the read-only settings of one sales transaction type, keyed by its trans type code and
' unpacked from a single stored row. Fetch reads KEY_FIELDS, LOOKUP and the packed PSM_DATA text,
' pulling each setting out by a field-name key through ClassSchema(Of SD) and trimming it. The
' properties then return those strings as they were loaded, or turn them into Booleans and
' integers. Helper methods build on the loaded state: the mail profile lookups weigh this type's
' own code against the SOBDInfo defaults, NeedMInHeader and NeedMInDetail map analysis categories
' M0 to M9 to their flags, and GetCalculationCodes resolves the twenty calculation slots into
' CDInfo objects through CDInfoList. Instances come only from the shared factories, GetSDInfo for
' a data row or EmptSDInfo for a blank one, and no member changes them afterwards.
Imports velvatix.Helper
Imports velvatix.Helper.StrUtilities
Imports velvatix.BO.Mail
Imports velvatix.BO.PB
Imports velvatix.BO.BusinessRules

Namespace SO

    ''' <summary>
    ''' Marked serializable, as CSLA requires of its business objects so they can be cloned or
    ''' passed through its data portal; any field added here must be of a serializable type.
    ''' </summary>
    <Serializable()> _
    Public Class SDInfo
        Inherits Csla.ReadOnlyBase(Of SDInfo)
        Implements velvatix.Helper.IInfo
        Implements IComparable

#Region " Business Methods "

        ''' <summary>
        ''' Mail profile codes for the verify, reject and release steps as stored on this
        ''' transaction type; the Get...MailProfile methods decide through Nz whether to use them or
        ''' the shared default.
        ''' </summary>
        Private _verifyMail As String = String.Empty
        Private _rejectMail As String = String.Empty
        Private _releaseMail As String = String.Empty
        ''' <summary>
        ''' Returns only this type's own code, without the SOBDInfo default that
        ''' GetVerifyMailProfile weighs against it.
        ''' </summary>
        Public ReadOnly Property VerifyMail() As String
            Get
                Return _verifyMail
            End Get
        End Property
        Public ReadOnly Property RejectMail() As String
            Get
                Return _rejectMail
            End Get
        End Property
        Public ReadOnly Property ReleaseMail() As String
            Get
                Return _releaseMail
            End Get
        End Property
        ''' <summary>
        ''' Nz picks between this type's own _verifyMail code and the VerifyMail default of
        ''' SOBDInfo.GetBDInfo(False), and the chosen code is looked up in MCDInfoList. Because
        ''' arguments are evaluated before Nz runs, GetBDInfo is called on every call, even when
        ''' this type has its own code.
        ''' </summary>
        Public Function GetVerifyMailProfile() As velvatix.BO.Mail.MCDInfo
            Dim mailProfile As String = Nz(_verifyMail, SOBDInfo.GetBDInfo(False).VerifyMail)
            Return MCDInfoList.GetMCDInfo(mailProfile)
        End Function
        ''' <summary>
        ''' Same steps as GetVerifyMailProfile, for the rejection profile, with SOBDInfo's
        ''' RejectMail as the alternative.
        ''' </summary>
        Public Function GetRejectMailProfile() As velvatix.BO.Mail.MCDInfo
            Dim mailProfile As String = Nz(_rejectMail, SOBDInfo.GetBDInfo(False).RejectMail)
            Return MCDInfoList.GetMCDInfo(mailProfile)
        End Function
        ''' <summary>
        ''' Same steps again, for the release profile, with SOBDInfo's ReleaseMail as the
        ''' alternative.
        ''' </summary>
        Public Function GetReleaseMailProfile() As velvatix.BO.Mail.MCDInfo
            Dim mailProfile As String = Nz(_releaseMail, SOBDInfo.GetBDInfo(False).ReleaseMail)
            Return MCDInfoList.GetMCDInfo(mailProfile)
        End Function

        ''' <summary>
        ''' Trans type code from the row's KEY_FIELDS, trimmed. It serves as the identity value
        ''' (GetIdValue), the sort key (CompareTo) and the IInfo Code, so all three always agree.
        ''' </summary>
        Private _transType As String = String.Empty
        ''' <summary>
        ''' DataObjectField(True, False) tells data-bound components through System.ComponentModel
        ''' metadata that TransType is the primary key and not an identity column.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property TransType() As String
            Get
                Return _transType
            End Get
        End Property

        ''' <summary>
        ''' The IInfo code is the trans type itself, so generic code working through IInfo keys on
        ''' the same value as TransType.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
            Get
                Return _TransType
            End Get
        End Property
        ''' <summary>
        ''' Always empty for this type; the row's LOOKUP column is exposed through Dag instead.
        ''' </summary>
        Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
            Get
                Return String.Empty
            End Get
        End Property

        Private _descriptn As String = String.Empty
        ''' <summary>
        ''' Descriptn and the IInfo Description property both return the same trimmed description
        ''' field.
        ''' </summary>
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property

        ''' <summary>
        ''' Defaults to "D", but only instances made by EmptSDInfo keep that default; Fetch
        ''' overwrites it with the stored value, which may be empty.
        ''' </summary>
        Private _credDeb As String = "D"
        Public ReadOnly Property CredDeb() As String
            Get
                Return _credDeb
            End Get
        End Property
        ''' <summary>
        ''' Derived from CredDeb, ignoring case and surrounding spaces: "D" gives "I", anything else
        ''' gives "R", including "C" or an empty value. Example: a stored " d " trims and
        ''' upper-cases to "D" and returns "I"; an empty stored value returns "R".
        ''' </summary>
        Public ReadOnly Property Rid() As String
            Get
                Return If(_credDeb.Trim.ToUpper = "D", "I", "R")
            End Get
        End Property
        Private _updateStock As String = String.Empty
        ''' <summary>
        ''' True only for "Y" in any case. The comparison itself does not trim, but Fetch has
        ''' already trimmed the value, so a stored " y " still counts.
        ''' </summary>
        Public ReadOnly Property UpdateStock() As Boolean
            Get
                Return _updateStock.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Private _manualNos As String = String.Empty
        ''' <summary>
        ''' Returned as the trimmed text from PSM_DATA; this class puts no interpretation on the
        ''' code.
        ''' </summary>
        Public ReadOnly Property ManualNos() As String
            Get
                Return _manualNos
            End Get
        End Property
        Private _quotationExpiryDays As String = String.Empty
        ''' <summary>
        ''' CInt converts the stored text after Nz weighs it against the alternative "0". A stored
        ''' "30" gives 30, while text CInt cannot convert, such as "abc", raises an
        ''' InvalidCastException at the moment this property is read, not while loading.
        ''' </summary>
        Public ReadOnly Property QuotationExpiryDays() As Integer
            Get
                Return CInt(Nz(_quotationExpiryDays, "0"))
            End Get
        End Property
        Private _enterDelDueDate As String = String.Empty
        Public ReadOnly Property EnterDelDueDate() As String
            Get
                Return _enterDelDueDate
            End Get
        End Property
        Private _enterPmtDate As String = String.Empty
        Public ReadOnly Property EnterPmtDate() As String
            Get
                Return _enterPmtDate
            End Get
        End Property
        Private _accntPerLine As String = String.Empty
        ''' <summary>
        ''' True only for "Y" in any case, following the same rule as UpdateStock.
        ''' </summary>
        Public ReadOnly Property AccntPerLine() As Boolean
            Get
                Return _accntPerLine.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Private _assetCodePerLine As String = String.Empty
        Public ReadOnly Property AssetCodePerLine As Boolean 'Must be used with AccntPerLine and Must be Pasted in Detail Analysis
            Get
                Return _assetCodePerLine.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Private _priceBaseDate As String = String.Empty
        ''' <summary>
        ''' Like most settings here, returned exactly as loaded and trimmed; any parsing into a date
        ''' rule is left to the callers.
        ''' </summary>
        Public ReadOnly Property PriceBaseDate() As String
            Get
                Return _priceBaseDate
            End Get
        End Property
        Private _seqCode As String = String.Empty
        Public ReadOnly Property SeqCode() As String
            Get
                Return _seqCode
            End Get
        End Property
        Private _invInterface As String = String.Empty
        Public ReadOnly Property InvInterface() As String
            Get
                Return _invInterface
            End Get
        End Property
        Private _stkInterface As String = String.Empty
        Public ReadOnly Property StkInterface() As String
            Get
                Return _stkInterface
            End Get
        End Property
        ''' <summary>
        ''' First of twenty calculation code slots, Cal01 to Cal20. GetCalculationCodes walks them
        ''' in this numeric order and skips empty ones, so the slot a code sits in decides its
        ''' position in the resulting calculation list.
        ''' </summary>
        Private _cal01 As String = String.Empty
        Public ReadOnly Property Cal01() As String
            Get
                Return _cal01
            End Get
        End Property
        Private _cal02 As String = String.Empty
        Public ReadOnly Property Cal02() As String
            Get
                Return _cal02
            End Get
        End Property
        Private _cal03 As String = String.Empty
        Public ReadOnly Property Cal03() As String
            Get
                Return _cal03
            End Get
        End Property
        Private _cal04 As String = String.Empty
        Public ReadOnly Property Cal04() As String
            Get
                Return _cal04
            End Get
        End Property
        Private _cal05 As String = String.Empty
        Public ReadOnly Property Cal05() As String
            Get
                Return _cal05
            End Get
        End Property
        Private _cal06 As String = String.Empty
        Public ReadOnly Property Cal06() As String
            Get
                Return _cal06
            End Get
        End Property
        Private _cal07 As String = String.Empty
        Public ReadOnly Property Cal07() As String
            Get
                Return _cal07
            End Get
        End Property
        Private _cal08 As String = String.Empty
        Public ReadOnly Property Cal08() As String
            Get
                Return _cal08
            End Get
        End Property
        Private _cal09 As String = String.Empty
        Public ReadOnly Property Cal09() As String
            Get
                Return _cal09
            End Get
        End Property
        Private _cal10 As String = String.Empty
        Public ReadOnly Property Cal10() As String
            Get
                Return _cal10
            End Get
        End Property
        Private _cal11 As String = String.Empty
        Public ReadOnly Property Cal11() As String
            Get
                Return _cal11
            End Get
        End Property
        Private _cal12 As String = String.Empty
        Public ReadOnly Property Cal12() As String
            Get
                Return _cal12
            End Get
        End Property
        Private _cal13 As String = String.Empty
        Public ReadOnly Property Cal13() As String
            Get
                Return _cal13
            End Get
        End Property
        Private _cal14 As String = String.Empty
        Public ReadOnly Property Cal14() As String
            Get
                Return _cal14
            End Get
        End Property
        Private _cal15 As String = String.Empty
        Public ReadOnly Property Cal15() As String
            Get
                Return _cal15
            End Get
        End Property
        Private _cal16 As String = String.Empty
        Public ReadOnly Property Cal16() As String
            Get
                Return _cal16
            End Get
        End Property
        Private _cal17 As String = String.Empty
        Public ReadOnly Property Cal17() As String
            Get
                Return _cal17
            End Get
        End Property
        Private _cal18 As String = String.Empty
        Public ReadOnly Property Cal18() As String
            Get
                Return _cal18
            End Get
        End Property
        Private _cal19 As String = String.Empty
        Public ReadOnly Property Cal19() As String
            Get
                Return _cal19
            End Get
        End Property
        Private _cal20 As String = String.Empty
        Public ReadOnly Property Cal20() As String
            Get
                Return _cal20
            End Get
        End Property
        'CAL2.CodeDescrOverride
        Private _cal01Override As String = String.Empty
        ''' <summary>
        ''' Per-slot override settings loaded alongside Cal01 to Cal20; this class only stores and
        ''' returns them, and GetCalculationCodes does not read them.
        ''' </summary>
        Public ReadOnly Property Cal01Override() As String
            Get
                Return _cal01Override
            End Get
        End Property
        Private _cal02Override As String = String.Empty
        Public ReadOnly Property Cal02Override() As String
            Get
                Return _cal02Override
            End Get
        End Property
        Private _cal03Override As String = String.Empty
        Public ReadOnly Property Cal03Override() As String
            Get
                Return _cal03Override
            End Get
        End Property
        Private _cal04Override As String = String.Empty
        Public ReadOnly Property Cal04Override() As String
            Get
                Return _cal04Override
            End Get
        End Property
        Private _cal05Override As String = String.Empty
        Public ReadOnly Property Cal05Override() As String
            Get
                Return _cal05Override
            End Get
        End Property
        Private _cal06Override As String = String.Empty
        Public ReadOnly Property Cal06Override() As String
            Get
                Return _cal06Override
            End Get
        End Property
        Private _cal07Override As String = String.Empty
        Public ReadOnly Property Cal07Override() As String
            Get
                Return _cal07Override
            End Get
        End Property
        Private _cal08Override As String = String.Empty
        Public ReadOnly Property Cal08Override() As String
            Get
                Return _cal08Override
            End Get
        End Property
        Private _cal09Override As String = String.Empty
        Public ReadOnly Property Cal09Override() As String
            Get
                Return _cal09Override
            End Get
        End Property
        Private _cal10Override As String = String.Empty
        Public ReadOnly Property Cal10Override() As String
            Get
                Return _cal10Override
            End Get
        End Property
        Private _cal11Override As String = String.Empty
        Public ReadOnly Property Cal11Override() As String
            Get
                Return _cal11Override
            End Get
        End Property
        Private _cal12Override As String = String.Empty
        Public ReadOnly Property Cal12Override() As String
            Get
                Return _cal12Override
            End Get
        End Property
        Private _cal13Override As String = String.Empty
        Public ReadOnly Property Cal13Override() As String
            Get
                Return _cal13Override
            End Get
        End Property
        Private _cal14Override As String = String.Empty
        Public ReadOnly Property Cal14Override() As String
            Get
                Return _cal14Override
            End Get
        End Property
        Private _cal15Override As String = String.Empty
        Public ReadOnly Property Cal15Override() As String
            Get
                Return _cal15Override
            End Get
        End Property
        Private _cal16Override As String = String.Empty
        Public ReadOnly Property Cal16Override() As String
            Get
                Return _cal16Override
            End Get
        End Property
        Private _cal17Override As String = String.Empty
        Public ReadOnly Property Cal17Override() As String
            Get
                Return _cal17Override
            End Get
        End Property
        Private _cal18Override As String = String.Empty
        Public ReadOnly Property Cal18Override() As String
            Get
                Return _cal18Override
            End Get
        End Property
        Private _cal19Override As String = String.Empty
        Public ReadOnly Property Cal19Override() As String
            Get
                Return _cal19Override
            End Get
        End Property
        Private _cal20Override As String = String.Empty
        Public ReadOnly Property Cal20Override() As String
            Get
                Return _cal20Override
            End Get
        End Property

        Private _creditBalValue As String = String.Empty
        Public ReadOnly Property CreditBalValue() As String
            Get
                Return _creditBalValue
            End Get
        End Property
        Private _salesQtyCode As String = String.Empty
        ''' <summary>
        ''' Returned as text, unlike SalesVolumeCode and CogsCode, which convert their stored text
        ''' to integers.
        ''' </summary>
        Public ReadOnly Property SalesQtyCode() As String
            Get
                Return _salesQtyCode
            End Get
        End Property
        Private _salesQtyCode2 As String = String.Empty
        Public ReadOnly Property SalesQtyCode2() As String
            Get
                Return _salesQtyCode2
            End Get
        End Property
        Private _salesVolumeCode As String = String.Empty
        ''' <summary>
        ''' Stored as text and converted on every read with the ToInteger extension, so a change in
        ''' the stored value format shows up here rather than in Fetch.
        ''' </summary>
        Public ReadOnly Property SalesVolumeCode() As Integer
            Get
                Return _salesVolumeCode.ToInteger
            End Get
        End Property
        Private _cogsCode As String = String.Empty
        ''' <summary>
        ''' Same on-read conversion as SalesVolumeCode.
        ''' </summary>
        Public ReadOnly Property CogsCode() As Integer
            Get
                Return _cogsCode.ToInteger
            End Get
        End Property

        ''' <summary>
        ''' Header analysis flags for categories M0 to M9. Each is True when its stored text,
        ''' trimmed and upper-cased, equals "Y"; NeedMInHeader selects among them by category name.
        ''' </summary>
        Private _hAnalM0 As String = String.Empty
        Public ReadOnly Property HAnalM0() As Boolean
            Get
                Return _hAnalM0.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM1 As String = String.Empty
        Public ReadOnly Property HAnalM1() As Boolean
            Get
                Return _hAnalM1.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM2 As String = String.Empty
        Public ReadOnly Property HAnalM2() As Boolean
            Get
                Return _hAnalM2.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM3 As String = String.Empty
        Public ReadOnly Property HAnalM3() As Boolean
            Get
                Return _hAnalM3.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM4 As String = String.Empty
        Public ReadOnly Property HAnalM4() As Boolean
            Get
                Return _hAnalM4.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM5 As String = String.Empty
        Public ReadOnly Property HAnalM5() As Boolean
            Get
                Return _hAnalM5.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM6 As String = String.Empty
        Public ReadOnly Property HAnalM6() As Boolean
            Get
                Return _hAnalM6.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM7 As String = String.Empty
        Public ReadOnly Property HAnalM7() As Boolean
            Get
                Return _hAnalM7.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM8 As String = String.Empty
        Public ReadOnly Property HAnalM8() As Boolean
            Get
                Return _hAnalM8.Trim.ToUpper = "Y"
            End Get
        End Property
        Private _hAnalM9 As String = String.Empty
        Public ReadOnly Property HAnalM9() As Boolean
            Get
                Return _hAnalM9.Trim.ToUpper = "Y"
            End Get
        End Property

        ''' <summary>
        ''' Detail analysis flags for M0 to M9, read by NeedMInDetail. These upper-case before
        ''' trimming while the header flags trim first; both orders give the same result.
        ''' </summary>
        Private _dAnalM0 As String = String.Empty
        Public ReadOnly Property DAnalM0() As Boolean
            Get
                Return _dAnalM0.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM1 As String = String.Empty
        Public ReadOnly Property DAnalM1() As Boolean
            Get
                Return _dAnalM1.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM2 As String = String.Empty
        Public ReadOnly Property DAnalM2() As Boolean
            Get
                Return _dAnalM2.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM3 As String = String.Empty
        Public ReadOnly Property DAnalM3() As Boolean
            Get
                Return _dAnalM3.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM4 As String = String.Empty
        Public ReadOnly Property DAnalM4() As Boolean
            Get
                Return _dAnalM4.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM5 As String = String.Empty
        Public ReadOnly Property DAnalM5() As Boolean
            Get
                Return _dAnalM5.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM6 As String = String.Empty
        Public ReadOnly Property DAnalM6() As Boolean
            Get
                Return _dAnalM6.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM7 As String = String.Empty
        Public ReadOnly Property DAnalM7() As Boolean
            Get
                Return _dAnalM7.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM8 As String = String.Empty
        Public ReadOnly Property DAnalM8() As Boolean
            Get
                Return _dAnalM8.ToUpper.Trim = "Y"
            End Get
        End Property
        Private _dAnalM9 As String = String.Empty
        Public ReadOnly Property DAnalM9() As Boolean
            Get
                Return _dAnalM9.ToUpper.Trim = "Y"
            End Get
        End Property

        ''' <summary>
        ''' Holds the row's LOOKUP column, trimmed; it is not one of the settings packed into
        ''' PSM_DATA.
        ''' </summary>
        Private _dag As String = String.Empty
        Public ReadOnly Property Dag() As String
            Get
                Return _dag
            End Get
        End Property

        Private _reportTemplate As String = String.Empty
        Public ReadOnly Property ReportTemplate() As String
            Get
                Return _reportTemplate
            End Get
        End Property

        ''' <summary>
        ''' Supplies the trans type as the identity value that CSLA's base class asks for when
        ''' identifying this object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _transType
        End Function
        ''' <summary>
        ''' Orders by trans type using VB string comparison against the argument's ToString text, so
        ''' a bare code string can be passed as well. Case sensitivity follows the Option Compare
        ''' setting, and a Nothing argument throws on ToString. Example: this type "QT" against "SO"
        ''' returns -1, and against "QT" falls through both tests to 0.
        ''' </summary>
        Public Function CompareTo(ByVal transType As Object) As Integer Implements System.IComparable.CompareTo
            If _TransType < transType.ToString Then Return -1
            If _TransType > transType.ToString Then Return 1
            Return 0
        End Function

        ''' <summary>
        ''' Delegates to the shared SDInfoList.InvalidateCache; it does not change the values held
        ''' by this instance.
        ''' </summary>
        Public Sub InvalidateCache()
            SDInfoList.InvalidateCache()
        End Sub
        ''' <summary>
        ''' Tells whether analysis category MCategory must be given on the header. Names are matched
        ''' exactly and case-sensitively, so "m3" or "M10" returns False. Example: with _hAnalM3
        ''' stored as "y", NeedMInHeader("M3") returns True.
        ''' </summary>
        Public Function NeedMInHeader(ByVal MCategory As String) As Boolean
            ' Exact, case-sensitive match on the trans type; because this test comes before the
            ' category lookup, SYSTM returns False whatever its stored flags say.
            If (_TransType = "SYSTM") Then Return False
            Select Case MCategory
                Case "M0"
                    Return HAnalM0
                Case "M1"
                    Return HAnalM1
                Case "M2"
                    Return HAnalM2
                Case "M3"
                    Return HAnalM3
                Case "M4"
                    Return HAnalM4
                Case "M5"
                    Return HAnalM5
                Case "M6"
                    Return HAnalM6
                Case "M7"
                    Return HAnalM7
                Case "M8"
                    Return HAnalM8
                Case "M9"
                    Return HAnalM9
                Case Else
                    Return False
            End Select
        End Function
        ''' <summary>
        ''' Detail-line counterpart of NeedMInHeader: the same SYSTM rule and category names, but it
        ''' reads the DAnalM flags.
        ''' </summary>
        Public Function NeedMInDetail(ByVal MCategory As String) As Boolean
            If (_TransType = "SYSTM") Then Return False
            Select Case MCategory
                Case "M0"
                    Return DAnalM0
                Case "M1"
                    Return DAnalM1
                Case "M2"
                    Return DAnalM2
                Case "M3"
                    Return DAnalM3
                Case "M4"
                    Return DAnalM4
                Case "M5"
                    Return DAnalM5
                Case "M6"
                    Return DAnalM6
                Case "M7"
                    Return DAnalM7
                Case "M8"
                    Return DAnalM8
                Case "M9"
                    Return DAnalM9
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Resolves each non-empty slot from Cal01 to Cal20 through CDInfoList.GetCDInfo, in slot
        ''' order. Empty slots are skipped, and a code repeated in two slots is added twice.
        ''' Example: Cal01 = "DISC", Cal02 empty and Cal03 = "TAX" give a two-item list, DISC then
        ''' TAX. With every slot empty the result is an empty list, not Nothing.
        ''' </summary>
        Public Function GetCalculationCodes() As List(Of PB.CDInfo) 'Used by Sales quotation Calculations
            Dim list As New List(Of PB.CDInfo)
            If Not String.IsNullOrEmpty(Cal01) Then list.Add(CDInfoList.GetCDInfo(Cal01))
            If Not String.IsNullOrEmpty(Cal02) Then list.Add(CDInfoList.GetCDInfo(Cal02))
            If Not String.IsNullOrEmpty(Cal03) Then list.Add(CDInfoList.GetCDInfo(Cal03))
            If Not String.IsNullOrEmpty(Cal04) Then list.Add(CDInfoList.GetCDInfo(Cal04))
            If Not String.IsNullOrEmpty(Cal05) Then list.Add(CDInfoList.GetCDInfo(Cal05))
            If Not String.IsNullOrEmpty(Cal06) Then list.Add(CDInfoList.GetCDInfo(Cal06))
            If Not String.IsNullOrEmpty(Cal07) Then list.Add(CDInfoList.GetCDInfo(Cal07))
            If Not String.IsNullOrEmpty(Cal08) Then list.Add(CDInfoList.GetCDInfo(Cal08))
            If Not String.IsNullOrEmpty(Cal09) Then list.Add(CDInfoList.GetCDInfo(Cal09))
            If Not String.IsNullOrEmpty(Cal10) Then list.Add(CDInfoList.GetCDInfo(Cal10))
            If Not String.IsNullOrEmpty(Cal11) Then list.Add(CDInfoList.GetCDInfo(Cal11))
            If Not String.IsNullOrEmpty(Cal12) Then list.Add(CDInfoList.GetCDInfo(Cal12))
            If Not String.IsNullOrEmpty(Cal13) Then list.Add(CDInfoList.GetCDInfo(Cal13))
            If Not String.IsNullOrEmpty(Cal14) Then list.Add(CDInfoList.GetCDInfo(Cal14))
            If Not String.IsNullOrEmpty(Cal15) Then list.Add(CDInfoList.GetCDInfo(Cal15))
            If Not String.IsNullOrEmpty(Cal16) Then list.Add(CDInfoList.GetCDInfo(Cal16))
            If Not String.IsNullOrEmpty(Cal17) Then list.Add(CDInfoList.GetCDInfo(Cal17))
            If Not String.IsNullOrEmpty(Cal18) Then list.Add(CDInfoList.GetCDInfo(Cal18))
            If Not String.IsNullOrEmpty(Cal19) Then list.Add(CDInfoList.GetCDInfo(Cal19))
            If Not String.IsNullOrEmpty(Cal20) Then list.Add(CDInfoList.GetCDInfo(Cal20))
            Return list
        End Function
        Public Function GetExcelCalculationCodes() As List(Of PB.CDInfo) 'Used by Sales quotation Calculations
            ' Keeps only the calculation codes whose Formula equals "Excel" in any case. Distinct
            ' then removes repeats using CDInfo's own equality, so a code used in two slots
            ' appears once only if its two CDInfo objects compare equal.
            Return GetCalculationCodes().Where(Function(info) info.Formula.Equals("Excel", StringComparison.OrdinalIgnoreCase)).Distinct.ToList
        End Function

        ''' <summary>
        ''' Friend factory, so only code in this assembly can build an instance from a data row; all
        ''' loading happens in Fetch, called by the private constructor.
        ''' </summary>
        Friend Shared Function GetSDInfo(ByVal dr As velvatix_RFMSC) As SDInfo 'ReturnType
            Return New SDInfo(dr)
        End Function
        Private Sub New(ByVal dr As velvatix_RFMSC)
            Fetch(dr)
        End Sub

        ''' <summary>
        ''' Sets only the trans type; every other field keeps its declared default.
        ''' </summary>
        Private Sub New(ByVal TransType As String)
            _transType = TransType
        End Sub
        ''' <summary>
        ''' Builds a placeholder that carries only a trans type, empty unless one is given. Its
        ''' flags are False, its calculation lists are empty, and Rid returns "I" because CredDeb
        ''' keeps its "D" default.
        ''' </summary>
        Public Shared Function EmptSDInfo(Optional ByVal TransType As String = "") As SDInfo 'ReturnType
            Return New SDInfo(TransType)
        End Function

        ''' <summary>
        ''' Loads the object from one row: the trans type from KEY_FIELDS, Dag from LOOKUP, and
        ''' every other setting from the packed PSM_DATA text through ClassSchema(Of SD), each value
        ''' trimmed. A new property needs its own line here, or it keeps its declared default.
        ''' </summary>
        Private Sub Fetch(ByVal dr As velvatix_RFMSC)
            _transType = dr.KEY_FIELDS.Trim
            _dag = dr.LOOKUP.Trim

            ' Only trailing spaces are removed from the packed text; leading characters are passed
            ' to GetSubData untouched.
            Dim psmData As String = dr.PSM_DATA.TrimEnd

            ' Keys are plain strings passed to GetSubData exactly as written, so the compiler does
            ' not check them against the names in the SD schema; a typo here is not caught when
            ' building.
            _descriptn = ClassSchema(Of SD).GetSubData("_descriptn", psmData).Trim
            _credDeb = ClassSchema(Of SD).GetSubData("_credDeb", psmData).Trim
            _updateStock = ClassSchema(Of SD).GetSubData("_updateStock", psmData).Trim
            _manualNos = ClassSchema(Of SD).GetSubData("_manualNos", psmData).Trim
            _quotationExpiryDays = ClassSchema(Of SD).GetSubData("_quotationExpiryDays", psmData).Trim
            _enterDelDueDate = ClassSchema(Of SD).GetSubData("_enterDelDueDate", psmData).Trim
            _enterPmtDate = ClassSchema(Of SD).GetSubData("_enterPmtDate", psmData).Trim
            _accntPerLine = ClassSchema(Of SD).GetSubData("_accntPerLine", psmData).Trim
            _priceBaseDate = ClassSchema(Of SD).GetSubData("_priceBaseDate", psmData).Trim
            _seqCode = ClassSchema(Of SD).GetSubData("_seqCode", psmData).Trim
            _invInterface = ClassSchema(Of SD).GetSubData("_invInterface", psmData).Trim
            _stkInterface = ClassSchema(Of SD).GetSubData("_stkInterface", psmData).Trim

            ' The twenty calculation slots that GetCalculationCodes turns into CDInfo objects.
            _cal01 = ClassSchema(Of SD).GetSubData("_cal01", psmData).Trim
            _cal02 = ClassSchema(Of SD).GetSubData("_cal02", psmData).Trim
            _cal03 = ClassSchema(Of SD).GetSubData("_cal03", psmData).Trim
            _cal04 = ClassSchema(Of SD).GetSubData("_cal04", psmData).Trim
            _cal05 = ClassSchema(Of SD).GetSubData("_cal05", psmData).Trim
            _cal06 = ClassSchema(Of SD).GetSubData("_cal06", psmData).Trim
            _cal07 = ClassSchema(Of SD).GetSubData("_cal07", psmData).Trim
            _cal08 = ClassSchema(Of SD).GetSubData("_cal08", psmData).Trim
            _cal09 = ClassSchema(Of SD).GetSubData("_cal09", psmData).Trim
            _cal10 = ClassSchema(Of SD).GetSubData("_cal10", psmData).Trim
            _cal11 = ClassSchema(Of SD).GetSubData("_cal11", psmData).Trim
            _cal12 = ClassSchema(Of SD).GetSubData("_cal12", psmData).Trim
            _cal13 = ClassSchema(Of SD).GetSubData("_cal13", psmData).Trim
            _cal14 = ClassSchema(Of SD).GetSubData("_cal14", psmData).Trim
            _cal15 = ClassSchema(Of SD).GetSubData("_cal15", psmData).Trim
            _cal16 = ClassSchema(Of SD).GetSubData("_cal16", psmData).Trim
            _cal17 = ClassSchema(Of SD).GetSubData("_cal17", psmData).Trim
            _cal18 = ClassSchema(Of SD).GetSubData("_cal18", psmData).Trim
            _cal19 = ClassSchema(Of SD).GetSubData("_cal19", psmData).Trim
            _cal20 = ClassSchema(Of SD).GetSubData("_cal20", psmData).Trim

            ' Override settings for the same twenty slots; they are loaded here but no method in
            ' this class uses them.
            _cal01Override = ClassSchema(Of SD).GetSubData("_cal01Override", psmData).Trim
            _cal02Override = ClassSchema(Of SD).GetSubData("_cal02Override", psmData).Trim
            _cal03Override = ClassSchema(Of SD).GetSubData("_cal03Override", psmData).Trim
            _cal04Override = ClassSchema(Of SD).GetSubData("_cal04Override", psmData).Trim
            _cal05Override = ClassSchema(Of SD).GetSubData("_cal05Override", psmData).Trim
            _cal06Override = ClassSchema(Of SD).GetSubData("_cal06Override", psmData).Trim
            _cal07Override = ClassSchema(Of SD).GetSubData("_cal07Override", psmData).Trim
            _cal08Override = ClassSchema(Of SD).GetSubData("_cal08Override", psmData).Trim
            _cal09Override = ClassSchema(Of SD).GetSubData("_cal09Override", psmData).Trim
            _cal10Override = ClassSchema(Of SD).GetSubData("_cal10Override", psmData).Trim
            _cal11Override = ClassSchema(Of SD).GetSubData("_cal11Override", psmData).Trim
            _cal12Override = ClassSchema(Of SD).GetSubData("_cal12Override", psmData).Trim
            _cal13Override = ClassSchema(Of SD).GetSubData("_cal13Override", psmData).Trim
            _cal14Override = ClassSchema(Of SD).GetSubData("_cal14Override", psmData).Trim
            _cal15Override = ClassSchema(Of SD).GetSubData("_cal15Override", psmData).Trim
            _cal16Override = ClassSchema(Of SD).GetSubData("_cal16Override", psmData).Trim
            _cal17Override = ClassSchema(Of SD).GetSubData("_cal17Override", psmData).Trim
            _cal18Override = ClassSchema(Of SD).GetSubData("_cal18Override", psmData).Trim
            _cal19Override = ClassSchema(Of SD).GetSubData("_cal19Override", psmData).Trim
            _cal20Override = ClassSchema(Of SD).GetSubData("_cal20Override", psmData).Trim

            _creditBalValue = ClassSchema(Of SD).GetSubData("_creditBalValue", psmData).Trim
            _salesQtyCode = ClassSchema(Of SD).GetSubData("_salesQtyCode", psmData).Trim
            _salesQtyCode2 = ClassSchema(Of SD).GetSubData("_salesQtyCode2", psmData).Trim
            ' Both values are kept as text here; SalesVolumeCode and CogsCode convert them on each
            ' read.
            _salesVolumeCode = ClassSchema(Of SD).GetSubData("_salesVolumeCode", psmData).Trim
            _cogsCode = ClassSchema(Of SD).GetSubData("_cogsCode", psmData).Trim

            ' Detail flags load before header flags. Each line sets an independent field, so the
            ' order of these lines does not change the result.
            _dAnalM0 = ClassSchema(Of SD).GetSubData("_dAnalM0", psmData).Trim
            _dAnalM1 = ClassSchema(Of SD).GetSubData("_dAnalM1", psmData).Trim
            _dAnalM2 = ClassSchema(Of SD).GetSubData("_dAnalM2", psmData).Trim
            _dAnalM3 = ClassSchema(Of SD).GetSubData("_dAnalM3", psmData).Trim
            _dAnalM4 = ClassSchema(Of SD).GetSubData("_dAnalM4", psmData).Trim
            _dAnalM5 = ClassSchema(Of SD).GetSubData("_dAnalM5", psmData).Trim
            _dAnalM6 = ClassSchema(Of SD).GetSubData("_dAnalM6", psmData).Trim
            _dAnalM7 = ClassSchema(Of SD).GetSubData("_dAnalM7", psmData).Trim
            _dAnalM8 = ClassSchema(Of SD).GetSubData("_dAnalM8", psmData).Trim
            _dAnalM9 = ClassSchema(Of SD).GetSubData("_dAnalM9", psmData).Trim

            _hAnalM0 = ClassSchema(Of SD).GetSubData("_hAnalM0", psmData).Trim
            _hAnalM1 = ClassSchema(Of SD).GetSubData("_hAnalM1", psmData).Trim
            _hAnalM2 = ClassSchema(Of SD).GetSubData("_hAnalM2", psmData).Trim
            _hAnalM3 = ClassSchema(Of SD).GetSubData("_hAnalM3", psmData).Trim
            _hAnalM4 = ClassSchema(Of SD).GetSubData("_hAnalM4", psmData).Trim
            _hAnalM5 = ClassSchema(Of SD).GetSubData("_hAnalM5", psmData).Trim
            _hAnalM6 = ClassSchema(Of SD).GetSubData("_hAnalM6", psmData).Trim
            _hAnalM7 = ClassSchema(Of SD).GetSubData("_hAnalM7", psmData).Trim
            _hAnalM8 = ClassSchema(Of SD).GetSubData("_hAnalM8", psmData).Trim
            _hAnalM9 = ClassSchema(Of SD).GetSubData("_hAnalM9", psmData).Trim

            ' Descriptions for the extra date, value, text and customer-code fields. Those fields
            ' are declared further down, after Fetch, which VB allows for class members.
            _exDate1Desc = ClassSchema(Of SD).GetSubData("_exDate1Desc", psmData).Trim
            _exVal1Desc = ClassSchema(Of SD).GetSubData("_exVal1Desc", psmData).Trim
            _exDate2Desc = ClassSchema(Of SD).GetSubData("_exDate2Desc", psmData).Trim
            _exVal2Desc = ClassSchema(Of SD).GetSubData("_exVal2Desc", psmData).Trim
            _exDate3Desc = ClassSchema(Of SD).GetSubData("_exDate3Desc", psmData).Trim
            _exVal3Desc = ClassSchema(Of SD).GetSubData("_exVal3Desc", psmData).Trim
            _exDate4Desc = ClassSchema(Of SD).GetSubData("_exDate4Desc", psmData).Trim
            _exVal4Desc = ClassSchema(Of SD).GetSubData("_exVal4Desc", psmData).Trim
            _exDate5Desc = ClassSchema(Of SD).GetSubData("_exDate5Desc", psmData).Trim
            _exVal5Desc = ClassSchema(Of SD).GetSubData("_exVal5Desc", psmData).Trim
            _exText1Desc = ClassSchema(Of SD).GetSubData("_exText1Desc", psmData).Trim
            _exText2Desc = ClassSchema(Of SD).GetSubData("_exText2Desc", psmData).Trim
            _exCustCode1Desc = ClassSchema(Of SD).GetSubData("_exCustCode1Desc", psmData).Trim
            _exCustCode2Desc = ClassSchema(Of SD).GetSubData("_exCustCode2Desc", psmData).Trim

            ' PsmData differs from psmData only in case; VB names are case-insensitive, so this is
            ' the same local.
            _reportTemplate = ClassSchema(Of SD).GetSubData("_reportTemplate", PsmData).Trim

            ' Mail codes are stored as read; whether each one or the SOBDInfo default is used is
            ' decided later by Nz in the Get...MailProfile methods.
            _verifyMail = ClassSchema(Of SD).GetSubData("_verifyMail", PsmData).Trim
            _rejectMail = ClassSchema(Of SD).GetSubData("_rejectMail", PsmData).Trim
            _releaseMail = ClassSchema(Of SD).GetSubData("_releaseMail", PsmData).Trim
        End Sub

        ''' <summary>
        ''' Description text for the first extra date field. ExDate1Desc to ExDate5Desc pair with
        ''' ExVal1Desc to ExVal5Desc, and all are returned exactly as Fetch loaded them.
        ''' </summary>
        Private _exDate1Desc As String = String.Empty
        Public ReadOnly Property ExDate1Desc() As String
            Get
                Return _exDate1Desc
            End Get
        End Property
        Private _exVal1Desc As String = String.Empty
        Public ReadOnly Property ExVal1Desc() As String
            Get
                Return _exVal1Desc
            End Get
        End Property
        Private _exDate2Desc As String = String.Empty
        Public ReadOnly Property ExDate2Desc() As String
            Get
                Return _exDate2Desc
            End Get
        End Property
        Private _exVal2Desc As String = String.Empty
        Public ReadOnly Property ExVal2Desc() As String
            Get
                Return _exVal2Desc
            End Get
        End Property
        Private _exDate3Desc As String = String.Empty
        Public ReadOnly Property ExDate3Desc() As String
            Get
                Return _exDate3Desc
            End Get
        End Property
        Private _exVal3Desc As String = String.Empty
        Public ReadOnly Property ExVal3Desc() As String
            Get
                Return _exVal3Desc
            End Get
        End Property
        Private _exDate4Desc As String = String.Empty
        Public ReadOnly Property ExDate4Desc() As String
            Get
                Return _exDate4Desc
            End Get
        End Property
        Private _exVal4Desc As String = String.Empty
        Public ReadOnly Property ExVal4Desc() As String
            Get
                Return _exVal4Desc
            End Get
        End Property
        Private _exDate5Desc As String = String.Empty
        Public ReadOnly Property ExDate5Desc() As String
            Get
                Return _exDate5Desc
            End Get
        End Property
        Private _exVal5Desc As String = String.Empty
        Public ReadOnly Property ExVal5Desc() As String
            Get
                Return _exVal5Desc
            End Get
        End Property
        ''' <summary>
        ''' Descriptions for the two extra text fields, loaded and trimmed like the date and value
        ''' descriptions above.
        ''' </summary>
        Private _exText1Desc As String = String.Empty
        Public ReadOnly Property ExText1Desc() As String
            Get
                Return _exText1Desc
            End Get
        End Property
        Private _exText2Desc As String = String.Empty
        Public ReadOnly Property ExText2Desc() As String
            Get
                Return _exText2Desc
            End Get
        End Property
        ''' <summary>
        ''' Descriptions for the two extra customer-code fields, the last of the extra-field
        ''' settings that Fetch reads from PSM_DATA.
        ''' </summary>
        Private _exCustCode1Desc As String = String.Empty
        Public ReadOnly Property ExCustCode1Desc() As String
            Get
                Return _exCustCode1Desc
            End Get
        End Property
        Private _exCustCode2Desc As String = String.Empty
        Public ReadOnly Property ExCustCode2Desc() As String
            Get
                Return _exCustCode2Desc
            End Get
        End Property

#End Region

    End Class

End Namespace
