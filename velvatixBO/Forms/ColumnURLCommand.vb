' Describes one drill-down command on a grid column and carries it to and from XML. SaveToXml
' writes one ColumnCmd element, with the image as Base64 PNG text. RestoreFromXML reads one
' element back and uses empty defaults for missing attributes. The collection methods wrap
' commands in a DrillDownCommands element. On restore they keep only commands that pass IsPermited
' and sort them by Id.
Imports System.Xml.Linq
Imports velvatix.Helper.StrUtilities
Imports System.Drawing
Imports System.Drawing.Imaging
Imports velvatix.Helper.spcExtensions
Imports velvatix.UsrMan


Namespace Forms
Public Class ColumnURLCommand
    Property Id As String = String.Empty
    Property UrlCommand As String = String.Empty
    Property Permission As String = String.Empty
    Property Confirmation As String = String.Empty
    Property Width As Integer
    Property Header As String = String.Empty
    Property TreeLevel As String = String.Empty
    Property ToolTips As String = String.Empty
    Property Image As Image


    Public Overrides Function ToString() As String
        ' Falls back to the type name when Header is empty or Nothing.
        Return Nz(Header, MyBase.ToString)
    End Function
    Public Function IsPermited() As Boolean
        ' A command with no URL is never permitted, whatever its Permission value is.
        If String.IsNullOrEmpty(UrlCommand) Then Return False
        Return UsrMan.Permission.isPermited(Permission)
    End Function

#Region " SAVE AND RESTORE "
    Public Function SaveToXml() As XElement
        Dim ele = <ColumnCmd
                      Id=<%= Id %>
                      Header=<%= Header %>
                      Width=<%= Width %>
                      ToolTips=<%= ToolTips %>
                      Permission=<%= Permission %>
                      UrlCommand=<%= UrlCommand %>
                      Confirmation=<%= Confirmation %>
                      TreeLevel=<%= TreeLevel %>
                      Image=<%= Image.ToBase64String(ImageFormat.Png) %>/>
        Return ele
    End Function
    Public Shared Function RestoreFromXML(ByVal pEle As XElement) As ColumnURLCommand
        Dim cmd As New ColumnURLCommand
        With cmd
            ' Id and Header get no Nz fallback, so a missing attribute leaves them as Nothing.
            .Id = pEle.@Id
            .Header = pEle.@Header
        End With
        With cmd
            .ToolTips = Nz(pEle.@ToolTips, String.Empty)
            .Permission = Nz(pEle.@Permission, String.Empty)
            .UrlCommand = Nz(pEle.@UrlCommand, String.Empty)
            .Confirmation = Nz(pEle.@Confirmation, String.Empty)
            .TreeLevel = Nz(pEle.@TreeLevel, String.Empty)
            .Image = Nz(pEle.@Image, String.Empty).ToImg
            ' A missing Width gives 0; non-numeric text makes CInt throw.
            .Width = CInt(Nz(pEle.@Width, CStr(0)))

        End With
        Return cmd
    End Function

    Public Shared Function SaveCommandsToXML(ByVal pContextCommands As IEnumerable(Of ColumnURLCommand)) As XElement
        ' Count enumerates the sequence once before the query enumerates it again.
        If pContextCommands.Count > 0 Then
            Dim xele = New XElement("DrillDownCommands")
            xele.Add((From drill As ColumnURLCommand In pContextCommands _
                      Select drill.SaveToXml))
            Return xele
        End If
        Dim xNoEle = New XElement("DrillDownCommands")
        ' Adding an empty string makes the element serialize with an open and a close tag rather
        ' than self-closing.
        xNoEle.Add("")
        Return xNoEle
    End Function

    Public Shared Function RestoreCommandsFromXML(ByVal pCommands As XElement) As List(Of ColumnURLCommand)
        Dim xmlCmds As New List(Of ColumnURLCommand)
        If Not IsNothing(pCommands) Then
            ' Descendants also finds ColumnCmd elements nested at any depth, not only direct
            ' children.
            For Each xele As XElement In pCommands.Descendants("ColumnCmd")
                Dim drill = RestoreFromXML(xele)
                ' Saved commands with no UrlCommand or a denied permission are dropped, so a save
                ' then restore can return fewer items.
                If drill.IsPermited Then xmlCmds.Add(drill)
            Next
        End If
        ' Id is compared as a string, so "10" sorts before "2".
        Return (From itm In xmlCmds
                Order By itm.Id).ToList
    End Function
#End Region

End Class
End Namespace
