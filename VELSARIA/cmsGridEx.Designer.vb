Partial Class cmsGridEx
    Inherits System.ComponentModel.Component

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnShowHiddenColumn = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnCollapseGroups = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnExpandGroups = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnDrill = New System.Windows.Forms.ToolStripMenuItem
        Me.SubDrill = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnPrint = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnFilter = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnAddFilter = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnRemoveFilter = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnPreDefinedFilters = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnFreezeColumn = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnUnFreezeColumn = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnFormat = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuFormat = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnNumber = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnValue = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnTotal = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnSubTotal = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnFont = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnWrap = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnLeft = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnRight = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnCenter = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnColor = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnBackColor = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator
        Me.cmnFormatColumn = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnConditionalFormat = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnRemoveConditionalFormating = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnLayout = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuSave = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnSaveLayout = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnLoadLayout = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnResetLayout = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnProperties = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnColumnProperties = New System.Windows.Forms.ToolStripMenuItem
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SubMenuFormat.SuspendLayout()
        Me.SubMenuSave.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnShowHiddenColumn, Me.cmnCollapseGroups, Me.cmnExpandGroups, Me.ToolStripSeparator5, Me.cmnDrill, Me.ToolStripSeparator6, Me.cmnPrint, Me.ToolStripSeparator3, Me.cmnFilter, Me.cmnAddFilter, Me.cmnRemoveFilter, Me.cmnPreDefinedFilters, Me.ToolStripSeparator2, Me.cmnFreezeColumn, Me.cmnUnFreezeColumn, Me.ToolStripSeparator4, Me.cmnFormat, Me.cmnLayout, Me.cmnProperties, Me.cmnColumnProperties})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(175, 364)
        '
        'cmnShowHiddenColumn
        '
        Me.cmnShowHiddenColumn.Name = "cmnShowHiddenColumn"
        Me.cmnShowHiddenColumn.Size = New System.Drawing.Size(174, 22)
        Me.cmnShowHiddenColumn.Text = "Show Hidden Column"
        '
        'cmnCollapseGroups
        '
        Me.cmnCollapseGroups.Name = "cmnCollapseGroups"
        Me.cmnCollapseGroups.Size = New System.Drawing.Size(174, 22)
        Me.cmnCollapseGroups.Text = "Collapse Groups"
        '
        'cmnExpandGroups
        '
        Me.cmnExpandGroups.Name = "cmnExpandGroups"
        Me.cmnExpandGroups.Size = New System.Drawing.Size(174, 22)
        Me.cmnExpandGroups.Text = "Expand Groups"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(171, 6)
        '
        'cmnDrill
        '
        Me.cmnDrill.DropDown = Me.SubDrill
        Me.cmnDrill.Name = "cmnDrill"
        Me.cmnDrill.Size = New System.Drawing.Size(174, 22)
        Me.cmnDrill.Text = "Drill Down"
        '
        'SubDrill
        '
        Me.SubDrill.Name = "SubDrill"
        Me.SubDrill.OwnerItem = Me.cmnDrill
        Me.SubDrill.Size = New System.Drawing.Size(224, 26)
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(171, 6)
        '
        'cmnPrint
        '
        Me.cmnPrint.Name = "cmnPrint"
        Me.cmnPrint.Size = New System.Drawing.Size(174, 22)
        Me.cmnPrint.Text = "Print"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(171, 6)
        '
        'cmnFilter
        '
        Me.cmnFilter.Name = "cmnFilter"
        Me.cmnFilter.Size = New System.Drawing.Size(174, 22)
        Me.cmnFilter.Text = "Filter"
        '
        'cmnAddFilter
        '
        Me.cmnAddFilter.Name = "cmnAddFilter"
        Me.cmnAddFilter.Size = New System.Drawing.Size(174, 22)
        Me.cmnAddFilter.Text = "ToolStripMenuItem1"
        '
        'cmnRemoveFilter
        '
        Me.cmnRemoveFilter.Name = "cmnRemoveFilter"
        Me.cmnRemoveFilter.Size = New System.Drawing.Size(174, 22)
        Me.cmnRemoveFilter.Text = "ToolStripMenuItem1"
        '
        'cmnPreDefinedFilters
        '
        Me.cmnPreDefinedFilters.Name = "cmnPreDefinedFilters"
        Me.cmnPreDefinedFilters.Size = New System.Drawing.Size(174, 22)
        Me.cmnPreDefinedFilters.Text = "PreDefinedFilters"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(171, 6)
        '
        'cmnFreezeColumn
        '
        Me.cmnFreezeColumn.CheckOnClick = True
        Me.cmnFreezeColumn.Name = "cmnFreezeColumn"
        Me.cmnFreezeColumn.Size = New System.Drawing.Size(174, 22)
        Me.cmnFreezeColumn.Text = "Freeze Column"
        '
        'cmnUnFreezeColumn
        '
        Me.cmnUnFreezeColumn.Name = "cmnUnFreezeColumn"
        Me.cmnUnFreezeColumn.Size = New System.Drawing.Size(174, 22)
        Me.cmnUnFreezeColumn.Text = "UnFreeze Column"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(171, 6)
        '
        'cmnFormat
        '
        Me.cmnFormat.DropDown = Me.SubMenuFormat
        Me.cmnFormat.Name = "cmnFormat"
        Me.cmnFormat.Size = New System.Drawing.Size(174, 22)
        Me.cmnFormat.Text = "ToolStripMenuItem1"
        '
        'SubMenuFormat
        '
        Me.SubMenuFormat.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnNumber, Me.cmnValue, Me.cmnTotal, Me.cmnSubTotal, Me.ToolStripSeparator8, Me.cmnFont, Me.cmnWrap, Me.cmnLeft, Me.cmnRight, Me.cmnCenter, Me.cmnColor, Me.cmnBackColor, Me.ToolStripSeparator7, Me.cmnFormatColumn, Me.cmnConditionalFormat, Me.cmnRemoveConditionalFormating})
        Me.SubMenuFormat.Name = "SubMenuFormat"
        Me.SubMenuFormat.OwnerItem = Me.cmnFormat
        Me.SubMenuFormat.Size = New System.Drawing.Size(335, 324)
        '
        'cmnNumber
        '
        Me.cmnNumber.Name = "cmnNumber"
        Me.cmnNumber.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.cmnNumber.Size = New System.Drawing.Size(334, 22)
        Me.cmnNumber.Text = "ToolStripMenuItem1"
        '
        'cmnValue
        '
        Me.cmnValue.Name = "cmnValue"
        Me.cmnValue.Size = New System.Drawing.Size(334, 22)
        Me.cmnValue.Text = "ToolStripMenuItem1"
        '
        'cmnTotal
        '
        Me.cmnTotal.Name = "cmnTotal"
        Me.cmnTotal.Size = New System.Drawing.Size(334, 22)
        Me.cmnTotal.Text = "Total"
        '
        'cmnSubTotal
        '
        Me.cmnSubTotal.Name = "cmnSubTotal"
        Me.cmnSubTotal.Size = New System.Drawing.Size(334, 22)
        Me.cmnSubTotal.Text = "SubTotal"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(331, 6)
        '
        'cmnFont
        '
        Me.cmnFont.Name = "cmnFont"
        Me.cmnFont.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.cmnFont.Size = New System.Drawing.Size(334, 22)
        Me.cmnFont.Text = "ToolStripMenuItem6"
        '
        'cmnWrap
        '
        Me.cmnWrap.Name = "cmnWrap"
        Me.cmnWrap.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.W), System.Windows.Forms.Keys)
        Me.cmnWrap.Size = New System.Drawing.Size(334, 22)
        Me.cmnWrap.Text = "ToolStripMenuItem1"
        '
        'cmnLeft
        '
        Me.cmnLeft.Name = "cmnLeft"
        Me.cmnLeft.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.Left), System.Windows.Forms.Keys)
        Me.cmnLeft.Size = New System.Drawing.Size(334, 22)
        Me.cmnLeft.Text = "Left"
        '
        'cmnRight
        '
        Me.cmnRight.Name = "cmnRight"
        Me.cmnRight.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.Right), System.Windows.Forms.Keys)
        Me.cmnRight.Size = New System.Drawing.Size(334, 22)
        Me.cmnRight.Text = "ToolStripMenuItem2"
        '
        'cmnCenter
        '
        Me.cmnCenter.Name = "cmnCenter"
        Me.cmnCenter.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.J), System.Windows.Forms.Keys)
        Me.cmnCenter.Size = New System.Drawing.Size(334, 22)
        Me.cmnCenter.Text = "ToolStripMenuItem3"
        '
        'cmnColor
        '
        Me.cmnColor.Name = "cmnColor"
        Me.cmnColor.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.cmnColor.Size = New System.Drawing.Size(334, 22)
        Me.cmnColor.Text = "ToolStripMenuItem4"
        '
        'cmnBackColor
        '
        Me.cmnBackColor.Name = "cmnBackColor"
        Me.cmnBackColor.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.cmnBackColor.Size = New System.Drawing.Size(334, 22)
        Me.cmnBackColor.Text = "ToolStripMenuItem5"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(331, 6)
        '
        'cmnFormatColumn
        '
        Me.cmnFormatColumn.Name = "cmnFormatColumn"
        Me.cmnFormatColumn.Size = New System.Drawing.Size(334, 22)
        Me.cmnFormatColumn.Text = "FormatColumn"
        '
        'cmnConditionalFormat
        '
        Me.cmnConditionalFormat.Name = "cmnConditionalFormat"
        Me.cmnConditionalFormat.Size = New System.Drawing.Size(334, 22)
        Me.cmnConditionalFormat.Text = "Conditional Format"
        '
        'cmnRemoveConditionalFormating
        '
        Me.cmnRemoveConditionalFormating.Name = "cmnRemoveConditionalFormating"
        Me.cmnRemoveConditionalFormating.Size = New System.Drawing.Size(334, 22)
        Me.cmnRemoveConditionalFormating.Text = "Reset All Format"
        '
        'cmnLayout
        '
        Me.cmnLayout.DropDown = Me.SubMenuSave
        Me.cmnLayout.Name = "cmnLayout"
        Me.cmnLayout.Size = New System.Drawing.Size(174, 22)
        Me.cmnLayout.Text = "Layout"
        '
        'SubMenuSave
        '
        Me.SubMenuSave.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnSaveLayout, Me.cmnLoadLayout, Me.cmnResetLayout})
        Me.SubMenuSave.Name = "SubMenuSave"
        Me.SubMenuSave.OwnerItem = Me.cmnLayout
        Me.SubMenuSave.Size = New System.Drawing.Size(139, 70)
        '
        'cmnSaveLayout
        '
        Me.cmnSaveLayout.Name = "cmnSaveLayout"
        Me.cmnSaveLayout.Size = New System.Drawing.Size(138, 22)
        Me.cmnSaveLayout.Text = "Save Layout"
        '
        'cmnLoadLayout
        '
        Me.cmnLoadLayout.Name = "cmnLoadLayout"
        Me.cmnLoadLayout.Size = New System.Drawing.Size(138, 22)
        Me.cmnLoadLayout.Text = "Load Layout"
        '
        'cmnResetLayout
        '
        Me.cmnResetLayout.Name = "cmnResetLayout"
        Me.cmnResetLayout.Size = New System.Drawing.Size(138, 22)
        Me.cmnResetLayout.Text = "Reset Layout"
        '
        'cmnProperties
        '
        Me.cmnProperties.Name = "cmnProperties"
        Me.cmnProperties.Size = New System.Drawing.Size(174, 22)
        Me.cmnProperties.Text = "Grid Properties"
        '
        'cmnColumnProperties
        '
        Me.cmnColumnProperties.Name = "cmnColumnProperties"
        Me.cmnColumnProperties.Size = New System.Drawing.Size(174, 22)
        Me.cmnColumnProperties.Text = "Properties"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.SubMenuFormat.ResumeLayout(False)
        Me.SubMenuSave.ResumeLayout(False)

    End Sub
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnShowHiddenColumn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnFilter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnPreDefinedFilters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnCollapseGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnExpandGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnFreezeColumn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnUnFreezeColumn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnColumnProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnAddFilter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnRemoveFilter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuFormat As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnFormatColumn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnConditionalFormat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnRemoveConditionalFormating As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuSave As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnFormat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnLayout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnSaveLayout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnLoadLayout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnResetLayout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnDrill As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubDrill As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnCenter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnColor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnBackColor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnFont As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnNumber As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnWrap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnValue As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnTotal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnSubTotal As System.Windows.Forms.ToolStripMenuItem
End Class
