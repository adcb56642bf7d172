' Fills the about dialog when it loads, then closes it on any key press or button click. Loading
' shows a serialization status from LanletecSerialInfo, followed by fixed vendor text and product,
' version and machine details whose labels go through SatResourceProxy.ResStr. The update button
' also asks the shell to open a download page.
Imports velvatix.Helper
''' <summary>
''' About form for the program
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class infoDialog
    ''' <summary>
    ''' Starts empty, and the setter passes values through StrUtilities.Nz with an empty default.
    ''' </summary>
    Private _serialMsg As String = String.Empty

    Private Sub infoDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Skin.LoadDefaultSkin()

        Dim serialInfo As LanletecSerialInfo = LanletecSerialInfo.FetchSerialInfo()
        ' FetchSerialInfo returning Nothing means no serial record, so a fixed message is shown in
        ' its place.
        If serialInfo Is Nothing Then
            Me.txtSerialization.Text = "Not serialized yet"
        Else
            Me.txtSerialization.Text = serialInfo.GetSerializationContent()
        End If

        Dim sb As New Text.StringBuilder
        sb.AppendLine(" Example Software ")
        sb.AppendLine(" Copyright ® 2008. Registered No 1960/2008/QTG. Copyright Office of Vietnam")
        sb.AppendLine(" http://www.cov.gov.vn/search/ImgData/IMGFILM/2008/2008_1960_2008_QTG.JPG")
        sb.AppendLine("----------------------------------------------------")
        sb.AppendLine("1 Example Street, Example City")
        sb.AppendLine("http://www.vendor.example")
        sb.AppendLine("contact@vendor.example")
        ' AppendFormat adds no newline, so each AppendLine() ends the row; the translated format
        ' from ResStr must keep its {0} placeholders.
        sb.AppendFormat(SatResourceProxy.ResStr("Product: {0}"), My.Application.Info.ProductName)
        sb.AppendLine()
        sb.AppendFormat(SatResourceProxy.ResStr("Version:  {0}"), My.Application.Info.Version.ToString)
        sb.AppendLine()
        sb.AppendFormat(SatResourceProxy.ResStr("Computer Name:  {0}"), My.Computer.Name)
        sb.AppendLine()
        sb.AppendFormat(SatResourceProxy.ResStr("Network is Available:  {0}"), My.Computer.Network.IsAvailable)
        sb.AppendLine()
        sb.AppendFormat(SatResourceProxy.ResStr("Operating System:  {0}, {1}, {2}"), My.Computer.Info.OSFullName, My.Computer.Info.OSPlatform, My.Computer.Info.OSVersion)
        sb.AppendLine()
        ' The #,##0 format groups thousands without decimals, e.g. 8589934592 shows as
        ' 8,589,934,592 in a culture that uses commas.
        sb.AppendFormat(SatResourceProxy.ResStr("Available Memory/Total Physical Memory:  {0:#,##0}/{1:#,##0}"), My.Computer.Info.AvailablePhysicalMemory, My.Computer.Info.TotalPhysicalMemory)
        sb.AppendLine()
        sb.AppendFormat(SatResourceProxy.ResStr("Available Virtual Memory/Total Virtual Memory:  {0:#,##0}/{1:#,##0}"), My.Computer.Info.AvailableVirtualMemory, My.Computer.Info.TotalVirtualMemory)
        sb.AppendLine()

        txtEnviromentInfo.Text = sb.ToString
        ' The version appears here as well as in the environment text.
        lbHeader.Values.ExtraText = My.Application.Info.Version.ToString

    End Sub

    Public Property SerialMsg() As String
        Get
            Return _serialMsg
        End Get
        Set(ByVal value As String)
            _serialMsg = StrUtilities.Nz(value, String.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Every KeyDown the form receives closes the dialog.
    ''' </summary>
    Private Sub infoDialog_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Me.Close()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' The dialog closes first, and any exception from Process.Start is swallowed, so the click
        ' never raises.
        Me.Close()
        Try
            System.Diagnostics.Process.Start("http://www.vendor.example/download")
        Catch ex As Exception

        End Try
    End Sub


    Private Sub ButtonSpecAny1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSpecAny1.Click
        Me.Close()
    End Sub
End Class
