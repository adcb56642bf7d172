Imports Csla.Data
Imports velvatix.Helper

Namespace HR

Partial Public Class EPRInfo

    ''' <summary>
    ''' _period is a reference object. It must exist before the reader constructor assigns its Text,
    ''' which is why that constructor chains here first.
    ''' </summary>
    Private Sub New()
        _period = New SmartPeriod
    End Sub

    ''' <summary>Same columns and trimming as EPR.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Me.New runs first so _period is not Nothing when its Text is set below.
        Me.New()
        With dr
            _jrnalNo = .GetInt32("JRNAL_NO")
            _jrnalLine = .GetInt32("JRNAL_LINE")
            ' Period and date columns are stored as integers. They are assigned through the Text
            ' property rather than as typed values.
            _period.Text = .GetInt32("PERIOD")
            _transDate.Text = .GetInt32("TRANS_DATE")
            ' SafeDataReader returns an empty string for a NULL column, so TrimEnd never meets
            ' Nothing. TrimEnd removes trailing spaces only; leading spaces stay.
            _treference = .GetString("TREFERENCE").TrimEnd
            _descriptn = .GetString("DESCRIPTN").TrimEnd
            _emplCode = .GetString("EMPL_CODE").TrimEnd
            _entryBy = .GetString("ENTRY_BY").TrimEnd
            _entryDate.Text = .GetInt32("ENTRY_DATE")
            _postedBy = .GetString("POSTED_BY").TrimEnd
            _postedDate.Text = .GetInt32("POSTED_DATE")
            _convCode = .GetString("CONV_CODE").TrimEnd
            ' Columns ANAL_T0 to ANAL_T9 map by index onto _analY0 to _analY9.
            _analY0 = .GetString("ANAL_T0").TrimEnd
            _analY1 = .GetString("ANAL_T1").TrimEnd
            _analY2 = .GetString("ANAL_T2").TrimEnd
            _analY3 = .GetString("ANAL_T3").TrimEnd
            _analY4 = .GetString("ANAL_T4").TrimEnd
            _analY5 = .GetString("ANAL_T5").TrimEnd
            _analY6 = .GetString("ANAL_T6").TrimEnd
            _analY7 = .GetString("ANAL_T7").TrimEnd
            _analY8 = .GetString("ANAL_T8").TrimEnd
            _analY9 = .GetString("ANAL_T9").TrimEnd
            ' The five extension dates follow the same integer-to-Text path as the period and
            ' transaction dates.
            _extDate1.Text = .GetInt32("EXT_DATE1")
            _extDate2.Text = .GetInt32("EXT_DATE2")
            _extDate3.Text = .GetInt32("EXT_DATE3")
            _extDate4.Text = .GetInt32("EXT_DATE4")
            _extDate5.Text = .GetInt32("EXT_DATE5")
            ' SafeDataReader returns 0 for a NULL decimal, so a NULL amount and a zero amount
            ' cannot be told apart here.
            _baseSalary = .GetDecimal("BASE_SALARY")
            ' VALUE01 to VALUE30 map one-to-one onto _value01 to _value30, read as stored with no
            ' rounding.
            _value01 = .GetDecimal("VALUE01") : _value02 = .GetDecimal("VALUE02") : _value03 = .GetDecimal("VALUE03")
            _value04 = .GetDecimal("VALUE04") : _value05 = .GetDecimal("VALUE05") : _value06 = .GetDecimal("VALUE06")
            _value07 = .GetDecimal("VALUE07") : _value08 = .GetDecimal("VALUE08") : _value09 = .GetDecimal("VALUE09")
            _value10 = .GetDecimal("VALUE10") : _value11 = .GetDecimal("VALUE11") : _value12 = .GetDecimal("VALUE12")
            _value13 = .GetDecimal("VALUE13") : _value14 = .GetDecimal("VALUE14") : _value15 = .GetDecimal("VALUE15")
            _value16 = .GetDecimal("VALUE16") : _value17 = .GetDecimal("VALUE17") : _value18 = .GetDecimal("VALUE18")
            _value19 = .GetDecimal("VALUE19") : _value20 = .GetDecimal("VALUE20") : _value21 = .GetDecimal("VALUE21")
            _value22 = .GetDecimal("VALUE22") : _value23 = .GetDecimal("VALUE23") : _value24 = .GetDecimal("VALUE24")
            _value25 = .GetDecimal("VALUE25") : _value26 = .GetDecimal("VALUE26") : _value27 = .GetDecimal("VALUE27")
            _value28 = .GetDecimal("VALUE28") : _value29 = .GetDecimal("VALUE29") : _value30 = .GetDecimal("VALUE30")
            ' The extended descriptions are trimmed like the other text columns.
            _extDesc1 = .GetString("EXT_DESC1").TrimEnd
            _extDesc2 = .GetString("EXT_DESC2").TrimEnd
            _extDesc3 = .GetString("EXT_DESC3").TrimEnd
            _extDesc4 = .GetString("EXT_DESC4").TrimEnd
            _extDesc5 = .GetString("EXT_DESC5").TrimEnd
        End With
    End Sub

End Class

End Namespace
