<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MappingDlg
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
        Me.components = New System.ComponentModel.Container
        Me.KryptonPanel1 = New ComponentFactory.Krypton.Toolkit.KryptonPanel
        Me.btnTransferIn = New ComponentFactory.Krypton.Toolkit.KryptonButton
        Me.btnPreview = New ComponentFactory.Krypton.Toolkit.KryptonButton
        Me.QueryLink2 = New VELSARIA.QueryLink
        Me.KryptonLabel1 = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.TargetTextBox = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.txtMapTo = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.lbMappingRange = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.labTargetTable = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.KryptonPanel2 = New ComponentFactory.Krypton.Toolkit.KryptonPanel
        Me.Grid = New ComponentFactory.Krypton.Toolkit.KryptonDataGridView
        Me.DescriptnDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.MapToDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.IsMandatoryDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.MappingBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.btnAnalyse = New ComponentFactory.Krypton.Toolkit.KryptonButton
        CType(Me.KryptonPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel1.SuspendLayout()
        CType(Me.KryptonPanel2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel2.SuspendLayout()
        CType(Me.Grid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MappingBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'KryptonPanel1
        '
        Me.KryptonPanel1.Controls.Add(Me.btnAnalyse)
        Me.KryptonPanel1.Controls.Add(Me.btnTransferIn)
        Me.KryptonPanel1.Controls.Add(Me.btnPreview)
        Me.KryptonPanel1.Controls.Add(Me.QueryLink2)
        Me.KryptonPanel1.Controls.Add(Me.txtMapTo)
        Me.KryptonPanel1.Controls.Add(Me.TargetTextBox)
        Me.KryptonPanel1.Controls.Add(Me.lbMappingRange)
        Me.KryptonPanel1.Controls.Add(Me.KryptonLabel1)
        Me.KryptonPanel1.Controls.Add(Me.labTargetTable)
        Me.KryptonPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.KryptonPanel1.Location = New System.Drawing.Point(0, 0)
        Me.KryptonPanel1.Name = "KryptonPanel1"
        Me.KryptonPanel1.PanelBackStyle = CType(16, ComponentFactory.Krypton.Toolkit.PaletteBackStyle)
        Me.KryptonPanel1.Size = New System.Drawing.Size(452, 108)
        Me.KryptonPanel1.TabIndex = 0
        '
        'btnTransferIn
        '
        Me.btnTransferIn.Location = New System.Drawing.Point(336, 68)
        Me.btnTransferIn.Name = "btnTransferIn"
        Me.btnTransferIn.Size = New System.Drawing.Size(102, 30)
        Me.btnTransferIn.TabIndex = 4
        Me.btnTransferIn.Text = "Transfer In"
        Me.btnTransferIn.Values.ExtraText = ""
        Me.btnTransferIn.Values.Image = Nothing
        Me.btnTransferIn.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.btnTransferIn.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.btnTransferIn.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.btnTransferIn.Values.Text = "Transfer In"
        '
        'btnPreview
        '
        Me.btnPreview.Location = New System.Drawing.Point(126, 68)
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(99, 30)
        Me.btnPreview.TabIndex = 2
        Me.btnPreview.Text = "Preview"
        Me.btnPreview.Values.ExtraText = ""
        Me.btnPreview.Values.Image = Nothing
        Me.btnPreview.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.btnPreview.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.btnPreview.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.btnPreview.Values.Text = "Preview"
        '
        'QueryLink2
        '
        Me.QueryLink2.BackColor = System.Drawing.Color.Transparent
        Me.QueryLink2.DescriptionLabel = Me.KryptonLabel1
        Me.QueryLink2.LinkLabel = Nothing
        Me.QueryLink2.LinkSourceCode = "00"
        Me.QueryLink2.LinkTextBox = Me.TargetTextBox
        Me.QueryLink2.Location = New System.Drawing.Point(303, 12)
        Me.QueryLink2.Name = "QueryLink2"
        Me.QueryLink2.Prompt = ""
        Me.QueryLink2.Size = New System.Drawing.Size(25, 22)
        Me.QueryLink2.TabIndex = 11
        '
        'KryptonLabel1
        '
        Me.KryptonLabel1.Location = New System.Drawing.Point(329, 15)
        Me.KryptonLabel1.Name = "KryptonLabel1"
        Me.KryptonLabel1.Size = New System.Drawing.Size(18, 19)
        Me.KryptonLabel1.TabIndex = 0
        Me.KryptonLabel1.Text = "..."
        Me.KryptonLabel1.Values.ExtraText = ""
        Me.KryptonLabel1.Values.Image = Nothing
        Me.KryptonLabel1.Values.Text = "..."
        '
        'TargetTextBox
        '
        Me.TargetTextBox.Location = New System.Drawing.Point(126, 12)
        Me.TargetTextBox.Name = "TargetTextBox"
        Me.TargetTextBox.Size = New System.Drawing.Size(171, 22)
        Me.TargetTextBox.TabIndex = 0
        '
        'txtMapTo
        '
        Me.txtMapTo.Location = New System.Drawing.Point(126, 40)
        Me.txtMapTo.Name = "txtMapTo"
        Me.txtMapTo.Size = New System.Drawing.Size(171, 22)
        Me.txtMapTo.TabIndex = 1
        '
        'lbMappingRange
        '
        Me.lbMappingRange.Location = New System.Drawing.Point(12, 43)
        Me.lbMappingRange.Name = "lbMappingRange"
        Me.lbMappingRange.Size = New System.Drawing.Size(90, 19)
        Me.lbMappingRange.TabIndex = 0
        Me.lbMappingRange.Text = "Mapping Range"
        Me.lbMappingRange.Values.ExtraText = ""
        Me.lbMappingRange.Values.Image = Nothing
        Me.lbMappingRange.Values.Text = "Mapping Range"
        '
        'labTargetTable
        '
        Me.labTargetTable.Location = New System.Drawing.Point(12, 15)
        Me.labTargetTable.Name = "labTargetTable"
        Me.labTargetTable.Size = New System.Drawing.Size(42, 19)
        Me.labTargetTable.TabIndex = 0
        Me.labTargetTable.Text = "Target"
        Me.labTargetTable.Values.ExtraText = ""
        Me.labTargetTable.Values.Image = Nothing
        Me.labTargetTable.Values.Text = "Target"
        '
        'KryptonPanel2
        '
        Me.KryptonPanel2.Controls.Add(Me.Grid)
        Me.KryptonPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonPanel2.Location = New System.Drawing.Point(0, 108)
        Me.KryptonPanel2.Name = "KryptonPanel2"
        Me.KryptonPanel2.Padding = New System.Windows.Forms.Padding(5)
        Me.KryptonPanel2.PanelBackStyle = CType(16, ComponentFactory.Krypton.Toolkit.PaletteBackStyle)
        Me.KryptonPanel2.Size = New System.Drawing.Size(452, 268)
        Me.KryptonPanel2.TabIndex = 1
        '
        'Grid
        '
        Me.Grid.AllowUserToAddRows = False
        Me.Grid.AllowUserToDeleteRows = False
        Me.Grid.AutoGenerateColumns = False
        Me.Grid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Grid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DescriptnDataGridViewTextBoxColumn, Me.MapToDataGridViewTextBoxColumn, Me.IsMandatoryDataGridViewTextBoxColumn})
        Me.Grid.DataSource = Me.MappingBindingSource
        Me.Grid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Grid.GridStyles.Style = ComponentFactory.Krypton.Toolkit.DataGridViewStyle.Mixed
        Me.Grid.GridStyles.StyleBackground = CType(16, ComponentFactory.Krypton.Toolkit.PaletteBackStyle)
        Me.Grid.GridStyles.StyleRow = ComponentFactory.Krypton.Toolkit.GridStyle.Sheet
        Me.Grid.HideOuterBorders = True
        Me.Grid.Location = New System.Drawing.Point(5, 5)
        Me.Grid.Name = "Grid"
        Me.Grid.RowHeadersVisible = False
        Me.Grid.RowHeadersWidth = 20
        Me.Grid.Size = New System.Drawing.Size(442, 258)
        Me.Grid.StateCommon.BackStyle = CType(16, ComponentFactory.Krypton.Toolkit.PaletteBackStyle)
        Me.Grid.TabIndex = 0
        '
        'DescriptnDataGridViewTextBoxColumn
        '
        Me.DescriptnDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DescriptnDataGridViewTextBoxColumn.DataPropertyName = "Name"
        Me.DescriptnDataGridViewTextBoxColumn.HeaderText = "Name"
        Me.DescriptnDataGridViewTextBoxColumn.Name = "DescriptnDataGridViewTextBoxColumn"
        Me.DescriptnDataGridViewTextBoxColumn.ReadOnly = True
        '
        'MapToDataGridViewTextBoxColumn
        '
        Me.MapToDataGridViewTextBoxColumn.DataPropertyName = "MapTo"
        Me.MapToDataGridViewTextBoxColumn.HeaderText = "MapTo"
        Me.MapToDataGridViewTextBoxColumn.Name = "MapToDataGridViewTextBoxColumn"
        Me.MapToDataGridViewTextBoxColumn.Width = 150
        '
        'IsMandatoryDataGridViewTextBoxColumn
        '
        Me.IsMandatoryDataGridViewTextBoxColumn.DataPropertyName = "IsMandatory"
        Me.IsMandatoryDataGridViewTextBoxColumn.HeaderText = "IsMandatory"
        Me.IsMandatoryDataGridViewTextBoxColumn.Name = "IsMandatoryDataGridViewTextBoxColumn"
        Me.IsMandatoryDataGridViewTextBoxColumn.Width = 50
        '
        'MappingBindingSource
        '
        Me.MappingBindingSource.DataSource = GetType(VELSARIA.Mapping)
        '
        'btnAnalyse
        '
        Me.btnAnalyse.Location = New System.Drawing.Point(231, 68)
        Me.btnAnalyse.Name = "btnAnalyse"
        Me.btnAnalyse.Size = New System.Drawing.Size(99, 30)
        Me.btnAnalyse.TabIndex = 3
        Me.btnAnalyse.Text = "Analyse"
        Me.btnAnalyse.Values.ExtraText = ""
        Me.btnAnalyse.Values.Image = Nothing
        Me.btnAnalyse.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.btnAnalyse.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.btnAnalyse.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.btnAnalyse.Values.Text = "Analyse"
        '
        'MappingDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(452, 376)
        Me.Controls.Add(Me.KryptonPanel2)
        Me.Controls.Add(Me.KryptonPanel1)
        Me.Name = "MappingDlg"
        Me.Text = "MappingDlg"
        CType(Me.KryptonPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel1.ResumeLayout(False)
        Me.KryptonPanel1.PerformLayout()
        CType(Me.KryptonPanel2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel2.ResumeLayout(False)
        CType(Me.Grid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MappingBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents KryptonPanel1 As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents labTargetTable As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents KryptonPanel2 As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents Grid As ComponentFactory.Krypton.Toolkit.KryptonDataGridView
    Friend WithEvents QueryLink2 As VELSARIA.QueryLink
    Friend WithEvents txtMapTo As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents lbMappingRange As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents MappingBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents KryptonLabel1 As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents DescriptnDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MapToDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IsMandatoryDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnPreview As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents btnTransferIn As ComponentFactory.Krypton.Toolkit.KryptonButton
    Public WithEvents TargetTextBox As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents btnAnalyse As ComponentFactory.Krypton.Toolkit.KryptonButton
End Class
