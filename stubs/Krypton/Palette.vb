' Stand-in for ComponentFactory.Krypton.Toolkit (not served here): palette enums, IPalette, KryptonManager, KryptonPalette and the style property bags.
Imports System.ComponentModel

Namespace ComponentFactory.Krypton.Toolkit

    Public Enum PaletteMode
        ProfessionalSystem
        ProfessionalOffice2003
        Office2007Blue
        Office2007Silver
        Office2007Black
        SparkleBlue
        SparkleOrange
        SparklePurple
        Custom
    End Enum

    Public Enum PaletteModeManager
        ProfessionalSystem
        ProfessionalOffice2003
        Office2007Blue
        Office2007Silver
        Office2007Black
        Office2010Blue
        Office2010Silver
        Office2010Black
        SparkleBlue
        SparkleOrange
        SparklePurple
        Custom
    End Enum

    Public Enum PaletteBackStyle
        GridBackgroundSheet
        GridDataCellSheet
        PanelClient
        PanelAlternate
        PanelStandalone
        ButtonStandalone
        ButtonCustom1
    End Enum

    Public Enum PaletteContentStyle
        GridHeaderColumnSheet
        ButtonStandalone
        ButtonLowProfile
    End Enum

    Public Enum PaletteBorderStyle
        FormMain
        HeaderSecondary
    End Enum

    Public Enum PaletteState
        Normal
        Disabled
        CheckedPressed
    End Enum

    <Flags()> Public Enum PaletteDrawBorders
        Top = 1
        Bottom = 2
        Left = 4
        Right = 8
    End Enum

    Public Enum PaletteColorStyle
        One
    End Enum

    Public Enum PaletteButtonSpecStyle
        Close
    End Enum

    Public Enum LabelStyle
        NormalControl
        BoldControl
    End Enum

    Public Enum HeaderStyle
        Primary
        DockInactive
    End Enum

    Public Enum GridStyle
        Sheet
    End Enum

    Public Enum DataGridViewStyle
        Mixed
    End Enum

    Public Enum SeparatorStyle
        HighProfile
    End Enum

    Public Interface IPalette
        Function GetBackColor1(style As PaletteBackStyle, state As PaletteState) As Color
        Function GetBackColor2(style As PaletteBackStyle, state As PaletteState) As Color
        Function GetBorderColor1(style As PaletteBorderStyle, state As PaletteState) As Color
        Function GetContentShortTextColor1(style As PaletteContentStyle, state As PaletteState) As Color
    End Interface

    ''' <summary>Global palette switch; the mode and palette are shared by every manager, as in the toolkit.</summary>
    Public Class KryptonManager
        Inherits Component
        Private Shared _mode As PaletteModeManager = PaletteModeManager.Office2007Blue
        Private Shared _palette As IPalette
        Private Shared ReadOnly _builtIn As New KryptonPalette()

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property GlobalPaletteMode As PaletteModeManager
            Get
                Return _mode
            End Get
            Set(value As PaletteModeManager)
                _mode = value
            End Set
        End Property

        Public Property GlobalPalette As IPalette
            Get
                Return _palette
            End Get
            Set(value As IPalette)
                _palette = value
            End Set
        End Property

        ''' <summary>The custom palette when the mode is Custom and one is set, else the built-in one.</summary>
        Public Shared ReadOnly Property CurrentGlobalPalette As IPalette
            Get
                ' Every mode other than Custom yields the same system-colour palette here, whereas
                ' Krypton returns a distinct built-in palette for each mode.
                If _mode = PaletteModeManager.Custom AndAlso _palette IsNot Nothing Then Return _palette
                Return _builtIn
            End Get
        End Property
    End Class

    ''' <summary>Palette component; colours come from the system colours whatever the base mode.</summary>
    Public Class KryptonPalette
        Inherits Component
        Implements IPalette

        Public Property BasePaletteMode As PaletteMode = PaletteMode.Office2007Blue
        ''' <summary>
        ''' The colour methods below never read these style objects, so settings made through them
        ''' change no colour, unlike in Krypton.
        ''' </summary>
        Public ReadOnly Property LabelStyles As New PaletteLabelStyles
        Public ReadOnly Property HeaderStyles As New PaletteHeaderStyles

        Public Sub ResetToDefaults(silent As Boolean)
            BasePaletteMode = PaletteMode.Office2007Blue
            _LabelStyles = New PaletteLabelStyles
            _HeaderStyles = New PaletteHeaderStyles
        End Sub

        ''' <summary>Reads a palette file; it must exist and be XML. Its settings are not applied.</summary>
        Public Sub Import(filename As String)
            Xml.Linq.XDocument.Load(filename)
        End Sub

        Public Function GetBackColor1(style As PaletteBackStyle, state As PaletteState) As Color Implements IPalette.GetBackColor1
            If state = PaletteState.Disabled Then Return SystemColors.Control
            If state = PaletteState.CheckedPressed Then Return SystemColors.GradientActiveCaption
            Select Case style
                Case PaletteBackStyle.GridBackgroundSheet, PaletteBackStyle.GridDataCellSheet, PaletteBackStyle.PanelClient
                    Return SystemColors.Window
                Case Else
                    Return SystemColors.Control
            End Select
        End Function

        Public Function GetBackColor2(style As PaletteBackStyle, state As PaletteState) As Color Implements IPalette.GetBackColor2
            If style = PaletteBackStyle.GridBackgroundSheet AndAlso state = PaletteState.Normal Then Return SystemColors.ControlLight
            Return GetBackColor1(style, state)
        End Function

        Public Function GetBorderColor1(style As PaletteBorderStyle, state As PaletteState) As Color Implements IPalette.GetBorderColor1
            Return If(state = PaletteState.Disabled, SystemColors.ControlLight, SystemColors.ControlDark)
        End Function

        Public Function GetContentShortTextColor1(style As PaletteContentStyle, state As PaletteState) As Color Implements IPalette.GetContentShortTextColor1
            Return If(state = PaletteState.Disabled, SystemColors.GrayText, SystemColors.ControlText)
        End Function
    End Class

    Public Class PaletteLabelStyles
        Public ReadOnly Property LabelNormalControl As New PaletteStyle
        Public ReadOnly Property LabelNormalPanel As New PaletteStyle
    End Class

    Public Class PaletteHeaderStyles
        Public ReadOnly Property HeaderPrimary As New PaletteStyle
    End Class

    Public Class PaletteStyle
        Public ReadOnly Property StateCommon As New PaletteTriple
    End Class

    ''' <summary>State bag of a control or palette style (back, border, content).</summary>
    Public Class PaletteTriple
        Private _header As PaletteTriple
        Public ReadOnly Property Back As New PaletteBack
        Public ReadOnly Property Border As New PaletteBorder
        Public ReadOnly Property Content As New PaletteContent
        Public ReadOnly Property ShortText As New PaletteContent
        Public Property BackStyle As PaletteBackStyle
        Public ReadOnly Property HeaderPrimary As PaletteTriple
            Get
                If _header Is Nothing Then _header = New PaletteTriple
                Return _header
            End Get
        End Property
    End Class

    Public Class PaletteBack
        Friend Changed As Action
        Private _color1 As Color
        Public Property Color1 As Color
            Get
                Return _color1
            End Get
            Set(value As Color)
                _color1 = value
                Changed?.Invoke()
            End Set
        End Property
        ''' <summary>
        ''' Stored only, whereas Krypton uses them for gradient drawing.
        ''' </summary>
        Public Property ColorStyle As PaletteColorStyle
        Public Property ColorAngle As Single
    End Class

    Public Class PaletteBorder
        Public Property DrawBorders As PaletteDrawBorders = PaletteDrawBorders.Top Or PaletteDrawBorders.Bottom Or PaletteDrawBorders.Left Or PaletteDrawBorders.Right
        ''' <summary>
        ''' Stored only; nothing here draws borders from them, unlike Krypton.
        ''' </summary>
        Public Property Rounding As Integer
        Public Property Width As Integer
        Public Property Color1 As Color
    End Class

    Public Class PaletteContent
        Friend Changed As Action
        Private _font As Font
        Private _shortText As PaletteContent
        Public Property Font As Font
            Get
                Return _font
            End Get
            Set(value As Font)
                _font = value
                Changed?.Invoke()
            End Set
        End Property
        Public ReadOnly Property ShortText As PaletteContent
            Get
                If _shortText Is Nothing Then _shortText = New PaletteContent
                Return _shortText
            End Get
        End Property
    End Class

End Namespace
