<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QueryLink
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Link = New ComponentFactory.Krypton.Toolkit.KryptonLinkLabel
        Me.SuspendLayout()
        '
        'Link
        '
        Me.Link.AutoSize = False
        Me.Link.Dock = System.Windows.Forms.DockStyle.Left
        Me.Link.Location = New System.Drawing.Point(0, 0)
        Me.Link.Name = "Link"
        Me.Link.Size = New System.Drawing.Size(22, 22)
        Me.Link.TabIndex = 0
        Me.Link.TabStop = False
        Me.Link.Text = "..."
        Me.Link.UseMnemonic = False
        Me.Link.Values.ExtraText = ""
        Me.Link.Values.Image = Nothing
        Me.Link.Values.Text = "..."
        '
        'QueryLink
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.Link)
        Me.Name = "QueryLink"
        Me.Size = New System.Drawing.Size(25, 22)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Link As ComponentFactory.Krypton.Toolkit.KryptonLinkLabel

End Class
