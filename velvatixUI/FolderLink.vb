' Attaches a small folder link to a folder path text box, acting on the box's path when clicked or
' when F5 is pressed in the box. A read-only box has its path opened in Windows Explorer. An
' editable box gets a folder browser that starts at the current text and writes back the folder
' chosen on OK. Visibility follows the box for the control and the optional label, and on load the
' control places itself at the box's right edge.
Imports System.Windows.Forms
Imports ComponentFactory.Krypton.Toolkit
Imports velvatix.Helper
Public Class FolderLink
#Region "Property Setup"
    ''' <summary>
    ''' WithEvents, so assigning FolderTextBox rewires the KeyDown and VisibleChanged handlers to
    ''' the new box.
    ''' </summary>
    Private WithEvents _folderTextBox As KryptonTextBox = Nothing
    Private WithEvents _label As KryptonLabel = Nothing

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Category("Date Link Setup")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Select the text box this query link attached to")> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.ReadOnly(False)> _
    Public Property FolderTextBox() As KryptonTextBox
        Get
            Return Me._folderTextBox
        End Get
        Set(ByVal value As KryptonTextBox)
            Me._folderTextBox = value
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
    Private Sub LinkClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderKLink.LinkClicked
        If Me.FolderTextBox Is Nothing Then Return

        If Me.FolderTextBox.ReadOnly Then
            Try
                ' An empty path opens nothing. Any error from starting Explorer is caught and
                ' ignored, so the click just does nothing.
                If Not String.IsNullOrEmpty(Me.FolderTextBox.Text) Then Process.Start("Explorer.exe", Me.FolderTextBox.Text)
            Catch ex As Exception
            End Try
        Else
            Using bro As New System.Windows.Forms.FolderBrowserDialog
                bro.SelectedPath = Me.FolderTextBox.Text
                bro.ShowNewFolderButton = True

                ' Cancelling the dialog leaves the text as it was.
                If bro.ShowDialog = Windows.Forms.DialogResult.OK Then Me.FolderTextBox.Text = bro.SelectedPath
            End Using
            ' Focus returns to the box whether or not a folder was chosen.
            Me.FolderTextBox.Focus()
        End If
    End Sub
    Private Sub _dateTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles _folderTextBox.KeyDown
        If e.KeyCode = Keys.F5 Then LinkClicked(Me, Nothing)
    End Sub

    Private Sub _folderTextBox_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _folderTextBox.VisibleChanged

        If Not Me._folderTextBox Is Nothing Then Me.Visible = Me._folderTextBox.Visible
        If Not Me._label Is Nothing Then Me._label.Visible = Me._folderTextBox.Visible
    End Sub

    Private Sub FolderLink_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' In the designer the link shows "..." as visible text. At run time the text is cleared
        ' and the folder image is shown instead.
        If Me.DesignMode Then
            Me.FolderKLink.Values.Text = "..."
        Else
            If Me.FolderTextBox Is Nothing Then Return

            Me.FolderTextBox.Tag = String.Empty
            Me.FolderKLink.Values.Text = String.Empty
            Me.TabStop = False
            Me.FolderKLink.TabStop = False
            If Not Me._label Is Nothing Then Me._label.TabStop = False
            Me.FolderKLink.Values.Image = SatResourceProxy.ResImg("miniFolder", Nothing)
        End If

        If Me._folderTextBox Is Nothing Then Return

        Me.Size = New Size(22, 22)
        ' Example: a box at (10, 50) with width 200 puts the 22-pixel link at (210, 50). This
        ' placement also runs in the designer when a box is attached.
        Me.Location = New Point(Me._folderTextBox.Location.X + Me._folderTextBox.Width, Me._folderTextBox.Location.Y)

    End Sub
End Class
