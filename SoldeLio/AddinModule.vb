' Declares the fields of an Add-in Express module for Excel, registered to COM under a fixed
' ProgId and Guid. A shared sign-in flag sits beside per-instance state: the current Excel cell,
' and fixed column and row numbers for a user table and variable columns on a sheet. Most members
' are WithEvents references to UI controls. Many command names appear both as ribbon buttons and
' as command-bar or context-menu buttons, plus one Excel application-events component. Only
' declarations are here, so no call order is fixed by this code.
Imports System.Security
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports LanletecDL
Imports ComponentFactory.Krypton.Toolkit
Imports velvatix.Core
Imports velvatix.Core.XL
Imports SoldeLio.Common


<ProgId("SoldeLio.AddinModule"), Guid("3262EE25-5DB3-450E-9651-0326A1DE93F6")>
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region " Variables Declarations"

    ''' <summary>
    ''' Being Shared, this flag is one value across all AddinModule instances in the process rather
    ''' than one per module, and it starts False until some code sets it.
    ''' </summary>
    Public Shared _isAuthenticated As Boolean = False
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Holds a reference to an Excel COM Range object rather than a copy of cell data, so what it
    ''' shows follows the live workbook.
    ''' </summary>
    Private _currentCell As Excel.Range
    ''' <summary>
    ''' With the name and content constants below, these fix the user-table columns as name 1,
    ''' content 2, filter 3 and description 5; no constant here claims column 4.
    ''' </summary>
    Private Const UserTableCol_Filter As Integer = 3
    Private Const UserTableCol_Content As Integer = 2
    Private Const UserTableCol_Desc As Integer = 5
    Private Const UserTableCol_Name As Integer = 1
    ''' <summary>
    ''' User variables use a pair of adjacent columns, 13 for the variable and 14 for its content,
    ''' the same one-apart pairing as the design-time columns 16 and 17.
    ''' </summary>
    Private Const UserVarCol As Integer = 13
    Private Const UserVarCol_Content As Integer = 14
    Private Const DesignTimeVarCol As Integer = 16 'not used, here for refrence
    Private Const DesignTimeVarCol_Content As Integer = 17 'not used, here for refrence

    ''' <summary>
    ''' Row number stored as a constant, so every use of it shares one fixed value that can only
    ''' change by editing it here.
    ''' </summary>
    Private Const startRow As Integer = 10


    ''' <summary>
    ''' Being declared WithEvents lets methods with Handles clauses receive this control's events.
    ''' The same holds for each control field below, and assigning a new object to one of these
    ''' fields moves those handlers to it.
    ''' </summary>
    Friend WithEvents AdxCommandBar1 As AddinExpress.MSO.ADXCommandBar
    Friend WithEvents LanletecContextMenu As AddinExpress.MSO.ADXContextMenu
    Friend WithEvents btnFormulaLink As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents AdxCommandBarPopup1 As AddinExpress.MSO.ADXCommandBarPopup
    ''' <summary>
    ''' Excel application events reach Handles methods only through this WithEvents field, so event
    ''' handling depends on it being assigned.
    ''' </summary>
    Friend WithEvents adxExcelEvents As AddinExpress.MSO.ADXExcelAppEvents
    Friend WithEvents mnuFormulaLink As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents btnLogOut As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btnLogin As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btnAbout As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btnAnalyse As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents LanletecRibbon As AddinExpress.MSO.ADXRibbonTab

    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents grLanletec As AddinExpress.MSO.ADXRibbonGroup
    ''' <summary>
    ''' This ribbon button and btnFormulaLink and mnuFormulaLink are separate controls of different
    ''' types; a change to one command may need making on each.
    ''' </summary>
    Friend WithEvents rbtnFormulaLink As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtnAnalyse As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtnAbout As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtnRecalculate As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnRecalculate As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents AdxCommandBarControl1 As AddinExpress.MSO.ADXCommandBarControl
    Friend WithEvents mnuRecalculate As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents rbtnLogin As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtnLogOut As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnRecalculateWorksheet As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btnRecalculateWokbook As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents rbtnRecalculateWorksheet As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtnRecalculateWorkbook As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents mnuRecalculateWorksheet As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mnuRecalculateWokbook As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mnuAnalyse As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btnChangeDB As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtRun As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btsCD As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btsRun As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents mnuCommand As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents rbtAddComments As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents mnuAddComment As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btnAddComment As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents AdxRibbonSeparator3 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents rbtDecorateTag As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtDefineBand As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtDesign As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtImport As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents mnuDesign As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btnDesign As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents btnTag As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents grAction As AddinExpress.MSO.ADXRibbonGroup
    ''' <summary>
    ''' This ribbon edit box is the only text-entry control among these fields; the rest are
    ''' buttons, groups, separators, a label and dialog launchers.
    ''' </summary>
    Friend WithEvents txtActionBox As AddinExpress.MSO.ADXRibbonEditBox
    Friend WithEvents AdxRibbonSeparator4 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents AdxRibbonLabel1 As AddinExpress.MSO.ADXRibbonLabel
    Friend WithEvents rbtSubmit As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnSubmit As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents grTemplate As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbtConv2Template As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtConvFrTemplate As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtComment2Val As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtVal2Comment As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtLanletecHelp As AddinExpress.MSO.ADXRibbonDialogBoxLauncher
    Friend WithEvents rbtReportDesign As AddinExpress.MSO.ADXRibbonDialogBoxLauncher
    Friend WithEvents grRecalculate As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbtCalculationMode As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtTagEdit As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtnUserTables As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator1 As AddinExpress.MSO.ADXRibbonSeparator

    ''' <summary>
    ''' Unlike the controls around it, this public field is not WithEvents, so no Handles clause can
    ''' bind to its events, and any class can read or replace it.
    ''' </summary>
    Public CurrentTextBox As ComponentFactory.Krypton.Toolkit.KryptonTextBox

    Friend WithEvents rbtnCommand As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents mnuCmd As AddinExpress.MSO.ADXCommandBarButton
    Friend WithEvents rbtnHideDesigner As AddinExpress.MSO.ADXRibbonDialogBoxLauncher
    Friend WithEvents rbtSendMail As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbtSendSMS As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnPreviewMappedData As AddinExpress.MSO.ADXRibbonButton
#End Region

End Class
