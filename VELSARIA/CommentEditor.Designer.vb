<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CommentEditor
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
        Me.KryptonTextBox1 = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.QueryLink1 = New QueryLink
        Me.txtLookup = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.btnCreate = New ComponentFactory.Krypton.Toolkit.KryptonButton
        Me.labParameter2 = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.labParameter1 = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.labLookup = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.labTargetCell = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.txtP2 = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.txtP2Value = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.txtLinkText = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.txtP1Value = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.txtP1 = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.txtTargetCell = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.labLinkText = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        CType(Me.KryptonPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'KryptonPanel
        '
        Me.KryptonPanel.Controls.Add(Me.KryptonTextBox1)
        Me.KryptonPanel.Controls.Add(Me.QueryLink1)
        Me.KryptonPanel.Controls.Add(Me.btnCreate)
        Me.KryptonPanel.Controls.Add(Me.labParameter2)
        Me.KryptonPanel.Controls.Add(Me.labParameter1)
        Me.KryptonPanel.Controls.Add(Me.labLookup)
        Me.KryptonPanel.Controls.Add(Me.labLinkText)
        Me.KryptonPanel.Controls.Add(Me.labTargetCell)
        Me.KryptonPanel.Controls.Add(Me.txtP2)
        Me.KryptonPanel.Controls.Add(Me.txtP2Value)
        Me.KryptonPanel.Controls.Add(Me.txtLinkText)
        Me.KryptonPanel.Controls.Add(Me.txtP1Value)
        Me.KryptonPanel.Controls.Add(Me.txtP1)
        Me.KryptonPanel.Controls.Add(Me.txtLookup)
        Me.KryptonPanel.Controls.Add(Me.txtTargetCell)
        Me.KryptonPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonPanel.Location = New System.Drawing.Point(0, 0)
        Me.KryptonPanel.Name = "KryptonPanel"
        Me.KryptonPanel.PanelBackStyle = ComponentFactory.Krypton.Toolkit.PaletteBackStyle.PanelClient
        Me.KryptonPanel.Size = New System.Drawing.Size(528, 353)
        Me.KryptonPanel.TabIndex = 0
        '
        'KryptonTextBox1
        '
        Me.KryptonTextBox1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.KryptonTextBox1.Location = New System.Drawing.Point(0, 199)
        Me.KryptonTextBox1.Multiline = True
        Me.KryptonTextBox1.Name = "KryptonTextBox1"
        Me.KryptonTextBox1.ReadOnly = True
        Me.KryptonTextBox1.Size = New System.Drawing.Size(528, 154)
        Me.KryptonTextBox1.TabIndex = 12
        '
        'QueryLink1
        '
        Me.QueryLink1.BackColor = System.Drawing.Color.Transparent
        Me.QueryLink1.DescriptionLabel = Nothing
        Me.QueryLink1.LinkLabel = Nothing
        Me.QueryLink1.LinkSourceCode = "00"
        Me.QueryLink1.LinkTextBox = Me.txtLookup
        Me.QueryLink1.Location = New System.Drawing.Point(257, 55)
        Me.QueryLink1.Name = "QueryLink1"
        Me.QueryLink1.Prompt = ""
        Me.QueryLink1.Size = New System.Drawing.Size(25, 22)
        Me.QueryLink1.TabIndex = 11
        '
        'txtLookup
        '
        Me.txtLookup.Location = New System.Drawing.Point(151, 55)
        Me.txtLookup.Name = "txtLookup"
        Me.txtLookup.Size = New System.Drawing.Size(100, 22)
        Me.txtLookup.TabIndex = 2
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(326, 159)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(141, 34)
        Me.btnCreate.TabIndex = 7
        Me.btnCreate.Text = "Create Comment"
        Me.btnCreate.Values.ExtraText = ""
        Me.btnCreate.Values.Image = Nothing
        Me.btnCreate.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.btnCreate.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.btnCreate.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.btnCreate.Values.Text = "Create Comment"
        '
        'labParameter2
        '
        Me.labParameter2.Location = New System.Drawing.Point(24, 125)
        Me.labParameter2.Name = "labParameter2"
        Me.labParameter2.Size = New System.Drawing.Size(67, 19)
        Me.labParameter2.TabIndex = 1
        Me.labParameter2.Text = "Parameter2"
        Me.labParameter2.Values.ExtraText = ""
        Me.labParameter2.Values.Image = Nothing
        Me.labParameter2.Values.Text = "Parameter2"
        '
        'labParameter1
        '
        Me.labParameter1.Location = New System.Drawing.Point(24, 97)
        Me.labParameter1.Name = "labParameter1"
        Me.labParameter1.Size = New System.Drawing.Size(67, 19)
        Me.labParameter1.TabIndex = 1
        Me.labParameter1.Text = "Parameter1"
        Me.labParameter1.Values.ExtraText = ""
        Me.labParameter1.Values.Image = Nothing
        Me.labParameter1.Values.Text = "Parameter1"
        '
        'labLookup
        '
        Me.labLookup.Location = New System.Drawing.Point(24, 58)
        Me.labLookup.Name = "labLookup"
        Me.labLookup.Size = New System.Drawing.Size(47, 19)
        Me.labLookup.TabIndex = 1
        Me.labLookup.Text = "Lookup"
        Me.labLookup.Values.ExtraText = ""
        Me.labLookup.Values.Image = Nothing
        Me.labLookup.Values.Text = "Lookup"
        '
        'labTargetCell
        '
        Me.labTargetCell.Location = New System.Drawing.Point(24, 30)
        Me.labTargetCell.Name = "labTargetCell"
        Me.labTargetCell.Size = New System.Drawing.Size(64, 19)
        Me.labTargetCell.TabIndex = 1
        Me.labTargetCell.Text = "Target Cell"
        Me.labTargetCell.Values.ExtraText = ""
        Me.labTargetCell.Values.Image = Nothing
        Me.labTargetCell.Values.Text = "Target Cell"
        '
        'txtP2
        '
        Me.txtP2.Location = New System.Drawing.Point(151, 122)
        Me.txtP2.Name = "txtP2"
        Me.txtP2.Size = New System.Drawing.Size(100, 22)
        Me.txtP2.TabIndex = 5
        '
        'txtP2Value
        '
        Me.txtP2Value.Location = New System.Drawing.Point(305, 122)
        Me.txtP2Value.Name = "txtP2Value"
        Me.txtP2Value.Size = New System.Drawing.Size(162, 22)
        Me.txtP2Value.TabIndex = 6
        '
        'txtLinkText
        '
        Me.txtLinkText.Location = New System.Drawing.Point(305, 27)
        Me.txtLinkText.Name = "txtLinkText"
        Me.txtLinkText.Size = New System.Drawing.Size(162, 22)
        Me.txtLinkText.TabIndex = 1
        '
        'txtP1Value
        '
        Me.txtP1Value.Location = New System.Drawing.Point(305, 94)
        Me.txtP1Value.Name = "txtP1Value"
        Me.txtP1Value.Size = New System.Drawing.Size(162, 22)
        Me.txtP1Value.TabIndex = 4
        '
        'txtP1
        '
        Me.txtP1.Location = New System.Drawing.Point(151, 94)
        Me.txtP1.Name = "txtP1"
        Me.txtP1.Size = New System.Drawing.Size(100, 22)
        Me.txtP1.TabIndex = 3
        '
        'txtTargetCell
        '
        Me.txtTargetCell.Location = New System.Drawing.Point(151, 27)
        Me.txtTargetCell.Name = "txtTargetCell"
        Me.txtTargetCell.Size = New System.Drawing.Size(100, 22)
        Me.txtTargetCell.TabIndex = 0
        '
        'labLinkText
        '
        Me.labLinkText.Location = New System.Drawing.Point(305, 5)
        Me.labLinkText.Name = "labLinkText"
        Me.labLinkText.Size = New System.Drawing.Size(54, 19)
        Me.labLinkText.TabIndex = 1
        Me.labLinkText.Text = "Link Text"
        Me.labLinkText.Values.ExtraText = ""
        Me.labLinkText.Values.Image = Nothing
        Me.labLinkText.Values.Text = "Link Text"
        '
        'CommentEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(528, 353)
        Me.Controls.Add(Me.KryptonPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "CommentEditor"
        Me.Opacity = 0.95
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CommentEditor"
        CType(Me.KryptonPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel.ResumeLayout(False)
        Me.KryptonPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents KryptonPanel As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents labLookup As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents labTargetCell As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents txtP1Value As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents txtLookup As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents btnCreate As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents labParameter2 As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents labParameter1 As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents txtP2Value As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Public WithEvents txtLinkText As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Public WithEvents txtTargetCell As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Public WithEvents txtP2 As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Public WithEvents txtP1 As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents QueryLink1 As QueryLink
    Friend WithEvents KryptonTextBox1 As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents labLinkText As ComponentFactory.Krypton.Toolkit.KryptonLabel
End Class
