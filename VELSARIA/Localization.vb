' Assigns display text, images, icons and fonts to Windows Forms and Krypton controls by looking
' up resource strings keyed by each control's or item's name, often after stripping a type prefix.
' Localize is the entry point for a control tree: it picks a branch by control type, and some
' branches return at once while others fall through to recurse into child controls. Tool strips,
' menu strips and grids are handed to their own routines, which recurse through drop-down items or
' columns. Whether the prefix is stripped varies by branch, so the same control may need resource
' keys both with and without its prefix.
#Region "   Imports  "
Imports System.Windows.Forms
Imports System.Drawing
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Text.RegularExpressions
Imports ComponentFactory
Imports ComponentFactory.Krypton.Toolkit
#End Region

Public Module Localization
    ''' <summary>
    ''' Strip the lb, bts,... prefixes
    ''' </summary>
    Private Const PrefixPattern As String = "^bts|^btn|^lb|^txt|^lnk|^mnu|^mn|^lab|^rad|^tab|^mod"


    ''' <summary>
    ''' Only a leading prefix is removed, because every alternative is anchored with ^. mnu is
    ''' listed before mn, so mnuFile becomes File rather than uFile. A name with no listed prefix is
    ''' returned unchanged.
    ''' </summary>
    Private Function RemovePrefix(ByVal name As String) As String
        Return Regex.Replace(name, PrefixPattern, System.String.Empty)
    End Function

#Region "   Localiza menustrip  "
    ''' <summary>
    ''' Localize
    ''' </summary>
    Public Sub LocalizeMenuStrip(ByVal strip As System.Windows.Forms.MenuStrip)
        ' Each top-level item is handed to LocalizeMenuItem, which descends into submenus itself.
        For Each t As System.Windows.Forms.ToolStripItem In strip.Items
            LocalizeMenuItem(t)
        Next
    End Sub
    ''' <summary>
    ''' Localize 
    ''' </summary>
    Public Sub LocalizeMenuStrip(ByVal strip As System.Windows.Forms.ContextMenuStrip)
        For Each t As System.Windows.Forms.ToolStripItem In strip.Items
            LocalizeMenuItem(t)
        Next
    End Sub
    Private Sub LocalizeMenuItem(ByVal itm As ToolStripItem)
        ' Setting an item's AccessibleRole to None opts it out, and returning here also skips all
        ' of its drop-down children.
        If itm.AccessibleRole = AccessibleRole.None Then Return
        If TypeOf (itm) Is System.Windows.Forms.ToolStripButton _
            Or TypeOf (itm) Is ToolStripMenuItem Then
            ' Text is looked up by the full item name, prefix included, while the image uses the
            ' stripped name. The image is replaced only when the item already has one.
            itm.Text = SatResourceProxy.ResStr(itm.Name)
            If itm.Image IsNot Nothing _
            Then itm.Image = SatResourceProxy.ResImg(RemovePrefix(itm.Name), Nothing)
        End If
        ' Recursion walks nested submenus to any depth.
        If TypeOf (itm) Is ToolStripMenuItem AndAlso CType(CType(itm, ToolStripMenuItem).DropDownItems, Object) IsNot Nothing Then
            For Each it As ToolStripItem In CType(itm, ToolStripMenuItem).DropDownItems
                LocalizeMenuItem(it)
            Next
        End If
    End Sub

    Public Sub LocalizeToolStrip(ByVal strip As System.Windows.Forms.ToolStrip)
        For Each t As System.Windows.Forms.ToolStripItem In strip.Items
            LocalizeToolItem(t)
        Next
    End Sub

    Private Sub LocalizeToolItem(ByVal itm As System.Windows.Forms.ToolStripItem)

        If itm Is Nothing Then Return


        If TypeOf (itm) Is ToolStripButton _
            Or TypeOf (itm) Is ToolStripMenuItem Then
            ' The leading & makes the first character of the translated text the item's access
            ' key. For example, btnSave looks up Save and shows it with S as the mnemonic. Unlike
            ' menu items, the image is always overwritten, even when the item had none.
            itm.Text = "&" + SatResourceProxy.ResStr(RemovePrefix(itm.Name))
            itm.Image = SatResourceProxy.ResImg(RemovePrefix(itm.Name), Nothing)
        End If

        ' Only drop-down buttons are descended into, so items under a ToolStripMenuItem placed on
        ' a tool strip are not visited here.
        If TypeOf (itm) Is ToolStripDropDownButton AndAlso CType(itm, ToolStripDropDownButton).DropDownItems.Count > 0 Then
            For Each it As System.Windows.Forms.ToolStripItem In CType(itm, ToolStripDropDownButton).DropDownItems

                LocalizeToolItem(it)
            Next
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Columns whose DataPropertyName matches the pattern keep their existing header. Every other
    ''' column gets a header looked up from the property name with its prefix removed.
    ''' </summary>
    Private Sub LocalizeKryptonGrid(ByRef KryptonDataGrid As ComponentFactory.Krypton.Toolkit.KryptonDataGridView)
        Dim strCapture As String = String.Empty
        If KryptonDataGrid.Columns.Count = 0 Then Return
        For Each ucol As DataGridViewColumn In KryptonDataGrid.Columns
            ' Match(...).ToString gives the matched text or an empty string. ANAL_T1 captures T1
            ' and NcCode2 matches whole, so both keep their headers, while txtAmount matches
            ' nothing and is relabelled from the key Amount.
            strCapture = Regex.Match(ucol.DataPropertyName, "(?<=ANAL_)[A-Z][0-9]$|(?<=ANAL)[A-Z][0-9]$|(?<=Anal)[A-Z][0-9]$|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]$").ToString
            If String.IsNullOrEmpty(strCapture) Then
                ucol.HeaderText = SatResourceProxy.ResStr(RemovePrefix(ucol.DataPropertyName))
            End If
        Next
    End Sub


    ''' <summary>
    ''' Localize 
    ''' </summary>
    Public Sub Localize(ByRef ctr As Control)
        ' Text boxes only get a font, plus an orange-red active border for the Krypton kind, and
        ' return before any resource lookup or child recursion. An exception here is caught and
        ' ignored, so the control then continues down the type checks below.
        Try
            If TypeOf (ctr) Is TextBox Then
                ctr.Font = velvatixContext.Font_Textbox()
                Exit Sub
            ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonTextBox Then
                With CType(ctr, Krypton.Toolkit.KryptonTextBox)
                    .StateCommon.Content.Font = velvatixContext.Font_Textbox()
                    .StateActive.Border.Color1 = Color.OrangeRed
                    .AlwaysActive = False
                End With
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        ' A plain Label, and therefore also a LinkLabel, uses its full name as the key, and its
        ' children are not visited.
        If TypeOf (ctr) Is Label Then
            ctr.Text = SatResourceProxy.ResStr(ctr.Name)
            ctr.TabStop = False
            Exit Sub
        ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonLabel Then
            With CType(ctr, Krypton.Toolkit.KryptonLabel)
                ' UseMnemonic doubles as an opt-in: a Krypton label with it turned off keeps its
                ' designer text.
                If .UseMnemonic Then
                    .Values.Text = SatResourceProxy.ResStr(RemovePrefix(.Name))
                End If
                .TabStop = False
            End With
            Exit Sub
        ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonLinkLabel Then
            With CType(ctr, Krypton.Toolkit.KryptonLinkLabel)
                If .UseMnemonic Then
                    .Values.Text = SatResourceProxy.ResStr(RemovePrefix(.Name))
                End If
            End With
            Exit Sub
        ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonButton Then
            With CType(ctr, Krypton.Toolkit.KryptonButton)
                .Text = SatResourceProxy.ResStr(RemovePrefix(.Name))
            End With
            Exit Sub
        ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonHeaderGroup Then
            ' Header groups, headers, forms, tab controls and tool strips do not exit, so their
            ' child controls are localized by the loop at the end.
            With CType(ctr, Krypton.Toolkit.KryptonHeaderGroup)
                .ValuesPrimary.Heading = SatResourceProxy.ResStr(RemovePrefix(.Name))
                .ValuesPrimary.Image = SatResourceProxy.ResImg(RemovePrefix(.Name), Nothing)
            End With
        ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonHeader Then
            With CType(ctr, Krypton.Toolkit.KryptonHeader)
                .Values.Heading = SatResourceProxy.ResStr(RemovePrefix(.Name))
                .Values.Image = SatResourceProxy.ResImg(RemovePrefix(.Name), Nothing)
            End With
        ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonRadioButton Then
            With CType(ctr, Krypton.Toolkit.KryptonRadioButton)
                .Text = SatResourceProxy.ResStr(RemovePrefix(.Name))
            End With
            Exit Sub
        ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonForm Then
            With CType(ctr, Krypton.Toolkit.KryptonForm)
                .Text = SatResourceProxy.ResStr(RemovePrefix(.Name))
                .Icon = SatResourceProxy.ResIco(RemovePrefix(.Name))
            End With
        ElseIf TypeOf (ctr) Is System.Windows.Forms.TabControl Then
            ' Tab page captions use the full page name, and the pages themselves are then reached
            ' as child controls by the loop below.
            With CType(ctr, System.Windows.Forms.TabControl)
                For Each tp As System.Windows.Forms.TabPage In .TabPages
                    tp.Text = SatResourceProxy.ResStr(tp.Name)
                Next
            End With
        ElseIf TypeOf (ctr) Is System.Windows.Forms.ToolStrip Then
            ' MenuStrip derives from ToolStrip, so a menu strip found here goes through
            ' LocalizeToolStrip rather than LocalizeMenuStrip. It therefore gains the & prefix and
            ' unconditional image replacement.
            LocalizeToolStrip(CType(ctr, System.Windows.Forms.ToolStrip))
        ElseIf TypeOf (ctr) Is Krypton.Toolkit.KryptonDataGridView Then
            ' Grids return after their columns are relabelled, so controls hosted inside the grid
            ' are not visited.
            With CType(ctr, Krypton.Toolkit.KryptonDataGridView)
                LocalizeKryptonGrid(CType(ctr, Krypton.Toolkit.KryptonDataGridView))
                Exit Sub
            End With
        End If
        ' Passing each child back into Localize means one call on a form covers its whole control
        ' tree. The branches that exit above end the descent at that control.
        If ctr.Controls.Count > 0 Then
            For Each c As System.Windows.Forms.Control In ctr.Controls
                Call Localize(c)
            Next
        End If

    End Sub
End Module
