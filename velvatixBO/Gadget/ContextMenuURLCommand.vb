' Describes one right-click menu command, with designer categories for its properties, and stores
' lists of commands in a DrillDownCommands XML element whose children are "di" elements.
' SaveCommandsToXML writes each command as attributes; RestoreCommandsFromXML reads every "di"
' descendant back. Only commands that pass CanAccess are returned, and they are ordered by Id.
' CanAccess needs a caption, a URL command and a passing DAG check.
Imports velvatix.Helper

Namespace Gadget
    Public Class ContextMenuURLCommand

        <System.ComponentModel.Category("2. Appearance")> _
        Public Property Id As String = String.Empty
        <System.ComponentModel.Category("1. Commands")> _
        <System.ComponentModel.Description("IsMultiTarget option allows user run this command over selected records")> _
        Public Property IsMultiTarget As Boolean
        <System.ComponentModel.Category("2. Appearance")> _
        Public Property Image As System.Drawing.Image
        <System.ComponentModel.Category("2. Appearance")> _
        Public Property Caption As String = String.Empty
        <System.ComponentModel.Category("2. Appearance")> _
        <System.ComponentModel.Description("Show the menu seperator")> _
        Public Property BeginGroup As Boolean = False
        <System.ComponentModel.Category("1. Commands")> _
        <System.ComponentModel.Description("Lanletec command, run when user right click")> _
        Public Property UrlCommand As String = String.Empty
        <System.ComponentModel.Category("1. Commands")> _
        <System.ComponentModel.Description("Data access group. who can use this command, defined using DA function")> _
        Public Property DAG As String = String.Empty
        ''' <summary>
        ''' Suspended state is stored as text: "Y" when set, empty otherwise, and persisted in that
        ''' form.
        ''' </summary>
        Dim _suspended As String = String.Empty
        <System.ComponentModel.Category("1. Commands")> _
        <System.ComponentModel.Description("Suspended status.")> _
        Public Property Suspended As Boolean
            Get
                ' The comparison ignores case, so a stored "y" also reads as suspended.
                Return _suspended.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    _suspended = "Y"
                Else
                    _suspended = String.Empty
                End If
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return velvatix.Helper.StrUtilities.Nz(Caption, MyBase.ToString)
        End Function

        ''' <summary>
        ''' A command without a caption or URL command is never accessible, whatever its DAG.
        ''' </summary>
        Private Function CanAccess() As Boolean
            If String.IsNullOrEmpty(Caption) Then Return False
            If String.IsNullOrEmpty(UrlCommand) Then Return False
            Return velvatix.UsrMan.DAG.CanAccess(DAG)
        End Function

        ''' <summary>
        ''' Boolean properties are written as their string forms "True" or "False", and the image as
        ''' base64 PNG text.
        ''' </summary>
        Private Function SaveToXml() As XElement
            Return _
            <di Caption=<%= Caption %> IsMultiTarget=<%= IsMultiTarget %> UrlCommand=<%= UrlCommand %>
                Id=<%= Id %>
                Image=<%= Image.ToBase64String(System.Drawing.Imaging.ImageFormat.Png) %>
                DAG=<%= Me.DAG %>
                BeginGroup=<%= Me.BeginGroup %>
                Suspended=<%= _suspended %>
            >
            </di>
        End Function
        ''' <summary>
        ''' Returns Nothing only when no element is given.
        ''' </summary>
        Private Shared Function RestoreFromXML(ByVal pEle As XElement) As ContextMenuURLCommand
            If pEle Is Nothing Then Return Nothing
            Dim drill As New ContextMenuURLCommand()
            drill.Id = StrUtilities.Nz(pEle.@Id, String.Empty)
            ' A missing Caption or UrlCommand attribute leaves the value Nothing, so CanAccess
            ' later rejects the command.
            drill.Caption = pEle.@Caption
            drill.UrlCommand = pEle.@UrlCommand
            With drill
                .DAG = StrUtilities.Nz(pEle.@DAG, String.Empty)
                ._suspended = StrUtilities.Nz(pEle.@Suspended, String.Empty)
                ' The attribute text, "False" by default, is converted implicitly to Boolean on
                ' assignment.
                .IsMultiTarget = StrUtilities.Nz(pEle.@IsMultiTarget, CStr(False))
                ' Image decoding and BeginGroup are skipped for commands the user cannot access,
                ' because RestoreCommandsFromXML discards those anyway.
                If drill.CanAccess Then
                    .Image = StrUtilities.Nz(pEle.@Image, String.Empty).ToImg
                    .BeginGroup = StrUtilities.Nz(pEle.@BeginGroup, CStr(False))
                End If
            End With
            Return drill
        End Function

        Public Shared Function SaveCommandsToXML(ByVal pContextCommands As IEnumerable(Of ContextMenuURLCommand)) As XElement
            If pContextCommands.Count = 0 Then
                ' An empty input still yields a DrillDownCommands element, with empty text
                ' content.
                Return <DrillDownCommands><%= "" %></DrillDownCommands>
            End If
            Return <DrillDownCommands>
                       <%= From drill As ContextMenuURLCommand In pContextCommands Select drill.SaveToXml %>
                   </DrillDownCommands>
        End Function
        Public Shared Function RestoreCommandsFromXML(ByVal pCommands As XElement) As List(Of ContextMenuURLCommand)
            Dim lstCmds As New List(Of ContextMenuURLCommand)
            If Not pCommands Is Nothing Then
                ' Descendants finds "di" elements at any depth, not only direct children.
                For Each ele As XElement In pCommands.Descendants(XName.Get("di"))
                    Dim drill As ContextMenuURLCommand = RestoreFromXML(ele)
                    If drill.CanAccess Then lstCmds.Add(drill)
                Next
            End If
            ' Ordering uses the Id strings, so "10" sorts before "2".
            Return (From itm In lstCmds Order By itm.Id Select itm).ToList
        End Function

    End Class
End Namespace
