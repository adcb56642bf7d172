' Stand-in for ComponentFactory.Krypton.Toolkit (not served here): the Krypton controls as thin subclasses of the matching Windows Forms controls.
Imports System.ComponentModel

Namespace ComponentFactory.Krypton.Toolkit

    Public Class KryptonForm
        Inherits Form
        Public Sub New()
            ButtonSpecs = New ButtonSpecAnyCollection(Me)
        End Sub
        ''' <summary>
        ''' Stored only, so no tooltips appear. The button specs become plain buttons in the client
        ''' area at the form's top right, whereas Krypton places them in its own drawn caption bar.
        ''' </summary>
        Public Property AllowButtonSpecToolTips As Boolean
        Public ReadOnly Property ButtonSpecs As ButtonSpecAnyCollection
        ''' <summary>Extra caption text (shown after the title in Krypton; kept here).</summary>
        Public Property TextExtra As String = String.Empty
    End Class

    Public Class KryptonPanel
        Inherits Panel
        Implements ISupportInitialize
        ''' <summary>
        ''' PanelBackStyle and StateCommon are stored but never applied, so the panel keeps the
        ''' ordinary Windows Forms background, whereas Krypton paints the palette background.
        ''' </summary>
        Public Property PanelBackStyle As PaletteBackStyle = PaletteBackStyle.PanelClient
        Public ReadOnly Property StateCommon As New PaletteBack
        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>Text, extra text and image of a label, button or radio button.</summary>
    Public Class ContentValues
        Private ReadOnly _owner As Control
        Private _extraText As String = String.Empty
        Private _image As Image

        Friend Sub New(owner As Control)
            _owner = owner
        End Sub

        Public Property Text As String
            Get
                Return _owner.Text
            End Get
            Set(value As String)
                _owner.Text = value
            End Set
        End Property

        ''' <summary>
        ''' On KryptonButton, KryptonRadioButton and KryptonCheckBox the extra text is kept but
        ''' never drawn; only KryptonLabel shows it, after the text and a space, whereas Krypton
        ''' draws it on all of these.
        ''' </summary>
        Public Property ExtraText As String
            Get
                Return _extraText
            End Get
            Set(value As String)
                _extraText = If(value, String.Empty)
                _owner.Invalidate()
            End Set
        End Property

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                If TypeOf _owner Is ButtonBase Then
                    With DirectCast(_owner, ButtonBase)
                        .Image = value
                        .ImageAlign = ContentAlignment.MiddleLeft
                        .TextImageRelation = TextImageRelation.ImageBeforeText
                    End With
                End If
                _owner.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' ImageTransparentColor and the ImageStates images are stored but never used, whereas
        ''' Krypton makes that colour transparent and shows the checked-state images.
        ''' </summary>
        Public Property ImageTransparentColor As Color
        Public ReadOnly Property ImageStates As New ButtonImageStates
    End Class

    Public Class ButtonImageStates
        Public Property ImageCheckedNormal As Image
        Public Property ImageCheckedPressed As Image
        Public Property ImageCheckedTracking As Image
    End Class

    ''' <summary>Heading, description and image of a header; the owner redraws on change.</summary>
    Public Class HeaderValues
        Private ReadOnly _changed As Action
        Private _heading As String = String.Empty
        Private _description As String = String.Empty
        Private _image As Image

        Friend Sub New(changed As Action)
            _changed = changed
        End Sub

        Public Property Heading As String
            Get
                Return _heading
            End Get
            Set(value As String)
                _heading = If(value, String.Empty)
                _changed()
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                _description = If(value, String.Empty)
                _changed()
            End Set
        End Property

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                _changed()
            End Set
        End Property

        ''' <summary>Draws image, bold heading and description from the left of a header area.</summary>
        Friend Sub Draw(g As Graphics, r As Rectangle, font As Font, color As Color)
            Dim x = r.X + 4
            If _image IsNot Nothing Then
                g.DrawImage(_image, New Rectangle(x, r.Y + (r.Height - _image.Height) \ 2, _image.Width, _image.Height))
                x += _image.Width + 4
            End If
            Dim flags = TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis
            Using bold As New Font(font, FontStyle.Bold)
                TextRenderer.DrawText(g, _heading, bold, New Rectangle(x, r.Y, Math.Max(0, r.Right - x), r.Height), color, flags)
                x += TextRenderer.MeasureText(_heading, bold).Width
            End Using
            TextRenderer.DrawText(g, _description, font, New Rectangle(x, r.Y, Math.Max(0, r.Right - x), r.Height), color, flags)
        End Sub
    End Class

    ''' <summary>Label drawn by itself (not a Label, so code can tell the two apart).</summary>
    <DefaultProperty("Text")>
    Public Class KryptonLabel
        Inherits Control
        Private _labelStyle As LabelStyle

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.Selectable, False)
            BackColor = Color.Transparent
            TabStop = False
            Values = New ContentValues(Me)
            AutoSize = True
        End Sub

        Public ReadOnly Property Values As ContentValues
        Public Property UseMnemonic As Boolean = True

        ''' <summary>
        ''' Only switches the font between bold and regular, whereas Krypton applies the label's
        ''' whole palette style.
        ''' </summary>
        Public Property LabelStyle As LabelStyle
            Get
                Return _labelStyle
            End Get
            Set(value As LabelStyle)
                _labelStyle = value
                Font = New Font(Font, If(value = LabelStyle.BoldControl, FontStyle.Bold, FontStyle.Regular))
            End Set
        End Property

        <Browsable(True), DefaultValue(True)>
        Public Overrides Property AutoSize As Boolean
            Get
                Return MyBase.AutoSize
            End Get
            Set(value As Boolean)
                MyBase.AutoSize = value
                FitSize()
            End Set
        End Property

        Private ReadOnly Property ShownText As String
            Get
                Return If(Values.ExtraText.Length > 0, Text & " " & Values.ExtraText, Text)
            End Get
        End Property

        Protected Overridable ReadOnly Property TextFont As Font
            Get
                Return Font
            End Get
        End Property

        Private ReadOnly Property Flags As TextFormatFlags
            Get
                Return TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or If(UseMnemonic, TextFormatFlags.Default, TextFormatFlags.NoPrefix)
            End Get
        End Property

        Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
            Dim s = TextRenderer.MeasureText(ShownText, TextFont, Size.Empty, Flags)
            Dim img = Values.Image
            Return New Size(s.Width + 4 + If(img Is Nothing, 0, img.Width + 2), Math.Max(s.Height, If(img Is Nothing, 0, img.Height)) + 4)
        End Function

        Private Sub FitSize()
            If AutoSize AndAlso Values IsNot Nothing Then Size = GetPreferredSize(Size.Empty)
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            FitSize()
            Invalidate()
        End Sub

        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            FitSize()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim x = 2
            If Values.Image IsNot Nothing Then
                e.Graphics.DrawImage(Values.Image, x, (Height - Values.Image.Height) \ 2)
                x += Values.Image.Width + 2
            End If
            Dim fore = If(Enabled, ForeColor, SystemColors.GrayText)
            TextRenderer.DrawText(e.Graphics, ShownText, TextFont, New Rectangle(x, 0, Width - x, Height), fore, Flags)
        End Sub
    End Class

    Public Class KryptonLinkLabel
        Inherits KryptonLabel
        Private _linkFont As Font

        Public Event LinkClicked As EventHandler

        Public Sub New()
            Cursor = Cursors.Hand
            ForeColor = Color.Blue
        End Sub

        Protected Overrides ReadOnly Property TextFont As Font
            Get
                If _linkFont Is Nothing OrElse Not _linkFont.FontFamily.Equals(Font.FontFamily) OrElse _linkFont.Size <> Font.Size Then _linkFont = New Font(Font, Font.Style Or FontStyle.Underline)
                Return _linkFont
            End Get
        End Property

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            RaiseEvent LinkClicked(Me, e)
        End Sub
    End Class

    ''' <summary>
    ''' This is a plain Windows Forms Button, so it passes type tests for Button, unlike Krypton's
    ''' KryptonButton, which is not a Button subclass.
    ''' </summary>
    Public Class KryptonButton
        Inherits Button
        Public Sub New()
            Values = New ContentValues(Me)
        End Sub
        Public ReadOnly Property Values As ContentValues
    End Class

    Public Class KryptonRadioButton
        Inherits RadioButton
        Public Sub New()
            AutoSize = True
            Values = New ContentValues(Me)
        End Sub
        Public ReadOnly Property Values As ContentValues
    End Class

    Public Class KryptonCheckBox
        Inherits CheckBox
        Public Sub New()
            AutoSize = True
            Values = New ContentValues(Me)
        End Sub
        Public ReadOnly Property Values As ContentValues
    End Class

    Public Class KryptonComboBox
        Inherits ComboBox
    End Class

    Public Class KryptonRichTextBox
        Inherits RichTextBox
        Public ReadOnly Property StateCommon As New PaletteTriple
    End Class

    ''' <summary>A control holding an inner TextBox (exposed as TextBox); its events are raised by this control.</summary>
    <DefaultEvent("TextChanged"), DefaultProperty("Text")>
    Public Class KryptonTextBox
        Inherits Control
        Private WithEvents _tb As New TextBox With {.Dock = DockStyle.Fill}

        Public Sub New()
            SetStyle(ControlStyles.Selectable, False)
            Controls.Add(_tb)
            Size = New Size(100, _tb.PreferredHeight)
            StateCommon.Content.Changed = Sub() If StateCommon.Content.Font IsNot Nothing Then _tb.Font = StateCommon.Content.Font
            StateCommon.Back.Changed = Sub() _tb.BackColor = StateCommon.Back.Color1
        End Sub

        Public ReadOnly Property TextBox As TextBox
            Get
                Return _tb
            End Get
        End Property

        ''' <summary>
        ''' StateActive, AlwaysActive and PaletteMode are stored only; of StateCommon, just
        ''' Content.Font and Back.Color1 reach the inner TextBox, through the Changed callbacks set
        ''' in the constructor, whereas Krypton styles the whole box from these states.
        ''' </summary>
        Public ReadOnly Property StateCommon As New PaletteTriple
        Public ReadOnly Property StateActive As New PaletteTriple
        Public Property AlwaysActive As Boolean = True
        Public Property PaletteMode As PaletteMode

        Public Overrides Property Text As String
            Get
                Return _tb.Text
            End Get
            Set(value As String)
                _tb.Text = value
            End Set
        End Property

        Public Property Multiline As Boolean
            Get
                Return _tb.Multiline
            End Get
            Set(value As Boolean)
                _tb.Multiline = value
            End Set
        End Property

        Public Property PasswordChar As Char
            Get
                Return _tb.PasswordChar
            End Get
            Set(value As Char)
                _tb.PasswordChar = value
            End Set
        End Property

        Public Property UseSystemPasswordChar As Boolean
            Get
                Return _tb.UseSystemPasswordChar
            End Get
            Set(value As Boolean)
                _tb.UseSystemPasswordChar = value
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return _tb.ReadOnly
            End Get
            Set(value As Boolean)
                _tb.ReadOnly = value
            End Set
        End Property

        Public Property SelectionStart As Integer
            Get
                Return _tb.SelectionStart
            End Get
            Set(value As Integer)
                _tb.SelectionStart = value
            End Set
        End Property

        Public Property SelectionLength As Integer
            Get
                Return _tb.SelectionLength
            End Get
            Set(value As Integer)
                _tb.SelectionLength = value
            End Set
        End Property

        Public Overrides Property AllowDrop As Boolean
            Get
                Return MyBase.AllowDrop
            End Get
            Set(value As Boolean)
                MyBase.AllowDrop = value
                _tb.AllowDrop = value
            End Set
        End Property

        Public Function GetCharIndexFromPosition(pt As Point) As Integer
            Return _tb.GetCharIndexFromPosition(pt)
        End Function

        Public Shadows Property TabStop As Boolean
            Get
                Return _tb.TabStop
            End Get
            Set(value As Boolean)
                _tb.TabStop = value
            End Set
        End Property

        Public Shadows Function Focus() As Boolean
            Return _tb.Focus()
        End Function

        Public Shadows Sub [Select]()
            _tb.Select()
        End Sub

        Private Sub Tb_TextChanged(sender As Object, e As EventArgs) Handles _tb.TextChanged
            OnTextChanged(e)
        End Sub

        Private Sub Tb_KeyDown(sender As Object, e As KeyEventArgs) Handles _tb.KeyDown
            OnKeyDown(e)
        End Sub

        Private Sub Tb_DoubleClick(sender As Object, e As EventArgs) Handles _tb.DoubleClick
            OnDoubleClick(e)
        End Sub

        Private Sub Tb_DragEnter(sender As Object, e As DragEventArgs) Handles _tb.DragEnter
            OnDragEnter(e)
        End Sub

        Private Sub Tb_DragOver(sender As Object, e As DragEventArgs) Handles _tb.DragOver
            OnDragOver(e)
        End Sub

        Private Sub Tb_DragDrop(sender As Object, e As DragEventArgs) Handles _tb.DragDrop
            OnDragDrop(e)
        End Sub
    End Class

    Public Class DataGridViewStyles
        Public Property Style As DataGridViewStyle
        Public Property StyleBackground As PaletteBackStyle
        Public Property StyleDataCells As GridStyle
        Public Property StyleRow As GridStyle
    End Class

    Public Class KryptonDataGridView
        Inherits DataGridView
        Public Sub New()
            BackgroundColor = SystemColors.Window
        End Sub

        ''' <summary>
        ''' GridStyles and StateCommon are stored but not applied, so the grid keeps Windows Forms
        ''' colours, whereas Krypton restyles cells and headers from them.
        ''' </summary>
        Public ReadOnly Property GridStyles As New DataGridViewStyles
        Public ReadOnly Property StateCommon As New PaletteTriple

        Public Property HideOuterBorders As Boolean
            Get
                Return BorderStyle = BorderStyle.None
            End Get
            Set(value As Boolean)
                BorderStyle = If(value, BorderStyle.None, BorderStyle.FixedSingle)
            End Set
        End Property
    End Class

    ''' <summary>SplitContainer whose Panel1/Panel2 are Krypton panels filling the split panels.</summary>
    Public Class KryptonSplitContainer
        Inherits SplitContainer
        Implements ISupportInitialize
        Private ReadOnly _panel1 As New KryptonPanel With {.Dock = DockStyle.Fill}
        Private ReadOnly _panel2 As New KryptonPanel With {.Dock = DockStyle.Fill}

        Public Sub New()
            MyBase.Panel1.Controls.Add(_panel1)
            MyBase.Panel2.Controls.Add(_panel2)
        End Sub

        Public Shadows ReadOnly Property Panel1 As KryptonPanel
            Get
                Return _panel1
            End Get
        End Property

        Public Shadows ReadOnly Property Panel2 As KryptonPanel
            Get
                Return _panel2
            End Get
        End Property

        ''' <summary>
        ''' Stored only; the ordinary splitter drawing ignores it, unlike in Krypton.
        ''' </summary>
        Public Property SeparatorStyle As SeparatorStyle

        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>Primary header drawn on top, optional secondary header at the bottom, Panel filling the rest.</summary>
    Public Class KryptonHeaderGroup
        Inherits Control
        Implements ISupportInitialize
        ''' <summary>
        ''' Header heights are fixed here and colours come from system colours; GroupBorderStyle,
        ''' HeaderStylePrimary and StateCommon are stored only, whereas Krypton sizes and styles the
        ''' headers from the palette.
        ''' </summary>
        Private Const PrimaryHeight As Integer = 26, SecondaryHeight As Integer = 22
        Private _secondaryVisible As Boolean = True

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            ValuesPrimary = New HeaderValues(AddressOf Invalidate)
            ValuesSecondary = New HeaderValues(AddressOf Invalidate)
            Controls.Add(Panel)
        End Sub

        Public ReadOnly Property Panel As New KryptonPanel With {.Dock = DockStyle.Fill}
        Public ReadOnly Property ValuesPrimary As HeaderValues
        Public ReadOnly Property ValuesSecondary As HeaderValues
        Public ReadOnly Property StateCommon As New PaletteTriple
        Public Property GroupBorderStyle As PaletteBorderStyle
        Public Property HeaderStylePrimary As HeaderStyle

        Public Property HeaderVisibleSecondary As Boolean
            Get
                Return _secondaryVisible
            End Get
            Set(value As Boolean)
                _secondaryVisible = value
                PerformLayout()
                Invalidate()
            End Set
        End Property

        ''' <summary>The area between the headers, which the docked Panel fills.</summary>
        Public Overrides ReadOnly Property DisplayRectangle As Rectangle
            Get
                Dim bottom = If(_secondaryVisible, SecondaryHeight, 0)
                Return New Rectangle(0, PrimaryHeight, ClientSize.Width, Math.Max(0, ClientSize.Height - PrimaryHeight - bottom))
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim top As New Rectangle(0, 0, Width, PrimaryHeight)
            e.Graphics.FillRectangle(SystemBrushes.ControlDark, top)
            ValuesPrimary.Draw(e.Graphics, top, Font, SystemColors.ControlLightLight)
            If _secondaryVisible Then
                Dim bottom As New Rectangle(0, Height - SecondaryHeight, Width, SecondaryHeight)
                e.Graphics.FillRectangle(SystemBrushes.ControlLight, bottom)
                ValuesSecondary.Draw(e.Graphics, bottom, Font, SystemColors.ControlText)
            End If
        End Sub

        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>Header bar drawing heading and description, with a button per button spec on the right.</summary>
    Public Class KryptonHeader
        Inherits Control

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            Values = New HeaderValues(AddressOf Invalidate)
            ButtonSpecs = New ButtonSpecAnyCollection(Me)
            BackColor = SystemColors.ControlLight
            Size = New Size(200, 30)
        End Sub

        Public ReadOnly Property Values As HeaderValues
        Public ReadOnly Property ButtonSpecs As ButtonSpecAnyCollection

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Values.Draw(e.Graphics, ClientRectangle, Font, ForeColor)
        End Sub
    End Class

    ''' <summary>Button specs of a header or form, each shown as a small button at the top right of the owner.</summary>
    Public Class ButtonSpecAnyCollection
        Inherits List(Of ButtonSpecAny)
        Private ReadOnly _owner As Control
        Private ReadOnly _buttons As New List(Of Button)

        Friend Sub New(owner As Control)
            _owner = owner
            AddHandler owner.Layout, Sub() Arrange()
        End Sub

        ''' <summary>
        ''' Only specs passed through AddRange get a button: the inherited Add and Insert of List
        ''' add a spec that is never shown, and removing a spec leaves its button in place, whereas
        ''' Krypton shows and hides specs however the collection changes.
        ''' </summary>
        Public Shadows Sub AddRange(specs() As ButtonSpecAny)
            For Each spec In specs
                Add(spec)
                Dim btn As New Button With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .FlatStyle = FlatStyle.Flat}
                _buttons.Add(btn)
                spec.Changed = Sub()
                                   btn.Text = If(spec.Type = PaletteButtonSpecStyle.Close AndAlso String.IsNullOrEmpty(spec.Text), "X", spec.Text)
                                   btn.Image = spec.Image
                                   Arrange()
                               End Sub
                AddHandler btn.Click, Sub(s, e) spec.PerformClick()
                _owner.Controls.Add(btn)
                btn.BringToFront()
                spec.Changed()
            Next
        End Sub

        Private Sub Arrange()
            Dim x = _owner.ClientSize.Width
            For i = _buttons.Count - 1 To 0 Step -1
                x -= _buttons(i).Width
                _buttons(i).Location = New Point(x, 0)
            Next
        End Sub
    End Class

    Public Class ButtonSpecAny
        Inherits Component
        Friend Changed As Action = Sub()
                                   End Sub
        Private _text As String = String.Empty
        Private _image As Image
        Private _type As PaletteButtonSpecStyle

        Public Event Click As EventHandler

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                Changed()
            End Set
        End Property

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                Changed()
            End Set
        End Property

        Public Property Type As PaletteButtonSpecStyle
            Get
                Return _type
            End Get
            Set(value As PaletteButtonSpecStyle)
                _type = value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' Never shown here, unlike Krypton, which draws a spec's extra text.
        ''' </summary>
        Public Property ExtraText As String = String.Empty
        Public Property UniqueName As String = String.Empty

        Friend Sub PerformClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>One-pixel separator line.</summary>
    Public Class KryptonBorderEdge
        Inherits Control
        Public Sub New()
            SetStyle(ControlStyles.Selectable, False)
            BackColor = SystemColors.ControlDark
        End Sub
    End Class

End Namespace
