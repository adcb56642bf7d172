Imports Csla.Data
Imports velvatix.Helper

Namespace PB
    Partial Public Class PBKInfo
        ''' <summary>
        ''' Blank page info: only the text fields are set to empty here; the date, threshold and
        ''' value fields are left to their own declarations.
        ''' </summary>
        Private Sub New()
            _pbCode = String.Empty
            _pageNo = String.Empty
            _descriptn = String.Empty
            _selection1 = String.Empty
            _code1 = String.Empty
            _selection2 = String.Empty
            _code2 = String.Empty
            _selection3 = String.Empty
            _code3 = String.Empty
            _lookup = String.Empty
            _rangeOf = String.Empty
            _suspend = String.Empty
            _approvedBy = String.Empty
            _updatedBy = String.Empty
        End Sub

        ''' <summary>
        ''' Private explicit IInfo implementation that forwards to the public LookUp, so code
        ''' holding the object as IInfo sees the same value.
        ''' </summary>
        Private ReadOnly Property IInfo_LookUp() As String Implements IInfo.LookUp
            Get
                Return LookUp
            End Get
        End Property

        ''' <summary>One velvatix_SO_PRICE_BOOK row, read as PBK reads it.</summary>
        Private Sub New(ByVal dr As SafeDataReader)
            ' Strings are only TrimEnd-ed: trailing padding goes but leading spaces are kept.
            _pbCode = dr.GetString("PB_CODE").TrimEnd
            _pageNo = dr.GetString("PAGE_NO").TrimEnd
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            ' Dates are stored as Int32 columns and handed as they are to the date fields' Text,
            ' which does the conversion.
            _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
            _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
            _selection1 = dr.GetString("SELECTION_1").TrimEnd
            _code1 = dr.GetString("CODE_1").TrimEnd
            _selection2 = dr.GetString("SELECTION_2").TrimEnd
            _code2 = dr.GetString("CODE_2").TrimEnd
            _selection3 = dr.GetString("SELECTION_3").TrimEnd
            _code3 = dr.GetString("CODE_3").TrimEnd
            _lookup = dr.GetString("LOOKUP").TrimEnd
            ' Numeric columns are read as Decimal and assigned through each field's Text, the same
            ' way as the dates.
            _thresh0.Text = dr.GetDecimal("THRESH_0")
            _thresh1.Text = dr.GetDecimal("THRESH_1")
            _thresh2.Text = dr.GetDecimal("THRESH_2")
            _thresh3.Text = dr.GetDecimal("THRESH_3")
            _thresh4.Text = dr.GetDecimal("THRESH_4")
            _thresh5.Text = dr.GetDecimal("THRESH_5")
            _thresh6.Text = dr.GetDecimal("THRESH_6")
            _thresh7.Text = dr.GetDecimal("THRESH_7")
            _thresh8.Text = dr.GetDecimal("THRESH_8")
            _thresh9.Text = dr.GetDecimal("THRESH_9")

            _value0.Text = dr.GetDecimal("VALUE_0")
            _value1.Text = dr.GetDecimal("VALUE_1")
            _value2.Text = dr.GetDecimal("VALUE_2")
            _value3.Text = dr.GetDecimal("VALUE_3")
            _value4.Text = dr.GetDecimal("VALUE_4")
            _value5.Text = dr.GetDecimal("VALUE_5")
            _value6.Text = dr.GetDecimal("VALUE_6")
            _value7.Text = dr.GetDecimal("VALUE_7")
            _value8.Text = dr.GetDecimal("VALUE_8")
            _value9.Text = dr.GetDecimal("VALUE_9")
            _extValue0.Text = dr.GetDecimal("EXT_VALUE_0")
            _extValue1.Text = dr.GetDecimal("EXT_VALUE_1")
            _extValue2.Text = dr.GetDecimal("EXT_VALUE_2")
            _extValue3.Text = dr.GetDecimal("EXT_VALUE_3")
            _extValue4.Text = dr.GetDecimal("EXT_VALUE_4")
            _extValue5.Text = dr.GetDecimal("EXT_VALUE_5")
            _extValue6.Text = dr.GetDecimal("EXT_VALUE_6")
            _extValue7.Text = dr.GetDecimal("EXT_VALUE_7")
            _extValue8.Text = dr.GetDecimal("EXT_VALUE_8")
            _extValue9.Text = dr.GetDecimal("EXT_VALUE_9")
            _rangeOf = dr.GetString("RANGE_OF").TrimEnd
            _suspend = dr.GetString("SUSPEND").TrimEnd
            _approvedBy = dr.GetString("APPROVED_BY").TrimEnd
            ' The approval and update stamps are Int32 columns like the other dates.
            _approvedDate.Text = dr.GetInt32("APPROVED_DATE")
            _updated.Text = dr.GetInt32("UPDATED")
            _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        End Sub
    End Class

Partial Public Class UCInfo
    ''' <summary>
    ''' Blank conversion: only the three text fields are emptied; _factor is not touched here.
    ''' </summary>
    Private Sub New()
        _convertFrom = String.Empty
        _convertTo = String.Empty
        _convertOperator = String.Empty
    End Sub

    ''' <summary>One unit conversion (SSRFMSC row), read as UC reads it.</summary>
    Private Sub New(ByVal row As SSRFMSC)
        ' KEY_FIELDS packs both units. GetSubData cuts out each piece by field name, using the
        ' layout ClassSchema holds for UC.
        _convertFrom = ClassSchema(Of UC).GetSubData("_convertFrom", row.KEY_FIELDS).TrimEnd
        _convertTo = ClassSchema(Of UC).GetSubData("_convertTo", row.KEY_FIELDS).TrimEnd
        ' The operator and factor come from SUN_DATA instead. The factor text is handed to
        ' _factor.Text to convert.
        _convertOperator = ClassSchema(Of UC).GetSubData("_convertOperator", row.SUN_DATA).TrimEnd
        _factor.Text = ClassSchema(Of UC).GetSubData("_factor", row.SUN_DATA).TrimEnd
    End Sub
End Class

Partial Public Class PBDInfo
    ''' <summary>
    ''' Private explicit IInfo implementation forwarding to the public Description.
    ''' </summary>
    Private ReadOnly Property IInfo_Description() As String Implements IInfo.Description
        Get
            Return Description
        End Get
    End Property
End Class
End Namespace
