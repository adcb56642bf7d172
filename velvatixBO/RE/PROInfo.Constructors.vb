Namespace RE

Partial Public Class PROInfo

    ''' <summary>
    ''' Sets every text field to empty, including the client id and name. The row constructor below
    ''' does not read those two, so they stay empty on items built from a row.
    ''' </summary>
    Private Sub New()
        _dag = String.Empty : _propertyId = String.Empty : _caption = String.Empty
        _market = String.Empty : _propType = String.Empty : _propLocation = String.Empty
        _isPromote = String.Empty : _priceType = String.Empty : _age = String.Empty
        _status = String.Empty : _saleMethod = String.Empty : _branch = String.Empty
        _negotiator = String.Empty : _notes = String.Empty : _street = String.Empty
        _townCity = String.Empty : _countryState = String.Empty : _zipPostcode = String.Empty
        _longLat = String.Empty : _owner = String.Empty : _oLegalRep = String.Empty
        _purchaser = String.Empty : _pLegalRep = String.Empty : _descriptn = String.Empty
        _shortDesc = String.Empty : _built = String.Empty : _plotAreaUnit = String.Empty
        _plotAreaText = String.Empty : _floorAreaUnit = String.Empty : _floorAreaText = String.Empty
        _closedBy = String.Empty : _contrNo = String.Empty : _analP0 = String.Empty
        _analP1 = String.Empty : _analP2 = String.Empty : _analP3 = String.Empty
        _analP4 = String.Empty : _analP5 = String.Empty : _analP6 = String.Empty
        _analP7 = String.Empty : _analP8 = String.Empty : _analP9 = String.Empty
        _extDesc01 = String.Empty : _extDesc02 = String.Empty : _extDesc03 = String.Empty
        _extDesc04 = String.Empty : _extDesc05 = String.Empty : _extDesc06 = String.Empty
        _extDesc07 = String.Empty : _extDesc08 = String.Empty : _extDesc09 = String.Empty
        _extDesc10 = String.Empty : _updatedBy = String.Empty : _locked = String.Empty
        _clientId = String.Empty : _clientName = String.Empty
    End Sub

    ''' <summary>Same columns, trimming and unpacking as PRO.DataPortal_Fetch.</summary>
    Private Sub New(ByVal row As velvatix_REM_PROPERTY)
        ' Runs the parameterless constructor first, so every field the row does not supply starts
        ' as empty text.
        Me.New()
        ' Columns are trimmed directly, so each one must be non-null; only LONG_LAT goes through
        ' Nz with an empty default.
        _propertyId = row.PROPERTY_ID.Trim()
        _caption = row.CAPTION.Trim()
        _market = row.MARKET.Trim()
        _propType = row.PROP_TYPE.Trim()
        _propLocation = row.PROP_LOCATION.Trim()
        _isPromote = row.IS_PROMOTE.Trim()
        _priceType = row.PRICE_TYPE.Trim()
        ' Price, date and area columns are assigned through the Text members without trimming.
        _price.Text = row.PRICE
        _price1.Text = row.PRICE1
        _price2.Text = row.PRICE2
        _price3.Text = row.PRICE3
        _price4.Text = row.PRICE4
        _age = row.AGE.Trim()
        ' STATUS packs two values: characters 0 to 9 hold the status and characters 10 to 14 the
        ' value kept in _dag. Padding to 15 lets both Substring calls succeed on short text, and
        ' anything past 15 characters is ignored. For example, "SOLD" pads to 15 characters and
        ' gives status "SOLD" with an empty _dag. Ten status characters followed by "AB" give
        ' those ten, trimmed, and a _dag of "AB".
        Dim sStat = row.STATUS.PadRight(15)
        _status = sStat.Substring(0, 10).Trim()
        _dag = sStat.Substring(10, 5).Trim()
        _agRecvDate.Text = row.AG_RECV_DATE
        _agExprDate.Text = row.AG_EXPR_DATE
        _saleMethod = row.SALE_METHOD.Trim()
        _branch = row.BRANCH.Trim()
        _negotiator = row.NEGOTIATOR.Trim()
        _notes = row.NOTES.Trim()
        _street = row.STREET.Trim()
        _townCity = row.TOWN_CITY.Trim()
        _countryState = row.COUNTRY_STATE.Trim()
        _zipPostcode = row.ZIP_POSTCODE.Trim()
        _longLat = StrUtilities.Nz(row.LONG_LAT, String.Empty).Trim()
        _owner = row.OWNER.Trim()
        _oLegalRep = row.O_LEGAL_REP.Trim()
        _purchaser = row.PURCHASER.Trim()
        _pLegalRep = row.P_LEGAL_REP.Trim()
        _descriptn = row.DESCRIPTN.Trim()
        _shortDesc = row.SHORT_DESC.Trim()
        _built = row.BUILT.Trim()
        _plotArea.Text = row.PLOT_AREA
        _plotAreaUnit = row.PLOT_AREA_UNIT.Trim()
        _plotAreaText = row.PLOT_AREA_TEXT.Trim()
        _floorArea.Text = row.FLOOR_AREA
        _floorAreaUnit = row.FLOOR_AREA_UNIT.Trim()
        _floorAreaText = row.FLOOR_AREA_TEXT.Trim()
        ' Counts are copied as they are, with no trimming or null handling.
        _floors = row.FLOORS
        _bathrooms = row.BATHROOMS
        _bedrooms = row.BEDROOMS
        _livingArea = row.LIVING_AREA
        _garages = row.GARAGES
        _targetClosingDate.Text = row.TARGET_CLOSING_DATE
        _closedBy = row.CLOSED_BY.Trim()
        _contrNo = row.CONTR_NO.Trim()
        _contrDate.Text = row.CONTR_DATE
        _sellingPrice.Text = row.SELLING_PRICE
        _feesAmt.Text = row.FEES_AMT
        _vatRate.Text = row.VAT_RATE
        _discount.Text = row.DISCOUNT
        _analP0 = row.ANAL_P0.Trim()
        _analP1 = row.ANAL_P1.Trim()
        _analP2 = row.ANAL_P2.Trim()
        _analP3 = row.ANAL_P3.Trim()
        _analP4 = row.ANAL_P4.Trim()
        _analP5 = row.ANAL_P5.Trim()
        _analP6 = row.ANAL_P6.Trim()
        _analP7 = row.ANAL_P7.Trim()
        _analP8 = row.ANAL_P8.Trim()
        _analP9 = row.ANAL_P9.Trim()
        _extDesc01 = row.EXT_DESC01.Trim()
        _extDesc02 = row.EXT_DESC02.Trim()
        _extDesc03 = row.EXT_DESC03.Trim()
        _extDesc04 = row.EXT_DESC04.Trim()
        _extDesc05 = row.EXT_DESC05.Trim()
        _extDesc06 = row.EXT_DESC06.Trim()
        _extDesc07 = row.EXT_DESC07.Trim()
        _extDesc08 = row.EXT_DESC08.Trim()
        _extDesc09 = row.EXT_DESC09.Trim()
        _extDesc10 = row.EXT_DESC10.Trim()
        ' The update stamp goes through its Text member, like the other dates.
        _updated.Text = row.UPDATED
        _updatedBy = row.UPDATED_BY.Trim()
        _locked = row.LOCKED.Trim()
    End Sub

End Class

End Namespace
