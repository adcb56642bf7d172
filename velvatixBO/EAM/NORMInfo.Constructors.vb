Imports Csla.Data

Namespace EAM

Partial Public Class NORMInfo

    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as NORM.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _lineNo = dr.GetInt32("LINE_NO")
        ' The integers and decimals are assigned straight to the wrappers' Text without CStr,
        ' relying on the language's implicit conversion.
        _period.Text = dr.GetInt32("PERIOD")
        ' Text columns lose only trailing spaces, so leading spaces remain part of the stored
        ' value.
        _equNo = dr.GetString("EQU_NO").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd
        _norm1.Text = dr.GetDecimal("NORM1")
        _norm2.Text = dr.GetDecimal("NORM2")
        _norm3.Text = dr.GetDecimal("NORM3")
        _maxValue.Text = dr.GetDecimal("MAX_VALUE")
        _minValue.Text = dr.GetDecimal("MIN_VALUE")
        _suspend = dr.GetString("SUSPEND").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
    End Sub

End Class

End Namespace

