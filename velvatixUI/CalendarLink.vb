' Attaches a small calendar link to a date text box. Clicking it, or pressing F5 in the box, sends
' the box's text to DateSelector.SelectValue and writes the result back, unless the box is
' read-only. Visibility follows the box for the control and the optional label. On load, the
' control places itself at the box's right edge.
Imports System.Windows.Forms
Imports ComponentFactory.Krypton.Toolkit
Imports velvatix.Helper

Public Class CalendarLink
#Region "Property Setup"
    ''' <summary>
    ''' Declared WithEvents so that assigning a box through DateTextBox also moves the KeyDown and
    ''' VisibleChanged handlers onto the new box.
    ''' </summary>
    Private WithEvents _dateTextBox As KryptonTextBox = Nothing
    Private WithEvents _label As KryptonLabel = Nothing

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Category("Date Link Setup")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Select the text box this query link attached to")> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.ReadOnly(False)> _
    Public Property DateTextBox() As KryptonTextBox
        Get
            Return Me._dateTextBox
        End Get
        Set(ByVal value As KryptonTextBox)
            Me._dateTextBox = value
        End Set
    End Property


    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Category("Date Link Setup")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Krypton Label")> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.ReadOnly(False)> _
    Public Property LinkLabel() As KryptonLabel
        Get
            Return Me._label
        End Get
        Set(ByVal value As KryptonLabel)
            Me._label = value
        End Set
    End Property

#End Region
    Private Sub LinkClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles DateLink.LinkClicked
        ' A read-only box is left untouched, and focus is not moved.
        If Me.DateTextBox Is Nothing Then Return

        If Me.DateTextBox.ReadOnly Then Return
        Me.DateTextBox.Text = DateSelector.SelectValue(Me.DateTextBox.Text)

        Me.DateTextBox.Focus()
    End Sub
    Private Sub _dateTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles _dateTextBox.KeyDown
        ' The event argument is passed as Nothing because LinkClicked never reads it.
        If e.KeyCode = Keys.F5 Then LinkClicked(Me, Nothing)
    End Sub

    Private Sub _dateTextBox_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _dateTextBox.VisibleChanged

        If Not Me._dateTextBox Is Nothing Then Me.Visible = Me._dateTextBox.Visible
        If Not Me._label Is Nothing Then Me._label.Visible = Me._dateTextBox.Visible
    End Sub

    Private Sub CalendarLink_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' With no box attached, the control keeps its designer size, position and tab settings.
        If Me.DateTextBox Is Nothing Then Return

        Me.DateTextBox.Tag = String.Empty
        Me.TabStop = False
        Me.DateLink.TabStop = False
        If Not Me._label Is Nothing Then Me._label.TabStop = False
        Me.DateLink.Values.Image = SatResourceProxy.ResImg("miniCalendar", Nothing)

        If Me._dateTextBox Is Nothing Then Return

        Me.Size = New Size(22, 22)
        ' Example: a box at (100, 40) with width 120 places the 22-pixel link at (220, 40), flush
        ' against its right side.
        Me.Location = New Point(Me._dateTextBox.Location.X + Me._dateTextBox.Width, Me._dateTextBox.Location.Y)
    End Sub
End Class
