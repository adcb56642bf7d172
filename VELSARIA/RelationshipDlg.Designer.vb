<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RelationshipDlg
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
        Me.KryptonPanel = New ComponentFactory.Krypton.Toolkit.KryptonPanel()
        Me.btnOK = New ComponentFactory.Krypton.Toolkit.KryptonButton()
        Me.btnCancel = New ComponentFactory.Krypton.Toolkit.KryptonButton()
        Me.KryptonLabel5 = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.KryptonLabel4 = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.KryptonLabel3 = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.KryptonLabel2 = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.KryptonLabel1 = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.txtD4 = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtD3 = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtD2 = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtD1 = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtDetail = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtM4 = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtM3 = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtM2 = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtM1 = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.txtMaster = New ComponentFactory.Krypton.Toolkit.KryptonComboBox()
        Me.labDetail = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.labMaster = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        CType(Me.KryptonPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'KryptonPanel
        '
        Me.KryptonPanel.Controls.Add(Me.btnOK)
        Me.KryptonPanel.Controls.Add(Me.btnCancel)
        Me.KryptonPanel.Controls.Add(Me.KryptonLabel5)
        Me.KryptonPanel.Controls.Add(Me.KryptonLabel4)
        Me.KryptonPanel.Controls.Add(Me.KryptonLabel3)
        Me.KryptonPanel.Controls.Add(Me.KryptonLabel2)
        Me.KryptonPanel.Controls.Add(Me.KryptonLabel1)
        Me.KryptonPanel.Controls.Add(Me.txtD4)
        Me.KryptonPanel.Controls.Add(Me.txtD3)
        Me.KryptonPanel.Controls.Add(Me.txtD2)
        Me.KryptonPanel.Controls.Add(Me.txtD1)
        Me.KryptonPanel.Controls.Add(Me.txtDetail)
        Me.KryptonPanel.Controls.Add(Me.txtM4)
        Me.KryptonPanel.Controls.Add(Me.txtM3)
        Me.KryptonPanel.Controls.Add(Me.txtM2)
        Me.KryptonPanel.Controls.Add(Me.txtM1)
        Me.KryptonPanel.Controls.Add(Me.txtMaster)
        Me.KryptonPanel.Controls.Add(Me.labDetail)
        Me.KryptonPanel.Controls.Add(Me.labMaster)
        Me.KryptonPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonPanel.Location = New System.Drawing.Point(0, 0)
        Me.KryptonPanel.Name = "KryptonPanel"
        Me.KryptonPanel.PanelBackStyle = ComponentFactory.Krypton.Toolkit.PaletteBackStyle.GridDataCellSheet
        Me.KryptonPanel.Size = New System.Drawing.Size(371, 266)
        Me.KryptonPanel.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(28, 220)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(130, 34)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "OK"
        Me.btnOK.Values.ExtraText = ""
        Me.btnOK.Values.Image = Nothing
        Me.btnOK.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.btnOK.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.btnOK.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.btnOK.Values.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(214, 220)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(130, 34)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.Values.ExtraText = ""
        Me.btnCancel.Values.Image = Nothing
        Me.btnCancel.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.btnCancel.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.btnCancel.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.btnCancel.Values.Text = "Cancel"
        '
        'KryptonLabel5
        '
        Me.KryptonLabel5.Location = New System.Drawing.Point(175, 183)
        Me.KryptonLabel5.Name = "KryptonLabel5"
        Me.KryptonLabel5.Size = New System.Drawing.Size(22, 19)
        Me.KryptonLabel5.TabIndex = 4
        Me.KryptonLabel5.Text = "->"
        Me.KryptonLabel5.Values.ExtraText = ""
        Me.KryptonLabel5.Values.Image = Nothing
        Me.KryptonLabel5.Values.Text = "->"
        '
        'KryptonLabel4
        '
        Me.KryptonLabel4.Location = New System.Drawing.Point(175, 155)
        Me.KryptonLabel4.Name = "KryptonLabel4"
        Me.KryptonLabel4.Size = New System.Drawing.Size(22, 19)
        Me.KryptonLabel4.TabIndex = 4
        Me.KryptonLabel4.Text = "->"
        Me.KryptonLabel4.Values.ExtraText = ""
        Me.KryptonLabel4.Values.Image = Nothing
        Me.KryptonLabel4.Values.Text = "->"
        '
        'KryptonLabel3
        '
        Me.KryptonLabel3.Location = New System.Drawing.Point(175, 127)
        Me.KryptonLabel3.Name = "KryptonLabel3"
        Me.KryptonLabel3.Size = New System.Drawing.Size(22, 19)
        Me.KryptonLabel3.TabIndex = 4
        Me.KryptonLabel3.Text = "->"
        Me.KryptonLabel3.Values.ExtraText = ""
        Me.KryptonLabel3.Values.Image = Nothing
        Me.KryptonLabel3.Values.Text = "->"
        '
        'KryptonLabel2
        '
        Me.KryptonLabel2.Location = New System.Drawing.Point(175, 99)
        Me.KryptonLabel2.Name = "KryptonLabel2"
        Me.KryptonLabel2.Size = New System.Drawing.Size(22, 19)
        Me.KryptonLabel2.TabIndex = 4
        Me.KryptonLabel2.Text = "->"
        Me.KryptonLabel2.Values.ExtraText = ""
        Me.KryptonLabel2.Values.Image = Nothing
        Me.KryptonLabel2.Values.Text = "->"
        '
        'KryptonLabel1
        '
        Me.KryptonLabel1.Location = New System.Drawing.Point(175, 47)
        Me.KryptonLabel1.Name = "KryptonLabel1"
        Me.KryptonLabel1.Size = New System.Drawing.Size(22, 19)
        Me.KryptonLabel1.TabIndex = 4
        Me.KryptonLabel1.Text = "->"
        Me.KryptonLabel1.Values.ExtraText = ""
        Me.KryptonLabel1.Values.Image = Nothing
        Me.KryptonLabel1.Values.Text = "->"
        '
        'txtD4
        '
        Me.txtD4.DropDownWidth = 130
        Me.txtD4.FormattingEnabled = False
        Me.txtD4.Location = New System.Drawing.Point(214, 180)
        Me.txtD4.Name = "txtD4"
        Me.txtD4.Size = New System.Drawing.Size(130, 22)
        Me.txtD4.TabIndex = 9
        '
        'txtD3
        '
        Me.txtD3.DropDownWidth = 130
        Me.txtD3.FormattingEnabled = False
        Me.txtD3.Location = New System.Drawing.Point(214, 152)
        Me.txtD3.Name = "txtD3"
        Me.txtD3.Size = New System.Drawing.Size(130, 22)
        Me.txtD3.TabIndex = 7
        '
        'txtD2
        '
        Me.txtD2.DropDownWidth = 130
        Me.txtD2.FormattingEnabled = False
        Me.txtD2.Location = New System.Drawing.Point(214, 124)
        Me.txtD2.Name = "txtD2"
        Me.txtD2.Size = New System.Drawing.Size(130, 22)
        Me.txtD2.TabIndex = 5
        '
        'txtD1
        '
        Me.txtD1.DropDownWidth = 130
        Me.txtD1.FormattingEnabled = False
        Me.txtD1.Location = New System.Drawing.Point(214, 96)
        Me.txtD1.Name = "txtD1"
        Me.txtD1.Size = New System.Drawing.Size(130, 22)
        Me.txtD1.TabIndex = 3
        '
        'txtDetail
        '
        Me.txtDetail.DropDownWidth = 130
        Me.txtDetail.FormattingEnabled = False
        Me.txtDetail.Location = New System.Drawing.Point(214, 46)
        Me.txtDetail.Name = "txtDetail"
        Me.txtDetail.Size = New System.Drawing.Size(130, 22)
        Me.txtDetail.TabIndex = 1
        '
        'txtM4
        '
        Me.txtM4.DropDownWidth = 131
        Me.txtM4.FormattingEnabled = False
        Me.txtM4.Location = New System.Drawing.Point(28, 180)
        Me.txtM4.Name = "txtM4"
        Me.txtM4.Size = New System.Drawing.Size(131, 22)
        Me.txtM4.TabIndex = 8
        '
        'txtM3
        '
        Me.txtM3.DropDownWidth = 131
        Me.txtM3.FormattingEnabled = False
        Me.txtM3.Location = New System.Drawing.Point(28, 152)
        Me.txtM3.Name = "txtM3"
        Me.txtM3.Size = New System.Drawing.Size(131, 22)
        Me.txtM3.TabIndex = 6
        '
        'txtM2
        '
        Me.txtM2.DropDownWidth = 131
        Me.txtM2.FormattingEnabled = False
        Me.txtM2.Location = New System.Drawing.Point(28, 124)
        Me.txtM2.Name = "txtM2"
        Me.txtM2.Size = New System.Drawing.Size(131, 22)
        Me.txtM2.TabIndex = 4
        '
        'txtM1
        '
        Me.txtM1.DropDownWidth = 131
        Me.txtM1.FormattingEnabled = False
        Me.txtM1.Location = New System.Drawing.Point(28, 96)
        Me.txtM1.Name = "txtM1"
        Me.txtM1.Size = New System.Drawing.Size(131, 22)
        Me.txtM1.TabIndex = 2
        '
        'txtMaster
        '
        Me.txtMaster.DropDownWidth = 131
        Me.txtMaster.FormattingEnabled = False
        Me.txtMaster.Location = New System.Drawing.Point(28, 46)
        Me.txtMaster.Name = "txtMaster"
        Me.txtMaster.Size = New System.Drawing.Size(131, 22)
        Me.txtMaster.TabIndex = 0
        '
        'labDetail
        '
        Me.labDetail.LabelStyle = ComponentFactory.Krypton.Toolkit.LabelStyle.BoldControl
        Me.labDetail.Location = New System.Drawing.Point(214, 11)
        Me.labDetail.Name = "labDetail"
        Me.labDetail.Size = New System.Drawing.Size(61, 27)
        Me.labDetail.TabIndex = 1
        Me.labDetail.Text = "Detail"
        Me.labDetail.Values.ExtraText = ""
        Me.labDetail.Values.Image = Nothing
        Me.labDetail.Values.Text = "Detail"
        '
        'labMaster
        '
        Me.labMaster.LabelStyle = ComponentFactory.Krypton.Toolkit.LabelStyle.BoldControl
        Me.labMaster.Location = New System.Drawing.Point(26, 12)
        Me.labMaster.Name = "labMaster"
        Me.labMaster.Size = New System.Drawing.Size(69, 27)
        Me.labMaster.TabIndex = 0
        Me.labMaster.Text = "Master"
        Me.labMaster.Values.ExtraText = ""
        Me.labMaster.Values.Image = Nothing
        Me.labMaster.Values.Text = "Master"
        '
        'RelationshipDlg
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(371, 266)
        Me.Controls.Add(Me.KryptonPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RelationshipDlg"
        Me.Opacity = 0.9R
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RelationshipDlg"
        CType(Me.KryptonPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel.ResumeLayout(False)
        Me.KryptonPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents KryptonPanel As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents labDetail As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents labMaster As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents txtD4 As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtD3 As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtD2 As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtD1 As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtDetail As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtM4 As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtM3 As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtM2 As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtM1 As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents txtMaster As ComponentFactory.Krypton.Toolkit.KryptonComboBox
    Friend WithEvents btnOK As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents btnCancel As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents KryptonLabel5 As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents KryptonLabel4 As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents KryptonLabel3 As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents KryptonLabel2 As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents KryptonLabel1 As ComponentFactory.Krypton.Toolkit.KryptonLabel
End Class
