<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LoginForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents UsernameTextBox As ComponentFactory.Krypton.Toolkit.KryptonTextBox
    Friend WithEvents PasswordTextBox As ComponentFactory.Krypton.Toolkit.KryptonTextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LoginForm))
        Me.UsernameTextBox = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.PasswordTextBox = New ComponentFactory.Krypton.Toolkit.KryptonTextBox
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.Cancel = New ComponentFactory.Krypton.Toolkit.KryptonButton
        Me.OK = New ComponentFactory.Krypton.Toolkit.KryptonButton
        Me.lbPassword = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.lbUserName = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.LoginHeader = New ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup
        Me.KryptonBorderEdge1 = New ComponentFactory.Krypton.Toolkit.KryptonBorderEdge
        Me.defaultDB = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        Me.lbServer = New ComponentFactory.Krypton.Toolkit.KryptonLabel
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LoginHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LoginHeader.Panel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LoginHeader.Panel.SuspendLayout()
        Me.LoginHeader.SuspendLayout()
        Me.SuspendLayout()
        '
        'UsernameTextBox
        '
        Me.UsernameTextBox.Location = New System.Drawing.Point(173, 18)
        Me.UsernameTextBox.Name = "UsernameTextBox"
        Me.UsernameTextBox.Size = New System.Drawing.Size(210, 22)
        Me.UsernameTextBox.TabIndex = 0
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.Location = New System.Drawing.Point(173, 55)
        Me.PasswordTextBox.Name = "PasswordTextBox"
        Me.PasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.PasswordTextBox.Size = New System.Drawing.Size(210, 22)
        Me.PasswordTextBox.TabIndex = 1
        Me.PasswordTextBox.UseSystemPasswordChar = True
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(288, 130)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(95, 31)
        Me.Cancel.TabIndex = 3
        Me.Cancel.Text = "Cancel"
        Me.Cancel.Values.ExtraText = ""
        Me.Cancel.Values.Image = Nothing
        Me.Cancel.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.Cancel.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.Cancel.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.Cancel.Values.Text = "Cancel"
        '
        'OK
        '
        Me.OK.Location = New System.Drawing.Point(173, 130)
        Me.OK.Name = "OK"
        Me.OK.Size = New System.Drawing.Size(95, 31)
        Me.OK.TabIndex = 2
        Me.OK.Text = "OK"
        Me.OK.Values.ExtraText = ""
        Me.OK.Values.Image = Nothing
        Me.OK.Values.ImageStates.ImageCheckedNormal = Nothing
        Me.OK.Values.ImageStates.ImageCheckedPressed = Nothing
        Me.OK.Values.ImageStates.ImageCheckedTracking = Nothing
        Me.OK.Values.Text = "OK"
        '
        'lbPassword
        '
        Me.lbPassword.Location = New System.Drawing.Point(27, 49)
        Me.lbPassword.Name = "lbPassword"
        Me.lbPassword.Size = New System.Drawing.Size(57, 19)
        Me.lbPassword.TabIndex = 7
        Me.lbPassword.TabStop = False
        Me.lbPassword.Text = "Password"
        Me.lbPassword.Values.ExtraText = ""
        Me.lbPassword.Values.Image = Nothing
        Me.lbPassword.Values.Text = "Password"
        '
        'lbUserName
        '
        Me.lbUserName.Location = New System.Drawing.Point(27, 11)
        Me.lbUserName.Name = "lbUserName"
        Me.lbUserName.Size = New System.Drawing.Size(66, 19)
        Me.lbUserName.TabIndex = 6
        Me.lbUserName.TabStop = False
        Me.lbUserName.Text = "User Name"
        Me.lbUserName.Values.ExtraText = ""
        Me.lbUserName.Values.Image = Nothing
        Me.lbUserName.Values.Text = "User Name"
        '
        'LoginHeader
        '
        Me.LoginHeader.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LoginHeader.GroupBorderStyle = ComponentFactory.Krypton.Toolkit.PaletteBorderStyle.HeaderSecondary
        Me.LoginHeader.HeaderStylePrimary = ComponentFactory.Krypton.Toolkit.HeaderStyle.DockInactive
        Me.LoginHeader.HeaderVisibleSecondary = False
        Me.LoginHeader.Location = New System.Drawing.Point(0, 0)
        Me.LoginHeader.Name = "LoginHeader"
        '
        'LoginHeader.Panel
        '
        Me.LoginHeader.Panel.Controls.Add(Me.KryptonBorderEdge1)
        Me.LoginHeader.Panel.Controls.Add(Me.defaultDB)
        Me.LoginHeader.Panel.Controls.Add(Me.Cancel)
        Me.LoginHeader.Panel.Controls.Add(Me.UsernameTextBox)
        Me.LoginHeader.Panel.Controls.Add(Me.OK)
        Me.LoginHeader.Panel.Controls.Add(Me.PasswordTextBox)
        Me.LoginHeader.Panel.Controls.Add(Me.lbServer)
        Me.LoginHeader.Panel.Controls.Add(Me.lbPassword)
        Me.LoginHeader.Panel.Controls.Add(Me.lbUserName)
        Me.LoginHeader.Size = New System.Drawing.Size(432, 216)
        Me.LoginHeader.StateCommon.HeaderPrimary.Border.Color1 = System.Drawing.Color.MidnightBlue
        Me.LoginHeader.StateCommon.HeaderPrimary.Border.DrawBorders = CType(((ComponentFactory.Krypton.Toolkit.PaletteDrawBorders.Top _
                    Or ComponentFactory.Krypton.Toolkit.PaletteDrawBorders.Left) _
                    Or ComponentFactory.Krypton.Toolkit.PaletteDrawBorders.Right), ComponentFactory.Krypton.Toolkit.PaletteDrawBorders)
        Me.LoginHeader.StateCommon.HeaderPrimary.Border.Rounding = 5
        Me.LoginHeader.StateCommon.HeaderPrimary.Border.Width = 1
        Me.LoginHeader.TabIndex = 8
        Me.LoginHeader.Text = "Login"
        Me.LoginHeader.ValuesPrimary.Description = ""
        Me.LoginHeader.ValuesPrimary.Heading = "Login"
        Me.LoginHeader.ValuesPrimary.Image = CType(resources.GetObject("LoginHeader.ValuesPrimary.Image"), System.Drawing.Image)
        Me.LoginHeader.ValuesSecondary.Description = ""
        Me.LoginHeader.ValuesSecondary.Heading = "Description"
        Me.LoginHeader.ValuesSecondary.Image = Nothing
        '
        'KryptonBorderEdge1
        '
        Me.KryptonBorderEdge1.Location = New System.Drawing.Point(173, 111)
        Me.KryptonBorderEdge1.Name = "KryptonBorderEdge1"
        Me.KryptonBorderEdge1.Size = New System.Drawing.Size(210, 1)
        Me.KryptonBorderEdge1.TabIndex = 12
        Me.KryptonBorderEdge1.TabStop = False
        Me.KryptonBorderEdge1.Text = "KryptonBorderEdge1"
        '
        'defaultDB
        '
        Me.defaultDB.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.defaultDB.Location = New System.Drawing.Point(168, 91)
        Me.defaultDB.Name = "defaultDB"
        Me.defaultDB.Size = New System.Drawing.Size(64, 19)
        Me.defaultDB.TabIndex = 11
        Me.defaultDB.TabStop = False
        Me.defaultDB.Text = "Default DB"
        Me.defaultDB.UseMnemonic = False
        Me.defaultDB.Values.ExtraText = ""
        Me.defaultDB.Values.Image = Nothing
        Me.defaultDB.Values.Text = "Default DB"
        '
        'lbServer
        '
        Me.lbServer.Location = New System.Drawing.Point(27, 83)
        Me.lbServer.Name = "lbServer"
        Me.lbServer.Size = New System.Drawing.Size(41, 19)
        Me.lbServer.TabIndex = 7
        Me.lbServer.TabStop = False
        Me.lbServer.Text = "Server"
        Me.lbServer.Values.ExtraText = ""
        Me.lbServer.Values.Image = Nothing
        Me.lbServer.Values.Text = "Server"
        '
        'LoginForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(432, 216)
        Me.Controls.Add(Me.LoginHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LoginForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Please Login"
        Me.TransparencyKey = System.Drawing.SystemColors.Control
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LoginHeader.Panel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LoginHeader.Panel.ResumeLayout(False)
        Me.LoginHeader.Panel.PerformLayout()
        CType(Me.LoginHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LoginHeader.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
    Friend WithEvents lbPassword As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents lbUserName As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents Cancel As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents OK As ComponentFactory.Krypton.Toolkit.KryptonButton
    Friend WithEvents LoginHeader As ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup
    Friend WithEvents defaultDB As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents lbServer As ComponentFactory.Krypton.Toolkit.KryptonLabel
    Friend WithEvents KryptonBorderEdge1 As ComponentFactory.Krypton.Toolkit.KryptonBorderEdge

End Class
