Imports System.IO
Imports ExcelHost
Imports Xunit

''' <summary>
''' The program's windows driven as a user does: a WinForms timer answers the dialogs an action
''' opens, controls are found by name, selectors picked, part windows found and closed.
''' </summary>
Public Module TestUI
    ''' <summary>
    ''' Runs act while a timer hands each form it shows, once, to answer (if given); a ConfirmDialog's
    ''' text is added to the result and OK clicked. After 30 s the open forms are closed, so a dialog
    ''' left waiting fails the test, not the run. A failure in answer is thrown when act is done.
    ''' </summary>
    Public Function Answering(answer As Action(Of Form), act As Action) As List(Of String)
        Dim shown As New List(Of String), seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)), failure As Exception = Nothing, until = Now.AddSeconds(30)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   If Now > until Then Application.OpenForms.Cast(Of Form).ToList.ForEach(Sub(f) f.Close()) : Return
                                   For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso seen.Add(x)).ToList
                                       Try
                                           If TypeOf f Is VELSARIA.ConfirmDialog Then
                                               shown.Add(Ctl(Of Control)(f, "Caption").Text)
                                               Ctl(Of Button)(f, "OK_Button").PerformClick()
                                           ElseIf answer IsNot Nothing Then
                                               answer(f)
                                           End If
                                       Catch ex As Exception
                                           failure = ex
                                           f.Close()
                                       End Try
                                   Next
                               End Sub
            t.Start()
            act()
        End Using
        If failure IsNot Nothing Then Throw New Exception("Answering " & failure.Message, failure)
        Return shown
    End Function

    ''' <summary>Answering the messages only.</summary>
    Public Function Answering(act As Action) As List(Of String)
        Return Answering(Nothing, act)
    End Function

    ''' <summary>Runs open, which shows a modal form that drive answers (no message may show); gives what open returns.</summary>
    Public Function Driving(Of T)(drive As Action(Of Form), open As Func(Of T)) As T
        Dim result As T
        Assert.Empty(Answering(drive, Sub() result = open()))
        Return result
    End Function

    Public Function Ctl(Of C As Control)(f As Control, name As String) As C
        Return DirectCast(f.Controls.Find(name, True).First, C)
    End Function

    ''' <summary>A selector: ticks the rows with these codes (where several may be chosen) or takes the row, then OK.</summary>
    Public Sub Pick(f As Form, ParamArray codes() As String)
        Dim grid = Ctl(Of DataGridView)(f, "grid")
        For Each code In codes
            Dim r = grid.Rows.Cast(Of DataGridViewRow).First(Function(x) CStr(x.Cells("Code").Value) = code)
            If grid.Columns.Contains("Pick") Then r.Cells("Pick").Value = True Else grid.CurrentCell = r.Cells("Code")
        Next
        Ctl(Of Button)(f, "btnOK").PerformClick()
    End Sub

    ''' <summary>GetUserInput: types text and clicks OK.</summary>
    Public Sub Enter(f As Form, text As String)
        Ctl(Of ComboBox)(f, "cboInput").Text = text
        Ctl(Of Button)(f, "btnOK").PerformClick()
    End Sub

    ''' <summary>The part windows open (screens a command showed).</summary>
    Public Function Parts() As List(Of velvatix.UI.PartHostingForm)
        Return Application.OpenForms.OfType(Of velvatix.UI.PartHostingForm).ToList
    End Function

    ''' <summary>Closes the part windows a failed test left open.</summary>
    Public Sub CloseParts()
        Parts().ForEach(Sub(f) f.Dispose())
    End Sub

    ''' <summary>LanletecCmd of the add-in's VBA API (Application.COMAddIns("SoldeLio.AddinModule").Object).</summary>
    Public Sub LanletecCmd(host As Host, url As String)
        host.Application.COMAddIns.Item("SoldeLio.AddinModule").Object.LanletecCmd(url)
    End Sub

    ''' <summary>A folder of its own for the workbooks of a test.</summary>
    Public Function Folder(name As String) As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "velvatix-addin-" & Process.GetCurrentProcess().Id, name)).FullName
    End Function

    ''' <summary>
    ''' A record made on its screen (BOFactory.NewBO with key), given "Property=value"s, saved and
    ''' fetched back (BOFactory.GetBO) by the key it was saved under: savedKey of the saved record, else key.
    ''' </summary>
    Public Function RoundTrip(Of T)(key As String, savedKey As Func(Of T, String), ParamArray values() As String) As T
        Dim cls = GetType(T).FullName
        Dim bo As Object = velvatix.BO.BOFactory.NewBO(cls, key)
        For Each v In values
            CallByName(bo, v.Split("="c)(0), CallType.Let, v.Substring(v.IndexOf("="c) + 1))
        Next
        Dim saved As T = bo.Save()
        Return CType(velvatix.BO.BOFactory.GetBO(cls, If(savedKey Is Nothing, key, savedKey(saved))), T)
    End Function

    Public Function RoundTrip(Of T)(key As String, ParamArray values() As String) As T
        Return RoundTrip(Of T)(key, Nothing, values)
    End Function
End Module
