Imports velvatix.BO
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Xunit

Public Class CoreTests
    <Fact>
    Public Sub ChangeDBSwitchesToTheSeedEntity()
        TestSession.LogIn()
        ' After LogIn the context holds entity DEM, ledger A, period 2025001 under "CP" and user
        ' DEMO, and the ledger table named after the entity exists.
        Assert.Equal("DEM", velvatixContext.CurrentBECode)
        Assert.Equal("A", velvatixContext.CurrentLDG)
        Assert.Equal("2025001", CStr(Csla.ApplicationContext.ClientContext("CP")))
        Assert.True(DBO.TableExists("SALFLDGDEM"))
        Assert.Equal("DEMO", velvatixContext.CurrentUserCode)
    End Sub

    <Fact>
    Public Sub CategoryIsCreatedFetchedAndDeleted()
        TestSession.LogIn()
        Const cls As String = "velvatix.BO.CATEGORY"
        ' BOFactory creates and fetches by full class name plus key, without a typed reference.
        Dim cat = CType(BOFactory.NewBO(cls, "TCAT1"), CATEGORY)
        cat.Descriptn = "Test category"
        cat.Header = "Test header"
        cat.Len = "8"
        cat.Save()
        Dim back = CType(BOFactory.GetBO(cls, "TCAT1"), CATEGORY)
        Assert.Equal({"TCAT1", "Test category", "Test header", "8"}, {back.LookupCategory, back.Descriptn, back.Header, back.Len})
        Assert.True(BOFactory.Exists(cls, "TCAT1"))
        ' Asking for a new category under a key that now exists throws a SecurityException.
        Assert.Throws(Of Security.SecurityException)(Sub() CATEGORY.NewCATEGORY("TCAT1"))
        ' The class's delete permission is granted first, and DeleteCmd takes the key as a
        ' property name with its value.
        TestSession.Grant(cls & ".Delete")
        DeleteCmd.Delete(cls, New Dictionary(Of String, String) From {{"LookupCategory", "TCAT1"}})
        Assert.False(CATEGORY.KeyDuplicated("TCAT1"))
    End Sub

    <Fact>
    Public Sub QueryExtractReturnsTheFilteredRows()
        TestSession.LogIn()
        ' Of the four rows, only QX100 and QX101 are in entity DEM and start with QX; QY100 has
        ' the wrong prefix and QX102 the wrong entity.
        TestDb.Run("INSERT INTO SSRFACC (SUN_DB, ACCNT_CODE, ACCNT_NAME) VALUES ('DEM', 'QX100', 'Kept'), ('DEM', 'QX101', 'Kept too'), ('DEM', 'QY100', 'Other code'), ('ZZZ', 'QX102', 'Other entity')")
        Dim q = QD.BlankQD("TQD1")
        q.AnalQ0 = "CA"
        q.AddSelectedField("CA\ACCNT_CODE")
        q.AddSelectedField("CA\ACCNT_NAME")
        ' The filter value is the placeholder {P1}, which DecorateFilters replaces with "^=QX"
        ' from the dictionary.
        q.AddFilter("CA\ACCNT_CODE", "", "{P1}")
        q.DecorateFilters(New Dictionary(Of String, String) From {{"P1", "^=QX"}})
        ' Codes are trimmed and the results sorted, so the comparison ignores padding and row
        ' order.
        Dim rows = q.Extract().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ACCNT_CODE")).Trim & "=" & CStr(r("ACCNT_NAME"))).OrderBy(Function(x) x)
        Assert.Equal({"QX100=Kept", "QX101=Kept too"}, rows)
    End Sub

    <Fact>
    Public Sub UploadedWordTemplateIsStampedWithTheFileDateAndTime()
        TestSession.LogIn()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "T" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".rtf")
        IO.File.WriteAllText(file, "{\rtf1 stamp}")
        IO.File.SetLastWriteTime(file, New Date(2020, 1, 2, 10, 20, 30))
        Dim repo As New RtfRepository()
        ' The file is deleted right after upload, so the stamp can only come from the repository:
        ' its last write time as yyyyMMddHHmmss.
        repo.UploadFile(file)
        IO.File.Delete(file)
        Assert.Equal("20200102102030", repo.GetTimeStamp(IO.Path.GetFileName(file)).Trim)
    End Sub

    <Fact>
    Public Sub WordTemplateOfAnotherEntityIsUploadedStampedReadAndDeletedInThatEntity()
        TestSession.LogIn()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "T" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".rtf")
        IO.File.WriteAllText(file, "{\rtf1 other}")
        IO.File.SetLastWriteTime(file, New Date(2021, 3, 4, 5, 6, 7))
        Dim key = IO.Path.GetFileName(file)
        ' ProductCode "OTH" sends the upload, read, stamp and delete to that entity instead of
        ' DEM.
        Dim repo As New RtfRepository With {.ProductCode = "OTH"}
        repo.UploadFile(file)
        IO.File.Delete(file)
        ' The repository returns compressed bytes, and Decompress gives back the text that was
        ' written.
        Assert.Equal("{\rtf1 other}", Compressor.Decompress(repo.LoadFromRepository(key)))
        Assert.Equal("20210304050607", repo.GetTimeStamp(key).Trim)
        repo.DeleteTemplate(key)
        Assert.False(repo.DataExists(key))
    End Sub

    <Fact>
    Public Sub LookupListBuiltFromXmlKeepsItsLookUpValues()
        ' Each attribute of a row element fills the property of the same name.
        Dim list = SimpleInfoLists.BuildFromXML(<lu><row Code="01" LookUp="Ledger" Description="Journal"/></lu>)
        Assert.Equal({"01", "Ledger", "Journal"}, {list(0).Code, list(0).LookUp, list(0).Description})
    End Sub
End Class
