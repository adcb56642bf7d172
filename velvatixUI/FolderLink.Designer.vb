<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FolderLink
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

        Me.FolderKLink = New ComponentFactory.Krypton.Toolkit.KryptonLinkLabel()
        Me.SuspendLayout()
        '
        'FolderKLink
        '
        Me.FolderKLink.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FolderKLink.Location = New System.Drawing.Point(0, 0)
        Me.FolderKLink.Name = "FolderKLink"
        Me.FolderKLink.Size = New System.Drawing.Size(20, 22)
        Me.FolderKLink.TabIndex = 0
        Me.FolderKLink.Text = "..."
        Me.FolderKLink.UseMnemonic = False
        Me.FolderKLink.Values.ExtraText = ""
        Me.FolderKLink.Values.Image = Nothing
        Me.FolderKLink.Values.Text = "..."
        '
        'FolderLink
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.FolderKLink)
        Me.Name = "FolderLink"
        Me.Size = New System.Drawing.Size(20, 22)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FolderKLink As ComponentFactory.Krypton.Toolkit.KryptonLinkLabel

End Class
