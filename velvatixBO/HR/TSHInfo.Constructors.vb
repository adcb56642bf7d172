Imports Csla.Data
Imports velvatix.Helper

Namespace HR

    Partial Public Class TSHInfo

        Private Sub New()
            ' _period must exist before the reader constructor sets _period.Text. That constructor
            ' calls this one first, so without this line it would fail on a Nothing field.
            _period = New SmartPeriod
        End Sub

        ''' <summary>
        ''' Same columns and trimming as TSH.FetchObject; UPDATED_BY packs the user code (three
        ''' characters) and the lock flag. The group key is built once the levels are read.
        ''' </summary>
        Private Sub New(ByVal dr As SafeDataReader)
            ' Runs the parameterless constructor first, so _period is created before PERIOD is
            ' assigned below.
            Me.New()
            _site = dr.GetString("SITE").TrimEnd
            _lineNo = dr.GetInt32("LINE_NO")
            _emplCode = dr.GetString("EMPL_CODE").TrimEnd
            _timesheetNo = dr.GetString("TIMESHEET_NO").TrimEnd
            _descriptn = dr.GetString("DESCRIPTN").TrimEnd
            ' The date is stored as an integer and given to the wrapper through Text. PERIOD,
            ' UPDATED and APPR_DATE are read the same way.
            _timesheetDate.Text = dr.GetInt32("TIMESHEET_DATE")
            _period.Text = dr.GetInt32("PERIOD")
            _qty.Text = dr.GetDecimal("QTY")
            _unit = dr.GetString("UNIT").TrimEnd
            _value1.Float = dr.GetDecimal("VALUE_1")
            _value2.Float = dr.GetDecimal("VALUE_2")
            _value3.Float = dr.GetDecimal("VALUE_3")
            _value4.Float = dr.GetDecimal("VALUE_4")
            _value5.Float = dr.GetDecimal("VALUE_5")
            _ts0 = dr.GetString("TS0").TrimEnd
            _ts1 = dr.GetString("TS1").TrimEnd
            _ts2 = dr.GetString("TS2").TrimEnd
            _ts3 = dr.GetString("TS3").TrimEnd
            _ts4 = dr.GetString("TS4").TrimEnd
            _ts5 = dr.GetString("TS5").TrimEnd
            _ts6 = dr.GetString("TS6").TrimEnd
            _ts7 = dr.GetString("TS7").TrimEnd
            _ts8 = dr.GetString("TS8").TrimEnd
            _ts9 = dr.GetString("TS9").TrimEnd
            _updated.Text = dr.GetInt32("UPDATED")
            Dim updatedByRaw As String = dr.GetString("UPDATED_BY")
            _updatedBy = updatedByRaw.FitRight(3, " "c).Trim
            ' The lookbehind skips the first three characters and takes the rest. For a raw value
            ' of three characters or fewer there is no match, and _isLocked becomes empty.
            _isLocked = System.Text.RegularExpressions.Regex.Match(updatedByRaw, "(?<=^.{3}).+").Value.Trim
            _tsStatus = dr.GetString("TS_STATUS").TrimEnd
            _apprDate.Text = dr.GetInt32("APPR_DATE")
            _apprBy = dr.GetString("APPR_BY").TrimEnd
            _apprNotes = dr.GetString("APPR_NOTES").TrimEnd
            _tsGroup = GetTsGroup()
        End Sub

    End Class

End Namespace
