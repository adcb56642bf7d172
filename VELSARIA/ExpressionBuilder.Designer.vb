<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExpressionBuilder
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExpressionBuilder))
        Me.KryptonPanel = New ComponentFactory.Krypton.Toolkit.KryptonPanel()
        Me.KryptonSplitContainer1 = New ComponentFactory.Krypton.Toolkit.KryptonSplitContainer()
        Me.SelectionList = New ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup()
        Me.KryptonDataGridView1 = New ComponentFactory.Krypton.Toolkit.KryptonDataGridView()
        Me.MyCodeDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DescriptionDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FTypeDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SelectedBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.ExpressionTextBox = New ComponentFactory.Krypton.Toolkit.KryptonTextBox()
        Me.KryptonPanel1 = New ComponentFactory.Krypton.Toolkit.KryptonPanel()
        Me.lbFieldName = New ComponentFactory.Krypton.Toolkit.KryptonLabel()
        Me.UDOName = New ComponentFactory.Krypton.Toolkit.KryptonTextBox()
        Me.radNumber = New ComponentFactory.Krypton.Toolkit.KryptonRadioButton()
        Me.radDateType = New ComponentFactory.Krypton.Toolkit.KryptonRadioButton()
        Me.radText = New ComponentFactory.Krypton.Toolkit.KryptonRadioButton()
        Me.btnOK = New ComponentFactory.Krypton.Toolkit.KryptonButton()
        Me.Expression = New ComponentFactory.Krypton.Toolkit.KryptonHeader()
        Me.btnHelp = New ComponentFactory.Krypton.Toolkit.ButtonSpecAny()
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.KryptonPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel.SuspendLayout()
        CType(Me.KryptonSplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.KryptonSplitContainer1.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonSplitContainer1.Panel1.SuspendLayout()
        CType(Me.KryptonSplitContainer1.Panel2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonSplitContainer1.Panel2.SuspendLayout()
        Me.KryptonSplitContainer1.SuspendLayout()
        CType(Me.SelectionList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SelectionList.Panel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SelectionList.Panel.SuspendLayout()
        Me.SelectionList.SuspendLayout()
        CType(Me.KryptonDataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SelectedBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.KryptonPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KryptonPanel1.SuspendLayout()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'KryptonPanel
        '
        Me.KryptonPanel.Controls.Add(Me.KryptonSplitContainer1)
        Me.KryptonPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonPanel.Location = New System.Drawing.Point(0, 0)
        Me.KryptonPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.KryptonPanel.Name = "KryptonPanel"
        Me.KryptonPanel.Size = New System.Drawing.Size(1119, 452)
        Me.KryptonPanel.TabIndex = 0
        '
        'KryptonSplitContainer1
        '
        Me.KryptonSplitContainer1.Cursor = System.Windows.Forms.Cursors.Default
        Me.KryptonSplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonSplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.KryptonSplitContainer1.Margin = New System.Windows.Forms.Padding(4)
        Me.KryptonSplitContainer1.Name = "KryptonSplitContainer1"
        '
        'KryptonSplitContainer1.Panel1
        '
        Me.KryptonSplitContainer1.Panel1.Controls.Add(Me.SelectionList)
        '
        'KryptonSplitContainer1.Panel2
        '
        Me.KryptonSplitContainer1.Panel2.AutoScroll = True
        Me.KryptonSplitContainer1.Panel2.Controls.Add(Me.ExpressionTextBox)
        Me.KryptonSplitContainer1.Panel2.Controls.Add(Me.KryptonPanel1)
        Me.KryptonSplitContainer1.Panel2.Controls.Add(Me.Expression)
        Me.KryptonSplitContainer1.Size = New System.Drawing.Size(1119, 452)
        Me.KryptonSplitContainer1.SplitterDistance = 399
        Me.KryptonSplitContainer1.TabIndex = 0
        '
        'SelectionList
        '
        Me.SelectionList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SelectionList.HeaderVisibleSecondary = False
        Me.SelectionList.Location = New System.Drawing.Point(0, 0)
        Me.SelectionList.Margin = New System.Windows.Forms.Padding(4)
        Me.SelectionList.Name = "SelectionList"
        '
        'SelectionList.Panel
        '
        Me.SelectionList.Panel.Controls.Add(Me.KryptonDataGridView1)
        Me.SelectionList.Size = New System.Drawing.Size(399, 452)
        Me.SelectionList.TabIndex = 3
        Me.SelectionList.Text = "Selectable Item"
        Me.SelectionList.ValuesPrimary.Description = ""
        Me.SelectionList.ValuesPrimary.Heading = "Selectable Item"
        Me.SelectionList.ValuesPrimary.Image = CType(resources.GetObject("SelectionList.ValuesPrimary.Image"), System.Drawing.Image)
        Me.SelectionList.ValuesSecondary.Description = ""
        Me.SelectionList.ValuesSecondary.Heading = "Description"
        Me.SelectionList.ValuesSecondary.Image = Nothing
        '
        'KryptonDataGridView1
        '
        Me.KryptonDataGridView1.AllowUserToAddRows = False
        Me.KryptonDataGridView1.AllowUserToDeleteRows = False
        Me.KryptonDataGridView1.AutoGenerateColumns = False
        Me.KryptonDataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.KryptonDataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.MyCodeDataGridViewTextBoxColumn, Me.DescriptionDataGridViewTextBoxColumn, Me.FTypeDataGridViewTextBoxColumn})
        Me.KryptonDataGridView1.DataSource = Me.SelectedBindingSource
        Me.KryptonDataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KryptonDataGridView1.GridStyles.Style = ComponentFactory.Krypton.Toolkit.DataGridViewStyle.Mixed
        Me.KryptonDataGridView1.GridStyles.StyleBackground = ComponentFactory.Krypton.Toolkit.PaletteBackStyle.GridBackgroundSheet
        Me.KryptonDataGridView1.GridStyles.StyleDataCells = ComponentFactory.Krypton.Toolkit.GridStyle.Sheet
        Me.KryptonDataGridView1.GridStyles.StyleRow = ComponentFactory.Krypton.Toolkit.GridStyle.Sheet
        Me.KryptonDataGridView1.Location = New System.Drawing.Point(0, 0)
        Me.KryptonDataGridView1.Margin = New System.Windows.Forms.Padding(4)
        Me.KryptonDataGridView1.Name = "KryptonDataGridView1"
        Me.KryptonDataGridView1.ReadOnly = True
        Me.KryptonDataGridView1.RowHeadersVisible = False
        Me.KryptonDataGridView1.RowTemplate.Height = 24
        Me.KryptonDataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.KryptonDataGridView1.ShowRowErrors = False
        Me.KryptonDataGridView1.Size = New System.Drawing.Size(397, 419)
        Me.KryptonDataGridView1.StateCommon.BackStyle = ComponentFactory.Krypton.Toolkit.PaletteBackStyle.GridBackgroundSheet
        Me.KryptonDataGridView1.TabIndex = 0
        '
        'MyCodeDataGridViewTextBoxColumn
        '
        Me.MyCodeDataGridViewTextBoxColumn.DataPropertyName = "MyCode"
        Me.MyCodeDataGridViewTextBoxColumn.HeaderText = "MyCode"
        Me.MyCodeDataGridViewTextBoxColumn.Name = "MyCodeDataGridViewTextBoxColumn"
        Me.MyCodeDataGridViewTextBoxColumn.ReadOnly = True
        Me.MyCodeDataGridViewTextBoxColumn.Width = 150
        '
        'DescriptionDataGridViewTextBoxColumn
        '
        Me.DescriptionDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DescriptionDataGridViewTextBoxColumn.DataPropertyName = "Description"
        Me.DescriptionDataGridViewTextBoxColumn.HeaderText = "Description"
        Me.DescriptionDataGridViewTextBoxColumn.Name = "DescriptionDataGridViewTextBoxColumn"
        Me.DescriptionDataGridViewTextBoxColumn.ReadOnly = True
        '
        'FTypeDataGridViewTextBoxColumn
        '
        Me.FTypeDataGridViewTextBoxColumn.DataPropertyName = "FType"
        Me.FTypeDataGridViewTextBoxColumn.HeaderText = "FType"
        Me.FTypeDataGridViewTextBoxColumn.Name = "FTypeDataGridViewTextBoxColumn"
        Me.FTypeDataGridViewTextBoxColumn.ReadOnly = True
        Me.FTypeDataGridViewTextBoxColumn.Width = 30
        '
        'SelectedBindingSource
        '
        Me.SelectedBindingSource.DataSource = GetType(velvatix.BO.SQLBuilder.Field)
        '
        'ExpressionTextBox
        '
        Me.ExpressionTextBox.AllowDrop = True
        Me.ExpressionTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ExpressionTextBox.Location = New System.Drawing.Point(0, 32)
        Me.ExpressionTextBox.Margin = New System.Windows.Forms.Padding(4)
        Me.ExpressionTextBox.Multiline = True
        Me.ExpressionTextBox.Name = "ExpressionTextBox"
        Me.ExpressionTextBox.Size = New System.Drawing.Size(715, 326)
        Me.ExpressionTextBox.TabIndex = 0
        '
        'KryptonPanel1
        '
        Me.KryptonPanel1.AutoScroll = True
        Me.KryptonPanel1.AutoSize = True
        Me.KryptonPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.KryptonPanel1.Controls.Add(Me.lbFieldName)
        Me.KryptonPanel1.Controls.Add(Me.UDOName)
        Me.KryptonPanel1.Controls.Add(Me.radNumber)
        Me.KryptonPanel1.Controls.Add(Me.radDateType)
        Me.KryptonPanel1.Controls.Add(Me.radText)
        Me.KryptonPanel1.Controls.Add(Me.btnOK)
        Me.KryptonPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.KryptonPanel1.Location = New System.Drawing.Point(0, 358)
        Me.KryptonPanel1.Margin = New System.Windows.Forms.Padding(4)
        Me.KryptonPanel1.Name = "KryptonPanel1"
        Me.KryptonPanel1.PanelBackStyle = ComponentFactory.Krypton.Toolkit.PaletteBackStyle.PanelAlternate
        Me.KryptonPanel1.Size = New System.Drawing.Size(715, 94)
        Me.KryptonPanel1.TabIndex = 1
        '
        'lbFieldName
        '
        Me.lbFieldName.Location = New System.Drawing.Point(17, 8)
        Me.lbFieldName.Margin = New System.Windows.Forms.Padding(4)
        Me.lbFieldName.Name = "lbFieldName"
        Me.lbFieldName.Size = New System.Drawing.Size(85, 20)
        Me.lbFieldName.TabIndex = 4
        Me.lbFieldName.Text = "Field Name"
        Me.lbFieldName.Values.ExtraText = ""
        Me.lbFieldName.Values.Image = Nothing
        Me.lbFieldName.Values.Text = "Field Name"
        '
        'UDOName
        '
        Me.UDOName.Location = New System.Drawing.Point(17, 36)
        Me.UDOName.Margin = New System.Windows.Forms.Padding(4)
        Me.UDOName.Name = "UDOName"
        Me.UDOName.Size = New System.Drawing.Size(207, 23)
        Me.UDOName.TabIndex = 3
        '
        'radNumber
        '
        Me.radNumber.Location = New System.Drawing.Point(270, 70)
        Me.radNumber.Margin = New System.Windows.Forms.Padding(4)
        Me.radNumber.Name = "radNumber"
        Me.radNumber.Size = New System.Drawing.Size(74, 20)
        Me.radNumber.TabIndex = 2
        Me.radNumber.Text = "Number"
        Me.radNumber.Values.ExtraText = ""
        Me.radNumber.Values.Image = Nothing
        Me.radNumber.Values.Text = "Number"
        '
        'radDateType
        '
        Me.radDateType.Location = New System.Drawing.Point(270, 39)
        Me.radDateType.Margin = New System.Windows.Forms.Padding(4)
        Me.radDateType.Name = "radDateType"
        Me.radDateType.Size = New System.Drawing.Size(54, 20)
        Me.radDateType.TabIndex = 2
        Me.radDateType.Text = "Date"
        Me.radDateType.Values.ExtraText = ""
        Me.radDateType.Values.Image = Nothing
        Me.radDateType.Values.Text = "Date"
        '
        'radText
        '
        Me.radText.Checked = True
        Me.radText.Location = New System.Drawing.Point(270, 8)
        Me.radText.Margin = New System.Windows.Forms.Padding(4)
        Me.radText.Name = "radText"
        Me.radText.Size = New System.Drawing.Size(51, 20)
        Me.radText.TabIndex = 1
        Me.radText.Text = "Text"
        Me.radText.Values.ExtraText = ""
        Me.radText.Values.Image = Nothing
        Me.radText.Values.Text = "Text"
        '
        'btnOK
        '
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(637, 0)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(78, 94)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.Values.ExtraText = ""
        Me.btnOK.Values.Image = Nothing
        Me.btnOK.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.btnOK.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.btnOK.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.btnOK.Values.Text = "OK"
        '
        'Expression
        '
        Me.Expression.ButtonSpecs.AddRange(New ComponentFactory.Krypton.Toolkit.ButtonSpecAny() {Me.btnHelp})
        Me.Expression.Dock = System.Windows.Forms.DockStyle.Top
        Me.Expression.Location = New System.Drawing.Point(0, 0)
        Me.Expression.Margin = New System.Windows.Forms.Padding(4)
        Me.Expression.Name = "Expression"
        Me.Expression.Size = New System.Drawing.Size(715, 32)
        Me.Expression.TabIndex = 3
        Me.Expression.Text = "Expression"
        Me.Expression.Values.Description = ""
        Me.Expression.Values.Heading = "Expression"
        Me.Expression.Values.Image = Nothing
        '
        'btnHelp
        '
        Me.btnHelp.ExtraText = ""
        Me.btnHelp.Image = Nothing
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UniqueName = "A19CF7DF71EA47A0A19CF7DF71EA47A0"
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        Me.ErrorProvider1.RightToLeft = True
        '
        'ExpressionBuilder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1119, 452)
        Me.Controls.Add(Me.KryptonPanel)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ExpressionBuilder"
        Me.Text = "ExpressionBuilder"
        CType(Me.KryptonPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel.ResumeLayout(False)
        CType(Me.KryptonSplitContainer1.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonSplitContainer1.Panel1.ResumeLayout(False)
        CType(Me.KryptonSplitContainer1.Panel2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonSplitContainer1.Panel2.ResumeLayout(False)
        Me.KryptonSplitContainer1.Panel2.PerformLayout()
        CType(Me.KryptonSplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonSplitContainer1.ResumeLayout(False)
        CType(Me.SelectionList.Panel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SelectionList.Panel.ResumeLayout(False)
        CType(Me.SelectionList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SelectionList.ResumeLayout(False)
        CType(Me.KryptonDataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SelectedBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.KryptonPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KryptonPanel1.ResumeLayout(False)
        Me.KryptonPanel1.PerformLayout()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents KryptonPanel As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents KryptonSplitContainer1 As ComponentFactory.Krypton.Toolkit.KryptonSplitContainer
    Friend WithEvents ExpressionTextBox As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents KryptonPanel1 As ComponentFactory.Krypton.Toolkit.KryptonPanel
    Friend WithEvents radNumber As ComponentFactory.Krypton.Toolkit.KryptonRadioButton
    Friend WithEvents radText As ComponentFactory.Krypton.Toolkit.KryptonRadioButton
    Friend WithEvents btnOK As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents SelectionList As ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup
    Friend WithEvents Expression As ComponentFactory.Krypton.Toolkit.KryptonHeader
    Friend WithEvents radDateType As ComponentFactory.Krypton.Toolkit.KryptonRadioButton
    Friend WithEvents lbFieldName As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents UDOName As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
    Friend WithEvents btnHelp As ComponentFactory.Krypton.Toolkit.ButtonSpecAny
    Friend WithEvents KryptonDataGridView1 As ComponentFactory.Krypton.Toolkit.KryptonDataGridView
    Friend WithEvents SelectedBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents MyCodeDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DescriptionDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FTypeDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
