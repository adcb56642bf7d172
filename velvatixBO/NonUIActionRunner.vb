Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.UsrMan
Imports velvatix.BO.LA
Imports velvatix.BO.PS
Imports velvatix.BO.SMS
Partial Public Class NonUIActionRunner
    ''' <summary>
    ''' The pipe separators let this string act as a regular-expression alternation that matches any
    ''' of these shortcut names in one test.
    ''' </summary>
    Public Const ImportUI As String = "Import|TransferIn|POI|PRHI|SOI|RQHI|JI|MI|ADHI|EAHI|WOI|UserForm|PBSFORM"
    ''' <summary>
    ''' Format text whose {0} is the action's shortcut name; it is logged whenever an action would
    ''' need a visible window or asks for user input.
    ''' </summary>
    Private Const uimsg As String = "Action '{0}' does not run in non ui mode. If you want to run it in non ui mode, set option show=N"

    ''' <summary>
    ''' Turns a stored command definition back into a URL-style command and sends it through the
    ''' dispatcher. ParseAndMergeParams combines the definition's own parameters with the supplied
    ''' ones, and the merged dictionary travels as related data. The table travels as the business
    ''' object, and the definition itself is attached. UpdateObjectsWithoutTemplate and
    ''' RunTemplateBaseCommand use this to hand their built tables to the next command.
    ''' </summary>
    Private Shared Sub LaunchLanletecCommand(ByVal info As CMDInfo, ByVal obj As DataTable, Optional ByVal params As Dictionary(Of String, String) = Nothing)
        Dim args As velvatixCmdArgs
        Dim command As String
        Dim dic As Dictionary(Of String, String)

        command = info.MyCommand
        dic = info.ParseAndMergeParams(params)
        args = New velvatixCmdArgs(command)
        args._RelatedData = dic
        args._bo = obj
        args._CMDInfo = info
        RunURLCommand(args)
    End Sub

    ''' <summary>
    ''' Public entry point: packs the command text, its argument, the window name and the optional
    ''' data object into one args object, then runs the private dispatcher.
    ''' </summary>
    Public Overloads Shared Sub RunURLCommand(ByVal cmd As String, ByVal arg As String, Optional ByVal pWindow As String = "", Optional ByVal obj As Object = Nothing)
        Dim velvatixArgs As velvatixCmdArgs = New velvatixCmdArgs(cmd, arg, pWindow, obj)
        RunURLCommand(velvatixArgs)
    End Sub

    ''' <summary>
    ''' Dispatches on the command's shortcut name. The If/ElseIf chain is tested in order and only
    ''' the first matching branch runs. Most patterns are anchored with ^ and $, so the whole
    ''' shortcut must equal the name and "runx" does not match "run". Actions that need a window, a
    ''' file picker or typed parameters are logged and skipped, never executed. Confirmation prompts
    ''' are treated as answered yes and are only written to the log.
    ''' </summary>
    Private Overloads Shared Sub RunURLCommand(ByVal velvatixArgs As velvatixCmdArgs)
        ' The machine name is written with every command, so log lines from different hosts can be
        ' told apart.
        TextLogger.Log("{1} - Run URL command {0}", velvatixArgs.UrlCommand, My.Computer.Name)


        Dim sc As String
        sc = velvatixArgs.ShortCut
        If sc.MatchesRegExp("^run$", True) Then
            RunExternalApplication(velvatixArgs.GetNonEmptyDictionary)
        ElseIf sc.MatchesRegExp("^docupload$", True) Then
            DocUpload(velvatixArgs)
        ElseIf sc.MatchesRegExp("^imgupload$", True) Then
            ImgUpload(velvatixArgs)
        ElseIf sc.MatchesRegExp("^mail$", True) Then
            ' Mail with a visible composer cannot run here. The method returns before the mail
            ' definition is even looked up.
            If velvatixArgs.ShowUI Then
                TextLogger.Log("Action Send mail with User interface does not run in non ui mode")
                Exit Sub
            End If
            ' The default parameter names the mail definition. Run receives the non-empty
            ' parameters and the attached table, and returns a result string that is logged
            ' through Alert.
            Dim ObjName As String = velvatixArgs.GetDefaultParameter
            Dim ddl As Mail.MCDInfo = Mail.MCDInfoList.GetMCDInfo(ObjName)
            Dim dt As DataTable = velvatixArgs.BO
            Dim result As String = ddl.Run(velvatixArgs.GetNonEmptyDictionary, dt)
            Alert(velvatixCmdArgs.NewTextAlert("Send SMS Result: {0}", result))
        ElseIf sc.MatchesRegExp("^sms$", True) Then
            ' Same lookup-and-run sequence as mail, but against the SMS definition list.
            Dim ObjName As String = velvatixArgs.GetDefaultParameter
            Dim ddl As SMDInfo = SMDInfoList.GetSMDInfo(ObjName)
            Dim dt As DataTable = velvatixArgs.BO
            Dim result As String = ddl.Run(velvatixArgs.GetNonEmptyDictionary, dt)
            Alert(velvatixCmdArgs.NewTextAlert("Send SMS Result: {0}", result))
        ElseIf sc.MatchesRegExp("^drill$", True) Then
            TextLogger.Log("Run Drilldown does not run in non UI mode: {0}", velvatixArgs.Dump)
        ElseIf sc.MatchesRegExp("^report$", True) Then
            '''''''''''''''''''''''''''''''''''''''''''''
            ' report is processed in run command action'
            '''''''''''''''''''''''''''''''''''''''''''''
            TextLogger.Log("Report Action does not run in non UI mode: {0}", velvatixArgs.Dump)
        ElseIf sc.MatchesRegExp("^EPI$", True) Then
            LaunchPayRollImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^arji$", True) Then
            TextLogger.Log("ARJI Action does not run in non UI mode: {0}", velvatixArgs.Dump)
        ElseIf sc.MatchesRegExp("^ji$", True) Then
            LaunchJImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^prhj$", True) Then
            ' The default parameter carries the held journal's number and is converted to an
            ' integer before posting.
            Dim HoldNumber As Integer = velvatixArgs.GetDefaultParameter.ToInteger
            Launch_Post_Rough_A_Held_Journal(HoldNumber, velvatixArgs.TriggerRefresh)
        ElseIf sc.MatchesRegExp("^phj$", True) Then
            Dim HoldNumber As Integer = velvatixArgs.GetDefaultParameter.ToInteger
            Launch_Post_A_Held_Journal(HoldNumber, velvatixArgs.TriggerRefresh)
        ElseIf sc.MatchesRegExp("^poi$", True) Then
            LaunchPOImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^woi$", True) Then
            LaunchWOImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^soi$", True) Then
            LaunchSOImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^PRHI$", True) Then
            LaunchPRHImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^RQHI$", True) Then
            LaunchRQHImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^ADHI$", True) Then
            LaunchADHImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^EAHI$", True) Then
            LaunchEAHImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^SINVI$", True) Then
            LaunchSINVImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^mi$", True) Then
            LaunchMImport(velvatixArgs)
        ElseIf sc.MatchesRegExp("^import$|^transferin$", True) Then
            ' Only a DataTable business object reaches RunTransferIn. Nothing else reaches it,
            ' including a master/detail set or no object at all; in that case a message is logged
            ' instead. The CMDInfo built from the command string gives RunTransferIn something to
            ' record the audit entry against.
            If TypeOf velvatixArgs.BO Is DataTable Then
                RunTransferIn(velvatixArgs.GetNonEmptyDictionary, velvatixArgs.BO, CMDInfo.GetDashboardCMDInfo(String.Empty, velvatixArgs.ToUrlCommandString(False)))
            Else
                Alert(velvatixCmdArgs.NewTextAlert("Datatable is empty"))
            End If
        ElseIf sc.MatchesRegExp("^delete$", True) Then
            Dim txt As String
            ' There is no one to answer a confirmation, so the request text is logged and
            ' processing carries on as if it were accepted.
            txt = velvatixArgs.GetConfirmationText
            If Not String.IsNullOrEmpty(txt) Then
                TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
            End If
            ' Delete returns a message, and Nz combines it with the configured acknowledgement
            ' message. Any non-empty text that results is logged.
            txt = DeleteCmd.Delete(velvatixArgs)
            If velvatixArgs.TriggerRefresh Then RefreshAfterRunCmd()
            txt = txt.Nz(velvatixArgs.GetAcknowledmentMsg)
            If Not String.IsNullOrEmpty(txt) Then sendmsg(txt)
        ElseIf sc.MatchesRegExp("^insertupdate$", True) Then
            ' A False return from InsertUpdate marks failure. The output variable then carries the
            ' text to log. On success the full argument dump is logged instead.
            If Not UpdateCmd.InsertUpdate(velvatixArgs) Then
                sendmsg(velvatixArgs.GetOutputVariable(Of String)())
            Else
                TextLogger.Log("insert update {0}", velvatixArgs.Dump)
            End If
        ElseIf sc.MatchesRegExp("^SQL$", True) Then
            ' The definition is fetched with the shortcut itself, "SQL", as its key. The attached
            ' business object is the script's data.
            Dim CInfo As CMDInfo = CMDInfo.GetSQLCMDInfo(sc)
            RunSqlScript(CInfo, velvatixArgs.BO)
            If velvatixArgs.TriggerRefresh Then RefreshAfterRunCmd()
        ElseIf sc.MatchesRegExp("RunCmd", True) Then
            Dim cmdid As String = velvatixArgs.GetDefaultParameter
            Dim data As DataTable = velvatixArgs.BO
            Dim Info As CMDInfo = Nothing
            ' ContainsCode fills Info through its ByRef argument. An unknown command id falls
            ' through silently with nothing logged. Closed and suspended commands are reported.
            ' Every other status is passed on, and LaunchOne later skips anything that is not
            ' Active.
            If CMDInfoList.ContainsCode(cmdid, Info) Then
                If Info.Status = DBStatus.Closed Then
                    Alert(velvatixCmdArgs.NewTextAlert("Selected Command is closed"))
                ElseIf Info.Status = DBStatus.Suspended Then
                    Alert(velvatixCmdArgs.NewTextAlert("Selected command is suspended"))
                Else
                    RunUserDefinedCommand(Info, velvatixArgs.GetNonEmptyDictionary, data)
                End If
            End If
        Else
            ' Any shortcut not recognised above, including ones that expect interactive parameter
            ' entry, is logged as unavailable in this mode.
            TextLogger.Log(uimsg, velvatixArgs.ShortCut) ' Non ui mode does not allow user params input
        End If
    End Sub

    ''' <summary>
    ''' Non-UI replacement for a message box: only the alert text is written to the log, and caption
    ''' and link are ignored.
    ''' </summary>
    Private Shared Sub Alert(ByVal msg As velvatixCmdArgs)
        TextLogger.Log(msg._AlertText)
    End Sub

    ''' <summary>
    ''' Logs the exception through the logger's exception overload.
    ''' </summary>
    Private Shared Sub sendmsg(ByVal ex As Exception)
        TextLogger.Log(ex)
    End Sub

    ''' <summary>
    ''' Plain-text counterpart used for results and refusals.
    ''' </summary>
    Private Shared Sub sendmsg(ByVal msg As String)
        TextLogger.Log(msg)
    End Sub

    ''' <summary>
    ''' Kept so branches can request a refresh as they would with a window. There is nothing to
    ''' refresh without a window, so the body is empty.
    ''' </summary>
    Private Shared Sub RefreshAfterRunCmd()
        ' do nothing in non ui mode
    End Sub

    ''' <summary>
    ''' Posts a held journal to the rough ledger if the current user holds the PostRough permission.
    ''' The balance is recalculated before posting, so the posted totals come from the current
    ''' lines. PostRough returns the new journal number n, and the result is built as an alert
    ''' linked to that journal, with localized text. For example, n = 57 logs the localized form of
    ''' "Held journal 57 has been posted". Any exception is logged rather than passed to the caller.
    ''' </summary>
    Private Shared Sub Launch_Post_Rough_A_Held_Journal(ByVal HoldNumber As Integer, ByVal triggerRefresh As Boolean)
        Try
            If Permission.isPermited("velvatix.BO.LA.J.PostRough") Then
                Dim hldJ As J = J.GetHoldJ(HoldNumber)
                hldJ.RecalculateBalance()
                Dim n As Integer = hldJ.PostRough(False)
                Dim args As velvatixCmdArgs = velvatixCmdArgs.NewArgsFromURLLink("lanletec://JQ?id=" & n)
                args.Caption = "Journal Posting"
                args._OriginalText = "Held journal {0} has been posted"
                args._AlertText = String.Format(ResStr(args._OriginalText), n)
                Alert(args)
            Else
                sendmsg("You can not post rough ledger journals")
                Exit Sub
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Full-ledger counterpart of the rough posting above. It uses a separate permission key and
    ''' logs the resulting number directly, without localizing it.
    ''' </summary>
    Private Shared Sub Launch_Post_A_Held_Journal(ByVal HoldNumber As Integer, ByVal triggerRefresh As Boolean)
        Try
            If Permission.isPermited("velvatix.BO.LA.J.Post") Then
                Dim hldJ As J = J.GetHoldJ(HoldNumber)
                hldJ.RecalculateBalance()
                Dim n As Integer = hldJ.Post(False)
                TextLogger.Log("Held journal {0} has been posted", n)
            Else
                sendmsg("You can not post ledger journals")
                Exit Sub
            End If
        Catch ex As Exception
            sendmsg(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts an external program named by the dictionary's default value. Every other entry with a
    ''' non-empty key, except "confirm", is appended in enumeration order as a command-line
    ''' argument. For example, values "a b" and "c" yield the argument string ` "a b" c`. Failures
    ''' to start the process are logged.
    ''' </summary>
    Private Shared Sub RunExternalApplication(ByVal dic As Dictionary(Of String, String), Optional ByVal NoConfirmation As Boolean = False)
        Try
            Dim program As String, params As String
            program = dic.DefaultValue
            ' With no program to run there is nothing to start, so the method reports the missing
            ' parameter and stops.
            If String.IsNullOrEmpty(program) Then
                Alert(velvatixCmdArgs.NewTextAlert("Command 'Run' requires at least one parameter - program to run"))
                Exit Sub
            End If
            ' The doubled backslash matches one literal backslash. Only the leading "My Documents"
            ' is replaced with the user's real documents folder, so the rest of the relative path
            ' is kept.
            If program.MatchesRegExp("^My Documents\\", True) Then
                program = Regex.Replace(program, "^My Documents", My.Computer.FileSystem.SpecialDirectories.MyDocuments)
            End If
            params = String.Empty
            For Each kv As KeyValuePair(Of String, String) In dic
                If Not (String.IsNullOrEmpty(kv.Key) OrElse kv.Key.MatchesRegExp("^confirm$", True)) Then
                    ' A value containing a space is wrapped in double quotes, so the started
                    ' process receives it as one argument rather than several.
                    If kv.Value.Contains(" ") Then
                        params += " """ & kv.Value & """"
                    Else
                        params += " " & kv.Value
                    End If
                End If
            Next
            ' Both branches start the program identically. The "confirm" key only adds a log line,
            ' because confirmations are always taken as yes here.
            If dic.ContainsKey("confirm") Then
                TextLogger.Log("In non ui mode all confirmation is Yes.")
                Process.Start(program, params)
                Alert(velvatixCmdArgs.NewTextAlert("Launching {0}", program))
            Else
                Process.Start(program, params)
                Alert(velvatixCmdArgs.NewTextAlert("Launching {0}", program))
            End If
        Catch ex As Exception
            sendmsg(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uploading needs the user to choose a file, so this mode only logs that the action was
    ''' skipped.
    ''' </summary>
    Private Shared Sub DocUpload(ByVal Arg As velvatixCmdArgs)
        TextLogger.Log("Action DocUpload is not run in non ui mode. It requires user to provide a file")
    End Sub

    ''' <summary>
    ''' Same reason as DocUpload: an image file has to be chosen by a person.
    ''' </summary>
    Private Shared Sub ImgUpload(ByVal Arg As velvatixCmdArgs)
        TextLogger.Log("Action ImageUpload is not run in non ui mode. It requires user to provide a file")
    End Sub

    ''' <summary>
    ''' Imports reference data from a table. A missing table is reported, and the "ute" option is
    ''' refused. When auditing is enabled for the CMD class, the data is first logged: as XML
    ''' against the command definition when one is given, otherwise through ALOG. The import itself
    ''' runs only when "show" asks for no UI.
    ''' </summary>
    Private Shared Sub RunTransferIn(ByVal dic As Dictionary(Of String, String), ByVal importData As DataTable, Optional ByVal info As CMDInfo = Nothing)
        If (importData IsNot Nothing) Then
            If (dic.ContainsKey("ute")) Then
                TextLogger.Log("Action 'ute' does not run in non ui mode")
            Else
                Dim impObjName As String = dic.DefaultValue
                If AuditList.Audit(GetType(CMD).ToClassSchemaName) Then
                    If info IsNot Nothing Then
                        info.Log(OBJ2XML.DoConvert(importData).ToString)

                    Else
                        ALOG.Log(importData, "TransferIn", "", Nothing)
                    End If
                End If

                ' The "show" test is unanchored, so any value containing N or 0, such as "No" or
                ' "10", selects the batch import. A missing "show" key leads to the UI-only
                ' message.
                If dic.ContainsKey("show") AndAlso dic("show").MatchesRegExp("N|0", True) Then
                    Dim txt As String = String.Empty
                    If dic.ContainsKey("pfconfirmation") Then
                        txt = dic("pfconfirmation")
                        TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                    End If
                    ' Import returns the number of records written. Form flagging runs only after
                    ' the import returns, and the count and object name fill the localized
                    ' summary.
                    Dim count As Integer = RefDataImporter.Import(impObjName, importData, dic)
                    RunFormFlaggingAfterPosting(dic)
                    Dim msg As String = String.Format(ResStr("{0} records of type {1} has been imported"), count, impObjName)
                    TextLogger.Log(msg)
                Else
                    TextLogger.Log(uimsg, "TIUI") ' do not run import ui in batch mode
                End If
            End If
        Else
            sendmsg(ResStr("Datatable is empty"))
        End If
    End Sub

    ''' <summary>
    ''' Imports payroll revisions from a DataTable and posts them. PostRevision's return value is
    ''' what gets logged. The data check sits inside the non-UI branch, so a UI request is reported
    ''' even when no data was sent.
    ''' </summary>
    Private Shared Sub LaunchPayRollImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If Not velvatixArg.ShowUI Then
            If data Is Nothing Then BusinessRuleStop("Source data table is empty")
            Try
                Dim dtSource As DataTable = data
                Dim wk As HR.EPRList = HR.EPRList.Import(dtSource)
                Dim count As Integer = wk.Count
                Dim rc As Integer = wk.PostRevision
                RunFormFlaggingAfterPosting(dic)
                TextLogger.Log(CStr(rc))
            Catch ex As Exception
                TextLogger.Log(ex)
                TextLogger.Flush()
            End Try
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut)
        End If
    End Sub

    ''' <summary>
    ''' Imports a journal from the attached data and then posts, rough-posts or holds it. Which one
    ''' happens depends on the ledger's rough mode and the post/hold/rough options. The target
    ''' ledger is checked against the option before anything is posted. Invalid or empty journals
    ''' are not posted and must be handled with a visible window instead.
    ''' </summary>
    Private Shared Sub LaunchJImport(ByVal velvatixArg As velvatixCmdArgs)
        velvatixArg.IsUCPart = True
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If Not velvatixArg.ShowUI Then
            If data Is Nothing Then BusinessRuleStop("Source data table is empty")

            ' The action defaults to PostRough, and becomes Post when the ledger's rough mode
            ' converts to 0. The option tests that follow override it in order post, hold, rough,
            ' so the last one set wins. For example, post=Y with rough=1 gives PostRough, and
            ' hold=Y alone gives Hold. The patterns are unanchored, so "yes" also counts.
            Dim action As String = "PostRough"
            If ToInteger(LDInfo.GetLDInfo.RoughMode) = 0 Then action = "Post"
            If dic.ContainsKey("post") AndAlso dic("post").MatchesRegExp("y|1", True) Then action = "Post"
            If dic.ContainsKey("hold") AndAlso dic("hold").MatchesRegExp("y|1", True) Then action = "Hold"
            If dic.ContainsKey("rough") AndAlso dic("rough").MatchesRegExp("y|1", True) Then action = "PostRough"
            Dim shrink As Boolean = False
            ' The "shrink" option is passed straight to JI.Import as a flag.
            If dic.ContainsKey("shrink") AndAlso dic("shrink").MatchesRegExp("y|1", True) Then shrink = True
            Dim wk As JI = JI.Import(data, shrink)

            ' A held journal can be kept for any ledger, but posting requires a non-blank "ledger"
            ' option to match the journal's LDG after trimming and upper-casing. For example, " ab
            ' " becomes "AB" and must equal wk.LDG exactly.
            If action <> "Hold" AndAlso dic.ContainsKey("ledger") AndAlso Not String.IsNullOrEmpty(dic("ledger").Trim) AndAlso dic("ledger").Trim.ToUpper <> wk.LDG Then
                BusinessRuleStop(ResStr("Journal is targeted for Ledger {0}. You can not post it to current ledger {1}"), dic("ledger"), wk.LDG)
            End If
            ' Both validity and at least one line are required, so an empty import falls into the
            ' "not valid" message.
            If wk.IsValid AndAlso wk.Count > 0 Then
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim rc As Integer
                Dim count As String
                Select Case action
                    Case "PostRough", "Post"
                        If action = "Post" Then
                            rc = wk.Post()
                        Else
                            rc = wk.PostRough()
                        End If
                        RunFormFlaggingAfterPosting(dic)
                        ' JPOSTED and JHeld are resource keys whose localized text takes the
                        ' returned number as {0}.
                        count = String.Format(ResStr("JPOSTED"), rc)
                        TextLogger.Log(count)
                    Case "Hold"
                        rc = wk.Hold
                        RunFormFlaggingAfterPosting(dic)
                        Dim msg As String = String.Format(ResStr("JHeld"), rc)
                        TextLogger.Log(msg)
                End Select
            Else
                TextLogger.Log(ResStr("Journal is not valid, run in visible mode"))
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Imports stock movements and either posts them or holds them, depending on the "hold" option.
    ''' Here the data check runs before the UI check, so a missing table is reported even for UI
    ''' requests. GetValueByKey supplies an empty string when "hold" is absent, which never matches,
    ''' so posting is the default.
    ''' </summary>
    Private Shared Sub LaunchMImport(ByVal velvatixArg As velvatixCmdArgs)
        velvatixArg.IsUCPart = True
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If data Is Nothing Then BusinessRuleStop("Source data table is empty")
        If Not velvatixArg.ShowUI Then
            Dim action As String = "Post"
            If dic.GetValueByKey("hold", String.Empty).MatchesRegExp("y|1", True) Then action = "Hold"
            Dim wk As PI.MI = PI.MI.Import(data)
            If wk.IsValid AndAlso wk.Count > 0 Then
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim res As String = String.Empty
                If action = "Post" Then
                    ' PostRevision and Hold both return an object whose BatchNo identifies the
                    ' batch. That batch number is what gets reported.
                    Dim rc As Object = wk.PostRevision.BatchNo
                    RunFormFlaggingAfterPosting(dic)
                    res = String.Format(ResStr("Movement posted with batch# {0}"), rc)
                    TextLogger.Log(res)
                ElseIf action = "Hold" Then
                    Dim rc As String = wk.Hold.BatchNo
                    RunFormFlaggingAfterPosting(dic)
                    res = String.Format(ResStr("Movement posted with batch# {0}"), rc)
                    TextLogger.Log(res)
                End If
                TextLogger.Log(res)
            Else
                TextLogger.Log(ResStr("Movement is not valid, run in visible mode"))
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Imports work orders from a master/detail set, with the "mode" option defaulting to "I". The
    ''' business object is converted implicitly to MasterDetailSet, so it must be one. All orders
    ''' are checked before any is saved, and a single invalid order stops the whole batch.
    ''' </summary>
    Private Shared Sub LaunchWOImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If data Is Nothing Then BusinessRuleStop("Source data table is empty")
        If Not velvatixArg.ShowUI Then
            Dim msd As MasterDetailSet = data
            Dim mode As String = velvatixArg.GetValueByKey("mode", "I")
            Dim wo As EAM.WOList = EAM.WO.ImportFromDataTable(msd, mode)
            Dim bNotValid As Boolean
            ' The loop stops at the first invalid order, because one is enough to reject the
            ' batch.
            For Each o As EAM.WO In wo
                If Not o.IsValid Then bNotValid = True : Exit For
            Next
            If bNotValid Then
                TextLogger.Log(ResStr("WO is not valid, run in visible mode"))
            Else
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                ' PostRevision returns the saved ids, which are joined with commas. For example,
                ' {"W1","W2"} gives "WO W1,W2 has been saved".
                Dim ids As List(Of String) = wo.PostRevision
                RunFormFlaggingAfterPosting(dic)
                Dim msg As String
                msg = String.Format(ResStr("WO {0} has been saved"), String.Join(",", ids.ToArray))
                TextLogger.Log(msg)
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Purchase-order version of the same import pattern: master and detail tables are passed
    ''' separately, validity is checked for all, then everything is posted. Form flagging runs only
    ''' after posting succeeds.
    ''' </summary>
    Private Shared Sub LaunchPOImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If data Is Nothing Then BusinessRuleStop("Source data table is empty")
        If Not velvatixArg.ShowUI Then
            Dim msd As MasterDetailSet = data
            Dim ph As PO.POHList = PO.POH.ImportFromDataTable(msd._master, msd._detail)
            Dim bNotValid As Boolean
            For Each po As PO.POH In ph
                If Not po.IsValid Then bNotValid = True : Exit For
            Next
            If bNotValid Then
                TextLogger.Log(ResStr("PO is not valid, run in visible mode"))
            Else
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim ids As List(Of String) = ph.PostRevision
                RunFormFlaggingAfterPosting(dic)
                Dim msg As String
                msg = String.Format(ResStr("PO {0} has been posted"), String.Join(",", ids.ToArray))
                TextLogger.Log(msg)
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Sales-order version of the same pattern. The loop variable name is reused from the
    ''' purchase-order code, but it iterates sales-order headers.
    ''' </summary>
    Private Shared Sub LaunchSOImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If data Is Nothing Then BusinessRuleStop("Source data table is empty")
        If Not velvatixArg.ShowUI Then
            Dim msd As MasterDetailSet = data
            Dim ph As SO.SOHList = SO.SOH.ImportFromDataTable(msd._master, msd._detail)
            Dim bNotValid As Boolean
            For Each po As SO.SOH In ph
                If Not po.IsValid Then bNotValid = True : Exit For
            Next
            If bNotValid Then
                TextLogger.Log(ResStr("SO is not valid, run in visible mode"))
            Else
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim ids As List(Of String) = ph.PostRevision
                RunFormFlaggingAfterPosting(dic)
                Dim msg As String
                msg = String.Format(ResStr("SO {0} has been posted"), String.Join(",", ids.ToArray))
                TextLogger.Log(msg)
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Purchase-request version of the same validate-all-then-post pattern.
    ''' </summary>
    Private Shared Sub LaunchPRHImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If data Is Nothing Then BusinessRuleStop("Source data table is empty")
        If Not velvatixArg.ShowUI Then
            Dim msd As MasterDetailSet = data
            Dim prh As PO.PRHList = PO.PRH.ImportFromDataTable(msd._master, msd._detail)
            Dim bNotValid As Boolean
            For Each o As PO.PRH In prh
                If Not o.IsValid Then bNotValid = True : Exit For
            Next
            If bNotValid Then
                TextLogger.Log(ResStr("PR is not valid, run in visible mode"))
            Else
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim ids As List(Of String) = prh.PostRevision
                RunFormFlaggingAfterPosting(dic)
                Dim msg As String
                msg = String.Format(ResStr("PR {0} has been posted"), String.Join(",", ids.ToArray))
                TextLogger.Log(msg)
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Quotation version of the pattern. The data check sits inside the non-UI branch here, so UI
    ''' requests are reported before data is examined.
    ''' </summary>
    Private Shared Sub LaunchRQHImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If Not velvatixArg.ShowUI Then
            If data Is Nothing Then BusinessRuleStop("Source data table is empty")
            Dim msd As MasterDetailSet = data
            Dim qh As PO.RQHList = PO.RQH.ImportFromDataTable(msd._master, msd._detail)
            Dim bNotValid As Boolean
            For Each o As PO.RQH In qh
                If Not o.IsValid Then bNotValid = True : Exit For
            Next
            If bNotValid Then
                TextLogger.Log(ResStr("Quotation is not valid, run in visible mode"))
            Else
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim ids As List(Of String) = qh.PostRevision
                RunFormFlaggingAfterPosting(dic)
                Dim msg As String
                msg = String.Format(ResStr("Quotation {0} has been posted"), String.Join(",", ids.ToArray))
                TextLogger.Log(msg)
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Advance version of the pattern, building HR advance headers from the master/detail tables.
    ''' </summary>
    Private Shared Sub LaunchADHImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If data Is Nothing Then BusinessRuleStop("Source data table is empty")
        If Not velvatixArg.ShowUI Then
            Dim msd As MasterDetailSet = data
            Dim h As HR.ADHList = HR.ADH.ImportFromDataTable(msd._master, msd._detail)
            Dim bNotValid As Boolean
            For Each o As HR.ADH In h
                If Not o.IsValid Then bNotValid = True : Exit For
            Next
            If bNotValid Then
                TextLogger.Log(ResStr("Advance is not valid, run in visible mode"))
            Else
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim ids As List(Of String) = h.PostRevision
                RunFormFlaggingAfterPosting(dic)
                Dim msg As String
                msg = String.Format(ResStr("Advance {0} has been posted"), String.Join(",", ids.ToArray))
                TextLogger.Log(msg)
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Appraisal version of the same master/detail import pattern.
    ''' </summary>
    Private Shared Sub LaunchEAHImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If data Is Nothing Then BusinessRuleStop("Source data table is empty")
        If Not velvatixArg.ShowUI Then
            Dim msd As MasterDetailSet = data
            Dim eah As HR.EAHList = HR.EAH.ImportFromDataTable(msd._master, msd._detail)
            Dim bNotValid As Boolean
            For Each o As HR.EAH In eah
                If Not o.IsValid Then bNotValid = True : Exit For
            Next
            If bNotValid Then
                TextLogger.Log(ResStr("Advance is not valid, run in visible mode"))
            Else
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim ids As List(Of String) = eah.PostRevision
                RunFormFlaggingAfterPosting(dic)
                Dim msg As String
                msg = String.Format(ResStr("Appraisal {0} has been posted"), String.Join(",", ids.ToArray))
                TextLogger.Log(msg)
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Sales-invoice version of the pattern. Ids returned by PostRevision are comma-joined into the
    ''' logged message.
    ''' </summary>
    Private Shared Sub LaunchSINVImport(ByVal velvatixArg As velvatixCmdArgs)
        Dim dic As Dictionary(Of String, String) = velvatixArg.GetDictionary
        Dim data As Object = velvatixArg.BO
        Dim triggerRefresh As Boolean = velvatixArg.TriggerRefresh
        If data Is Nothing Then BusinessRuleStop("Source data table is empty")
        If Not velvatixArg.ShowUI Then
            Dim msd As MasterDetailSet = data
            Dim sinv As RE.SINVList = RE.SINV.ImportFromDataTable(msd._master, msd._detail)
            Dim bNotValid As Boolean
            For Each o As RE.SINV In sinv
                If Not o.IsValid Then bNotValid = True : Exit For
            Next
            If bNotValid Then
                TextLogger.Log(ResStr("Sales Invoice is not valid, run in visible mode"))
            Else
                Dim txt As String
                txt = velvatixArg.GetConfirmationText
                If Not String.IsNullOrEmpty(txt) Then
                    TextLogger.Log("non ui mode say yes to confirmation request {0}", txt)
                End If
                Dim ids As List(Of String) = sinv.PostRevision
                RunFormFlaggingAfterPosting(dic)
                Dim msg As String
                msg = String.Format(ResStr("Sales Invocie {0} has been posted"), String.Join(",", ids.ToArray))
                TextLogger.Log(msg)
            End If
        Else
            TextLogger.Log(uimsg, velvatixArg.ShortCut) ' do not run import ui in batch mode
        End If
    End Sub

    ''' <summary>
    ''' Marks a record of a user form as processed once the posting it fed has gone through. All
    ''' three keys, "pfaction", "pbformcode" and "pfdataid", must be present. If any one is missing,
    ''' or the form code and action have no matching definition, nothing happens. The data id is
    ''' converted to an integer before marking.
    ''' </summary>
    Private Shared Sub RunFormFlaggingAfterPosting(Optional ByVal thedic As Dictionary(Of String, String) = Nothing)
        If Not thedic Is Nothing Then
            Dim pfaction As String = Nothing
            Dim velvatix_form_code As String = Nothing
            Dim dataid As String = Nothing

            If thedic.ContainsKey("pfaction") Then
                pfaction = thedic.Item("pfaction")
            Else
                Exit Sub
            End If
            If thedic.ContainsKey("pbformcode") Then
                velvatix_form_code = thedic.Item("pbformcode")
            Else
                Exit Sub
            End If
            If thedic.ContainsKey("pfdataid") Then
                dataid = thedic.Item("pfdataid")
            Else
                Exit Sub
            End If
            Dim PFA As PFAInfo = Nothing
            If PFAInfoList.ContainsCode(velvatix_form_code, pfaction, PFA) Then
                PFA.MarkingPFD(dataid.ToInteger)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Run Command not assigned to any userform in non UI mode.
    ''' </summary>
    Private Shared Sub RunUserDefinedCommand(ByVal Info As CMDInfo, ByVal params As Dictionary(Of String, String), ByVal data As DataTable)
        ' A command with an empty CmdSequence acts as a group. Its sub-commands are run in list
        ' order, and one dictionary produced by CloneDic is passed to each in turn. A command with
        ' a sequence runs by itself. An exception in any step is logged and also stops the
        ' remaining sub-commands, because the loop is inside the Try.
        Try
            If Info Is Nothing OrElse String.IsNullOrEmpty(Info.CmdId) Then Exit Sub
            If String.IsNullOrEmpty(Info.CmdSequence) Then
                Dim coll As List(Of CMDInfo) = CMDInfoList.GetSubCMDInfos(Info.CmdId)
                Dim dic As Dictionary(Of String, String) = params.CloneDic
                For Each cmd As CMDInfo In coll
                    LaunchOne(cmd, dic, data)
                Next
            Else
                LaunchOne(Info, params, data)
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one stored command, and only when its status is Active. Update/Amend builds its data
    ''' from parameters, Mail sends directly, and Params (interactive entry) is refused. Anything
    ''' else goes through its template if one is set. Without a template the command is only logged.
    ''' </summary>
    Private Shared Sub LaunchOne(ByVal Info As CMDInfo, ByRef params As Dictionary(Of String, String), ByVal data As DataTable)
        If Info.Status <> DBStatus.Active Then Exit Sub
        Dim cmd As String = Info.MyCommand
        If cmd.MatchesRegExp("^Update$|^Amend$", True) Then
            UpdateObjectsWithoutTemplate(Info, params)
        ElseIf cmd.MatchesRegExp("^Mail$", True) Then
            GenerateMailDDB(Info, params, data)
        ElseIf cmd.MatchesRegExp("^Params$", True) Then
            TextLogger.Log("Command Params is not supported in non ui mode")
        Else 'Template Base
            If Not String.IsNullOrEmpty(Info.Template) Then
                ' With no data, a placeholder dataset from DataSetFactory stands in, so the
                ' template step still has a source.
                If data Is Nothing Then
                    RunTemplateBaseCommand(Info, DataSetFactory.GetFakeDataset, params)
                Else
                    ' A blank table name is given a fixed placeholder before the table is wrapped
                    ' in a list, so the template step always receives a named table.
                    If String.IsNullOrEmpty(data.TableName) Then data.TableName = "TableNameNotDefined"
                    Dim wp As List(Of DataTable) = New List(Of DataTable)
                    wp.Add(data)
                    RunTemplateBaseCommand(Info, wp, params)
                End If
            Else
                RunNonTemplateBasedCommand(Info, params)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a one-row table from the command's own parameters and runs the command on it. Each
    ''' merged parameter becomes a string column whose default value fills the single row. Bracketed
    ''' placeholders are filled from the caller's parameters, and P-number tokens are substituted
    ''' directly. The row is then handed to the command and to the command's mail step.
    ''' </summary>
    Private Shared Sub UpdateObjectsWithoutTemplate(ByVal Info As CMDInfo, ByVal params As Dictionary(Of String, String))
        Dim cmd As String = Info.MyCommand
        Dim splitedParams As Dictionary(Of String, String)

        ' Create 1 row data table
        Dim ExtraData As New Dictionary(Of String, String)
        If Not params Is Nothing Then
            For Each kv As KeyValuePair(Of String, String) In params
                ExtraData.Add(kv.Key, kv.Value)
            Next
        End If

        ' Commands that need typed input cannot be answered here, so the command is abandoned
        ' before any table is built.
        If Info.NeedToAskUser Then
            TextLogger.Log("In non ui mode. User can not enter required parameters to command '{0}'. Cancel command", Info.Descriptn)
            Exit Sub
        End If

        Dim dt As DataTable = New DataTable()
        ' The table is named after the leaf of the command's context, and the command uses that
        ' name for its data.
        dt.TableName = Info.CmdContext.Leaf
        splitedParams = Info.ParseAndMergeParams(Nothing)
        For Each kv As KeyValuePair(Of String, String) In splitedParams
            Dim value As String = kv.Value
            ' The pattern matches a bracketed name without nested brackets, such as
            ' "[CustomerId]". DecorateWithDictionary fills such names from the caller's
            ' parameters.
            If value.MatchesRegExp("\[[^\[\]]+\]", True) Then
                Dim dc As New DataColumn(kv.Key, GetType(String))
                dc.DefaultValue = kv.Value.DecorateWithDictionary(ExtraData, False, "")
                dt.Columns.Add(dc)
            ElseIf value.MatchesRegExp("P10|P[0-9]", True) Then
                Dim coll As MatchCollection
                coll = Regex.Matches(value, "P10|P[0-9]")
                Dim dc As New DataColumn(kv.Key, GetType(String))
                Dim v As String = value
                Dim replaced As Boolean = False
                ' Matches are replaced from last to first, so substituting a value of a different
                ' length never shifts the Index of a match still to be handled. For example,
                ' "P1-P2" with P1="A" and P2="BB" becomes "P1-BB" and then "A-BB".
                For i As Integer = coll.Count - 1 To 0 Step -1
                    Dim m As Match = coll(i)
                    ' The token is upper-cased before the lookup. ExtraData uses the default
                    ' comparer, so the parameter must be keyed exactly "P1", "P10" and so on.
                    If ExtraData.ContainsKey(m.Value.ToUpper) Then
                        v = v.Remove(m.Index, m.Length).Insert(m.Index, ExtraData(m.Value.ToUpper))
                        replaced = True
                    End If
                Next
                ' Trimming happens only after a substitution, so an unmatched value keeps its
                ' original spacing.
                If replaced Then v = v.Trim
                dc.DefaultValue = v
                dt.Columns.Add(dc)
            Else
                Dim dc As New DataColumn(kv.Key, GetType(String))
                dc.DefaultValue = kv.Value
                dt.Columns.Add(dc)
            End If
        Next
        ' The row is created after every column exists, so it takes each column's default value
        ' and becomes the single data row.
        Dim row As DataRow = dt.NewRow()
        dt.Rows.Add(row)

        ' The same parameters and table go first to the command itself and then to its mail step.
        LaunchLanletecCommand(Info, dt, ExtraData)
        Info.SendMail_DataTable(ExtraData, dt)
    End Sub

    ''' <summary>
    ''' Commands with neither a template nor a special name are not run in this mode; only their
    ''' text is logged.
    ''' </summary>
    Private Shared Sub RunNonTemplateBasedCommand(ByVal Info As CMDInfo, ByVal params As Dictionary(Of String, String))
        TextLogger.Log("user command is not supposed to run in non ui mode. command {0}", Info.CmdText)
    End Sub

    ''' <summary>
    ''' Sends the command's mail profile with the given parameters and table, unless the command
    ''' needs typed input. A successful run logs a completion message. Any exception is written to
    ''' the log.
    ''' </summary>
    Private Shared Sub GenerateMailDDB(ByVal Info As CMDInfo, ByVal params As Dictionary(Of String, String), ByVal data As DataTable, Optional ByVal nonDialog As Boolean = False)
        Try
            Dim newParams As Dictionary(Of String, String) = params

            If Info.NeedToAskUser Then
                TextLogger.Log("In non ui mode. User can not enter required parameters to command '{0}'. Cancel command", Info.Descriptn)
                Exit Sub
            End If
            Info.SendMail_DataTable(newParams, data)
            sendmsg(ResStr("Complete running Mail profile"))
        Catch ex As Exception
            TextLogger.Log(ex)
            sendmsg(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a list of objects into a table through List2Table and names it after the command's
    ''' context leaf. It then continues with the table-list overload.
    ''' </summary>
    Private Shared Sub RunTemplateBaseCommand(ByVal Info As CMDInfo, ByVal data As List(Of Object), Optional ByVal params As Dictionary(Of String, String) = Nothing)
        Dim sourceData As DataTable
        sourceData = List2Table.CreateTable(data, String.Empty)
        sourceData.TableName = Info.CmdContext.Leaf

        Dim coll As List(Of DataTable) = New List(Of DataTable)
        coll.Add(sourceData)
        RunTemplateBaseCommand(Info, coll, params)
    End Sub

    ''' <summary>
    ''' Fills the command's template with the source tables and hands the resulting table to the
    ''' command itself. That sends it back through the dispatcher, so one command can feed the next.
    ''' The run stops first if the command needs typed input or saves a report, since neither can
    ''' happen without a window. A command with no command text is logged instead of launched.
    ''' </summary>
    Private Shared Sub RunTemplateBaseCommand(ByVal Info As CMDInfo, ByVal SourceData As List(Of DataTable), Optional ByVal params As Dictionary(Of String, String) = Nothing)
        Dim template As String = Info.GetTemplateName
        Dim Extradata As Dictionary(Of String, String) = New Dictionary(Of String, String)
        If Not params Is Nothing Then
            For Each kv As KeyValuePair(Of String, String) In params
                Extradata.Add(kv.Key, kv.Value)
            Next
        End If

        If Info.NeedToAskUser Then
            TextLogger.Log("In non ui mode. User can not enter required parameters to command '{0}'. Cancel command", Info.Descriptn)
            Exit Sub
        End If

        If Info.SaveReport Then
            TextLogger.Log("Report output does not run in non ui mode. cmd {0}", Info.CmdText)
            Exit Sub
        End If
        ' FlexcelTransformer applies the named template and name range to the sources, and
        ' ExtraData supplies the values for parameters. The result is the table that the next
        ' command receives.
        Dim dt As DataTable = FlexcelTransformer.Transform(SourceData, template, Info.NameRange, Extradata)
        If String.IsNullOrEmpty(Info.CmdText) Then
            TextLogger.Log("Report output does not run in non ui mode {0}", Info.CmdText)
        Else
            LaunchLanletecCommand(Info, dt, Extradata)
        End If
    End Sub

End Class
