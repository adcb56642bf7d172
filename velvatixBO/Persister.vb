' Keeps named text payloads in the velvatix_RFMSC table, one row per entity code, table code and
' key, by building T-SQL strings and passing them to SQLCommander. RFMSCRepository supplies load,
' update-or-insert save, delete, existence and lookup queries, filtered by the entity code read
' from the current context at construction and by the overridable TBL table code. RtfRepository
' switches TBL to template rows and adds file round trips. UploadFile reads a file, compresses it,
' backs up the stored row, saves, then writes the file's date. DownLoadTemplate does the reverse
' into the template path.
Imports System.IO
Imports System.Resources
Imports velvatix.Helper

''' <summary>
''' Stores and reads compressed data in dbo.velvatix_RFMSC. A row is keyed by entity code
''' (VELVATIX_DB), table code (VELVATIX_TB) and KEY_FIELDS.
''' </summary>
Public Class RFMSCRepository
    Implements velvatix.Helper.IRepository

    ''' <summary>
    ''' Entity code that every query filters on. Both constructors fill it from the current context.
    ''' </summary>
    Protected _DTB As String = String.Empty

    ''' <summary>
    ''' Table code returned by the default TBL. The one-argument constructor replaces it.
    ''' </summary>
    Private _PRT As String = "PRT"

    Public Property ProductCode() As String Implements velvatix.Helper.IRepository.ProductCode
        Get
            Return _DTB
        End Get
        Set(ByVal value As String)
            _DTB = value
        End Set
    End Property

    ''' <summary>
    ''' Subclasses override this to point every query of the base class at another table code
    ''' without rewriting the SQL.
    ''' </summary>
    Protected Overridable ReadOnly Property TBL() As String
        Get
            Return _PRT
        End Get
    End Property

    Public Sub New()
        _DTB = Context.velvatixContext.CurrentBECode()
        ' An empty entity code would make every query match the empty code, so construction is
        ' refused through BusinessRuleStop.
        If String.IsNullOrEmpty(_DTB) Then ExceptionThower.BusinessRuleStop("Unknow Database Code")
    End Sub

    Public Sub New(ByVal pTableCode As String)
        _PRT = pTableCode
        _DTB = Context.velvatixContext.CurrentBECode()
        If String.IsNullOrEmpty(_DTB) Then ExceptionThower.BusinessRuleStop("Unknow Database Code")
    End Sub

    ''' <summary>
    ''' Doubles single quotes so that a key such as O'Neil becomes O''Neil inside the quoted SQL
    ''' literal. Nothing is passed through unchanged.
    ''' </summary>
    Protected Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

#Region "OverUseImplIRepository"
    Public Function LoadFromRepository(ByVal key As String, _
            Optional ByVal Decrypt As Boolean = False) As String Implements Helper.IRepository.LoadFromRepository
        Dim sqlFetchRepository As XElement
        Dim LenDefinitions As XElement
        Dim xn As XName
        Dim sql As String = String.Empty
        Dim RetVal As String = String.Empty
        Dim ns As XNamespace = XNamespace.Get("")
        ' The XElement only joins the SQL fragments into one text node, and its Value reads them
        ' back as a single string.
        xn = ns.GetName("Script")

        ' For the key LenDefinitions the query leaves out the entity code, so a matching row under
        ' any entity code can answer.
        If key.Equals("LenDefinitions", StringComparison.OrdinalIgnoreCase) Then
            LenDefinitions = New XElement(xn,
            "SELECT [PSM_DATA] FROM [dbo].velvatix_RFMSC WHERE [VELVATIX_TB]='", TBL, "' AND [KEY_FIELDS]='", SqlText(key), "'")
            sql = LenDefinitions.Value
        Else
            sqlFetchRepository = New XElement(xn,
            "SELECT [PSM_DATA] FROM [dbo].velvatix_RFMSC WHERE [VELVATIX_DB]='", _DTB, "' AND [VELVATIX_TB]='", TBL, "' AND [KEY_FIELDS]='", SqlText(key), "'")
            sql = sqlFetchRepository.Value
        End If

        ' Returns the PSM_DATA text of the matching row. The Decrypt flag is not passed on.
        RetVal = SQLCommander.GetScalarString(sql, String.Empty)
        Return RetVal
    End Function

    Public Sub SaveToRepository(ByVal Key As String, ByVal value As String, _
            Optional ByVal Encrypt As Boolean = False) Implements Helper.IRepository.SaveToRepository
        ' Passes an empty lookup, so updating an existing row also clears its LOOKUP column.
        SaveToRepositoryWithLookup(Key, value, Encrypt, String.Empty)
    End Sub

    Public Sub DeleteItem(ByVal Key As String) Implements Helper.IRepository.DeleteItem
        Dim SaveValueSQL As XElement
        Dim xn As XName
        Dim sql As String
        Dim ns As XNamespace = XNamespace.Get("")
        xn = ns.GetName("Script")
        SaveValueSQL = New XElement(xn,
        "DELETE [dbo].velvatix_RFMSC WHERE [VELVATIX_DB] = '", _DTB, "' AND [VELVATIX_TB] = '", TBL, "' AND [KEY_FIELDS] = '", SqlText(Key), "'")
        sql = SaveValueSQL.Value
        SQLCommander.RunInsertUpdate(sql, "", 0)
    End Sub

    ''' <summary>
    ''' Inserts the row, or updates it if it exists, keyed on entity (ProductCode), table and key.
    ''' </summary>
    Public Sub SaveToRepositoryWithLookup(ByVal Key As String, ByVal value As String, _
            Optional ByVal Encrypt As Boolean = False, _
            Optional ByVal Lookup As String = "") Implements Helper.IRepository.SaveToRepositoryWithLookup
        Dim SaveValueSQL As XElement
        Dim xn As XName
        Dim sql As String
        Dim ns As XNamespace = XNamespace.Get("")
        xn = ns.GetName("Script")
        ' One batch runs either the UPDATE or the INSERT depending on IF EXISTS, so a key never
        ' gets a second row through this method. UPDATED is set to today's date, and PSM_DATA goes
        ' in as an N'' literal to keep Unicode text.
        SaveValueSQL = New XElement(xn, _
        "", vbLf, "IF EXISTS(SELECT [VELVATIX_DB], [VELVATIX_TB], [KEY_FIELDS] FROM [dbo].[velvatix_RFMSC] WHERE [VELVATIX_DB] = '", _DTB, "' AND [VELVATIX_TB] = '", TBL, "' AND [KEY_FIELDS] = '", SqlText(Key), "')", _
        vbLf, "BEGIN", vbLf, vbTab, "UPDATE [dbo].[velvatix_RFMSC] SET", vbLf, _
        "        [LOOKUP]='", SqlText(Lookup), "',", vbLf, _
        vbTab, vbTab, "[UPDATED] = '", Today.ToSunDate, "',", vbLf, _
        vbTab, vbTab, "[PSM_DATA] = N'", SqlText(value), "'", vbLf, _
        vbTab, "WHERE", vbLf, _
        vbTab, vbTab, "[VELVATIX_DB] = '", _DTB, "'", vbLf, _
        vbTab, vbTab, "AND [VELVATIX_TB] = '", TBL, "'", vbLf, _
        vbTab, vbTab, "AND [KEY_FIELDS] = '", SqlText(Key), "'", vbLf, _
        "END", vbLf, _
        "ELSE", vbLf, _
        "BEGIN", vbLf, vbTab, _
        "INSERT INTO [dbo].[velvatix_RFMSC] (", vbLf, _
        vbTab, vbTab, "[VELVATIX_DB],", vbLf, _
        vbTab, vbTab, "[VELVATIX_TB],", vbLf, _
        vbTab, vbTab, "[KEY_FIELDS],", vbLf, _
        vbTab, vbTab, "[LOOKUP],", vbLf, _
        vbTab, vbTab, "[UPDATED],", vbLf, _
        vbTab, vbTab, "[PSM_DATA]", vbLf, _
        vbTab, ") VALUES (", vbLf, _
        vbTab, vbTab, "'", _DTB, "',", vbLf, _
        vbTab, "    '", TBL, "',", vbLf, _
        vbTab, vbTab, "'", SqlText(Key), "',", vbLf, _
        vbTab, vbTab, "'", SqlText(Lookup), "',", vbLf, _
        vbTab, vbTab, "'", Today.ToSunDate, "',", vbLf, _
        vbTab, vbTab, "N'", SqlText(value), "'", vbLf, vbTab, ")", vbLf, "END", vbLf)
        sql = SaveValueSQL.Value
        SQLCommander.RunInsertUpdate(sql, "", 0)
    End Sub

    Public Function DataExists(ByVal key As String) As Boolean Implements Helper.IRepository.DataExists
        Dim sqlFetchRepository As XElement
        Dim xn As XName
        Dim sql As String
        Dim ns As XNamespace = XNamespace.Get("")
        xn = ns.GetName("Script")
        sqlFetchRepository = New XElement(xn,
            "SELECT count(*) FROM [dbo].velvatix_RFMSC WHERE [VELVATIX_DB] = '", _DTB, "' AND [VELVATIX_TB] = '", TBL, "' AND [KEY_FIELDS] = '", SqlText(key), "'")
        sql = sqlFetchRepository.Value
        ' True when at least one row matches the entity, table and key.
        Return SQLCommander.GetScalarInteger(sql, String.Empty) > 0
    End Function

    Public Function ReadLookup(ByVal key As String) As String Implements Helper.IRepository.ReadLookup
        Dim xsql As XElement
        Dim xn As XName
        Dim sql As String = String.Empty
        Dim ns As XNamespace = XNamespace.Get("")
        xn = ns.GetName("Script")
        xsql = New XElement(xn,
            "SELECT [LOOKUP] FROM [dbo].velvatix_RFMSC WHERE [VELVATIX_DB]='", _DTB, "' AND [VELVATIX_TB]='", TBL, "' AND [KEY_FIELDS]='", SqlText(key), "'")
        sql = xsql.Value
        ' Reads the LOOKUP column, which UploadFile fills with the file's HHmmss time.
        Return SQLCommander.GetScalarString(sql, String.Empty)
    End Function
#End Region

End Class

''' <summary>
''' Stores document templates under table code "RTF", or "RTB" when _backup is set on an instance.
''' </summary>
Public Class RtfRepository
    Inherits RFMSCRepository

    ''' <summary>
    ''' Date and HHmmss time of the uploaded file, kept between the steps of UploadFile.
    ''' </summary>
    Private _fileDate As String = String.Empty
    Private _fileTime As String = String.Empty
    ''' <summary>
    ''' Set only by DownLoadBackupTemplate on its own instance, which sends all of that instance's
    ''' queries to "RTB".
    ''' </summary>
    Private _backup As Boolean = False
    Protected Overrides ReadOnly Property TBL() As String
        Get
            If _backup Then Return "RTB"
            Return "RTF"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        _DTB = Context.velvatixContext.CurrentBECode()
    End Sub

    Private Sub BackupTemplate(ByVal key As String)
        Dim ssql As XElement
        Dim xn As XName
        Dim sql As String
        Dim ns As XNamespace = XNamespace.Get("")
        xn = ns.GetName("Script")
        Try
            ' Copies the stored row into table code 'FLB' under the key plus "_" and the current
            ' time, so each upload keeps the previous content. Failures are logged and do not stop
            ' the upload.
            ssql = New XElement(xn, _
                    "INSERT INTO velvatix_RFMSC (VELVATIX_DB, VELVATIX_TB, KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA)" & vbLf & _
                    "                             SELECT VELVATIX_DB, 'FLB' AS VELVATIX_TB,'", _
                    SqlText(key & "_" & Now.ToDateTimeString), "'  AS KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA FROM velvatix_RFMSC " & vbLf & _
                    "                             WHERE VELVATIX_DB='", _DTB, "' AND VELVATIX_TB='", TBL, "' AND KEY_FIELDS='", SqlText(key), "'")
            sql = ssql.Value.Trim
            SQLCommander.RunInsertUpdate(sql, "", 0)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    Public Function GetTimeStamp(ByVal key As String) As String
        Dim ssql As XElement
        Dim xn As XName
        Dim sql As String
        Dim ns As XNamespace = XNamespace.Get("")
        xn = ns.GetName("Script")
        ' Joins the UPDATED date string and the LOOKUP time, giving the file's date followed by
        ' its HHmmss time for an uploaded template.
        ssql = New XElement(xn,
                             "SELECT UPDATED + LOOKUP FROM velvatix_RFMSC WHERE VELVATIX_DB='", _DTB, _
                             "' AND VELVATIX_TB='", TBL, "' AND KEY_FIELDS='", SqlText(key), "'" _
                         )
        sql = ssql.Value.Trim
        Return SQLCommander.GetScalarString(sql, String.Empty)
    End Function

    Private Sub WriteUpdatedDate(ByVal key As String)
        Dim ssql As XElement
        Dim xn As XName
        Dim sql As String
        Dim ns As XNamespace = XNamespace.Get("")
        xn = ns.GetName("Script")
        ' Without a file date the save's own date is left in place.
        If String.IsNullOrEmpty(_fileDate) Then Exit Sub
        ssql = New XElement(xn,
                             "UPDATE velvatix_RFMSC SET UPDATED='", _fileDate, "' WHERE VELVATIX_DB='", _DTB, _
                             "' AND VELVATIX_TB='", TBL, "' AND KEY_FIELDS='", SqlText(key), "'" _
                         )
        sql = ssql.Value.Trim
        SQLCommander.RunInsertUpdate(sql, "", 0)
    End Sub

    ''' <summary>
    ''' Order matters. The backup runs before the save so it holds the previous content.
    ''' WriteUpdatedDate runs after the save because the save sets UPDATED to today. For a file last
    ''' written at 14:05:09, the lookup is "140509" and UPDATED becomes that file's date.
    ''' </summary>
    Public Sub UploadFile(ByVal FileName As String)
        If My.Computer.FileSystem.FileExists(FileName) Then
            Dim data As Byte()
            Dim xml As String
            Dim key As String
            Using stream = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' The share mode allows reading a file that another program still has open for
                ' writing.
                data = GZip.Stream2ByteArray(stream, CInt(stream.Length))
            End Using
            xml = GZip.Compress(data)
            Dim tsp As Date = My.Computer.FileSystem.GetFileInfo(FileName).LastWriteTime
            _fileDate = tsp.ToSunDate
            _fileTime = String.Format("{0:HHmmss}", tsp)
            ' The short file name, not the full path, becomes the key, so the same name uploaded
            ' from two folders replaces one row.
            key = FileName.ShortFileName()
            BackupTemplate(key)
            SaveToRepositoryWithLookup(key, xml, False, Nz(_fileTime, String.Format("{0:HHmmss}", Now)))
            WriteUpdatedDate(key)
            ALOG.Log(GetType(TMPLInfo).ToString(), "Uploaded", String.Format( _
                  "User {0} has uploaded word template '{1}'", Context.velvatixContext.CurrentUserCode(), FileName), "Upload")
        Else
            ' Raises BusinessRuleStop with the file name when the file is not found.
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("File {0} doesn't exists"), FileName)
        End If
    End Sub

    Public Sub DownLoadTemplate(ByVal key As String)
        Dim tmplFile As String = RtfReporter.GetTemplateName(key)
        Dim byteArray As Byte()
        Dim compressString As String

        If My.Computer.FileSystem.FileExists(tmplFile) Then
            ' RenameFile takes only a new name, so the old file stays in its folder renamed to the
            ' key plus a yyyy_MM_dd_hh_mm_ss stamp, and the new download does not overwrite it.
            My.Computer.FileSystem.RenameFile(tmplFile, String.Format("{0}_{1:yyyy_MM_dd_hh_mm_ss}", key, Now))
        End If
        compressString = LoadFromRepository(key, False)
        byteArray = Compressor.Decompress2Bytes(compressString)
        My.Computer.FileSystem.WriteAllBytes(tmplFile, byteArray, False)
    End Sub

    Public Shared Function DownLoadBackupTemplate(ByVal key As String) As String
        Dim tmplFile As String = RtfReporter.GetTemplateName(key)
        Dim templ As New RtfRepository()
        templ._backup = True
        ' A fresh instance is used so that setting _backup affects only this read, which goes to
        ' table "RTB".
        Dim byteArray As Byte() = Compressor.Decompress2Bytes(templ.LoadFromRepository(key, False))
        ' Writes to the same path as the live template without renaming any existing file there.
        My.Computer.FileSystem.WriteAllBytes(tmplFile, byteArray, False)
        Return tmplFile
    End Function

    Public Sub DeleteTemplate(ByVal key As String)
        Dim ssql As XElement
        Dim xn As XName
        Dim sql As String
        Dim ns As XNamespace = XNamespace.Get("")
        xn = ns.GetName("Script")
        ssql = New XElement(xn,
                             "DELETE velvatix_RFMSC WHERE VELVATIX_DB='", _DTB, "' AND VELVATIX_TB='", TBL, "' AND KEY_FIELDS='", SqlText(key), "'" _
                         )
        sql = ssql.Value.Trim
        SQLCommander.RunInsertUpdate(sql, "", 0)
        ' Besides deleting the row, as DeleteItem does, this records the user and key in the audit
        ' log.
        ALOG.Log(GetType(TMPLInfo).ToString(), "Deleted", String.Format( _
              "User {0} has deleted word template '{1}'", Context.velvatixContext.CurrentUserCode(), key), "Delete")
    End Sub

End Class
