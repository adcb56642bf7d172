Imports ComponentFactory.Krypton.Toolkit
Imports velvatix.BO
Imports velvatix.Helper

''' <summary>
''' Data dictionary of a report template: the workbook's user tables with their columns, its
''' variables and the report tags, each shown with the tag text a template cell takes. Picking a
''' table raises TableSelect (the add-in selects its range); Reload raises ReloadDictionary.
''' </summary>
Public Class ReportDesigner
    Inherits KryptonForm

    ''' <summary>The report functions a template tag can call: id and argument list.</summary>
    Public Shared ReadOnly _velvatixTags As XElement =
        <tags>
            <tag id="TT_VELSARIA_EB" para="(query;cell;value1)"/>
            <tag id="SLookup" para="(category;code;property)"/>
            <tag id="SPeriod" para="(period;format)"/>
            <tag id="STime" para="(time;format)"/>
            <tag id="IsPeriodClosed" para="(period;module)"/>
            <tag id="IsWorkingDay" para="(date)"/>
            <tag id="IsWeekEnd" para="(date)"/>
            <tag id="IsHoliday" para="(date)"/>
            <tag id="DayDiff" para="(fromDate;toDate)"/>
            <tag id="DayIntersect" para="(from1;to1;from2;to2)"/>
            <tag id="WDayIntersect" para="(from1;to1;from2;to2)"/>
            <tag id="Conv2BA" para="(amount;conversion)"/>
            <tag id="ConvRate" para="(conversion;period)"/>
            <tag id="SConv" para="(amount;conversion;period)"/>
            <tag id="FindUp" para="(value;column;table)"/>
            <tag id="FindDown" para="(value;column;table)"/>
            <tag id="MatchSeqPattern" para="(value;patternColumn;table;resultColumn)"/>
            <tag id="GetImg" para="(file)"/>
            <tag id="GetBarCode" para="(value;profile)"/>
            <tag id="PriceBook" para="(book;date;selection1;selection2;selection3;quantity)"/>
            <tag id="ProgressiveProduct" para="(book;date;selection1;selection2;selection3;quantity)"/>
            <tag id="NextSeqNo" para="(template;type)"/>
            <tag id="Setting" para="(setting;key;default)"/>
            <tag id="DAG" para="(group)"/>
            <tag id="Permission" para="(permission)"/>
            <tag id="RunAs" para="(users)"/>
            <tag id="MyStaff" para="(employee)"/>
            <tag id="MyBoss" para="(employee)"/>
            <tag id="MyWLO" para="(employee)"/>
            <tag id="StaffOf" para="(employee)"/>
            <tag id="BossOf" para="(employee)"/>
            <tag id="STR2VAL" para="(text;thousandSeparator;decimalSeparator)"/>
            <tag id="LunaDate" para="(date;format)"/>
            <tag id="HSBC" para="(value;length)"/>
            <tag id="Vni2Uni" para="(text)"/>
            <tag id="Unicode" para="(text)"/>
            <tag id="Read_VNI" para="(number;currency;subCurrency)"/>
        </tags>

    ''' <summary>User tables of the workbook (Code = name) with their columns.</summary>
    Public _userTables As New Dictionary(Of SimpleInfo, List(Of String))
    ''' <summary>
    ''' Workbook variables, each with its name in Code and an optional Description. Load turns each
    ''' one into a node whose tag text is "&lt;#Code&gt;".
    ''' </summary>
    Public _variables As New List(Of SimpleInfo)

    ''' <summary>
    ''' Raised by the Reload button. This form never refills the tree on this event: the tree is
    ''' built only in Load, from whatever _userTables and _variables hold at that time.
    ''' </summary>
    Public Event ReloadDictionary()
    ''' <summary>
    ''' Carries the Code of the picked table. It is raised only for table nodes, because only they
    ''' get a string Tag.
    ''' </summary>
    Public Event TableSelect(ByVal TableName As String)

    ''' <summary>
    ''' HideSelection False keeps the picked node highlighted while focus is in the workbook.
    ''' ShowNodeToolTips shows each node's tag text on hover.
    ''' </summary>
    Public WithEvents tvDictionary As New TreeView With {.Name = "tvDictionary", .Dock = DockStyle.Fill, .HideSelection = False, .ShowNodeToolTips = True}
    Public txtTag As New KryptonTextBox With {.Name = "txtTag", .Dock = DockStyle.Bottom, .ReadOnly = True}
    Public WithEvents btnReload As New KryptonButton With {.Name = "btnReload", .Text = "Reload", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Report Designer"
        TopMost = True
        ClientSize = New Size(320, 480)
        StartPosition = FormStartPosition.CenterScreen
        ' The Fill tree is added first, so the two bottom-docked controls take their space before
        ' the tree fills what is left. Added last, the tree would cover them.
        Controls.Add(tvDictionary)
        Controls.Add(txtTag)
        Controls.Add(btnReload)
    End Sub

    Private Sub ReportDesigner_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Text is set again after Localize, so the title ends as "Report Designer" whatever
        ' Localize did to it.
        Skin.LoadDefaultSkin()
        Localization.Localize(Me)
        Text = "Report Designer"
        ' Clearing first stops a second Load from adding duplicate root nodes.
        tvDictionary.Nodes.Clear()
        Dim tables = tvDictionary.Nodes.Add("Tables", SatResourceProxy.ResStr("User Tables"))
        For Each kv In _userTables
            ' A table with Code "Sales" and Description "Monthly" is labelled "Sales - Monthly".
            ' An empty Description leaves just "Sales".
            Dim t = tables.Nodes.Add(kv.Key.Code, If(String.IsNullOrEmpty(kv.Key.Description), kv.Key.Code, String.Format("{0} - {1}", kv.Key.Code, kv.Key.Description)))
            ' The Tag is set only on table nodes. Columns, variables, report tags and the three
            ' roots keep a Nothing Tag, which is how AfterSelect tells a table apart.
            t.Tag = kv.Key.Code
            For Each col In kv.Value
                ' Column "Amount" of table "Sales" gets the tag text "<#Sales.Amount>".
                t.Nodes.Add(col, col).ToolTipText = String.Format("<#{0}.{1}>", kv.Key.Code, col)
            Next
        Next
        Dim vars = tvDictionary.Nodes.Add("Variables", SatResourceProxy.ResStr("Variables"))
        For Each v In _variables
            ' A variable "Rate" gets the tag text "<#Rate>".
            vars.Nodes.Add(v.Code, If(String.IsNullOrEmpty(v.Description), v.Code, String.Format("{0} - {1}", v.Code, v.Description))).ToolTipText = String.Format("<#{0}>", v.Code)
        Next
        Dim tags = tvDictionary.Nodes.Add("Tags", SatResourceProxy.ResStr("Tags"))
        ' This reads every tag element of the shared XML. For example, id "DayDiff" with para
        ' "(fromDate;toDate)" gives "<#DayDiff(fromDate;toDate)>".
        For Each t In _velvatixTags...<tag>
            tags.Nodes.Add(t.@id, t.@id).ToolTipText = String.Format("<#{0}{1}>", t.@id, t.@para)
        Next
        ' Only the Tables branch starts expanded; Variables and Tags stay collapsed.
        tables.Expand()
    End Sub

    ''' <summary>Shows the tag text of the picked entry; a picked table is selected in the workbook.</summary>
    Private Sub tvDictionary_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvDictionary.AfterSelect
        ' Table and root nodes have no tooltip, so picking them empties the box.
        txtTag.Text = e.Node.ToolTipText
        ' The box is updated before the event is raised, so a handler sees the new text.
        If TypeOf e.Node.Tag Is String Then RaiseEvent TableSelect(CStr(e.Node.Tag))
    End Sub

    Private Sub btnReload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReload.Click
        RaiseEvent ReloadDictionary()
    End Sub
End Class
