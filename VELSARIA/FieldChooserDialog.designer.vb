<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FieldChooserDialog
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
        Me.KryptonPanel = New ComponentFactory.Krypton.Toolkit.KryptonPanel
        Me.GridEXFieldChooserControl1 = New Janus.Windows.GridEX.GridEXFieldChooserControl
        CType(Me.KryptonPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'KryptonPanel
        '
        Me.KryptonPanel.Controls.Add(Me.GridEXFieldChooserControl1)
        Me.KryptonPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonPanel.Location = New System.Drawing.Point(0, 0)
        Me.KryptonPanel.Name = "KryptonPanel"
        Me.KryptonPanel.Size = New System.Drawing.Size(221, 428)
        Me.KryptonPanel.TabIndex = 0
        '
        'GridEXFieldChooserControl1
        '
        Me.GridEXFieldChooserControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridEXFieldChooserControl1.Location = New System.Drawing.Point(0, 0)
        Me.GridEXFieldChooserControl1.Name = "GridEXFieldChooserControl1"
        Me.GridEXFieldChooserControl1.Office2007ColorScheme = Janus.Windows.GridEX.Office2007ColorScheme.Custom
        Me.GridEXFieldChooserControl1.Office2007CustomColor = System.Drawing.Color.WhiteSmoke
        Me.GridEXFieldChooserControl1.Size = New System.Drawing.Size(221, 428)
        Me.GridEXFieldChooserControl1.TabIndex = 0
        Me.GridEXFieldChooserControl1.Text = "GridEXFieldChooserControl1"
        '
        'FieldChooserDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(221, 428)
        Me.Controls.Add(Me.KryptonPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "FieldChooserDialog"
        Me.Text = "FieldChooserDialog"
        Me.TopMost = True
        CType(Me.KryptonPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents KryptonPanel As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents GridEXFieldChooserControl1 As Janus.Windows.GridEX.GridEXFieldChooserControl
End Class
