' Provides a small lookup link placed beside a Krypton text box. Clicking it or pressing F5 in the
' box opens ValueSelector and writes the chosen value back into the box. Each text change then
' looks up the typed code, either in the runtime LinkSource list or in the list found for
' LinkSourceCode, and shows the matching description in DescriptionLabel. Click, key and text
' events all funnel through RouteCommand as named commands. On Load the control places itself at
' the text box's right edge, may derive a source code from the box's name and picks a lookup or
' calendar icon, and it then mirrors the box's visibility onto itself and its labels.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports ComponentFactory.Krypton.Toolkit
Imports velvatix
Imports velvatix.Helper
Imports velvatix.UI

''' <summary>
''' A small user control which provide couple of feature. When placed next to a
''' Textbox, invoking a valueselector
''' </summary>
Public Class QueryLink

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Handed to ValueSelector.SelectValue as its prompt when a query opens.
    ''' </summary>
    Private _prompt As String = String.Empty
    ''' <summary>
    ''' prompt string of the dialog
    ''' </summary>
    <Category("Query Link Setup"), _
    BrowsableAttribute(True), _
    DescriptionAttribute("Prompt String of the dialog"), _
    ReadOnlyAttribute(False), _
    BindableAttribute(False), _
    DesignOnlyAttribute(False)> _
    Public Property Prompt() As String
        Get
            Return _prompt
        End Get
        Set(ByVal Value As String)
            _prompt = Value
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets this box's KeyDown, TextChanged and VisibleChanged events drive the handlers
    ''' below; Load does no setup while it is unset.
    ''' </summary>
    Private WithEvents _linkTextBox As ComponentFactory.Krypton.Toolkit.KryptonTextBox = Nothing
    <Category("Query Link Setup"), _
    BrowsableAttribute(True), _
    Description("Select the text box this query link attached to"), _
    ReadOnlyAttribute(False), _
    BindableAttribute(False), _
    DesignOnlyAttribute(False)> _
    Public Property LinkTextBox() As ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Get
            Return Me._linkTextBox
        End Get
        Set(ByVal value As ComponentFactory.Krypton.Toolkit.KryptonTextBox)
            Me._linkTextBox = value
        End Set
    End Property


    ''' <summary>
    ''' Used to find the lookup list when no LinkSource is set. Load can fill it from the text box
    ''' name, and the value "Period" selects the calendar icon.
    ''' </summary>
    Private _linkSourceCode As String = String.Empty
    ''' <summary>
    ''' T0-T9,A0-A9,...,CA,ND,AR,IR,NA,JD,CN,SN
    ''' </summary>
    <Category("Query Link Setup"), _
    BrowsableAttribute(True), _
    Description("T0-T9,A0-A9,...,CA,ND,AR,IR,NA,JD,CN,SN"), _
    TypeConverterAttribute(GetType(VELSARIA.LinkSourceCodes)), _
    ReadOnlyAttribute(False), _
    BindableAttribute(False), _
    DesignOnlyAttribute(False)> _
   Public Property LinkSourceCode As String
        Get
            Return _linkSourceCode
        End Get
        Set(ByVal value As String)
            ' Null or empty values are ignored, so the code cannot be cleared through this
            ' property; assigning "" keeps the previous code.
            If _linkSourceCode <> value And Not String.IsNullOrEmpty(value) Then
                _linkSourceCode = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Optional caption label whose visibility follows the text box.
    ''' </summary>
    Private WithEvents _linkLabel As ComponentFactory.Krypton.Toolkit.KryptonLabel = Nothing
    <Category("Query Link Setup"), _
    BrowsableAttribute(True), _
    DescriptionAttribute("Krypton Link Label"), _
    ReadOnlyAttribute(False), _
    BindableAttribute(False), _
    DesignOnlyAttribute(False)> _
    Public Property LinkLabel() As ComponentFactory.Krypton.Toolkit.KryptonLabel
        Get
            Return _linkLabel
        End Get
        Set(ByVal Value As KryptonLabel)
            _linkLabel = Value
        End Set
    End Property

    ''' <summary>
    ''' Optional label that receives the description of the code typed in the text box; while it is
    ''' unset, the Amend command does nothing.
    ''' </summary>
    Private _descriptionLabel As ComponentFactory.Krypton.Toolkit.KryptonLabel = Nothing
    <Category("Query Link Setup"), _
   BrowsableAttribute(True), _
   DescriptionAttribute("The description of selected item will be shown in this label"), _
   ReadOnlyAttribute(False), _
   BindableAttribute(False), _
   DesignOnlyAttribute(False)> _
    Public Property DescriptionLabel() As ComponentFactory.Krypton.Toolkit.KryptonLabel
        Get
            Return _descriptionLabel
        End Get
        Set(ByVal value As ComponentFactory.Krypton.Toolkit.KryptonLabel)
            _descriptionLabel = value
        End Set
    End Property

    ''' <summary>
    ''' When set, this list takes priority over LinkSourceCode both for the query dialog and for the
    ''' icon chosen on Load.
    ''' </summary>
    Private _linkSource As System.Collections.IEnumerable = Nothing
    <Browsable(False), _
    Bindable(False), _
    ReadOnlyAttribute(True), _
    DesignOnly(False), _
    DescriptionAttribute("Set this at runtime only. The list of the dialog"), _
    CategoryAttribute("Query Link Setup")> _
     Public Property LinkSource() As System.Collections.IEnumerable
        Get
            Return _linkSource
        End Get
        Set(ByVal Value As System.Collections.IEnumerable)
            _linkSource = Value
        End Set
    End Property

    Private _thelist As Object

    ''' <summary>
    ''' Shared across all instances and loaded on first use, so the resource is read once per
    ''' process.
    ''' </summary>
    Private Shared _lookupImg As System.Drawing.Image = Nothing
    Private ReadOnly Property LookUpImg() As System.Drawing.Image
        Get
            If _lookupImg Is Nothing Then
                _lookupImg = VELVATIX.Helper.SatResourceProxy.ResImg("miniLookup")
            End If
            Return QueryLink._lookupImg
        End Get
    End Property

    ''' <summary>
    ''' Same lazy shared caching as the lookup image, for the icon shown when the source code is
    ''' "Period".
    ''' </summary>
    Private Shared _calendarImg As System.Drawing.Image = Nothing
    Private ReadOnly Property CalendarImg() As System.Drawing.Image
        Get
            If _calendarImg Is Nothing Then
                _calendarImg = VELVATIX.Helper.SatResourceProxy.ResImg("miniCalendar")
            End If
            Return QueryLink._calendarImg
        End Get
    End Property

    ''' <summary>
    ''' Handles the commands sent by the event handlers, and a subclass can override it to handle
    ''' more. A name that matches no case, such as "Document" sent on F2, does nothing. Any
    ''' exception is logged instead of raised.
    ''' </summary>
    Protected Overridable Sub RouteCommand(ByVal cmd As String)

        ' Skipped at design time so the designer never opens dialogs or queries sources.
        If Me.DesignMode Then Exit Sub
        Try
            Select Case cmd
                Case "Help"
                    Exit Sub


                Case "Select"

                    Exit Sub
                Case "Amend"
                    If Not DescriptionLabel Is Nothing Then
                        Dim theText As String
                        Dim theItem As String
                        ' The code is compared after TrimEnd using case-sensitive Equals, so "AB
                        ' " matches an item coded "AB" but "ab" does not. With no match the label
                        ' shows "...".
                        theItem = Me._linkTextBox.Text
                        theText = "..."
                        If Me._linkSource Is Nothing Then

                            ' Without a runtime list, the candidates come from the list registered
                            ' for the source code.
                            Dim _list = velvatix.BO.LinkSources.DetectInfoListBySourceCode(_linkSourceCode)
                            For Each _item As IInfo In _list
                                If _item.Code.Equals(theItem.TrimEnd) Then
                                    theText = _item.Description
                                    Exit For
                                End If
                            Next
                        ElseIf CType(Me._linkSource, IList).Count > 0 AndAlso TypeOf CType(Me._linkSource, IList)(0) Is IInfo Then
                            For Each _item As IInfo In Me._linkSource
                                If _item.Code.Equals(theItem.TrimEnd) Then
                                    theText = _item.Description
                                    Exit For
                                End If
                            Next
                        End If
                        DescriptionLabel.Values.Text = StrUtilities.Nz(theText, "...")
                        Exit Sub
                    End If
                    Return
                Case "Complete"

                    Exit Sub

                Case "Escape"
                    Exit Sub
                Case "Query"
                    ' A missing, read-only or disabled text box opens no selector.
                    If LinkTextBox Is Nothing Then Exit Sub
                    If Me._linkTextBox.ReadOnly Then Exit Sub
                    If Not Me._linkTextBox.Enabled Then Exit Sub

                    'set parent form top most to false 
                    'so the value selector may show above parent form
                    Dim formTopmost As Control = Me.TopLevelControl
                    If TypeOf formTopmost Is XLBUI Then
                        CType(formTopmost, XLBUI).TopMost = False
                    ElseIf TypeOf formTopmost Is MappingDlg Then
                        CType(formTopmost, MappingDlg).TopMost = False
                    End If

                    ' With a runtime list, the current text is passed as the starting value; with
                    ' only a source code, the selector starts empty. Assigning the result raises
                    ' TextChanged, which runs Amend and refreshes the description.
                    If Not Me._linkSource Is Nothing Then
                        Me._linkTextBox.Text = ValueSelector.SelectValue( _
                            Me._linkSource, _prompt, LinkTextBox.Text, Nothing, "")
                    Else
                        Me._linkTextBox.Text = ValueSelector.SelectValue( _
                            Me._linkSourceCode, _prompt, "", Nothing, "")
                    End If
                    Me._linkTextBox.Focus()

                    ' Restores TopMost on the same form types that were lowered above.
                    If TypeOf formTopmost Is XLBUI Then
                        CType(formTopmost, XLBUI).TopMost = True
                    ElseIf TypeOf formTopmost Is MappingDlg Then
                        CType(formTopmost, MappingDlg).TopMost = True
                    End If

            End Select
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub


    Private Sub LinkClicked(ByVal sender As Object, ByVal e As EventArgs) Handles Link.LinkClicked
        Me.RouteCommand("Query")
    End Sub

    Private Sub _linkTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _linkTextBox.KeyDown
        ' F5 runs the query and F1 routes to Help, which returns at once; other keys are ignored.
        If e.KeyCode = Keys.F5 Then
            Me.RouteCommand("Query")
        ElseIf e.KeyCode = Keys.F1 Then
            Me.RouteCommand("Help")
        ElseIf e.KeyCode = Keys.F2 Then
            Me.RouteCommand("Document")
        End If
    End Sub

    ''' <summary>
    ''' Every edit, including a value written back by a query, refreshes the description label.
    ''' </summary>
    Private Sub _linkTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _linkTextBox.TextChanged
        Me.RouteCommand("Amend")
    End Sub

    Private Sub _linkTextBox_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _linkTextBox.VisibleChanged
        If Me.DesignMode Then Exit Sub
        ' The control and both optional labels follow the text box, so hiding the box hides the
        ' whole group.
        Me.Visible = _linkTextBox.Visible
        If Not Me._linkLabel Is Nothing Then
            Me._linkLabel.Visible = Me._linkTextBox.Visible
        End If
        If Not Me._descriptionLabel Is Nothing Then
            Me._descriptionLabel.Visible = Me._linkTextBox.Visible
        End If
    End Sub

    Private Sub QueryLink_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Setup runs only at runtime, and only when a text box is attached.
        If Me.DesignMode Then Exit Sub
        If Me.LinkTextBox Is Nothing Then Exit Sub
        Me.LinkTextBox.Tag = String.Empty
        Me.TabStop = False
        Me.Link.TabStop = False

        Me.Size = New System.Drawing.Size(20, 20)
        ' Docks the 20x20 control against the text box's right edge: a box at (100, 40) with width
        ' 150 puts the control at (250, 40).
        Me.Location = New System.Drawing.Point(Me.LinkTextBox.Location.X + Me.LinkTextBox.Width, Me.LinkTextBox.Location.Y)
        Me.Link.Values.Text = String.Empty
        If Not _descriptionLabel Is Nothing Then
            _descriptionLabel.UseMnemonic = False
            _descriptionLabel.Text = "..."
        End If

        If Not Me._linkLabel Is Nothing Then
            _linkLabel.UseMnemonic = False
        End If

        Try
            ' Strips "KryptonTextBox" or "TextBox" plus any trailing digits from the box name to
            ' form a lookup key, so "CustomerKryptonTextBox2" becomes "Customer".
            Dim tbName As String = System.Text.RegularExpressions.Regex.Replace( _
                Me.LinkTextBox.Name, "KryptonTextBox[0-9]*|TextBox[0-9]*", String.Empty)
            If Not Me.LinkSource Is Nothing Then
                Me.Link.Values.Image = Me.LookUpImg
            Else
                ' A code set in the designer wins. The name-derived key is used only when no code
                ' is set, and an empty result leaves the code empty.
                If String.IsNullOrEmpty(Me._linkSourceCode) Then
                    Dim srcCode As String = velvatix.BO.LinkSources.GetSourceCodeByKey(tbName)
                    If Not String.IsNullOrEmpty(srcCode) Then Me._linkSourceCode = srcCode
                End If
                ' "Period" gets the calendar icon; every other code, including an empty one, gets
                ' the lookup icon.
                If Me._linkSourceCode = "Period" Then
                    Me.Link.Values.Image = Me.CalendarImg
                Else
                    Me.Link.Values.Image = Me.LookUpImg
                End If
            End If
        Catch ex As Exception
            ' A failure here is logged with the control name and not raised, so setup may stop
            ' partway.
            TextLogger.Log("Loading Query Link {0} failed", Me.Name)
            TextLogger.Log(ex)
        End Try
    End Sub
End Class
