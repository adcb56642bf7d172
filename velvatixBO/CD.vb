' Picks the database a user starts in, switches the session to a chosen entity database, and
' remembers the user's choice. GetMyDefaultDatabaseCode uses the only listed database, or else a
' per-user value that SaveDefaultEntity stored in INSTALRepository, or else the default entity of
' the user's role. ChangeDB checks the code and calls SetGlobalParameters, which puts that
' database's formats, culture, budget and period into the Csla client context. It then switches
' the ledger, can clear cached lists through InvalidateCache, and checks tables before logging the
' login. Both default-entity methods build the same "DefaultDB:" key from the current user code
' and set SettingsProvider._SoldeLioDefaultDTB.
Imports velvatix.BO.PS
Imports velvatix.UsrMan

Public Class CD

    ''' <summary>
    ''' Returns an empty string when no database is listed. It also returns empty when several
    ''' exist, nothing is saved for the user, and OGInfoList has no entry for the user's role.
    ''' </summary>
    Public Shared Function GetMyDefaultDatabaseCode() As String
        Dim Result As String = String.Empty
        Dim n As Integer = DBInfoList.GetDBInfoList.Count
        If n = 1 Then
            Result = DBInfoList.GetDBInfoList(0).DbId
        ElseIf n > 1 Then

            Dim rep As New INSTALRepository
            ' The key has the same form SaveDefaultEntity writes, so a choice saved by one user
            ' never affects another.
            Dim DataPortalKey As String = "DefaultDB:" & velvatix.Helper.Context.velvatixContext.CurrentUserCode
            If rep.DataExists(DataPortalKey) Then
                Result = rep.LoadFromRepository(DataPortalKey, False)
                ' Only a stored default is copied into _SoldeLioDefaultDTB; the role fallback
                ' below leaves that field untouched.
                SettingsProvider._SoldeLioDefaultDTB = Result
            Else

                ' With several databases and no saved choice, the default comes from the user's
                ' role, looked up through ODInfoList and then OGInfoList.
                Dim RoleId As String = ODInfoList.GetODInfo(velvatix.Helper.Context.velvatixContext.CurrentUserCode).RoleId
                Dim tmp As OGInfo = Nothing
                If OGInfoList.ContainsCode(RoleId, tmp) Then
                    Result = tmp.DefaultEntity
                End If
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' SetGlobalParameters runs before the ledger switch and the cache clearing, so both run with
    ''' the new code already in the client context. Returns what Install_Entity_DBOs_If_Needed
    ''' gives, or an empty string for "***".
    ''' </summary>
    Public Shared Function ChangeDB(ByVal DBCode As String, Optional ByVal DoInvalidateCache As Boolean = True) As String
        Dim Result As String = String.Empty
        ' Web clients skip the user-limit check; only other clients are stopped when the limit is
        ' reached.
        If Not Helper.Context.velvatixContext.IsWebClient Then
            If UTR.IsOverUserLimit Then Helper.ExceptionThower.BusinessRuleStop("Maximum user limit is reached")
        End If

        ' An unknown code stops with the "CDUIInvalidDTB" message key; Nothing is passed because
        ' only the existence of the code matters here.
        If Not DBInfoList.ContainsCode(DBCode, Nothing) Then Helper.ExceptionThower.OverUserLimitStop("CDUIInvalidDTB")

        SetGlobalParameters(DBCode)
        LA.BD.SwitchLedger("A")
        If DoInvalidateCache Then InvalidateCache()
        ' "***" skips object installation and the table checks, just as SetGlobalParameters only
        ' stores the code for it.
        If (Not DBCode = "***") Then
            Result = DBO.Install_Entity_DBOs_If_Needed(DBCode)
            'hr.TSH und hr.EEVerson müssen IDENTITY
            HR.TSH.CheckTableIsIdentity()
            HR.EEV.CheckTableIsIdentity()
            PFD.CheckTableIsIdentity()
            WF.WFT.CheckTableIsIdentity()
        End If

        ' The login is logged on every successful call, including "***".
        ALOG.Log("User", "ChangeDB", "User logins to entity", "Login")

        Return Result

    End Function

   

    ''' <summary>
    ''' Without an argument the current entity code is reused, so a plain call reapplies the active
    ''' database's settings.
    ''' </summary>
    Public Shared Sub SetGlobalParameters(Optional ByVal DBCode As String = "")
        If String.IsNullOrEmpty(DBCode) Then
            DBCode = Helper.Context.velvatixContext.CurrentBECode
        End If
        Csla.ApplicationContext.ClientContext("DTB") = DBCode

        Dim DTBInfo As DBInfo
        ' For "***" only "DTB" is written; every other context key and the thread culture keep
        ' their earlier values.
        If DBCode = "***" Then
        Else
            DTBInfo = DBInfoList.GetDBInfo(DBCode)
            ' The culture is replaced only when a separator differs. Example: with "," as decimal
            ' and "." as group, a database using "." and "," gets a clone with both swapped. If
            ' both separators already match, nothing changes, not even the currency symbol.
            If Not My.Application.Culture.NumberFormat.NumberDecimalSeparator = DTBInfo.DecimalSeparator OrElse _
                Not My.Application.Culture.NumberFormat.NumberGroupSeparator = DTBInfo.ThousandSeparator Then
                Dim c As System.Globalization.CultureInfo
                c = DirectCast(My.Application.Culture.Clone, System.Globalization.CultureInfo)
                c.NumberFormat.NumberDecimalSeparator = DTBInfo.DecimalSeparator    ' After clone, goal don't mean readonly anymore.
                c.NumberFormat.NumberGroupSeparator = DTBInfo.ThousandSeparator
                c.NumberFormat.CurrencySymbol = String.Empty
                'I switch at run-time broadly, so the GUI is run in the intended culture:
                Threading.Thread.CurrentThread.CurrentCulture = c
                Threading.Thread.CurrentThread.CurrentUICulture = c
            End If
            Csla.ApplicationContext.ClientContext("DTBInfo") = DTBInfo
            Csla.ApplicationContext.ClientContext("BUDGET") = DTBInfo.PrimaryBudget
            FlexelReporter._ServerReportTemplatesFolder = DTBInfo.ReportTemplateDrive
            Helper.SmartDate.SetDefaultFormatString(DTBInfo.DateFormat)
            Csla.ApplicationContext.ClientContext("DF") = DTBInfo.DateFormat
            Csla.ApplicationContext.ClientContext("BF") = DTBInfo.FinanceAmountFormatString(False)
            Csla.ApplicationContext.ClientContext("BNF") = DTBInfo.BusinessAmountFormatString
            Helper.SmartFloat.SetFormat(DTBInfo.FinanceAmountFormatString(False))

            Csla.ApplicationContext.ClientContext("DEC") = DTBInfo.DecimalPlaces
            Csla.ApplicationContext.ClientContext("BDEC") = DTBInfo.BDecimalPlaces
            Helper.SmartFloat.SetDec(DTBInfo.DecimalPlaces)
            ' This cache is cleared before CurrentPeriod and MaxNumOfPeriod are read, so they are
            ' not served from entries cached before the switch.
            LA.LDInfo.InvalidateCache()
            Dim CurrentPeriod As String = LA.LDInfo.CurrentPeriod(DBCode).DBValue
            Csla.ApplicationContext.ClientContext("CP") = CurrentPeriod
            Csla.ApplicationContext.ClientContext("MNP") = LA.LDInfo.MaxNumOfPeriod
        End If
    End Sub

    ''' <summary>
    ''' Clears each listed cache in turn. ChangeDB calls this only when DoInvalidateCache is True,
    ''' after SetGlobalParameters has stored the new code.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        PBFInfoList.InvalidateCache()
        PFAInfoList.InvalidateCache()
        WF.WHDInfoList.InvalidateCache()
        WF.WDTInfoList.InvalidateCache()
        WF.WDEInfoList.InvalidateCache()

        PO.PRTInfoList.InvalidateCache()
        PO.PRHInfoList.InvalidateCache()
        PO.PRDInfoList.InvalidateCache()
        PO.RQHInfoList.InvalidateCache()
        PO.RQDInfoList.InvalidateCache()

        SO.SDInfoList.InvalidateCache()
        SO.SOLabelInfo.InvalidateCache()

        CSM.WOTInfoList.InvalidateCache()
        CSM.WOTPInfoList.InvalidateCache()

        Mail.MCDInfoList.InvalidateCache()

        TM.TMDInfoList.InvalidateCache()
        TM.TMLInfoList.InvalidateCache()
        HR.TSAbbreviation.InvalidateCache()

        RDInfoList.InvalidateCache()

        HR.TPHInfoList.InvalidateCache()
        HR.TPDInfoList.InvalidateCache()

        'HR
        HR.EADInfoList.InvalidateCache()
        HR.EAHInfoList.InvalidateCache()


    ' USERS
        UsrMan.ODInfoList.InvalidateCache()
        UsrMan.OGInfoList.InvalidateCache()
        UsrMan.OPInfoList.InvalidateCache()
        UsrMan.Permission.InvalidateCache()
        UsrMan.DAInfoList.InvalidateCache()
        UsrMan.DAG.InvalidateCache()
        UsrMan.Permission.InvalidateCache()
        PS.AUDInfo.InvalidateCache()

        HR.EAWInfoList.InvalidateCache()
        HR.WLOInfoList.InvalidateCache()
        HR.EMPInfoList.InvalidateCache()

        WorkingDay.InvalidateCache()

        CMDInfoList.InvalidateCache()

        SQLBuilder.OverridenJoins.InvalidateCache()
        SQLBuilder.TableInfoList.InvalidateCache()
        SQLBuilder.DSDAGInfoList.InvalidateCache()

        SO.SOBDInfo.InvalidateCache()
        SO.SOLabelInfo.InvalidateCache()

        LA.LDInfo.InvalidateCache()
        HR.HRBDInfo.InvalidateCache()
        PCM.CMBDInfo.InvalidateCache()
        PI.BDInfo.InvalidateCache()

        LA.LEX.InvalidateCache()
        LA.JInfoTable.InvalidateCache()
        LA.SNInfoList.InvalidateCache()
        CATMAPInfoList.InvalidateCache()
        LA.NDInfoList.InvalidateCache()
        LA.CAInfoList.InvalidateCache()
        LA.NCInfoList.InvalidateCache()
        LOOKUPInfoList.InvalidateCache()
        CATEGORYInfoList.InvalidateCache()
        LA.JDInfoList.InvalidateCache()

        LA.SDDInfoList.InvalidateCache()

        LA.CNInfoList.InvalidateCache()
        LA.CVInfoList.InvalidateCache()
        LA.DCInfoList.InvalidateCache()
        PI.MDInfoList.InvalidateCache()

        PB.IRInfoList.InvalidateCache()

        PB.IDInfoList.InvalidateCache()
        FA.ARInfoList.InvalidateCache()
        FA.ABInfoList.InvalidateCache()
        PB.CDInfoList.InvalidateCache()

        Gadget.DDBInfoList.InvalidateCache()
        Gadget.GadgetInfoList.InvalidateCache()

        SQLBuilder.QDAInfoList.InvalidateCache()
        SQLBuilder.QDInfoList.InvalidateCache()
        SQLBuilder.OverridenJoins.InvalidateCache()
        SQLBuilder.UDRLInfoList.InvalidateCache()


        CMDInfoList.InvalidateCache()

        PS.FieldAuthorizatorInfo.InvalidateCache()
        PS.QDAuthorizatorInfo.InvalidateCache()
        PS.VOCAs.InvalidateCache()
        FTBInfoList.InvalidateCache()
        PS.AuditList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Saves the active entity code, not a parameter, under the user's key and overwrites any
    ''' earlier value. When more than one database exists, GetMyDefaultDatabaseCode returns this
    ''' value on later calls.
    ''' </summary>
    Public Shared Sub SaveDefaultEntity()
        Dim DTB As String = Helper.Context.velvatixContext.CurrentBECode
        SettingsProvider._SoldeLioDefaultDTB = DTB
        Dim rep As New INSTALRepository
        Dim DataPortalKey As String = "DefaultDB:" & velvatix.Helper.Context.velvatixContext.CurrentUserCode
        rep.SaveToRepository(DataPortalKey, DTB, False)
    End Sub

End Class
