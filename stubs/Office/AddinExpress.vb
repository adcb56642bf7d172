' Stand-in for Add-in Express (AddinExpress.MSO): the add-in modules, ribbon and command-bar controls and the Excel events, raised by the host.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Namespace AddinExpress.MSO

    Public Enum ADXOfficeHostApp
        ohaExcel = 1
    End Enum

    Public Enum ADXMsoBarProtection
        msoBarNoCustomize = 1
    End Enum

    Public Enum ADXMsoButtonStyle
        msoButtonAutomatic = 0
        msoButtonIcon = 1
        msoButtonIconAndCaption = 3
        msoButtonIconAndCaptionBelow = 11
    End Enum

    Public Enum ADXRibbons
        msrExcelWorkbook = 1
    End Enum

    Public Enum ADXRibbonXControlSize
        Large = 1
    End Enum

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    ''' <summary>
    ''' A COM add-in module. Its designer components (created with the module's container) are its ribbon,
    ''' command bars and event sinks. Setting HostApplication connects it to the host: it appears in
    ''' COMAddIns under its ProgId and its ADXExcelAppEvents receive the application's events.
    ''' </summary>
    Public Class ADXAddinModule
        Inherits Component

        Public Event AddinStartupComplete As EventHandler
        Private _host As Object

        Public Property AddinName As String
        Public Property HandleShortcuts As Boolean
        Public Property SupportedApps As ADXOfficeHostApp

        Public Property HostApplication As Object
            Get
                Return _host
            End Get
            Set(value As Object)
                _host = value
                Dim app = TryCast(value, Excel._Application)
                If app Is Nothing Then Return
                Dim progId = [GetType]().GetCustomAttribute(Of ProgIdAttribute)()
                If progId IsNot Nothing Then app.COMAddIns.Add(New Microsoft.Office.Core.COMAddIn(progId.Value, AddinName, Me))
                Dim c = GetContainer()
                If c Is Nothing Then Return
                For Each ev In c.Components.OfType(Of ADXExcelAppEvents)()
                    ev.Connect(app)
                Next
            End Set
        End Property

        Public Overridable Function GetContainer() As IContainer
            Return Nothing
        End Function

        ''' <summary>
        ''' Removes nothing in this stub, while Add-in Express removes the add-in's command-bar
        ''' controls from the host application here.
        ''' </summary>
        Public Overridable Sub UninstallControls()
        End Sub

        ''' <summary>
        ''' Registration does nothing in this stub, while Add-in Express writes the add-in's COM and
        ''' Office registry entries here.
        ''' </summary>
        Public Shared Sub ADXRegister(t As Type)
        End Sub

        ''' <summary>
        ''' Unregistration likewise does nothing in this stub.
        ''' </summary>
        Public Shared Sub ADXUnregister(t As Type)
        End Sub

        Public Sub RaiseAddinStartupComplete()
            RaiseEvent AddinStartupComplete(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>An Excel automation add-in whose public functions are worksheet functions.</summary>
    Public Class ADXExcelAddinModule
        Inherits Component

        Public Property HostApplication As Object

        ''' <summary>
        ''' Registering the automation add-in does nothing in this stub, unlike Add-in Express,
        ''' which writes its registry entries.
        ''' </summary>
        Public Shared Sub ADXExcelAddinRegister(t As Type)
        End Sub

        ''' <summary>
        ''' Unregistering the automation add-in likewise does nothing in this stub.
        ''' </summary>
        Public Shared Sub ADXExcelAddinUnregister(t As Type)
        End Sub
    End Class

    Public Class ADXExcelSheetBeforeEventArgs
        Inherits EventArgs

        Public Property Cancel As Boolean
    End Class

    ''' <summary>Hands on the host application's sheet and workbook events.</summary>
    Public Class ADXExcelAppEvents
        Inherits Component

        Public Event SheetSelectionChange(sender As Object, sheet As Object, range As Object)
        Public Event SheetChange(sender As Object, sheet As Object, range As Object)
        Public Event SheetBeforeDoubleClick(sender As Object, e As ADXExcelSheetBeforeEventArgs)
        Public Event SheetFollowHyperlink(sender As Object, sheet As Object, hyperlink As Object)
        Public Event WorkbookOpen(sender As Object, hostObj As Object)

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Friend Sub Connect(app As Excel._Application)
            AddHandler app.SheetSelectionChange, Sub(sh, target) RaiseEvent SheetSelectionChange(Me, sh, target)
            AddHandler app.SheetChange, Sub(sh, target) RaiseEvent SheetChange(Me, sh, target)
            AddHandler app.SheetBeforeDoubleClick, Sub(sh As Object, target As Excel.Range, ByRef cancel As Boolean)
                                                       Dim e As New ADXExcelSheetBeforeEventArgs With {.Cancel = cancel}
                                                       RaiseEvent SheetBeforeDoubleClick(Me, e)
                                                       cancel = e.Cancel
                                                   End Sub
            AddHandler app.SheetFollowHyperlink, Sub(sh, link) RaiseEvent SheetFollowHyperlink(Me, sh, link)
            AddHandler app.WorkbookOpen, Sub(wb) RaiseEvent WorkbookOpen(Me, wb)
        End Sub
    End Class

    ''' <summary>Common part of the ribbon and command-bar controls: caption, visibility, state, children;
    ''' Changed tells a host view to redraw.</summary>
    Public MustInherit Class ADXControlBase
        Inherits Component

        Public Event Changed As EventHandler
        Private _caption As String
        Private _visible As Boolean = True
        Private _enabled As Boolean = True

        Protected Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public ReadOnly Property Controls As New List(Of ADXControlBase)

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                Change(_caption, value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                Change(_visible, value)
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                Change(_enabled, value)
            End Set
        End Property

        Protected Sub Change(Of T)(ByRef field As T, value As T)
            If Equals(field, value) Then Return
            field = value
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class ADXCommandBar
        Inherits ADXControlBase

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property CommandBarName As String
        Public Property CommandBarTag As String
        Public Property Description As String
        Public Property Protection As ADXMsoBarProtection
        Public Property SupportedApps As ADXOfficeHostApp
        Public Property Temporary As Boolean
        Public Property UpdateCounter As Integer
    End Class

    ''' <summary>Controls added to a host context menu (CommandBarName, e.g. "Cell").</summary>
    Public Class ADXContextMenu
        Inherits ADXCommandBar

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property SupportedApp As ADXOfficeHostApp
    End Class

    ''' <summary>A command-bar control; a plain one is a separator.</summary>
    Public Class ADXCommandBarControl
        Inherits ADXControlBase

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property BeginGroup As Boolean
        Public Property ControlTag As String
        Public Property Temporary As Boolean
        Public Property UpdateCounter As Integer
        Public Property Width As Integer
    End Class

    Public Class ADXCommandBarPopup
        Inherits ADXCommandBarControl

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXCommandBarButton
        Inherits ADXCommandBarControl

        Public Event Click(sender As Object)

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property DescriptionText As String
        Public Property Image As Integer
        Public Property ImageList As ImageList
        Public Property ImageTransparentColor As Color
        Public Property Style As ADXMsoButtonStyle
        Public Property TooltipText As String

        Public Sub PerformClick()
            RaiseEvent Click(Me)
        End Sub
    End Class

    Public MustInherit Class ADXRibbonControl
        Inherits ADXControlBase
        Implements IRibbonControl

        Protected Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property Id As String Implements IRibbonControl.Id
        Public Property ImageTransparentColor As Color
        Public Property Ribbons As ADXRibbons
        Public Property ScreenTip As String
        Public Property SuperTip As String
    End Class

    Public Class ADXRibbonTab
        Inherits ADXRibbonControl

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonGroup
        Inherits ADXRibbonControl

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property AutoScale As Boolean
        Public Property CenterVertically As Boolean
    End Class

    Public Class ADXRibbonButton
        Inherits ADXRibbonControl

        Public Event OnClick(sender As Object, control As IRibbonControl, pressed As Boolean)
        Private _pressed As Boolean

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property Description As String
        Public Property Image As Integer
        Public Property ImageList As ImageList
        Public Property Size As ADXRibbonXControlSize
        Public Property ToggleButton As Boolean

        Public Property Pressed As Boolean
            Get
                Return _pressed
            End Get
            Set(value As Boolean)
                Change(_pressed, value)
            End Set
        End Property

        ''' <summary>Clicks the button (a toggle button changes Pressed first).</summary>
        Public Sub PerformClick()
            If ToggleButton Then Pressed = Not Pressed
            RaiseEvent OnClick(Me, Me, Pressed)
        End Sub
    End Class

    Public Class ADXRibbonDialogBoxLauncher
        Inherits ADXRibbonControl

        Public Event OnAction(sender As Object, control As IRibbonControl, pressed As Boolean)

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Sub PerformAction()
            RaiseEvent OnAction(Me, Me, False)
        End Sub
    End Class

    Public Class ADXRibbonEditBox
        Inherits ADXRibbonControl

        Public Event OnChange(sender As Object, Control As IRibbonControl, text As String)
        Private _text As String = ""

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property ShowCaption As Boolean = True

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                Change(_text, value)
            End Set
        End Property

        ''' <summary>The user typed text and left the box.</summary>
        Public Sub PerformChange(value As String)
            Text = value
            RaiseEvent OnChange(Me, Me, value)
        End Sub
    End Class

    Public Class ADXRibbonLabel
        Inherits ADXRibbonControl

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonSeparator
        Inherits ADXRibbonControl

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

End Namespace
