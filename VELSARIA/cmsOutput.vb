' The component puts a context menu on a grid whose rows are bound to query field objects. From
' that menu the user sets each field's aggregate, its sort position and direction, and a
' sign-reversal flag. TargetGrid must be set first: it installs the menu on the grid, and the
' grid's current-cell event then keeps CurrentRow pointing at the row to edit. Each menu relabels
' its items from resources when it opens. Every click handler changes the field bound to the
' current row and then raises MenuItemSelected so the host can react.
Imports velvatix
Imports velvatix.Helper
Imports ComponentFactory.Krypton.Toolkit

Public Class cmsOutput
    Inherits System.ComponentModel.Component

#Region " Component Designer generated code "

    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' MyClass.New runs this class's parameterless constructor, so the menus are built before
        ' the component joins the container.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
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
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cmAgregate = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnMax = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnMin = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnCount = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnAvg = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnDisctSum = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnDisctCount = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnDisctAve = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnSum = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnEmpty = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnAgregate = New System.Windows.Forms.ToolStripMenuItem
        Me.cmOutput = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOrderBy = New System.Windows.Forms.ToolStripMenuItem
        Me.cmOrderBy = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnNoSorting = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnAscending = New System.Windows.Forms.ToolStripMenuItem
        Me.cmnDescending = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReverseSign = New System.Windows.Forms.ToolStripMenuItem
        Me.cmAgregate.SuspendLayout()
        Me.cmOutput.SuspendLayout()
        Me.cmOrderBy.SuspendLayout()
        '
        'cmAgregate
        '
        Me.cmAgregate.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnMax, Me.cmnMin, Me.cmnCount, Me.cmnAvg, Me.cmnDisctSum, Me.cmnDisctCount, Me.cmnDisctAve, Me.cmnSum, Me.cmnEmpty})
        Me.cmAgregate.Name = "ContextMenuStrip1"
        Me.cmAgregate.OwnerItem = Me.cmnAgregate
        Me.cmAgregate.Size = New System.Drawing.Size(170, 202)
        '
        'cmnMax
        '
        Me.cmnMax.Name = "cmnMax"
        Me.cmnMax.Size = New System.Drawing.Size(169, 22)
        Me.cmnMax.Text = "Max"
        '
        'cmnMin
        '
        Me.cmnMin.Name = "cmnMin"
        Me.cmnMin.Size = New System.Drawing.Size(169, 22)
        Me.cmnMin.Text = "Min"
        '
        'cmnCount
        '
        Me.cmnCount.Name = "cmnCount"
        Me.cmnCount.Size = New System.Drawing.Size(169, 22)
        Me.cmnCount.Text = "Count"
        '
        'cmnAvg
        '
        Me.cmnAvg.Name = "cmnAvg"
        Me.cmnAvg.Size = New System.Drawing.Size(169, 22)
        Me.cmnAvg.Text = "Average"
        '
        'cmnDisctSum
        '
        Me.cmnDisctSum.Name = "cmnDisctSum"
        Me.cmnDisctSum.Size = New System.Drawing.Size(169, 22)
        Me.cmnDisctSum.Text = "Disctinct Sum"
        '
        'cmnDisctCount
        '
        Me.cmnDisctCount.Name = "cmnDisctCount"
        Me.cmnDisctCount.Size = New System.Drawing.Size(169, 22)
        Me.cmnDisctCount.Text = "Disctinct Count"
        '
        'cmnDisctAve
        '
        Me.cmnDisctAve.Name = "cmnDisctAve"
        Me.cmnDisctAve.Size = New System.Drawing.Size(169, 22)
        Me.cmnDisctAve.Text = "Disctinct Average"
        '
        'cmnSum
        '
        Me.cmnSum.Name = "cmnSum"
        Me.cmnSum.Size = New System.Drawing.Size(169, 22)
        Me.cmnSum.Text = "Sum"
        '
        'cmnEmpty
        '
        Me.cmnEmpty.Name = "cmnEmpty"
        Me.cmnEmpty.Size = New System.Drawing.Size(169, 22)
        Me.cmnEmpty.Text = "Empty"
        '
        'cmnAgregate
        '
        Me.cmnAgregate.DropDown = Me.cmAgregate
        Me.cmnAgregate.Name = "cmnAgregate"
        Me.cmnAgregate.Size = New System.Drawing.Size(181, 22)
        Me.cmnAgregate.Text = "Agregate"
        '
        'cmOutput
        '
        Me.cmOutput.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnAgregate, Me.mnuOrderBy, Me.mnuReverseSign})
        Me.cmOutput.Name = "cmOutput"
        Me.cmOutput.Size = New System.Drawing.Size(182, 70)
        '
        'mnuOrderBy
        '
        Me.mnuOrderBy.DropDown = Me.cmOrderBy
        Me.mnuOrderBy.Name = "mnuOrderBy"
        Me.mnuOrderBy.Size = New System.Drawing.Size(181, 22)
        Me.mnuOrderBy.Text = "ToolStripMenuItem1"
        '
        'cmOrderBy
        '
        Me.cmOrderBy.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnNoSorting, Me.cmnAscending, Me.cmnDescending})
        Me.cmOrderBy.Name = "cmOrderBy"
        Me.cmOrderBy.OwnerItem = Me.mnuOrderBy
        Me.cmOrderBy.Size = New System.Drawing.Size(166, 48)
        '
        'cmnNoSorting
        '
        Me.cmnNoSorting.Name = "cmnNoSorting"
        Me.cmnNoSorting.Size = New System.Drawing.Size(165, 22)
        Me.cmnNoSorting.Text = "No Sorting"
        '
        'cmnAscending
        '
        Me.cmnAscending.Name = "cmnAscending"
        Me.cmnAscending.Size = New System.Drawing.Size(165, 22)
        Me.cmnAscending.Text = "Ascending"
        '
        'cmnDescending
        '
        Me.cmnDescending.Name = "cmnDescending"
        Me.cmnDescending.Size = New System.Drawing.Size(165, 22)
        Me.cmnDescending.Text = "Descending"
        '
        'mnuReverseSign
        '
        Me.mnuReverseSign.Name = "mnuReverseSign"
        Me.mnuReverseSign.Size = New System.Drawing.Size(181, 22)
        Me.mnuReverseSign.Text = "Reverse Sign"
        Me.cmAgregate.ResumeLayout(False)
        Me.cmOutput.ResumeLayout(False)
        Me.cmOrderBy.ResumeLayout(False)

    End Sub

#End Region

#Region "Control/s"
    Friend WithEvents cmAgregate As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnMax As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnMin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnCount As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnAvg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnDisctSum As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnDisctCount As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnDisctAve As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnSum As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmOutput As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnAgregate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnEmpty As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOrderBy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmOrderBy As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnNoSorting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnAscending As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnDescending As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReverseSign As System.Windows.Forms.ToolStripMenuItem
#End Region

#Region "Fields"
    ''' <summary>
    ''' Declared WithEvents so that assigning another grid through TargetGrid moves the
    ''' CurrentCellChanged handler onto that grid.
    ''' </summary>
    WithEvents _grid As KryptonDataGridView
#End Region

#Region "Properties"
    Dim _currentRow As DataGridViewRow = Nothing
    Public Property CurrentRow() As DataGridViewRow
        Get
            Return _currentRow
        End Get
        Set(ByVal Value As DataGridViewRow)
            _currentRow = Value
        End Set
    End Property

    Public Property TargetGrid() As KryptonDataGridView
        Get
            Return _grid
        End Get
        Set(ByVal value As KryptonDataGridView)
            ' The value must not be Nothing, because its ContextMenuStrip is assigned right after.
            _grid = value
            _grid.ContextMenuStrip = cmOutput
        End Set
    End Property
#End Region

#Region "Grid events"
    Private Sub _gridEx1_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _grid.CurrentCellChanged
        If DesignMode Then Exit Sub
        If _grid Is Nothing Then Exit Sub
        ' The grid's CurrentRow can be Nothing when no cell is current; the click handlers check
        ' for that before touching the row.
        CurrentRow = _grid.CurrentRow
    End Sub
#End Region

#Region "Local functions"
    'Sunt in aceeasi clasa cu cmsOutput.
    Private Sub cmOutput_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmOutput.Opened
        ' Each item's text is looked up by its Name every time the menu opens, so designer text
        ' such as "ToolStripMenuItem1" is replaced before the user sees it.
        For Each m As ToolStripItem In cmOutput.Items
            m.Text = SatResourceProxy.ResStr(m.Name)
        Next
    End Sub
    Private Sub cmAgregate_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmAgregate.Opened
        For Each m As ToolStripItem In cmAgregate.Items
            m.Text = SatResourceProxy.ResStr(m.Name)
        Next
    End Sub
    Private Sub cmOrderBy_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmOrderBy.Opened
        For Each m As ToolStripItem In cmOrderBy.Items
            m.Text = SatResourceProxy.ResStr(m.Name)
        Next
    End Sub
    ''' <summary>
    ''' One handler serves all nine aggregate items: the clicked item's Name selects the SQL
    ''' aggregate text stored on the bound field, and "cmnEmpty" clears it.
    ''' </summary>
    Private Sub cmnDisctSum_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnEmpty.Click, cmnMax.Click, cmnMin.Click, cmnCount.Click, _
    cmnAvg.Click, cmnDisctSum.Click, cmnDisctCount.Click, cmnDisctAve.Click, cmnSum.Click

        ' With no row, or a row without a bound item, nothing changes and no event is raised.
        If _currentRow Is Nothing Then Exit Sub
        If _currentRow.DataBoundItem Is Nothing Then Exit Sub

        Dim senderName As String = sender.Name
        Select Case senderName
            Case "cmnAvg"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = "AVG"
            Case "cmnCount"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = "COUNT"
            Case "cmnDisctAve"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = "DISTINCT AVG"
            Case "cmnDisctCount"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = "DISTINCT COUNT"
            Case "cmnDisctSum"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = "DISTINCT SUM"
            Case "cmnMax"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = "MAX"
            Case "cmnMin"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = "MIN"
            Case "cmnSum"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = "SUM"
            Case "cmnEmpty"
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).Agregate = String.Empty
        End Select

        ' The event's sender argument is the item name string, and cmd tells the host which
        ' submenu was used.
        RaiseEvent MenuItemSelected(senderName, "Agregate")
    End Sub

    ''' <summary>
    ''' Handles the three sort items and the reverse-sign item; all of them report "OrderBy" as the
    ''' command.
    ''' </summary>
    Private Sub cmOrderBy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnAscending.Click, cmnDescending.Click, cmnNoSorting.Click, _
                                                                                                  mnuReverseSign.Click
        If _currentRow Is Nothing OrElse _currentRow.DataBoundItem Is Nothing Then Exit Sub

        Dim senderName As String = sender.Name
        Select Case senderName
            Case cmnAscending.Name
                ' OrderBy encodes position and direction: positive means ascending, negative means
                ' descending, and 0 means unsorted. For example, if the fields hold 1 and -2, the
                ' next position is 3, so choosing Descending stores -3.
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).OrderBy = GetNextOrderBy()
            Case cmnDescending.Name
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).OrderBy = GetNextOrderBy() * -1
            Case cmnNoSorting.Name
                CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field).OrderBy = 0
            Case mnuReverseSign.Name
                Dim field = CType(_currentRow.DataBoundItem, velvatix.BO.SQLBuilder.Field)
                ' Toggling the flag wraps the description in parentheses or strips one leading "("
                ' and one trailing ")". For example, "Total" becomes "(Total)" and then "Total"
                ' again.
                field._reversedSum = Not field._reversedSum
                If field._reversedSum Then
                    field.DecorateDescriptn(String.Format("({0})", field.Description))
                Else
                    field.DecorateDescriptn(Text.RegularExpressions.Regex.Replace(field.Description, "^\(|\)$", String.Empty))
                End If
        End Select
        RaiseEvent MenuItemSelected(senderName, "OrderBy")
    End Sub

    Private Function GetNextOrderBy() As Integer
        ' This cast requires the grid's DataSource to be a BindingSource whose own DataSource is a
        ' QDFields list.
        Dim fields = CType(CType(TargetGrid.DataSource, BindingSource).DataSource, velvatix.BO.SQLBuilder.QDFields)
        Dim lastOrderBys As IEnumerable(Of Integer) = _
            (From f As velvatix.BO.SQLBuilder.Field In fields Order By Math.Abs(f.OrderBy) Descending Select Math.Abs(f.OrderBy)).Take(1)
        ' An empty field list returns 1. All-zero values also give 1, since the top value 0 plus 1
        ' is 1.
        If lastOrderBys.Count > 0 Then
            Return lastOrderBys(0) + 1
        Else
            Return 1
        End If

    End Function

#End Region

#Region "Raised events"
    Public Event MenuItemSelected(ByVal sender As Object, ByVal cmd As String)
#End Region

    ''' <summary>
    ''' The body is empty, so the menu opens without being cancelled.
    ''' </summary>
    Private Sub cmOrderBy_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmOrderBy.Opening

    End Sub
End Class
