Imports velvatix.BO
Imports velvatix.BO.LA
Imports velvatix.BO.FA
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Xunit

''' <summary>Ledger (LA), fixed assets (FA) and ledger switching, behind the login.</summary>
Public Class LedgerTests
    ''' <summary>A journal type of entity DEM with no extra rules.</summary>
    Private Shared Sub AddJournalType(ByVal code As String)
        ' The cached journal-type list is cleared right after the row is inserted, so that posting
        ' a journal of this new type finds it.
        TestDb.Run(String.Format("INSERT INTO SSRFMSC (SUN_DB, SUN_TB, KEY_FIELDS, LOOKUP, UPDATED, SUN_DATA) VALUES ('DEM', 'AJD', '{0}', '', '20250101', '')", code))
        JDInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Builds an unposted journal in period 2025001 from lines written as "account D|C amount",
    ''' split on single spaces. Each line also gets the journal's period, date 20250115, reference
    ''' REF1 and the description "Line " plus the account. A line with fewer than three parts throws
    ''' IndexOutOfRangeException, and a doubled space shifts the parts.
    ''' </summary>
    Private Shared Function NewJournal(ByVal jType As String, ByVal ParamArray lines() As String) As J
        Dim jr = J.NewJ(jType)
        jr.Period = "2025001"
        For Each l In lines
            Dim p = l.Split(" "c)
            Dim line = JLine.NewJLine(jr.JrnalType)
            jr.Lines.AddNewLine(line)
            line.AccntCode = p(0)
            line.Period = jr.Period
            line.TransDate = "20250115"
            line.Treference = "REF1"
            line.Descriptn = "Line " & p(0)
            line.D_C = p(1)
            line.Amount = p(2)
        Next
        Return jr
    End Function

    <Fact>
    Public Sub JournalPostedLandsInTheLedgerAndReadsBack()
        TestSession.LogIn()
        TestDb.Accounts("LJ1000=Cash", "LJ2000=Sales")
        AddJournalType("LJT")
        ' Post returns the journal number used to read the rows back. The ledger rows hold the
        ' debit as -125.5 and the credit as 125.5. The journal read back through GetJ shows
        ' SAmount with the opposite signs (debit 125.5, credit -125.5), and the assertions pin
        ' both conventions.
        Dim no = NewJournal("LJT", "LJ1000 D 125.50", "LJ2000 C 125.50").Post()
        Dim dt = SQLCommander.Extract("SELECT ACCNT_CODE, D_C, AMOUNT FROM SALFLDGDEM WHERE JRNAL_NO = " & no & " ORDER BY JRNAL_LINE", "", 0)
        ' Formatting uses the invariant culture and the pattern 0.##, so 125.50 prints as 125.5 on
        ' any locale; code and D/C are trimmed before comparing.
        Assert.Equal({"LJ1000 D -125.5", "LJ2000 C 125.5"}, dt.Rows.Cast(Of DataRow).Select(Function(r) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2:0.##}", CStr(r(0)).Trim, CStr(r(1)).Trim, r(2))))
        Dim back = J.GetJ(no, "A"c)
        Assert.Equal("LJT", back.JrnalType)
        Assert.Equal({"LJ1000 D 125.5", "LJ2000 C -125.5"}, back.Lines.Cast(Of JLine).Select(Function(l) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2:0.##}", l.AccntCode, l.D_C, l.SAmount)))
    End Sub

    <Fact>
    Public Sub PostingWritesTheCorrespondentAccountForAHolderSetInLowercase()
        TestSession.LogIn()
        TestDb.Accounts("LC1000=Cash", "LC2000=Sales")
        AddJournalType("LCT")
        ' The holder is set in lowercase. The test expects each posted line's AnalT1 to hold the
        ' other line's account, so LC1000's line gets LC2000 and LC2000's line gets LC1000.
        Dim holder = JCA.GetJCA
        holder.AccountHolder = "t1"
        holder.Save()
        Try
            Dim no = NewJournal("LCT", "LC1000 D 80", "LC2000 C 80").Post()
            Assert.Equal({"LC2000", "LC1000"}, J.GetJ(no, "A"c).Lines.Cast(Of JLine).Select(Function(l) l.AnalT1))
        Finally
            ' The holder is cleared again in Finally, whether or not the posting succeeded, so
            ' later postings are not affected by it.
            holder.AccountHolder = ""
            holder.Save()
        End Try
    End Sub

    <Fact>
    Public Sub PostingRefusesAnUnbalancedJournalOrAnUnknownAccount()
        TestSession.LogIn()
        TestDb.Accounts("LR1000=Cash", "LR2000=Sales")
        AddJournalType("LRT")
        ' Debit 100 against credit 90 does not balance, so the post is refused.
        Assert.Throws(Of Csla.Validation.ValidationException)(Function() NewJournal("LRT", "LR1000 D 100", "LR2000 C 90").Post())
        ' LR9999 is not among the accounts created above.
        Assert.Throws(Of Csla.Validation.ValidationException)(Function() NewJournal("LRT", "LR1000 D 100", "LR9999 C 100").Post())
        ' Neither refused posting may leave any ledger row for the LR accounts.
        Assert.Equal(0, SQLCommander.Extract("SELECT ACCNT_CODE FROM SALFLDGDEM WHERE ACCNT_CODE LIKE 'LR%'", "", 0).Rows.Count)
    End Sub

    <Fact>
    Public Sub AssetIsSavedAndFetched()
        TestSession.LogIn()
        TestDb.Accounts("LF1000=Vans", "LF2000=Depreciation")
        Dim a = AR.NewAR("LFAR01")
        a.Name = "Delivery van"
        a.BsAc = "LF1000"
        a.PlAc = "LF2000"
        a.StartPerd = "2025001"
        a.BasePerc = "20"
        a.Save()
        Dim back = AR.GetAR("LFAR01")
        ' StartPerd is compared with SmartPeriod's text for 2025001 rather than the raw string,
        ' since that is the form the test expects it to read back in.
        Assert.Equal({"LFAR01", "Delivery van", "LF1000", "LF2000", New SmartPeriod("2025001").Text}, {back.AssetCode, back.Name, back.BsAc, back.PlAc, back.StartPerd})
        ' The saved asset must also appear in the info list, not only in a direct fetch.
        Assert.Contains(ARInfoList.GetARInfoList.Cast(Of ARInfo), Function(i) i.Code = "LFAR01")
    End Sub

    <Fact>
    Public Sub SwitchLedgerGoesToABudgetLedgerOfTheEntity()
        TestSession.LogIn()
        Dim b = BD.NewBD("K")
        b.Descriptn = "Budget K"
        b.Save()
        Assert.Contains(BDInfoList.GetBDInfoListOfEntity("DEM").Cast(Of BDInfo), Function(i) i.Code = "K")
        ' The code is given as " k ", with spaces and in lowercase, yet the current ledger must
        ' become K.
        BD.SwitchLedger(" k ")
        Assert.Equal("K", velvatixContext.CurrentLDG)
        ' J is not created here, so switching to it must throw and leave the current ledger at K.
        Assert.ThrowsAny(Of Exception)(Sub() BD.SwitchLedger("J"))
        Assert.Equal("K", velvatixContext.CurrentLDG)
        Assert.Throws(Of Csla.Validation.ValidationException)(Sub() BD.DeleteBD("H"))
    End Sub

    <Fact>
    Public Sub LedgerReferenceDataIsCreatedOnItsScreensSavedAndReadBack()
        TestSession.LogIn()
        TestDb.Accounts("LRD100=Bank")
        Dim jd = RoundTrip(Of JD)("LRJ", "JournalName=Reference journal")
        Dim ca = RoundTrip(Of CA)("LRD200", "AccntName=Petty cash")
        Dim cn = RoundTrip(Of CN)("LRC", "ConvName=Test currency")
        ' Both rate keys begin with LRC, the currency saved on the line before; one is followed by
        ' a period and the other by a date.
        Dim cv = RoundTrip(Of CV)("LRC:2025001::", "Operator=*", "Rate=1.5")
        Dim dc = RoundTrip(Of DC)("LRC:20250115::", "Operator=/", "Rate=2")
        Dim cl = RoundTrip(Of CL)("LRCL1", "Address1=Client one", "AccntCode=LRD100", "PaymentTerms=30")
        Assert.Equal({"Reference journal", "Petty cash", "Test currency", "*", "/", "Client one", "LRD100", "30"},
                     {jd.JournalName, ca.AccntName, cn.ConvName, cv.Operator, dc.Operator, cl.Address1, cl.AccntCode, cl.PaymentTerms})
        ' The rates are compared as Decimal, so the settings "1.5" and "2" must come back as 1.5D
        ' and 2D.
        Assert.Equal({1.5D, 2D}, {cv.Rate, dc.Rate})
        Assert.True(velvatix.BO.LA.CL.Exists("LRCL1"))
        ' The delete is checked through Exists both before and after, and it also removes the
        ' test's client.
        velvatix.BO.LA.CL.DeleteCL("LRCL1")
        Assert.False(velvatix.BO.LA.CL.Exists("LRCL1"))
    End Sub

    <Fact>
    Public Sub AssetReferenceDataIsCreatedOnItsScreensSavedAndReadBack()
        TestSession.LogIn()
        Dim art = RoundTrip(Of ART)("LFT01", "Name=Vans template", "BaseMeth=S", "BasePerc=20")
        Dim aa = RoundTrip(Of AA)("LFAA1:01", "Descriptn=Half to branch", "Factor=0.5")
        Dim ad = RoundTrip(Of AD)("LFAD1:1", "Descriptn1=Blue van", "SerialNo=SN-77", "PurchasePrice=1234.5")
        Assert.Equal({"Vans template", "S", "Half to branch", "Blue van", "SN-77"}, {art.Name, art.BaseMeth, aa.Descriptn, ad.Descriptn1, ad.SerialNo})
        ' CDec brings each property to Decimal before comparing, and 0.5 and 1234.5 must come back
        ' exactly.
        Assert.Equal({20D, 0.5D, 1234.5D}, {CDec(art.BasePerc), CDec(aa.Factor), CDec(ad.PurchasePrice)})
    End Sub
End Class
