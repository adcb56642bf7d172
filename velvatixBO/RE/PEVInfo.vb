Imports Csla.Data

Namespace RE

Partial Public Class PEVInfo

    ''' <summary>
    ''' Used by EmptyPEVInfo, which sets only _lineNo and leaves every other field at its default.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as PEV.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' LINE_NO is the item's identity: GetIdValue returns it, and Code turns it into the key
        ' for the line-number dictionary.
        _lineNo = dr.GetInt32("LINE_NO")
        ' Csla's SafeDataReader returns an empty string for a NULL column, so TrimEnd is safe
        ' here; trailing padding is dropped, so "ABC   " becomes "ABC".
        _eventType = dr.GetString("EVENT_TYPE").TrimEnd
        ' The integer is converted implicitly to text before the SmartDate receives it, and
        ' EventDate returns that Text again.
        _eventDate.Text = dr.GetInt32("EVENT_DATE")
        _clientId = dr.GetString("CLIENT_ID").TrimEnd
        _propertyId = dr.GetString("PROPERTY_ID").TrimEnd
        _contractId = dr.GetString("CONTRACT_ID").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _assetCode = dr.GetString("ASSET_CODE").TrimEnd
        _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
        ' Each decimal is stored through the SmartFloat's Text, and the EvValue properties read it
        ' back through Float.
        _evValue0.Text = dr.GetDecimal("EV_VALUE0")
        _evValue1.Text = dr.GetDecimal("EV_VALUE1")
        _evValue3.Text = dr.GetDecimal("EV_VALUE3")
        ' Every column is read by name, so reading EV_VALUE3 before EV_VALUE2 has no effect on the
        ' result.
        _evValue2.Text = dr.GetDecimal("EV_VALUE2")
        _evValue4.Text = dr.GetDecimal("EV_VALUE4")
        _evValue5.Text = dr.GetDecimal("EV_VALUE5")
        _evValue6.Text = dr.GetDecimal("EV_VALUE6")
        _evValue7.Text = dr.GetDecimal("EV_VALUE7")
        _evValue8.Text = dr.GetDecimal("EV_VALUE8")
        _evValue9.Text = dr.GetDecimal("EV_VALUE9")
        _evDate1.Text = dr.GetInt32("EV_DATE1")
        _evDate2.Text = dr.GetInt32("EV_DATE2")
        _evDate3.Text = dr.GetInt32("EV_DATE3")
        _evDate4.Text = dr.GetInt32("EV_DATE4")
        _evDate5.Text = dr.GetInt32("EV_DATE5")
        _ncRe0 = dr.GetString("NC_RE0").TrimEnd
        _ncRe1 = dr.GetString("NC_RE1").TrimEnd
        _ncRe2 = dr.GetString("NC_RE2").TrimEnd
        _ncRe3 = dr.GetString("NC_RE3").TrimEnd
        _ncRe4 = dr.GetString("NC_RE4").TrimEnd
        _ncRe5 = dr.GetString("NC_RE5").TrimEnd
        _ncRe6 = dr.GetString("NC_RE6").TrimEnd
        _ncRe7 = dr.GetString("NC_RE7").TrimEnd
        _ncRe8 = dr.GetString("NC_RE8").TrimEnd
        _ncRe9 = dr.GetString("NC_RE9").TrimEnd
        _evDesc1 = dr.GetString("EV_DESC1").TrimEnd
        _evDesc2 = dr.GetString("EV_DESC2").TrimEnd
        _evDesc3 = dr.GetString("EV_DESC3").TrimEnd
        _evDesc4 = dr.GetString("EV_DESC4").TrimEnd
        _evDesc5 = dr.GetString("EV_DESC5").TrimEnd
        ' LockEvent and UnLockEvent later change these two fields in memory along with the stored
        ' row.
        _locked = dr.GetString("LOCKED").TrimEnd
        _lockedBy = dr.GetString("LOCKED_BY").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
    End Sub

End Class

End Namespace

