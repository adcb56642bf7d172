<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class infoDialog
    Inherits ComponentFactory.Krypton.Toolkit.KryptonForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.KryptonPanel3 = New ComponentFactory.Krypton.Toolkit.KryptonPanel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.txtEnviromentInfo = New ComponentFactory.Krypton.Toolkit.KryptonTextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.txtSerialization = New ComponentFactory.Krypton.Toolkit.KryptonTextBox()
        Me.lbHeader = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnUpdate = New ComponentFactory.Krypton.Toolkit.KryptonButton()
        Me.ButtonSpecAny1 = New ComponentFactory.Krypton.Toolkit.ButtonSpecAny()
        CType(Me.KryptonPanel3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'KryptonPanel3
        '
        Me.KryptonPanel3.Controls.Add(Me.Panel2)
        Me.KryptonPanel3.Controls.Add(Me.Panel1)
        Me.KryptonPanel3.Controls.Add(Me.Panel3)
        Me.KryptonPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonPanel3.Location = New System.Drawing.Point(0, 0)
        Me.KryptonPanel3.Name = "KryptonPanel3"
        Me.KryptonPanel3.PanelBackStyle = ComponentFactory.Krypton.Toolkit.PaletteBackStyle.PanelAlternate
        Me.KryptonPanel3.Size = New System.Drawing.Size(660, 522)
        Me.KryptonPanel3.StateCommon.ColorAngle = 90.0!
        Me.KryptonPanel3.StateCommon.ColorStyle = ComponentFactory.Krypton.Toolkit.PaletteColorStyle.One
        Me.KryptonPanel3.TabIndex = 4
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.Transparent
        Me.Panel2.Controls.Add(Me.txtEnviromentInfo)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 145)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(660, 323)
        Me.Panel2.TabIndex = 7
        '
        'txtEnviromentInfo
        '
        Me.txtEnviromentInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtEnviromentInfo.Location = New System.Drawing.Point(10, 0)
        Me.txtEnviromentInfo.Multiline = True
        Me.txtEnviromentInfo.Name = "txtEnviromentInfo"
        Me.txtEnviromentInfo.PaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.ProfessionalSystem
        Me.txtEnviromentInfo.ReadOnly = True
        Me.txtEnviromentInfo.Size = New System.Drawing.Size(641, 309)
        Me.txtEnviromentInfo.StateCommon.Border.DrawBorders = CType(15, ComponentFactory.Krypton.Toolkit.PaletteDrawBorders)
        Me.txtEnviromentInfo.StateCommon.Border.Rounding = 5
        Me.txtEnviromentInfo.StateCommon.Border.Width = 2
        Me.txtEnviromentInfo.TabIndex = 2
        Me.txtEnviromentInfo.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.txtSerialization)
        Me.Panel1.Controls.Add(Me.lbHeader)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(660, 145)
        Me.Panel1.TabIndex = 6
        '
        'txtSerialization
        '
        Me.txtSerialization.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSerialization.Location = New System.Drawing.Point(10, 48)
        Me.txtSerialization.Multiline = True
        Me.txtSerialization.Name = "txtSerialization"
        Me.txtSerialization.PaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.ProfessionalSystem
        Me.txtSerialization.Size = New System.Drawing.Size(641, 89)
        Me.txtSerialization.StateCommon.Border.DrawBorders = CType(15, ComponentFactory.Krypton.Toolkit.PaletteDrawBorders)
        Me.txtSerialization.StateCommon.Border.Rounding = 5
        Me.txtSerialization.StateCommon.Border.Width = 2
        Me.txtSerialization.TabIndex = 5
        Me.txtSerialization.TabStop = False
        '
        'lbHeader
        '
        Me.lbHeader.LabelStyle = ComponentFactory.Krypton.Toolkit.LabelStyle.BoldControl
        Me.lbHeader.Location = New System.Drawing.Point(9, 6)
        Me.lbHeader.Name = "lbHeader"
        Me.lbHeader.Size = New System.Drawing.Size(129, 27)
        Me.lbHeader.TabIndex = 3
        Me.lbHeader.Text = "Lanletec Excel"
        Me.lbHeader.Values.ExtraText = ""
        Me.lbHeader.Values.Image = Nothing
        Me.lbHeader.Values.ImageTransparentColor = System.Drawing.Color.White
        Me.lbHeader.Values.Text = "Lanletec Excel"
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.Transparent
        Me.Panel3.Controls.Add(Me.btnUpdate)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel3.Location = New System.Drawing.Point(0, 468)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(660, 54)
        Me.Panel3.TabIndex = 2
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(550, 6)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(100, 34)
        Me.btnUpdate.TabIndex = 1
        Me.btnUpdate.Text = "Update Now"
        Me.btnUpdate.Values.ExtraText = ""
        Me.btnUpdate.Values.Image = Nothing
        Me.btnUpdate.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.btnUpdate.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.btnUpdate.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.btnUpdate.Values.Text = "Update Now"
        '
        'ButtonSpecAny1
        '
        Me.ButtonSpecAny1.ExtraText = ""
        Me.ButtonSpecAny1.Image = Nothing
        Me.ButtonSpecAny1.Text = ""
        Me.ButtonSpecAny1.Type = ComponentFactory.Krypton.Toolkit.PaletteButtonSpecStyle.Close
        Me.ButtonSpecAny1.UniqueName = "DA098DD83F8542A7DA098DD83F8542A7"
        '
        'infoDialog
        '
        Me.AllowButtonSpecToolTips = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ButtonSpecs.AddRange(New ComponentFactory.Krypton.Toolkit.ButtonSpecAny() {Me.ButtonSpecAny1})
        Me.ClientSize = New System.Drawing.Size(660, 522)
        Me.ControlBox = False
        Me.Controls.Add(Me.KryptonPanel3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "infoDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About"
        Me.TopMost = True
        CType(Me.KryptonPanel3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel3.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtEnviromentInfo As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents KryptonPanel3 As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents btnUpdate As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents lbHeader As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents ButtonSpecAny1 As ComponentFactory.Krypton.Toolkit.ButtonSpecAny
    Friend WithEvents txtSerialization As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
End Class
