Imports ComponentFactory.Krypton.Toolkit
Imports velvatix.BO
Imports velvatix.Helper

''' <summary>
''' A screen a command opens: what its loader gives (a table, tables, a list, an object or a text)
''' in a grid, tabs of grids, a property grid or a text box. Refresh loads it again; Save runs the
''' part's own action, else posts a worksheet (IQueryWorkSheet) or saves a business object; Close
''' closes the window. Errors while loading are shown in place of the data. Each command the object
''' offers (myCommands) that names a public method of it is a button running that method; a
''' worksheet's own Post takes the place of the generic one.
''' </summary>
Public Class UIPart
    Inherits UserControl
    Public ReadOnly Args As velvatixCmdArgs
    Private ReadOnly _load As Func(Of Object)
    Private ReadOnly _save As Func(Of UIPart, String)
    Private ReadOnly _saveText As String
    Private _data As Object
    Private _view As Control
    Friend ReadOnly btnSave As KryptonButton = NewButton("btnSave", "Save")
    Friend ReadOnly btnRefresh As KryptonButton = NewButton("btnRefresh", "Refresh")
    Friend ReadOnly btnClose As KryptonButton = NewButton("btnClose", "Close")
    Friend ReadOnly lblStatus As New KryptonLabel With {.Name = "lblStatus"}

    ''' <param name="save">Own Save action (its text saveText), returning the message to show.</param>
    Public Sub New(caption As String, args As velvatixCmdArgs, load As Func(Of Object), Optional save As Func(Of UIPart, String) = Nothing, Optional saveText As String = Nothing)
        Name = "UIPart" : Text = caption : Size = New Size(780, 460)
        Me.Args = If(args, New velvatixCmdArgs(caption))
        _load = load : _save = save : _saveText = saveText
        Controls.Add(ButtonBar(btnClose, btnRefresh, btnSave, lblStatus))
        AddHandler btnSave.Click, Sub() SavePart()
        AddHandler btnRefresh.Click, Sub() RefreshPart()
        AddHandler btnClose.Click, Sub() If FindForm() IsNot Nothing Then FindForm().Close()
        RefreshPart()
    End Sub

    Public Property Data As Object
        Get
            Return _data
        End Get
        Set(value As Object)
            _data = value
            If _view IsNot Nothing Then Controls.Remove(_view) : _view.Dispose()
            _view = ViewOf(value)
            Controls.Add(_view)
            _view.BringToFront()
            btnSave.Visible = Not TypeOf value Is Exception AndAlso (_save IsNot Nothing OrElse TypeOf value Is IQueryWorkSheet OrElse TypeOf value Is Csla.Core.ISavable)
            btnSave.Text = ResStr(If(_saveText, If(TypeOf value Is IQueryWorkSheet, "Post", "Save")))
            btnSave.Parent.Controls.OfType(Of KryptonButton).Where(Function(b) b.Name.StartsWith("cmd")).ToList.ForEach(Sub(b) b.Dispose())
            For Each c In Commands(value)
                Dim b = NewButton("cmd" & c, c)
                AddHandler b.Click, Sub() RunCommand(c)
                btnSave.Parent.Controls.Add(b)
                If c = "Post" AndAlso TypeOf value Is IQueryWorkSheet Then btnSave.Visible = False
            Next
        End Set
    End Property

    Public Sub RefreshPart()
        lblStatus.Text = String.Empty
        Try
            Data = _load()
        Catch ex As Exception
            Data = If(TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
        End Try
    End Sub

    Public Sub SavePart()
        ValidateChildren()
        Try
            If _save IsNot Nothing Then
                lblStatus.Text = _save(Me)
            ElseIf TypeOf _data Is IQueryWorkSheet Then
                lblStatus.Text = String.Format(ResStr("Posted: {0}"), DirectCast(_data, IQueryWorkSheet).PostRevision())
            Else
                Data = DirectCast(_data, Csla.Core.ISavable).Save()
                lblStatus.Text = ResStr("Saved")
            End If
        Catch ex As Exception
            lblStatus.Text = ex.Message
        End Try
    End Sub

    ''' <summary>The commands the object offers (myCommands) that name a public method of it.</summary>
    Private Shared Function Commands(value As Object) As IEnumerable(Of String)
        Dim names = If(TryCast(value, IQueryWorkSheet)?.myCommands, TryCast(value, ICMSReferenceObject)?.myCommands)
        Return If(names, {}).Where(Function(c) value.GetType.GetMember(c, Reflection.MemberTypes.Method, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).Any)
    End Function

    ''' <summary>Runs the object's method the command names: a value it returns is shown with the command, an object becomes the data.</summary>
    Public Sub RunCommand(name As String)
        ValidateChildren()
        Try
            Dim r = CallByName(_data, name, CallType.Method)
            If r Is Nothing OrElse TypeOf r Is ValueType OrElse TypeOf r Is String Then lblStatus.Text = ResStr(name) & ": " & CStr(r) Else Data = r
        Catch ex As Exception
            lblStatus.Text = If(TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex).Message
        End Try
    End Sub

    Private Shared Function ViewOf(value As Object) As Control
        If TypeOf value Is String OrElse TypeOf value Is Exception Then
            Dim text As String = TryCast(value, String)
            If text Is Nothing Then DirectCast(value, Exception).Dump(text)
            Return New KryptonRichTextBox With {.Name = "text", .Dock = DockStyle.Fill, .ReadOnly = True, .Text = text}
        End If
        Dim tables = TryCast(value, IEnumerable(Of DataTable))
        If TypeOf value Is DataSet Then tables = DirectCast(value, DataSet).Tables.Cast(Of DataTable)()
        If tables IsNot Nothing Then
            Dim tabs As New TabControl With {.Name = "tabs", .Dock = DockStyle.Fill}
            For Each dt In tables
                Dim page As New TabPage(dt.TableName)
                page.Controls.Add(NewGrid("grid", dt))
                tabs.TabPages.Add(page)
            Next
            Return tabs
        End If
        If TypeOf value Is IList OrElse TypeOf value Is ComponentModel.IListSource Then Return NewGrid("grid", value)
        If TypeOf value Is IEnumerable Then Return NewGrid("grid", New ArrayList(DirectCast(value, IEnumerable).Cast(Of Object)().ToArray))
        Return New PropertyGrid With {.Name = "props", .Dock = DockStyle.Fill, .SelectedObject = value}
    End Function
End Class

''' <summary>Window holding one UI part, titled by it.</summary>
Public Class PartHostingForm
    Inherits KryptonForm
    Public ReadOnly Part As UIPart

    Public Sub New(part As UIPart)
        Name = "PartHostingForm" : Text = part.Text : Me.Part = part
        StartPosition = FormStartPosition.CenterScreen : ClientSize = part.Size
        part.Dock = DockStyle.Fill
        Controls.Add(part)
    End Sub

    ''' <summary>
    ''' Shows the part in its own window: modal when its command asks for a dialog (window "2" or
    ''' "dialog"), else modeless. closingHandler runs when the window closes. No part, no window.
    ''' </summary>
    Public Shared Sub ShowPartForm(part As UIPart, topMost As Boolean, Optional caption As String = Nothing, Optional closingHandler As FormClosingEventHandler = Nothing)
        If part Is Nothing Then Return
        Dim f As New PartHostingForm(part) With {.TopMost = topMost}
        If Not String.IsNullOrEmpty(caption) Then f.Text = caption
        If closingHandler IsNot Nothing Then AddHandler f.FormClosing, closingHandler
        If If(part.Args._window, "").MatchesRegExp("^(2|dialog)$", True) Then
            Using f
                f.ShowDialog()
            End Using
        Else
            f.Show()
        End If
    End Sub
End Class

''' <summary>Controls shared by the parts and dialogs.</summary>
Friend Module UIKit
    Friend Function NewButton(name As String, text As String, Optional result As DialogResult = DialogResult.None) As KryptonButton
        Return New KryptonButton With {.Name = name, .Text = ResStr(text), .DialogResult = result, .AutoSize = True}
    End Function

    Friend Function NewGrid(name As String, source As Object) As KryptonDataGridView
        Return New KryptonDataGridView With {.Name = name, .Dock = DockStyle.Fill, .DataSource = source, .AllowUserToAddRows = False,
            .ReadOnly = Not TypeOf source Is Csla.Core.ISavable, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    End Function

    ''' <summary>A bar along the bottom, its controls from the right.</summary>
    Friend Function ButtonBar(ParamArray controls() As Control) As FlowLayoutPanel
        Dim bar As New FlowLayoutPanel With {.Name = "bar", .Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Padding = New Padding(4)}
        bar.Controls.AddRange(controls)
        Return bar
    End Function

    ''' <summary>Lays out a form: fill in the middle, bottom bar, the others stacked from the top in order.</summary>
    Friend Sub Compose(form As Form, fill As Control, bottom As Control, ParamArray tops() As Control)
        If fill IsNot Nothing Then fill.Dock = DockStyle.Fill : form.Controls.Add(fill)
        form.Controls.Add(bottom)
        For Each c In tops.Where(Function(x) x IsNot Nothing).Reverse()
            c.Dock = DockStyle.Top
            form.Controls.Add(c)
        Next
        form.StartPosition = FormStartPosition.CenterScreen
    End Sub
End Module
