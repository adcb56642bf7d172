' Read-only price-book page that holds a book code and page, up to three selection codes, ten
' quantity thresholds with paired normal and extended rates, a range expression and a validity
' window. The shared lookups filter the cached PBKInfoList to rows usable on a date and sort them
' newest effective date first. They then return the first row whose codes match the caller's
' selection values, or the values an SOD evaluates from each selection expression. Equality or
' regex matching is chosen per selection by the PBDInfo of the same book code. The chosen row
' prices a quantity in one of two ways: a flat rate for the tier the quantity falls in
' (GetPrice/GetPriceExt), or a running total built tier by tier (GetProgressiveProduct). When
' nothing matches, an empty record with blank code and page is returned instead of Nothing.
Imports velvatix.Helper
Imports System.Text.RegularExpressions

Namespace PB

    <Serializable()> _
    Partial Public Class PBKInfo
        Inherits Csla.ReadOnlyBase(Of PBKInfo)
        Implements IInfo, IComparable

#Region " Business Properties and Methods "

#Region " Properties and Methods "

        ''' <summary>
        ''' Book code shared by all pages of one price book. It goes into the identity key and
        ''' comparisons, and it selects the PBDInfo that holds the selection expressions and regex
        ''' flags.
        ''' </summary>
        Private _pbCode As String
        Public ReadOnly Property PbCode() As String
            Get
                Return _pbCode
            End Get
        End Property


        Private _pageNo As String
        Public ReadOnly Property PageNo() As String
            Get
                Return _pageNo
            End Get
        End Property

        Private _descriptn As String
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property


        ''' <summary>
        ''' EffectiveDate exposes this as a yyyy-MM-dd string, so ordering those strings gives date
        ''' order; the lookups sort by it descending to try the newest book first.
        ''' </summary>
        Private _effectiveDate As SmartDate
        Public ReadOnly Property EffectiveDate() As String
            Get
                Return _effectiveDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Private _expiryDate As SmartDate
        Public ReadOnly Property ExpiryDate() As String
            Get
                Return _expiryDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Private _selection1 As String
        Public ReadOnly Property Selection1() As String
            Get
                ' The selection expression comes from the PBDInfo of this book's code, not from
                ' this row, so every page of one code shares it; Code1 is this page's own value
                ' that the evaluated selection must match.
                Return PBDInfoList.GetPBDInfo(_pbCode).Selection1
            End Get
        End Property

        Private _code1 As String
        Public ReadOnly Property Code1() As String
            Get
                Return _code1
            End Get
        End Property

        Private _selection2 As String
        Public ReadOnly Property Selection2() As String
            Get
                Return PBDInfoList.GetPBDInfo(_pbCode).Selection2
            End Get
        End Property

        Private _code2 As String
        Public ReadOnly Property Code2() As String
            Get
                Return _code2
            End Get
        End Property

        Private _selection3 As String
        Public ReadOnly Property Selection3() As String
            Get
                Return PBDInfoList.GetPBDInfo(_pbCode).Selection3
            End Get
        End Property

        Private _code3 As String
        Public ReadOnly Property Code3() As String
            Get
                Return _code3
            End Get
        End Property

        Private _lookup As String
        Public ReadOnly Property LookUp() As String
            Get
                ' Nz gives the book code in place of an unset lookup value.
                Return Nz(_lookup, _pbCode)
            End Get
        End Property

        Private _thresh0 As SmartFloat
        Public ReadOnly Property Thresh0() As Decimal
            Get
                ' A stored zero counts as unset here. Returning Decimal.MinValue leaves the first
                ' tier open below, so any key under Thresh1 falls into tier 0 in GetPrice.
                If _thresh0.Float = 0 OrElse _thresh0.IsEmpty Then
                    Return Decimal.MinValue
                End If
                Return _thresh0.Float
            End Get
        End Property

        Private _thresh1 As SmartFloat
        Public ReadOnly Property Thresh1() As Decimal
            Get
                ' Unset or zero upper thresholds become Decimal.MaxValue, so the first unset one
                ' ends the schedule. With Thresh1=10, Thresh2=20 and Thresh3 unset, tier 2 covers
                ' every key from 20 up. A real threshold of zero cannot be stored.
                If _thresh1.Float = 0 OrElse _thresh1.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh1.Float
            End Get
        End Property

        Private _thresh2 As SmartFloat
        Public ReadOnly Property Thresh2() As Decimal
            Get
                If _thresh2.Float = 0 OrElse _thresh2.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh2.Float
            End Get
        End Property

        Private _thresh3 As SmartFloat
        Public ReadOnly Property Thresh3() As Decimal
            Get
                If _thresh3.Float = 0 OrElse _thresh3.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh3.Float
            End Get
        End Property

        Private _thresh4 As SmartFloat
        Public ReadOnly Property Thresh4() As Decimal
            Get
                If _thresh4.Float = 0 OrElse _thresh4.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh4.Float
            End Get
        End Property

        Private _thresh5 As SmartFloat
        Public ReadOnly Property Thresh5() As Decimal
            Get
                If _thresh5.Float = 0 OrElse _thresh5.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh5.Float
            End Get
        End Property

        Private _thresh6 As SmartFloat
        Public ReadOnly Property Thresh6() As Decimal
            Get
                If _thresh6.Float = 0 OrElse _thresh6.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh6.Float
            End Get
        End Property

        Private _thresh7 As SmartFloat
        Public ReadOnly Property Thresh7() As Decimal
            Get
                If _thresh7.Float = 0 OrElse _thresh7.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh7.Float
            End Get
        End Property

        Private _thresh8 As SmartFloat
        Public ReadOnly Property Thresh8() As Decimal
            Get
                If _thresh8.Float = 0 OrElse _thresh8.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh8.Float
            End Get
        End Property

        Private _thresh9 As SmartFloat
        Public ReadOnly Property Thresh9() As Decimal
            Get
                If _thresh9.Float = 0 OrElse _thresh9.IsEmpty Then
                    Return Decimal.MaxValue
                End If
                Return _thresh9.Float
            End Get
        End Property

        Private _value0 As SmartFloat
        Public ReadOnly Property Value0() As Decimal
            Get
                ' Value0..Value9 are the normal rates for tiers 0..9, and ExtValue0..ExtValue9 the
                ' extended ones. The extended set is used whenever the Ext or ExtendedPrice flag
                ' is True.
                Return _value0.Float
            End Get
        End Property

        Private _value1 As SmartFloat
        Public ReadOnly Property Value1() As Decimal
            Get
                Return _value1.Float
            End Get
        End Property

        Private _value2 As SmartFloat
        Public ReadOnly Property Value2() As Decimal
            Get
                Return _value2.Float
            End Get
        End Property

        Private _value3 As SmartFloat
        Public ReadOnly Property Value3() As Decimal
            Get
                Return _value3.Float
            End Get
        End Property

        Private _value4 As SmartFloat
        Public ReadOnly Property Value4() As Decimal
            Get
                Return _value4.Float
            End Get
        End Property

        Private _value5 As SmartFloat
        Public ReadOnly Property Value5() As Decimal
            Get
                Return _value5.Float
            End Get
        End Property

        Private _value6 As SmartFloat
        Public ReadOnly Property Value6() As Decimal
            Get
                Return _value6.Float
            End Get
        End Property

        Private _value7 As SmartFloat
        Public ReadOnly Property Value7() As Decimal
            Get
                Return _value7.Float
            End Get
        End Property

        Private _value8 As SmartFloat
        Public ReadOnly Property Value8() As Decimal
            Get
                Return _value8.Float
            End Get
        End Property

        Private _value9 As SmartFloat
        Public ReadOnly Property Value9() As Decimal
            Get
                Return _value9.Float
            End Get
        End Property


        Private _extValue0 As SmartFloat
        Public ReadOnly Property ExtValue0() As Decimal
            Get
                Return _extValue0.Float
            End Get
        End Property

        Private _extValue1 As SmartFloat
        Public ReadOnly Property ExtValue1() As Decimal
            Get
                Return _extValue1.Float
            End Get
        End Property

        Private _extValue2 As SmartFloat
        Public ReadOnly Property ExtValue2() As Decimal
            Get
                Return _extValue2.Float
            End Get
        End Property

        Private _extValue3 As SmartFloat
        Public ReadOnly Property ExtValue3() As Decimal
            Get
                Return _extValue3.Float
            End Get
        End Property

        Private _extValue4 As SmartFloat
        Public ReadOnly Property ExtValue4() As Decimal
            Get
                Return _extValue4.Float
            End Get
        End Property

        Private _extValue5 As SmartFloat
        Public ReadOnly Property ExtValue5() As Decimal
            Get
                Return _extValue5.Float
            End Get
        End Property

        Private _extValue6 As SmartFloat
        Public ReadOnly Property ExtValue6() As Decimal
            Get
                Return _extValue6.Float
            End Get
        End Property

        Private _extValue7 As SmartFloat
        Public ReadOnly Property ExtValue7() As Decimal
            Get
                Return _extValue7.Float
            End Get
        End Property

        Private _extValue8 As SmartFloat
        Public ReadOnly Property ExtValue8() As Decimal
            Get
                Return _extValue8.Float
            End Get
        End Property

        Private _extValue9 As SmartFloat
        Public ReadOnly Property ExtValue9() As Decimal
            Get
                Return _extValue9.Float
            End Get
        End Property
        Private _rangeOf As String
        ''' <summary>
        ''' Expression evaluated against an SOD by the GetPrice(SOD) and GetPriceExt(SOD) overloads
        ''' to produce the quantity key that selects a tier.
        ''' </summary>
        Public ReadOnly Property RangeOf() As String
            Get
                Return _rangeOf
            End Get
        End Property


        Private _suspend As String
        Public ReadOnly Property Suspend() As String
            Get
                Return _suspend
            End Get
        End Property

        ''' <summary>
        ''' The validity window is half-open: the row applies from its effective date inclusive up
        ''' to its expiry date exclusive. A DBValueInt of 0 means that end of the window is not set.
        ''' Any non-empty Suspend text disables the row whatever the dates.
        ''' </summary>
        Public Function IsUsable(ByVal sDate As SmartDate) As Boolean
            If Not String.IsNullOrEmpty(_suspend) Then Return False

            If _effectiveDate.DBValueInt = 0 Then 'no effective Date.
                If _expiryDate.DBValueInt = 0 Then
                    Return True
                Else
                    ' With only an expiry set, a query dated exactly on the expiry is already
                    ' rejected.
                    Return sDate < _expiryDate
                End If
            Else
                If _expiryDate.DBValueInt = 0 Then
                    Return sDate >= _effectiveDate
                Else
                    Return sDate < _expiryDate AndAlso sDate >= _effectiveDate
                End If
            End If
        End Function


        Private _approvedBy As String
        Public ReadOnly Property ApprovedBy() As String
            Get
                Return _approvedBy
            End Get
        End Property

        Private _approvedDate As SmartDate
        Public ReadOnly Property ApprovedDate() As String
            Get
                Return _approvedDate.Text
            End Get
        End Property

        Private _updated As SmartDate
        Public ReadOnly Property Updated() As String
            Get
                Return _updated.Text
            End Get
        End Property

        Private _updatedBy As String
        Public ReadOnly Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
        End Property
#End Region

#Region " Authorization Rules "


#End Region

#End Region

#Region "Implements"

        ''' <summary>
        ''' Reads the other object's ToString as "code:page", the same shape GetIdValue produces.
        ''' The first regex alternative matches the text after each colon, the second matches the
        ''' text before the first colon. So "AB : 3" gives "AB" and "3" after trimming. The string
        ''' must contain a colon, because the second match is indexed.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim vStr As String = IDObject.ToString()
            Dim matches As MatchCollection = Regex.Matches(vStr, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim vsPbCode As String = matches(0).Value.Trim()
            Dim vsPageNo As String = matches(1).Value.Trim()
            ' Code is compared before page, both as strings. So page "10" sorts before page "9".
            If _pbCode.Trim < vsPbCode Then
                Return -1
            ElseIf _pbCode.Trim > vsPbCode Then
                Return 1
            Else
                If _pageNo.Trim < vsPageNo Then
                    Return -1
                ElseIf _pageNo.Trim > vsPageNo Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End Function

        ''' <summary>
        ''' IInfo consumers see the page number as the code, not the book code.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _pageNo
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Clears the shared list cache, so it affects every PBKInfo. The next GetPBKInfoList call
        ''' in the lookups below reloads rows.
        ''' </summary>
        Public Sub InvalidateCache()
            PBKInfoList.InvalidateCache()
        End Sub


        Friend Shared Function GetPBKInfo(ByVal dr As Csla.Data.SafeDataReader) As PBKInfo
            Return New PBKInfo(dr)
        End Function

        ''' <summary>
        ''' Used as the no-match result. The blank defaults keep _pbCode and _pageNo non-null, which
        ''' GetIdValue and CompareTo need when they call Trim.
        ''' </summary>
        Friend Shared Function EmptyPBKInfo(Optional ByVal pPbCode As String = "", _
            Optional ByVal pPageNo As String = "") As PBKInfo
            Dim vRet As New PBKInfo
            With vRet
                ._pbCode = pPbCode
                ._pageNo = pPageNo
            End With
            Return vRet
        End Function

#Region " Key Property "

        Protected Overrides Function GetIdValue() As Object
            ' Identity is the trimmed "code:page" pair, so two rows with the same book code and
            ' page have the same key.
            Return String.Format("{0}:{1}", _pbCode.Trim(), _pageNo.Trim())
        End Function

#End Region

        ''' <summary>
        ''' Picks the best matching book and returns the cumulative amount across its tiers up to
        ''' pRange, not a single tier rate.
        ''' </summary>
        Public Shared Function GetProgressiveProduct(ByVal pPbCode As String, ByVal pQueryDate As SmartDate, _
                                  ByVal Selection1 As String, ByVal Selection2 As String, _
                                  ByVal Selection3 As String, ByVal pRange As Decimal, Optional ByVal ExtendedPrice As Boolean = False) As Decimal
            Dim vPriceBook As PBKInfo = GetBestPriceBook(pPbCode, pQueryDate, Selection1, Selection2, Selection3)
            If ExtendedPrice Then
                Return vPriceBook.GetProgressiveProduct(pRange, True)
            Else
                Return vPriceBook.GetProgressiveProduct(pRange, False)
            End If
        End Function

        ''' <summary>
        ''' Builds ten tiers from consecutive thresholds and adds rate times width for every full
        ''' tier below the key, plus rate times the partial width of the tier containing the key.
        ''' Example with Thresh0 unset, Thresh1=10, Thresh2=20, Thresh3 unset and rates 2, 3, 5, for
        ''' key 25: tier 0 adds 10*2=20, tier 1 adds 10*3=30, tier 2 returns 50+(25-20)*5=75.
        ''' </summary>
        Private Function GetProgressiveProduct(ByVal _key As Decimal, ByVal Ext As Boolean) As Decimal
            TextLogger.Debug("Calculate progressive product in price book {0}-{1}:{2}", _pbCode, _pageNo, _descriptn)
            Dim _lPrice As New List(Of ProgItem)
            _lPrice.Add(New ProgItem() With {.Low = Thresh0, .High = Thresh1, .Rate1 = Value0, .Rate2 = ExtValue0})
            _lPrice.Add(New ProgItem() With {.Low = Thresh1, .High = Thresh2, .Rate1 = Value1, .Rate2 = ExtValue1})
            _lPrice.Add(New ProgItem() With {.Low = Thresh2, .High = Thresh3, .Rate1 = Value2, .Rate2 = ExtValue2})
            _lPrice.Add(New ProgItem() With {.Low = Thresh3, .High = Thresh4, .Rate1 = Value3, .Rate2 = ExtValue3})
            _lPrice.Add(New ProgItem() With {.Low = Thresh4, .High = Thresh5, .Rate1 = Value4, .Rate2 = ExtValue4})
            _lPrice.Add(New ProgItem() With {.Low = Thresh5, .High = Thresh6, .Rate1 = Value5, .Rate2 = ExtValue5})
            _lPrice.Add(New ProgItem() With {.Low = Thresh6, .High = Thresh7, .Rate1 = Value6, .Rate2 = ExtValue6})
            _lPrice.Add(New ProgItem() With {.Low = Thresh7, .High = Thresh8, .Rate1 = Value7, .Rate2 = ExtValue7})
            _lPrice.Add(New ProgItem() With {.Low = Thresh8, .High = Thresh9, .Rate1 = Value8, .Rate2 = ExtValue8})
            ' The last tier is built with High 0, which the loop turns into an open upper bound.
            _lPrice.Add(New ProgItem() With {.Low = Thresh9, .High = 0D, .Rate1 = Value9, .Rate2 = ExtValue9})
            Dim _result As Decimal = 0D
            For Each item As ProgItem In _lPrice
                Dim vHigh As Decimal = item.High
                If vHigh = 0D Then vHigh = Decimal.MaxValue
                Dim vLow As Decimal = item.Low
                ' The Decimal.MinValue of an unset Thresh0, or any negative threshold, is counted
                ' from 0, so the first tier's width starts at zero.
                If vLow < 0 Then vLow = 0
                ' Uses <=, so a key equal to a threshold stays in the lower tier here. Key 10
                ' above gives 10*2=20, whereas GetPrice(10) would return the tier-1 rate. An upper
                ' bound of MaxValue always satisfies this test, so the loop returns at the latest
                ' in the tier that holds the first unset threshold.
                If _key <= vHigh Then
                    Dim product As Decimal = _result + ((_key - vLow) * item.Rate(Ext))
                    TextLogger.Debug("Product cummulative to {0} = '{1}'", _key, product)
                    Return product
                End If
                _result = _result + item.Product(Ext)
                TextLogger.Debug("Product cummulative to {0} = '{1}'", vHigh, _result)
            Next
            Return _result
        End Function

        ''' <summary>
        ''' Returns the flat rate of the tier that pRange falls into, without multiplying by pRange.
        ''' </summary>
        Public Shared Function GetBestPrice(ByVal pPbCode As String, ByVal pQueryDate As SmartDate, _
                                             ByVal Selection1 As String, ByVal Selection2 As String, _
                                             ByVal Selection3 As String, ByVal pRange As Decimal, Optional ByVal ExtendedPrice As Boolean = False) As Decimal
            Dim vPriceBook As PBKInfo = GetBestPriceBook(pPbCode, pQueryDate, Selection1, Selection2, Selection3)
            If ExtendedPrice Then
                Return vPriceBook.GetPriceExt(pRange)
            Else
                Return vPriceBook.GetPrice(pRange)
            End If
        End Function


        ''' <summary>
        ''' Candidates are usable on pQueryDate and limited to pPbCode unless it is empty, in which
        ''' case every book competes. The first candidate passing all defined selections wins, so
        ''' among matching books the newest effective date is chosen. A book with no selections
        ''' matches any input.
        ''' </summary>
        Private Shared Function GetBestPriceBook(ByVal pPbCode As String, ByVal pQueryDate As SmartDate, _
                                             ByVal Selection1 As String, ByVal Selection2 As String, _
                                             ByVal Selection3 As String) As PBKInfo
            Dim _lPBK As New List(Of PBKInfo)
            If Not String.IsNullOrEmpty(pPbCode) Then
                _lPBK = (From pb As PBKInfo In PBKInfoList.GetPBKInfoList Where pb.IsUsable(pQueryDate) AndAlso pb.PbCode = pPbCode Order By pb.EffectiveDate Descending).ToList
            Else
                _lPBK = (From pb As PBKInfo In PBKInfoList.GetPBKInfoList Where pb.IsUsable(pQueryDate) Order By pb.EffectiveDate Descending).ToList
            End If

            Dim vFullCriteria As Boolean = True
            Dim matchpb As PBDInfo = Nothing
            TextLogger.Debug("Searching Pricebook with codes '{0}', '{1}', '{2}', applying on '{3}'", Selection1, Selection2, Selection3, pQueryDate.Text)
            For Each vPB As PBKInfo In _lPBK
                vFullCriteria = True
                matchpb = PBDInfoList.GetPBDInfo(vPB.PbCode)
                If Not String.IsNullOrEmpty(vPB.Selection1) Then
                    ' The regex-or-equality choice for each selection comes from the book code's
                    ' PBDInfo. Equals is a case-sensitive ordinal comparison. The caller's
                    ' Selection1 must be non-null whenever the book defines a first selection,
                    ' since a method is called on it.
                    If matchpb.IsRegex1 Then
                        vFullCriteria = Selection1.MatchesRegExp(vPB.Code1, True)
                    Else
                        vFullCriteria = Selection1.Equals(vPB.Code1)
                    End If
                End If
                ' A failed selection skips the rest for this book, so later selections are never
                ' tested for it.
                If Not vFullCriteria Then Continue For
                If Not String.IsNullOrEmpty(vPB.Selection2) Then
                    If matchpb.IsRegex2 Then
                        vFullCriteria = Selection2.MatchesRegExp(vPB.Code2, True)
                    Else
                        vFullCriteria = Selection2.Equals(vPB.Code2)
                    End If
                End If
                If Not vFullCriteria Then Continue For
                If Not String.IsNullOrEmpty(vPB.Selection3) Then
                    If matchpb.IsRegex3 Then
                        vFullCriteria = Selection3.MatchesRegExp(vPB.Code3, True)
                    Else
                        vFullCriteria = Selection3.Equals(vPB.Code3)
                    End If
                End If
                If vFullCriteria Then
                    TextLogger.Debug("Found price book {0}:{1}", vPB.PbCode, vPB._pageNo)
                    Return vPB
                End If
            Next
            TextLogger.Debug("No Price Book match selection criteria.")
            ' Callers go on to call pricing methods on this empty record instead of checking for
            ' Nothing.
            Return EmptyPBKInfo()
        End Function


        ''' <summary>
        ''' Tiers are half-open, [Thresh n, Thresh n+1), and tested in order. With Thresh1=10 and
        ''' Thresh2=20, keys 10 and 19.99 give Value1 and key 20 gives Value2. If the key is below a
        ''' set Thresh0, no branch returns and VB yields the Decimal default of 0.
        ''' </summary>
        Private Function GetPrice(ByVal _key As Decimal) As Decimal
            If _key >= Thresh0 AndAlso _key < Thresh1 Then
                Return Value0
            ElseIf _key >= Thresh1 AndAlso _key < Thresh2 Then
                Return Value1
            ElseIf _key >= Thresh2 AndAlso _key < Thresh3 Then
                Return Value2
            ElseIf _key >= Thresh3 AndAlso _key < Thresh4 Then
                Return Value3
            ElseIf _key >= Thresh4 AndAlso _key < Thresh5 Then
                Return Value4
            ElseIf _key >= Thresh5 AndAlso _key < Thresh6 Then
                Return Value5
            ElseIf _key >= Thresh6 AndAlso _key < Thresh7 Then
                Return Value6
            ElseIf _key >= Thresh7 AndAlso _key < Thresh8 Then
                Return Value7
            ElseIf _key >= Thresh8 AndAlso _key < Thresh9 Then
                Return Value8
            ElseIf _key >= Thresh9 Then
                Return Value9
            End If
        End Function

        ''' <summary>
        ''' Same tier selection as GetPrice but returns the extended rates, with the same 0 result
        ''' below a set Thresh0.
        ''' </summary>
        Private Function GetPriceExt(ByVal _key As Decimal) As Decimal
            If _key >= Thresh0 AndAlso _key < Thresh1 Then
                Return ExtValue0
            ElseIf _key >= Thresh1 AndAlso _key < Thresh2 Then
                Return ExtValue1
            ElseIf _key >= Thresh2 AndAlso _key < Thresh3 Then
                Return ExtValue2
            ElseIf _key >= Thresh3 AndAlso _key < Thresh4 Then
                Return ExtValue3
            ElseIf _key >= Thresh4 AndAlso _key < Thresh5 Then
                Return ExtValue4
            ElseIf _key >= Thresh5 AndAlso _key < Thresh6 Then
                Return ExtValue5
            ElseIf _key >= Thresh6 AndAlso _key < Thresh7 Then
                Return ExtValue6
            ElseIf _key >= Thresh7 AndAlso _key < Thresh8 Then
                Return ExtValue7
            ElseIf _key >= Thresh8 AndAlso _key < Thresh9 Then
                Return ExtValue8
            ElseIf _key >= Thresh9 Then
                Return ExtValue9
            End If
        End Function

        ''' <summary>
        ''' Same ranking and first-match rule as GetBestPriceBook. The date is the order header's
        ''' SOrderDate, and each selection expression is evaluated against the order line rather
        ''' than taken from caller strings.
        ''' </summary>
        Public Shared Function GetPriceBook(ByVal pSOD As BO.SO.SOD, Optional ByVal pPbCode As String = "") As PBKInfo
            Dim _lPBK As New List(Of PBKInfo)
            If Not String.IsNullOrEmpty(pPbCode) Then
                _lPBK = (From pb As PBKInfo In PBKInfoList.GetPBKInfoList Where pb.IsUsable(pSOD.GetOrderHeader.SOrderDate) AndAlso pb.PbCode = pPbCode Order By pb.EffectiveDate Descending).ToList
            Else
                _lPBK = (From pb As PBKInfo In PBKInfoList.GetPBKInfoList Where pb.IsUsable(pSOD.GetOrderHeader.SOrderDate) Order By pb.EffectiveDate Descending).ToList
            End If
            Dim matchpb As PBDInfo = Nothing
            Dim vFullCriteria As Boolean = True
            For Each vPB As PBKInfo In _lPBK
                vFullCriteria = True
                matchpb = PBDInfoList.GetPBDInfo(vPB.PbCode)
                If Not String.IsNullOrEmpty(vPB.Selection1) Then
                    ' A selection is evaluated only when the book defines it and earlier
                    ' selections passed, so a failing first selection saves evaluating the later
                    ' ones.
                    Dim part1 As String = pSOD.EvaluateToString(vPB.Selection1)
                    If matchpb.IsRegex1 Then
                        vFullCriteria = part1.MatchesRegExp(vPB.Code1, True)
                    Else
                        vFullCriteria = part1.Equals(vPB.Code1)
                    End If
                End If
                If Not vFullCriteria Then Continue For 'If Selection1 is not applicable, don't contionue to Selection 2
                If Not String.IsNullOrEmpty(vPB.Selection2) Then
                    Dim part2 As String = pSOD.EvaluateToString(vPB.Selection2)
                    If matchpb.IsRegex2 Then
                        vFullCriteria = part2.MatchesRegExp(vPB.Code2, True)
                    Else
                        vFullCriteria = part2.Equals(vPB.Code2)
                    End If
                End If
                If Not vFullCriteria Then Continue For 'if selection 2 is not applicable, skip to next pricebook
                If Not String.IsNullOrEmpty(vPB.Selection3) Then
                    Dim part3 As String = pSOD.EvaluateToString(vPB.Selection3)
                    If matchpb.IsRegex3 Then
                        vFullCriteria = part3.MatchesRegExp(vPB.Code3, True)
                    Else
                        vFullCriteria = part3.Equals(vPB.Code3)
                    End If
                End If
                If vFullCriteria Then Return vPB
            Next
            Return EmptyPBKInfo()
        End Function

        ''' <summary>
        ''' A missing order line prices at 0. Otherwise the RangeOf expression is evaluated to a
        ''' number and passed to the private Decimal overload.
        ''' </summary>
        Public Function GetPrice(ByVal pSOD As BO.SO.SOD) As Decimal
            If pSOD Is Nothing Then Return 0D
            Dim _key As Decimal = pSOD.EvaluateToNumber(RangeOf)
            Return GetPrice(_key)
        End Function

        Public Function GetPriceExt(ByVal pSOD As BO.SO.SOD) As Decimal
            If pSOD Is Nothing Then Return 0D
            Dim _key As Decimal = pSOD.EvaluateToNumber(RangeOf)
            Return GetPriceExt(_key)
        End Function

        ''' <summary>
        ''' One tier: Low and High bound it, Rate1 is the normal rate and Rate2 the extended rate.
        ''' </summary>
        Private Class ProgItem
            Public Property Low As Decimal
            Public Property High As Decimal
            Public Property Rate1 As Decimal
            Public Property Rate2 As Decimal

            Public Function Product(ByVal Ext As Boolean) As Decimal
                Dim _Lw As Decimal = 0D
                ' Replacing Decimal.MinValue by 0 keeps High minus Low from overflowing Decimal
                ' for an open first tier.
                If Low > Decimal.MinValue Then
                    _Lw = Low
                End If
                If Ext Then
                    Return (High - _Lw) * Rate2
                Else
                    Return (High - _Lw) * Rate1
                End If
            End Function

            Public Function Rate(ByVal Ext As Boolean) As Decimal
                If Ext Then
                    Return Rate2
                Else
                    Return Rate1
                End If
            End Function
        End Class

    End Class

End Namespace
