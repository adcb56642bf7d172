Imports Csla.Data

Namespace PI

Partial Public Class PCHInfo

    Private Sub New()
        _periodExtracted = New Helper.SmartPeriod
        _pcCode = String.Empty : _pcSeq = String.Empty : _operatorId = String.Empty : _notes = String.Empty : _pcCriteria = String.Empty
    End Sub

    ''' <summary>A count header row (SMPCHDR), same columns and trimming as PCH's fetch.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Me.New creates _periodExtracted before its Text is set below.
        Me.New()
        _pcNo = dr.GetInt32("PC_NO")
        ' TrimEnd drops the trailing padding of fixed-width columns, so "ABC   " becomes "ABC".
        _periodExtracted.Text = dr.GetString("PERIOD_EXTRACTED").TrimEnd
        _pcCode = dr.GetString("PC_CODE").TrimEnd
        _pcSeq = dr.GetString("PC_SEQ").TrimEnd
        _operatorId = dr.GetString("OPERATOR_ID").TrimEnd
        ' The dates are stored in the database as integers and are passed to Text as they are.
        _pcDate.Text = dr.GetInt32("PC_DATE")
        _endDate.Text = dr.GetInt32("END_DATE")
        _pcCriteria = dr.GetString("PC_CRITERIA").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
    End Sub

End Class

End Namespace
