' Stand-in for Excel as the add-in's host: loads the add-in by ProgId (no COM), connects the in-memory application, raises its events and evaluates its worksheet functions.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports AddinExpress.MSO
Imports Excel = Microsoft.Office.Interop.Excel

Namespace ExcelHost

    ''' <summary>
    ''' The in-memory Excel that computes formulas calling a function of the worksheet-function class
    ''' (ProgId SoldeLio.Functions), e.g. =SDate("2020-01-31") or =PadLeft(A1, 5, "0"), with literal or
    ''' cell arguments; Evaluate("SwitchDTB") calls SwitchDTB().
    ''' </summary>
    Public Class HostApplication
        Inherits Excel.Application

        Private _functions As Object

        Public Property FunctionsType As Type

        ''' <summary>The worksheet-function add-in, created when first used (as Excel does).</summary>
        Public ReadOnly Property Functions As Object
            Get
                If _functions Is Nothing AndAlso FunctionsType IsNot Nothing Then
                    _functions = Host.Create(FunctionsType)
                    DirectCast(_functions, ADXExcelAddinModule).HostApplication = Me
                End If
                Return _functions
            End Get
        End Property

        Protected Overrides Function TryEvaluate(Formula As String, ByRef Result As Object) As Boolean
            Dim m = Regex.Match(Formula, "^=\s*(?:[\w.]+\.)?(\w+)\s*(?:\((.*)\))?\s*$", RegexOptions.Singleline)
            If Not m.Success OrElse FunctionsType Is Nothing Then Return False
            Dim method = FunctionsType.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).
                FirstOrDefault(Function(x) String.Equals(x.Name, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase))
            If method Is Nothing Then Return False
            Dim ps = method.GetParameters(), args = SplitArguments(m.Groups(2).Value)
            If args.Count > ps.Length Then Result = "#VALUE!" : Return True
            Dim values(ps.Length - 1) As Object
            For i = 0 To ps.Length - 1
                Dim a As Object = If(i < args.Count, Argument(args(i)), System.Reflection.Missing.Value)
                If a Is Nothing Then Result = "#NAME?" : Return True
                values(i) = Bind(a, ps(i))
            Next
            Try
                Result = method.Invoke(Functions, values)
            Catch ex As TargetInvocationException
                Result = "#VALUE!"
            End Try
            Return True
        End Function

        ''' <summary>Splits at top-level commas (not inside quotes or parentheses).</summary>
        Private Shared Function SplitArguments(text As String) As List(Of String)
            Dim list As New List(Of String), depth = 0, quoted = False, start = 0
            If text.Trim() = "" Then Return list
            For i = 0 To text.Length - 1
                Select Case text(i)
                    Case """"c : quoted = Not quoted
                    Case "("c : If Not quoted Then depth += 1
                    Case ")"c : If Not quoted Then depth -= 1
                    Case ","c
                        If Not quoted AndAlso depth = 0 Then list.Add(text.Substring(start, i - start).Trim()) : start = i + 1
                End Select
            Next
            list.Add(text.Substring(start).Trim())
            Return list
        End Function

        ''' <summary>A literal (text, number, TRUE/FALSE), a missing argument, or a cell reference/name as a Range; Nothing when unknown.</summary>
        Private Function Argument(text As String) As Object
            Dim d As Double
            If text = "" Then Return System.Reflection.Missing.Value
            If text.Length > 1 AndAlso text.StartsWith("""") AndAlso text.EndsWith("""") Then Return text.Substring(1, text.Length - 2).Replace("""""", """")
            If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            If text.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse text.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then Return text.Length = 4
            Try
                Dim sheet = If(TryCast(Caller, Excel.Range)?.Worksheet, ActiveSheet)
                Return sheet.Range(text)
            Catch ex As COMException
                Return Nothing
            End Try
        End Function

        ''' <summary>As Excel passes arguments: a Range to Range/Object parameters, otherwise the (first) cell's value converted.</summary>
        Private Shared Function Bind(a As Object, p As ParameterInfo) As Object
            If TypeOf a Is System.Reflection.Missing Then
                If p.HasDefaultValue Then Return p.DefaultValue
                Return If(p.ParameterType Is GetType(Object), a, Nothing)
            End If
            Dim r = TryCast(a, Excel.Range)
            If r IsNot Nothing Then
                If p.ParameterType.IsAssignableFrom(GetType(Excel.Range)) Then Return r
                a = r.Cells(1).Value
                If a Is Nothing AndAlso p.ParameterType Is GetType(String) Then Return ""
            End If
            Return CTypeDynamic(a, p.ParameterType)
        End Function
    End Class

    ''' <summary>
    ''' Excel's part for the add-in (usable without a window): Load finds the classes with ProgId
    ''' SoldeLio.AddinModule and SoldeLio.Functions; Start creates the module, connects it and raises
    ''' AddinStartupComplete; the rest acts as the user does (click, type, select, double-click, follow a link).
    ''' </summary>
    Public Class Host
        Public Const AddinProgId = "SoldeLio.AddinModule", FunctionsProgId = "SoldeLio.Functions"

        Private _addinType As Type
        Private _module As ADXAddinModule

        Public Sub New()
            Application.Workbooks.Add()
        End Sub

        Public ReadOnly Property Application As New HostApplication
        Public ReadOnly Property AddinModule As ADXAddinModule
            Get
                Return _module
            End Get
        End Property

        Public Sub Load(assemblyPath As String)
            Dim full = IO.Path.GetFullPath(assemblyPath), dir = IO.Path.GetDirectoryName(full)
            ' The add-in's folder is its base, as Add-in Express gives it: assemblies named only by text
            ' (e.g. the resource reader of its .resources) are found there.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(s, e)
                    Dim f = IO.Path.Combine(dir, New AssemblyName(e.Name).Name & ".dll")
                    Return If(IO.File.Exists(f), Assembly.LoadFrom(f), Nothing)
                End Function
            Dim asm = Assembly.LoadFrom(full)
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t In types
                Select Case t.GetCustomAttribute(Of ProgIdAttribute)()?.Value
                    Case AddinProgId : _addinType = t
                    Case FunctionsProgId : Application.FunctionsType = t
                End Select
            Next
            If _addinType Is Nothing Then Throw New InvalidOperationException($"No class with ProgId {AddinProgId} in {assemblyPath}")
        End Sub

        ''' <summary>Creates the add-in module (its constructor runs), connects the application and raises AddinStartupComplete.</summary>
        Public Sub Start()
            _module = DirectCast(Create(_addinType), ADXAddinModule)
            AddinModule.HostApplication = Application
            AddinModule.RaiseAddinStartupComplete()
        End Sub

        Friend Shared Function Create(t As Type) As Object
            Try
                Return Activator.CreateInstance(t)
            Catch ex As TargetInvocationException
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function

        ''' <summary>The module's designer components (ribbon tabs, command bars, context menus, event sinks).</summary>
        Public Function Components() As List(Of Object)
            Dim c = AddinModule?.GetContainer()
            Return If(c Is Nothing, New List(Of Object), c.Components.Cast(Of Object)().ToList())
        End Function

        ''' <summary>The ribbon tabs with their groups and controls, in order.</summary>
        Public ReadOnly Property RibbonControls As List(Of ADXControlBase)
            Get
                Return Components().OfType(Of ADXRibbonTab)().SelectMany(Function(t) Flatten(t)).ToList()
            End Get
        End Property

        ''' <summary>The command bars and context menus with their controls, in order.</summary>
        Public ReadOnly Property CommandBarControls As List(Of ADXControlBase)
            Get
                Return Components().OfType(Of ADXCommandBar)().SelectMany(Function(b) Flatten(b)).ToList()
            End Get
        End Property

        Private Shared Iterator Function Flatten(c As ADXControlBase) As IEnumerable(Of ADXControlBase)
            Yield c
            For Each child In c.Controls
                For Each x In Flatten(child)
                    Yield x
                Next
            Next
        End Function

        ''' <summary>Whether a control can be used: it and its tab/group/bar/popup are visible and it is enabled.</summary>
        Public Function IsAvailable(control As ADXControlBase) As Boolean
            If Not control.Visible OrElse Not control.Enabled Then Return False
            Dim parent = Components().OfType(Of ADXControlBase)().FirstOrDefault(Function(p) p.Controls.Contains(control))
            Return parent Is Nothing OrElse IsAvailable(parent)
        End Function

        ''' <summary>Clicks the first available ribbon button, else command-bar or menu button, with this caption; False when there is none.</summary>
        Public Function Click(caption As String) As Boolean
            Dim c = RibbonControls.Concat(CommandBarControls).FirstOrDefault(Function(x) x.Caption = caption AndAlso (TypeOf x Is ADXRibbonButton OrElse TypeOf x Is ADXCommandBarButton) AndAlso IsAvailable(x))
            If TypeOf c Is ADXRibbonButton Then DirectCast(c, ADXRibbonButton).PerformClick()
            If TypeOf c Is ADXCommandBarButton Then DirectCast(c, ADXCommandBarButton).PerformClick()
            Return c IsNot Nothing
        End Function

        ''' <summary>Clicks the dialog-box launcher of the ribbon group with this caption.</summary>
        Public Function Launch(groupCaption As String) As Boolean
            Dim g = RibbonControls.OfType(Of ADXRibbonGroup)().FirstOrDefault(Function(x) x.Caption = groupCaption)
            Dim l = g?.Controls.OfType(Of ADXRibbonDialogBoxLauncher)().FirstOrDefault(Function(x) IsAvailable(x))
            l?.PerformAction()
            Return l IsNot Nothing
        End Function

        ''' <summary>Types text into the ribbon edit box with this caption (OnChange).</summary>
        Public Function EnterText(caption As String, text As String) As Boolean
            Dim e = RibbonControls.OfType(Of ADXRibbonEditBox)().FirstOrDefault(Function(x) x.Caption = caption AndAlso IsAvailable(x))
            e?.PerformChange(text)
            Return e IsNot Nothing
        End Function

        ''' <summary>Selects a range (activating its sheet): SheetSelectionChange.</summary>
        Public Function SelectRange(address As String) As Excel.Range
            Dim r = Application.Range(address)
            r.Worksheet.Activate()
            r.Select()
            Return r
        End Function

        ''' <summary>Types into a cell as a user does ("=..." a formula): SheetChange.</summary>
        Public Sub Edit(address As String, text As String)
            SelectRange(address).Cells(1).Formula = text
        End Sub

        ''' <summary>Double-clicks a cell; True when the add-in cancelled in-cell editing.</summary>
        Public Function DoubleClick(address As String) As Boolean
            SelectRange(address)
            Return Application.DoubleClick()
        End Function

        ''' <summary>Clicks the hyperlink in a cell: SheetFollowHyperlink; False when the cell has none.</summary>
        Public Function FollowHyperlink(address As String) As Boolean
            Dim links = Application.Range(address).Hyperlinks
            If links.Count = 0 Then Return False
            links(1).Follow()
            Return True
        End Function

        Public Sub Recalculate()
            Application.CalculateFull()
        End Sub
    End Class

End Namespace
