' Shows a read-only grid of the DOLs list passed to the constructor and opens the linked document
' files. On load it binds the list, disables editing, then arranges columns from GridExCol_DQ,
' localizes and themes the grid. When the list holds exactly one entry, that file opens at once.
' Otherwise the user double-clicks a row. Both paths get a path from GetDocURL, start it with
' Process.Start if the file exists, and otherwise show a not-found message.
Imports ComponentFactory.Krypton.Toolkit
Imports Janus.Windows.GridEX
Imports velvatix.BO.DM
Imports velvatix.Helper
Public Class DocListDlg
    ''' <summary>
    ''' Column layout handed to ArrangeMyColumnsWithLayout on load. The ten AnalD columns get the
    ''' short captions D0 to D9, and Reference gets a light yellow background.
    ''' </summary>
    Public GridExCol_DQ() As GridExDecor.GridExCol = { _
     New GridExDecor.GridExCol("TransType", True) With {._CaptionKey = "LinkType"}, _
     New GridExDecor.GridExCol("Reference", True) With {._ColorBG = Color.LightYellow}, _
     New GridExDecor.GridExCol With {._Name = "Id", ._CaptionKey = "DolId"}, _
     New GridExDecor.GridExCol("DocId", False), _
     New GridExDecor.GridExCol With {._Name = "Title", ._CaptionKey = "Name"}, _
     New GridExDecor.GridExCol("AnalD0", "D0", True), _
     New GridExDecor.GridExCol("AnalD1", "D1", True), _
     New GridExDecor.GridExCol("AnalD2", "D2", True), _
     New GridExDecor.GridExCol("AnalD3", "D3", True), _
     New GridExDecor.GridExCol("AnalD4", "D4", True), _
     New GridExDecor.GridExCol("AnalD5", "D5", True), _
     New GridExDecor.GridExCol("AnalD6", "D6", True), _
     New GridExDecor.GridExCol("AnalD7", "D7", True), _
     New GridExDecor.GridExCol("AnalD8", "D8", True), _
     New GridExDecor.GridExCol("AnalD9", "D9", True), _
     New GridExDecor.GridExCol With {._Name = "Keywords"}, _
     New GridExDecor.GridExCol With {._Name = "Comments"}
        }
    Dim _list As DOLs

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The list given here is what the grid binds to and what the single-entry auto-open checks.
    ''' </summary>
    Public Sub New(ByVal thelist As DOLs)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _list = thelist

    End Sub


    Private Sub DocListDlg_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Text = SatResourceProxy.ResStr("Document Links")
        Icon = SatResourceProxy.ResIco("imgDocument")

        ' RetrieveStructure builds columns from the bound list, so it must run after DataSource is
        ' set and before the layout and localization calls rearrange and caption them.
        GridEX1.DataSource = _list
        GridEX1.RetrieveStructure()

        ' Any error during layout is swallowed, so the grid still appears with its retrieved
        ' columns.
        Try
            With Me.GridEX1
                .AllowAddNew = InheritableBoolean.False
                .AllowDelete = InheritableBoolean.False
                .AllowEdit = InheritableBoolean.False
                .RowHeaders = InheritableBoolean.True
            End With

            GridExDecor.ArrangeMyColumnsWithLayout(GridEX1, GridExCol_DQ)
            Localization.Localize(GridEX1)
            GridExDecor.DecorateColumnCaption(GridEX1, True)
        Catch ex As Exception
        End Try

        GridExDecor.SetKryptonThemes(GridEX1)
        GridEX1.RecordNavigator = True

        GridExDecor.SetFirstCurrentCell(GridEX1)

        Try

            ' With a single link the document opens immediately, while the dialog still shows the
            ' grid.
            If _list.Count = 1 Then
                Cursor = Cursors.WaitCursor
                Dim Doc = _list(0)
                Dim url = Doc.GetDocURL()
                If My.Computer.FileSystem.FileExists(url) Then
                    Process.Start(url)
                Else
                    ConfirmDialog.Confirm("File {0} doesnot exists", url.ShortFileName(True))
                End If
            End If
        Catch ex As Exception
            ' The cursor is reset here and again after the block, so it returns to the arrow
            ' whether or not opening failed.
            Cursor = Cursors.Arrow : TextLogger.Log(ex)
        End Try

        Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Open document on DOUBLE_CLICK
    ''' </summary>
    Private Sub GridEX1_RowDoubleClick(ByVal sender As Object, ByVal e As Janus.Windows.GridEX.RowActionEventArgs) Handles GridEX1.RowDoubleClick
        Try
            ' A double-click that yields no row or data row does nothing.
            If e.Row IsNot Nothing AndAlso e.Row.DataRow IsNot Nothing Then
                Dim Doc = CType(e.Row.DataRow, DOL)
                Dim url = Doc.GetDocURL()
                Cursor = Cursors.WaitCursor
                If My.Computer.FileSystem.FileExists(url) Then
                    Process.Start(url)
                Else
                    ConfirmDialog.Confirm(SatResourceProxy.ResStr("File {0} is not found"), url.ShortFileName(True))
                End If
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
            ' Here failures are logged and also shown to the user, while on load they are only
            ' logged.
            ConfirmDialog.Confirm("{0}", ex.Message)
        End Try
        Cursor = Cursors.Arrow
    End Sub

End Class
