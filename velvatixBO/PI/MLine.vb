' Models one stock movement line as a CSLA child business object that holds the item, location,
' quantity, cost, analysis and document-reference fields, keeps its derived amounts consistent,
' validates itself and writes its own database rows. Most string setters accept "." to copy the
' same field from the parent MLines collection's PrevLine. Setters call PropertyHasChanged, and
' Costs_PropertyChanged reacts by running the Step1 to Step6 chain, which keeps quantity, unit
' cost (_val02), transaction amount, conversion rate, base amount and _latValue in step. The
' movement-type record returned by MvmntTypeInfo decides the line's direction (RiInd), which rules
' apply and how values are signed, and most custom validators pass at once for lines flagged as
' GRN or picking. Insert, Update and DeleteSelf need the owning M passed in, because its _DTB and
' _hold choose the procedures and tables, and each line is written as a main row plus an _EXT row.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports System.Xml
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Imports velvatix.BO.LA
Imports velvatix.BO.PO
Imports velvatix.BO.PB
Imports velvatix.BO.FA
Imports velvatix.BO.DM
Imports velvatix.BO.DataAccess
Imports velvatix.UsrMan

Namespace PI
<Serializable()> _
Partial Public Class MLine
    Inherits BusinessBase(Of MLine)
    Implements ICurrencyConvertable, iVariableBag, IDocLink
    ''' <summary>
    ''' These three codes are the RiInd values. SQuantity, MapMovementLineValue, SplitLine and the
    ''' clone methods sign or swap values by them, and a line whose RiInd is any other value gets a
    ''' signed quantity of 0.
    ''' </summary>
    Public Const STR_Transfer As String = "T"
    Public Const STR_Receipt As String = "R"
    Public Const STR_Issue As String = "I"
    ''' <summary>
    ''' These are resource keys passed to SatResourceProxy.ResStr. SplitLine throws
    ''' STR_IA_SPLIT_AMOUNT_TOO_BIG when asked to split off more than the line holds.
    ''' </summary>
    Private Const STR_IA_SPLIT_AMOUNT_TOO_BIG As String = "IA_SPLIT_AMOUNT_TOO_BIG"
    Private Const STR_REFERENCE_EXISTED As String = "REFERENCE_EXISTED"

    ''' <summary>
    ''' _isRecalledLine and _tips are plain fields with no logic here. _tips backs the Tips property
    ''' and keeps the raw escaped text.
    ''' </summary>
    Friend _isRecalledLine As Boolean
    Public _tips As String

    Private _mvmntRef As String
    ''' <summary>
    ''' This setter shows the pattern most setters in this class follow. Nothing becomes an empty
    ''' string. "." copies the field from the parent MLines collection's PrevLine, so the line must
    ''' already sit in an MLines parent or the lookup throws. PropertyHasChanged is raised only when
    ''' the value really differs, and in CSLA that marks the object dirty, reruns the property's
    ''' rules and raises PropertyChanged.
    ''' </summary>
    Public Property MvmntRef() As String
        Get
            CanReadProperty("MvmntRef", True)
            Return _mvmntRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MvmntRef", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._mvmntRef
            End If
            If Not _mvmntRef.Equals(value) Then
                _mvmntRef = value
                PropertyHasChanged("MvmntRef")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The line number is stored as text so it can be sent straight as MVMNT_LINE. The setter pads
    ''' it to four digits, so 7 becomes "0007". The getter converts it back, and Nz supplies "0"
    ''' when the field is Nothing.
    ''' </summary>
    Friend _mvmntLine As String
    Friend Property MvmntLine() As Integer
        Get

            Return CInt(StrUtilities.Nz(_mvmntLine, "0"))
        End Get
        Set(ByVal value As Integer)
            _mvmntLine = String.Format("{0:0000}", value)
        End Set
    End Property
    Friend _mmKeyId As String

    Private _mvmntDate As SmartDate
    ''' <summary>
    ''' Exposes the SmartDate as text; "." copies PrevLine's date text. The date also feeds the
    ''' DateInPeriod rule, the "MD" variable and both written rows.
    ''' </summary>
    Public Property MvmntDate() As String
        Get
            CanReadProperty("MvmntDate", True)
            Return _mvmntDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MvmntDate", True)
            value = StrUtilities.Nz(value, String.Empty)
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._mvmntDate.Text
            End If
            If Not _mvmntDate.Equals(value) Then
                _mvmntDate.Text = value
                PropertyHasChanged("MvmntDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the SmartDate structure itself for ICurrencyConvertable, whereas MvmntDate returns
    ''' only its text.
    ''' </summary>
    Public Function SDate() As SmartDate Implements ICurrencyConvertable.SDate
        Return _mvmntDate
    End Function
    Friend _sequence As Integer

    ''' <summary>
    ''' _status is recomputed by ICContext.GetStatus when the item changes and when a transfer copy
    ''' is made. It is written as STATUS and tested for "05" and "85" in MapMovementLineValue.
    ''' </summary>
    Friend _status As String

    Private _itemCode As String
    ''' <summary>
    ''' Changing the item triggers the ItemCode branch of Costs_PropertyChanged. That branch reloads
    ''' status, standard cost and units, applies the movement-type preset and refreshes the free
    ''' balance.
    ''' </summary>
    Public Property ItemCode() As String
        Get
            CanReadProperty("ItemCode", True)
            Return _itemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._itemCode
            End If
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks up the item record by _itemCode on every call and caches nothing. Description, Units,
    ''' RoundQty, the cost lookups and many GetVariable cases all repeat this lookup.
    ''' </summary>
    Public Function ItemInfo() As IRInfo
        Return IRInfoList.GetIRinfo(_itemCode)
    End Function
    Public ReadOnly Property Description() As String
        Get
            Return ItemInfo.Description
        End Get
    End Property

    Private _location As String
    ''' <summary>
    ''' A location change refreshes the cached free balance through Costs_PropertyChanged. Location
    ''' and ItemCode together select the lines summed by both quantity checks.
    ''' </summary>
    Public Property Location() As String
        Get
            CanReadProperty("Location", True)
            Return _location
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Location", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._location
            End If
            If Not _location.Equals(value) Then
                _location = value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property

    Private _batchLine As String
    ''' <summary>
    ''' The attribute marks this as a key field for data binding (isPrimaryKey True, isIdentity
    ''' False). The value is held as text: the getter reads a Nothing field as 0, and the setter has
    ''' no write-permission check, compares numerically and stores plain digits, so 12 becomes "12".
    ''' AddInsertParameters pads it to five digits later.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public Property BatchLine() As Integer
        Get
            CanReadProperty("BatchLine", True)
            Return CInt(StrUtilities.Nz(_batchLine, CStr(0)))
        End Get
        Set(ByVal value As Integer)
            If Not CInt(StrUtilities.Nz(_batchLine, CStr(0))).Equals(value) Then
                _batchLine = CStr(value)

                PropertyHasChanged("BatchLine")

            End If
        End Set
    End Property

    Private _recptRef As String
    Public Property RecptRef() As String
        Get
            CanReadProperty("RecptRef", True)
            Return _recptRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RecptRef", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._recptRef
            End If
            If Not _recptRef.Equals(value) Then
                _recptRef = value
                PropertyHasChanged("RecptRef")
            End If
        End Set
    End Property

    Private _quantity As SmartFloat
    ''' <summary>
    ''' The format has no minus sign in its negative section and an empty zero section, so -1234.5
    ''' displays as "1,234.5" and 0 displays as an empty string. The sign is carried by SQuantity
    ''' instead. The setter reads Nothing as "0" and "." as PrevLine's quantity, rounds the parsed
    ''' value with the item's RoundQty, and the raised change starts Step1_Recal_Qty.
    ''' </summary>
    Public Property Quantity() As String
        Get

            Return String.Format("{0:#,###.#####;#,###.#####;}", _quantity.Float)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Quantity", True)
            value = StrUtilities.Nz(value, CStr(0))
            If value = "." Then
                value = CStr(DirectCast(Parent, MLines).PrevLine._quantity.Float)
            End If
            If Not _quantity.Equals(value) Then
                _quantity.Text = value
                _quantity.Float = ItemInfo.RoundQty(_quantity.Float)
                PropertyHasChanged("Quantity")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns only the magnitude. SplitLine and MapMovementLineValue work on it and take the sign
    ''' from RiInd separately.
    ''' </summary>
    Public Function AbsQuantity() As Decimal
        Return Math.Abs(_quantity.Float)
    End Function
    ''' <summary>
    ''' Signed quantity used for totals, balance checks and the QUANTITY column: Receipt is
    ''' positive, Issue and Transfer are negative, and anything else is 0. A stored -5 and a stored
    ''' 5 on an Issue line both give -5, because the sign comes from RiInd and not from the stored
    ''' value.
    ''' </summary>
    Public ReadOnly Property SQuantity() As Decimal
        Get
            Select Case RiInd
                Case STR_Receipt
                    Return AbsQuantity()
                Case STR_Issue, STR_Transfer
                    Return AbsQuantity() * -1
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    Private _units As String
    ''' <summary>
    ''' Returns the item's current stock unit, not the _units field. UnitDesc below uses the field,
    ''' which is filled from the reader, from XML or on an item change.
    ''' </summary>
    Public ReadOnly Property Units() As String
        Get
            CanReadProperty("Units", True)
            Return ItemInfo.UnitStock
        End Get
    End Property
    ''' <summary>
    ''' Formats "code-description" from the UNIT_CODE lookup, so unit "KG" with description
    ''' "Kilogram" shows as "KG-Kilogram".
    ''' </summary>
    Public ReadOnly Property UnitDesc() As String
        Get
            Return String.Format("{0}-{1}", _units, LOOKUPInfoList.GetLOOKUPInfo("UNIT_CODE", _units).Descriptn)
        End Get
    End Property

    Friend _mvmntType As String
    ''' <summary>
    ''' There is no setter, so the type changes only through the _mvmntType field, as the factories,
    ''' fetch paths and Explode do.
    ''' </summary>
    Public ReadOnly Property MvmntType() As String
        Get
            Return _mvmntType
        End Get
    End Property
    Friend _riInd As String
    ''' <summary>
    ''' Filled lazily from the movement type's Rit and then cached in _riInd. It is not re-derived
    ''' if _mvmntType changes later, so CloneTransferReceiptLine and Explode, which change direction
    ''' or type, set _riInd themselves.
    ''' </summary>
    Public ReadOnly Property RiInd() As String
        Get
            If String.IsNullOrEmpty(_riInd) Then
                _riInd = MvmntTypeInfo.Rit
            End If
            Return _riInd
        End Get
    End Property
    ''' <summary>
    ''' Picks the movement-type record. GRN and picking lines use their own lookups and all other
    ''' lines use MDInfoList. The record is fetched again on every call from rules, persistence and
    ''' costing.
    ''' </summary>
    Public Function MvmntTypeInfo() As MDInfo
        If _isGRN Then
            Return MDInfo.Get_GRN_MDinfo(_mvmntType)
        ElseIf _isPicking Then
            Return MDInfo.Get_PICK_MDinfo(_mvmntType)
        End If
        Return MDInfoList.GetMDinfo(_mvmntType)
    End Function

    Private _period As SmartPeriod
    ''' <summary>
    ''' Read-only for callers. The period text is set by GenerateGRNLine, GeneratePickLine and both
    ''' fetch paths, and is sent as PERIOD for both rows.
    ''' </summary>
    Public ReadOnly Property Period() As String
        Get
            CanReadProperty("Period", True)

            Return _period.Text
        End Get
    End Property
    Public Function SPeriod() As SmartPeriod Implements ICurrencyConvertable.SPeriod
        Return _period
    End Function
    ''' <summary>
    ''' Both flags come straight from the movement type. The same settings are written as Y/N
    ''' strings through PhBalanceYN and OrderBalanceYN.
    ''' </summary>
    Public ReadOnly Property UpdtePhys() As Boolean
        Get
            CanReadProperty("UpdtePhys", True)

            Return MvmntTypeInfo.PhBalance
        End Get
    End Property
    Public ReadOnly Property UpdteOrdr() As Boolean
        Get
            CanReadProperty("UpdteOrdr", True)

            Return MvmntTypeInfo.OrderBalance
        End Get
    End Property

    Private _allocRef As String
    ''' <summary>
    ''' Unlike most setters here, AllocRef and IdAlloc do not accept "." to copy from the previous
    ''' line. A transfer copy clears _allocRef.
    ''' </summary>
    Public Property AllocRef() As String
        Get
            CanReadProperty("AllocRef", True)
            Return _allocRef
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AllocRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _allocRef.Equals(value) Then
                _allocRef = value
                PropertyHasChanged("AllocRef")
            End If
        End Set
    End Property

    Friend _auditDate As SmartDate
    ''' <summary>
    ''' This setter has no write-permission check. The value is required only when the movement
    ''' type's AuditDate flag is set, through AuditDateValidator.
    ''' </summary>
    Public Property AuditDate() As String
        Get
            CanReadProperty("AuditDate", True)

            Return _auditDate.Text
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._auditDate.Text
            End If
            If Not _auditDate.Equals(value) Then
                _auditDate.Text = value
                PropertyHasChanged("AuditDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' _serialIdx and _linkedText are loaded from the reader and written back unchanged. CloneLine
    ''' resets _idEntered to the current user code on the copy.
    ''' </summary>
    Friend _serialIdx As String
    Friend _linkedText As String
    Friend _idEntered As String

    Private _idAlloc As String
    Public Property IdAlloc() As String
        Get
            CanReadProperty("IdAlloc", True)
            Return _idAlloc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IdAlloc", True)
            If value Is Nothing Then value = String.Empty
            If Not _idAlloc.Equals(value) Then
                _idAlloc = value
                PropertyHasChanged("IdAlloc")
            End If
        End Set
    End Property

    Private _accntCode As String
    ''' <summary>
    ''' This is also the account seen through ICurrencyConvertable. It is required and must be a
    ''' live code only when the movement type sets AccntPerLine.
    ''' </summary>
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            CanReadProperty("AccntCode", True)
            Return _accntCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AccntCode", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._accntCode
            End If
            If Not _accntCode.Equals(value) Then
                _accntCode = value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property

    Private _assetCode As String
    ''' <summary>
    ''' Checked against ARInfoList only when the movement type sets AssetCodePerLine. AssetSub has
    ''' no rule of its own.
    ''' </summary>
    Public Property AssetCode() As String
        Get
            CanReadProperty("AssetCode", True)
            Return _assetCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetCode", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._assetCode
            End If
            If Not _assetCode.Equals(value) Then
                _assetCode = value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property
    Private _assetSub As String
    Public Property AssetSub() As String
        Get
            CanReadProperty("AssetSub", True)
            Return _assetSub
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetSub", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._assetSub
            End If
            If Not _assetSub.Equals(value) Then
                _assetSub = value
                PropertyHasChanged("AssetSub")
            End If
        End Set
    End Property

    Private _analM0 As String
    ''' <summary>
    ''' AnalM0 to AnalM9 share the same pattern. Each has an MValidator rule whose category is M0 to
    ''' M9, and GetVariable exposes them under the same names.
    ''' </summary>
    Public Property AnalM0() As String
        Get
            CanReadProperty("AnalM0", True)
            Return _analM0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM0", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM0
            End If
            If Not _analM0.Equals(value) Then
                _analM0 = value
                PropertyHasChanged("AnalM0")
            End If
        End Set
    End Property
    Private _analM1 As String
    Public Property AnalM1() As String
        Get
            CanReadProperty("AnalM1", True)
            Return _analM1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM1", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM1
            End If
            If Not _analM1.Equals(value) Then
                _analM1 = value
                PropertyHasChanged("AnalM1")
            End If
        End Set
    End Property

    Private _analM2 As String
    Public Property AnalM2() As String
        Get
            CanReadProperty("AnalM2", True)
            Return _analM2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM2", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM2
            End If
            If Not _analM2.Equals(value) Then
                _analM2 = value
                PropertyHasChanged("AnalM2")
            End If
        End Set
    End Property

    Private _analM3 As String
    Public Property AnalM3() As String
        Get
            CanReadProperty("AnalM3", True)
            Return _analM3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM3", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM3
            End If
            If Not _analM3.Equals(value) Then
                _analM3 = value
                PropertyHasChanged("AnalM3")
            End If
        End Set
    End Property

    Private _analM4 As String
    Public Property AnalM4() As String
        Get
            CanReadProperty("AnalM4", True)
            Return _analM4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM4", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM4
            End If
            If Not _analM4.Equals(value) Then
                _analM4 = value
                PropertyHasChanged("AnalM4")
            End If
        End Set
    End Property

    Private _analM5 As String
    Public Property AnalM5() As String
        Get
            CanReadProperty("AnalM5", True)
            Return _analM5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM5", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM5
            End If
            If Not _analM5.Equals(value) Then
                _analM5 = value
                PropertyHasChanged("AnalM5")
            End If
        End Set
    End Property

    Private _analM6 As String
    Public Property AnalM6() As String
        Get
            CanReadProperty("AnalM6", True)
            Return _analM6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM6", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM6
            End If
            If Not _analM6.Equals(value) Then
                _analM6 = value
                PropertyHasChanged("AnalM6")
            End If
        End Set
    End Property

    Private _analM7 As String
    Public Property AnalM7() As String
        Get
            CanReadProperty("AnalM7", True)
            Return _analM7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM7", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM7
            End If
            If Not _analM7.Equals(value) Then
                _analM7 = value
                PropertyHasChanged("AnalM7")
            End If
        End Set
    End Property

    Private _analM8 As String
    Public Property AnalM8() As String
        Get
            CanReadProperty("AnalM8", True)
            Return _analM8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM8", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM8
            End If
            If Not _analM8.Equals(value) Then
                _analM8 = value
                PropertyHasChanged("AnalM8")
            End If
        End Set
    End Property

    Private _analM9 As String
    Public Property AnalM9() As String
        Get
            CanReadProperty("AnalM9", True)
            Return _analM9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalM9", True)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._analM9
            End If
            If Not _analM9.Equals(value) Then
                _analM9 = value
                PropertyHasChanged("AnalM9")
            End If
        End Set
    End Property

    Public _origLineNo As String

    ''' <summary>
    ''' The public field and the property share one SmartFloat. The getter formats with
    ''' ToFinancialAmountStr, and the setter reads Nothing as "0" and "." as PrevLine's value.
    ''' </summary>
    Public _poValue As SmartFloat
    Public Property PoValue() As String
        Get

            Return _poValue.Float.ToFinancialAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PoValue", True)
            value = StrUtilities.Nz(value, CStr(0))
            If value = "." Then
                value = CStr(DirectCast(Parent, MLines).PrevLine._poValue.Float)
            End If
            If Not _poValue.Equals(value) Then
                _poValue.Text = value
                PropertyHasChanged("PoValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' String view of the unit cost held in _val02. Unlike Cost, the setter does not round through
    ''' RoundBV, but it raises "Cost", so it drives the same Step2_Recal_Cost path.
    ''' </summary>
    Public Property CostStr() As String
        Get
            Return _val02.Float.ToBusinessAmountStr()
        End Get
        Set(ByVal value As String)
            value = Strutilities.Nz(value, String.Empty)
            If Not _val02.Equals(value) Then
                _val02.Text = value
                PropertyHasChanged("Cost")
            End If
        End Set
    End Property

    Private _convCode As String
    ''' <summary>
    ''' Raising ConvCode makes Costs_PropertyChanged run Step4_Recal_ConvCode, which reloads the
    ''' default rate and recomputes the base amount and _latValue.
    ''' </summary>
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            value = StrUtilities.Nz(value, String.Empty)
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Fetches a converter for the current code on every call; Step4, Step5 and Step6 each ask for
    ''' it again.
    ''' </summary>
    Public Function myConverter() As ICurrencyConverter
        Return CNInfoList.GetConverter(ConvCode, Me)
    End Function

    ''' <summary>
    ''' The getter turns two-character escapes into real line breaks. [\\,\/] matches a backslash,
    ''' comma or slash, and [n,r,l] matches n, comma, r or l, so "a\nb" and "a/rb" both read back
    ''' with a newline between the letters. The setter stores the text unchanged.
    ''' </summary>
    Public Property Tips() As String
        Get
            Return Regex.Replace(_tips, "[\\,\/][n,r,l]", Environment.NewLine)
        End Get
        Set(ByVal value As String)
            value = Strutilities.Nz(value, String.Empty)
            If Not _tips.Equals(value) Then
                _tips = value
                PropertyHasChanged("Tips")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object's identity. It is built from reference, line and batch
    ''' line, for example "R100:0003:2". NextBatchLineNumber relies on Equals(Me) to skip this line,
    ''' and a fresh clone shares the value until its batch line changes.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}:{2}", _mvmntRef, _mvmntLine, _batchLine)
    End Function


#Region "Transfer Movements"

    Private _toLocation As String
    Public Property ToLocation() As String
        Get
            Return _toLocation
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toLocation
            End If
            If Not _toLocation.Equals(value) Then
                _toLocation = value
                PropertyHasChanged("ToLocation")
            End If
        End Set
    End Property
    ''' <summary>
    ''' ToAnalM0 to ToAnalM9 mirror AnalM0 to AnalM9 with the same "." rule, but without permission
    ''' checks.
    ''' </summary>
    Public Property ToAnalM0() As String
        Get
            Return _toAnalM0
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM0
            End If
            If Not _toAnalM0.Equals(value) Then
                _toAnalM0 = value
                PropertyHasChanged("ToAnalM0")
            End If
        End Set
    End Property
    Public Property ToAnalM1() As String
        Get
            Return _toAnalM1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM1
            End If
            If Not _toAnalM1.Equals(value) Then
                _toAnalM1 = value
                PropertyHasChanged("ToAnalM1")
            End If
        End Set
    End Property
    Public Property ToAnalM2() As String
        Get
            Return _toAnalM2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM2
            End If
            If Not _toAnalM2.Equals(value) Then
                _toAnalM2 = value
                PropertyHasChanged("ToAnalM2")
            End If
        End Set
    End Property
    Public Property ToAnalM3() As String
        Get
            Return _toAnalM3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM3
            End If
            If Not _toAnalM3.Equals(value) Then
                _toAnalM3 = value
                PropertyHasChanged("ToAnalM3")
            End If
        End Set
    End Property
    Public Property ToAnalM4() As String
        Get
            Return _toAnalM4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM4
            End If
            If Not _toAnalM4.Equals(value) Then
                _toAnalM4 = value
                PropertyHasChanged("ToAnalM4")
            End If
        End Set
    End Property
    Public Property ToAnalM5() As String
        Get
            Return _toAnalM5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM5
            End If
            If Not _toAnalM5.Equals(value) Then
                _toAnalM5 = value
                PropertyHasChanged("ToAnalM5")
            End If
        End Set
    End Property
    Public Property ToAnalM6() As String
        Get
            Return _toAnalM6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM6
            End If
            If Not _toAnalM6.Equals(value) Then
                _toAnalM6 = value
                PropertyHasChanged("ToAnalM6")
            End If
        End Set
    End Property
    Public Property ToAnalM7() As String
        Get
            Return _toAnalM7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM7
            End If
            If Not _toAnalM7.Equals(value) Then
                _toAnalM7 = value
                PropertyHasChanged("ToAnalM7")
            End If
        End Set
    End Property
    Public Property ToAnalM8() As String
        Get
            Return _toAnalM8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM8
            End If
            If Not _toAnalM8.Equals(value) Then
                _toAnalM8 = value
                PropertyHasChanged("ToAnalM8")
            End If
        End Set
    End Property
    Public Property ToAnalM9() As String
        Get
            Return _toAnalM9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If value = "." Then
                value = DirectCast(Parent, MLines).PrevLine._toAnalM9
            End If
            If Not _toAnalM9.Equals(value) Then
                _toAnalM9 = value
                PropertyHasChanged("ToAnalM9")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Backing fields for the To-side analysis properties, filled from the TO_ANAL_M0..9 columns.
    ''' </summary>
    Private _toAnalM0 As String
    Private _toAnalM1 As String
    Private _toAnalM2 As String
    Private _toAnalM3 As String
    Private _toAnalM4 As String
    Private _toAnalM5 As String
    Private _toAnalM6 As String
    Private _toAnalM7 As String
    Private _toAnalM8 As String
    Private _toAnalM9 As String

#End Region

#Region " Cache value for compare purpose"
    ''' <summary>
    ''' Set by GenerateGRNLine and GeneratePickLine. Either flag switches MvmntTypeInfo to the GRN
    ''' or picking lookup and makes the quantity checks, FinalCheckQuantity and most custom
    ''' validators pass without checking.
    ''' </summary>
    Friend _isGRN As Boolean
    Friend _isPicking As Boolean

#End Region


#Region " Calculation Fields"
    ''' <summary>
    ''' _itemBalance caches the free balance as display text. CalculateItemBalance refreshes it on
    ''' item or location changes.
    ''' </summary>
    Private _itemBalance As String
    Private _lotNo As String
    Friend _prodDate As SmartDate
    Friend _expiryDate As SmartDate
    Private _serialNo As String
    Private _barCode As String
    ''' <summary>
    ''' Amount in the line's conversion currency. Step1 and Step2 keep it equal to signed quantity
    ''' times the rounded unit cost.
    ''' </summary>
    Friend _txnAmount As SmartFloat

    ''' <summary>
    ''' Rate between _txnAmount and _amount. Step5 forces it to 1 whenever ConvCode is empty.
    ''' </summary>
    Private _convRate As Decimal

    ''' <summary>
    ''' Base-currency amount. Step5 copies it, rounded, into _latValue, and the LatValue setter
    ''' copies it back the other way.
    ''' </summary>
    Friend _amount As SmartFloat
    Friend _val01 As SmartFloat
    ''' <summary>
    ''' _val02 is the unit cost behind Cost and CostStr. _val01 holds the item's standard cost, and
    ''' _val03 holds its average cost on non-receipt lines. _val04 to _val15 are only loaded, saved
    ''' and exposed as V04..V15 and Val04..Val15.
    ''' </summary>
    Friend _val02 As SmartFloat
    Friend _val03 As SmartFloat
    Friend _val04 As SmartFloat
    Friend _val05 As SmartFloat
    Friend _val06 As SmartFloat
    Friend _val07 As SmartFloat
    Friend _val08 As SmartFloat
    Friend _val09 As SmartFloat
    Friend _val10 As SmartFloat
    Friend _val11 As SmartFloat
    Friend _val12 As SmartFloat
    Friend _val13 As SmartFloat
    Friend _val14 As SmartFloat
    Friend _val15 As SmartFloat
#End Region

#Region " External"
    ''' <summary>
    ''' Order, invoice and document cross-references, read and written only through the _EXT row.
    ''' </summary>
    Private _salesOrd As String
    Private _salesOrdLine As String
    Private _purchOrd As String
    Private _purchOrdLine As String
    Private _workOrd As String
    Private _workOrdTask As String
    Private _invoiceNo As String
    Private _invoiceLine As String
    Private _docPref1 As String
    Private _docPref2 As String
    Private _docPref3 As String
    Private _docPref4 As String
    Friend _docNo1 As SmartInt32
    Friend _docNo2 As SmartInt32
    Friend _docNo3 As SmartInt32
    Friend _docNo4 As SmartInt32

    Private _movDesc1 As String
    Private _movDesc2 As String
    Private _movDesc3 As String
    Private _movDesc4 As String
    Private _movDesc5 As String
    Friend _movDate1 As SmartDate
    Friend _movDate2 As SmartDate
    Friend _movDate3 As SmartDate
    Friend _movDate4 As SmartDate
    Friend _movDate5 As SmartDate


#End Region

    ''' <summary>
    ''' Returns 0 for a line with no parent. Otherwise it returns whatever total holds after the
    ''' parent's SubTotal call for this item.
    ''' </summary>
    Friend Function SubTotalItemLikeMe() As Decimal
        If Parent Is Nothing Then Return 0
        Dim total As Decimal
        DirectCast(Parent, MLines).SubTotal(ItemCode, total, 0)
        Return total
    End Function
    ''' <summary>
    ''' Re-runs the rules attached to "Quantity", except on GRN and picking lines.
    ''' </summary>
    Friend Sub FinalCheckQuantity()
        If _isGRN OrElse _isPicking Then Exit Sub
        ValidationRules.CheckRules("Quantity")
    End Sub

    ''' <summary>
    ''' Passes this line's reference and False to GetLastLineOfMvmntRef on M.
    ''' </summary>
    Public Function GetLastLineOfMREF1() As Integer
        Return M.GetLastLineOfMvmntRef(_mvmntRef, False)
    End Function

    ''' <summary>
    ''' SetAsNew and MarkMeAsClean expose CSLA's protected MarkNew and MarkOld to code in the same
    ''' assembly.
    ''' </summary>
    Friend Sub SetAsNew()
        Me.MarkNew()
    End Sub
    ''' <summary>
    ''' A category that NDInfoList does not know is never needed, so MValidator skips it; known
    ''' categories defer to the movement type.
    ''' </summary>
    Public Function NeedM(ByVal MCategory As String) As Boolean


        If Not NDInfoList.ContainsCode(MCategory) Then Return False

        Return MvmntTypeInfo.NeedM(MCategory)
    End Function
#Region " Clone & Split Line"

    ''' <summary>
    ''' Splits a Transfer line into two lines. This line is turned into the Issue side, and a copy
    ''' becomes the Receipt side with From and To swapped. Any line that is not a Transfer returns
    ''' Nothing and stays unchanged. _riInd is switched to Issue before cloning, so the copy also
    ''' starts out as Issue until it is set to Receipt below.
    ''' </summary>
    Friend Function CloneTransferReceiptLine() As MLine
        If Not RiInd = STR_Transfer Then Return Nothing

        'change to Issue side
        _riInd = STR_Issue

        'clone
        Dim tran As MLine = Clone()
        ' MarkNew and MarkAsChild make the copy an unsaved child, so saving it inserts a new row
        ' instead of updating the original's row.
        tran.MarkNew()
        tran.MarkAsChild()

        'the receipt side
        tran._riInd = STR_Receipt
        ' The receipt side carries non-negative values: Math.Abs strips whatever sign the issue
        ' side held. The copy's allocation is cleared and its status is recomputed for the Receipt
        ' direction.
        tran._stdValue.Float = Math.Abs(tran._stdValue.Float)
        tran._latValue.Float = Math.Abs(tran._latValue.Float)
        tran._aveValue.Float = Math.Abs(tran._aveValue.Float)
        tran._allocRef = String.Empty
        tran._status = ICContext.GetStatus(tran)

        ' The swap goes through the property setters, so the copy raises change events, its rules
        ' run and its free balance is recalculated for the new location. Every value read here
        ' comes from Me, whose fields stay untouched, so the From values are read before the
        ' copy's To side is overwritten.
        tran.Location = ToLocation
        tran.AnalM0 = ToAnalM0
        tran.AnalM1 = ToAnalM1
        tran.AnalM2 = ToAnalM2
        tran.AnalM3 = ToAnalM3
        tran.AnalM4 = ToAnalM4
        tran.AnalM5 = ToAnalM5
        tran.AnalM6 = ToAnalM6
        tran.AnalM7 = ToAnalM7
        tran.AnalM8 = ToAnalM8
        tran.AnalM9 = ToAnalM9

        tran.ToLocation = Location
        tran.ToAnalM0 = AnalM0
        tran.ToAnalM1 = AnalM1
        tran.ToAnalM2 = AnalM2
        tran.ToAnalM3 = AnalM3
        tran.ToAnalM4 = AnalM4
        tran.ToAnalM5 = AnalM5
        tran.ToAnalM6 = AnalM6
        tran.ToAnalM7 = AnalM7
        tran.ToAnalM8 = AnalM8
        tran.ToAnalM9 = AnalM9

        ' ApplyEdit accepts the pending edits on the copy.
        tran.ApplyEdit()

        Return tran
    End Function
    ''' <summary>
    ''' Copies this line as a new child with the current user as entrant, adds it to the same parent
    ''' and gives it the next batch line number.
    ''' </summary>
    Public Function CloneLine() As MLine
        Dim line As MLine = Clone()
        line.MarkNew()
        line.MarkAsChild()
        line._idEntered = Context.velvatixContext.CurrentUserCode()
        CType(Parent, MLines).Add(line)
        line._batchLine = CStr(LastBatchLineNumber() + 1)

        line.ApplyEdit()
        Return line
    End Function
    Friend Sub MarkMeAsClean()
        Me.MarkOld()
    End Sub
    ''' <summary>
    ''' Moves newQty units and their share of every value into a new line and leaves the remainder
    ''' here. The new line is not added to the parent; the caller receives it.
    ''' </summary>
    Public Function SplitLine(ByVal newQty As Decimal) As MLine

        If newQty = 0 Or SQuantity = 0 Then
            Return Nothing
        End If

        ' The request is taken as a magnitude, so -4 and 4 split the same way. Asking for more
        ' than the line holds throws the resource message.
        newQty = Math.Abs(newQty)
        If newQty > AbsQuantity() Then
            Throw New Exception(SatResourceProxy.ResStr(STR_IA_SPLIT_AMOUNT_TOO_BIG))
        End If


        'return a new line
        Dim tran As MLine = Clone()
        tran.MarkNew()
        tran.MarkAsChild()

        tran._quantity.Float = newQty
        tran.StdValue = newQty * _stdValue.Float / AbsQuantity()
        tran.LatValue = newQty * _latValue.Float / AbsQuantity()
        tran.AveValue = newQty * _aveValue.Float / AbsQuantity()

        tran._txnAmount.Float = newQty * _txnAmount.Float / AbsQuantity()
        tran._amount.Float = newQty * _amount.Float / AbsQuantity()

        'update self
        _quantity.Float = AbsQuantity() - newQty
        ' The remainder is taken as a difference, not as a second proportion, so the two lines add
        ' back to the original exactly: continuing the example, 50 - 20 = 30. From here on, the
        ' original's stored quantity is a magnitude, 6.
        StdValue = _stdValue.Float - tran._stdValue.Float
        LatValue = _latValue.Float - tran._latValue.Float
        AveValue = _aveValue.Float - tran._aveValue.Float

        _txnAmount.Float = _txnAmount.Float - tran._txnAmount.Float
        _amount.Float = _amount.Float - tran._amount.Float

        Return tran
    End Function
#End Region

#Region "User code region"

    Public Function NextBatchLineNumber() As Integer
        Dim max As Integer
        For Each line As MLine In DirectCast(Parent, MLines)
            If Not line.Equals(Me) Then
                max = Math.Max(line.BatchLine, max)
            End If
        Next

        Return max + 1
    End Function
    ''' <summary>
    ''' Unlike NextBatchLineNumber, this includes this line. It returns 0 only for an empty parent.
    ''' </summary>
    Private Function LastBatchLineNumber() As Integer
        Dim max As Integer
        For Each line As MLine In DirectCast(Parent, MLines)
            max = Math.Max(line.BatchLine, max)
        Next
        Return max
    End Function
    ''' <summary>
    ''' Runs every rule at once, unlike FinalCheckQuantity or the property-by-property calls in
    ''' Fetch.
    ''' </summary>
    Friend Overloads Sub CheckRules()
        ValidationRules.CheckRules()
    End Sub
    ''' <summary>
    ''' Empty means the signed quantity and all three values are zero. Because an unknown RiInd
    ''' gives SQuantity 0, such a line with zero values counts as empty whatever its stored
    ''' quantity.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return SQuantity = 0 AndAlso _latValue.Float = 0 AndAlso _stdValue.Float = 0 AndAlso _aveValue.Float = 0
    End Function
    ''' <summary>
    ''' msg is seeded with a general message, and each check appends its own detail. AndAlso skips
    ''' the on-order check once the physical check fails, so at most one detail line is added.
    ''' </summary>
    Public Function IsQuantityValid(ByRef msg As String) As Boolean
        msg = SatResourceProxy.ResStr("Please check movement quantity")
        Return IsPhysicalQuantityValid(msg) AndAlso IsOnOrderQuantityValid(msg)
    End Function
    ''' <summary>
    ''' Checks that issuing the summed quantity would not push the item's free balance at this
    ''' location below zero. It is skipped for GRN and picking lines, receipt types, and types that
    ''' do not update the physical balance.
    ''' </summary>
    Private Function IsPhysicalQuantityValid(ByRef msg As String) As Boolean

        If _isGRN OrElse _isPicking Then Return True
        If MvmntTypeInfo.Rit = STR_Receipt Then Return True
        If Not MvmntTypeInfo.PhBalance Then Return True
        Dim currentLineBalance As Decimal
        Dim currentLineSebtotal As Decimal
        Dim parentBusinessObject As MLines

        Dim aValid As Boolean = True

        If msg Is Nothing Then msg = String.Empty
        Dim aItem As IBDynamicInfo = IBDynamicInfo.GetIBDynamicInfo(ItemCode, Location, True)
        currentLineBalance = aItem.Free

        If Parent Is Nothing Then
            currentLineSebtotal = SQuantity
        Else
            'sum quantity of such line
            parentBusinessObject = Parent
            ' The sum covers every line in the parent with the same item and location, this one
            ' included, so several issue lines are checked together against one balance.
            currentLineSebtotal = parentBusinessObject.Where(Function(line) line.ItemCode = ItemCode AndAlso line.Location = Location).Sum(Function(line) line.SQuantity)
        End If

        ' With free 10 and issue lines of 6 and 5, the sum is -11, so RoundBV(10 - 11) = -1 < 0
        ' and the check fails. The message shows the free balance and the item's stock unit.
        If RoundBV(currentLineBalance + currentLineSebtotal) < 0 Then
            msg += Environment.NewLine
            msg += String.Format(SatResourceProxy.ResStr("Insufficent quantity. At {1}, Item {0} remains only {2} {3}"), ItemCode, Location, currentLineBalance, ItemInfo.UnitStock)
            aValid = False
        End If
        Return aValid
    End Function
    ''' <summary>
    ''' Checks that the summed receipts do not exceed the on-order balance. With OnOrder 8 and
    ''' receipt lines of 5 and 4, the sum of 9 exceeds 8, so the check fails and
    ''' EXCEEDS_ON_ORDER_BALANCE is appended.
    ''' </summary>
    Private Function IsOnOrderQuantityValid(ByRef msg As String) As Boolean

        'not apply to following cases

        '1/ GRN/ Picking
        If _isGRN OrElse _isPicking Then Return True

        '2/ rit = "I"
        If MvmntTypeInfo.Rit = STR_Issue Then Return True

        '3/ !updateOnodrer
        If Not MvmntTypeInfo.OrderBalance Then Return True

        Dim currentLineBalance As Decimal
        Dim currentLineSebtotal As Decimal
        Dim parentBusinessObject As MLines

        Dim aValid As Boolean = True

        If msg Is Nothing Then msg = String.Empty
        Dim aItem As IBDynamicInfo = IBDynamicInfo.GetIBDynamicInfo(ItemCode, Location, True)
        currentLineBalance = aItem.OnOrder

        If Parent Is Nothing Then
            currentLineSebtotal = SQuantity
        Else
            'sum quantity of such line
            parentBusinessObject = Parent
            currentLineSebtotal = parentBusinessObject.Where(Function(line) line.ItemCode = ItemCode AndAlso line.Location = Location).Sum(Function(line) line.SQuantity)
        End If

        If currentLineBalance < currentLineSebtotal Then
            msg += Environment.NewLine
            msg += String.Format(SatResourceProxy.ResStr("EXCEEDS_ON_ORDER_BALANCE"), currentLineBalance)
            aValid = False
        End If
        Return aValid

    End Function
    ''' <summary>
    ''' Rule methods get the line as target. GRN and picking lines pass, because their types come
    ''' from the separate lookups in MvmntTypeInfo and not from MDInfoList.
    ''' </summary>
    Private Shared Function MovementTypeValidator(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim line As MLine = CType(target, MLine)

        If line._isGRN OrElse line._isPicking Then Return True

        Return MDInfoList.ContainsCode(target, e)
    End Function
    ''' <summary>
    ''' The asset code is checked only when the movement type requires one per line.
    ''' </summary>
    Private Shared Function AssetValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim line As MLine = CType(Target, MLine)
        If line._isGRN OrElse line._isPicking Then Return True

        If line.MvmntTypeInfo.AssetCodePerLine Then
            Return ARInfoList.ContainsCode(Target, e)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Only multi-currency types check ConvCode. An empty code is accepted, and Step5 treats it as
    ''' no conversion with rate 1. A non-empty code that CNInfoList does not know fails with the
    ''' NOSUCHITEM message built from the CN resource string and the code.
    ''' </summary>
    Private Shared Function CurrencyValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim line As MLine = CType(Target, MLine)
        If line._isGRN OrElse line._isPicking Then Return True

        'validate the currency code only if the movement type is multi-currency
        If Not line.MvmntTypeInfo.IsMultiCurrency Then Return True

        If String.IsNullOrEmpty(line.ConvCode) Then Return True

        Dim currency As CNInfo = Nothing
        If Not CNInfoList.ContainsCode(line.ConvCode, currency) Then
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CN"), line.ConvCode)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' When the type requires an account per line, the code must be present and live. AndAlso stops
    ''' at the first failure, so only that rule's message is set.
    ''' </summary>
    Private Shared Function AccountValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim line As MLine = CType(Target, MLine)
        If line._isGRN OrElse line._isPicking Then Return True

        If line.MvmntTypeInfo.AccntPerLine Then
            Return Validation.CommonRules.StringRequired(Target, e) _
                AndAlso CAInfoList.ContainsLiveCode(Target, e)
        End If
        Return True
    End Function
    ''' <summary>
    ''' An audit date is required only when the movement type's AuditDate flag is set.
    ''' </summary>
    Private Shared Function AuditDateValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim line As MLine = CType(Target, MLine)
        If line._isGRN OrElse line._isPicking Then Return True

        If line.MvmntTypeInfo.AuditDate Then
            Return Validation.CommonRules.StringRequired(Target, e)
        End If

        Return True

    End Function
    ''' <summary>
    ''' With no "RecptRef" entry in CATMAPInfoList, the value only has to be present. With an entry,
    ''' it must be a live code in LKUInfoList.
    ''' </summary>
    Private Shared Function RecptRefValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim line As MLine = CType(Target, MLine)
        If line._isGRN OrElse line._isPicking Then Return True

        If line.MvmntTypeInfo.ReceiptRef Then
            Dim aTableName = "RecptRef"
            Dim cat As CATMAPInfo = Nothing
            If Not CATMAPInfoList.ContainsCode(aTableName, cat) Then
                Return Validation.CommonRules.StringRequired(Target, e)
            End If
            Return LKUInfoList.ContainsLiveCode(Target, e)
        End If

        Return True

    End Function
    ''' <summary>
    ''' Shared rule for all twenty analysis properties; the AnalRuleArg carries the property name
    ''' and its category. The To-side properties are skipped on non-Transfer lines, and so are
    ''' categories the type does not need or NDInfoList marks as non-validated. Anything left must
    ''' be a live CATMInfoList code.
    ''' </summary>
    Private Shared Function MValidator(Of T As MLine, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        Dim line As MLine = CType(Target, MLine)
        If line._isGRN OrElse line._isPicking Then Return True

        If Not line.RiInd = STR_Transfer And e.PropertyName.Contains("ToAnalM") Then Return True
        Dim category = e.AnalysisCategory
        If Not line.NeedM(category) Then Return True
        If NDInfoList.NonValidated(category) Then Return True

        Return CATMInfoList.ContainsLiveCode(Target, e)
    End Function
    ''' <summary>
    ''' Applies to Transfer lines only: a missing To location fails with its own message, and a
    ''' present one must be a live location.
    ''' </summary>
    Private Shared Function ToLocValidator(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim line As MLine = CType(Target, MLine)
        If line._isGRN OrElse line._isPicking Then Return True

        If line.RiInd <> STR_Transfer Then Return True
        If String.IsNullOrEmpty(line.ToLocation) Then
            e.Description = SatResourceProxy.ResStr("Transfer Movements require To Location")
            Return False
        End If
        Return LOInfoList.ContainsLiveCode(Target, e)
    End Function
    ''' <summary>
    ''' Active only when the POBD setting DateInPeriod is on. It also applies to GRN and picking
    ''' lines. The date's month must equal the period number, so a March date passes with period 3
    ''' and fails with period 4, showing both values.
    ''' </summary>
    Private Shared Function DateInPeriod(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean

        If Not POBDInfo.GetBDInfo(False).DateInPeriod Then Return True

        Dim l As MLine = CType(Target, MLine)
        Dim d As Date = l._mvmntDate.Date
        If d.Month = l._period.Period Then Return True

        e.Description = String.Format("Date {0} must be in period {1}", l.MvmntDate, l.Period)
        Return False

    End Function
#End Region

#Region "Stuffs to be put in Origin line"


    ''' <summary>
    ''' Priorities order the rules for one property, lower first, so presence checks (0) run before
    ''' lookups (1, 2 and 9). Rules added without a priority use CSLA's default.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "MvmntType")
        ValidationRules.AddRule(AddressOf MovementTypeValidator, "MvmntType")
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "Period")
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidPeriod, "Period")
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "MvmntRef", 0)
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "Location", 0)
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "MvmntDate", 0)

        ValidationRules.AddRule(AddressOf LOInfoList.ContainsLiveCode, "Location", 1)
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "MvmntDate", 1)
        ValidationRules.AddRule(AddressOf DateInPeriod, "MvmntDate", 2)

        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "ItemCode", 0)
        ValidationRules.AddRule(AddressOf IRInfoList.ContainsLiveCode, "ItemCode", 9)

        'currency
        ValidationRules.AddRule(AddressOf CurrencyValidator, "ConvCode")
        'asset
        ValidationRules.AddRule(AddressOf AssetValidator, "AssetCode")

        'account
        ValidationRules.AddRule(AddressOf AccountValidator, "AccntCode")

        'audit date
        ValidationRules.AddRule(AddressOf AuditDateValidator, "AuditDate")

        'receipt ref
        ValidationRules.AddRule(AddressOf RecptRefValidator, "RecptRef")

        'M
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM0", "M0"))
        ' Each AnalRuleArg pairs a property with its category, and MValidator reads that category
        ' as e.AnalysisCategory.
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM1", "M1"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM2", "M2"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM3", "M3"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM4", "M4"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM5", "M5"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM6", "M6"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM7", "M7"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM8", "M8"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("AnalM9", "M9"))


        ' The To-side rules are registered for every line; ToLocValidator and MValidator
        ' themselves return True when the line is not a Transfer.
        ValidationRules.AddRule(AddressOf ToLocValidator, "ToLocation")
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM0", "M0"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM1", "M1"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM2", "M2"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM3", "M3"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM4", "M4"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM5", "M5"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM6", "M6"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM7", "M7"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM8", "M8"))
        ValidationRules.AddRule(Of MLine, AnalRuleArg)(AddressOf MValidator(Of MLine, AnalRuleArg), New AnalRuleArg("ToAnalM9", "M9"))


    End Sub


    ''' <summary>
    ''' The class rules are registered before the base class rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' The permission key is the full type name of M followed by ".OverrideNegativeBalance".
    ''' </summary>
    Public Shared Function CanOverrideInsufficientStock() As Boolean
        Return Permission.isPermited(String.Format("{0}.{1}", GetType(M).ToString, "OverrideNegativeBalance"))
    End Function


    ''' <summary>
    ''' Builds a bare line flagged as GRN with its type and period set straight into the fields, so
    ''' no change events or rules run. The flag switches the movement-type lookup and bypasses the
    ''' custom validators.
    ''' </summary>
    Public Shared Function GenerateGRNLine(ByVal mtype As String, ByVal pPeriod As String) As MLine
        Dim grnline As MLine = New MLine
        grnline._isGRN = True
        grnline._mvmntType = mtype
        grnline._period.Text = pPeriod
        Return grnline
    End Function
    ''' <summary>
    ''' Same as GenerateGRNLine, but the line is flagged for picking.
    ''' </summary>
    Public Shared Function GeneratePickLine(ByVal mtype As String, ByVal pPeriod As String) As MLine
        Dim pcktline As MLine = New MLine
        pcktline._isPicking = True
        pcktline._mvmntType = mtype
        pcktline._period.Text = pPeriod
        Return pcktline
    End Function
    Public Shared Function NewMLine(ByVal mtype As String, ByVal period As String) As MLine
        Return New MLine(mtype, period)
    End Function

    ''' <summary>
    ''' GetMLine reads from a data reader or from XML. NewMLine builds a fresh line with its
    ''' movement type and period.
    ''' </summary>
    Friend Shared Function GetMLine(ByVal dr As SafeDataReader, ByVal parentM As M) As MLine
        Return New MLine(dr, parentM)
    End Function
    Friend Shared Function GetMLine(ByVal XmlRD As XmlReader) As MLine
        Return New MLine(XmlRD)
    End Function

    ''' <summary>
    ''' Loads the main and _EXT columns from one reader row. MarkOld followed by MarkDirty makes the
    ''' line count as existing yet dirty, so a later Update writes it back; Update ignores clean
    ''' lines. The rules are then run property by property to restore broken-rule state for the
    ''' loaded values.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)

        FetchObject(dr)
        FetchObject_EXT(dr)
        MarkOld()
        MarkDirty()

        ValidationRules.CheckRules("MvmntType")
        ValidationRules.CheckRules("Period")
        ValidationRules.CheckRules("MvmntRef")
        ValidationRules.CheckRules("Location")
        ValidationRules.CheckRules("MvmntDate")
        ValidationRules.CheckRules("ItemCode")
        ValidationRules.CheckRules("AssetCode")
        ValidationRules.CheckRules("AccntCode")
        ValidationRules.CheckRules("AuditDate")
        ValidationRules.CheckRules("RecptRef")
        ValidationRules.CheckRules("ConvCode")

        ValidationRules.CheckRules("AnalM0")
        ValidationRules.CheckRules("AnalM1")
        ValidationRules.CheckRules("AnalM2")
        ValidationRules.CheckRules("AnalM3")
        ValidationRules.CheckRules("AnalM4")
        ValidationRules.CheckRules("AnalM5")
        ValidationRules.CheckRules("AnalM6")
        ValidationRules.CheckRules("AnalM7")
        ValidationRules.CheckRules("AnalM8")
        ValidationRules.CheckRules("AnalM9")

        ValidationRules.CheckRules("ToLocation")

        ValidationRules.CheckRules("ToAnalM0")
        ValidationRules.CheckRules("ToAnalM1")
        ValidationRules.CheckRules("ToAnalM2")
        ValidationRules.CheckRules("ToAnalM3")
        ValidationRules.CheckRules("ToAnalM4")
        ValidationRules.CheckRules("ToAnalM5")
        ValidationRules.CheckRules("ToAnalM6")
        ValidationRules.CheckRules("ToAnalM7")
        ValidationRules.CheckRules("ToAnalM8")
        ValidationRules.CheckRules("ToAnalM9")


    End Sub
    ''' <summary>
    ''' Reads the main row. Codes are trimmed on both sides, except MVMNT_REF, which keeps leading
    ''' spaces. Dates arrive as integers assigned to SmartDate.Text. FetchObject_EXT then re-reads
    ''' the key, date and item.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _mvmntRef = dr.GetString("MVMNT_REF").TrimEnd()
        _mvmntLine = dr.GetString("MVMNT_LINE").Trim
        _mmKeyId = dr.GetString("MM_KEY_ID").Trim
        _location = dr.GetString("LOCATION").Trim
        _itemCode = dr.GetString("ITEM_CODE").Trim
        _mvmntDate.Text = dr.GetInt32("MVMNT_DATE")
        _sequence = dr.GetInt32("SEQUENCE")
        _status = dr.GetString("STATUS").Trim
        _batchLine = dr.GetString("BATCH_LINE").Trim
        _recptRef = dr.GetString("RECPT_REF").Trim
        _quantity.Float = dr.GetDecimal("QUANTITY")
        _stdValue.Float = dr.GetDecimal("STD_VALUE")
        _latValue.Float = dr.GetDecimal("LAT_VALUE")
        _aveValue.Float = dr.GetDecimal("AVE_VALUE")

        _units = dr.GetString("UNITS").Trim
        _mvmntType = dr.GetString("MVMNT_TYPE").Trim
        _allocRef = dr.GetString("ALLOC_REF").Trim
        _auditDate.Text = dr.GetInt32("AUDIT_DATE")
        _serialIdx = dr.GetString("SERIAL_IDX").Trim
        _linkedText = dr.GetString("LINKED_TEXT").Trim
        _idEntered = dr.GetString("ID_ENTERED").Trim
        _idAlloc = dr.GetString("ID_ALLOC").Trim
        _accntCode = dr.GetString("ACCNT_CODE").Trim
        _assetCode = dr.GetString("ASSET_CODE").Trim
        _assetSub = dr.GetString("ASSET_SUB").Trim
        _analM0 = dr.GetString("ANAL_M0").Trim
        _analM1 = dr.GetString("ANAL_M1").Trim
        _analM2 = dr.GetString("ANAL_M2").Trim
        _analM3 = dr.GetString("ANAL_M3").Trim
        _analM4 = dr.GetString("ANAL_M4").Trim
        _analM5 = dr.GetString("ANAL_M5").Trim
        _analM6 = dr.GetString("ANAL_M6").Trim
        _analM7 = dr.GetString("ANAL_M7").Trim
        _analM8 = dr.GetString("ANAL_M8").Trim
        _analM9 = dr.GetString("ANAL_M9").Trim
        _origLineNo = dr.GetString("ORIG_LINE_NO").Trim

        _poValue.Float = dr.GetDecimal("PO_VALUE")

    End Sub

    ''' <summary>
    ''' Attribute-based load. The line is marked old but not dirty and then all rules run at once,
    ''' so a line loaded from XML is skipped by Update until it is edited.
    ''' </summary>
    Private Sub Fetch(ByVal dr As XmlReader)
        FetchObject(dr)
        MarkOld()
        ValidationRules.CheckRules()
    End Sub
    ''' <summary>
    ''' The reader must sit on the element that carries these attributes. GetAttribute returns
    ''' Nothing for absent ones, and Nz turns them into empty strings, or "0" for Quantity. The
    ''' "Cost1" attribute fills _val01.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As XmlReader)
        _period.Text = StrUtilities.Nz(dr.GetAttribute("Period"), String.Empty).Trim
        _mvmntRef = StrUtilities.Nz(dr.GetAttribute("MvmntRef"), String.Empty).Trim
        _location = StrUtilities.Nz(dr.GetAttribute("Location"), String.Empty).Trim
        _itemCode = StrUtilities.Nz(dr.GetAttribute("ItemCode"), String.Empty).Trim
        _mvmntDate.Text = StrUtilities.Nz(dr.GetAttribute("MvmntDate"), String.Empty).Trim
        _recptRef = StrUtilities.Nz(dr.GetAttribute("RecptRef"), String.Empty).Trim
        _quantity.Text = StrUtilities.Nz(dr.GetAttribute("Quantity"), "0").Trim
        _stdValue.Text = StrUtilities.Nz(dr.GetAttribute("StdValue"), String.Empty).Trim
        _latValue.Text = StrUtilities.Nz(dr.GetAttribute("LatValue"), String.Empty).Trim
        _aveValue.Text = StrUtilities.Nz(dr.GetAttribute("AveValue"), String.Empty).Trim
        _val01.Text = StrUtilities.Nz(dr.GetAttribute("Cost1"), String.Empty).Trim
        _units = StrUtilities.Nz(dr.GetAttribute("Units"), String.Empty).Trim
        _mvmntType = StrUtilities.Nz(dr.GetAttribute("MvmntType"), String.Empty).Trim
        _auditDate.Text = StrUtilities.Nz(dr.GetAttribute("AuditDate"), String.Empty).Trim
        _accntCode = StrUtilities.Nz(dr.GetAttribute("AccntCode"), String.Empty).Trim
        _assetCode = StrUtilities.Nz(dr.GetAttribute("AssetCode"), String.Empty).Trim
        _assetSub = StrUtilities.Nz(dr.GetAttribute("AssetSub"), String.Empty).Trim
        _analM0 = StrUtilities.Nz(dr.GetAttribute("AnalM0"), String.Empty).Trim
        _analM1 = StrUtilities.Nz(dr.GetAttribute("AnalM1"), String.Empty).Trim
        _analM2 = StrUtilities.Nz(dr.GetAttribute("AnalM2"), String.Empty).Trim
        _analM3 = StrUtilities.Nz(dr.GetAttribute("AnalM3"), String.Empty).Trim
        _analM4 = StrUtilities.Nz(dr.GetAttribute("AnalM4"), String.Empty).Trim
        _analM5 = StrUtilities.Nz(dr.GetAttribute("AnalM5"), String.Empty).Trim
        _analM6 = StrUtilities.Nz(dr.GetAttribute("AnalM6"), String.Empty).Trim
        _analM7 = StrUtilities.Nz(dr.GetAttribute("AnalM7"), String.Empty).Trim
        _analM8 = StrUtilities.Nz(dr.GetAttribute("AnalM8"), String.Empty).Trim
        _analM9 = StrUtilities.Nz(dr.GetAttribute("AnalM9"), String.Empty).Trim

    End Sub

    ''' <summary>
    ''' Writes dirty lines only. After the insert the line is marked old, so a repeated call does
    ''' nothing.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlConnection, ByVal parentM As M)

        If Not IsDirty Then Exit Sub

        ' For receipt types outside hold mode, the latest cost of the item and of the item at this
        ' location is set to this line's Cost before the movement row is written.
        If Not parentM._hold AndAlso MvmntTypeInfo.Rit = STR_Receipt Then
            Update_IR_LatestCost(cn, parentM)
            Update_IB_LatestCost(cn, parentM)
        End If
        ExecuteInsert(cn, parentM)
        MarkOld()
    End Sub
    ''' <summary>
    ''' Parameterised update of LAT_COST for the item within database code _DTB. A Nothing code or
    ''' item is sent as an empty string.
    ''' </summary>
    Private Sub Update_IR_LatestCost(ByVal cn As SqlConnection, ByVal parentM As M)
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandText = <script>UPDATE SSRFITM SET LAT_COST=@LAT_COST WHERE SUN_DB=@SUN_DB AND ITEM_CODE=@ITEM_CODE
                                 </script>.Value.Trim
            cm.Parameters.AddWithValue("@LAT_COST", Cost)
            cm.Parameters.AddWithValue("@SUN_DB", If(parentM._DTB, String.Empty))
            cm.Parameters.AddWithValue("@ITEM_CODE", If(ItemCode, String.Empty))
            Call cm.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Same update as the item-level one, but narrowed to this line's location.
    ''' </summary>
    Private Sub Update_IB_LatestCost(ByVal cn As SqlConnection, ByVal parentM As M)

        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandText = <script>UPDATE SSRFLIT SET LAT_COST=@LAT_COST WHERE SUN_DB=@SUN_DB AND ITEM_CODE=@ITEM_CODE AND LOCATION=@LOCATION
                                 </script>.Value.Trim
            cm.Parameters.AddWithValue("@LAT_COST", Cost)
            cm.Parameters.AddWithValue("@SUN_DB", If(parentM._DTB, String.Empty))
            cm.Parameters.AddWithValue("@ITEM_CODE", If(ItemCode, String.Empty))
            cm.Parameters.AddWithValue("@LOCATION", If(Location, String.Empty))
            Call cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The procedure name is built from _DTB: a _DTB of "ABC" gives velvatix_ABCMOV_Insert, or
    ''' velvatix_ABCMOH_InsertUpdate when the parent is on hold. The _EXT row follows on the same
    ''' connection.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlConnection, ByVal parentM As M)

        Using cm As SqlCommand = cn.CreateSQLCommand()

            cm.CommandType = CommandType.StoredProcedure

            If parentM._hold Then
                cm.CommandText = String.Format("velvatix_{0}MOH_InsertUpdate", parentM._DTB)
            Else
                cm.CommandText = String.Format("velvatix_{0}MOV_Insert", parentM._DTB)
            End If

            AddInsertParameters(cm, parentM)

            cm.ExecuteNonQuery()

        End Using

        ExecuteInsert_EXT(cn, parentM)
    End Sub
    ''' <summary>
    ''' Writes the _EXT row with the MOH1 or MOV1 procedure that matches the parent's hold state.
    ''' </summary>
    Private Sub ExecuteInsert_EXT(ByVal cn As SqlConnection, ByVal parentM As M)

        Using cm As SqlCommand = cn.CreateSQLCommand()

            cm.CommandType = CommandType.StoredProcedure
            If parentM._hold Then
                cm.CommandText = String.Format("velvatix_{0}MOH1_EXT_InsertUpdate", parentM._DTB)
            Else
                cm.CommandText = String.Format("velvatix_{0}MOV1_EXT_Insert", parentM._DTB)

            End If

            AddInsertParameters_EXT(cm)

            cm.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Shared by insert and update. BATCH_NO and BATCH_LINE are padded to five digits, so 3 becomes
    ''' "00003", and CInt needs BatchNo and _batchLine to hold numbers. QUANTITY is the signed
    ''' SQuantity, while the three values go as stored. UNITS comes from the item record, not from
    ''' _units.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand, ByVal parentM As M)



        cm.Parameters.AddWithValue("@REC_TYPE", "M")
        cm.Parameters.AddWithValue("@MVMNT_REF", _mvmntRef)
        cm.Parameters.AddWithValue("@MVMNT_LINE", _mvmntLine.Trim)
        cm.Parameters.AddWithValue("@MM_KEY_ID", _mmKeyId)
        cm.Parameters.AddWithValue("@LOCATION", _location)
        cm.Parameters.AddWithValue("@ITEM_CODE", ItemCode)
        cm.Parameters.AddWithValue("@MVMNT_DATE", _mvmntDate.DBValue)
        cm.Parameters.AddWithValue("@SEQUENCE", _sequence)

        cm.Parameters.AddWithValue("@STATUS", String.Format("{0:00}", _status))

        cm.Parameters.AddWithValue("@RI_IND", RiInd)
        cm.Parameters.AddWithValue("@BATCH_NO", String.Format("{0:00000}", CInt(parentM.BatchNo)))
        cm.Parameters.AddWithValue("@BATCH_LINE", String.Format("{0:00000}", CInt(_batchLine)))
        cm.Parameters.AddWithValue("@RECPT_REF", _recptRef)

        'signed quantity
        cm.Parameters.AddWithValue("@QUANTITY", SQuantity)

        cm.Parameters.AddWithValue("@STD_VALUE", _stdValue.Float)
        cm.Parameters.AddWithValue("@LAT_VALUE", _latValue.Float)
        cm.Parameters.AddWithValue("@AVE_VALUE", _aveValue.Float)

        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)

        cm.Parameters.AddWithValue("@UNITS", ItemInfo.UnitStock)

        cm.Parameters.AddWithValue("@MVMNT_TYPE", _mvmntType)

        cm.Parameters.AddWithValue("@UPDTE_PHYS", MvmntTypeInfo.PhBalanceYN)
        cm.Parameters.AddWithValue("@UPDTE_ORDR", MvmntTypeInfo.OrderBalanceYN)

        cm.Parameters.AddWithValue("@ALLOC_REF", _allocRef)
        cm.Parameters.AddWithValue("@AUDIT_DATE", _auditDate.DBValue)
        cm.Parameters.AddWithValue("@SERIAL_IDX", _serialIdx)
        cm.Parameters.AddWithValue("@LINKED_TEXT", _linkedText)
        cm.Parameters.AddWithValue("@ID_ENTERED", _idEntered)

        cm.Parameters.AddWithValue("@ID_ALLOC", _idAlloc)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode)
        cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub)
        cm.Parameters.AddWithValue("@ANAL_M0", _analM0)
        cm.Parameters.AddWithValue("@ANAL_M1", _analM1)
        cm.Parameters.AddWithValue("@ANAL_M2", _analM2)
        cm.Parameters.AddWithValue("@ANAL_M3", _analM3)
        cm.Parameters.AddWithValue("@ANAL_M4", _analM4)
        cm.Parameters.AddWithValue("@ANAL_M5", _analM5)
        cm.Parameters.AddWithValue("@ANAL_M6", _analM6)
        cm.Parameters.AddWithValue("@ANAL_M7", _analM7)
        cm.Parameters.AddWithValue("@ANAL_M8", _analM8)
        cm.Parameters.AddWithValue("@ANAL_M9", _analM9)
        cm.Parameters.AddWithValue("@ORIG_LINE_NO", _origLineNo)

        cm.Parameters.AddWithValue("@PO_VALUE", _poValue.Float)

    End Sub

    ''' <summary>
    ''' Writes only dirty lines. For receipt types outside hold mode, latest cost is refreshed after
    ''' the row is written, whereas Insert does it before.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parentM As M)
        If IsDirty Then
            ExecuteUpdate(cn, parentM)
            MarkOld()
            If Not parentM._hold AndAlso MvmntTypeInfo.Rit = STR_Receipt Then
                Update_IR_LatestCost(cn, parentM)
                Update_IB_LatestCost(cn, parentM)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Both commands reuse AddInsertParameters and AddInsertParameters_EXT. Outside hold mode, the
    ''' main row uses MOV_Update and the _EXT row uses the MOV1 InsertUpdate procedure.
    ''' </summary>
    Private Sub ExecuteUpdate(ByVal cn As SqlConnection, ByVal parentM As M)
        Using cm As SqlCommand = cn.CreateSQLCommand()

            cm.CommandType = CommandType.StoredProcedure
            If parentM._hold Then
                cm.CommandText = String.Format("velvatix_{0}MOH_InsertUpdate", parentM._DTB)
            Else
                cm.CommandText = String.Format("velvatix_{0}MOV_Update", parentM._DTB)
            End If

            AddInsertParameters(cm, parentM)

            cm.ExecuteNonQuery()

        End Using
        Using cm As SqlCommand = cn.CreateSQLCommand()

            cm.CommandType = CommandType.StoredProcedure
            If parentM._hold Then
                cm.CommandText = String.Format("velvatix_{0}MOH1_EXT_InsertUpdate", parentM._DTB)
            Else
                cm.CommandText = String.Format("velvatix_{0}MOV1_EXT_InsertUpdate", parentM._DTB)
            End If

            AddInsertParameters_EXT(cm)

            cm.ExecuteNonQuery()

        End Using
    End Sub

    ''' <summary>
    ''' Deletes only dirty lines that already exist; a new line has no row, so nothing is sent for
    ''' it. After the delete the line is marked new, so saving it again inserts a row.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection, ByVal parentM As M)

        If Not Me.IsDirty Then Exit Sub
        If Me.IsNew Then Return
        Me.ExecuteDelete(cn, parentM)
        MarkNew()

    End Sub


    ''' <summary>
    ''' One batch deletes from the hold table and its _EXT companion, both named by appending _DTB
    ''' through XML-literal embedding. The key values go as parameters, with Nothing sent as empty.
    ''' </summary>
    Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal parentM As M)
        Using cm As SqlCommand = cn.CreateSQLCommand()

            cm.CommandText = <Script>  
                                  DELETE FROM SMMFMOH<%= parentM._DTB %> WHERE [MVMNT_REF] = @MVMNT_REF AND [MVMNT_LINE] = @MVMNT_LINE
                                  DELETE FROM SMMFMOH<%= parentM._DTB %>_EXT WHERE [MVMNT_REF] = @MVMNT_REF AND [MVMNT_LINE] = @MVMNT_LINE
                              </Script>.Value.Trim
            cm.Parameters.AddWithValue("@MVMNT_REF", If(_mvmntRef, String.Empty))
            cm.Parameters.AddWithValue("@MVMNT_LINE", If(_mvmntLine, String.Empty))
            cm.ExecuteNonQuery()
        End Using
    End Sub
#End Region

#Region " costing properties and rule"

    ''' <summary>
    ''' Line values under the standard, latest and average cost bases. MapMovementLineValue signs
    ''' them by direction, and the receipt side of a transfer copy keeps them non-negative.
    ''' </summary>
    Friend _stdValue As SmartFloat
    Friend _latValue As SmartFloat
    Friend _aveValue As SmartFloat

    ''' <summary>
    ''' Unit cost stored in _val02. The setter rounds through RoundBV, and the raised "Cost"
    ''' triggers Step2_Recal_Cost.
    ''' </summary>
    <Bindable(False)> _
    Public Property Cost() As Decimal
        Get
            CanReadProperty("Cost", True)
            Return _val02.Float
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("Cost", True)
            If Not _val02.Equals(value) Then
                _val02.Text = value
                _val02.Float = RoundBV(_val02.Float)
                PropertyHasChanged("Cost")
            End If
        End Set
    End Property

    ''' <summary>
    ''' No permission checks here. StdValue and AveValue have no branch in Costs_PropertyChanged, so
    ''' changing them recomputes nothing else.
    ''' </summary>
    <Bindable(False)> _
    Public Property StdValue() As Decimal
        Get
            Return _stdValue.Float
        End Get
        Set(ByVal value As Decimal)

            If Not _stdValue.Equals(value) Then
                _stdValue.Text = value
                _stdValue.Float = RoundBV(_stdValue.Float)
                PropertyHasChanged("StdValue")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Setting LatValue also overwrites _amount. The raised change runs Step6_Recal_Amount, which
    ''' works back from the amount to the transaction amount, rate or unit cost.
    ''' </summary>
    <Bindable(False)> _
    Public Property LatValue() As Decimal
        Get
            CanReadProperty("LatValue", True)
            Return _latValue.Float
        End Get
        Set(ByVal value As Decimal)

            CanWriteProperty("LatValue", True)
            If Not _latValue.Equals(value) Then
                _latValue.Text = value
                _latValue.Float = RoundBV(_latValue.Float)
                _amount.Float = _latValue.Float
                PropertyHasChanged("LatValue")
            End If
        End Set
    End Property

    <Bindable(False)> _
    Public Property AveValue() As Decimal
        Get
            Return _aveValue.Float
        End Get
        Set(ByVal value As Decimal)

            If Not _aveValue.Equals(value) Then
                _aveValue.Text = value
                _aveValue.Float = RoundBV(_aveValue.Float)
                PropertyHasChanged("AveValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Deserialization does not run the constructor, so the handler wired by Handles is attached
    ''' again here. Without it, edits after a serialization round trip would skip the whole
    ''' recalculation chain.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal ctx As System.Runtime.Serialization.StreamingContext)
        MyBase.OnDeserialized(ctx)
        AddHandler Me.PropertyChanged, AddressOf Costs_PropertyChanged
    End Sub

    ''' <summary>
    ''' Typed as Object, but it returns the cached text from _itemBalance, which stays Nothing until
    ''' CalculateItemBalance has run.
    ''' </summary>
    Public ReadOnly Property ItemBalance() As Object

        Get

            Return _itemBalance
        End Get
    End Property
    ''' <summary>
    ''' Needs both item and location; without them the cached balance keeps its previous value.
    ''' </summary>
    Private Sub CalculateItemBalance()
        If String.IsNullOrEmpty(_itemCode) OrElse String.IsNullOrEmpty(_location) Then Return
        Dim itmbalance As IBDynamicInfo = IBDynamicInfo.GetIBDynamicInfo(Me, True)
        _itemBalance = itmbalance.Free.ToBusinessAmountStr()
    End Sub
    ''' <summary>
    ''' Maps each property change to its recalculation step. Steps write fields directly, not
    ''' through properties, so a recalculation does not raise further events and cannot loop.
    ''' StdValue, AveValue and Val01..Val15 have no branch here.
    ''' </summary>
    Private Sub Costs_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged

        Select Case e.PropertyName
            Case "ItemCode"
                _status = ICContext.GetStatus(Me)
                _val01.Float = ItemInfo.StdCost
                _units = ItemInfo.UnitStock
                ' The movement-type preset is applied after status, standard cost and units are
                ' reloaded, so it works with the new item's values.
                MPInfoList.GetMPInfo(_mvmntType).ApplyPresetAfterEntryItemCode(Me)
                CalculateItemBalance()

            Case "Location"
                CalculateItemBalance()

            Case "Quantity"
                Step1_Recal_Qty()

            Case "Cost"
                Step2_Recal_Cost()


            Case "MvmntValue", "Amount"
                Step6_Recal_Amount()

            Case "LatValue"
                Step6_Recal_Amount()

            Case "TxnAmount"
                Step3_Recal_TxnAmount()

            Case "ConvRate"
                Step5_Recal_ConvRate()

            Case "ConvCode"
                Step4_Recal_ConvCode()

        End Select

    End Sub


    ''' <summary>
    ''' Quantity changed. With cost 2.5 on a 4-unit Receipt, the transaction amount is 4 * 2.5 = 10;
    ''' on an Issue it is -10. A zero cost gives zero. Step4 then reloads the rate and recomputes
    ''' the base amount.
    ''' </summary>
    Private Sub Step1_Recal_Qty()

        If _val02.Float = 0 Then
            _txnAmount.Float = 0
        Else
            'transaction amount = quantity * unit cost
            _txnAmount.Float = SQuantity * RoundBV(Math.Abs(_val02.Float))
        End If

        'recal ConvRate, amount
        Step4_Recal_ConvCode()
    End Sub

    ''' <summary>
    ''' Cost changed. With no quantity, the rounded cost itself becomes the transaction amount.
    ''' Otherwise it is signed quantity times the absolute rounded cost, so 3 issued at 4 gives -12.
    ''' Step5 then converts with the current rate without reloading it.
    ''' </summary>
    Private Sub Step2_Recal_Cost()

        If _quantity.Float = 0 Then
            _txnAmount.Float = RoundBV(_val02.Float)
        Else
            _txnAmount.Float = SQuantity * RoundBV(Math.Abs(_val02.Float))
        End If

        'recal amount
        Step5_Recal_ConvRate()
    End Sub
    ''' <summary>
    ''' Works back from the transaction amount to the unit cost: -12 over a quantity of 3 gives 4,
    ''' and with no quantity the amount's magnitude is used. Step6 passes False, so its result is
    ''' not converted forward again.
    ''' </summary>
    Private Sub Step3_Recal_TxnAmount(Optional ByVal CalCulateForward As Boolean = True)
        'from amount to quantity and cost
        If _quantity.Float = 0 Then
            _val02.Float = Math.Abs(_txnAmount.Float)
        Else
            _val02.Float = Math.Abs(_txnAmount.Float / _quantity.Float)
        End If

        If CalCulateForward Then
            Step5_Recal_ConvRate()
        End If


    End Sub
    ''' <summary>
    ''' Takes the converter's default rate and then recomputes. When ConvCode is empty, Step5
    ''' overwrites that rate with 1.
    ''' </summary>
    Private Sub Step4_Recal_ConvCode()
        _convRate = myConverter.DefaultRate
        Step5_Recal_ConvRate()

    End Sub
    ''' <summary>
    ''' With no ConvCode the base amount equals the transaction amount and the rate is 1. Otherwise
    ''' the converter turns the transaction amount into the base amount at _convRate. In both cases
    ''' the rounded base amount becomes _latValue.
    ''' </summary>
    Private Sub Step5_Recal_ConvRate()
        'recal amount
        If String.IsNullOrEmpty(_convCode) Then
            _amount.Float = _txnAmount.Float
            _convRate = 1
        Else
            _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
        End If
        _latValue.Float = RoundBV(_amount.Float)
    End Sub

    ''' <summary>
    ''' With no ConvCode, the base amount becomes the transaction amount and the unit cost is
    ''' derived from it. With a ConvCode and a non-zero transaction amount, the rate is recomputed
    ''' by SpotRate and the cost is kept. With a zero transaction amount, that amount is converted
    ''' back from the base amount at the current rate and the cost is then derived.
    ''' </summary>
    Private Sub Step6_Recal_Amount()
        If String.IsNullOrEmpty(_convCode) Then
            _txnAmount.Float = _amount.Float

            'update qty value
            Step3_Recal_TxnAmount(False)

            Exit Sub
        End If


        If _txnAmount.Float <> 0 Then
            _convRate = myConverter.SpotRate(_amount.Float, _txnAmount.Float)
        Else
            _txnAmount.Float = myConverter.Convert2OtherAmount(_amount.Float, _convRate)

            'update qty and transfer value
            Step3_Recal_TxnAmount(False)
        End If

    End Sub
#End Region

#Region " Movement line values"
    ''' <summary>
    ''' Fills the standard, latest and average values and the unit cost from item and balance data,
    ''' signed by direction. With quantity 4 and standard cost 2.5, StdValue is 10 on a Receipt and
    ''' -10 otherwise.
    ''' </summary>
    Friend Sub MapMovementLineValue()

        _val01.Float = RoundBV(Math.Abs(ItemInfo.StdCost))
        _stdValue.Float = Math.Abs(_quantity.Float) * RoundBV(Math.Abs(ItemInfo.StdCost))
        If RiInd = STR_Receipt Then
            _stdValue.Float = Math.Abs(_stdValue.Float)
        Else
            _stdValue.Float = Math.Abs(_stdValue.Float) * -1
        End If

        ' The cost source follows Cost1Ctrl. "Y", "Z" and "V" keep the entered cost, and "S" takes
        ' the item's standard cost. For receipts, anything else takes the latest cost at this
        ' location. For issues, "L" takes the latest cost, and any other value falls to the IA
        ' rule below.
        If MvmntTypeInfo.Rit = STR_Receipt Then
            Select Case MvmntTypeInfo.Cost1Ctrl.Trim
                Case "Y", "Z", "V"

                Case "S"
                    Cost = ItemInfo.StdCost
                Case Else 'L,A
                    Cost = IBDynamicInfo.GetIBDynamicInfo(Me, False).LatCost
            End Select
        Else
            Select Case MvmntTypeInfo.Cost1Ctrl
                Case "Y", "Z", "V"
                    'issue but price input required

                Case "S"
                    Cost = ItemInfo.StdCost
                Case "L"
                    Cost = IBDynamicInfo.GetIBDynamicInfo(Me, False).LatCost

                Case Else 'A or blank
                    ' With no IA rule the average cost applies. Otherwise only statuses "05" and
                    ' "85" take it, and any other status leaves Cost as it was.
                    Select Case ICContext.IARule(Me)
                        Case IARule.NoIA 'no sub ledger integration
                            Cost = IBDynamicInfo.GetIBDynamicInfo(Me, False).AveCost
                        Case Else
                            If _status = "05" Or _status = "85" Then
                                Cost = IBDynamicInfo.GetIBDynamicInfo(Me, False).AveCost
                            End If
                    End Select
            End Select
        End If

        Select Case RiInd
            Case STR_Receipt
                _latValue.Float = RoundBV(Math.Abs(_latValue.Float))
            Case STR_Issue, STR_Transfer
                _latValue.Float = RoundBV(Math.Abs(_latValue.Float)) * -1
        End Select


        ' Receipts mirror the latest value. Other lines value the quantity at the item's average
        ' cost, so 4 units at 2.5 give -10, and also store the rounded average cost in _val03.
        If RiInd = STR_Receipt Then
            _aveValue.Float = RoundBV(Math.Abs(_latValue.Float))
        Else
            _val03.Float = RoundBV(Math.Abs(ItemInfo.AveCost))
            _aveValue.Float = Math.Abs(_quantity.Float) * Math.Abs(ItemInfo.AveCost)
            _aveValue.Float = RoundBV(_aveValue.Float) * -1
        End If
    End Sub
    ''' <summary>
    ''' Supplies the named values that the formula evaluator reads. Names are trimmed and
    ''' upper-cased, so " lat " matches "LAT". "LAT", "C1" and "C2" all return _latValue.
    ''' </summary>
    Public Function GetVariable(ByVal variable As String) As iEvalValue Implements iVariableBag.GetVariable
        Dim e As Decimal = 0
        Select Case variable.Trim.ToUpper
            Case "AMT"
                Return New EvalVariable(_amount.Float, GetType(Decimal))
            Case "TXN"
                Return New EvalVariable(_txnAmount.Float, GetType(Decimal))
            Case "RATE"
                Return New EvalVariable(_convRate, GetType(Decimal))
            Case "CONV"
                Return New EvalVariable(_convCode, GetType(String))

            Case "STD"
                Return New EvalVariable(_stdValue.Float, GetType(Decimal))

            Case "LAT", "C1"
                Return New EvalVariable(_latValue.Float, GetType(Decimal))


            ' For receipts, "AVE" is LatValue when the type shows cost, and otherwise the
            ' location's latest cost times SQuantity. For other lines it is the average cost times
            ' SQuantity, so 2.5 times -4 gives -10.
            Case "AVE"
                If MvmntTypeInfo.Rit = STR_Receipt Then
                    If MvmntTypeInfo.isVisibleCost Then
                        e = LatValue
                    Else
                        e = IBDynamicInfo.GetIBDynamicInfo(Me, False).LatCost * SQuantity
                    End If
                Else
                    e = IBDynamicInfo.GetIBDynamicInfo(Me, False).AveCost * SQuantity
                End If
                Return New EvalVariable(e, GetType(Decimal))

            Case "C2"
                Return New EvalVariable(_latValue.Float, GetType(Decimal))
            Case "C3"
                Return New EvalVariable(_aveValue.Float, GetType(Decimal))

            Case "IRSTD"
                Return New EvalVariable(ItemInfo.StdCost, GetType(Decimal))
            Case "IRLAT"
                Return New EvalVariable(ItemInfo.LatCost, GetType(Decimal))
            Case "IRAVE"
                Return New EvalVariable(ItemInfo.AveCost, GetType(Decimal))
            Case "IR1"
                Return New EvalVariable(ItemInfo.BasePrice1, GetType(Decimal))
            Case "IR2"
                Return New EvalVariable(ItemInfo.BasePrice2, GetType(Decimal))
            Case "IR3"
                Return New EvalVariable(ItemInfo.BasePrice3, GetType(Decimal))
            Case "IR4"
                Return New EvalVariable(ItemInfo.BasePrice4, GetType(Decimal))

            Case "IR", "ITEM_CODE", "ITEM"
                Return New EvalVariable(_itemCode, GetType(String))
            Case "IRINFO"
                Return New EvalVariable(ItemInfo, GetType(IRInfo))

            Case "LO", "LOCATION"
                Return New EvalVariable(_location, GetType(String))

            Case "MR", "MVMNTREF", "REFERENCE", "MREF"
                Return New EvalVariable(_mvmntRef, GetType(String))
            Case "RR", "RECPTREF", "RREF"
                Return New EvalVariable(_recptRef, GetType(String))
            Case "MD"
                Return New EvalVariable(_mvmntDate.Date.ToDateTimeString(), GetType(String))
            Case "MT", "MVMNTTYPE"
                Return New EvalVariable(_mvmntType, GetType(String))


            Case "PA", "PURCHACC"
                Return New EvalVariable(ItemInfo.PurchAcc, GetType(String))
            Case "SA", "SALESACC"
                Return New EvalVariable(ItemInfo.SalesAcc, GetType(String))
            Case "G1"
                Return New EvalVariable(ItemInfo.GliAccount1, GetType(String))
            Case "G2"
                Return New EvalVariable(ItemInfo.GliAccount2, GetType(String))
            Case "G3"
                Return New EvalVariable(ItemInfo.GliAccount3, GetType(String))
            Case "G4"
                Return New EvalVariable(ItemInfo.GliAccount4, GetType(String))
            Case "G5"
                Return New EvalVariable(ItemInfo.GliAccount5, GetType(String))
            Case "G6"
                Return New EvalVariable(ItemInfo.GliAccount6, GetType(String))
            Case "G7"
                Return New EvalVariable(ItemInfo.GliAccount7, GetType(String))
            Case "G8"
                Return New EvalVariable(ItemInfo.GliAccount8, GetType(String))

            Case "I0"
                Return New EvalVariable(ItemInfo.AnalI0, GetType(String))
            Case "I1"
                Return New EvalVariable(ItemInfo.AnalI1, GetType(String))
            Case "I2"
                Return New EvalVariable(ItemInfo.AnalI2, GetType(String))
            Case "I3"
                Return New EvalVariable(ItemInfo.AnalI3, GetType(String))
            Case "I4"
                Return New EvalVariable(ItemInfo.AnalI4, GetType(String))
            Case "I5"
                Return New EvalVariable(ItemInfo.AnalI5, GetType(String))
            Case "I6"
                Return New EvalVariable(ItemInfo.AnalI6, GetType(String))
            Case "I7"
                Return New EvalVariable(ItemInfo.AnalI7, GetType(String))
            Case "I8"
                Return New EvalVariable(ItemInfo.AnalI8, GetType(String))
            Case "I9"
                Return New EvalVariable(ItemInfo.AnalI9, GetType(String))

            Case "M0"
                Return New EvalVariable(AnalM0, GetType(String))
            Case "M1"
                Return New EvalVariable(AnalM1, GetType(String))
            Case "M2"
                Return New EvalVariable(AnalM2, GetType(String))
            Case "M3"
                Return New EvalVariable(AnalM3, GetType(String))
            Case "M4"
                Return New EvalVariable(AnalM4, GetType(String))
            Case "M5"
                Return New EvalVariable(AnalM5, GetType(String))
            Case "M6"
                Return New EvalVariable(AnalM6, GetType(String))
            Case "M7"
                Return New EvalVariable(AnalM7, GetType(String))
            Case "M8"
                Return New EvalVariable(AnalM8, GetType(String))
            Case "M9"
                Return New EvalVariable(AnalM9, GetType(String))

            Case "V01"
                Return New EvalVariable(_val01.Float, GetType(Decimal))
            Case "V02"
                Return New EvalVariable(_val02.Float, GetType(Decimal))
            Case "V03"
                Return New EvalVariable(_val03.Float, GetType(Decimal))
            Case "V04"
                Return New EvalVariable(_val04.Float, GetType(Decimal))
            Case "V05"
                Return New EvalVariable(_val05.Float, GetType(Decimal))
            Case "V06"
                Return New EvalVariable(_val06.Float, GetType(Decimal))
            Case "V07"
                Return New EvalVariable(_val07.Float, GetType(Decimal))
            Case "V08"
                Return New EvalVariable(_val08.Float, GetType(Decimal))
            Case "V09"
                Return New EvalVariable(_val09.Float, GetType(Decimal))
            Case "V10"
                Return New EvalVariable(_val10.Float, GetType(Decimal))
            Case "V11"
                Return New EvalVariable(_val11.Float, GetType(Decimal))
            Case "V12"
                Return New EvalVariable(_val12.Float, GetType(Decimal))
            Case "V13"
                Return New EvalVariable(_val13.Float, GetType(Decimal))
            Case "V14"
                Return New EvalVariable(_val14.Float, GetType(Decimal))
            Case "V15"
                Return New EvalVariable(_val15.Float, GetType(Decimal))

            ' An unknown name yields 0 with no type, not an error.
            Case Else
                Return New EvalVariable(0, Nothing)
        End Select
    End Function

#End Region


#Region "IPseudoDocLink"

    ''' <summary>
    ''' Builds the document-link reference string. The DMD ICReference formula is evaluated with
    ''' this line registered as an environment, a malformed formula stops with a business-rule error
    ''' naming it, and fixed IR#, MD# and LO# tags are added.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Dim result As New List(Of String)

        Dim e As iEvalValue
        Try
            Dim formulaEvaluator As Helper.Evaluator = New Helper.Evaluator(Helper.eParserSyntax.Vb, False)
            formulaEvaluator.AddEnvironmentFunctions(Me)
            e = formulaEvaluator.Parse(DMD.GetDMDInfo.ICReference)
            result.Add(e.value.ToString)
            formulaEvaluator.RemoveEnvironmentFunctions(Me)
        Catch ex As Exception
            ExceptionThower.BusinessRuleStop("Formular {0} is not correct. Detail error:{1}", DMD.GetDMDInfo.ICReference, ex.Message)
        End Try

        result.Add("IR#" + _itemCode)
        result.Add("MD#" + _mvmntType)
        result.Add("LO#" + _location)

        ' The formula result, the fixed tags and DocLinkCreator's list are merged, and blanks and
        ' duplicates are dropped. The result is joined with "|", for example
        ' "R1|IR#A100|MD#IS|LO#WH1", or an empty string when nothing remains.
        Dim coll As List(Of String) = DocLinkCreator.Get_DOL_RefList(Me)

        Dim x = From itm In result.Union(coll) _
          Where (itm IsNot Nothing) AndAlso (itm.Trim <> "") _
          Distinct
        If x.Count = 0 Then
            Return String.Empty
        Else
            Return String.Join("|", x.ToArray)
        End If

    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "MVMNT"
    End Function

#End Region

#Region "Storage Dimension & auto-line document references"
    ''' <summary>
    ''' The storage and reference properties below store fields saved in the _EXT row. None of them
    ''' accepts "." to copy from the previous line.
    ''' </summary>
    Public Property LotNo() As String
        Get
            Return _lotNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LotNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _lotNo.Equals(value) Then
                _lotNo = value
                PropertyHasChanged("LotNo")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter formats with SmartDate.ToString("yyyy-MM-dd"), so the text that comes back can
    ''' differ from the text that was set.
    ''' </summary>
    Public Property ProdDate() As String
        Get
            Return _prodDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProdDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _prodDate.Equals(value) Then
                _prodDate.Text = value
                PropertyHasChanged("ProdDate")
            End If
        End Set
    End Property
    Public Property ExpiryDate() As String
        Get
            Return _expiryDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExpiryDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _expiryDate.Equals(value) Then
                _expiryDate.Text = value
                PropertyHasChanged("ExpiryDate")
            End If
        End Set
    End Property
    Public Property SerialNo() As String
        Get
            Return _serialNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SerialNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _serialNo.Equals(value) Then
                _serialNo = value
                PropertyHasChanged("SerialNo")
            End If
        End Set
    End Property
    Public Property BarCode() As String
        Get
            Return _barCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BarCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _barCode.Equals(value) Then
                _barCode = value
                PropertyHasChanged("BarCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter shows two decimals. Setting the amount triggers Step3, which derives the unit
    ''' cost from it and then recomputes the base amount.
    ''' </summary>
    Public Property TxnAmount() As String
        Get
            Return _txnAmount.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TxnAmount", True)
            If value Is Nothing Then value = String.Empty
            If Not _txnAmount.Equals(value) Then
                _txnAmount.Text = value
                PropertyHasChanged("TxnAmount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A new rate recomputes _amount and _latValue through Step5.
    ''' </summary>
    Public Property ConvRate() As Decimal
        Get
            Return _convRate
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("ConvRate", True)
            If Not _convRate.Equals(value) Then
                _convRate = value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raises "Amount", which Step6 handles the same way as a LatValue change.
    ''' </summary>
    Public Property Amount() As String
        Get
            Return _amount.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Amount", True)
            If value Is Nothing Then value = String.Empty
            If Not _amount.Equals(value) Then
                _amount.Text = value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Val01..Val15 set their SmartFloats by text. Val02 writes the same field as Cost but raises
    ''' "Val02", which has no branch in Costs_PropertyChanged, so no recalculation follows.
    ''' </summary>
    Public Property Val01() As String
        Get
            Return _val01.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val01", True)
            If value Is Nothing Then value = String.Empty
            If Not _val01.Equals(value) Then
                _val01.Text = value
                PropertyHasChanged("Val01")
            End If
        End Set
    End Property
    Public Property Val02() As String
        Get
            Return _val02.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val02", True)
            If value Is Nothing Then value = String.Empty
            If Not _val02.Equals(value) Then
                _val02.Text = value
                PropertyHasChanged("Val02")
            End If
        End Set
    End Property

    Public Property Val03() As String
        Get
            Return _val03.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val03", True)
            If value Is Nothing Then value = String.Empty
            If Not _val03.Equals(value) Then
                _val03.Text = value
                PropertyHasChanged("Val03")
            End If
        End Set
    End Property

    Public Property Val04() As String
        Get
            Return _val04.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val04", True)
            If value Is Nothing Then value = String.Empty
            If Not _val04.Equals(value) Then
                _val04.Text = value
                PropertyHasChanged("Val04")
            End If
        End Set
    End Property

    Public Property Val05() As String
        Get
            Return _val05.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val05", True)
            If value Is Nothing Then value = String.Empty
            If Not _val05.Equals(value) Then
                _val05.Text = value
                PropertyHasChanged("Val05")
            End If
        End Set
    End Property

    Public Property Val06() As String
        Get
            Return _val06.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val06", True)
            If value Is Nothing Then value = String.Empty
            If Not _val06.Equals(value) Then
                _val06.Text = value
                PropertyHasChanged("Val06")
            End If
        End Set
    End Property
    Public Property Val07() As String
        Get
            Return _val07.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val07", True)
            If value Is Nothing Then value = String.Empty
            If Not _val07.Equals(value) Then
                _val07.Text = value
                PropertyHasChanged("Val07")
            End If
        End Set
    End Property
    Public Property Val08() As String
        Get
            Return _val08.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val08", True)
            If value Is Nothing Then value = String.Empty
            If Not _val08.Equals(value) Then
                _val08.Text = value
                PropertyHasChanged("Val08")
            End If
        End Set
    End Property
    Public Property Val09() As String
        Get
            Return _val09.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val09", True)
            If value Is Nothing Then value = String.Empty
            If Not _val09.Equals(value) Then
                _val09.Text = value
                PropertyHasChanged("Val09")
            End If
        End Set
    End Property
    Public Property Val10() As String
        Get
            Return _val10.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val10", True)
            If value Is Nothing Then value = String.Empty
            If Not _val10.Equals(value) Then
                _val10.Text = value
                PropertyHasChanged("Val10")
            End If
        End Set
    End Property
    Public Property Val11() As String
        Get
            Return _val11.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val11", True)
            If value Is Nothing Then value = String.Empty
            If Not _val11.Equals(value) Then
                _val11.Text = value
                PropertyHasChanged("Val11")
            End If
        End Set
    End Property
    Public Property Val12() As String
        Get
            Return _val12.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val12", True)
            If value Is Nothing Then value = String.Empty
            If Not _val12.Equals(value) Then
                _val12.Text = value
                PropertyHasChanged("Val12")
            End If
        End Set
    End Property
    Public Property Val13() As String
        Get
            Return _val13.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val13", True)
            If value Is Nothing Then value = String.Empty
            If Not _val13.Equals(value) Then
                _val13.Text = value
                PropertyHasChanged("Val13")
            End If
        End Set
    End Property
    Public Property Val14() As String
        Get
            Return _val14.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val14", True)
            If value Is Nothing Then value = String.Empty
            If Not _val14.Equals(value) Then
                _val14.Text = value
                PropertyHasChanged("Val14")
            End If
        End Set
    End Property
    Public Property Val15() As String
        Get
            Return _val15.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val15", True)
            If value Is Nothing Then value = String.Empty
            If Not _val15.Equals(value) Then
                _val15.Text = value
                PropertyHasChanged("Val15")
            End If
        End Set
    End Property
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

#Region "AUTO-LINE MOV_-EXT"
    ''' <summary>
    ''' Reads the _EXT columns from the same reader row, so the query must return both column sets.
    ''' Reference, line, date and item are read again with TrimEnd and replace FetchObject's values.
    ''' _period is filled here, and no fields go through setters, so loading raises no events.
    ''' </summary>
    Private Sub FetchObject_EXT(ByVal dr As SafeDataReader)
        'Key
        _mvmntRef = dr.GetString("MVMNT_REF").TrimEnd
        _mvmntLine = dr.GetString("MVMNT_LINE").TrimEnd

        _mvmntDate.Text = dr.GetInt32("MVMNT_DATE")

        _period.Text = dr.GetInt32("PERIOD")

        _itemCode = dr.GetString("ITEM_CODE").TrimEnd


        _lotNo = dr.GetString("LOT_NO").TrimEnd
        _prodDate.Text = dr.GetInt32("PROD_DATE")
        _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
        _serialNo = dr.GetString("SERIAL_NO").TrimEnd
        _barCode = dr.GetString("BAR_CODE").TrimEnd
        _txnAmount.Text = dr.GetDecimal("TXN_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").TrimEnd
        _convRate = dr.GetDecimal("CONV_RATE")
        _amount.Text = dr.GetDecimal("AMOUNT")
        _val01.Text = dr.GetDecimal("VAL01")
        _val02.Text = dr.GetDecimal("VAL02")
        _val03.Text = dr.GetDecimal("VAL03")
        _val04.Text = dr.GetDecimal("VAL04")
        _val05.Text = dr.GetDecimal("VAL05")
        _val06.Text = dr.GetDecimal("VAL06")
        _val07.Text = dr.GetDecimal("VAL07")
        _val08.Text = dr.GetDecimal("VAL08")
        _val09.Text = dr.GetDecimal("VAL09")
        _val10.Text = dr.GetDecimal("VAL10")
        _val11.Text = dr.GetDecimal("VAL11")
        _val12.Text = dr.GetDecimal("VAL12")
        _val13.Text = dr.GetDecimal("VAL13")
        _val14.Text = dr.GetDecimal("VAL14")
        _val15.Text = dr.GetDecimal("VAL15")
        _salesOrd = dr.GetString("SALES_ORD").TrimEnd
        _salesOrdLine = dr.GetString("SALES_ORD_LINE").TrimEnd
        _purchOrd = dr.GetString("PURCH_ORD").TrimEnd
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


        ' The TO_LOCATION and TO_ANAL_M columns fill the To-side fields, and WORK_ORD_LINE fills
        ' _workOrdTask.
        _toLocation = dr.GetString("TO_LOCATION").TrimEnd
        _toAnalM0 = dr.GetString("TO_ANAL_M0").TrimEnd
        _toAnalM1 = dr.GetString("TO_ANAL_M1").TrimEnd
        _toAnalM2 = dr.GetString("TO_ANAL_M2").TrimEnd
        _toAnalM3 = dr.GetString("TO_ANAL_M3").TrimEnd
        _toAnalM4 = dr.GetString("TO_ANAL_M4").TrimEnd
        _toAnalM5 = dr.GetString("TO_ANAL_M5").TrimEnd
        _toAnalM6 = dr.GetString("TO_ANAL_M6").TrimEnd
        _toAnalM7 = dr.GetString("TO_ANAL_M7").TrimEnd
        _toAnalM8 = dr.GetString("TO_ANAL_M8").TrimEnd
        _toAnalM9 = dr.GetString("TO_ANAL_M9").TrimEnd

        _workOrd = dr.GetString("WORK_ORD").TrimEnd
        _workOrdTask = dr.GetString("WORK_ORD_LINE").TrimEnd
    End Sub

    Private Sub AddInsertParameters_EXT(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@MVMNT_REF", _mvmntRef.Trim)
        cm.Parameters.AddWithValue("@MVMNT_LINE", _mvmntLine.Trim)
        cm.Parameters.AddWithValue("@MVMNT_DATE", _mvmntDate.DBValue)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@LOT_NO", _lotNo.Trim)
        cm.Parameters.AddWithValue("@PROD_DATE", _prodDate.DBValue)
        cm.Parameters.AddWithValue("@EXPIRY_DATE", _expiryDate.DBValue)
        cm.Parameters.AddWithValue("@SERIAL_NO", _serialNo.Trim)
        cm.Parameters.AddWithValue("@BAR_CODE", _barCode.Trim)
        cm.Parameters.AddWithValue("@TXN_AMOUNT", _txnAmount.DBValue)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        cm.Parameters.AddWithValue("@VAL01", Math.Abs(_val01.Float))
        cm.Parameters.AddWithValue("@VAL02", Math.Abs(_val02.Float))
        cm.Parameters.AddWithValue("@VAL03", Math.Abs(_val03.Float))
        cm.Parameters.AddWithValue("@VAL04", _val04.DBValue)
        cm.Parameters.AddWithValue("@VAL05", _val05.DBValue)
        cm.Parameters.AddWithValue("@VAL06", _val06.DBValue)
        cm.Parameters.AddWithValue("@VAL07", _val07.DBValue)
        cm.Parameters.AddWithValue("@VAL08", _val08.DBValue)
        cm.Parameters.AddWithValue("@VAL09", _val09.DBValue)
        cm.Parameters.AddWithValue("@VAL10", _val10.DBValue)
        cm.Parameters.AddWithValue("@VAL11", _val11.DBValue)
        cm.Parameters.AddWithValue("@VAL12", _val12.DBValue)
        cm.Parameters.AddWithValue("@VAL13", _val13.DBValue)
        cm.Parameters.AddWithValue("@VAL14", _val14.DBValue)
        cm.Parameters.AddWithValue("@VAL15", _val15.DBValue)
        cm.Parameters.AddWithValue("@SALES_ORD", _salesOrd.Trim)
        cm.Parameters.AddWithValue("@SALES_ORD_LINE", _salesOrdLine.Trim)
        cm.Parameters.AddWithValue("@PURCH_ORD", _purchOrd.Trim)
        cm.Parameters.AddWithValue("@PURCH_ORD_LINE", _purchOrdLine.Trim)
        cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
        cm.Parameters.AddWithValue("@INVOICE_LINE", _invoiceLine.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF1", _docPref1.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF2", _docPref2.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF3", _docPref3.Trim)
        cm.Parameters.AddWithValue("@DOC_PREF4", _docPref4.Trim)
        cm.Parameters.AddWithValue("@DOC_NO1", _docNo1.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO2", _docNo2.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO3", _docNo3.DBValue)
        cm.Parameters.AddWithValue("@DOC_NO4", _docNo4.DBValue)
        cm.Parameters.AddWithValue("@MOV_DESC1", _movDesc1.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC2", _movDesc2.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC3", _movDesc3.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC4", _movDesc4.Trim)
        cm.Parameters.AddWithValue("@MOV_DESC5", _movDesc5.Trim)
        cm.Parameters.AddWithValue("@MOV_DATE1", _movDate1.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE2", _movDate2.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE3", _movDate3.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE4", _movDate4.DBValue)
        cm.Parameters.AddWithValue("@MOV_DATE5", _movDate5.DBValue)
        cm.Parameters.AddWithValue("@LOCATION", _toLocation)
        cm.Parameters.AddWithValue("@ANAL_M0", _toAnalM0)
        cm.Parameters.AddWithValue("@ANAL_M1", _toAnalM1)
        cm.Parameters.AddWithValue("@ANAL_M2", _toAnalM2)
        cm.Parameters.AddWithValue("@ANAL_M3", _toAnalM3)
        cm.Parameters.AddWithValue("@ANAL_M4", _toAnalM4)
        cm.Parameters.AddWithValue("@ANAL_M5", _toAnalM5)
        cm.Parameters.AddWithValue("@ANAL_M6", _toAnalM6)
        cm.Parameters.AddWithValue("@ANAL_M7", _toAnalM7)
        cm.Parameters.AddWithValue("@ANAL_M8", _toAnalM8)
        cm.Parameters.AddWithValue("@ANAL_M9", _toAnalM9)
        cm.Parameters.AddWithValue("@WORK_ORD", _workOrd.Trim)
        cm.Parameters.AddWithValue("@WORK_ORD_LINE", _workOrdTask.Trim)


    End Sub

#End Region

#Region "Procressing component explode"
    ''' <summary>
    ''' Returns one new line per component of a process item whose ProcessComp is "P", and an empty
    ''' list otherwise. Each component line takes the movement type named by this type's
    ''' ExplodeType, with RiInd set from that type. Its location is the component's own or else this
    ''' line's, and its quantity is the component quantity times this line's, so 2 per unit on 5
    ''' units gives 10.
    ''' </summary>
    Friend Function Explode() As List(Of MLine)
        'process product require explode
        Dim multiLines As New List(Of MLine)
        If ItemInfo.ProcessComp <> "P" Then Return multiLines
        Dim originalRi As String = MvmntTypeInfo.ExplodeType
        Dim targetRi = MDInfoList.GetMDinfo(originalRi).Rit

        ' Fields are set directly, so no change events run. The component lines keep the cloned
        ' cost values and analysis codes, and they are returned to the caller rather than added to
        ' the parent.
        For Each itm In ASTInfoList.GetASTChildOfMasterIR(ItemCode)
            Dim line As MLine = CloneExploding()
            line._mvmntType = originalRi 'change component line type
            line._riInd = targetRi
            line._itemCode = itm.ComponentIRCode
            If String.IsNullOrEmpty(itm.Location) Then
                line._location = Location
            Else
                line._location = itm.Location
            End If

            line._quantity.Float = itm.Quantity * _quantity.Float

            multiLines.Add(line)
        Next

        Return multiLines
    End Function
    ''' <summary>
    ''' Copies this line as an unsaved child with its edits applied, ready for Explode to overwrite
    ''' type, item, location and quantity.
    ''' </summary>
    Private Function CloneExploding() As MLine
        Dim [partial] As MLine = Clone()
        [partial].MarkNew()
        [partial].MarkAsChild()
        [partial].ApplyEdit()
        Return [partial]
    End Function
#End Region

End Class


End Namespace
