Imports System.Drawing
Imports velvatix.BO
Imports Xunit

''' <summary>Barcodes, price books, sales orders and allocations, driven as their screens, commands and report functions drive them.</summary>
Public Class CommerceTests
    Private Shared _n As Integer

    ''' <summary>What a scanner reads from the PNG bytes.</summary>
    Private Shared Function Decode(png As Object) As String
        ' The bytes must be a Byte array, because DirectCast throws on anything else; the stream
        ' and the bitmap are disposed when the Using block ends.
        Using ms As New IO.MemoryStream(DirectCast(png, Byte())), bmp As New Bitmap(ms)
            ' ZXing's reader returns Nothing when it finds no barcode, and the null-conditional
            ' passes that on as a Nothing result instead of throwing.
            Return New ZXing.BarcodeReader().Decode(bmp)?.Text
        End Using
    End Function

    ''' <summary>A barcode profile saved through its screen's object (BAR).</summary>
    Private Shared Function NewProfile(id As String, format As String, Optional formula As String = "", Optional dataKey As String = "") As BarCode.BARInfo
        ' Every field is set before Save, and the result is read back from the info list by id, so
        ' callers check what was stored.
        Dim bar = BarCode.BAR.NewBAR(id)
        bar.Name = "Label " & id
        bar.BcFormat = format
        bar.Formula = formula
        bar.BarCodeData = dataKey
        bar.Save()
        Return BarCode.BARInfoList.GetBARInfo(id)
    End Function

    <Fact>
    Public Sub GetBarCodeDrawsTheValueWithTheProfile()
        TestSession.LogIn()
        Dim qr = Key("QR"), lin = Key("LN")
        NewProfile(qr, "1")
        NewProfile(lin, "14")
        Assert.Equal("QRCode", BarCode.BAR.GetBAR(qr).BcType)
        Dim fn As New GetBarCode_Imp
        ' Decoding the picture checks that it encodes exactly the text given, including the space.
        Assert.Equal("ITEM-0042 Blue", Decode(fn.Evaluate({"ITEM-0042 Blue", qr})))
        Assert.Equal("ITEM-0042", Decode(fn.Evaluate({"ITEM-0042", lin})))
        ' An empty value or an unknown profile gives no picture.
        Assert.Null(fn.Evaluate({"", qr}))
        ' A profile id that was never saved also gives Nothing instead of an exception.
        Assert.Null(fn.Evaluate({"X", Key("NONE")}))
        ' A report table column named after the profile gets its picture column.
        Dim dt As New DataTable
        dt.Columns.Add(qr)
        dt.Rows.Add("LOT-7")
        ' AddBarcode matches the column name to the saved profile and adds a column named after it
        ' plus "_IMG", holding the PNG bytes for each row.
        BarCode.BarCodeDecorator.AddBarcode(dt)
        Assert.Equal("LOT-7", Decode(dt.Rows(0)(qr & "_IMG")))
    End Sub

    <Fact>
    Public Sub GeneratedBarcodesAreNumberedFromTheFormulaAndSaved()
        TestSession.LogIn()
        Dim id = Key("SQ"), item = Key("IT")
        ' "LB{0:0000}" pads the sequence to four digits, and the data key "ITEM" names the
        ' dictionary entry whose value becomes each code's master item.
        Dim profile = NewProfile(id, "14", "LB{0:0000}", "ITEM")
        Dim dic As New Dictionary(Of String, String) From {{"ITEM", item}}
        Dim list As New BarCode.BRCList
        ' Three codes starting at 5 are LB0005, LB0006 and LB0007, and PostRevision returns how
        ' many it saved.
        list.AddRange(profile.GenerateListOfBarCodes(dic, 3, 5))
        Assert.Equal(3, list.PostRevision())
        Dim brc = BarCode.BRC.GetBRC(id, "LB0006")
        Assert.Equal(item, brc.MasterItem)
        Assert.Equal("6", brc.SeqNumber)
        ' Once 5, 6 and 7 are issued, the last sequence for the item is 7.
        Assert.Equal(7, profile.GetLastSeq(item))
        ' Codes already issued are skipped, their numbers are not reused.
        Dim again = profile.GenerateListOfBarCodes(dic, 3, 6)
        ' Three codes from 6 would cover 6, 7 and 8; 6 and 7 were saved above, so only LB0008
        ' comes back, and this list is never posted.
        Assert.Equal({"LB0008"}, again.Select(Function(b) b.BarCode).ToArray)
        ' A four-letter year token writes the four-digit year.
        Dim dated = NewProfile(Key("YR"), "14", "{YYYY}-{0:00}")
        ' With no start number the sequence begins at 1, so "{0:00}" writes "01" after the year
        ' and the dash.
        Assert.Equal(Now.Year & "-01", dated.GenerateListOfBarCodes(dic, 1).Single.BarCode)
    End Sub

    ''' <summary>A price book definition whose first selection is the customer, exact or as a pattern.</summary>
    Private Shared Sub NewBook(code As String, Optional regex As Boolean = False)
        Dim pbd = PB.PBD.NewPBD(code)
        pbd.Descriptn = "Prices " & code
        ' Selection1 names the customer field that each page's Code1 is compared with.
        pbd.Selection1 = "CustCode"
        ' With IsRegex1 True, each page's Code1 is read as a regular expression, which the pattern
        ' test below relies on.
        pbd.IsRegex1 = regex
        pbd.Save()
    End Sub

    ''' <summary>A page of the book: effective (and expiry) date, customer code, and tiers "threshold=rate;...".</summary>
    Private Shared Sub NewPage(code As String, page As String, effective As String, cust As String, tiers As String, Optional expiry As String = "")
        Dim pbk = PB.PBK.NewPBK(code, page)
        pbk.Descriptn = "Page " & page
        pbk.EffectiveDate = effective
        pbk.ExpiryDate = expiry
        pbk.Code1 = cust
        ' i counts the tiers, so the n-th "threshold=rate" pair is written to Thresh n and Value
        ' n.
        Dim i = 0
        For Each t In tiers.Split(";"c)
            Dim p = t.Split("="c)
            ' CallByName sets the numbered property by name at run time; if there are more tiers
            ' than the class has numbered properties, late binding throws a missing member error.
            CallByName(pbk, "Thresh" & i, CallType.Set, p(0))
            CallByName(pbk, "Value" & i, CallType.Set, p(1))
            ' ExtValue is stored as ten times the rate, so "0=5;100=4" gives ExtValue0 = 50 and
            ' ExtValue1 = 40.
            CallByName(pbk, "ExtValue" & i, CallType.Set, CStr(CDec(p(1)) * 10))
            i += 1
        Next
        pbk.Save()
    End Sub

    <Fact>
    Public Sub PriceBookFunctionGivesTheRateOfTheNewestMatchingPage()
        TestSession.LogIn()
        Dim book = Key("PB")
        NewBook(book)
        NewPage(book, "01", "2025-01-01", "C1", "0=5;100=4")
        NewPage(book, "02", "2025-03-01", "C1", "0=6;100=5.5")
        Dim fn As New PriceBook_Imp
        ' On 2025-03-15 both pages have started and page 02 is newer; 150 is past its 100
        ' threshold, so the rate is 5.5.
        Assert.Equal(5.5D, CDec(fn.Evaluate({book, "20250315", "C1", "", "", 150.0})))
        ' The extra "Y" argument returns the tier's ExtValue: a quantity of 20 falls in page 02's
        ' first tier, whose rate of 6 is stored as 60.
        Assert.Equal(60D, CDec(fn.Evaluate({book, "20250315", "C1", "", "", 20.0, "Y"})))
        ' On 2025-02-10 page 02 has not started, so page 01 applies; a quantity of 100 sits on its
        ' threshold and takes the 4 tier.
        Assert.Equal(4D, CDec(fn.Evaluate({book, "20250210", "C1", "", "", 100.0})))
        Assert.Equal(CDec(PB.PBK.GetPBK(book, "02").Value1), 5.5D)
    End Sub

    <Fact>
    Public Sub PriceBookRulesDateWindowPatternTiersAndProgression()
        TestSession.LogIn()
        Dim book = Key("PR")
        NewBook(book, True)
        NewPage(book, "A", "2025-01-01", "^C", "0=10;50=8;100=6")
        NewPage(book, "B", "2025-02-01", "^C1$", "0=9", "2025-03-01")
        NewPage(book, "C", "2025-01-15", "^C", "0=7")
        ' Page C is suspended directly in the table, so the next line drops the cached page list
        ' before any price is read.
        TestDb.Run(String.Format("UPDATE velvatix_SO_PRICE_BOOK SET SUSPEND = 'Y' WHERE PB_CODE = '{0}' AND PAGE_NO = 'C'", book))
        PB.PBKInfoList.InvalidateCache()
        Dim price = Function(d As String, cust As String, qty As Decimal) PB.PBKInfo.GetBestPrice(book, New Helper.SmartDate(d), cust, "", "", qty)
        ' The newest page whose pattern matches, inside its window (the expiry day is outside); a suspended page never.
        Assert.Equal(9D, price("2025-02-15", "C1", 10))
        ' C2 fails B's "^C1$" and C is suspended, so A's first tier applies, giving 10.
        Assert.Equal(10D, price("2025-02-15", "C2", 10))
        ' On 2025-03-01, B's expiry day, A answers with 10.
        Assert.Equal(10D, price("2025-03-01", "C1", 10))
        ' No page matches D1, and before 2025-01-01 no page has started; both cases give 0.
        Assert.Equal(0D, price("2025-02-15", "D1", 10))
        Assert.Equal(0D, price("2024-12-31", "C1", 10))
        ' A quantity on a threshold takes the tier above it.
        Assert.Equal(10D, price("2025-03-01", "C1", 49.5D))
        Assert.Equal(8D, price("2025-03-01", "C1", 50))
        Assert.Equal(6D, price("2025-03-01", "C1", 100))
        ' ProgressiveProduct charges each tier at its own rate: 50 x 10 + 50 x 8 + 20 x 6, and 12.5 x 10.
        Dim fn As New ProgressiveProduct_Imp
        Assert.Equal(1020D, CDec(fn.Evaluate({book, "20250301", "C1", "", "", 120.0})))
        Assert.Equal(125D, CDec(fn.Evaluate({book, "20250301", "C1", "", "", 12.5})))
    End Sub

    ''' <summary>A five-character code, unique in the run (sequence codes are that wide).</summary>
    Private Shared Function Code5(prefix As String) As String
        _n += 1
        ' For example, a tick count of 70000 gives 10000; adding 1 × 37 makes 10037, and mod 10000
        ' leaves 37, so Code5("Q") is "Q0037".
        Return prefix & ((Environment.TickCount \ 7 + _n * 37) Mod 10000).ToString("0000")
    End Function

    ''' <summary>Header and lines as a workflow form hands them to the SOI command.</summary>
    Private Shared Function Orders(trans As String, cust As String, orderDate As String, ParamArray lines()() As String) As MasterDetailSet
        Dim h As New DataTable("H"), d As New DataTable("D")
        For Each c In {"OrderNo", "TransCode", "CustCode", "OrderDate"} : h.Columns.Add(c) : Next
        For Each c In {"OrderNo", "ItemCode", "Quantity", "UnitPrice"} : d.Columns.Add(c) : Next
        ' OrderNo is "?" in the header and in every line; the saved order takes its real number
        ' from its document type's sequence, as the test below checks.
        h.Rows.Add("?", trans, cust, orderDate)
        For Each l In lines
            ' Each line array holds ItemCode, Quantity and UnitPrice in that order; the leading
            ' "?" lines them up with the four detail columns.
            d.Rows.Add({"?"}.Concat(l).ToArray)
        Next
        Return New MasterDetailSet With {._master = h, ._detail = d}
    End Function

    <Fact>
    Public Sub SalesOrderImportNumbersTheOrderFromItsDocumentTypeAndSavesItsLines()
        TestSession.LogIn()
        Dim seq = Code5("Q"), trans = Code5("T")
        ' Mode "A", next number 1 and the format seq & "-{0:0000}" make the first order number
        ' seq-0001.
        Dim sn = LA.SN.NewSN(seq, Helper.Context.velvatixContext.CurrentLDG)
        sn.Description = "Sales orders"
        sn.Mode = "A"
        sn.NextNumber = "1"
        sn.Format = seq & "-{0:0000}"
        sn.Save()
        Dim sd = SO.SD.NewSD(trans)
        sd.Descriptn = "Sales order " & trans
        ' The document type points at the sequence, and that is where an order of this type gets
        ' its number.
        sd.SeqCode = seq
        sd.Save()
        NonUIActionRunner.RunURLCommand("soi", "show=N", "", Orders(trans, "CUST1", "2025-02-03", {"BOLT", "12", "1.5"}, {"NUT", "40", "0.25"}))
        Dim order = SO.SOH.GetSOH(seq & "-0001")
        ' OrderDate is compared as yyyy-MM-dd text after going through SmartDate, so the stored
        ' form of the date does not matter.
        Assert.Equal({trans, "CUST1", "2025-02-03"}, {order.TransCode, order.CustCode, New Helper.SmartDate(order.OrderDate).Date.ToString("yyyy-MM-dd")})
        ' Lines are numbered 1 and 2 in the order given; "0.##" drops trailing zeros, so 12 prints
        ' as "12" and 1.5 as "1.5".
        Assert.Equal({"1|BOLT|12|1.5", "2|NUT|40|0.25"}, order.Lines.Select(Function(l) String.Join("|", l.LineNo, l.ItemCode, l.Quantity.ToString("0.##"), l.UnitPrice.ToString("0.##"))).ToArray)
        ' The next order of the type takes the next number.
        NonUIActionRunner.RunURLCommand("soi", "show=N", "", Orders(trans, "CUST2", "2025-02-04", {"BOLT", "1", "1.5"}))
        Assert.Equal("CUST2", SO.SOH.GetSOH(seq & "-0002").CustCode)
    End Sub

    <Fact>
    Public Sub SalesLabelsRenameTheValueFields()
        TestSession.LogIn()
        ' KeyDuplicated decides whether the label record already exists, so a rerun fetches it
        ' instead of creating a second one.
        Dim lbl = If(SO.SOLabel.KeyDuplicated, SO.SOLabel.GetSOLabel, SO.SOLabel.NewSOLabels)
        Dim freight = Key("Freight ")
        lbl.Value1 = freight
        lbl.Value12 = "Insurance"
        lbl.Save()
        Assert.Equal(freight, SO.SOLabelInfo.GetLabel("Value1"))
        Assert.Equal("Insurance", SO.SOLabelInfo.GetLabel("Value12"))
        Assert.Equal(freight, SO.SOLabel.GetSOLabel.Value1)
    End Sub

    ''' <summary>A source, ratio and target saved through their screens' objects; returns their codes.</summary>
    Private Shared Function AllocationParts() As String()
        Dim src = CO.ALS.NewALS(Key("S"))
        src.Descriptn = "Overheads"
        src.Save()
        Dim rto = CO.ALR.NewALR(Key("R"))
        rto.Descriptn = "Head count"
        rto.RatioOption = "R"
        rto.Save()
        Dim tgt = CO.ALT.NewALT(Key("T"))
        tgt.Descriptn = "To departments"
        tgt.AccntCode = "6100"
        tgt.Save()
        ' Callers read index 0 as the source, 1 as the ratio and 2 as the target.
        Return {src.AlsCode, rto.AlrCode, tgt.AltCode}
    End Function

    <Fact>
    Public Sub AllocationDefinitionsFeedTheRunScreenByCodeAndSequence()
        TestSession.LogIn()
        Dim parts = AllocationParts(), code = Key("AL")
        ' Step 02 is saved before step 01, so the sequence list below must be ordered by step, not
        ' by save order.
        For Each s In {"02", "01"}
            Dim ald = CO.ALD.NewALD(code, s)
            ald.Descriptn = "Step " & s
            ald.Source = parts(0) : ald.Ratio = parts(1) : ald.Target = parts(2)
            ald.PostingOption = If(s = "01", "P", "")
            ald.Save()
        Next
        Dim back = CO.ALD.GetALD(code, "02")
        Assert.Equal({"Step 02", parts(0), parts(1), parts(2)}, {back.Descriptn, back.Source, back.Ratio, back.Target})
        Assert.Equal({code & ":01", code & ":02"}, CO.ALDInfoList.GetALDSequenceByCode(code).Select(Function(x) x.ToString).ToArray)
        ' The run screen (RAL) opened on the code lists the steps that post on their own.
        Dim run = DirectCast(velvatix.UI.UIPartFactory.GetPart("RAL_Batch", New velvatixCmdArgs("RAL_Batch", code)).Data, CO.RAL_Batch)
        ' Only step 01, the one with option "P", is listed, formatted as code:step-description.
        Assert.Equal({code & ":01-Step 01"}, run.GetTheDirectPostingProfiles.ToArray)
        ' A step naming an unknown source, or none of the three, is refused.
        Dim bad = CO.ALD.NewALD(code, "03")
        bad.Descriptn = "Broken"
        bad.Source = Key("NOSRC")
        ' A source that was never saved makes the step invalid, and so does an empty one; Save
        ' then throws instead of writing it.
        Assert.False(bad.IsValid)
        bad.Source = ""
        Assert.False(bad.IsValid)
        Assert.Throws(Of Csla.Validation.ValidationException)(Function() bad.Save())
    End Sub

    <Fact>
    Public Sub ItemReferenceDataIsCreatedOnItsScreensSavedAndReadBack()
        TestSession.LogIn()
        ' Account PBS100 is created first, so the item's sales account refers to an existing code.
        TestDb.Accounts("PBS100=Sales")
        ' BOX and EA are set up under UNIT_CODE before the template, the item and the BOX-to-EA
        ' conversion use them.
        Dim cat = CATEGORY.NewCATEGORY("UNIT_CODE")
        cat.Descriptn = "Units"
        cat.Header = "Unit"
        cat.Len = "5"
        cat.Save()
        For Each u In {"BOX", "EA"}
            Dim lu = LOOKUP.NewLOOKUP("UNIT_CODE", u)
            lu.Descriptn = u
            lu.Save()
        Next
        Dim irt = RoundTrip(Of PB.IRT)("PBT01", "ItemTemplateName=Spare parts", "ItemCodeFormat=SP{0:0000}", "UnitStock=EA")
        Dim ir = RoundTrip(Of PB.IR)("PBIT01", "Descriptn=Brake pad", "LongDescriptn=Front brake pad, ceramic", "UnitStock=EA", "SalesAcc=PBS100")
        Dim uc = RoundTrip(Of PB.UC)("BOX:EA", "ConvertOperator=*", "Factor=12")
        Assert.Equal({"Spare parts", "SP{0:0000}", "EA", "Brake pad", "Front brake pad, ceramic", "EA", "PBS100", "*"}, {irt.ItemTemplateName, irt.ItemCodeFormat, irt.UnitStock, ir.Descriptn, ir.LongDescriptn, ir.UnitStock, ir.SalesAcc, uc.ConvertOperator})
        Assert.Equal(12D, CDec(uc.Factor))
        ' An item numbered at insert from its template's stored format keeps its long description.
        Dim tpl As PB.IRTInfo = Nothing
        RoundTrip(Of PB.IRT)("PBT02", "ItemTemplateName=Numbered", "ItemCodeFormat=PN{0}", "UnitStock=EA")
        ' ContainsCode fills tpl through its ByRef argument; its return value is not used.
        PB.IRTInfoList.ContainsCode("PBT02", tpl)
        Dim numbered = PB.IR.NewIR(tpl)
        numbered.Descriptn = "Numbered part"
        numbered.LongDescriptn = "Made from the template"
        ' The item code comes from the template's "PN{0}" at save time; Save returns the saved
        ' item, and its code is used to fetch it again.
        Assert.Equal("Made from the template", PB.IR.GetIR(numbered.Save().ItemCode).LongDescriptn)
    End Sub
End Class
