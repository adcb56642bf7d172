' Checks the SQL Server database for the tables and stored procedures named in an embedded XML
' resource, runs the install script of each missing one, and returns a text trace of what
' succeeded or failed. Existing names come from a sysobjects list cached in the client context
' under "__DBOInfo__", and InvalidateCache clears it so the next lookup reloads. Install scripts
' may hold the tokens {XXX}, {LLL}, {AAA} and {UUU}, which become the entity code, the ledger code
' with every "A" turned into "L", the ledger code itself, and the user code. Smaller helpers test
' whether one object exists, list a procedure's parameter names, and compute field lengths with a
' minimum.
Imports System.Text
Imports Csla
Imports System.Linq
Imports System.Xml.Linq
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Reflection
Imports velvatix.Helper
Imports System.IO
Imports velvatix.BO.DBO
Imports velvatix.Helper.Context


Partial Public Class DBO
    ''' <summary>
    ''' Logs out the current principal before checking. The integrity setting picks the long list or
    ''' a short list of three names. Exceptions are only logged, so msg keeps its previous value if
    ''' the failure comes before it is assigned.
    ''' </summary>
    Public Shared Sub CheckAndRepairDatabase(ByRef msg As String)
        Try
            UsrMan.velvatixPrincipal.Logout()

            If (SettingsProvider._Check_Integrity_On_Start) Then

                TextLogger.Log("Repaire mode, check integrity ....")
                ' These names must equal name attributes in the resource XML. A name with no match
                ' is reported missing, but no script runs for it and the trace says nothing about
                ' it.
                Dim addeds As New List(Of String)
                addeds.Add("SSINSTAL")
                addeds.Add("velvatix_SSINSTAL_InsertUpdate")
                addeds.Add("velvatix_UTR")
                addeds.Add("velvatix_UTR_InsertUpdate")
                addeds.Add("velvatix_APPS_DATA")
                addeds.Add("velvatix_RFMSC")
                addeds.Add("velvatix_RFMSC_InsertUpdate")
                addeds.Add("SSRFMSC")
                addeds.Add("velvatix_SSRFMSC_InsertUpdate")
                addeds.Add("velvatix_AUDLOG")
                addeds.Add("velvatix_AUDLOG_InsertUpdate")
                addeds.Add("velvatix_VOCABULARY")
                addeds.Add("velvatix_DA")
                addeds.Add("velvatix_DAOG")
                addeds.Add("velvatix_DAs_Select")
                addeds.Add("velvatix_HR_EMPL")
                addeds.Add("velvatix_HR_EMPL_EXT")
                msg = VerifyingAndRepair_Specific_DBOs(addeds.ToArray)
            Else
                ' Without the integrity setting, only these three objects are checked and
                ' repaired.
                msg = VerifyingAndRepair_Specific_DBOs( _
                      New String() {"velvatix_UTR", _
                      "velvatix_UTR_InsertUpdate", _
                      "velvatix_APPS_DATA"})
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    Public Shared Sub VerifyAndRepair_CurrentEntity()
        ' Exits when no entity code is set or the code matches the "***" pattern.
        If String.IsNullOrEmpty(CurrentBECode()) OrElse CurrentBECode().MatchesRegExp("***", True) Then Exit Sub
        ' Settings are reloaded first so that the flags read below are current.
        SettingsProvider.Load_RF_Settings()
        If SettingsProvider._Check_Integrity_On_Start Then
            TextLogger.Log("Repaire mode, check integrity ....")
            Dim msg = VerifyingAndRepair_All_DBOs()
            TextLogger.Log(msg)
        End If
        ' Flushes the log before the post-number processing, so the repair trace is written even
        ' if that step throws.
        TextLogger.Flush()
        If SettingsProvider._Set_Highest_Post_Number_On_Start AndAlso Not Database.DefaultDB().Equals("***") Then
            IntegrityProcessing.Process(Database.DefaultDB())
        End If
    End Sub


    ''' <summary>
    ''' Collects every required name from the resource, keeps those absent from the database, and
    ''' installs them, returning the trace.
    ''' </summary>
    Public Shared Function VerifyingAndRepair_All_DBOs() As String
        Dim missingDBO As New List(Of String)
        Get_All_Missing_DBOs(missingDBO)
        Dim msg = Install_Reference_DBOs(missingDBO)
        Return msg
    End Function

    Private Shared Function VerifyingAndRepair_Specific_DBOs(ByVal SpecificDBOs As IEnumerable(Of String)) As String
        If SpecificDBOs Is Nothing Then Return String.Empty

        Dim missingDBO As New List(Of String)
        Get_Missing_Specific_DBOs(SpecificDBOs, missingDBO)
        Dim msg = Install_Reference_DBOs(missingDBO)
        Return msg
    End Function

    ''' <summary>
    ''' Scan the Required_Reference_DBO.xml file and determine which DBO is missing in the Cache Memory 
    ''' </summary>
    Private Shared Sub Get_All_Missing_DBOs(ByRef missingDBO As List(Of String))
        ' Distinct makes a name that appears in several DBO elements get checked once.
        Dim xmlDBO_ = System.Xml.Linq.XElement.Parse(My.Resources.Required_Reference_DBO)
        Dim requiredDBOs = From del In xmlDBO_.Descendants("DBO") Select CStr(del.Attribute("name")) Distinct

        Get_Missing_Specific_DBOs(requiredDBOs, missingDBO)
    End Sub


    Private Shared Sub Get_Missing_Specific_DBOs(ByVal requiredDBOs As IEnumerable(Of String), ByRef missingDBO As List(Of String))
        If requiredDBOs Is Nothing Then Exit Sub
        ' Names come from the cached sysobjects list, so objects created since the cache was
        ' filled count as missing until InvalidateCache runs.
        Dim existingDBOs = From dbo In GetDBOInfoList Select dbo.DBOName

        ' Except compares strings by ordinal, case-sensitive equality and also drops duplicates.
        Dim dboToBeInstalled_ = requiredDBOs.Except(existingDBOs)
        ' missingDBO is ByRef, so a list created here replaces Nothing for the caller.
        If missingDBO Is Nothing Then missingDBO = New List(Of String)
        For Each dbo In dboToBeInstalled_
            ' Contains stops a name from being added twice when the caller reuses a list.
            If Not missingDBO.Contains(dbo) Then missingDBO.Add(dbo)
        Next

    End Sub


    ''' <summary>
    ''' For each name, gathers every DBO element with that name attribute, so duplicate elements
    ''' each run. Scripts then run in order. A failure is written to the trace and the loop goes on
    ''' to the next script.
    ''' </summary>
    Private Shared Function Install_Reference_DBOs( _
                ByVal pDBONames As IEnumerable(Of String)) As String
        Dim AllNeededDBOInstallation As New List(Of DBOInfo)

        For Each dbon In pDBONames
            Dim xmlDBO_ = XElement.Parse(My.Resources.Required_Reference_DBO)
            Dim objects_ = From del In xmlDBO_.Descendants("DBO") _
                           Where CStr(del.Attribute("name")) = dbon _
                           Select New DBOInfo() With {.DBOName = CStr(del.Attribute("name")), .InstallScript = del.<Install>.Value}
            For Each obj In objects_
                AllNeededDBOInstallation.Add(obj)
            Next
        Next

        Dim trace As New StringBuilder
        For Each DBOtoExecute In AllNeededDBOInstallation
            Try
                Dim DBNScript = DBOtoExecute.InstallScript

                ' Substitution happens only when the script holds a token and the entity code is
                ' not "***". For example, ledger code "A" gives {LLL} = "L" and {AAA} = "A".
                If DBNScript.MatchesRegExp("\{XXX\}|\{LLL\}|\{AAA\}|\{UUU\}", True) AndAlso CurrentBECode() <> "***" Then
                    ' DBO defined for an entity
                    DBNScript = DBNScript.Replace("{XXX}", CurrentBECode())
                    DBNScript = DBNScript.Replace("{LLL}", CurrentLDG().Replace("A", "L"))
                    DBNScript = DBNScript.Replace("{AAA}", CurrentLDG())
                    DBNScript = DBNScript.Replace("{UUU}", CurrentUserCode())

                    SQLCommander.RunInsertUpdate(DBNScript, "", 0)


                    ' The name gets the same substitution, so the trace shows the real installed
                    ' object name.
                    Dim dboname = DBOtoExecute.DBOName.Replace("{XXX}", CurrentBECode)
                    dboname = dboname.Replace("{LLL}", CurrentLDG().Replace("A", "L"))
                    dboname = dboname.Replace("{AAA}", CurrentLDG())
                    dboname = dboname.Replace("{UUU}", velvatix.Helper.Context.CurrentUserCode)
                    trace.AppendFormat(ResStr("{0} has been install successfully"), dboname)
                    trace.AppendLine()

                Else
                    ' REGULARY DBN

                    SQLCommander.RunInsertUpdate(DBNScript, "", 0)


                    trace.AppendFormat(ResStr("{0} has been install successfully"), DBOtoExecute.DBOName)
                    trace.AppendLine()

                End If
            Catch ex As Exception
                ' The failure trace shows the raw script as stored, with its tokens not yet
                ' replaced.
                trace.AppendLine(String.Format("Install {0} failed", DBOtoExecute.DBOName))
                trace.AppendLine(DBOtoExecute.InstallScript.Trim)
                trace.AppendLine(ex.Message)
            End Try
        Next
        Return trace.ToString
    End Function

    ''' <summary>
    ''' Resolves the object name for the given entity and ledger and skips it if existingDBOs
    ''' already holds it. On success the name is added to the list, so later calls in the same pass
    ''' do not reinstall it. On failure only the exception message is traced.
    ''' </summary>
    Private Shared Sub Install_Entity_DBO(ByVal EntityCode As String, _
               ByVal LedgerCode As String, _
               ByVal _DBO As XElement, ByVal trace As StringBuilder, _
               ByVal existingDBOs As List(Of String))
        If String.IsNullOrEmpty(EntityCode) Then Exit Sub

        Dim dboName_ = _DBO.@name
        dboName_ = dboName_.Replace("{XXX}", EntityCode)
        dboName_ = dboName_.Replace("{LLL}", LedgerCode.Replace("A", "L"))
        dboName_ = dboName_.Replace("{AAA}", LedgerCode)
        dboName_ = dboName_.Replace("{UUU}", velvatix.Helper.Context.CurrentUserCode)

        If Not existingDBOs.Contains(dboName_) Then
            Try
                Dim script = _DBO.Elements("Install").Value
                script = script.Replace("{XXX}", EntityCode)
                script = script.Replace("{LLL}", LedgerCode.Replace("A", "L"))
                script = script.Replace("{AAA}", LedgerCode)
                script = script.Replace("{UUU}", velvatix.Helper.Context.CurrentUserCode)


                SQLCommander.RunInsertUpdate(script.Trim, "", 0)

                trace.AppendFormat(ResStr("{0} has been install successfully"), dboName_)
                trace.AppendLine()
                existingDBOs.Add(dboName_)
            Catch ex As Exception
                trace.AppendLine(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Installs every entity-level object the entity lacks. For example, if the entity E1 has BD
    ''' codes B1 and B2, a Ledger object named T_{XXX}_{AAA} yields T_E1_A, T_E1_H, T_E1_B1 and
    ''' T_E1_B2. Other objects are installed once, with an empty ledger code.
    ''' </summary>
    Public Shared Function Install_Entity_DBOs_If_Needed(ByVal EntityCode As String) As String
        Dim trace As New StringBuilder

        Try
            If String.IsNullOrEmpty(EntityCode) Then Return trace.ToString

            ' ToList takes a copy, so names added during this pass do not change the cached list.
            ' That cache is cleared at the end instead.
            Dim existingDBOs = (From dbo In GetDBOInfoList() Select dbo.DBOName).ToList

            Dim requirdDBOs_ = From dbo In Get_Required_Entity_DBO().Descendants("DBO") Select dbo

            For Each _DBO In requirdDBOs_
                Dim dboName = _DBO.@name
                ' The category is the name of the DBO element's parent element.
                Dim category = _DBO.Parent.Name.ToString
                If category.Trim = "Ledger" Then
                    Install_Entity_DBO(EntityCode, "A", _DBO, trace, existingDBOs)
                    Install_Entity_DBO(EntityCode, "H", _DBO, trace, existingDBOs)
                    For Each bditem In LA.BDInfoList.GetBDInfoListOfEntity(EntityCode)
                        Install_Entity_DBO(EntityCode, bditem.Code.Trim, _DBO, trace, existingDBOs)
                    Next

                Else
                    Install_Entity_DBO(EntityCode, String.Empty, _DBO, trace, existingDBOs)
                End If
            Next
            ' Invalidate the Cache Memory
            InvalidateCache()

        Catch ex As Exception
            TextLogger.Log(ex)
            trace.AppendLine(ex.Message)
        End Try
        Return trace.ToString
    End Function


    ''' <summary>
    ''' Clearing the entry makes the next GetDBOInfoList call query sysobjects again.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        ApplicationContext.ClientContext("__DBOInfo__") = Nothing
    End Sub

    ''' <summary>
    ''' Lazily loads user tables (type U) and stored procedures (type P) once per client context.
    ''' Names and types are trimmed before they are cached.
    ''' </summary>
    Private Shared Function GetDBOInfoList() As IEnumerable(Of DBOInfo)
        Dim lst As List(Of DBOInfo) = ApplicationContext.ClientContext("__DBOInfo__")
        If lst Is Nothing Then
            Dim script As String = "SELECT [name],[type] FROM dbo.sysobjects WHERE type like '[U,P]' ORDER BY [name]"
            Dim dt = SQLCommander.Extract(script, "", 0)
            lst = New List(Of DBOInfo)
            For Each row As DataRow In dt.Rows
                lst.Add(New DBOInfo With {.DBOName = row("name").ToString.Trim, .Type = row("type").ToString.Trim})
            Next
            ApplicationContext.ClientContext("__DBOInfo__") = lst
        End If
        Return lst
    End Function

    Public Shared Function ObjectExists(ByVal DBObjectName As String) As Boolean
        ' Single quotes are doubled so the name stays inside the N'' literal, and Nothing is
        ' treated as an empty string. The count is above zero only when OBJECT_ID resolves the
        ' bracketed name.
        Dim script = "SELECT count(*) FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[{DBObjectName}]')"
        script = script.Replace("{DBObjectName}", If(DBObjectName, String.Empty).Replace("'", "''"))
        Dim i = SQLCommander.GetScalarInteger(script, "")
        Return i > 0
    End Function

    Public Shared Function TableExists(ByVal TableName As String) As Boolean
        ' Same lookup as ObjectExists, limited to user tables.
        Dim script = "SELECT count(*) FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[{DBObjectName}]') AND type='U'"
        script = script.Replace("{DBObjectName}", If(TableName, String.Empty).Replace("'", "''"))
        Dim i = SQLCommander.GetScalarInteger(script, "")
        Return i > 0
    End Function

    Public Shared Function SPExists(ByVal SPName As String) As Boolean
        ' Same lookup as ObjectExists, limited to stored procedures.
        Dim scripte = "SELECT count(*) FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[{DBObjectName}]') AND type = 'P'"
        scripte = scripte.Replace("{DBObjectName}", If(SPName, String.Empty).Replace("'", "''"))
        Dim i = SQLCommander.GetScalarInteger(scripte, "")
        Return i > 0
    End Function

    ''' <summary>
    ''' Returns parameter names in ordinal order. An empty or Nothing name returns an empty list
    ''' without querying.
    ''' </summary>
    Public Shared Function GetParameters(ByVal StoredProcedureName As String) As List(Of String)
        Dim lst As New List(Of String)

        If String.IsNullOrEmpty(StoredProcedureName) Then Return lst

        Dim tmp = New XElement("Script")
        tmp.Add(<Script>
select ORDINAL_POSITION,PARAMETER_NAME , PARAMETER_MODE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH 
        from INFORMATION_SCHEMA.PARAMETERS  
WHERE [SPECIFIC_NAME] = '{@StoredProcedureName}' 
ORDER BY ORDINAL_POSITION 
                                </Script>.Value)
        ' Value gives the literal's inner text, which is trimmed before the name is substituted
        ' with its quotes doubled.
        Dim strScript = tmp.Value.Trim
        strScript = strScript.Replace("{@StoredProcedureName}", StoredProcedureName.Replace("'", "''"))
        Dim dt = SQLCommander.Extract(strScript, "", 0)
        If dt.Rows IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                lst.Add(StrUtilities.DNz(r("PARAMETER_NAME"), String.Empty))

            Next
        End If
        Return lst
    End Function

    ''' <summary>
    ''' Starts at 25, prefers the length dictionary entry and otherwise the field table entry. An
    ''' exception keeps the value found so far. The result never drops below 25: 20 becomes 25,
    ''' while 40 stays 40.
    ''' </summary>
    Private Shared Function JEDescription() As Integer
        Dim Len = 25
        Try
            Dim ftbinfo As FTBInfo = Nothing
            Dim dic = LenDefinitions.GetDic
            If dic IsNot Nothing AndAlso dic.ContainsKey("JE.Description") Then
                Len = dic.Item("JE.Description")
            Else
                If FTBInfoList.ContainsCode("JEUI.Descriptn", ftbinfo) Then Len = ftbinfo.MaxLength
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Len = Math.Max(25, Len)
        Return Len
    End Function


    ''' <summary>
    ''' Looks up a numbered code, such as "JEUI.ExtDesc2" for No = 2. The result is at least 50, and
    ''' a failed lookup leaves 50.
    ''' </summary>
    Private Shared Function JE_ExtDesc(ByVal No As Integer) As Integer
        Dim Len = 50
        Try
            Dim ftbinfo As FTBInfo = Nothing
            If FTBInfoList.ContainsCode("JEUI.ExtDesc" & No, ftbinfo) Then Len = ftbinfo.MaxLength
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        Len = Math.Max(50, Len)
        Return Len
    End Function

End Class
