Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace SO

    ''' <summary>
    ''' sop document type
    ''' </summary>
    ''' <remarks>SD stands for SOP_DOCUMENT</remarks>
    <Serializable()> _
    Public Class SD
        Inherits Csla.BusinessBase(Of SD)
        Implements IGenPartObject
        '=================================================================================
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' This is the table code of this record type in the shared reference table. The fetch, the
        ''' save and the delete all filter on it or write it, so they must all use this one
        ''' constant.
        ''' </summary>
        Friend Const STR_OTD As String = "OTD"
        ''' <summary>
        ''' This is the key of the record. It is set only by create, fetch and CloneSD, never by a
        ''' property setter.
        ''' </summary>
        Private _transType As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _credDeb As String = String.Empty
        ''' <summary>
        ''' This value is exposed as a String property, not through the Y-or-empty Boolean mapping
        ''' the H and D flags use. Text such as Y, N or Yes is stored, packed and returned exactly
        ''' as assigned, with no permission check on either read or write.
        ''' </summary>
        Private _updateStock As String = String.Empty
        Private _manualNos As String = String.Empty
        ''' <summary>
        ''' QuotationExpiryDays is the only one of the early settings whose setter handles Nothing
        ''' through Nz instead of the inline test. After that it is compared, stored, packed into
        ''' _data and trimmed on load like the settings around it.
        ''' </summary>
        Private _quotationExpiryDays As String = String.Empty
        Private _enterDelDueDate As String = String.Empty
        Private _enterPmtDate As String = String.Empty
        Private _accntPerLine As String = String.Empty
        Private _priceBaseDate As String = String.Empty
        Private _seqCode As String = String.Empty
        Private _invInterface As String = String.Empty
        Private _stkInterface As String = String.Empty
        ''' <summary>
        ''' The twenty formula fields and the twenty override fields after them each need three
        ''' matching pieces: a property, a GetSubData line in FetchObject and a SetSubData line in
        ''' AddInsertParameters. Without the GetSubData line a stored value never loads. Without the
        ''' SetSubData line an edit is never written into the packed string, which keeps whatever it
        ''' held before.
        ''' </summary>
        Private _cal01 As String = String.Empty
        Private _cal02 As String = String.Empty
        Private _cal03 As String = String.Empty
        Private _cal04 As String = String.Empty
        Private _cal05 As String = String.Empty
        Private _cal06 As String = String.Empty
        Private _cal07 As String = String.Empty
        Private _cal08 As String = String.Empty
        Private _cal09 As String = String.Empty
        Private _cal10 As String = String.Empty
        Private _cal11 As String = String.Empty
        Private _cal12 As String = String.Empty
        Private _cal13 As String = String.Empty
        Private _cal14 As String = String.Empty
        Private _cal15 As String = String.Empty
        Private _cal16 As String = String.Empty
        Private _cal17 As String = String.Empty
        Private _cal18 As String = String.Empty
        Private _cal19 As String = String.Empty
        Private _cal20 As String = String.Empty
        ''' <summary>
        ''' Each override has its own key, from _cal01Override through _cal20Override. An override
        ''' can therefore be stored while its formula field is empty, and a formula while its
        ''' override is empty. Neither load nor save links the two.
        ''' </summary>
        Private _cal01Override As String = String.Empty
        Private _cal02Override As String = String.Empty
        Private _cal03Override As String = String.Empty
        Private _cal04Override As String = String.Empty
        Private _cal05Override As String = String.Empty
        Private _cal06Override As String = String.Empty
        Private _cal07Override As String = String.Empty
        Private _cal08Override As String = String.Empty
        Private _cal09Override As String = String.Empty
        Private _cal10Override As String = String.Empty
        Private _cal11Override As String = String.Empty
        Private _cal12Override As String = String.Empty
        Private _cal13Override As String = String.Empty
        Private _cal14Override As String = String.Empty
        Private _cal15Override As String = String.Empty
        Private _cal16Override As String = String.Empty
        Private _cal17Override As String = String.Empty
        Private _cal18Override As String = String.Empty
        Private _cal19Override As String = String.Empty
        Private _cal20Override As String = String.Empty
        ''' <summary>
        ''' The value is held as text, and this class does no arithmetic on it. Example: 1000.5 and
        ''' 1000.50 are different strings, so switching from one to the other counts as a change,
        ''' marks the object dirty and saves the new text exactly.
        ''' </summary>
        Private _creditBalValue As String = String.Empty
        ''' <summary>
        ''' _salesQtyCode, _salesQtyCode2, _salesVolumeCode and _cogsCode are four independent
        ''' strings, each packed under its own key. Nothing in this class copies one into another or
        ''' checks that they differ from each other.
        ''' </summary>
        Private _salesQtyCode As String = String.Empty
        Private _salesQtyCode2 As String = String.Empty
        Private _salesVolumeCode As String = String.Empty
        Private _cogsCode As String = String.Empty
        ''' <summary>
        ''' The twenty flag fields are declared as String so that SetSubData can pack them into
        ''' _data like every other setting. The Boolean view exists only in the HAnalM and DAnalM
        ''' properties, which compare the text with Y on each read.
        ''' </summary>
        Private _hAnalM0 As String = String.Empty
        Private _hAnalM1 As String = String.Empty
        Private _hAnalM2 As String = String.Empty
        Private _hAnalM3 As String = String.Empty
        Private _hAnalM4 As String = String.Empty
        Private _hAnalM5 As String = String.Empty
        Private _hAnalM6 As String = String.Empty
        Private _hAnalM7 As String = String.Empty
        Private _hAnalM8 As String = String.Empty
        Private _hAnalM9 As String = String.Empty
        Private _dAnalM0 As String = String.Empty
        Private _dAnalM1 As String = String.Empty
        Private _dAnalM2 As String = String.Empty
        Private _dAnalM3 As String = String.Empty
        Private _dAnalM4 As String = String.Empty
        Private _dAnalM5 As String = String.Empty
        Private _dAnalM6 As String = String.Empty
        Private _dAnalM7 As String = String.Empty
        Private _dAnalM8 As String = String.Empty
        Private _dAnalM9 As String = String.Empty
        ''' <summary>
        ''' FetchObject reads Dag with TrimEnd only, while AddInsertParameters trims both sides
        ''' before writing LOOKUP. Leading spaces can therefore sit in the field in memory but never
        ''' reach the column.
        ''' </summary>
        Private _dag As String = String.Empty
        ''' <summary>
        ''' The three mail settings get no format check in this class. A check applies only if the
        ''' schema field list read by AddSharedCommonRules gives the field a RegexPattern. In that
        ''' case a non-matching address breaks the rule, and Save then refuses the object as not
        ''' savable.
        ''' </summary>
        Private _verifyMail As String = String.Empty
        Private _rejectMail As String = String.Empty
        Private _releaseMail As String = String.Empty
        ''' <summary>
        ''' This packed string holds every setting except the key and Dag. It keeps the value last
        ''' loaded and is packed again from the fields on each save.
        ''' </summary>
        Private _data As String = String.Empty
        ''' <summary>
        ''' The template name is stored as text under the key _reportTemplate. Nothing here checks
        ''' that a template with that name exists.
        ''' </summary>
        Private _reportTemplate As String = String.Empty


        ''' <summary>
        ''' There are fourteen caption fields here: ExDate1 to ExDate5, ExVal1 to ExVal5, two ExText
        ''' and two ExCustCode. They are declared apart from the other settings, but FetchObject and
        ''' AddInsertParameters treat them like the rest, each under a key equal to its field name.
        ''' </summary>
        Private _exDate1Desc As String = String.Empty
        Private _exVal1Desc As String = String.Empty
        Private _exDate2Desc As String = String.Empty
        Private _exVal2Desc As String = String.Empty
        Private _exDate3Desc As String = String.Empty
        Private _exVal3Desc As String = String.Empty
        Private _exDate4Desc As String = String.Empty
        Private _exVal4Desc As String = String.Empty
        Private _exDate5Desc As String = String.Empty
        Private _exVal5Desc As String = String.Empty
        Private _exText1Desc As String = String.Empty
        Private _exText2Desc As String = String.Empty
        Private _exCustCode1Desc As String = String.Empty
        Private _exCustCode2Desc As String = String.Empty

        '=================================================================================
        Public Property VerifyMail() As String
            Get
                ' The string getters return the field directly with no CanReadProperty call.
                ' Unlike the H and D flag getters, they never throw for lack of permission.
                Return _verifyMail
            End Get
            Set(ByVal value As String)
                ' A Nothing assignment is stored as an empty string. The field therefore never
                ' holds Nothing, and the Equals call below never runs on a null field.
                If value Is Nothing Then value = String.Empty
                ' Equals is an ordinal, case-sensitive compare. A change in letter case alone
                ' counts as a change and marks the object dirty, while assigning identical text
                ' does not.
                If Not _verifyMail.Equals(value) Then
                    ' The field is assigned before PropertyHasChanged, so the validation rules
                    ' that call runs see the new value rather than the old one.
                    _verifyMail = value
                    ' PropertyHasChanged is the CSLA call that rechecks the rules registered under
                    ' this name, marks the object dirty and raises PropertyChanged. The name
                    ' passed must match the name the rules were registered under. Otherwise a
                    ' schema rule for this field is not rechecked when the value changes.
                    PropertyHasChanged("VerifyMail")
                End If
            End Set
        End Property

        ''' <summary>
        ''' RejectMail and ReleaseMail follow the VerifyMail pattern: Nothing becomes an empty
        ''' string, and only a real case-sensitive change stores the value and raises the
        ''' notification under the property's own name.
        ''' </summary>
        Public Property RejectMail() As String
            Get
                Return _rejectMail
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                ' The compare uses the value after Nothing has become an empty string. Setting
                ' Nothing on a field that is already empty is therefore not a change, and it
                ' leaves IsDirty as it was.
                If Not _rejectMail.Equals(value) Then
                    _rejectMail = value
                    PropertyHasChanged("RejectMail")
                End If
            End Set
        End Property

        Public Property ReleaseMail() As String
            Get
                Return _releaseMail
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _releaseMail.Equals(value) Then
                    _releaseMail = value
                    PropertyHasChanged("ReleaseMail")
                End If
            End Set
        End Property

        ''' <summary>
        ''' DataObjectField(True, False) marks TransType as the key for data binding, not as an
        ''' identity column. The property is read-only, so binding cannot change the key.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property TransType() As String
            Get
                ' An instance's key is set by DataPortal_Create, FetchObject or CloneSD, never by
                ' a caller. Giving a record a new key means calling CloneSD and saving the
                ' returned copy. The row under the old key stays until DeleteSD or a delete of the
                ' old object removes it.
                Return _transType
            End Get
        End Property

        ''' <summary>
        ''' Descriptn accepts any text. Whether an empty description is allowed depends only on the
        ''' Required flag of its entry in the schema field list, which AddSharedCommonRules turns
        ''' into a StringRequired rule.
        ''' </summary>
        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The value is free text here. This class does not limit it to particular values; only a
        ''' schema rule on the field could.
        ''' </summary>
        Public Property CredDeb() As String
            Get
                Return _credDeb
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _credDeb.Equals(value) Then
                    _credDeb = value
                    PropertyHasChanged("CredDeb")
                End If
            End Set
        End Property

        ''' <summary>
        ''' UpdateStock raises its notification under the name UpdateStock, so a schema rule for it
        ''' is rechecked on each change. No other code in this class reads the value before it is
        ''' packed.
        ''' </summary>
        Public Property UpdateStock() As String
            Get
                Return _updateStock
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _updateStock.Equals(value) Then
                    _updateStock = value
                    PropertyHasChanged("UpdateStock")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ManualNos is stored as given. This class never reads it when choosing a key: NewSD,
        ''' GetSD and CloneSD all take the transaction type from the caller.
        ''' </summary>
        Public Property ManualNos() As String
            Get
                Return _manualNos
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _manualNos.Equals(value) Then
                    _manualNos = value
                    PropertyHasChanged("ManualNos")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The value is held as a string. This class makes no numeric conversion or range check, so
        ''' any text that passes the schema rules is saved.
        ''' </summary>
        Public Property QuotationExpiryDays() As String
            Get
                Return _quotationExpiryDays
            End Get
            Set(ByVal value As String)
                ' Nz comes from the imported helper and takes the place of the inline Nothing test
                ' used by most setters. The value it returns is what gets compared and stored. Dag
                ' and ReportTemplate use the same call.
                value = Nz(value, String.Empty)
                If Not _quotationExpiryDays.Equals(value) Then
                    _quotationExpiryDays = value
                    PropertyHasChanged("QuotationExpiryDays")
                End If
            End Set
        End Property

        ''' <summary>
        ''' EnterDelDueDate and EnterPmtDate are held as text. This class applies no date parsing to
        ''' them, so whatever string the caller assigns is packed as is and trimmed on the next
        ''' load.
        ''' </summary>
        Public Property EnterDelDueDate() As String
            Get
                Return _enterDelDueDate
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _enterDelDueDate.Equals(value) Then
                    _enterDelDueDate = value
                    PropertyHasChanged("EnterDelDueDate")
                End If
            End Set
        End Property

        Public Property EnterPmtDate() As String
            Get
                Return _enterPmtDate
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _enterPmtDate.Equals(value) Then
                    _enterPmtDate = value
                    PropertyHasChanged("EnterPmtDate")
                End If
            End Set
        End Property

        Public Property AccntPerLine() As String
            Get
                Return _accntPerLine
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _accntPerLine.Equals(value) Then
                    _accntPerLine = value
                    PropertyHasChanged("AccntPerLine")
                End If
            End Set
        End Property

        ''' <summary>
        ''' PriceBaseDate is also text, and this class neither parses it nor compares it with any
        ''' other setting.
        ''' </summary>
        Public Property PriceBaseDate() As String
            Get
                Return _priceBaseDate
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _priceBaseDate.Equals(value) Then
                    _priceBaseDate = value
                    PropertyHasChanged("PriceBaseDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' SeqCode is saved as text. Nothing here looks it up anywhere else, so any string that
        ''' passes the schema rules is accepted and packed under _seqCode.
        ''' </summary>
        Public Property SeqCode() As String
            Get
                Return _seqCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _seqCode.Equals(value) Then
                    _seqCode = value
                    PropertyHasChanged("SeqCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' InvInterface and StkInterface are independent strings with no check between them. Each
        ''' is packed under its own key, and changing one never touches the other.
        ''' </summary>
        Public Property InvInterface() As String
            Get
                Return _invInterface
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _invInterface.Equals(value) Then
                    _invInterface = value
                    PropertyHasChanged("InvInterface")
                End If
            End Set
        End Property

        Public Property StkInterface() As String
            Get
                Return _stkInterface
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _stkInterface.Equals(value) Then
                    _stkInterface = value
                    PropertyHasChanged("StkInterface")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The twenty formulas and their twenty overrides are plain strings. This class neither
        ''' checks nor evaluates them. They are saved in _data under the keys _cal01 to _cal20 and
        ''' _cal01Override to _cal20Override.
        ''' </summary>
        Public Property Cal01() As String
            Get
                ' Cal01 to Cal20 have identical bodies apart from the field and the name passed to
                ' PropertyHasChanged. When one is copied to add or edit another, change both
                ' together. Otherwise a change to one property raises its notification under
                ' another property's name and rechecks the wrong rules.
                Return _cal01
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal01.Equals(value) Then
                    _cal01 = value
                    PropertyHasChanged("Cal01")
                End If
            End Set
        End Property

        Public Property Cal02() As String
            Get
                Return _cal02
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal02.Equals(value) Then
                    _cal02 = value
                    PropertyHasChanged("Cal02")
                End If
            End Set
        End Property

        Public Property Cal03() As String
            Get
                Return _cal03
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal03.Equals(value) Then
                    _cal03 = value
                    PropertyHasChanged("Cal03")
                End If
            End Set
        End Property

        Public Property Cal04() As String
            Get
                Return _cal04
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal04.Equals(value) Then
                    _cal04 = value
                    PropertyHasChanged("Cal04")
                End If
            End Set
        End Property

        Public Property Cal05() As String
            Get
                Return _cal05
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal05.Equals(value) Then
                    _cal05 = value
                    PropertyHasChanged("Cal05")
                End If
            End Set
        End Property

        Public Property Cal06() As String
            Get
                Return _cal06
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal06.Equals(value) Then
                    _cal06 = value
                    PropertyHasChanged("Cal06")
                End If
            End Set
        End Property

        Public Property Cal07() As String
            Get
                Return _cal07
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal07.Equals(value) Then
                    _cal07 = value
                    PropertyHasChanged("Cal07")
                End If
            End Set
        End Property

        Public Property Cal08() As String
            Get
                Return _cal08
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal08.Equals(value) Then
                    _cal08 = value
                    PropertyHasChanged("Cal08")
                End If
            End Set
        End Property

        Public Property Cal09() As String
            Get
                Return _cal09
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal09.Equals(value) Then
                    _cal09 = value
                    PropertyHasChanged("Cal09")
                End If
            End Set
        End Property

        Public Property Cal10() As String
            Get
                Return _cal10
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal10.Equals(value) Then
                    _cal10 = value
                    PropertyHasChanged("Cal10")
                End If
            End Set
        End Property

        Public Property Cal11() As String
            Get
                Return _cal11
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal11.Equals(value) Then
                    _cal11 = value
                    PropertyHasChanged("Cal11")
                End If
            End Set
        End Property

        Public Property Cal12() As String
            Get
                Return _cal12
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal12.Equals(value) Then
                    _cal12 = value
                    PropertyHasChanged("Cal12")
                End If
            End Set
        End Property

        Public Property Cal13() As String
            Get
                Return _cal13
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal13.Equals(value) Then
                    _cal13 = value
                    PropertyHasChanged("Cal13")
                End If
            End Set
        End Property

        Public Property Cal14() As String
            Get
                Return _cal14
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal14.Equals(value) Then
                    _cal14 = value
                    PropertyHasChanged("Cal14")
                End If
            End Set
        End Property

        Public Property Cal15() As String
            Get
                Return _cal15
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal15.Equals(value) Then
                    _cal15 = value
                    PropertyHasChanged("Cal15")
                End If
            End Set
        End Property

        Public Property Cal16() As String
            Get
                Return _cal16
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal16.Equals(value) Then
                    _cal16 = value
                    PropertyHasChanged("Cal16")
                End If
            End Set
        End Property

        Public Property Cal17() As String
            Get
                Return _cal17
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal17.Equals(value) Then
                    _cal17 = value
                    PropertyHasChanged("Cal17")
                End If
            End Set
        End Property

        Public Property Cal18() As String
            Get
                Return _cal18
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal18.Equals(value) Then
                    _cal18 = value
                    PropertyHasChanged("Cal18")
                End If
            End Set
        End Property

        Public Property Cal19() As String
            Get
                Return _cal19
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal19.Equals(value) Then
                    _cal19 = value
                    PropertyHasChanged("Cal19")
                End If
            End Set
        End Property

        Public Property Cal20() As String
            Get
                Return _cal20
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal20.Equals(value) Then
                    _cal20 = value
                    PropertyHasChanged("Cal20")
                End If
            End Set
        End Property

        ''' <summary>
        ''' An override is stored independently of its formula. Setting or clearing one leaves the
        ''' other unchanged.
        ''' </summary>
        Public Property Cal01Override() As String
            Get
                ' Cal01Override to Cal20Override repeat the same pattern, each under its own name.
                ' A schema rule on an override is rechecked when that override changes, not when
                ' its formula changes.
                Return _cal01Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal01Override.Equals(value) Then
                    _cal01Override = value
                    PropertyHasChanged("Cal01Override")
                End If
            End Set
        End Property

        Public Property Cal02Override() As String
            Get
                Return _cal02Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal02Override.Equals(value) Then
                    _cal02Override = value
                    PropertyHasChanged("Cal02Override")
                End If
            End Set
        End Property

        Public Property Cal03Override() As String
            Get
                Return _cal03Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal03Override.Equals(value) Then
                    _cal03Override = value
                    PropertyHasChanged("Cal03Override")
                End If
            End Set
        End Property

        Public Property Cal04Override() As String
            Get
                Return _cal04Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal04Override.Equals(value) Then
                    _cal04Override = value
                    PropertyHasChanged("Cal04Override")
                End If
            End Set
        End Property

        Public Property Cal05Override() As String
            Get
                Return _cal05Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal05Override.Equals(value) Then
                    _cal05Override = value
                    PropertyHasChanged("Cal05Override")
                End If
            End Set
        End Property

        Public Property Cal06Override() As String
            Get
                Return _cal06Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal06Override.Equals(value) Then
                    _cal06Override = value
                    PropertyHasChanged("Cal06Override")
                End If
            End Set
        End Property

        Public Property Cal07Override() As String
            Get
                Return _cal07Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal07Override.Equals(value) Then
                    _cal07Override = value
                    PropertyHasChanged("Cal07Override")
                End If
            End Set
        End Property

        Public Property Cal08Override() As String
            Get
                Return _cal08Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal08Override.Equals(value) Then
                    _cal08Override = value
                    PropertyHasChanged("Cal08Override")
                End If
            End Set
        End Property

        Public Property Cal09Override() As String
            Get
                Return _cal09Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal09Override.Equals(value) Then
                    _cal09Override = value
                    PropertyHasChanged("Cal09Override")
                End If
            End Set
        End Property

        Public Property Cal10Override() As String
            Get
                Return _cal10Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal10Override.Equals(value) Then
                    _cal10Override = value
                    PropertyHasChanged("Cal10Override")
                End If
            End Set
        End Property

        Public Property Cal11Override() As String
            Get
                Return _cal11Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal11Override.Equals(value) Then
                    _cal11Override = value
                    PropertyHasChanged("Cal11Override")
                End If
            End Set
        End Property

        Public Property Cal12Override() As String
            Get
                Return _cal12Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal12Override.Equals(value) Then
                    _cal12Override = value
                    PropertyHasChanged("Cal12Override")
                End If
            End Set
        End Property

        Public Property Cal13Override() As String
            Get
                Return _cal13Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal13Override.Equals(value) Then
                    _cal13Override = value
                    PropertyHasChanged("Cal13Override")
                End If
            End Set
        End Property

        Public Property Cal14Override() As String
            Get
                Return _cal14Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal14Override.Equals(value) Then
                    _cal14Override = value
                    PropertyHasChanged("Cal14Override")
                End If
            End Set
        End Property

        Public Property Cal15Override() As String
            Get
                Return _cal15Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal15Override.Equals(value) Then
                    _cal15Override = value
                    PropertyHasChanged("Cal15Override")
                End If
            End Set
        End Property

        Public Property Cal16Override() As String
            Get
                Return _cal16Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal16Override.Equals(value) Then
                    _cal16Override = value
                    PropertyHasChanged("Cal16Override")
                End If
            End Set
        End Property

        Public Property Cal17Override() As String
            Get
                Return _cal17Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal17Override.Equals(value) Then
                    _cal17Override = value
                    PropertyHasChanged("Cal17Override")
                End If
            End Set
        End Property

        Public Property Cal18Override() As String
            Get
                Return _cal18Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal18Override.Equals(value) Then
                    _cal18Override = value
                    PropertyHasChanged("Cal18Override")
                End If
            End Set
        End Property

        Public Property Cal19Override() As String
            Get
                Return _cal19Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal19Override.Equals(value) Then
                    _cal19Override = value
                    PropertyHasChanged("Cal19Override")
                End If
            End Set
        End Property

        Public Property Cal20Override() As String
            Get
                Return _cal20Override
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cal20Override.Equals(value) Then
                    _cal20Override = value
                    PropertyHasChanged("Cal20Override")
                End If
            End Set
        End Property

        Public Property CreditBalValue() As String
            Get
                Return _creditBalValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _creditBalValue.Equals(value) Then
                    _creditBalValue = value
                    PropertyHasChanged("CreditBalValue")
                End If
            End Set
        End Property

        Public Property SalesQtyCode() As String
            Get
                Return _salesQtyCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _salesQtyCode.Equals(value) Then
                    _salesQtyCode = value
                    PropertyHasChanged("SalesQtyCode")
                End If
            End Set
        End Property

        Public Property SalesQtyCode2() As String
            Get
                Return _salesQtyCode2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _salesQtyCode2.Equals(value) Then
                    _salesQtyCode2 = value
                    PropertyHasChanged("SalesQtyCode2")
                End If
            End Set
        End Property
        ''' <summary>
        ''' CogsCode is declared here, before SalesVolumeCode. FetchObject and AddInsertParameters
        ''' both refer to it by the key _cogsCode, not by position.
        ''' </summary>
        Public Property CogsCode() As String
            Get
                Return _cogsCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cogsCode.Equals(value) Then
                    _cogsCode = value
                    PropertyHasChanged("CogsCode")
                End If
            End Set
        End Property

        Public Property SalesVolumeCode() As String
            Get
                Return _salesVolumeCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _salesVolumeCode.Equals(value) Then
                    _salesVolumeCode = value
                    PropertyHasChanged("SalesVolumeCode")
                End If
            End Set
        End Property

        '=================================================================================
        Public Property HAnalM0() As Boolean
            Get
                ' CanReadProperty with True throws when the current user may not read this
                ' property. Reading a flag can therefore fail where reading the string properties
                ' cannot.
                CanReadProperty("HAnalM0", True)
                ' Any stored value other than "Y" reads as False. Setting False on such a value
                ' changes nothing, so it stays as it is and is written back unchanged on save.
                ' Only True rewrites the value, as "Y", and a later False stores an empty string.
                Return _hAnalM0 = "Y"
            End Get
            Set(ByVal value As Boolean)
                ' A user without write permission gets an exception here, not a silent no-op.
                CanWriteProperty("HAnalM0", True)
                ' PropertyHasChanged only runs when the Boolean really changes, so assigning the
                ' current value leaves IsDirty untouched.
                If (_hAnalM0 = "Y") <> value Then

                    ' Setting True always writes exactly Y. A flag loaded with other text, for
                    ' example N, therefore holds Y from the moment it is turned on, and that Y is
                    ' what the next save packs.
                    If value Then
                        _hAnalM0 = "Y"
                    Else
                        ' Clearing writes an empty string rather than a letter. A cleared flag is
                        ' therefore packed as an empty value under its key, and on reload it reads
                        ' as False.
                        _hAnalM0 = String.Empty
                    End If
                    ' The change is raised only after the field holds its new text. Rules and
                    ' listeners that read HAnalM0 during the notification see the new Boolean.
                    PropertyHasChanged("HAnalM0")
                End If
            End Set
        End Property

        ''' <summary>
        ''' HAnalM1 to HAnalM9 repeat the HAnalM0 pattern, each with its own field and its own name
        ''' in the permission checks. Read and write rights can therefore differ from one flag to
        ''' the next.
        ''' </summary>
        Public Property HAnalM1() As Boolean
            Get
                CanReadProperty("HAnalM1", True)
                ' Example: a field holding Y gives True; an empty field gives False; N loaded from
                ' a record also gives False and stays N until True is set. Setting False on it
                ' after that writes an empty string.
                Return _hAnalM1 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM1", True)
                If (_hAnalM1 = "Y") <> value Then

                    If value Then
                        _hAnalM1 = "Y"
                    Else
                        _hAnalM1 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM1")
                End If
            End Set
        End Property

        Public Property HAnalM2() As Boolean
            Get
                CanReadProperty("HAnalM2", True)
                Return _hAnalM2 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM2", True)
                If (_hAnalM2 = "Y") <> value Then

                    If value Then
                        _hAnalM2 = "Y"
                    Else
                        _hAnalM2 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM2")
                End If
            End Set
        End Property

        Public Property HAnalM3() As Boolean
            Get
                CanReadProperty("HAnalM3", True)
                Return _hAnalM3 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM3", True)
                If (_hAnalM3 = "Y") <> value Then

                    If value Then
                        _hAnalM3 = "Y"
                    Else
                        _hAnalM3 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM3")
                End If
            End Set
        End Property

        Public Property HAnalM4() As Boolean
            Get
                CanReadProperty("HAnalM4", True)
                Return _hAnalM4 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM4", True)
                If (_hAnalM4 = "Y") <> value Then

                    If value Then
                        _hAnalM4 = "Y"
                    Else
                        _hAnalM4 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM4")
                End If
            End Set
        End Property

        Public Property HAnalM5() As Boolean
            Get
                CanReadProperty("HAnalM5", True)
                Return _hAnalM5 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM5", True)
                If (_hAnalM5 = "Y") <> value Then

                    If value Then
                        _hAnalM5 = "Y"
                    Else
                        _hAnalM5 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM5")
                End If
            End Set
        End Property

        Public Property HAnalM6() As Boolean
            Get
                CanReadProperty("HAnalM6", True)
                Return _hAnalM6 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM6", True)
                If (_hAnalM6 = "Y") <> value Then

                    If value Then
                        _hAnalM6 = "Y"
                    Else
                        _hAnalM6 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM6")
                End If
            End Set
        End Property

        Public Property HAnalM7() As Boolean
            Get
                CanReadProperty("HAnalM7", True)
                Return _hAnalM7 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM7", True)
                If (_hAnalM7 = "Y") <> value Then

                    If value Then
                        _hAnalM7 = "Y"
                    Else
                        _hAnalM7 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM7")
                End If
            End Set
        End Property

        Public Property HAnalM8() As Boolean
            Get
                CanReadProperty("HAnalM8", True)
                Return _hAnalM8 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM8", True)
                If (_hAnalM8 = "Y") <> value Then

                    If value Then
                        _hAnalM8 = "Y"
                    Else
                        _hAnalM8 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM8")
                End If
            End Set
        End Property

        Public Property HAnalM9() As Boolean
            Get
                CanReadProperty("HAnalM9", True)
                Return _hAnalM9 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("HAnalM9", True)
                If (_hAnalM9 = "Y") <> value Then

                    If value Then
                        _hAnalM9 = "Y"
                    Else
                        _hAnalM9 = String.Empty
                    End If
                    PropertyHasChanged("HAnalM9")
                End If
            End Set
        End Property
        '=================================================================================
        Public Property DAnalM0() As Boolean
            Get
                ' The D flags follow the same rules as the H flags: "Y" reads as True, anything
                ' else as False, and the permission checks throw when access is denied.
                CanReadProperty("DAnalM0", True)
                ' The field is compared only after CanReadProperty returns. A denied read throws
                ' before the stored text is looked at.
                Return _dAnalM0 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM0", True)
                ' A setter called with the value the flag already reads as returns without raising
                ' PropertyHasChanged. The write permission check on the line above is still made
                ' first, so a denied user gets the exception even for a no-op assignment.
                If (_dAnalM0 = "Y") <> value Then

                    If value Then
                        _dAnalM0 = "Y"
                    Else
                        _dAnalM0 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM0")
                End If
            End Set
        End Property

        ''' <summary>
        ''' DAnalM1 to DAnalM9 repeat DAnalM0, each with its own field and its own permission name.
        ''' </summary>
        Public Property DAnalM1() As Boolean
            Get
                CanReadProperty("DAnalM1", True)
                Return _dAnalM1 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM1", True)
                If (_dAnalM1 = "Y") <> value Then

                    If value Then
                        _dAnalM1 = "Y"
                    Else
                        _dAnalM1 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM1")
                End If
            End Set
        End Property

        Public Property DAnalM2() As Boolean
            Get
                CanReadProperty("DAnalM2", True)
                Return _dAnalM2 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM2", True)
                If (_dAnalM2 = "Y") <> value Then

                    If value Then
                        _dAnalM2 = "Y"
                    Else
                        _dAnalM2 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM2")
                End If
            End Set
        End Property

        Public Property DAnalM3() As Boolean
            Get
                CanReadProperty("DAnalM3", True)
                Return _dAnalM3 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM3", True)
                If (_dAnalM3 = "Y") <> value Then

                    If value Then
                        _dAnalM3 = "Y"
                    Else
                        _dAnalM3 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM3")
                End If
            End Set
        End Property

        Public Property DAnalM4() As Boolean
            Get
                CanReadProperty("DAnalM4", True)
                Return _dAnalM4 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM4", True)
                If (_dAnalM4 = "Y") <> value Then

                    If value Then
                        _dAnalM4 = "Y"
                    Else
                        _dAnalM4 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM4")
                End If
            End Set
        End Property

        Public Property DAnalM5() As Boolean
            Get
                CanReadProperty("DAnalM5", True)
                Return _dAnalM5 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM5", True)
                If (_dAnalM5 = "Y") <> value Then

                    If value Then
                        _dAnalM5 = "Y"
                    Else
                        _dAnalM5 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM5")
                End If
            End Set
        End Property

        Public Property DAnalM6() As Boolean
            Get
                CanReadProperty("DAnalM6", True)
                Return _dAnalM6 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM6", True)
                If (_dAnalM6 = "Y") <> value Then

                    If value Then
                        _dAnalM6 = "Y"
                    Else
                        _dAnalM6 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM6")
                End If
            End Set
        End Property

        Public Property DAnalM7() As Boolean
            Get
                CanReadProperty("DAnalM7", True)
                Return _dAnalM7 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM7", True)
                If (_dAnalM7 = "Y") <> value Then

                    If value Then
                        _dAnalM7 = "Y"
                    Else
                        _dAnalM7 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM7")
                End If
            End Set
        End Property

        Public Property DAnalM8() As Boolean
            Get
                CanReadProperty("DAnalM8", True)
                Return _dAnalM8 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM8", True)
                If (_dAnalM8 = "Y") <> value Then

                    If value Then
                        _dAnalM8 = "Y"
                    Else
                        _dAnalM8 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM8")
                End If
            End Set
        End Property

        Public Property DAnalM9() As Boolean
            Get
                CanReadProperty("DAnalM9", True)
                Return _dAnalM9 = "Y"
            End Get
            Set(ByVal value As Boolean)
                CanWriteProperty("DAnalM9", True)
                If (_dAnalM9 = "Y") <> value Then

                    If value Then
                        _dAnalM9 = "Y"
                    Else
                        _dAnalM9 = String.Empty
                    End If
                    PropertyHasChanged("DAnalM9")
                End If
            End Set
        End Property


        '=================================================================================
        Public Property Dag() As String
            Get
                ' Example: assigning " A " keeps " A " in this field. On save, "A" is written to
                ' LOOKUP, and a later fetch returns "A". The value seen in memory therefore
                ' settles only after the object is saved and fetched again.
                Return _dag
            End Get
            Set(ByVal value As String)
                ' Setting " A " and then "A" counts as a change and marks the object dirty, even
                ' though both would save as "A" in LOOKUP.
                value = Nz(value, String.Empty)
                If Not _dag.Equals(value) Then
                    _dag = value
                    PropertyHasChanged("Dag")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The template name is packed into _data, unlike Dag, which has its own column.
        ''' </summary>
        Public Property ReportTemplate() As String
            Get
                Return _reportTemplate
            End Get
            Set(ByVal value As String)
                ' After Nz, the template name is compared as is. A name that differs only in
                ' letter case marks the object dirty and is saved with the new casing.
                value = Nz(value, String.Empty)
                If Not _reportTemplate.Equals(value) Then
                    _reportTemplate = value
                    PropertyHasChanged("ReportTemplate")
                End If
            End Set
        End Property

        '=================================================================================
        Protected Overrides Function GetIdValue() As Object
            ' The transaction type is the identity reported to CSLA for this object. Within one BE
            ' code and table code it is the only key of the record.
            Return _transType
        End Function
        '=================================================================================
        Private Sub AddSharedCommonRules()
            ' Each pass handles one schema entry. An entry whose Required is False and whose
            ' RegexPattern is empty adds no rule at all.
            Dim r As BO.BusinessRules.ClassField
            ' The rules come from the field list ClassSchema keeps for SD, not from code in this
            ' class. Required adds StringRequired, and a non-empty RegexPattern adds RegExMatch
            ' for the same field name, so a field can get both rules.
            For Each r In BO.BusinessRules.ClassSchema(Of SD)._fieldList
                ' StringRequired treats an empty string as missing. Since the setters turn Nothing
                ' into an empty string, clearing a required field breaks this rule.
                If r.Required = True Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, r.FieldName)
                ' IsNullOrEmpty skips both a missing pattern and an empty one. An empty string
                ' therefore never becomes a RegExMatch rule, which would match any value.
                If Not String.IsNullOrEmpty(r.RegexPattern) Then
                    ' RegExRuleArgs pairs the field name with its pattern, and the CSLA rule reads
                    ' the property whose name equals FieldName. The schema must therefore list
                    ' fields under the property names used in PropertyHasChanged, such as
                    ' Descriptn, not the private field names.
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                        New Csla.Validation.CommonRules.RegExRuleArgs(r.FieldName, r.RegexPattern))
                End If
            Next
        End Sub

        ''' <summary>
        ''' CSLA calls this override to register the rules for the type. These rules are checked by
        ''' the full CheckRules calls in DataPortal_Create and CloneSD, and one property at a time
        ''' by PropertyHasChanged in each setter.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' The schema rules are added before the base class adds any of its own.
            AddSharedCommonRules()
            MyBase.AddBusinessRules()
        End Sub

        '=================================================================================
        Private Sub New()
            'require use of factory methods
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' The object is built directly, bypassing the data portal. No rules are checked, TransType
        ''' is empty, and only _DTB is set, from the current context, by the constructor.
        ''' </summary>
        Public Shared Function BlankSD()
            ' The constructor is Private, so this function and the data portal are the only ways
            ' code outside the class obtains an instance.
            Return New SD
        End Function


        '=================================================================================
        Public Shared Function NewSD(ByVal transType As String) As SD
            ' Creation reads nothing from the database, so this does not tell whether the
            ' transaction type already exists. Exists answers that.
            Return Csla.DataPortal.Create(Of SD)(New Criteria(transType))
        End Function
        '=================================================================================
        Public Shared Function NewBO(ByVal transType As String) As SD
            ' This is an alias for NewSD under the generic name.
            Return NewSD(transType)
        End Function
        '=================================================================================
        Public Shared Function GetSD(ByVal transType As String) As SD
            ' This always returns an object. A key with no row in the current BE code gives an
            ' object whose fields, TransType included, are all empty, rather than Nothing or an
            ' exception.
            Return Csla.DataPortal.Fetch(Of SD)(New Criteria(transType))
        End Function
        '=================================================================================
        Public Shared Function GetBO(ByVal transType As String) As SD
            ' This is an alias for GetSD under the generic name.
            Return GetSD(transType)
        End Function
        '=================================================================================
        Public Shared Sub DeleteSD(ByVal transType As String)
            ' This runs DataPortal_Delete with the given key on an instance the data portal
            ' builds. The BE code used is therefore the one current when that instance is
            ' constructed.
            Csla.DataPortal.Delete(New Criteria(transType))
        End Sub
        '=================================================================================
        Public Overrides Function Save() As SD
            ' Saving an object with no changes throws here instead of doing nothing. Callers that
            ' may hold an unchanged object need to check IsDirty before calling Save.
            If Not IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            ' IsSavable is False while any validation rule is broken. The message is the INVALID
            ' resource text filled with the SD resource text.
            If Not IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("SD")))

            ' The cached info list is cleared before the save is attempted, so it is cleared even
            ' if the save then fails.
            SDInfoList.InvalidateCache()
            ' CSLA's Save refuses a root object with an open edit level, so any pending BeginEdit
            ' is committed first.
            ApplyEdit()
            ' MyBase.Save returns the object that came back from the data portal. Callers must
            ' carry on with that returned instance, not with this one.
            Return MyBase.Save()
        End Function
        '=================================================================================
        Public Function CloneSD(ByVal transType As String) As SD
            ' Clone is CSLA's deep copy by serialization. The new object carries this object's
            ' _DTB, _data and every setting, and only the transaction type is replaced below.
            Dim newSDd As SD = Clone()
            ' TransType has no setter, so the key is assigned to the field directly and no
            ' PropertyHasChanged is raised for it. Rules registered under TransType are checked
            ' only by the CheckRules call below.
            newSDd._transType = transType
            ' MarkNew makes the next save go through DataPortal_Insert. That sends the same stored
            ' procedure call an update would, so the target transaction type is written the same
            ' way whether or not it already has a row in this BE code.
            newSDd.MarkNew()
            ' The rules are checked again so the broken-rule state belongs to the copy under its
            ' new key, not to the source object.
            newSDd.ValidationRules.CheckRules()
            ' The copy is returned unsaved. This object is left as it was, still under its own key
            ' and with its own dirty state. MarkNew, in CSLA, also marks the copy dirty, so Save
            ' does not reject an unedited copy as unchanged.
            Return newSDd
        End Function
        '=================================================================================
        <Csla.RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            ' RunLocal keeps creation on the client with no database access. Only the key is set
            ' here and every other setting starts empty. The rules run at once, so required fields
            ' already show as broken on a fresh object.
            _transType = criteria.TransType
            ' CheckRules runs every registered rule, not only those for TransType. A Required rule
            ' on Descriptn, for example, is broken from the start, and IsSavable stays False until
            ' a description is set.
            ValidationRules.CheckRules()
        End Sub
        '=================================================================================
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            ' The LINQ to SQL data context is obtained through CSLA's ContextManager and released
            ' at the end of the Using block.
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                ' The row is found by three columns: the BE code taken in the constructor, the
                ' table code STR_OTD and the transaction type. Take 1 keeps at most one row. If
                ' none matches, FetchObject never runs and every field keeps its empty default,
                ' TransType included. The call then returns an object and raises no error.
                Dim q = From _SD In ctx.DataContext.velvatix_RFMSCs Where _SD.VELVATIX_DB = _DTB AndAlso _SD.VELVATIX_TB = STR_OTD AndAlso _SD.KEY_FIELDS = criteria.TransType Take 1
                ' Enumerating q is what sends the query to the database. Because of Take 1, the
                ' loop body runs once or not at all.
                For Each dr As velvatix_RFMSC In q
                    ' FetchObject runs inside the Using block, while the data context is still
                    ' open. After a fetch the data portal marks the object old, so its next save
                    ' goes to DataPortal_Update even when no row was found.
                    FetchObject(dr)
                Next
            End Using
        End Sub
        '=================================================================================
        Private Sub FetchObject(ByVal dr As velvatix_RFMSC)
            ' TransType is taken from the KEY_FIELDS column, not from the copy packed into _data,
            ' so the column alone identifies the record on load.
            _transType = dr.KEY_FIELDS.Trim
            ' Only trailing spaces are cut from the packed string, so leading characters stay
            ' where they were stored. Each value read from it is then trimmed on both sides.
            _data = dr.PSM_DATA.TrimEnd
            ' Dag is kept in its own column, LOOKUP, outside the packed string.
            _dag = dr.LOOKUP.TrimEnd
            ' Each setting is read from _data by its key string. AddInsertParameters must use the
            ' same key, or a value saved under one key is not found on the next load and comes
            ' back empty.
            _descriptn = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_descriptn", _data).Trim
            ' Example: a description stored with spaces around it loads without them. The field
            ' then holds the trimmed text, so the next save packs the trimmed form and the spaces
            ' are gone for good.
            _credDeb = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_credDeb", _data).Trim
            _updateStock = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_updateStock", _data).Trim
            _manualNos = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_manualNos", _data).Trim
            _quotationExpiryDays = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_quotationExpiryDays", _data).Trim
            _enterDelDueDate = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_enterDelDueDate", _data).Trim
            _enterPmtDate = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_enterPmtDate", _data).Trim
            _accntPerLine = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_accntPerLine", _data).Trim
            _priceBaseDate = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_priceBaseDate", _data).Trim
            _seqCode = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_seqCode", _data).Trim
            _invInterface = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_invInterface", _data).Trim
            _stkInterface = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_stkInterface", _data).Trim
            _cal01 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal01", _data).Trim
            _cal02 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal02", _data).Trim
            _cal03 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal03", _data).Trim
            _cal04 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal04", _data).Trim
            _cal05 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal05", _data).Trim
            _cal06 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal06", _data).Trim
            _cal07 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal07", _data).Trim
            _cal08 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal08", _data).Trim
            _cal09 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal09", _data).Trim
            _cal10 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal10", _data).Trim
            _cal11 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal11", _data).Trim
            _cal12 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal12", _data).Trim
            _cal13 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal13", _data).Trim
            _cal14 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal14", _data).Trim
            _cal15 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal15", _data).Trim
            _cal16 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal16", _data).Trim
            _cal17 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal17", _data).Trim
            _cal18 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal18", _data).Trim
            _cal19 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal19", _data).Trim
            _cal20 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal20", _data).Trim
            ' Each override is read under its own key, whether or not the matching formula key had
            ' a value.
            _cal01Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal01Override", _data).Trim
            _cal02Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal02Override", _data).Trim
            _cal03Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal03Override", _data).Trim
            _cal04Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal04Override", _data).Trim
            _cal05Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal05Override", _data).Trim
            _cal06Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal06Override", _data).Trim
            _cal07Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal07Override", _data).Trim
            _cal08Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal08Override", _data).Trim
            _cal09Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal09Override", _data).Trim
            _cal10Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal10Override", _data).Trim
            _cal11Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal11Override", _data).Trim
            _cal12Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal12Override", _data).Trim
            _cal13Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal13Override", _data).Trim
            _cal14Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal14Override", _data).Trim
            _cal15Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal15Override", _data).Trim
            _cal16Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal16Override", _data).Trim
            _cal17Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal17Override", _data).Trim
            _cal18Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal18Override", _data).Trim
            _cal19Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal19Override", _data).Trim
            _cal20Override = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cal20Override", _data).Trim
            _creditBalValue = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_creditBalValue", _data).Trim
            _salesQtyCode = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_salesQtyCode", _data).Trim
            _salesQtyCode2 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_salesQtyCode2", _data).Trim
            _salesVolumeCode = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_salesVolumeCode", _data).Trim
            _cogsCode = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_cogsCode", _data).Trim
            ' The D and H flags are loaded as raw text, not as Booleans. Their properties compare
            ' that text with Y each time they are read.
            _dAnalM0 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM0", _data).Trim
            _dAnalM1 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM1", _data).Trim
            _dAnalM2 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM2", _data).Trim
            _dAnalM3 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM3", _data).Trim
            _dAnalM4 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM4", _data).Trim
            _dAnalM5 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM5", _data).Trim
            _dAnalM6 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM6", _data).Trim
            _dAnalM7 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM7", _data).Trim
            _dAnalM8 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM8", _data).Trim
            _dAnalM9 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_dAnalM9", _data).Trim
            _hAnalM0 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM0", _data).Trim
            _hAnalM1 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM1", _data).Trim
            _hAnalM2 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM2", _data).Trim
            _hAnalM3 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM3", _data).Trim
            _hAnalM4 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM4", _data).Trim
            _hAnalM5 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM5", _data).Trim
            _hAnalM6 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM6", _data).Trim
            _hAnalM7 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM7", _data).Trim
            _hAnalM8 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM8", _data).Trim
            _hAnalM9 = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_hAnalM9", _data).Trim
            '
            _exDate1Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exDate1Desc", _data).Trim
            ' The captions load under keys equal to their field names, the same strings
            ' AddInsertParameters writes, and each is trimmed like the settings above.
            _exVal1Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exVal1Desc", _data).Trim
            _exDate2Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exDate2Desc", _data).Trim
            _exVal2Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exVal2Desc", _data).Trim
            _exDate3Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exDate3Desc", _data).Trim
            _exVal3Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exVal3Desc", _data).Trim
            _exDate4Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exDate4Desc", _data).Trim
            _exVal4Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exVal4Desc", _data).Trim
            _exDate5Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exDate5Desc", _data).Trim
            _exVal5Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exVal5Desc", _data).Trim
            _exText1Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exText1Desc", _data).Trim
            _exText2Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exText2Desc", _data).Trim
            _exCustCode1Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exCustCode1Desc", _data).Trim
            _exCustCode2Desc = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_exCustCode2Desc", _data).Trim

            ' The template name is unpacked under _reportTemplate, the key AddInsertParameters
            ' writes, and it is trimmed like every other packed value.
            _reportTemplate = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_reportTemplate", _data).Trim
            ' The mail settings are trimmed on load. Spaces around an address entered through the
            ' setter are saved with it, but they are gone once the record is fetched again.
            _verifyMail = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_verifyMail", _data).Trim
            _rejectMail = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_rejectMail", _data).Trim
            _releaseMail = BO.BusinessRules.ClassSchema(Of SD).GetSubData("_releaseMail", _data).Trim

        End Sub
        '=================================================================================
        Protected Overrides Sub DataPortal_Insert()
            ' ConnectionManager supplies the connection for this database and releases it at End
            ' Using.
            Using cm As ConnectionManager = ConnectionManager.GetManager
                ' The connection comes from ConnectionManager.GetManager and is handed to
                ' ExecuteInsert. ExecuteInsert neither opens nor closes it, and the manager is
                ' disposed at End Using after the command has run.
                ExecuteInsert(cm.Connection)
            End Using
        End Sub
        '=================================================================================
        Private Sub ExecuteInsert(ByVal cn As Data.SqlClient.SqlConnection)
            ' The command is disposed at End Using, whether ExecuteNonQuery succeeds or throws.
            Using _sqlC As Data.SqlClient.SqlCommand = cn.CreateSQLCommand
                ' With CommandType.StoredProcedure, CommandText is taken as a procedure name, and
                ' SqlClient binds the parameters by their names. The order in which
                ' AddInsertParameters adds them does not matter to the call.
                _sqlC.CommandType = CommandType.StoredProcedure
                ' Insert and update both run this stored procedure with the same parameters from
                ' AddInsertParameters. Whether the object is new only decides which data portal
                ' method runs, not what is sent to the database.
                _sqlC.CommandText = "velvatix_RFMSC_InsertUpdate"
                ' AddInsertParameters rewrites _data on this instance as it packs. After the call
                ' the packed string matches the fields, and @PSM_DATA carries that string.
                AddInsertParameters(_sqlC)
                ' An error raised by the stored procedure leaves through the data portal, so Save
                ' throws instead of returning an object. The caller still holds its earlier
                ' instance, and the info list cache has already been cleared by Save.
                _sqlC.ExecuteNonQuery()
            End Using
        End Sub
        '=================================================================================
        Private Sub AddInsertParameters(ByVal cm As Data.SqlClient.SqlCommand)
            'the sp handles new/update
            cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
            ' This is the same table code constant used by the fetch and the delete, so all three
            ' work on the same row.
            cm.Parameters.AddWithValue("@VELVATIX_TB", STR_OTD)
            ' The LOOKUP column gets Dag trimmed, while the value held in the object keeps any
            ' spaces that were assigned.
            cm.Parameters.AddWithValue("@LOOKUP", _dag.Trim)
            ' Today has no time part, so UPDATED records only the date of the last save.
            cm.Parameters.AddWithValue("@UPDATED", New SmartDate(Today).DBValue)
            ' KEY_FIELDS gets the transaction type untrimmed, while FetchObject trims the column
            ' on load.
            cm.Parameters.AddWithValue("@KEY_FIELDS", _transType)
            ' The transaction type is also packed into _data, although FetchObject takes it from
            ' KEY_FIELDS.
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_transType", _transType, _data)
            ' Values are packed untrimmed. A setting assigned with surrounding spaces is stored
            ' with them in _data, even though FetchObject trims them off on the next load.
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_descriptn", _descriptn, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_credDeb", _credDeb, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_updateStock", _updateStock, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_manualNos", _manualNos, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_quotationExpiryDays", _quotationExpiryDays, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_enterDelDueDate", _enterDelDueDate, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_enterPmtDate", _enterPmtDate, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_accntPerLine", _accntPerLine, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_priceBaseDate", _priceBaseDate, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_seqCode", _seqCode, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_invInterface", _invInterface, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_stkInterface", _stkInterface, _data)
            ' Formulas are packed exactly as held. Nothing here evaluates them or checks a formula
            ' against its override.
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal01", _cal01, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal02", _cal02, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal03", _cal03, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal04", _cal04, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal05", _cal05, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal06", _cal06, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal07", _cal07, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal08", _cal08, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal09", _cal09, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal10", _cal10, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal11", _cal11, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal12", _cal12, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal13", _cal13, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal14", _cal14, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal15", _cal15, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal16", _cal16, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal17", _cal17, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal18", _cal18, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal19", _cal19, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal20", _cal20, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal01Override", _cal01Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal02Override", _cal02Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal03Override", _cal03Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal04Override", _cal04Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal05Override", _cal05Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal06Override", _cal06Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal07Override", _cal07Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal08Override", _cal08Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal09Override", _cal09Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal10Override", _cal10Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal11Override", _cal11Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal12Override", _cal12Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal13Override", _cal13Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal14Override", _cal14Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal15Override", _cal15Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal16Override", _cal16Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal17Override", _cal17Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal18Override", _cal18Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal19Override", _cal19Override, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cal20Override", _cal20Override, _data)
            ' Example: CreditBalValue set to 250 is packed as the text 250 under _creditBalValue,
            ' and no number type is involved at any point.
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_creditBalValue", _creditBalValue, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_salesQtyCode", _salesQtyCode, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_salesQtyCode2", _salesQtyCode2, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_salesVolumeCode", _salesVolumeCode, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_cogsCode", _cogsCode, _data)
            ' The flags are packed as their raw text. That is Y when set through the property, an
            ' empty string when cleared, or any other loaded text that the property never
            ' overwrote.
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM0", _dAnalM0, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM1", _dAnalM1, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM2", _dAnalM2, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM3", _dAnalM3, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM4", _dAnalM4, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM5", _dAnalM5, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM6", _dAnalM6, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM7", _dAnalM7, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM8", _dAnalM8, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_dAnalM9", _dAnalM9, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM0", _hAnalM0, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM1", _hAnalM1, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM2", _hAnalM2, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM3", _hAnalM3, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM4", _hAnalM4, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM5", _hAnalM5, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM6", _hAnalM6, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM7", _hAnalM7, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM8", _hAnalM8, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_hAnalM9", _hAnalM9, _data)
            '
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exDate1Desc", _exDate1Desc, _data)
            ' The fourteen captions are packed after the flags, each under a key equal to its
            ' field name.
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exVal1Desc", _exVal1Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exDate2Desc", _exDate2Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exVal2Desc", _exVal2Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exDate3Desc", _exDate3Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exVal3Desc", _exVal3Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exDate4Desc", _exDate4Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exVal4Desc", _exVal4Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exDate5Desc", _exDate5Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exVal5Desc", _exVal5Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exText1Desc", _exText1Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exText2Desc", _exText2Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exCustCode1Desc", _exCustCode1Desc, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_exCustCode2Desc", _exCustCode2Desc, _data)

            ' The template and mail settings are the last values packed before _data is added as
            ' @PSM_DATA.
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_reportTemplate", _reportTemplate, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_verifyMail", _verifyMail, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_rejectMail", _rejectMail, _data)
            BO.BusinessRules.ClassSchema(Of SD).SetSubData("_releaseMail", _releaseMail, _data)

            ' This parameter is added after every SetSubData call on _data, so it is set from the
            ' string as it stands once all fields have been packed.
            cm.Parameters.AddWithValue("@PSM_DATA", _data)
        End Sub
        '=================================================================================
        Protected Overrides Sub DataPortal_Update()
            ' The manager is obtained before the IsDirty test. A clean object still goes through
            ' GetManager and disposal, even though no command is sent.
            Using cm As ConnectionManager = ConnectionManager.GetManager
                ' Nothing is written when the object has no changes.
                If MyBase.IsDirty Then
                    ExecuteUpdate(cm.Connection)
                End If
            End Using
        End Sub
        '=================================================================================
        Private Sub ExecuteUpdate(ByVal cn As Data.SqlClient.SqlConnection)
            ' ExecuteUpdate repeats ExecuteInsert line for line. A change to how the record is
            ' written must be made in both methods, or new and existing records will be saved
            ' differently.
            Using _sqlC As Data.SqlClient.SqlCommand = cn.CreateSQLCommand
                _sqlC.CommandType = CommandType.StoredProcedure
                _sqlC.CommandText = "velvatix_RFMSC_InsertUpdate"
                AddInsertParameters(_sqlC)
                _sqlC.ExecuteNonQuery()
            End Using
        End Sub
        '=================================================================================
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Deleting a loaded object uses its own transaction type as the criteria and goes
            ' through the same SQL as DeleteSD.
            DataPortal_Delete(New Criteria(_transType))
        End Sub
        '=================================================================================
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            ' The delete gets its connection through ConnectionManager, while the fetch works
            ' through the LINQ to SQL data context.
            Using cm As ConnectionManager = ConnectionManager.GetManager
                ' cn here holds the SqlCommand; the connection is reached through cm.
                Using cn As Data.SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                    ' The delete runs as a text command rather than a stored procedure. All three
                    ' values go in as parameters, not as text joined into the SQL.
                    cn.CommandType = CommandType.Text
                    ' Only the row for this BE code, table code and transaction type is removed.
                    ' If none matches, nothing is deleted and no error is raised.
                    cn.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                    ' The BE code comes from this instance, which the constructor set from the
                    ' current context, not from the criteria. The If sends an empty string in
                    ' place of a null value.
                    cn.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                    ' The table code filter limits the delete to rows of this record type. Without
                    ' it, rows of other record types with the same BE code and key in the same
                    ' table would also match.
                    cn.Parameters.AddWithValue("@VELVATIX_TB", STR_OTD)
                    ' A null transaction type is sent as an empty string, so the parameter always
                    ' carries a value.
                    cn.Parameters.AddWithValue("@KEY_FIELDS", If(criteria.TransType, String.Empty))
                    ' The row count that ExecuteNonQuery returns is discarded, so the caller
                    ' cannot tell whether a row was removed.
                    cn.ExecuteNonQuery()
                End Using
            End Using
        End Sub
        ''' <summary>
        ''' The result is a new, unsaved copy under the new key. Nothing is written until it is
        ''' saved.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' The interface method returns Object. Callers that need the typed copy can call
            ' CloneSD directly and get the same new, unsaved object.
            Return CloneSD(newId)
        End Function


        ''' <summary>
        ''' The record is looked up in the current BE code. A key with no row gives an empty object,
        ''' as described at DataPortal_Fetch.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object
            ' getBO1 calls the Shared GetBO. The result depends only on id and the current
            ' context, not on this instance's own key or data.
            Return GetBO(id)
        End Function
        ''' <summary>
        ''' The interface's GetBO is implemented under another name because the class already has a
        ''' Shared GetBO(String), and VB does not allow an instance member with the same signature.
        ''' </summary>
        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
            ' This private member is what callers reach through an IGenPartObject reference, and
            ' it forwards to getBO1.
            Return getBO1(id)
        End Function

        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' The command list comes from Helper.Action.StandardReferenceCommands.
            Return Helper.Action.StandardReferenceCommands
        End Function

        Public Function myFullName() As String Implements IGenPartObject.myFullName
            ' This is the full runtime type name, including the namespace.
            Return Me.GetType.ToString
        End Function

        ''' <summary>
        ''' This short name is fixed and does not follow the runtime type, unlike myFullName.
        ''' </summary>
        Public Function myName() As String Implements IGenPartObject.myName
            Return "SD"
        End Function

        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' This returns the shared info list, the same one Save clears before each save.
            Return SDInfoList.GetSDInfoList
        End Function


        ''' <summary>
        ''' The answer comes from SDInfoList rather than from a direct query on the table.
        ''' </summary>
        Public Shared Function Exists(ByVal transType As String) As Boolean
            ' The answer is only as current as SDInfoList. Save clears that list's cache before
            ' writing, but DeleteSD and DataPortal_Delete make no such call.
            Return SDInfoList.ContainsCode(transType)
        End Function

        ''' <summary>
        ''' These are captions for the extra fields, packed into _data like the other settings.
        ''' Unlike the analysis flags, they carry no permission checks.
        ''' </summary>
        Public Property ExDate1Desc() As String
            Get
                Return _exDate1Desc
            End Get
            Set(ByVal value As String)
                ' Nothing becomes an empty string, so a cleared caption is packed as an empty
                ' value under its key on the next save.
                If value Is Nothing Then value = String.Empty
                If Not _exDate1Desc.Equals(value) Then
                    _exDate1Desc = value
                    PropertyHasChanged("ExDate1Desc")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ExVal1Desc to ExVal5Desc share their numbers with ExDate1Desc to ExDate5Desc, but each
        ''' of the ten is stored and changed on its own.
        ''' </summary>
        Public Property ExVal1Desc() As String
            Get
                Return _exVal1Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exVal1Desc.Equals(value) Then
                    _exVal1Desc = value
                    PropertyHasChanged("ExVal1Desc")
                End If
            End Set
        End Property

        Public Property ExDate2Desc() As String
            Get
                Return _exDate2Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exDate2Desc.Equals(value) Then
                    _exDate2Desc = value
                    PropertyHasChanged("ExDate2Desc")
                End If
            End Set
        End Property

        Public Property ExVal2Desc() As String
            Get
                Return _exVal2Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exVal2Desc.Equals(value) Then
                    _exVal2Desc = value
                    PropertyHasChanged("ExVal2Desc")
                End If
            End Set
        End Property

        Public Property ExDate3Desc() As String
            Get
                Return _exDate3Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exDate3Desc.Equals(value) Then
                    _exDate3Desc = value
                    PropertyHasChanged("ExDate3Desc")
                End If
            End Set
        End Property

        Public Property ExVal3Desc() As String
            Get
                Return _exVal3Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exVal3Desc.Equals(value) Then
                    _exVal3Desc = value
                    PropertyHasChanged("ExVal3Desc")
                End If
            End Set
        End Property

        Public Property ExDate4Desc() As String
            Get
                Return _exDate4Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exDate4Desc.Equals(value) Then
                    _exDate4Desc = value
                    PropertyHasChanged("ExDate4Desc")
                End If
            End Set
        End Property

        Public Property ExVal4Desc() As String
            Get
                Return _exVal4Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exVal4Desc.Equals(value) Then
                    _exVal4Desc = value
                    PropertyHasChanged("ExVal4Desc")
                End If
            End Set
        End Property

        Public Property ExDate5Desc() As String
            Get
                Return _exDate5Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exDate5Desc.Equals(value) Then
                    _exDate5Desc = value
                    PropertyHasChanged("ExDate5Desc")
                End If
            End Set
        End Property

        Public Property ExVal5Desc() As String
            Get
                Return _exVal5Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exVal5Desc.Equals(value) Then
                    _exVal5Desc = value
                    PropertyHasChanged("ExVal5Desc")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ExText1Desc and ExText2Desc, like the ExCustCode captions after them, follow the same
        ''' Nothing and change rules as the date and value captions.
        ''' </summary>
        Public Property ExText1Desc() As String
            Get
                Return _exText1Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exText1Desc.Equals(value) Then
                    _exText1Desc = value
                    PropertyHasChanged("ExText1Desc")
                End If
            End Set
        End Property

        Public Property ExText2Desc() As String
            Get
                Return _exText2Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exText2Desc.Equals(value) Then
                    _exText2Desc = value
                    PropertyHasChanged("ExText2Desc")
                End If
            End Set
        End Property

        Public Property ExCustCode1Desc() As String
            Get
                Return _exCustCode1Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exCustCode1Desc.Equals(value) Then
                    _exCustCode1Desc = value
                    PropertyHasChanged("ExCustCode1Desc")
                End If
            End Set
        End Property

        Public Property ExCustCode2Desc() As String
            Get
                Return _exCustCode2Desc
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _exCustCode2Desc.Equals(value) Then
                    _exCustCode2Desc = value
                    PropertyHasChanged("ExCustCode2Desc")
                End If
            End Set
        End Property

        '=================================================================================
        <Serializable()> Private Class Criteria
            ''' <summary>
            ''' Criteria carries only the transaction type. The BE code is not part of it and always
            ''' comes from the instance the data portal works on. The class is serializable so it
            ''' can cross the data portal.
            ''' </summary>
            Public TransType As String
            ''' <summary>
            ''' The constructor copies the key as given, with no trimming and no Nothing check. Of
            ''' the methods shown, only DataPortal_Delete replaces a Nothing key with an empty
            ''' string before using it.
            ''' </summary>
            Public Sub New(ByVal transType As String)
                Me.TransType = transType
            End Sub
        End Class
        '=================================================================================
    End Class

End Namespace
