Imports Csla.Data

Namespace EAM

Partial Public Class JOPInfo

    ''' <summary>
    ''' Builds a read-only job plan summary, either empty or from the current row of a
    ''' SafeDataReader; the row constructor reads each column by name into a field, trimming
    ''' trailing spaces from text and assigning numbers to the Text of the wrapper fields.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as JOP.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' TrimEnd only drops trailing blanks, so a stored "P100   " becomes "P100" while any
        ' leading spaces stay.
        _jpNum = dr.GetString("JP_NUM").TrimEnd()
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd()
        _jpDuration.Text = dr.GetDecimal("JP_DURATION")
        _laborCode = dr.GetString("LABOR_CODE").TrimEnd()
        _interruptable = dr.GetString("INTERRUPTABLE").TrimEnd()
        _downTime = dr.GetString("DOWN_TIME").TrimEnd()
        _supervisor = dr.GetString("SUPERVISOR").TrimEnd()
        _calendar = dr.GetString("CALENDAR").TrimEnd()
        _priority.Text = dr.GetInt32("PRIORITY")
        _crewId = dr.GetString("CREW_ID").TrimEnd()
        _jpExtDesc1 = dr.GetString("JP_EXT_DESC1").TrimEnd()
        _jpExtDesc2 = dr.GetString("JP_EXT_DESC2").TrimEnd()
        _jpExtDesc3 = dr.GetString("JP_EXT_DESC3").TrimEnd()
        _jpValue1 = dr.GetDecimal("JP_VALUE1")
        _jpValue2 = dr.GetDecimal("JP_VALUE2")
        _jpValue3 = dr.GetDecimal("JP_VALUE3")
        _jpExtDate1.Text = dr.GetInt32("JP_EXT_DATE1")
        _jpExtDate2.Text = dr.GetInt32("JP_EXT_DATE2")
        _jpExtDate3.Text = dr.GetInt32("JP_EXT_DATE3")
    End Sub

End Class

End Namespace

