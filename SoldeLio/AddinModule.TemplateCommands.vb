' Runs report-template commands for the add-in. RunTemplateBaseCommand copies the caller's
' parameters and may ask the user for more. It then either renders a saved report to Excel, Word,
' PDF or a grid, or transforms the source tables into one DataTable. That table is either
' previewed or handed to LaunchLanletecCommand, which picks a handler from the command text.
' UploadDoc submits a file and links it to each non-empty reference.
Imports SoldeLio.UI
Imports PAF
Imports VELSARIA
Imports velvatix.Helper
Imports velvatix.AppHelper
Imports SoldeLio.UI.Apps
Imports velvatix.BO
Imports velvatix.BO.Cmds
Imports velvatix.BO.DM
Imports velvatix.BO.Mail
Imports velvatix.BO.SMS
Imports velvatix.BO.Apps
Imports velvatix.UI
Imports velvatix.UI.SOPUI
Imports velvatix.UI.POPUI
Imports velvatix.UI.HRMUI
Imports velvatix.UI.PCMUI
Imports velvatix.UI.REUI

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Template Procedures"
    Protected Sub RunTemplateBaseCommand(Info As CMDInfo, SourceData As List(Of DataTable),
                                      Optional ByVal params As Dictionary(Of String, String) = Nothing)
        Dim templateFileName = Info.GetTemplateName()
        ' Parameters are copied into a fresh dictionary so later steps work on this copy rather
        ' than the caller's dictionary; keys cannot clash because the source is itself a
        ' dictionary.
        Dim theParams As New Dictionary(Of String, String)
        If params IsNot Nothing Then
            For Each kv In params
                theParams.Add(kv.Key, kv.Value)
            Next
        End If

        ' AndAlso means UserProvidedParameters is only called when the command needs input; a
        ' False result cancels the whole command before any report is built.
        If Info.NeedToAskUser AndAlso (Not UserProvidedParameters(Info, theParams)) Then
            SendMsg("Cancel command '{0}'", Info.Descriptn)
            Exit Sub
        End If

        If Info.SaveReport Then
            'Generate the report in Memory
            Dim rptFile As FlexCel.XlsAdapter.XlsFile = Nothing
            FlexelReporter.CreateReportInMemory(rptFile, SourceData, templateFileName, theParams)
            ' The output kind is lower-cased before matching, so "PDF" takes the pdf branch; any
            ' value not listed falls through to the DGUI command with the in-memory workbook.
            Select Case Info.ReportOutput.ToLower()
                Case "xl", "xls", "excel", "x", "y"
                    ' The suggested name is the template name, an underscore and the current
                    ' timestamp.
                    Dim ExcelFilename = FileName.AskSaveAsFileName("Excel File", "*.xls", SatResourceProxy.ResStr("Change the file name"), String.Format("{0}_{1}", templateFileName, Now.ToDateTimeString))

                    ' Overwriting is allowed because the user has just chosen the target name in
                    ' the save dialog.
                    rptFile.AllowOverwritingFiles = True
                    rptFile.Save(ExcelFilename)

                    ExcelApp.Workbooks.Open(ExcelFilename, False)
                Case "doc", "word", "w"
                    ' The Word branch ignores the FlexCel workbook built above and renders the
                    ' source data again through the RTF reporter, then opens the result with the
                    ' shell's associated program.
                    Dim WordFilename As String = RtfReporter.CreateReport(SourceData, templateFileName, theParams)
                    System.Diagnostics.Process.Start(WordFilename)
                Case "pdf", "p"
                    SaveAsPfd(rptFile)
                Case Else
                    SendCmd("DGUI", rptFile)
            End Select
        Else
            ' Without SaveReport, the template and NameRange reduce the source tables to a single
            ' DataTable, which is either previewed or passed on as the command's data.
            Dim rpt = FlexcelTransformer.Transform(SourceData, templateFileName, Info.NameRange, theParams)
            If String.IsNullOrEmpty(Info.CmdText) Then
                ' Using disposes the preview window once its modal dialog closes.
                Using ge As New velvatix.UI.PreviewGrid(rpt)
                    ge.ShowDialog()
                End Using
            Else
                LaunchLanletecCommand(Info, rpt, theParams)
            End If
        End If
    End Sub


    Private Sub LaunchLanletecCommand(info As CMDInfo, obj As DataTable,
                                     Optional ByVal params As Dictionary(Of String, String) = Nothing)
        Dim _cmd As String = info.MyCommand()
        ' The command's own parameters are merged with those passed in; the merged dictionary
        ' travels with the command arguments.
        Dim theparams As Dictionary(Of String, String) = info.ParseAndMergeParams(params)
        Dim args As New velvatixCmdArgs(_cmd)
        args._RelatedData = theparams
        args._bo = obj
        args._cmdInfo = info

        ' Checks run top to bottom and the first match exits, so order decides the handler; "^api"
        ' and "^setting" match prefixes, while the others are anchored at both ends.
        If _cmd.MatchesRegExp("^api", True) Then

            If Not String.IsNullOrEmpty(args.GetConfirmationText()) Then
                If ConfirmDialog.Confirm(args.GetConfirmationText) <> Windows.Forms.DialogResult.OK Then Exit Sub
            End If

            LanletecAPI.CallAPI(args)

            ' A non-empty acknowledgement message ends the command here, so no output variable is
            ' shown after it.
            Dim ackMsg = args.GetAcknowledmentMsg()
            If Not String.IsNullOrEmpty(ackMsg) Then
                ConfirmDialog.Confirm(ackMsg)
                Exit Sub
            End If

            If Not args.HavingOutput Then Exit Sub

            ' Outputs are tried in the order DataTable, String, Exception, and only the first one
            ' found is sent on.
            Dim otDt = args.GetOutputVariable(Of DataTable)
            If otDt IsNot Nothing Then
                SendCmd(New velvatixCmdArgs("DTViewer") With {._AlertText = "Click here to view the output Data table", ._bo = otDt})
                Exit Sub
            End If

            Dim otStr = args.GetOutputVariable(Of String)
            If Not String.IsNullOrEmpty(otStr) Then
                SendCmd(New velvatixCmdArgs("Msg") With {._AlertText = otStr, ._bo = otStr})
                Exit Sub
            End If

            Dim otEx = args.GetOutputVariable(Of Exception)
            If otEx IsNot Nothing Then
                SendCmd(New velvatixCmdArgs("Exception") With {._AlertText = otEx.Message, ._bo = otEx})
            End If
            Exit Sub
        End If

        If _cmd.MatchesRegExp("^setting", True) Then
            Setting.SaveSetting(args)
            Exit Sub
        End If

        ' "payroll" and "EPI" both log the data as XML and open the same EPI dialog.
        If _cmd.MatchesRegExp("^payroll$|^EPI$", True) Then
            info.Log(OBJ2XML.DoConvert(obj).ToString)
            SendCmd(New velvatixCmdArgs() With {._shortCut = "EPI", ._bo = obj, ._window = "Dialog"})
            Exit Sub
        End If

        If _cmd.MatchesRegExp("^ji$", True) Then
            info.Log(OBJ2XML.DoConvert(obj).ToString)
            SendCmd(New velvatixCmdArgs() With {._shortCut = "JIUI", ._bo = obj, ._window = "Dialog"})
            Exit Sub
        End If

        If _cmd.MatchesRegExp("^mi$", True) Then
            info.Log(OBJ2XML.DoConvert(obj).ToString)
            SendCmd(New velvatixCmdArgs() With {._shortCut = "MIUI", ._bo = obj, ._window = "Dialog"})
            Exit Sub
        End If

        ' Import, transferin and update share one handler that receives the merged parameters.
        If _cmd.MatchesRegExp("^import$|^transferin$|^update$", True) Then
            RunTransferIn(theparams, obj, info)
            Exit Sub
        End If

        If _cmd.MatchesRegExp("^delete$", True) Then
            Dim confirmation = args.GetConfirmationText
            If Not String.IsNullOrEmpty(confirmation) Then
                If ConfirmDialog.Confirm(confirmation) <> Windows.Forms.DialogResult.OK Then Exit Sub
            End If

            DeleteCmd.Delete(args)

            Dim msg = args.GetAcknowledmentMsg
            If Not String.IsNullOrEmpty(msg) Then
                SendMsg(msg)
            End If

            Exit Sub
        End If

        If _cmd.MatchesRegExp("^insertupdate$", True) Then
            ' When InsertUpdate returns False, its string output is shown as the message.
            If Not UpdateCmd.InsertUpdate(args) Then
                SendMsg(args.GetOutputVariable(Of String))
            End If

            Exit Sub
        End If

        If _cmd.MatchesRegExp("^script$|^sql$", True) Then
            RunSqlScript(info, obj)
            Exit Sub
        End If

        ' For any other command the text itself becomes the shortcut; the id comes from the "id"
        ' parameter, or stays empty when that key is absent.
        Dim id As String = String.Empty
        If theparams.ContainsKey("id") Then id = theparams("id")

        info.Log(id.ToString)
        SendCmd(New velvatixCmdArgs() With {._shortCut = _cmd, ._ID = id, ._bo = obj,
                                       ._RelatedData = theparams})
        Exit Sub
    End Sub

#End Region

#Region "Template Functions"

    Private Sub UploadDoc(thefilename As String, Refs As List(Of String), TransType As String)
        Try
            Dim Key As Integer = DOC.SubmitFile(thefilename, True)
            ' Linking only happens when the submit returns a positive key and Refs is not Nothing;
            ' otherwise the file is still submitted but not linked.
            If Key > 0 AndAlso Not Refs Is Nothing Then
                For Each r In Refs
                    If Not String.IsNullOrEmpty(r) Then
                        Dim theDol = DOL.NewDOL
                        theDol.Reference = r
                        theDol.TransType = Nz(TransType)
                        theDol.DocId = Key
                        theDol.ApplyEdit()
                        theDol.Save()
                        TextLogger.Log(SatResourceProxy.ResStr("File {0} has been linked to {1}"), thefilename, r)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception is logged and shown to the user; it ends the loop, while links saved
            ' before the failure remain.
            TextLogger.Log(ex)
            SendMsg(ex.Message)
        End Try
    End Sub

#End Region

End Class
