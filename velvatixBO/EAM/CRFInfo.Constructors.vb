Imports Csla.Data

Namespace EAM

Partial Public Class CRFInfo

    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as CRF.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' SafeDataReader turns null columns into empty strings and zeros, so no string field is
        ' left as Nothing. PAY_RATE, OT_SCALE and UPDATED are passed through the Text of their
        ' wrapper fields.
        _laborCode = dr.GetString("LABOR_CODE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _outSide = dr.GetString("OUT_SIDE").TrimEnd
        _calCode = dr.GetString("CAL_CODE").TrimEnd
        _quantity = dr.GetInt32("QUANTITY")
        _payRate.Text = dr.GetDecimal("PAY_RATE")
        _otScale.Text = dr.GetDecimal("OT_SCALE")
        _suspend = dr.GetString("SUSPEND").TrimEnd
        _skills = dr.GetString("SKILLS").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _recType = dr.GetString("REC_TYPE").TrimEnd
    End Sub

End Class

End Namespace
