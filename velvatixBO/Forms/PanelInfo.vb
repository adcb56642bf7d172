Imports FlexCel.Core
Imports System.Collections.Generic
Imports velvatix.Helper
Imports System.Windows.Forms

Namespace Forms
''' <summary>
''' Adds a dock style and range name to the base layout data. The cell and image lists have no
''' initializer, so they are Nothing until assigned.
''' </summary>
Public Class PanelInfo
    Inherits ExcelUIInfo
    Public _cellInfos As List(Of CellInfo)
    Public _imageInfos As List(Of ExcelUIInfo)
    Private _dock As DockStyle ' System.Windows.Forms.DockStyle
    Private _panelName As String = String.Empty

    Public ReadOnly Property Dock As DockStyle
        Get
            Return _dock
        End Get
    End Property

    Public ReadOnly Property PanelName As String
        Get
            Return _panelName
        End Get
    End Property

    ''' <summary>
    ''' The dock comes from a case-insensitive prefix of the range name. "top_header" gives Top, and
    ''' "Bottom_", "Left_" and "Right_" work the same way. Any other name, such as "Main", fills. A
    ''' Nothing name makes StartsWith throw.
    ''' </summary>
    Public Sub New(ByVal pNameRange As String)
        MyBase.New()
        _panelName = pNameRange
        If pNameRange.StartsWith("Top_", StringComparison.OrdinalIgnoreCase) Then
            _dock = System.Windows.Forms.DockStyle.Top
        ElseIf pNameRange.StartsWith("Bottom_", StringComparison.OrdinalIgnoreCase) Then
            _dock = System.Windows.Forms.DockStyle.Bottom
        ElseIf pNameRange.StartsWith("Left_", StringComparison.OrdinalIgnoreCase) Then
            _dock = System.Windows.Forms.DockStyle.Left
        ElseIf pNameRange.StartsWith("Right_", StringComparison.OrdinalIgnoreCase) Then
            _dock = System.Windows.Forms.DockStyle.Right
        Else
            _dock = System.Windows.Forms.DockStyle.Fill
        End If
    End Sub

    ''' <summary>
    ''' Gives the panel's name, position and size for diagnostics.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Address: {0}. X= {1}. Y= {2}. W={3}. H={4}", _panelName, X1, Y1, Width, Height)
    End Function

End Class
End Namespace
