Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region " Component Designer generated code "

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
        Me.AdxCommandBar1 = New AddinExpress.MSO.ADXCommandBar(Me.components)
        Me.btnLogin = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.btnAnalyse = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btnFormulaLink = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btsCD = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btsRun = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.btnDesign = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btnTag = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btnAddComment = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btnSubmit = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btnRecalculate = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btnRecalculateWorksheet = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btnRecalculateWokbook = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.AdxCommandBarControl1 = New AddinExpress.MSO.ADXCommandBarControl(Me.components)
        Me.btnLogOut = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.btnAbout = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.LanletecContextMenu = New AddinExpress.MSO.ADXContextMenu(Me.components)
        Me.AdxCommandBarPopup1 = New AddinExpress.MSO.ADXCommandBarPopup(Me.components)
        Me.mnuRecalculateWorksheet = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mnuRecalculateWokbook = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mnuFormulaLink = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mnuCommand = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mnuAddComment = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mnuRecalculate = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mnuAnalyse = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mnuDesign = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.mnuCmd = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
        Me.adxExcelEvents = New AddinExpress.MSO.ADXExcelAppEvents(Me.components)
        Me.LanletecRibbon = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.grAction = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbtnLogin = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtnLogOut = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.btnChangeDB = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtnAbout = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator4 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.AdxRibbonLabel1 = New AddinExpress.MSO.ADXRibbonLabel(Me.components)
        Me.txtActionBox = New AddinExpress.MSO.ADXRibbonEditBox(Me.components)
        Me.AdxRibbonSeparator1 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbtnCommand = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtSendMail = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtSendSMS = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtLanletecHelp = New AddinExpress.MSO.ADXRibbonDialogBoxLauncher(Me.components)
        Me.grLanletec = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbtnFormulaLink = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtnAnalyse = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtImport = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtAddComments = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtReportDesign = New AddinExpress.MSO.ADXRibbonDialogBoxLauncher(Me.components)
        Me.grRecalculate = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbtnRecalculate = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtnRecalculateWorksheet = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtnRecalculateWorkbook = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtCalculationMode = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.grTemplate = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbtnUserTables = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtDesign = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtRun = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtSubmit = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator3 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbtDefineBand = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtDecorateTag = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtTagEdit = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtConv2Template = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtConvFrTemplate = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtComment2Val = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtVal2Comment = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbtnHideDesigner = New AddinExpress.MSO.ADXRibbonDialogBoxLauncher(Me.components)
        Me.btnPreviewMappedData = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        '
        'AdxCommandBar1
        '
        Me.AdxCommandBar1.CommandBarName = "Lanletec Q&A"
        Me.AdxCommandBar1.CommandBarTag = "df312e22-e7f0-4d83-8459-dd1cbeb0a522"
        Me.AdxCommandBar1.Controls.Add(Me.btnLogin)
        Me.AdxCommandBar1.Controls.Add(Me.btnAnalyse)
        Me.AdxCommandBar1.Controls.Add(Me.btnFormulaLink)
        Me.AdxCommandBar1.Controls.Add(Me.btsCD)
        Me.AdxCommandBar1.Controls.Add(Me.btsRun)
        Me.AdxCommandBar1.Controls.Add(Me.btnDesign)
        Me.AdxCommandBar1.Controls.Add(Me.btnTag)
        Me.AdxCommandBar1.Controls.Add(Me.btnAddComment)
        Me.AdxCommandBar1.Controls.Add(Me.btnSubmit)
        Me.AdxCommandBar1.Controls.Add(Me.btnRecalculate)
        Me.AdxCommandBar1.Controls.Add(Me.btnRecalculateWorksheet)
        Me.AdxCommandBar1.Controls.Add(Me.btnRecalculateWokbook)
        Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarControl1)
        Me.AdxCommandBar1.Controls.Add(Me.btnLogOut)
        Me.AdxCommandBar1.Controls.Add(Me.btnAbout)
        Me.AdxCommandBar1.Description = "Lanletec Query & Analysis"
        Me.AdxCommandBar1.Protection = AddinExpress.MSO.ADXMsoBarProtection.msoBarNoCustomize
        Me.AdxCommandBar1.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        Me.AdxCommandBar1.Temporary = True
        Me.AdxCommandBar1.UpdateCounter = 14
        '
        'btnLogin
        '
        Me.btnLogin.Caption = "Login"
        Me.btnLogin.ControlTag = "f2f1132e-6941-453b-85e7-7095e5388403"
        Me.btnLogin.Image = 7
        Me.btnLogin.ImageList = Me.ImageList1
        Me.btnLogin.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnLogin.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.btnLogin.Temporary = True
        Me.btnLogin.UpdateCounter = 12
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Empty
        Me.ImageList1.Images.SetKeyName(0, "VELVATIX.ico")
        Me.ImageList1.Images.SetKeyName(1, "Design.ico")
        Me.ImageList1.Images.SetKeyName(2, "btnSearch.ico")
        Me.ImageList1.Images.SetKeyName(3, "btnFilter.ico")
        Me.ImageList1.Images.SetKeyName(4, "imgQD.ico")
        Me.ImageList1.Images.SetKeyName(5, "btnFinish.ico")
        Me.ImageList1.Images.SetKeyName(6, "help.ico")
        Me.ImageList1.Images.SetKeyName(7, "imgLOGIN.ico")
        Me.ImageList1.Images.SetKeyName(8, "comment_yellow.gif")
        Me.ImageList1.Images.SetKeyName(9, "table_row_insert.png")
        Me.ImageList1.Images.SetKeyName(10, "table_edit.png")
        Me.ImageList1.Images.SetKeyName(11, "tag.png")
        Me.ImageList1.Images.SetKeyName(12, "page_tag_blue.gif")
        Me.ImageList1.Images.SetKeyName(13, "table.gif")
        Me.ImageList1.Images.SetKeyName(14, "nav_icon_assetmove.gif")
        Me.ImageList1.Images.SetKeyName(15, "Tray 29.ico")
        Me.ImageList1.Images.SetKeyName(16, "Tray 30.ico")
        Me.ImageList1.Images.SetKeyName(17, "nav_icon_changestatus.gif")
        Me.ImageList1.Images.SetKeyName(18, "page_white_code_red.png")
        Me.ImageList1.Images.SetKeyName(19, "application.png")
        Me.ImageList1.Images.SetKeyName(20, "application_double.png")
        '
        'btnAnalyse
        '
        Me.btnAnalyse.Caption = "Analyse"
        Me.btnAnalyse.ControlTag = "0f7d9d22-1952-4165-8adc-cf6ff380b364"
        Me.btnAnalyse.Image = 2
        Me.btnAnalyse.ImageList = Me.ImageList1
        Me.btnAnalyse.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnAnalyse.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.btnAnalyse.Temporary = True
        Me.btnAnalyse.UpdateCounter = 8
        '
        'btnFormulaLink
        '
        Me.btnFormulaLink.Caption = "Formula Link"
        Me.btnFormulaLink.ControlTag = "62bccb72-838c-49ce-ba05-c676c2a1d311"
        Me.btnFormulaLink.DescriptionText = "Extract Balance or Lookup Reference Data"
        Me.btnFormulaLink.Image = 4
        Me.btnFormulaLink.ImageList = Me.ImageList1
        Me.btnFormulaLink.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnFormulaLink.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.btnFormulaLink.Temporary = True
        Me.btnFormulaLink.TooltipText = "Build Formula"
        Me.btnFormulaLink.UpdateCounter = 13
        '
        'btsCD
        '
        Me.btsCD.Caption = "Change DB"
        Me.btsCD.ControlTag = "814af552-9d50-494c-837e-33748c6561fb"
        Me.btsCD.ImageList = Me.ImageList1
        Me.btsCD.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btsCD.Temporary = True
        Me.btsCD.UpdateCounter = 8
        '
        'btsRun
        '
        Me.btsRun.Caption = "Run"
        Me.btsRun.ControlTag = "11a4f2ae-77e6-410a-9f01-21145cd487af"
        Me.btsRun.Image = 7
        Me.btsRun.ImageList = Me.ImageList2
        Me.btsRun.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btsRun.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.btsRun.Temporary = True
        Me.btsRun.UpdateCounter = 15
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "btnSearch.ico")
        Me.ImageList2.Images.SetKeyName(1, "imgQD.ico")
        Me.ImageList2.Images.SetKeyName(2, "imgInfo.ico")
        Me.ImageList2.Images.SetKeyName(3, "btnRefresh.ico")
        Me.ImageList2.Images.SetKeyName(4, "imgLOGIN.ico")
        Me.ImageList2.Images.SetKeyName(5, "btnFinish.ico")
        Me.ImageList2.Images.SetKeyName(6, "btnDatabase.ico")
        Me.ImageList2.Images.SetKeyName(7, "btnRun.ico")
        Me.ImageList2.Images.SetKeyName(8, "Design.ico")
        Me.ImageList2.Images.SetKeyName(9, "upload_server.ico")
        Me.ImageList2.Images.SetKeyName(10, "btnCommand.ico")
        Me.ImageList2.Images.SetKeyName(11, "SMS.png")
        Me.ImageList2.Images.SetKeyName(12, "Send.png")
        '
        'btnDesign
        '
        Me.btnDesign.Caption = "Design"
        Me.btnDesign.ControlTag = "2c8dee2e-56e2-4f3e-9f76-9d41ce54a625"
        Me.btnDesign.Image = 1
        Me.btnDesign.ImageList = Me.ImageList1
        Me.btnDesign.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnDesign.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonAutomatic
        Me.btnDesign.Temporary = True
        Me.btnDesign.UpdateCounter = 8
        '
        'btnTag
        '
        Me.btnTag.Caption = "Tag"
        Me.btnTag.ControlTag = "f7e1cb8f-81cd-4557-af5f-2a800495c774"
        Me.btnTag.Image = 11
        Me.btnTag.ImageList = Me.ImageList1
        Me.btnTag.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnTag.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.btnTag.Temporary = True
        Me.btnTag.UpdateCounter = 5
        '
        'btnAddComment
        '
        Me.btnAddComment.Caption = "Add Comment"
        Me.btnAddComment.ControlTag = "2c3d7ef1-15b3-491c-beaa-e3b3489d4d5e"
        Me.btnAddComment.Image = 8
        Me.btnAddComment.ImageList = Me.ImageList1
        Me.btnAddComment.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnAddComment.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.btnAddComment.Temporary = True
        Me.btnAddComment.UpdateCounter = 7
        '
        'btnSubmit
        '
        Me.btnSubmit.Caption = "Submit Template"
        Me.btnSubmit.ControlTag = "f80528a8-2635-466e-8d3c-66093bdb69ce"
        Me.btnSubmit.Image = 9
        Me.btnSubmit.ImageList = Me.ImageList2
        Me.btnSubmit.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnSubmit.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonAutomatic
        Me.btnSubmit.Temporary = True
        Me.btnSubmit.UpdateCounter = 5
        '
        'btnRecalculate
        '
        Me.btnRecalculate.Caption = "Recalculate"
        Me.btnRecalculate.ControlTag = "d82af6a7-7c36-4063-afd8-98b72260b2f9"
        Me.btnRecalculate.Image = 3
        Me.btnRecalculate.ImageList = Me.ImageList2
        Me.btnRecalculate.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnRecalculate.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.btnRecalculate.Temporary = True
        Me.btnRecalculate.UpdateCounter = 6
        '
        'btnRecalculateWorksheet
        '
        Me.btnRecalculateWorksheet.Caption = "Recalculate Sheet"
        Me.btnRecalculateWorksheet.ControlTag = "5a032673-f5f8-46b6-b93c-5a27425efbb3"
        Me.btnRecalculateWorksheet.Image = 3
        Me.btnRecalculateWorksheet.ImageList = Me.ImageList2
        Me.btnRecalculateWorksheet.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnRecalculateWorksheet.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.btnRecalculateWorksheet.Temporary = True
        Me.btnRecalculateWorksheet.UpdateCounter = 11
        '
        'btnRecalculateWokbook
        '
        Me.btnRecalculateWokbook.Caption = "Recalculate Book"
        Me.btnRecalculateWokbook.ControlTag = "83288c69-d53d-40d7-97b2-a7389a250ca9"
        Me.btnRecalculateWokbook.Image = 3
        Me.btnRecalculateWokbook.ImageList = Me.ImageList2
        Me.btnRecalculateWokbook.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnRecalculateWokbook.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.btnRecalculateWokbook.Temporary = True
        Me.btnRecalculateWokbook.UpdateCounter = 7
        '
        'AdxCommandBarControl1
        '
        Me.AdxCommandBarControl1.BeginGroup = True
        Me.AdxCommandBarControl1.Caption = "|    |"
        Me.AdxCommandBarControl1.ControlTag = "8046c67f-4814-4505-bed3-0cf8ac76ae8f"
        Me.AdxCommandBarControl1.Temporary = True
        Me.AdxCommandBarControl1.UpdateCounter = 4
        Me.AdxCommandBarControl1.Width = 10
        '
        'btnLogOut
        '
        Me.btnLogOut.Caption = "LogOut"
        Me.btnLogOut.ControlTag = "d2bfd7e1-2f36-4863-b122-94250656d163"
        Me.btnLogOut.Image = 5
        Me.btnLogOut.ImageList = Me.ImageList1
        Me.btnLogOut.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnLogOut.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.btnLogOut.Temporary = True
        Me.btnLogOut.UpdateCounter = 7
        '
        'btnAbout
        '
        Me.btnAbout.Caption = "About"
        Me.btnAbout.ControlTag = "b499a1f0-98b3-47a7-a0b9-3ba04db8e98c"
        Me.btnAbout.Image = 6
        Me.btnAbout.ImageList = Me.ImageList1
        Me.btnAbout.ImageTransparentColor = System.Drawing.SystemColors.Control
        Me.btnAbout.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIcon
        Me.btnAbout.Temporary = True
        Me.btnAbout.UpdateCounter = 8
        '
        'LanletecContextMenu
        '
        Me.LanletecContextMenu.CommandBarName = "Cell"
        Me.LanletecContextMenu.CommandBarTag = "97f512d0-bb78-4ce1-9abf-fb5f97e95698"
        Me.LanletecContextMenu.Controls.Add(Me.AdxCommandBarPopup1)
        Me.LanletecContextMenu.Controls.Add(Me.mnuRecalculate)
        Me.LanletecContextMenu.Controls.Add(Me.mnuAnalyse)
        Me.LanletecContextMenu.Controls.Add(Me.mnuDesign)
        Me.LanletecContextMenu.Controls.Add(Me.mnuCmd)
        Me.LanletecContextMenu.SupportedApp = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        Me.LanletecContextMenu.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
        Me.LanletecContextMenu.Temporary = True
        Me.LanletecContextMenu.UpdateCounter = 11
        '
        'AdxCommandBarPopup1
        '
        Me.AdxCommandBarPopup1.Caption = "Lanletec"
        Me.AdxCommandBarPopup1.Controls.Add(Me.mnuRecalculateWorksheet)
        Me.AdxCommandBarPopup1.Controls.Add(Me.mnuRecalculateWokbook)
        Me.AdxCommandBarPopup1.Controls.Add(Me.mnuFormulaLink)
        Me.AdxCommandBarPopup1.Controls.Add(Me.mnuCommand)
        Me.AdxCommandBarPopup1.Controls.Add(Me.mnuAddComment)
        Me.AdxCommandBarPopup1.ControlTag = "2fb253aa-b7fc-4322-bd16-dc0b7c246620"
        Me.AdxCommandBarPopup1.Temporary = True
        Me.AdxCommandBarPopup1.UpdateCounter = 5
        '
        'mnuRecalculateWorksheet
        '
        Me.mnuRecalculateWorksheet.Caption = "Recalculate Sheet"
        Me.mnuRecalculateWorksheet.ControlTag = "b2234128-747c-4dcd-bec4-73e35ac15c62"
        Me.mnuRecalculateWorksheet.Image = 3
        Me.mnuRecalculateWorksheet.ImageList = Me.ImageList2
        Me.mnuRecalculateWorksheet.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuRecalculateWorksheet.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mnuRecalculateWorksheet.Temporary = True
        Me.mnuRecalculateWorksheet.UpdateCounter = 7
        '
        'mnuRecalculateWokbook
        '
        Me.mnuRecalculateWokbook.Caption = "Recalculate Book"
        Me.mnuRecalculateWokbook.ControlTag = "2aab4480-3acf-48eb-98fa-ae2784a926b1"
        Me.mnuRecalculateWokbook.Image = 3
        Me.mnuRecalculateWokbook.ImageList = Me.ImageList2
        Me.mnuRecalculateWokbook.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuRecalculateWokbook.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mnuRecalculateWokbook.Temporary = True
        Me.mnuRecalculateWokbook.UpdateCounter = 6
        '
        'mnuFormulaLink
        '
        Me.mnuFormulaLink.Caption = "Formula Link"
        Me.mnuFormulaLink.ControlTag = "8616b0b4-c80e-496c-9bdd-91f015f5c668"
        Me.mnuFormulaLink.Image = 4
        Me.mnuFormulaLink.ImageList = Me.ImageList1
        Me.mnuFormulaLink.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuFormulaLink.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mnuFormulaLink.Temporary = True
        Me.mnuFormulaLink.UpdateCounter = 7
        '
        'mnuCommand
        '
        Me.mnuCommand.Caption = "Command"
        Me.mnuCommand.ControlTag = "9c4636b4-91c9-4c4f-b4c5-0867e8734202"
        Me.mnuCommand.Image = 0
        Me.mnuCommand.ImageList = Me.ImageList1
        Me.mnuCommand.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuCommand.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mnuCommand.Temporary = True
        Me.mnuCommand.UpdateCounter = 12
        '
        'mnuAddComment
        '
        Me.mnuAddComment.Caption = "Add Comment"
        Me.mnuAddComment.ControlTag = "4cf013de-aca1-4a82-8d4d-22d1aad9dd9c"
        Me.mnuAddComment.Image = 8
        Me.mnuAddComment.ImageList = Me.ImageList1
        Me.mnuAddComment.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuAddComment.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mnuAddComment.Temporary = True
        Me.mnuAddComment.TooltipText = "Create Lanletec Comment"
        Me.mnuAddComment.UpdateCounter = 12
        '
        'mnuRecalculate
        '
        Me.mnuRecalculate.Caption = "Recalculate Range"
        Me.mnuRecalculate.ControlTag = "f5a4b8b3-6a35-4b50-a87e-58210e4ea8ef"
        Me.mnuRecalculate.DescriptionText = "Recalculte Selected Range"
        Me.mnuRecalculate.Image = 3
        Me.mnuRecalculate.ImageList = Me.ImageList2
        Me.mnuRecalculate.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuRecalculate.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaptionBelow
        Me.mnuRecalculate.Temporary = True
        Me.mnuRecalculate.UpdateCounter = 15
        '
        'mnuAnalyse
        '
        Me.mnuAnalyse.Caption = "Analyse"
        Me.mnuAnalyse.ControlTag = "0e4af6ba-2922-4cc7-833a-5fa33e6f5cd1"
        Me.mnuAnalyse.Image = 2
        Me.mnuAnalyse.ImageList = Me.ImageList1
        Me.mnuAnalyse.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuAnalyse.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mnuAnalyse.Temporary = True
        Me.mnuAnalyse.UpdateCounter = 6
        '
        'mnuDesign
        '
        Me.mnuDesign.Caption = "Design Report"
        Me.mnuDesign.ControlTag = "7eff33c2-a5c1-437c-9ea7-aee79fe705b6"
        Me.mnuDesign.Image = 1
        Me.mnuDesign.ImageList = Me.ImageList1
        Me.mnuDesign.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuDesign.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mnuDesign.Temporary = True
        Me.mnuDesign.UpdateCounter = 5
        '
        'mnuCmd
        '
        Me.mnuCmd.Caption = "Command"
        Me.mnuCmd.ControlTag = "803b5fcb-7ad7-4be6-844c-59ee4a0cad4a"
        Me.mnuCmd.Image = 10
        Me.mnuCmd.ImageList = Me.ImageList2
        Me.mnuCmd.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.mnuCmd.Style = AddinExpress.MSO.ADXMsoButtonStyle.msoButtonIconAndCaption
        Me.mnuCmd.Temporary = True
        Me.mnuCmd.UpdateCounter = 8
        '
        'LanletecRibbon
        '
        Me.LanletecRibbon.Caption = "SoldeLio"
        Me.LanletecRibbon.Controls.Add(Me.grAction)
        Me.LanletecRibbon.Controls.Add(Me.grLanletec)
        Me.LanletecRibbon.Controls.Add(Me.grRecalculate)
        Me.LanletecRibbon.Controls.Add(Me.grTemplate)
        Me.LanletecRibbon.Id = "adxRibbonTab_3a073eba90de4a7a9d632bc77d6f162f"
        Me.LanletecRibbon.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'grAction
        '
        Me.grAction.AutoScale = True
        Me.grAction.Caption = "Command"
        Me.grAction.CenterVertically = True
        Me.grAction.Controls.Add(Me.rbtnLogin)
        Me.grAction.Controls.Add(Me.rbtnLogOut)
        Me.grAction.Controls.Add(Me.btnChangeDB)
        Me.grAction.Controls.Add(Me.rbtnAbout)
        Me.grAction.Controls.Add(Me.AdxRibbonSeparator4)
        Me.grAction.Controls.Add(Me.AdxRibbonLabel1)
        Me.grAction.Controls.Add(Me.txtActionBox)
        Me.grAction.Controls.Add(Me.AdxRibbonSeparator1)
        Me.grAction.Controls.Add(Me.rbtnCommand)
        Me.grAction.Controls.Add(Me.rbtSendMail)
        Me.grAction.Controls.Add(Me.rbtSendSMS)
        Me.grAction.Controls.Add(Me.rbtLanletecHelp)
        Me.grAction.Id = "adxRibbonGroup_70a3ff3203da47b1a17469e54825c0d6"
        Me.grAction.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.grAction.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtnLogin
        '
        Me.rbtnLogin.Caption = "Login"
        Me.rbtnLogin.Id = "adxRibbonButton_9e013a89434a4b729490cfaa5f73847b"
        Me.rbtnLogin.Image = 4
        Me.rbtnLogin.ImageList = Me.ImageList2
        Me.rbtnLogin.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnLogin.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnLogin.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbtnLogOut
        '
        Me.rbtnLogOut.Caption = "LogOut"
        Me.rbtnLogOut.Id = "adxRibbonButton_234ab0a91a2c4ecca0f3b63486e76929"
        Me.rbtnLogOut.Image = 5
        Me.rbtnLogOut.ImageList = Me.ImageList2
        Me.rbtnLogOut.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnLogOut.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'btnChangeDB
        '
        Me.btnChangeDB.Caption = "Change DB"
        Me.btnChangeDB.Id = "adxRibbonButton_f903ca8753154cf2845c8c061e21d378"
        Me.btnChangeDB.Image = 6
        Me.btnChangeDB.ImageList = Me.ImageList2
        Me.btnChangeDB.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnChangeDB.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtnAbout
        '
        Me.rbtnAbout.Caption = "About"
        Me.rbtnAbout.Id = "adxRibbonButton_2ee25ca4ddb94daaadd642b114c808bc"
        Me.rbtnAbout.Image = 2
        Me.rbtnAbout.ImageList = Me.ImageList2
        Me.rbtnAbout.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnAbout.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'AdxRibbonSeparator4
        '
        Me.AdxRibbonSeparator4.Id = "adxRibbonSeparator_7ac17bbbf84949d8a27d9817ccff7353"
        Me.AdxRibbonSeparator4.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'AdxRibbonLabel1
        '
        Me.AdxRibbonLabel1.Id = "adxRibbonLabel_a9bdbf3f56e54ed4b2ebbf65a61747de"
        Me.AdxRibbonLabel1.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'txtActionBox
        '
        Me.txtActionBox.Caption = "Lanletec Command"
        Me.txtActionBox.Id = "adxRibbonEditBox_d960562542c5440d886d824faa2a8cf8"
        Me.txtActionBox.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.txtActionBox.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.txtActionBox.ScreenTip = "ActionBox"
        Me.txtActionBox.ShowCaption = False
        Me.txtActionBox.SuperTip = "Enter Lanletec Command. Full function of Lanletec ERP can be accessed from here."
        '
        'AdxRibbonSeparator1
        '
        Me.AdxRibbonSeparator1.Id = "adxRibbonSeparator_257853f3820c4e4e860b9860a1600ca9"
        Me.AdxRibbonSeparator1.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtnCommand
        '
        Me.rbtnCommand.Caption = "Command"
        Me.rbtnCommand.Id = "adxRibbonButton_97f1244ac3a7400e8f63b6ff80b9fa59"
        Me.rbtnCommand.Image = 10
        Me.rbtnCommand.ImageList = Me.ImageList2
        Me.rbtnCommand.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnCommand.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnCommand.ScreenTip = "Run Lanletec User Defined Command"
        Me.rbtnCommand.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        Me.rbtnCommand.SuperTip = "Command allows users to run a Lanletec User Defined Commands, which has context = " & _
            "velvatix.BO.SoldeLio.Excel. We suggest use this button to Open a Excel Entry Form fro" & _
            "m a report template. "
        '
        'rbtSendMail
        '
        Me.rbtSendMail.Caption = "Send Mail"
        Me.rbtSendMail.Id = "adxRibbonButton_a8d1efded5e94b528b99c5f722b71123"
        Me.rbtSendMail.Image = 12
        Me.rbtSendMail.ImageList = Me.ImageList2
        Me.rbtSendMail.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtSendMail.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtSendMail.ScreenTip = "Send Mail Merge"
        Me.rbtSendMail.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        Me.rbtSendMail.SuperTip = resources.GetString("rbtSendMail.SuperTip")
        '
        'rbtSendSMS
        '
        Me.rbtSendSMS.Caption = "Send SMS"
        Me.rbtSendSMS.Id = "adxRibbonButton_b8657c49e71d4910a9d1d4e79af634a9"
        Me.rbtSendSMS.Image = 11
        Me.rbtSendSMS.ImageList = Me.ImageList2
        Me.rbtSendSMS.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtSendSMS.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtSendSMS.ScreenTip = "Send SMS from Excel"
        Me.rbtSendSMS.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        Me.rbtSendSMS.SuperTip = resources.GetString("rbtSendSMS.SuperTip")
        '
        'rbtLanletecHelp
        '
        Me.rbtLanletecHelp.Id = "adxRibbonDialogBoxLauncher_51194046f74e420a897e3e056fb9e0d8"
        Me.rbtLanletecHelp.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtLanletecHelp.ScreenTip = "Lanletec Help"
        Me.rbtLanletecHelp.SuperTip = "Lanletec Help"
        '
        'grLanletec
        '
        Me.grLanletec.Caption = "Lanletec Link"
        Me.grLanletec.CenterVertically = True
        Me.grLanletec.Controls.Add(Me.rbtnFormulaLink)
        Me.grLanletec.Controls.Add(Me.rbtnAnalyse)
        Me.grLanletec.Controls.Add(Me.rbtImport)
        Me.grLanletec.Controls.Add(Me.rbtAddComments)
        Me.grLanletec.Controls.Add(Me.rbtReportDesign)
        Me.grLanletec.Id = "adxRibbonGroup_a02d15dc422b442c8922bf85f1901561"
        Me.grLanletec.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.grLanletec.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtnFormulaLink
        '
        Me.rbtnFormulaLink.Caption = "Formula Link"
        Me.rbtnFormulaLink.Description = "Create SoldeLio Formula"
        Me.rbtnFormulaLink.Id = "adxRibbonButton_c21b59f4eddf43a0892f8a7b0c27cf34"
        Me.rbtnFormulaLink.Image = 1
        Me.rbtnFormulaLink.ImageList = Me.ImageList2
        Me.rbtnFormulaLink.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnFormulaLink.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnFormulaLink.ScreenTip = "Read data from Lanletec or other datasource"
        Me.rbtnFormulaLink.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        Me.rbtnFormulaLink.SuperTip = "Create Lanletec Formular/Lanletec Tag/Lanletec Comment or just list out a table of s" & _
            "elected data to Excel"
        '
        'rbtnAnalyse
        '
        Me.rbtnAnalyse.Caption = "Analyse"
        Me.rbtnAnalyse.Id = "adxRibbonButton_38c72cf8994c495ab08e7858b60d5b08"
        Me.rbtnAnalyse.Image = 2
        Me.rbtnAnalyse.ImageList = Me.ImageList1
        Me.rbtnAnalyse.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnAnalyse.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnAnalyse.ScreenTip = "Analyse/Drilldown"
        Me.rbtnAnalyse.SuperTip = "Select a cell with data description in formular or tag or comments, then click th" & _
            "is to analyse your data further. After analysis, you also can put data back to E" & _
            "xcel in format of a Pivot table"
        '
        'rbtImport
        '
        Me.rbtImport.Caption = "Import"
        Me.rbtImport.Id = "adxRibbonButton_259f7a2246034a2cb7051be7af263495"
        Me.rbtImport.Image = 10
        Me.rbtImport.ImageList = Me.ImageList1
        Me.rbtImport.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtImport.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtImport.ScreenTip = "Import your data to Lanletec"
        Me.rbtImport.SuperTip = "Collect any data in the sheet in front of you and send them all to Lanletec."
        '
        'rbtAddComments
        '
        Me.rbtAddComments.Caption = "Add Comments"
        Me.rbtAddComments.Id = "adxRibbonButton_ccca839f1401491f96d48c460d4e2b42"
        Me.rbtAddComments.Image = 8
        Me.rbtAddComments.ImageList = Me.ImageList1
        Me.rbtAddComments.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtAddComments.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtAddComments.ScreenTip = "Lanletec Command/ lookup"
        Me.rbtAddComments.SuperTip = "With comments, SoldeLio detects a double click event and open the datasource fo" & _
            "r you to select a value. If cell value is a hyperlink. SoldeLio will open the " & _
            "Lanletec function directly from Excel."
        '
        'rbtReportDesign
        '
        Me.rbtReportDesign.Id = "adxRibbonDialogBoxLauncher_b8aa55cacbf74b46a1cb308e54021824"
        Me.rbtReportDesign.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtReportDesign.ScreenTip = "Report Design"
        Me.rbtReportDesign.SuperTip = "Report Design"
        '
        'grRecalculate
        '
        Me.grRecalculate.Caption = "Recalculate"
        Me.grRecalculate.Controls.Add(Me.rbtnRecalculate)
        Me.grRecalculate.Controls.Add(Me.rbtnRecalculateWorksheet)
        Me.grRecalculate.Controls.Add(Me.rbtnRecalculateWorkbook)
        Me.grRecalculate.Controls.Add(Me.rbtCalculationMode)
        Me.grRecalculate.Id = "adxRibbonGroup_cb6d867c25744ae8a50d5815ad18ebac"
        Me.grRecalculate.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.grRecalculate.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtnRecalculate
        '
        Me.rbtnRecalculate.Caption = "Recalculate"
        Me.rbtnRecalculate.Id = "adxRibbonButton_6e7c6dafff39434ca49c738949add7c5"
        Me.rbtnRecalculate.Image = 3
        Me.rbtnRecalculate.ImageList = Me.ImageList2
        Me.rbtnRecalculate.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnRecalculate.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnRecalculate.ScreenTip = "Recalculate Range"
        Me.rbtnRecalculate.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        Me.rbtnRecalculate.SuperTip = "Calculate the selected range only"
        '
        'rbtnRecalculateWorksheet
        '
        Me.rbtnRecalculateWorksheet.Caption = "Recalc Sheet"
        Me.rbtnRecalculateWorksheet.Id = "adxRibbonButton_c60f76f8ffe64418a13490be14953d28"
        Me.rbtnRecalculateWorksheet.Image = 19
        Me.rbtnRecalculateWorksheet.ImageList = Me.ImageList1
        Me.rbtnRecalculateWorksheet.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnRecalculateWorksheet.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnRecalculateWorksheet.ScreenTip = "Recalculate Sheet"
        Me.rbtnRecalculateWorksheet.SuperTip = "Calculate current active worksheet"
        '
        'rbtnRecalculateWorkbook
        '
        Me.rbtnRecalculateWorkbook.Caption = "Recalc Book"
        Me.rbtnRecalculateWorkbook.Id = "adxRibbonButton_f018529b1f8d4c6f8fccfb11d297438f"
        Me.rbtnRecalculateWorkbook.Image = 20
        Me.rbtnRecalculateWorkbook.ImageList = Me.ImageList1
        Me.rbtnRecalculateWorkbook.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnRecalculateWorkbook.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnRecalculateWorkbook.ScreenTip = "Recalculate Book"
        Me.rbtnRecalculateWorkbook.SuperTip = "Calculate all worksheet in the current workbook"
        '
        'rbtCalculationMode
        '
        Me.rbtCalculationMode.Caption = "Manual Calc"
        Me.rbtCalculationMode.Id = "adxRibbonButton_2240e9b5e65f4b95862df9ac7073b16f"
        Me.rbtCalculationMode.Image = 17
        Me.rbtCalculationMode.ImageList = Me.ImageList1
        Me.rbtCalculationMode.ImageTransparentColor = System.Drawing.Color.White
        Me.rbtCalculationMode.Pressed = True
        Me.rbtCalculationMode.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtCalculationMode.ScreenTip = "Automatic/Manual Calculation"
        Me.rbtCalculationMode.SuperTip = resources.GetString("rbtCalculationMode.SuperTip")
        Me.rbtCalculationMode.ToggleButton = True
        '
        'grTemplate
        '
        Me.grTemplate.Caption = "Template Design"
        Me.grTemplate.Controls.Add(Me.rbtnUserTables)
        Me.grTemplate.Controls.Add(Me.rbtDesign)
        Me.grTemplate.Controls.Add(Me.rbtRun)
        Me.grTemplate.Controls.Add(Me.rbtSubmit)
        Me.grTemplate.Controls.Add(Me.AdxRibbonSeparator3)
        Me.grTemplate.Controls.Add(Me.rbtDefineBand)
        Me.grTemplate.Controls.Add(Me.rbtDecorateTag)
        Me.grTemplate.Controls.Add(Me.rbtTagEdit)
        Me.grTemplate.Controls.Add(Me.rbtConv2Template)
        Me.grTemplate.Controls.Add(Me.rbtConvFrTemplate)
        Me.grTemplate.Controls.Add(Me.rbtComment2Val)
        Me.grTemplate.Controls.Add(Me.rbtVal2Comment)
        Me.grTemplate.Controls.Add(Me.btnPreviewMappedData)
        Me.grTemplate.Controls.Add(Me.rbtnHideDesigner)
        Me.grTemplate.Id = "adxRibbonGroup_eec703e2f0524ecfa4d47708c9c4e078"
        Me.grTemplate.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.grTemplate.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.grTemplate.SuperTip = "Design Lanletec Template"
        '
        'rbtnUserTables
        '
        Me.rbtnUserTables.Caption = "User Tables"
        Me.rbtnUserTables.Id = "adxRibbonButton_7da3ec7cb019433fbfc7e752f08bd2df"
        Me.rbtnUserTables.Image = 6
        Me.rbtnUserTables.ImageList = Me.ImageList2
        Me.rbtnUserTables.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtnUserTables.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnUserTables.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbtDesign
        '
        Me.rbtDesign.Caption = "Design"
        Me.rbtDesign.Id = "adxRibbonButton_47ad3f9e44964f1983266fff0ce65e01"
        Me.rbtDesign.Image = 8
        Me.rbtDesign.ImageList = Me.ImageList2
        Me.rbtDesign.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtDesign.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtDesign.ScreenTip = "Design a report template for serveral output:  Excel, Lanletec ERP, and Lanletec We" & _
            "b"
        Me.rbtDesign.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        Me.rbtDesign.SuperTip = "Open the data dictionary window. Use this function only for authoring a report te" & _
            "mplate. All the settings come from the <#Config> sheet. "
        '
        'rbtRun
        '
        Me.rbtRun.Caption = "Run"
        Me.rbtRun.Id = "adxRibbonButton_7788784dc3aa430eac3bc6461e578536"
        Me.rbtRun.Image = 7
        Me.rbtRun.ImageList = Me.ImageList2
        Me.rbtRun.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtRun.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtRun.ScreenTip = "Test your report template. Just hit Run"
        Me.rbtRun.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        Me.rbtRun.SuperTip = "Generate a report from currently editing report template. Report writer use this " & _
            "function to test the report output after designing."
        '
        'rbtSubmit
        '
        Me.rbtSubmit.Caption = "Submit Template"
        Me.rbtSubmit.Id = "adxRibbonButton_c245225ddfdd48c787d1037eb2ba7f36"
        Me.rbtSubmit.Image = 9
        Me.rbtSubmit.ImageList = Me.ImageList2
        Me.rbtSubmit.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtSubmit.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtSubmit.ScreenTip = "Submit your report template to the live system"
        Me.rbtSubmit.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        Me.rbtSubmit.SuperTip = "The report template is copied to the template shared folder. That means all Phoebu" & _
            "s Web users, Lanletec Winform users are updated with the new report now"
        '
        'AdxRibbonSeparator3
        '
        Me.AdxRibbonSeparator3.Id = "adxRibbonSeparator_9ae9f6f6f44d49efa1f660da9519842f"
        Me.AdxRibbonSeparator3.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtDefineBand
        '
        Me.rbtDefineBand.Caption = "Define Band"
        Me.rbtDefineBand.Id = "adxRibbonButton_b5bb9fd62bd44bb3931b965d5e555882"
        Me.rbtDefineBand.Image = 9
        Me.rbtDefineBand.ImageList = Me.ImageList1
        Me.rbtDefineBand.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtDefineBand.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtDefineBand.ScreenTip = "Data Band"
        Me.rbtDefineBand.SuperTip = "Every data item must sit inside its data band. Data band is a Excel range with th" & _
            "e name equal the table name inside __ or _ or I or II characters."
        '
        'rbtDecorateTag
        '
        Me.rbtDecorateTag.Caption = "Decorate Tag"
        Me.rbtDecorateTag.Id = "adxRibbonButton_80a0f718e204493e9af3f1e073493fe6"
        Me.rbtDecorateTag.Image = 11
        Me.rbtDecorateTag.ImageList = Me.ImageList1
        Me.rbtDecorateTag.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtDecorateTag.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtTagEdit
        '
        Me.rbtTagEdit.Caption = "Tag Edit"
        Me.rbtTagEdit.Id = "adxRibbonButton_752f6de5a1b941b4921224037c4ec6e8"
        Me.rbtTagEdit.Image = 18
        Me.rbtTagEdit.ImageList = Me.ImageList1
        Me.rbtTagEdit.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtTagEdit.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtConv2Template
        '
        Me.rbtConv2Template.Caption = "Xls -> Template"
        Me.rbtConv2Template.Description = "Add Config Sheet. Add TT_VELSARIA_EB"
        Me.rbtConv2Template.Id = "adxRibbonButton_a5948be3f48043b991260ccbbba093ae"
        Me.rbtConv2Template.Image = 12
        Me.rbtConv2Template.ImageList = Me.ImageList1
        Me.rbtConv2Template.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtConv2Template.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtConv2Template.ScreenTip = "Excel -> Lanletec Report Template"
        Me.rbtConv2Template.SuperTip = resources.GetString("rbtConv2Template.SuperTip")
        '
        'rbtConvFrTemplate
        '
        Me.rbtConvFrTemplate.Caption = "Template->Xls"
        Me.rbtConvFrTemplate.Description = "Remove TT_VELSARIA. "
        Me.rbtConvFrTemplate.Id = "adxRibbonButton_234a26b8100a4552b797d3129432086d"
        Me.rbtConvFrTemplate.Image = 13
        Me.rbtConvFrTemplate.ImageList = Me.ImageList1
        Me.rbtConvFrTemplate.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbtConvFrTemplate.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtConvFrTemplate.ScreenTip = "Convert Lanletec template to a normal Excel file"
        Me.rbtConvFrTemplate.SuperTip = "Convert a template to an Excel file . This function removes the TT_VELSARIA_EB functio" & _
            "n defined in Code Module. After conversion, TT_VELSARIA_EB formula works as regular E" & _
            "xcel function."
        '
        'rbtComment2Val
        '
        Me.rbtComment2Val.Caption = "Comment->Value"
        Me.rbtComment2Val.Id = "adxRibbonButton_7a32d52335c641c79c2a5c3d4197ec0f"
        Me.rbtComment2Val.Image = 16
        Me.rbtComment2Val.ImageList = Me.ImageList1
        Me.rbtComment2Val.ImageTransparentColor = System.Drawing.Color.White
        Me.rbtComment2Val.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtVal2Comment
        '
        Me.rbtVal2Comment.Caption = "Value->Comment"
        Me.rbtVal2Comment.Id = "adxRibbonButton_a05aeb46728b4ff49ec4f1dd77d0a1cd"
        Me.rbtVal2Comment.Image = 15
        Me.rbtVal2Comment.ImageList = Me.ImageList1
        Me.rbtVal2Comment.ImageTransparentColor = System.Drawing.Color.White
        Me.rbtVal2Comment.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'rbtnHideDesigner
        '
        Me.rbtnHideDesigner.Id = "adxRibbonDialogBoxLauncher_47e328cc6bb24b5e8d8747fecf3c091b"
        Me.rbtnHideDesigner.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.rbtnHideDesigner.ScreenTip = "Hide Designer"
        Me.rbtnHideDesigner.SuperTip = "Hide Designer - Simple Mode"
        '
        'btnPreviewMappedData
        '
        Me.btnPreviewMappedData.Caption = "PreviewMappedData"
        Me.btnPreviewMappedData.Id = "adxRibbonButton_fe23bdd697cb440fb9aac310e369b9f9"
        Me.btnPreviewMappedData.Image = 10
        Me.btnPreviewMappedData.ImageList = Me.ImageList1
        Me.btnPreviewMappedData.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.btnPreviewMappedData.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'AddinModule
        '
        Me.AddinName = "SoldeLio"
        Me.HandleShortcuts = True
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel

    End Sub

#End Region

End Class
