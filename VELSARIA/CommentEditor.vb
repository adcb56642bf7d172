Imports System.Xml.Linq
Imports velvatix.Helper
Public Class CommentEditor
    Inherits ComponentFactory.Krypton.Toolkit.KryptonForm
    ''' <summary>
    ''' Supplies the names offered on double-click; with no delegate set, Names returns an empty
    ''' array and no picker opens.
    ''' </summary>
    Public _ExcelNames As Delegation.GetNames
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Holds the rebuilt comment; it is only filled by btnCreate_Click.
    ''' </summary>
    Public _comment As String = String.Empty
    Public _link As String = String.Empty

    Public Sub New(ByVal oldComment As String, ByVal val As String, ByVal target As String)
        InitializeComponent()
        Try
            If Not oldComment Is Nothing _
                AndAlso oldComment.MatchesRegExp("^lanletec://", True) Then
                Dim v As String = System.Text.RegularExpressions.Regex.Replace(oldComment, "^lanletec://", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim l As String = System.Text.RegularExpressions.Regex.Match(v, "^[^\?\=\&]+").Value
                Dim s As String = System.Text.RegularExpressions.Regex.Match(v, "(?<=\?)[^\?]+$").Value
                txtLookup.Text = l
                txtLinkText.Text = val
                txtTargetCell.Text = target
                Dim p As Dictionary(Of String, String) = s.SplitToParaDic(True)
                ' In a single-line If, both colon-separated assignments run only when the
                ' condition holds; pairs past the second are not shown.
                If p.Count > 0 Then txtP1.Text = p.Keys(0) : txtP1Value.Text = p.Values(0)
                If p.Count > 1 Then txtP2.Text = p.Keys(1) : txtP2Value.Text = p.Values(1)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function Names() As String()
        If _ExcelNames Is Nothing Then Return New String() {}
        Return _ExcelNames()
    End Function

    Private Sub KryptonTextBox_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ns As String() = Names()
        If Not ns Is Nothing Then
            If ns.Count = 0 Then Exit Sub
            ' sender is the inner TextBox wired in CommentEditor_Load, so its Text is set
            ' late-bound to the name picked in the dialog.
            sender.Text = SelectFromListDialog.GetValue(ns)
        End If
    End Sub

    Public Event TextBoxFocused(ByRef ctrl As ComponentFactory.Krypton.Toolkit.KryptonTextBox)
    Public Event TextBoxLostFocused(ByRef ctrl As ComponentFactory.Krypton.Toolkit.KryptonTextBox)

    Private Sub CommentEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Skin.LoadDefaultSkin()
        QueryLink1.LinkSource = velvatix.BO.LinkSources.LinkCode.GetMyConstInfos

        Localization.Localize(Me)
        Me.Text = "Lanletec XL Comment Editor"
        Me.Icon = velvatix.Helper.SatResourceProxy.ResIco("miniCmd")

        AddHandler txtTargetCell.TextBox.DoubleClick, AddressOf KryptonTextBox_DoubleClick
        AddHandler txtP1Value.TextBox.DoubleClick, AddressOf KryptonTextBox_DoubleClick
        AddHandler txtP2Value.TextBox.DoubleClick, AddressOf KryptonTextBox_DoubleClick

        Dim usageX As New XElement("txt")
        usageX.Add("Example how to call Lanletec from VBA:")
        usageX.Add(Environment.NewLine)
        usageX.Add("Application.COMAddIns.Item(""SoldeLio.AddinModule"").Object.LanletecCmd(""lanletec://NA"")")
        usageX.Add(Environment.NewLine)
        usageX.Add(" ActiveCell.Value = Application.COMAddIns.Item(""SoldeLio.AddinModule"").Object.Lookup(""NA"",""defValue"")")
        usageX.Add(Environment.NewLine)
        usageX.Add("ActiveCell.Value = Application.COMAddIns.Item(""SoldeLio.AddinModule"").Object.LookupSet(""NA"",""defValue"")")
        usageX.Add(Environment.NewLine)
        usageX.Add("Application.COMAddIns.Item(""SoldeLio.AddinModule"").Object.List(""A1"")")
        usageX.Add(Environment.NewLine)
        usageX.Add("Application.COMAddIns.Item(""SoldeLio.AddinModule"").Object.Recal(""A1"")")
        ' Value joins the added strings and line breaks into one text, and Trim strips only its
        ' two ends.
        Dim tx = usageX.Value.Trim
        KryptonTextBox1.Text = tx
    End Sub

    Private Sub btnCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreate.Click
        Dim ls As New List(Of String)
        ' A parameter is written only when both its name and value are non-empty, so a half-filled
        ' pair is dropped.
        If Not String.IsNullOrEmpty(txtP1.Text) AndAlso Not String.IsNullOrEmpty(txtP1Value.Text) Then
            ls.Add(String.Format("{0}={1}", txtP1.Text, txtP1Value.Text))
        End If
        If Not String.IsNullOrEmpty(txtP2.Text) AndAlso Not String.IsNullOrEmpty(txtP2Value.Text) Then
            ls.Add(String.Format("{0}={1}", txtP2.Text, txtP2Value.Text))
        End If
        If ls.Count = 0 Then
            _comment = String.Format("lanletec://{0}", txtLookup.Text.Trim)
        Else
            _comment = String.Format("lanletec://{0}?{1}", txtLookup.Text.Trim, String.Join("&", ls.ToArray))
        End If
        _link = txtLinkText.Text.Trim
        Me.DialogResult = Windows.Forms.DialogResult.OK
        ' Clearing the delegate makes any later Names call return an empty array.
        _ExcelNames = Nothing
        Me.Close()
    End Sub
End Class
