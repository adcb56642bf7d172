Imports System.Windows.Forms
Imports velvatix.BO
Imports velvatix.Helper.Context
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in's link and sheet jobs (Change DB, lanletec:// comments, lookups and hyperlinks, SMS
''' from the selection, tags) run in the host, logged in; each dialog answered as a user would.
''' </summary>
Public Class AddinLinkTests

    <Fact>
    Public Sub ChangeDBOpensThePickedEntity()
        ' DEM's rows are copied into a new entity LK2 in three tables. 'LK2' + SUBSTRING(SUN_DATA,
        ' 4, 4000) replaces the first three characters of SUN_DATA and keeps the rest.
        TestDb.Run("INSERT INTO SSINSTAL (INS_TB, INS_KEY, SUN_DATA) SELECT 'DBA', 'LK2', 'LK2' + SUBSTRING(SUN_DATA, 4, 4000) FROM SSINSTAL WHERE INS_TB = 'DBA' AND INS_KEY = 'DEM';" &
                   "INSERT INTO SSRFMSC (SUN_DB, SUN_TB, KEY_FIELDS, LOOKUP, UPDATED, SUN_DATA) SELECT 'LK2', SUN_TB, 'LK2', LOOKUP, UPDATED, SUN_DATA FROM SSRFMSC WHERE SUN_DB = 'DEM' AND SUN_TB = 'LDG';" &
                   "INSERT INTO SALFMSC (D_BASE, A_B, HIGH_JRNAL, HIGH_CLRDN, VERSION, LANG_CODE, FIRST_ROUGH_JNL) SELECT 'LK2', A_B, HIGH_JRNAL, HIGH_CLRDN, VERSION, LANG_CODE, FIRST_ROUGH_JNL FROM SALFMSC WHERE D_BASE = 'DEM'")
        Try
            Dim host = AddinTests.StartLoggedIn()
            PS.DBInfoList.InvalidateCache()
            Assert.Empty(Answering(Sub(f) Pick(f, "LK2"), Sub() Assert.True(host.Click("Change DB"))))
            Assert.Equal("LK2", velvatixContext.CurrentBECode)
            ' The entity's ledger table is named SALFLDG followed by its code, here SALFLDGLK2.
            Assert.True(DBO.TableExists("SALFLDGLK2"))
            Assert.Equal("Current Business Unit - Ledger is : LK2-A", host.Application.StatusBar)
        Finally
            ' The LK2 rows are deleted and the caches invalidated in Finally, so later tests start
            ' without LK2 even after a failure.
            TestDb.Run("DELETE FROM SSINSTAL WHERE INS_TB = 'DBA' AND INS_KEY = 'LK2'; DELETE FROM SSRFMSC WHERE SUN_DB = 'LK2'; DELETE FROM SALFMSC WHERE D_BASE = 'LK2'")
            CD.InvalidateCache()
            PS.DBInfoList.InvalidateCache()
        End Try
    End Sub

    <Fact>
    Public Sub AddCommentsPutsALanletecCommentAndLinkOnTheSelection()
        Dim host = AddinTests.StartLoggedIn()
        ' Both selected cells receive the same comment, value and hyperlink.
        host.SelectRange("B2:C2")
        Assert.Empty(Answering(Sub(f)
                                   ' The lookup name becomes the link's host and the single
                                   ' parameter pair its query string, giving DB?refresh=Y.
                                   Ctl(Of Control)(f, "txtLookup").Text = "DB"
                                   Ctl(Of Control)(f, "txtP1").Text = "refresh"
                                   Ctl(Of Control)(f, "txtP1Value").Text = "Y"
                                   Ctl(Of Control)(f, "txtLinkText").Text = "Entity"
                                   Ctl(Of Button)(f, "btnCreate").PerformClick()
                               End Sub, Sub() Assert.True(host.Click("Add Comments"))))
        For Each a In {"B2", "C2"}
            Assert.Equal("lanletec://DB?refresh=Y", host.Application.Range(a).Comment.Text())
            Assert.Equal("Entity", host.Application.Range(a).Value)
            Assert.Equal(1, host.Application.Range(a).Hyperlinks.Count)
        Next
    End Sub

    <Fact>
    Public Sub DoubleClickOnALookupCellWritesThePickedCode()
        Dim host = AddinTests.StartLoggedIn()
        ' The comment makes D4 a lookup of DB, so double-clicking it opens a picker.
        host.Application.Range("D4").AddComment("lanletec://DB")
        Assert.Empty(Answering(Sub(f) Pick(f, "DEM"), Sub() Assert.True(host.DoubleClick("D4"))))
        Assert.Equal("DEM", host.Application.Range("D4").Value)
        ' The picker opens on the code the cell holds, so OK keeps it; a code not in the list opens on the first row.
        TestDb.Accounts("TD15A=First", "TD15B=Second", "TD15C=Third")
        Dim b2 = host.Application.Range("B2"), first As String = Nothing
        ' B2 holds a CA code that is in the list, TD15B.
        b2.AddComment("lanletec://CA") : b2.Value = "TD15B"
        ' OK without a pick keeps TD15B, because the picker opens on the code the cell holds.
        Assert.Empty(Answering(Sub(f) Ctl(Of Button)(f, "btnOK").PerformClick(), Sub() Assert.True(host.DoubleClick("B2"))))
        Assert.Equal("TD15B", b2.Value)
        Assert.Empty(Answering(Sub(f) Pick(f, "TD15C"), Sub() Assert.True(host.DoubleClick("B2"))))
        Assert.Equal("TD15C", b2.Value)
        b2.Value = "NOSUCH"
        Assert.Empty(Answering(Sub(f)
                                   ' Row 0's code is read before OK, since that first row is what
                                   ' gets written when the cell's code is not in the list.
                                   first = CStr(Ctl(Of DataGridView)(f, "grid").Rows(0).Cells("Code").Value)
                                   Ctl(Of Button)(f, "btnOK").PerformClick()
                               End Sub, Sub() Assert.True(host.DoubleClick("B2"))))
        Assert.Equal(first, b2.Value)
    End Sub

    <Fact>
    Public Sub LanletecHyperlinkSubmitsValuesIntoTheSheet()
        Dim host = AddinTests.StartLoggedIn()
        ' A GUID in the name gives each run its own temporary file; the file is deleted at the
        ' end.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "velvatix-link-" & Guid.NewGuid.ToString("N") & ".xlsx")
        host.Application.ActiveWorkbook.SaveAs(file)
        Dim cell = host.Application.Range("A1")
        cell.Value = "Submit"
        ' The parameter s1_r3_c2 targets row 3, column 2, and the test expects its value in B3.
        cell.AddComment("lanletec://submitvalue?v=1&s1_r3_c2=hello")
        ' The hyperlink has an empty address; what it does comes from the cell's comment.
        cell.Hyperlinks.Add(cell, "")
        Assert.Empty(Answering(Sub(f) f.Close(), Sub() Assert.True(host.FollowHyperlink("A1"))))
        Assert.Equal("hello", host.Application.Range("B3").Value)
        ' lanletec://action.X routes the command X as its button does: "About" opens the about box.
        Dim link = host.Application.Range("A2")
        link.Value = "About"
        link.AddComment("lanletec://action.About")
        link.Hyperlinks.Add(link, "")
        Dim opened As New List(Of String)
        Assert.Empty(Answering(Sub(f)
                                   opened.Add(f.GetType.Name)
                                   f.Close()
                               End Sub, Sub() Assert.True(host.FollowHyperlink("A2"))))
        ' Any form opened by the link is recorded by type name and closed, and the about box's
        ' type must be among them.
        Assert.Contains("infoDialog", opened)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub SendSmsQueuesAMessagePerSelectedRow()
        Dim host = AddinTests.StartLoggedIn()
        Dim profile = SMS.SMD.NewSMD("LKS1")
        profile.Descriptn = "From the sheet"
        ' MobileNo matches the header text of column A, and the numbers queued below are that
        ' column's values.
        profile.MobileNo = "phone"
        profile.Save()
        ' A leading apostrophe stores each number as text, so its leading zero is kept.
        host.Application.Range("A1:B3").Value = New Object(,) {{"phone", "body"}, {"'0901000001", "first"}, {"'0901000002", "second"}}
        host.SelectRange("A1:B3")
        Dim shown = Answering(Sub(f) Pick(f, "LKS1"), Sub() Assert.True(host.Click("Send SMS")))
        ' One message comes back, with one "SMS:" line per data row; the split drops empty lines
        ' from the CR/LF pairs.
        Assert.Equal({"SMS:0901000001", "SMS:0901000002"}, Assert.Single(shown).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' Ordering by MSG_ID puts the queued messages in sheet row order, so the header row is
        ' shown not to be queued.
        Dim queued = From r In velvatix.Helper.SQLCommander.Extract("SELECT MSG_ID FROM velvatix_SMSOUTDEM WHERE MSG_TYPE = 'LKS1' ORDER BY MSG_ID").Rows.Cast(Of DataRow)
                     Let m = SMS.SMSO.GetSMSO(CInt(r(0))) Select m.Receipient & "|" & m.Body
        Assert.Equal({"0901000001|first", "0901000002|second"}, queued.ToArray)
    End Sub

    <Fact>
    Public Sub DecorateTagAndTagEditWriteTagsIntoTheSelection()
        Dim host = AddinTests.StartLoggedIn()
        ' Worksheets.Add puts the new sheet before the active one, so the original sheet becomes
        ' Worksheets(2).
        Dim config = host.Application.ActiveWorkbook.Worksheets.Add()
        config.Name = "<#Config>"
        config.Range("A1").Value = "Variables"
        config.Range("A10:B10").Value = New Object() {"SALES", "User Table Sales lines"}
        Dim sheet = DirectCast(host.Application.ActiveWorkbook.Worksheets(2), Excel.Worksheet)
        sheet.Activate()
        sheet.Range("A1:C1").Value = New Object() {"Cust.Name", "Qty", "Price"}
        host.SelectRange("A1:B1")
        ' Decorate Tag with SALES turns "Cust.Name" into <#SALES.Name>, keeping the text after the
        ' dot.
        Assert.Empty(Answering(Sub(f) Pick(f, "SALES"), Sub() Assert.True(host.Click("Decorate Tag"))))
        host.SelectRange("C1:C2")
        ' Tag Edit warns that the action cannot be undone before it runs. The star is then
        ' replaced by each cell's text: C1's Price gives <#T.Price>, and the empty C2 gets the
        ' pattern as typed.
        Assert.Equal({"You can not undo this action. Process anyway?"}, Answering(Sub(f) Enter(f, "<#T.*>"), Sub() Assert.True(host.Click("Tag Edit"))))
        Assert.Equal({"<#SALES.Name>", "<#SALES.Qty>", "<#T.Price>", "<#T.*>"}, {"A1", "B1", "C1", "C2"}.Select(Function(a) CStr(sheet.Range(a).Value)).ToArray)
    End Sub

    <Fact>
    Public Sub TemplateToXlsRemovesTheStubAndQualifiesTheFunctions()
        Dim host = AddinTests.StartLoggedIn()
        Dim book = host.Application.ActiveWorkbook
        ' A standard module with an empty function of that name lets the cell formula resolve
        ' inside the workbook.
        book.VBProject.VBComponents.Add(Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule).CodeModule.AddFromString("Public Function TT_VELSARIA_EB()" & vbLf & vbLf & "End Function")
        host.Edit("A1", "=TT_VELSARIA_EB(""Q"")")
        Assert.Empty(Answering(Sub(f) f.Close(), Sub() Assert.True(host.Click("Template->Xls"))))
        Assert.False(book.VBProject.VBComponents.Cast(Of Microsoft.Vbe.Interop.VBComponent).Single.CodeModule.Find("TT_VELSARIA_EB", 0, 0, 0, 0))
        ' The formula now calls the add-in's qualified function with the same argument.
        Assert.Equal("=SoldeLio.Functions.TT_VELSARIA_EB(""Q"")", host.Application.Range("A1").Formula)
    End Sub
End Class
