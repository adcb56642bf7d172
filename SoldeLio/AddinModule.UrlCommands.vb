' Turns URL-style command strings, optionally with a data object, into actions in the add-in:
' opening UI parts, importing tables, uploading the active workbook, toggling modes or running
' user-defined commands. RunURLCommand decodes and parses the argument into a parameter
' dictionary, then picks one branch by matching the command name against patterns in a fixed
' order. Most branches end in SendCmd, which resolves a UI part through FindPart's chain of
' factories and shows it in a hosting form. When a refresh is requested, RefreshUICallBack is
' attached as the form-closing handler, so Excel recalculates once that form closes. User-defined
' commands run through RunUserDefinedCommand and LaunchOne.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports velvatix.Helper
Imports velvatix.UI
Imports System.Web
Imports velvatix.BO
Imports VELSARIA.ConfirmDialog

Imports velvatix.Helper.TemplateForms

Partial Public Class AddinModule
    Inherits ADXAddinModule


    ''' <summary>
    ''' The branch order matters: the command patterns are tested before pWindow, so a "popup" or
    ''' "dialog" pWindow only takes effect for commands that match none of the earlier patterns.
    ''' Several patterns are unanchored, so for example any command containing "DDB" takes the first
    ''' branch.
    ''' </summary>
    Friend Sub RunURLCommand(ByVal cmd As String, ByVal arg As String, Optional ByVal pWindow As String = "", Optional ByVal obj As Object = Nothing)
        ' Arguments beginning with "H4sIA" are passed on without URL decoding; every other
        ' argument is URL-decoded before it is split.
        If Not arg.StartsWith("H4sIA") Then
            arg = HttpUtility.UrlDecode(arg)
        End If

        Dim para As Dictionary(Of String, String) = arg.SplitToParaDic(True)

        ' Whenever the dictionary is non-empty, the empty key is made to hold the first parsed
        ' value. Later branches can then read para(String.Empty) as the default argument, e.g.
        ' "id=5" also gives para("") = "5".
        If Not para.ContainsKey(String.Empty) AndAlso para.Count > 0 Then
            para.Add(String.Empty, para.Values(0))
        End If

        para = EvaluateDic(para)

        Dim doRefresh As Boolean = False

        ' At this point a refresh needs both a true-like "refresh" value and a "window" key. The
        ' mail branch checks again after it has added "window" itself.
        If para.ContainsKey("refresh") AndAlso para("refresh").MatchesRegExp("Y|1|True", True) AndAlso para.ContainsKey("window") Then
            doRefresh = True
        End If

        Dim dbCode As String
        Dim Key As String

        Dim param As velvatixCmdArgs

        If cmd.MatchesRegExp("DDB|DDBUI", True) Then
            ' Without any window hint, the DDB is built and shown in place. Otherwise, further
            ' down, it is sent as a command carrying a window setting.
            If Not pWindow.MatchesRegExp("dialog|2", True) AndAlso Not para.ContainsKey("dialog") AndAlso Not para.ContainsKey("popup") AndAlso Not para.ContainsKey("window") Then
                Key = String.Empty
                ' The key comes from "id" if present, otherwise from the default (empty) key,
                ' otherwise from the first entry.
                If para.ContainsKey("id") Then
                    Key = para("id")
                ElseIf para.ContainsKey(String.Empty) Then
                    Key = para(String.Empty)
                Else
                    Key = para.ToList(0).Value
                End If
                ' The database code defaults to the current business unit unless the "db"
                ' parameter overrides it.
                dbCode = Context.CurrentBECode()
                If para.ContainsKey("db") Then
                    dbCode = para("db")
                End If
                ' Nothing is shown when no DDB exists for that database and key.
                If Gadget.DDB.Exists(dbCode, Key) Then
                    Dim DDB = Gadget.DDB.GetDDB(Key, dbCode)

                    For Each p In para
                        ' Only parameters named P0-P9, L0-L9 or P10 are copied onto the DDB. The
                        ' upper-cased key is used as the property name, so "p3=x" sets property
                        ' P3.
                        If p.Key.MatchesRegExp("^P10$|^[P,L][0-9]$", True) Then
                            Csla.Data.DataMapper.SetPropertyValue(DDB, p.Key.ToUpper, para(p.Key))
                        End If
                    Next

                    Dim MyDDBUI As velvatix.UI.Gadget.DDBUI = velvatix.UI.UIPartFactory.GetPart("DDB", New velvatixCmdArgs With {._bo = DDB})
                    PartHostingForm.ShowPartForm(MyDDBUI, True)
                End If


            Else
                param = New velvatixCmdArgs With {._shortCut = "DDB", ._RelatedData = para}

                ' An explicit "window" value wins. Failing that, dialog=Y/1 gives "dialog", then
                ' popup=Y/1 gives "popup"; otherwise no window is set.
                If para.ContainsKey("window") Then
                    param._window = para("window")
                ElseIf para.ContainsKey("dialog") AndAlso para("dialog").MatchesRegExp("Y|1", True) Then
                    param._window = "dialog"
                ElseIf para.ContainsKey("popup") AndAlso para("popup").MatchesRegExp("Y|1", True) Then
                    param._window = "popup"
                End If

                If doRefresh Then
                    SendCmd(param, AddressOf RefreshUICallBack)
                Else
                    SendCmd(param)
                End If

            End If
        ElseIf cmd.MatchesRegExp("^refresh$", True) Then
            ' Clears the cached data and resets the global parameters, then leaves without opening
            ' any UI.
            CD.InvalidateCache()
            CD.SetGlobalParameters("")
            Exit Sub
        ElseIf cmd.MatchesRegExp("^mail$", True) Then
            If para Is Nothing Then
                para = New Dictionary(Of String, String)
            End If
            ' The default argument doubles as the mail type when no explicit "type" is given.
            If Not para.ContainsKey("type") AndAlso para.ContainsKey(String.Empty) Then
                para.Add("type", para(String.Empty))
            End If
            ' Mail always opens in a window, because window "1" is added when missing.
            If Not para.ContainsKey("window") Then
                para.Add("window", "1")
            End If

            ' The refresh test is repeated here without the window requirement, since the window
            ' key was only just guaranteed above.
            If para.ContainsKey("refresh") AndAlso para("refresh").MatchesRegExp("Y|1|True", True) Then
                doRefresh = True
            End If


            If doRefresh Then
                SendCmd(New velvatixCmdArgs With {._shortCut = "MSGO", ._RelatedData = para}, AddressOf RefreshUICallBack)
            Else
                SendCmd(New velvatixCmdArgs With {._shortCut = "MSGO", ._RelatedData = para})
            End If


        ElseIf cmd.MatchesRegExp("^run$", True) Then
        ElseIf cmd.MatchesRegExp("^drill$", True) Then
            RunDrillDown(para)
        ElseIf cmd.MatchesRegExp("^report$", True) Then
            RunReport(para)
        ElseIf cmd.MatchesRegExp("^payroll$|^EPI$", True) Then
            ' show=N/0 imports the supplied table directly with no UI. E.g. 10 rows of which 8
            ' post gives "8/10 records has been imported", shown in a dialog and then sent as a
            ' message.
            If para.ContainsKey("show") AndAlso para("show").MatchesRegExp("N|0", True) Then
                Dim dt As DataTable = obj
                Dim lst = HR.EPRList.Import(dt)
                Dim total As Integer = lst.Count
                Dim saved As Integer = lst.PostRevision
                Dim textInfo As String = String.Format("{0}/{1} records has been imported", saved, total)
                ConfirmDialog.Confirm(textInfo)
                If doRefresh Then
                    RefreshUIPart()
                End If
                SendMsg(textInfo)
            Else
                ' With any other "show" value, the table is handed to the EPI part for interactive
                ' handling.
                If doRefresh Then
                    SendCmd(New velvatixCmdArgs With {._shortCut = "EPI", ._bo = obj}, AddressOf RefreshUICallBack)
                Else
                    SendCmd(New velvatixCmdArgs With {._shortCut = "EPI", ._bo = obj})
                End If
            End If
        ElseIf cmd.MatchesRegExp("^arji$", True) Then
            If doRefresh Then
                SendCmd(New velvatixCmdArgs With {._shortCut = "ARJIUI", ._bo = obj}, AddressOf RefreshUICallBack)
            Else
                SendCmd(New velvatixCmdArgs With {._shortCut = "ARJIUI", ._bo = obj})
            End If
            ' After the part is shown, each distinct Treference value of the table is collected,
            ' with DNz substituting an empty string, and the active workbook is uploaded against
            ' those references under the "ARJ" tag.
            If Not obj Is Nothing AndAlso TypeOf (obj) Is DataTable Then
                Dim dt As DataTable = obj
                Dim lst As New List(Of String)
                If dt.MyColumns().ContainsKey("Treference") Then
                    Dim pos = dt.MyColumns()("Treference")
                    For Each dr As DataRow In dt.Rows
                        Dim TRef = DNz(dr(pos), String.Empty)
                        If Not lst.Contains(TRef) Then
                            lst.Add(TRef)
                        End If
                    Next
                End If

                UploadDoc(ExcelApp.ActiveWorkbook.FullName, lst, "ARJ")
            End If

        ElseIf cmd.MatchesRegExp("^ji$", True) Then
            If doRefresh Then
                SendCmd(New velvatixCmdArgs With {._shortCut = "JIUI", ._bo = obj}, AddressOf RefreshUICallBack)
            Else
                SendCmd(New velvatixCmdArgs With {._shortCut = "JIUI", ._bo = obj})
            End If
            ' Same flow as the arji branch, but the workbook is uploaded under the "LDG" tag.
            If Not obj Is Nothing AndAlso TypeOf (obj) Is DataTable Then
                Dim dt As DataTable = obj
                Dim lst As New List(Of String)
                If dt.MyColumns().ContainsKey("Treference") Then
                    Dim pos = dt.MyColumns()("Treference")
                    For Each dr As DataRow In dt.Rows
                        Dim TRef = DNz(dr(pos), String.Empty)
                        If Not lst.Contains(TRef) Then
                            lst.Add(TRef)
                        End If
                    Next
                End If

                UploadDoc(ExcelApp.ActiveWorkbook.FullName, lst, "LDG")
            End If

        ElseIf cmd.MatchesRegExp("^mi$", True) Then
            If doRefresh Then
                SendCmd(New velvatixCmdArgs With {._shortCut = "MIUI", ._bo = obj}, AddressOf RefreshUICallBack)
            Else
                SendCmd(New velvatixCmdArgs With {._shortCut = "MIUI", ._bo = obj})
            End If
            ' Same flow again, except the references come from the MvmntRef column and the upload
            ' tag is "_ME".
            If Not obj Is Nothing AndAlso TypeOf (obj) Is DataTable Then
                Dim dt As DataTable = obj
                Dim lst As New List(Of String)
                If dt.MyColumns().ContainsKey("MvmntRef") Then
                    Dim pos = dt.MyColumns()("MvmntRef")
                    For Each dr As DataRow In dt.Rows
                        Dim TRef = DNz(dr(pos), String.Empty)
                        If Not lst.Contains(TRef) Then
                            lst.Add(TRef)
                        End If
                    Next
                End If

                UploadDoc(ExcelApp.ActiveWorkbook.FullName, lst, "_ME")

            End If

        ElseIf cmd.MatchesRegExp("^import$|^transferin$", True) Then
            ' The import part is opened only when a DataTable is supplied. Its ID is the default
            ' argument, and Excel is always refreshed when the part's form closes.
            If TypeOf (obj) Is DataTable Then
                SendCmd(New velvatixCmdArgs With {._shortCut = "TIUI", ._bo = obj, ._ID = para(String.Empty), ._RelatedData = para}, AddressOf RefreshUICallBack)
            Else
                SendMsg(SatResourceProxy.ResStr("Datatable is empty"))
            End If
        ElseIf cmd.MatchesRegExp("^P10$|^P[0-9]$", True) Then
        ElseIf cmd.MatchesRegExp("RunCmd", True) Then
            Dim myCmdName As String = para(String.Empty).Trim
            Dim cmdI As CMDInfo = Nothing
            ' An exact code match runs directly. Status 1 means closed and 2 means suspended, and
            ' both stop with a message.
            If CMDInfoList.ContainsCode(myCmdName, cmdI) Then
                If cmdI.Status = 1 Then
                    SendMsg(SatResourceProxy.ResStr("Selected Command is closed"))
                    Exit Sub
                ElseIf cmdI.Status = 2 Then
                    SendMsg(SatResourceProxy.ResStr("Selected command is suspended"))
                    Exit Sub
                End If

                Dim doc As DataTable = obj

                RunUserDefinedCommand(cmdI, para, doc)

                If cmdI.RefreshAfterRunning Then
                    RefreshUIPart()
                End If
            Else

                ' Without an exact match, the name is used as a regular expression anchored at the
                ' end of IDKey, searched among commands for the DDB object type. E.g. "X1" finds
                ' any IDKey ending in "X1", listed by IDKey and then sequence.
                Dim lst As List(Of CMDInfo) = (From c In CMDInfoList.GetCMDInfoListByObjType(GetType(Gadget.DDB).ToClassSchemaName) Where c.IDKey.MatchesRegExp((myCmdName) + "$"c) Order By c.IDKey, c.CmdSequence Select c).ToList
                If lst.Count > 0 Then
                    ' The user chooses from the candidates, and an empty selection silently
                    ' cancels.
                    Dim myCmdID As String = ValueSelector.SelectID(lst, SatResourceProxy.ResStr("Please select command"), "", Nothing)
                    If Not String.IsNullOrEmpty(myCmdID) Then
                        Dim cmd2 As CMDInfo = CMDInfoList.GetCMDInfoByID(myCmdID)
                        If cmd2.Status = 1 Then
                            SendMsg(SatResourceProxy.ResStr("Selected Command is closed"))
                            Exit Sub
                        ElseIf cmd2.Status = 2 Then
                            SendMsg(SatResourceProxy.ResStr("Selected command is suspended"))
                            Exit Sub
                        End If

                        Dim doc As DataTable = obj

                        RunUserDefinedCommand(cmd2, para, doc)

                        If cmd2.RefreshAfterRunning Then
                            RefreshUIPart()
                        End If
                    End If

                Else
                    SendMsg("Command {0} not found", myCmdName)
                End If


            End If

        ElseIf pWindow.MatchesRegExp("popup", True) Then
            If doRefresh Then
                ' Popup requests map to window "1" and dialog requests to window "2". The
                ' constructor's ID argument is the default parameter.
                SendCmd(New velvatixCmdArgs(cmd, para(String.Empty)) With {._window = "1", ._bo = obj, ._RelatedData = para}, AddressOf RefreshUICallBack)
            Else
                SendCmd(New velvatixCmdArgs(cmd, para(String.Empty)) With {._window = "1", ._bo = obj, ._RelatedData = para})
            End If
        ElseIf pWindow.MatchesRegExp("dialog", True) Then
            If doRefresh Then
                SendCmd(New velvatixCmdArgs(cmd, para(String.Empty)) With {._window = "2", ._bo = obj, ._RelatedData = para}, AddressOf RefreshUICallBack)
            Else
                SendCmd(New velvatixCmdArgs(cmd, para(String.Empty)) With {._window = "2", ._bo = obj, ._RelatedData = para})
            End If
        ElseIf cmd.MatchesRegExp("Debugmode", True) Then
            ' Toggles debug mode and reports the new state.
            Context.DebugMode = Not Context.DebugMode
            If Context.DebugMode Then
                SendMsg("Debug mode is ON")
            Else
                SendMsg("Debug mode is OFF")
            End If
        Else
            If doRefresh Then
                ' Fallback: the command name itself is the shortcut, with para.DefaultValue() as
                ' its ID.
                SendCmd(New velvatixCmdArgs(cmd, para.DefaultValue()) With {._bo = obj, ._RelatedData = para}, AddressOf RefreshUICallBack)
            Else
                SendCmd(New velvatixCmdArgs(cmd, para.DefaultValue()) With {._bo = obj, ._RelatedData = para})
            End If
            ' Commands containing "CB" or "CD" also report the current business unit and ledger
            ' afterwards.
            If cmd.MatchesRegExp("CB|CD", True) Then
                SendMsg($"Current Business Unit - Ledger is : {Context.CurrentBECode}-{Context.CurrentLDG}")
            End If
        End If
    End Sub


    ''' <summary>
    ''' These simpler overloads consult only the SO factory. The velvatixCmdArgs overload below
    ''' searches every factory.
    ''' </summary>
    Public Sub SendCmd(ByVal CmdShortCut As String)
        Dim Part As velvatix.UI.UIPart = SOUIPartFactory.GetPart(CmdShortCut, Nothing)
        velvatix.UI.PartHostingForm.ShowPartForm(Part, True)
    End Sub


    Public Sub SendCmd(ByVal CmdShortCut As String, ByVal ID As String)
        Dim Part As velvatix.UI.UIPart = SOUIPartFactory.GetPart(CmdShortCut, New velvatixCmdArgs(CmdShortCut, ID))
        velvatix.UI.PartHostingForm.ShowPartForm(Part, True)
    End Sub

    Public Sub SendCmd(ByVal CmdShortCut As String, ByVal ID As Integer)
        SendCmd(CmdShortCut, ID.ToString)
    End Sub

    Public Sub SendCmd(ByVal CmdShortCut As String, ByVal BO As Object)
        Dim Part As velvatix.UI.UIPart = SOUIPartFactory.GetPart(CmdShortCut, New velvatixCmdArgs(CmdShortCut, BO))
        velvatix.UI.PartHostingForm.ShowPartForm(Part, True)
    End Sub

    Public Sub Popup(ByVal CmdShortCut As String, ByVal BO As Object, Optional FormClosingHandler As FormClosingEventHandler = Nothing)
        ' Window 1 opens the part as a popup and window 2, in Dialog below, as a dialog. An
        ' optional handler runs when the form closes.
        Dim Part As velvatix.UI.UIPart = SOUIPartFactory.GetPart(CmdShortCut, New velvatixCmdArgs(CmdShortCut, BO) With {._window = 1})
        velvatix.UI.PartHostingForm.ShowPartForm(Part, True, , FormClosingHandler)
    End Sub

    Public Sub Dialog(ByVal CmdShortCut As String, ByVal BO As Object, Optional FormClosingHandler As FormClosingEventHandler = Nothing)
        Dim Part As velvatix.UI.UIPart = SOUIPartFactory.GetPart(CmdShortCut, New velvatixCmdArgs(CmdShortCut, BO) With {._window = 2})
        velvatix.UI.PartHostingForm.ShowPartForm(Part, True, , FormClosingHandler)
    End Sub

    Public Sub SendCmd(ByVal cmdArg As velvatixCmdArgs, Optional ByVal FormClosingHandler As FormClosingEventHandler = Nothing)
        Dim Part As velvatix.UI.UIPart = FindPart(cmdArg.ShortCut, cmdArg)
        velvatix.UI.PartHostingForm.ShowPartForm(Part, True, , FormClosingHandler)
    End Sub
    ''' <summary>
    ''' The factories are tried in a fixed order and the first non-null part wins, so a shortcut
    ''' known to several factories resolves to the earliest. Nothing is returned if none recognises
    ''' it.
    ''' </summary>
    Private Function FindPart(ByVal FunctionName As String, ByVal CmdArgs As velvatixCmdArgs) As velvatix.UI.UIPart
        Dim Part As UIPart = SOUIPartFactory.GetPart(FunctionName, CmdArgs)
        If Part Is Nothing Then
            Part = POUIPartFactory.GetPart(FunctionName, CmdArgs)
        End If
        If Part Is Nothing Then
            Part = HRUIPartFactory.GetPart(FunctionName, CmdArgs)
        End If
        If Part Is Nothing Then
            Part = PCMUIPartFactory.GetPart(FunctionName, CmdArgs)
        End If
        If Part Is Nothing Then
            Part = REUIPartFactory.GetPart(FunctionName, CmdArgs)
        End If
        If Part Is Nothing Then
            Part = FAUIPartFactory.GetPart(FunctionName, CmdArgs)
        End If
        If Part Is Nothing Then
            Part = CMUIPartFactory.GetPart(FunctionName, CmdArgs)
        End If

        If Part Is Nothing Then
            Part = UIPartFactory.GetPart(FunctionName, CmdArgs)
        End If

        Return Part
    End Function

    ''' <summary>
    ''' Has the FormClosingEventHandler signature, so it can be passed to SendCmd and recalculates
    ''' the workbook when a part's form closes.
    ''' </summary>
    Protected Sub RefreshUICallBack(Sender As Object, e As FormClosingEventArgs)
        RefreshUIPart()
    End Sub

    Protected Sub RefreshUIPart()
        ' Refreshing means a full recalculation of every open workbook in Excel.
        ExcelApp.CalculateFull()
    End Sub

    Public Sub SendMsg(format As String, ParamArray params() As Object)
        SendMsg(String.Format(format, params))
    End Sub

    ''' <summary>
    ''' The user sees only the message, while the full exception is written to the log and flushed
    ''' at once.
    ''' </summary>
    Public Sub SendMsg(ex As Exception)
        SendMsg(ex.Message)
        TextLogger.Log(ex)
        TextLogger.Flush()
    End Sub

    Protected Sub RunUserDefinedCommand(Info As CMDInfo, params As Dictionary(Of String, String), data As DataTable)
        Try
            ' A missing command or one with no CmdId is ignored.
            If Info Is Nothing OrElse String.IsNullOrEmpty(Info.CmdId) Then Exit Sub
            ' An empty CmdSequence marks a parent command. Its sub-commands run in the order
            ' GetSubCMDInfos returns, all sharing the one dictionary from CloneDic, so changes one
            ' makes to it are seen by the next.
            If String.IsNullOrEmpty(Info.CmdSequence) Then
                Dim lst As List(Of CMDInfo) = CMDInfoList.GetSubCMDInfos(Info.CmdId)
                Dim newParam = params.CloneDic()

                For Each c In lst

                    LaunchOne(c, newParam, data)

                Next

                Exit Sub
            End If

            LaunchOne(Info, params, data)
        Catch ex As Exception
            ' Any exception stops the remaining sub-commands, and is shown to the user and logged.
            ConfirmDialog.ShowError(ex)
            TextLogger.Log(ex)
        End Try
    End Sub

    Private Sub LaunchOne(ByVal Info As CMDInfo, ByRef params As Dictionary(Of String, String), data As DataTable)

        ' Only status 0 runs; closed or suspended sub-commands are skipped without any message.
        If Info.Status() <> 0 Then Exit Sub

        Dim cmd As String = Info.MyCommand()

        ' Update/Amend, Mail and Params are handled by their own routines, and then no template or
        ' non-template run follows.
        If cmd.MatchesRegExp("^Update$|^Amend$", True) Then
            UpdateObjectsWithoutTemplate(Info, params)
            Exit Sub

        ElseIf cmd.MatchesRegExp("^Mail$", True) Then
            GenerateMailDDB(Info, params, data, False)
            Exit Sub
        ElseIf cmd.MatchesRegExp("^Params$", True) Then
            AskParameters(Info, params)
            Exit Sub
        End If

        ' Template commands always get a table: an empty "dummy" table stands in for missing data,
        ' and a blank table name is replaced, before it is wrapped in a one-item list.
        If Not String.IsNullOrEmpty(Info.Template) Then
            If data Is Nothing Then
                data = New DataTable("dummy")
            End If
            If String.IsNullOrEmpty(data.TableName) Then
                data.TableName = "TableNameNotDefined"
            End If
            Dim lst As New List(Of DataTable)
            lst.Add(data)
            RunTemplateBaseCommand(Info, lst, params)
        Else

            RunNonTemplateBasedCommand(Info, params)

        End If

    End Sub

End Class
