Imports Csla.Data

Partial Public Class PFDInfo

    ''' <summary>One row of velvatix_FORM_DATA&lt;entity&gt; (the form data query names FORM_DATA_ID "ID"), trailing blanks removed.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Every column name is scanned. A reader that has a column named "ID" is read through that
        ' column, and any other reader must carry FORM_DATA_ID or the read by name fails.
        _formDataId = dr.GetInt32(If(Enumerable.Range(0, dr.FieldCount).Any(Function(i) dr.GetName(i) = "ID"), "ID", "FORM_DATA_ID"))
        ' Only trailing blanks are removed, so "  AB   " becomes "  AB" and leading blanks stay.
        _pbfCode = dr.GetString("PBF_CODE").TrimEnd
        _reference = dr.GetString("REFERENCE").TrimEnd
        _version = dr.GetString("VERSION").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _status = dr.GetString("STATUS").TrimEnd
        ' The integer reaches Text through Visual Basic's implicit Integer-to-String conversion,
        ' so a stored 930 becomes the text "930".
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedTime.Text = dr.GetInt32("UPDATED_TIME")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _workStation = dr.GetString("WORK_STATION").TrimEnd
        _locked = dr.GetString("LOCKED").TrimEnd
        _flag1 = dr.GetString("FLAG1").TrimEnd
        _flag2 = dr.GetString("FLAG2").TrimEnd
        _flag3 = dr.GetString("FLAG3").TrimEnd
        _flag4 = dr.GetString("FLAG4").TrimEnd
        _flag5 = dr.GetString("FLAG5").TrimEnd
        _documentDate.Text = dr.GetInt32("DOCUMENT_DATE")
        _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
        _clientCode = dr.GetString("CLIENT_CODE").TrimEnd
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _assetCode = dr.GetString("ASSET_CODE").TrimEnd
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _contractCode = dr.GetString("CONTRACT_CODE").TrimEnd
        _partNo = dr.GetString("PART_NO").TrimEnd
        _barCode = dr.GetString("BAR_CODE").TrimEnd
        _serialNo = dr.GetString("SERIAL_NO").TrimEnd
        ' Each decimal reaches Text as its string form, converted by Visual Basic's culture-aware
        ' implicit conversion.
        _docValue1.Text = dr.GetDecimal("DOC_VALUE1")
        _docValue2.Text = dr.GetDecimal("DOC_VALUE2")
        _docValue3.Text = dr.GetDecimal("DOC_VALUE3")
        _docValue4.Text = dr.GetDecimal("DOC_VALUE4")
        _docValue5.Text = dr.GetDecimal("DOC_VALUE5")
        _dataFormat = dr.GetString("DATA_FORMAT").TrimEnd
        _ref1 = dr.GetString("REF1").TrimEnd
        _ref2 = dr.GetString("REF2").TrimEnd
        _ref3 = dr.GetString("REF3").TrimEnd
        _ref4 = dr.GetString("REF4").TrimEnd
        _ref5 = dr.GetString("REF5").TrimEnd
    End Sub

    ''' <summary>
    ''' Leaves every field at its declared initial value.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
