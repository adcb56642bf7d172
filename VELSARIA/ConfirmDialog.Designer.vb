<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfirmDialog
    Inherits ComponentFactory.Krypton.Toolkit.KryptonForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Caption = New ComponentFactory.Krypton.Toolkit.KryptonRichTextBox
        Me.KryptonPanel1 = New ComponentFactory.Krypton.Toolkit.KryptonPanel
        Me.Cancel_Button = New ComponentFactory.Krypton.Toolkit.KryptonButton
        Me.OK_Button = New ComponentFactory.Krypton.Toolkit.KryptonButton
        Me.ConfirmPanel = New ComponentFactory.Krypton.Toolkit.KryptonPanel
        CType(Me.KryptonPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel1.SuspendLayout()
        CType(Me.ConfirmPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ConfirmPanel.SuspendLayout
        Me.SuspendLayout
        '
        'Caption
        '
        Me.Caption.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Caption.Location = New System.Drawing.Point(16, 15)
        Me.Caption.Margin = New System.Windows.Forms.Padding(4)
        Me.Caption.Name = "Caption"
        Me.Caption.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Both
        Me.Caption.ShowSelectionMargin = true
        Me.Caption.Size = New System.Drawing.Size(893, 260)
        Me.Caption.StateCommon.Border.DrawBorders = CType((((ComponentFactory.Krypton.Toolkit.PaletteDrawBorders.Top Or ComponentFactory.Krypton.Toolkit.PaletteDrawBorders.Bottom) _
                    Or ComponentFactory.Krypton.Toolkit.PaletteDrawBorders.Left) _
                    Or ComponentFactory.Krypton.Toolkit.PaletteDrawBorders.Right),ComponentFactory.Krypton.Toolkit.PaletteDrawBorders)
        Me.Caption.StateCommon.Border.Rounding = 3
        Me.Caption.TabIndex = 0
        Me.Caption.Text = "Caption"
        '
        'KryptonPanel1
        '
        Me.KryptonPanel1.Controls.Add(Me.Caption)
        Me.KryptonPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonPanel1.Location = New System.Drawing.Point(0, 0)
        Me.KryptonPanel1.Margin = New System.Windows.Forms.Padding(4)
        Me.KryptonPanel1.Name = "KryptonPanel1"
        Me.KryptonPanel1.PanelBackStyle = ComponentFactory.Krypton.Toolkit.PaletteBackStyle.PanelClient
        Me.KryptonPanel1.Size = New System.Drawing.Size(925, 288)
        Me.KryptonPanel1.TabIndex = 2
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Dock = System.Windows.Forms.DockStyle.Right
        Me.Cancel_Button.Location = New System.Drawing.Point(776, 0)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(149, 33)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.Values.ExtraText = ""
        Me.Cancel_Button.Values.Image = Nothing
        Me.Cancel_Button.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.Cancel_Button.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.Cancel_Button.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.Cancel_Button.Values.Text = "Cancel"
        '
        'OK_Button
        '
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Dock = System.Windows.Forms.DockStyle.Right
        Me.OK_Button.Location = New System.Drawing.Point(617, 0)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(4)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(159, 33)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        Me.OK_Button.Values.ExtraText = ""
        Me.OK_Button.Values.Image = Nothing
        Me.OK_Button.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.OK_Button.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.OK_Button.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.OK_Button.Values.Text = "OK"
        '
        'ConfirmPanel
        '
        Me.ConfirmPanel.Controls.Add(Me.OK_Button)
        Me.ConfirmPanel.Controls.Add(Me.Cancel_Button)
        Me.ConfirmPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ConfirmPanel.Location = New System.Drawing.Point(0, 288)
        Me.ConfirmPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.ConfirmPanel.Name = "ConfirmPanel"
        Me.ConfirmPanel.PanelBackStyle = ComponentFactory.Krypton.Toolkit.PaletteBackStyle.PanelStandalone
        Me.ConfirmPanel.Size = New System.Drawing.Size(925, 33)
        Me.ConfirmPanel.TabIndex = 0
        '
        'ConfirmDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8!, 16!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(925, 321)
        Me.Controls.Add(Me.KryptonPanel1)
        Me.Controls.Add(Me.ConfirmPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ConfirmDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "velvatixDialog"
        CType(Me.KryptonPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel1.ResumeLayout(false)
        CType(Me.ConfirmPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ConfirmPanel.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents Caption As ComponentFactory.Krypton.Toolkit.KryptonRichTextBox
    Friend WithEvents KryptonPanel1 As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents Cancel_Button As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents OK_Button As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents ConfirmPanel As ComponentFactory.Krypton.Toolkit.KryptonPanel
End Class
