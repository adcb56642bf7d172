''' <summary>
''' Checks the licence serial info on load and cancels the dialog when it is missing, expired or
''' lacks the "XL" module; a valid one is stored in the Csla client context. Load then reads a login
''' saved for this machine and database, decompresses it, fills both boxes and clicks OK to sign in
''' automatically. OK_Click signs in through the principal, saves the credentials on success and
''' deletes the saved entry when an exception is thrown. Mouse handlers on the header move the form.
''' </summary>
Public Class LoginForm
    Private _trying As Integer = 0

    Public Sub New()
        InitializeComponent()
        AddHandler LoginHeader.MouseDown, AddressOf Me_MouseDown
    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK.Click
        Dim ns As System.Xml.Linq.XNamespace = GetXmlNamespace()
        Dim xmlNode As XElement
        Dim usernameNode As XElement, passwordNode As XElement
        Dim xmlLoginNode As XName = ns.GetName("login")
        Dim usernameName As XName = ns.GetName("u")
        Dim passwordName As XName = ns.GetName("p")
        Dim repository As New velvatix.Helper.FileRepository
        ' The key joins machine name and default database, so machine "PC1" on database "Sales"
        ' gives "PC1_Sales". Each machine and database pair keeps its own saved login, and Load
        ' builds the same key to read it back.
        Dim section As String = String.Format("{0}_{1}", My.Computer.Name, velvatix.Helper.Database.DefaultDB())
        Try
            ' Only a successful login rewrites the saved entry. The element names "u" and "p" must
            ' match the ones Load reads.
            If velvatix.UsrMan.velvatixPrincipal.Login(UsernameTextBox.Text, PasswordTextBox.Text) Then
                xmlNode = New XElement(xmlLoginNode)

                usernameNode = New XElement(usernameName)
                usernameNode.Add(UsernameTextBox.Text)
                xmlNode.Add(usernameNode)

                passwordNode = New XElement(passwordName)
                passwordNode.Add(PasswordTextBox.Text)
                xmlNode.Add(passwordNode)
                ' The login element with its u and p children is compressed before saving; Load
                ' reverses this with Decompress and then parses the XML.
                Dim saveLogin As String = velvatix.Helper.Compressor.Compress(xmlNode.ToString())

                repository.SaveToRepository(section, saveLogin, False)

                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                ' Wrong credentials clear only the password, keep the username and show the error
                ' beside the username box, leaving the form open for another try.
                PasswordTextBox.Text = String.Empty
                PasswordTextBox.Select()
                Me.ErrorProvider1.SetError(UsernameTextBox, velvatix.Helper.SatResourceProxy.ResStr("CannotLogin"))
            End If
        Catch ex As Exception
            ' Any exception removes the saved entry, so the next Load does not auto-submit it
            ' again. The form then closes without setting DialogResult.
            ConfirmDialog.Confirm(String.Format(velvatix.Helper.SatResourceProxy.ResStr("CannotConnectToServer"), defaultDB.Values.Text))
            repository.DeleteRepositoryEntry(section)
            Me.Close()
        End Try
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub LoginForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter moves focus to the next control in tab order, wrapping at the end. When focus
            ' lands on OK, it is clicked, so Enter in the last box before OK submits.
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            If Me.ActiveControl Is OK Then OK.PerformClick()
        End If
    End Sub

    Private Sub LoginForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        MyBase.Load
        Dim ns As System.Xml.Linq.XNamespace = GetXmlNamespace()

        Dim SerialInfoRaw As velvatix.Helper.LanletecSerialInfo
        Dim usernameName As XName = ns.GetName("u")
        Dim passwordName As XName = ns.GetName("p")

        Try
            SerialInfoRaw = velvatix.Helper.LanletecSerialInfo.FetchSerialInfo
            If SerialInfoRaw Is Nothing Then
                ConfirmDialog.Confirm(velvatix.Helper.SatResourceProxy.ResStr("Serialization Info is empty"))
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                ' Exit Sub leaves Load entirely, so the saved-login step, skin and localization
                ' are skipped.
                Exit Sub
            End If
            If SerialInfoRaw.ExpiryDate < Today() Then
                velvatix.Helper.ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("You Serial Number has been expired on {0:dd-MMM-yyyy}. Please contact Your software provider for a new one."), SerialInfoRaw.ExpiryDate)
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If
            ' Expired serials are already handled above, so this only warns within the last 30
            ' days. With expiry on 15 March, the shifted date is 13 February, so a warning appears
            ' from 14 February on.
            If SerialInfoRaw.ExpiryDate.AddDays(-30) < Today() Then
                ConfirmDialog.Confirm(velvatix.Helper.SatResourceProxy.ResStr("You Serial Number will be expired on {0:dd-MMM-yyyy}. Please contact Your software provider for a new one."), SerialInfoRaw.ExpiryDate)
            End If
            If Not SerialInfoRaw.SerializedModules().Contains("XL") Then
                ConfirmDialog.Confirm(velvatix.Helper.SatResourceProxy.ResStr("Your lisence is not included SoldeLio"))
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If

            ' Any exception in this block is swallowed and Load goes on.
            Csla.ApplicationContext.ClientContext("SerialInfo") = SerialInfoRaw
        Catch ex As Exception
        End Try

        Try
            Dim repository As New velvatix.Helper.FileRepository, section As String = String.Format("{0}_{1}", My.Computer.Name, velvatix.Helper.Database.DefaultDB())
            Dim loggedInformation As String = repository.LoadFromRepository(section, False)

            If Not String.IsNullOrEmpty(loggedInformation) Then
                Dim xmlText As String = velvatix.Helper.Compressor.Decompress(loggedInformation)
                Dim xmlNode As XElement = XElement.Parse(xmlText)

                UsernameTextBox.Text = xmlNode.Descendants(usernameName).Value
                PasswordTextBox.Text = xmlNode.Descendants(passwordName).Value
                ' PerformClick runs OK_Click inside Load, so valid saved credentials log in and
                ' close the form before it is shown.
                OK.PerformClick()
            End If
        Catch ex As Exception
            ' An entry that cannot be decompressed or parsed is logged and skipped, leaving the
            ' boxes as they were.
            velvatix.Helper.TextLogger.Log(ex)
            velvatix.Helper.TextLogger.Flush()
        End Try
        Skin.LoadDefaultSkin()
        lbServer.Values.Image = velvatix.Helper.SatResourceProxy.ResImg("DB", Nothing)
        lbUserName.Values.Image = velvatix.Helper.SatResourceProxy.ResImg("OD", Nothing)
        lbPassword.Values.Image = velvatix.Helper.SatResourceProxy.ResImg("CP", Nothing)
        Localization.Localize(Me)
        LoginHeader.ValuesPrimary.Image = velvatix.Helper.SatResourceProxy.ResImg("LOGIN", Nothing)
        Try
            ' If DefaultDB throws, the label keeps its designer text.
            defaultDB.Values.Text = velvatix.Helper.Database.DefaultDB()
        Catch ex As Exception
        End Try
        Me.UsernameTextBox.Select()
    End Sub

#Region "support moving"
    Dim mouseOffset As Point
    Private Sub Me_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LoginHeader.MouseMove
        If e.Button = MouseButtons.Left Then
            Dim mousePos As Point = MousePosition
            ' While the left button is held, the form is placed at the screen cursor position
            ' shifted by mouseOffset, so it follows the cursor.
            mousePos.Offset(Me.mouseOffset.X, Me.mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub
#End Region
End Class
