Imports Csla.Data
Namespace HR

Partial Public Class EADInfo

  ''' <summary>
  ''' Empty constructor; the reader constructor sets every field itself without chaining to it.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>Same columns and trimming as EAD.FetchObject.</summary>
  Private Sub New(ByVal dr As SafeDataReader)
    ' Line and appraisal numbers are read as integers, and the text columns up to UPDATED_BY lose
    ' trailing spaces only.
    _lineNo = dr.GetInt32("LINE_NO")
    _appraisalNo = dr.GetInt32("APPRAISAL_NO")
    _code = dr.GetString("CODE").TrimEnd
    _descriptn = dr.GetString("DESCRIPTN").TrimEnd
    _descriptn1 = dr.GetString("DESCRIPTN1").TrimEnd
    _notes = dr.GetString("NOTES").TrimEnd
    ' Both ratings are decimals stored through the Text property of their smart fields.
    _rating.Text = dr.GetDecimal("RATING")
    _supervisorRating.Text = dr.GetDecimal("SUPERVISOR_RATING")
    _actionBy = dr.GetString("ACTION_BY").TrimEnd
    _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
    _updated.Text = dr.GetInt32("UPDATED")
    ' The five appraisal result, comment and date groups differ: their strings are trimmed at both
    ' ends, so ' OK ' becomes 'OK'.
    _aprResult1 = dr.GetString("APR_RESULT1").Trim
    _aprComment1 = dr.GetString("APR_COMMENT1").Trim
    _aprDate1.Text = dr.GetInt32("APR_DATE1")
    _aprResult2 = dr.GetString("APR_RESULT2").Trim
    _aprComment2 = dr.GetString("APR_COMMENT2").Trim
    _aprDate2.Text = dr.GetInt32("APR_DATE2")
    _aprResult3 = dr.GetString("APR_RESULT3").Trim
    _aprComment3 = dr.GetString("APR_COMMENT3").Trim
    _aprDate3.Text = dr.GetInt32("APR_DATE3")
    _aprResult4 = dr.GetString("APR_RESULT4").Trim
    _aprComment4 = dr.GetString("APR_COMMENT4").Trim
    _aprDate4.Text = dr.GetInt32("APR_DATE4")
    _aprResult5 = dr.GetString("APR_RESULT5").Trim
    _aprComment5 = dr.GetString("APR_COMMENT5").Trim
    _aprDate5.Text = dr.GetInt32("APR_DATE5")
  End Sub

End Class

End Namespace
