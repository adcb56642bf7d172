Imports Csla.Data
Imports velvatix.Helper

Namespace HR

Partial Public Class EEVInfo

    ''' <summary>
    ''' Builds an instance without reading any data, so every field keeps its declared initial
    ''' value.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as EEV.DataPortal_Fetch.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Each column named below has to be present in the reader's current row, which the list
        ' loaders ensure by selecting every column of velvatix_HR_EVENT.
        _lineNo = dr.GetInt32("LINE_NO")
        ' TrimEnd strips trailing padding from the stored text, so "HIRE  " becomes "HIRE" and
        ' later equality checks compare unpadded values.
        _eventType = dr.GetString("EVENT_TYPE").TrimEnd
        ' Dates are read as integers and handed to the date field's Text property, which converts
        ' them.
        _eventDate.Text = dr.GetInt32("EVENT_DATE")
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _docNo = dr.GetString("DOC_NO").TrimEnd
        _issuedDate.Text = dr.GetInt32("ISSUED_DATE")
        _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
        _wrkLocation = dr.GetString("WRK_LOCATION").TrimEnd
        _assetCode = dr.GetString("ASSET_CODE").TrimEnd
        _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
        ' The ten amounts are numbered 0 to 9, while the dates and descriptions further down are
        ' numbered 1 to 5. Here the amounts go through Text, whereas the EEV constructor sets them
        ' through Float.
        _evValue0.Text = dr.GetDecimal("EV_VALUE0") : _evValue1.Text = dr.GetDecimal("EV_VALUE1")
        _evValue2.Text = dr.GetDecimal("EV_VALUE2") : _evValue3.Text = dr.GetDecimal("EV_VALUE3")
        _evValue4.Text = dr.GetDecimal("EV_VALUE4") : _evValue5.Text = dr.GetDecimal("EV_VALUE5")
        _evValue6.Text = dr.GetDecimal("EV_VALUE6") : _evValue7.Text = dr.GetDecimal("EV_VALUE7")
        _evValue8.Text = dr.GetDecimal("EV_VALUE8") : _evValue9.Text = dr.GetDecimal("EV_VALUE9")
        _evDate1.Text = dr.GetInt32("EV_DATE1") : _evDate2.Text = dr.GetInt32("EV_DATE2")
        _evDate3.Text = dr.GetInt32("EV_DATE3") : _evDate4.Text = dr.GetInt32("EV_DATE4")
        _evDate5.Text = dr.GetInt32("EV_DATE5")
        _ncEv0 = dr.GetString("NC_EV0").TrimEnd : _ncEv1 = dr.GetString("NC_EV1").TrimEnd
        _ncEv2 = dr.GetString("NC_EV2").TrimEnd : _ncEv3 = dr.GetString("NC_EV3").TrimEnd
        _ncEv4 = dr.GetString("NC_EV4").TrimEnd : _ncEv5 = dr.GetString("NC_EV5").TrimEnd
        _ncEv6 = dr.GetString("NC_EV6").TrimEnd : _ncEv7 = dr.GetString("NC_EV7").TrimEnd
        _ncEv8 = dr.GetString("NC_EV8").TrimEnd : _ncEv9 = dr.GetString("NC_EV9").TrimEnd
        _evDesc1 = dr.GetString("EV_DESC1").TrimEnd : _evDesc2 = dr.GetString("EV_DESC2").TrimEnd
        _evDesc3 = dr.GetString("EV_DESC3").TrimEnd : _evDesc4 = dr.GetString("EV_DESC4").TrimEnd
        _evDesc5 = dr.GetString("EV_DESC5").TrimEnd
        ' The lock flag and the user who holds the lock are carried into the summary as stored,
        ' after trimming.
        _locked = dr.GetString("LOCKED").TrimEnd
        _lockedBy = dr.GetString("LOCKED_BY").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        ' Fetch_EXT runs last, so it sees every standard field already set, and it reads from the
        ' same row of dr.
        Fetch_EXT(dr)
    End Sub

    ''' <summary>The summary of a loaded event.</summary>
    Private Sub New(ByVal r As EEV)
        ' Copies the values from an event that is already loaded instead of going to the database.
        ' Strings are taken exactly as EEV exposes them, with no trimming here.
        _lineNo = r.LineNo
        _eventType = r.EventType
        ' The EEV date values pass through the same Text conversion that the reader constructor
        ' uses.
        _eventDate.Text = r.EventDate
        _emplCode = r.EmplCode
        _docNo = r.DocNo
        _issuedDate.Text = r.IssuedDate
        _effectiveDate.Text = r.EffectiveDate
        _wrkLocation = r.WrkLocation
        _assetCode = r.AssetCode
        _accntCode = r.AccntCode
        _descriptn = r.Descriptn
        _notes = r.Notes
        ' The amounts are assigned through Float here, not through Text as in the reader
        ' constructor.
        _evValue0.Float = r.EvValue0 : _evValue1.Float = r.EvValue1 : _evValue2.Float = r.EvValue2
        _evValue3.Float = r.EvValue3 : _evValue4.Float = r.EvValue4 : _evValue5.Float = r.EvValue5
        _evValue6.Float = r.EvValue6 : _evValue7.Float = r.EvValue7 : _evValue8.Float = r.EvValue8
        _evValue9.Float = r.EvValue9
        _evDate1.Text = r.EvDate1 : _evDate2.Text = r.EvDate2 : _evDate3.Text = r.EvDate3
        _evDate4.Text = r.EvDate4 : _evDate5.Text = r.EvDate5
        _ncEv0 = r.NcEv0 : _ncEv1 = r.NcEv1 : _ncEv2 = r.NcEv2 : _ncEv3 = r.NcEv3 : _ncEv4 = r.NcEv4
        _ncEv5 = r.NcEv5 : _ncEv6 = r.NcEv6 : _ncEv7 = r.NcEv7 : _ncEv8 = r.NcEv8 : _ncEv9 = r.NcEv9
        _evDesc1 = r.EvDesc1 : _evDesc2 = r.EvDesc2 : _evDesc3 = r.EvDesc3 : _evDesc4 = r.EvDesc4 : _evDesc5 = r.EvDesc5
        _locked = r.Locked
        _lockedBy = r.LockedBy
        _updated.Text = r.Updated
        _updatedBy = r.UpdatedBy
        ' This Fetch_EXT overload takes the source event and runs only after every standard field
        ' has been copied.
        Fetch_EXT(r)
    End Sub

End Class

End Namespace
