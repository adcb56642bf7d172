Imports Csla.Data

Namespace EAM

Partial Public Class METERInfo

    ''' <summary>
    ''' This constructor is private, so instances come only from code inside this class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as Meter.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _lineNo = dr.GetInt32("LINE_NO")
        _equNo = dr.GetString("EQU_NO").TrimEnd
        ' Date and time are stored as integers, and CStr turns each into its decimal text before
        ' the wrapper's Text takes it. The meter and delta decimals below go through the same
        ' conversion.
        _readingDate.Text = CStr(dr.GetInt32("READING_DATE"))
        _readingTime.Text = CStr(dr.GetInt32("READING_TIME"))
        _meter.Text = CStr(dr.GetDecimal("METER"))
        _delta.Text = CStr(dr.GetDecimal("DELTA"))
        _meter2.Text = CStr(dr.GetDecimal("METER2"))
        _delta2.Text = CStr(dr.GetDecimal("DELTA2"))
        ' Text columns lose only trailing spaces.
        _recType = dr.GetString("REC_TYPE").TrimEnd
        _woNum = dr.GetString("WO_NUM").TrimEnd
        _taskNum = dr.GetString("TASK_NUM").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
        _readBy = dr.GetString("READ_BY").TrimEnd
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _updated.Text = CStr(dr.GetInt32("UPDATED"))
    End Sub

End Class

End Namespace

