Imports Csla.Data

Namespace EAM

Partial Public Class JPLInfo

    ''' <summary>
    ''' Builds a read-only labour line summary, either empty or from the current reader row; text
    ''' columns lose trailing spaces, and numeric columns are turned into text with CStr before
    ''' going into the wrapper fields.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as JPL.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _jpNum = dr.GetString("JP_NUM").TrimEnd
        _jpTask = dr.GetString("JP_TASK").TrimEnd
        _laborCode = dr.GetString("LABOR_CODE").TrimEnd
        _craftQty.Text = CStr(dr.GetInt32("CRAFT_QTY"))
        ' CStr follows the current culture, so 1.5 hours may read "1,5" under a culture that uses
        ' a decimal comma.
        _laborHrs.Text = CStr(dr.GetDecimal("LABOR_HRS"))
        _vendor = dr.GetString("VENDOR").TrimEnd
        _jlDesc1 = dr.GetString("JL_DESC1").TrimEnd
        _jlDesc2 = dr.GetString("JL_DESC2").TrimEnd
        _jlDesc3 = dr.GetString("JL_DESC3").TrimEnd
        _jlValue1.Text = CStr(dr.GetDecimal("JL_VALUE1"))
        _jlValue2.Text = CStr(dr.GetDecimal("JL_VALUE2"))
        _jlValue3.Text = CStr(dr.GetDecimal("JL_VALUE3"))
    End Sub

End Class

End Namespace

