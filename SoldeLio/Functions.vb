' Exposes worksheet functions to Excel as a COM class built on an Add-in Express Excel add-in
' module. Most public functions pack their arguments into an Object array in parameter order and
' hand it to a matching evaluator class in BO. Each call creates a new evaluator, so this class
' keeps no state between calls. TT_VELSARIA_EB reads the formula of the cell that called it and
' resolves the references inside it through IsCellRange. SwitchDTB points the shared velvatix
' context at the database chosen in the COM add-in whose Description is "SoldeLio". FillDataTable
' writes a DataTable onto a sheet, and ExcelApp is how every member reaches the host.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports velvatix
Imports velvatix.Helper


''' <summary>
''' The ProgId and Guid fix how COM finds this class, so changing either one changes its
''' registration. AutoDual builds a dual interface from every public member, which makes the public
''' functions callable through COM automation. Adding, removing or reordering public members changes
''' that interface's layout.
''' </summary>
<ProgId("SoldeLio.Functions"),
ClassInterface(ClassInterfaceType.AutoDual),
Guid("CB9EF749-EB90-481C-B8C4-495E9C080B43")>
Public Class Functions
    Inherits ADXExcelAddinModule

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
    End Sub

    ''' <summary>
    ''' COM registration calls this for type t and passes the work to the Add-in Express register
    ''' helper supplied by the base module.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub AddinRegister(ByVal t As Type)
        ADXExcelAddinRegister(t)
    End Sub

    ''' <summary>
    ''' This is the counterpart of AddinRegister and runs when the type is unregistered from COM.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub AddinUnregister(ByVal t As Type)
        ADXExcelAddinUnregister(t)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' The runtime raises AssemblyResolve when it cannot bind an assembly by itself. MyHandler
        ' then gets a chance to return one that is already loaded in this domain. The handler is
        ' added once for each instance that is constructed.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf MyHandler)

    End Sub
    ''' <summary>
    ''' Makes the shared business context follow the database chosen in the SoldeLio add-in. Any
    ''' failure is logged and swallowed, so the caller cannot tell whether the switch happened.
    ''' </summary>
    Private Sub SetupApplicationContext()
        Try
            Dim addIn As Office.COMAddIn = Nothing
            ' The host's application: this class and the add-in module live in its one process.
            Dim app As Excel._Application = Me.ExcelApp
            Dim addinData As Office.COMAddIns = app.COMAddIns
            Dim ob As Object
            ' Office's COMAddIns collection is 1-based, so the loop runs from 1 through Count
            ' inclusive.
            For i = 1 To addinData.Count
                ' Item takes its index as an Object, so the loop counter is boxed into ob before
                ' the lookup.
                ob = i
                addIn = addinData.Item(ob)
                ' The add-in is matched on its Description text, not its ProgId. The first add-in
                ' with exactly this text is used, and the Exit For below stops the search there.
                ' If no add-in matches, the context is left as it is.
                If addIn.Description = "SoldeLio" Then
                    ' This call is late bound and resolved at run time on the add-in's exposed
                    ' Object. If that object has no such member, the call throws and the Catch
                    ' below logs the error.
                    Dim dtb = addIn.Object.GetAddinModuleDTB()
                    ' Global parameters are reloaded only when no code is set yet or the code
                    ' differs from the add-in's choice. For example, with CurrentBECode "X" and
                    ' the add-in returning "X", nothing is called. If the add-in returns "Y",
                    ' SetGlobalParameters("Y") runs.
                    If String.IsNullOrEmpty(velvatix.Helper.Context.velvatixContext.CurrentBECode) OrElse velvatix.Helper.Context.velvatixContext.CurrentBECode <> dtb Then
                        velvatix.BO.CD.SetGlobalParameters(dtb)
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            velvatix.Helper.TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a failed bind by returning any assembly already loaded in the current AppDomain
    ''' whose simple name matches. Version, culture and public key token are not compared, so a
    ''' loaded copy of any version satisfies the request.
    ''' </summary>
    Public Shared Function MyHandler(ByVal source As Object, ByVal e As ResolveEventArgs) As System.Reflection.Assembly
        Dim an = e.Name.Split(","c)(0)
        Dim myAssembly As [Assembly] = Nothing
        Dim objExecutingAssemblies() As [Assembly]
        objExecutingAssemblies = AppDomain.CurrentDomain.GetAssemblies()
        Dim Asm As [Assembly]
        For Each Asm In objExecutingAssemblies
            ' Each loaded assembly's FullName is cut the same way, so the two simple names are
            ' compared directly.
            If an = Asm.FullName.Split(","c)(0) Then
                Return Asm
            End If
        Next
        ' Returning Nothing hands resolution back to the runtime, which then reports the original
        ' load failure.
        Return myAssembly
    End Function

    ''' <summary>
    ''' Public entry for the database switch, so it can be called through COM. It runs
    ''' SetupApplicationContext and always returns Nothing.
    ''' </summary>
    Public Function SwitchDTB()

        SetupApplicationContext()
        Return Nothing

    End Function
    ''' <summary>
    ''' Worksheet function whose parameters are never read. Instead it rebuilds its inputs from the
    ''' formula text of the calling cell and hands that text to a VELSARIA parser. The declared
    ''' parameters only fix how many arguments the call accepts. The cell receives one value, a
    ''' "||"-joined list, an empty string or an error message.
    ''' </summary>
    Public Function TT_VELSARIA_EB(Optional ByVal p1 As String = "", Optional ByVal p2 As Excel.Range = Nothing, Optional ByVal p3 As Excel.Range = Nothing, Optional ByVal p4 As Excel.Range = Nothing, Optional ByVal p5 As Excel.Range = Nothing, Optional ByVal p6 As Excel.Range = Nothing, Optional ByVal p7 As Excel.Range = Nothing, Optional ByVal p8 As Excel.Range = Nothing, Optional ByVal p9 As Excel.Range = Nothing, Optional ByVal p10 As Excel.Range = Nothing, Optional ByVal p11 As Excel.Range = Nothing, Optional ByVal p12 As Excel.Range = Nothing, Optional ByVal p13 As Excel.Range = Nothing, Optional ByVal p14 As Excel.Range = Nothing, Optional ByVal p15 As Excel.Range = Nothing, Optional ByVal p16 As Excel.Range = Nothing, Optional ByVal p17 As Excel.Range = Nothing, Optional ByVal p18 As Excel.Range = Nothing, Optional ByVal p19 As Excel.Range = Nothing, Optional ByVal p20 As Excel.Range = Nothing, Optional ByVal p21 As Excel.Range = Nothing, Optional ByVal p22 As Excel.Range = Nothing, Optional ByVal p23 As Excel.Range = Nothing, Optional ByVal p24 As Excel.Range = Nothing, Optional ByVal p25 As Excel.Range = Nothing, Optional ByVal p26 As Excel.Range = Nothing, Optional ByVal p27 As Excel.Range = Nothing, Optional ByVal p28 As Excel.Range = Nothing, Optional ByVal p29 As Excel.Range = Nothing, Optional ByVal p30 As Excel.Range = Nothing, Optional ByVal p31 As Excel.Range = Nothing, Optional ByVal p32 As Excel.Range = Nothing, Optional ByVal p33 As Excel.Range = Nothing) As Object
        Try
            ' Caller is the cell that holds the formula. If the function is not called from a
            ' cell, Caller is not a Range, so the cast throws and the Catch returns the
            ' exception's message.
            Dim c As Excel.Range = DirectCast(Me.ExcelApp.Caller, Excel.Range)
            ' The parser gets the localized formula text, the cell address in A1 style and the
            ' sheet name.
            Dim myVELSARIA As New VELSARIA.TT_VELSARIA(c.FormulaLocal.ToString(), c.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1), c.Worksheet.Name)
            ' The parser asks IsCellRange to turn each reference it finds into a value, so
            ' resolution goes through this instance's Excel application.
            myVELSARIA._IsCellAddress = New VELSARIA.Delegation.IsCellAddress(AddressOf IsCellRange)
            Dim dtb As DataTable = myVELSARIA.Extract()
            ' A null table and a table with no rows both fall through to the empty-string result
            ' further down.
            If dtb IsNot Nothing AndAlso dtb.Rows.Count > 0 Then
                If dtb.Rows.Count = 1 Then
                    ' With exactly one row, the first column of that row is returned as it is,
                    ' whatever its type.
                    Return dtb.Rows(0)(0)
                ElseIf dtb.Rows.Count > 1 AndAlso dtb.Columns.Count = 1 Then
                    Dim myList As New List(Of String)
                    For Each row In dtb.Rows
                        ' Each value is right-trimmed before the checks, so "A " and "A" count as
                        ' the same entry.
                        Dim idList = velvatix.Helper.StrUtilities.DNz(row(0), String.Empty).TrimEnd()
                        If Not String.IsNullOrEmpty(idList) AndAlso Not myList.Contains(idList) Then
                            myList.Add(idList)
                        End If
                    Next
                    ' Entries keep their first-seen order. For example, rows "A ", "B", "A" and ""
                    ' give "A||B".
                    Return String.Join("||", myList.Distinct.ToArray())
                Else
                    Return dtb.Rows(0)(0)
                End If
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            ' The exception message is returned as the cell's value, so errors show in the sheet
            ' instead of being raised to Excel.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Cell-by-cell writer kept beside FillDataTable. It makes one COM call per cell and converts
    ''' every value to text.
    ''' </summary>
    <Obsolete()>
    Friend Shared Sub FillDataTable_SLOW(ByVal dt As DataTable, ByVal s As Excel.Worksheet, Optional ByVal FillAddress As String = "A1", Optional ByVal ShowHeader As Boolean = True)
        ' FillAddress is the anchor: the header row goes here, data goes below it, and any error
        ' comment is attached here.
        Dim Last As Excel.Range = s.Range(FillAddress)
        Try
            Dim myRowCount = dt.Rows.Count, myColCount = dt.Columns.Count, row = 0, col = 0
            'Insert Header
            If ShowHeader Then
                For col = 0 To myColCount - 1
                    ' Column captions fill the anchor row, one column for each DataTable column,
                    ' starting at the anchor's column.
                    s.Cells(Last.Row, Last.Column + col).Value = dt.Columns(col).Caption
                Next
                For row = 0 To myRowCount - 1
                    For col = 0 To myColCount - 1
                        ' ToString turns numbers and dates into text in the cells, and a DBNull
                        ' value into an empty string.
                        s.Cells(Last.Row + 1 + row, Last.Column + col).Value = dt.Rows(row).Item(col).ToString()
                    Next
                Next
            Else
                For row = 0 To myRowCount - 1
                    For col = 0 To myColCount - 1
                        ' Without a header, data still starts one row below FillAddress.
                        s.Cells(Last.Row + 1 + row, Last.Column + col).Value = dt.Rows(row).Item(col).ToString()
                    Next
                Next
            End If

        Catch ex As Exception
            ' On any failure, a visible comment with the exception's message is added to the
            ' anchor cell. Cells written before the failure keep their new values.
            Last.AddComment()
            Last.Comment.Visible = True
            Last.Comment.Text(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a DataTable as one block. It builds a 2-D array with the caption row at index 0 and
    ''' the data rows below, then assigns that array to a range of exactly the same size in a single
    ''' COM call. Values keep their types, unlike in FillDataTable_SLOW.
    ''' </summary>
    Friend Shared Sub FillDataTable(ByVal dt As DataTable, ByVal s As Excel.Worksheet, Optional ByVal FillAddress As String = "A1", Optional ByVal ShowHeader As Boolean = True)
        Dim Last As Excel.Range = s.Range(FillAddress)
        Try
            Dim myColCount As Integer, myRowCount = dt.Rows.Count
            myColCount = dt.Columns.Count
            Dim c As Integer, r As Integer
            ' VB array bounds are upper indexes, so the array is (rows + 1) by cols. With 3
            ' rows and 2 columns at A1 it is 4 by 2.
            Dim datArr(myRowCount, myColCount - 1) As Object

            'Insert Header
            If ShowHeader Then
                For c = 0 To myColCount - 1
                    ' Captions fill array row 0, which lands on the FillAddress row.
                    datArr(0, c) = dt.Columns(c).Caption
                Next
                For r = 0 To myRowCount - 1
                    For c = 0 To myColCount - 1
                        ' Data row r goes to array row r + 1, so the first data row sits one cell
                        ' below the anchor.
                        datArr(1 + r, c) = dt.Rows(r).Item(c)
                    Next
                Next
            Else
                ' Without a header, array row 0 is never filled. The anchor row is therefore
                ' written with empty values across the table's columns, and data still starts one
                ' row below it.
                For r = 0 To myRowCount - 1
                    For c = 0 To myColCount - 1
                        datArr(1 + r, c) = dt.Rows(r).Item(c)
                    Next
                Next
            End If
            Dim FromCell As Excel.Range = Last
            ' The target range matches the array size exactly. With 3 rows and 2 columns at A1
            ' this is A1:B4, the caption row and the data rows.
            Dim ToCell As Excel.Range = CType(s.Cells(Last.Row + myRowCount, Last.Column + myColCount - 1), Excel.Range)
            ' Worked example: a table of 3 rows and 2 columns anchored at C5 gives ToCell at row 5
            ' + 3 = 8 and column 3 + 2 - 1 = 4, so the range is C5:D8. That is 4 by 2, the same
            ' size as datArr.
            Dim FillRange As Excel.Range = s.Range(FromCell, ToCell)
            FillRange.Value = datArr
        Catch ex As Exception
            ' The check matches the exact message text of that HRESULT. When it matches, a dialog
            ' about the row limit of compatibility-mode files is shown, and the method returns
            ' without adding a cell comment.
            If ex.Message = "Exception from HRESULT: 0x800A03EC" Then
                UI.ConfirmDialog.Confirm("Compatible mode cannot extract more than 65k rows. Save your file to 2007 and above format and reopen the file")
                Exit Sub
            End If
            ' Every other failure is reported as a visible comment on the anchor cell, as in the
            ' slow writer.
            Last.AddComment()
            Last.Comment.Visible = True
            Last.Comment.Text(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Worksheet wrapper, and the pattern for the functions that follow. Required arguments are
    ''' always added. An optional argument is added only when it is not Nothing, so Evaluate
    ''' receives a shorter array instead of a null slot. Here the array holds one element, or two
    ''' when p2 is supplied.
    ''' </summary>
    Public Function DayCount(ByVal p1 As String, Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        ' A new evaluator is created for every call, and its result goes back to Excel unchanged.
        Dim myFunction As New BO.DayCount_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function WDayCount(ByVal p1 As String, Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.WDayCount_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function HDayCount(ByVal p1 As String, Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.HDayCount_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function ADayCount(ByVal p1 As String, Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.HDayCount_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' Passes its single argument as a one-element array.
    ''' </summary>
    Public Function NextCode(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.NextCode_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' Unlike the wrappers with only optional arguments, this one passes Nothing to Evaluate rather
    ''' than an empty array.
    ''' </summary>
    Public Function MyStaff() As Object

        Dim myFunction As New BO.MyStaff_Imp()
        Dim kq As Object = myFunction.Evaluate(Nothing)
        Return kq
    End Function

    Public Function StaffOf(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.StaffOf_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    ''' <summary>
    ''' Like MyStaff, this passes Nothing rather than an empty array.
    ''' </summary>
    Public Function MyBoss() As Object

        Dim myFunction As New BO.MyBoss_Imp()
        Dim kq As Object = myFunction.Evaluate(Nothing)
        Return kq
    End Function

    Public Function BossOf(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.BossOf_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    ''' <summary>
    ''' Always passes three elements, since p3 defaults to a single space rather than Nothing.
    ''' </summary>
    Public Function PadLeft(ByVal p1 As String, ByVal p2 As String, Optional ByVal p3 As String = " ") As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        l.Add(p3)

        Dim myFunction As New BO.PadLeft_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function PadRight(ByVal p1 As String, ByVal p2 As String, Optional ByVal p3 As String = " ") As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        l.Add(p3)

        Dim myFunction As New BO.PadRight_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    ''' <summary>
    ''' Both arguments are required, so Evaluate always receives exactly two elements, p1 first.
    ''' </summary>
    Public Function Cindex(ByVal p1 As String, ByVal p2 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)

        Dim myFunction As New BO.Cindex_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function PeriodDiff(ByVal p1 As String, ByVal p2 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)

        Dim myFunction As New BO.PERIODDIFF_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function PeriodOffset(ByVal p1 As String, ByVal p2 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)

        Dim myFunction As New BO.PERIODOFFSET_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' One element, or two when p2 is given, in the same way as DayCount.
    ''' </summary>
    Public Function SPeriod(ByVal p1 As String, Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.SPeriod_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function IsPeriodClosed(ByVal p1 As String, Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.IsPeriodClosed_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' Its only parameter is optional, so when p2 is omitted Evaluate receives an empty array, not
    ''' Nothing.
    ''' </summary>
    Public Function FP(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.FP_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    ''' <summary>
    ''' Same shape as FP: an empty array when p2 is omitted, otherwise one element.
    ''' </summary>
    Public Function PA(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.PA_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function PE(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.PE_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function PH(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.PH_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function PN(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.PN_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' Same shape as FP, with an empty array when p2 is omitted.
    ''' </summary>
    Public Function QAF(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.QAF_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function QAT(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.QAT_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function QEF(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.QEF_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function QET(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.QET_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function QHF(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.QHF_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function QHT(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.QHT_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function QNF(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.QNF_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function QNT(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.QNT_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' Same shape as FP, with an empty array when p2 is omitted.
    ''' </summary>
    Public Function YEF(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.YEF_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function YH(Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.YH_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function STime(ByVal p1 As String, Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.STime_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function SDate(ByVal p1 As String, Optional ByVal p2 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If

        Dim myFunction As New BO.SDate_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function


    ''' <summary>
    ''' Both arguments are required, so Evaluate always receives two elements.
    ''' </summary>
    Public Function DateOffset(ByVal p1 As String, ByVal p2 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)

        Dim myFunction As New BO.DATEOFFSET_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function DayDiff(ByVal p1 As String, ByVal p2 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)

        Dim myFunction As New BO.DayDiff_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' All four arguments are required and go to Evaluate in the order p1 to p4.
    ''' </summary>
    Public Function DayIntersect(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String, ByVal p4 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        l.Add(p3)
        l.Add(p4)

        Dim myFunction As New BO.DayIntersect_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function WDayIntersect(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String, ByVal p4 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        l.Add(p3)
        l.Add(p4)

        Dim myFunction As New BO.WDayIntersect_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function WDateOffset(ByVal p1 As String, ByVal p2 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)

        Dim myFunction As New BO.WDateOffset_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function IsWorkingDay(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.IsWorkingDay_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function IsWeekEnd(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.IsWeekEnd_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function IsHoliday(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.IsHoliday_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' The arguments are positional with no placeholder for a missing one. Week("x", Nothing, "y")
    ''' sends {"x", "y"}, so p3 arrives in the second slot, where p2 would be.
    ''' </summary>
    Public Function Week(ByVal p1 As String, Optional ByVal p2 As String = Nothing, Optional ByVal p3 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        If p2 IsNot Nothing Then
            l.Add(p2)
        End If
        If p3 IsNot Nothing Then
            l.Add(p3)
        End If

        Dim myFunction As New BO.Week_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function WeekStart(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.WeekStart_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function WeekEnd(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.WeekEnd_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function


    ''' <summary>
    ''' The same shifting applies here: when p3 is Nothing and p4 is given, p4 fills the third slot.
    ''' </summary>
    Public Function SValue(ByVal p1 As String, ByVal p2 As String, Optional ByVal p3 As String = Nothing, Optional ByVal p4 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        If p3 IsNot Nothing Then
            l.Add(p3)
        End If
        If p4 IsNot Nothing Then
            l.Add(p4)
        End If

        Dim myFunction As New BO.SValue_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function Conv2BA(ByVal p1 As String, ByVal p2 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)

        Dim myFunction As New BO.Conv2BA_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function


    ''' <summary>
    ''' Sends two or three elements, depending on whether p3 is supplied.
    ''' </summary>
    Public Function Slookup(ByVal p1 As String, ByVal p2 As String, Optional ByVal p3 As String = Nothing) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        If p3 IsNot Nothing Then
            l.Add(p3)
        End If

        Dim myFunction As New BO.SLookup_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' All three arguments are required. Read_RU and Read_VN below pass theirs the same way.
    ''' </summary>
    Public Function Read_EN(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        l.Add(p3)

        Dim myFunction As New BO.Read_EN_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function Read_RU(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        l.Add(p3)

        Dim myFunction As New BO.Read_RU_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function Read_VN(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)
        l.Add(p2)
        l.Add(p3)

        Dim myFunction As New BO.Read_VN_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    ''' <summary>
    ''' Passes one string and returns the evaluator's result unchanged. The single-argument wrappers
    ''' down to FromBase36 follow the same shape.
    ''' </summary>
    Public Function Unicode(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.Unicode_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function Vni2Eng(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.Vni2Eng_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function Uni2Eng(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.Uni2Eng_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function
    Public Function Uni2Vni(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.Uni2Vni_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function Translate(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.Translate_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function ToBase36(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.ToBase36_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function

    Public Function FromBase36(ByVal p1 As String) As Object
        Dim l As New List(Of Object)
        l.Add(p1)

        Dim myFunction As New BO.FromBase36_Imp()
        Dim kq As Object = myFunction.Evaluate(l.ToArray)
        Return kq
    End Function


    ''' <summary>
    ''' Callback for TT_VELSARIA. It returns True with the cell's value when aCell resolves to a range.
    ''' It returns False with aCell passed back unchanged for literal text or when the range cannot
    ''' be resolved.
    ''' </summary>
    Public Function IsCellRange(ByVal aCell As String, ByRef CellValue As String) As Boolean
        Try
            ' Text that starts with an apostrophe and has no "sheet!cell" form is taken as a
            ' literal, so Excel is never asked for it. A quoted sheet reference such as "'Sheet
            ' 1'!A1" does contain "!" and is looked up as a range.
            If aCell.StartsWith("'") AndAlso Not aCell.MatchesRegExp("^.+\!.+", True) Then
                CellValue = aCell
                Return False
            End If
            ' Application.Range with Missing for the second cell resolves one address. An address
            ' without a sheet resolves on the active sheet. An unreadable address throws and is
            ' handled in the Catch.
            Dim myCellValue As Object = ExcelApp.Range(aCell, System.Reflection.Missing.Value).Value
            If TypeOf myCellValue Is DateTime Then
                ' Dates are written as eight digits, year then month then day, so they do not
                ' depend on regional date formats.
                CellValue = CDate(myCellValue).ToString("yyyyMMdd")
            ElseIf myCellValue IsNot Nothing Then
                CellValue = myCellValue.ToString()
            Else
                ' An empty cell resolves successfully to an empty string, so the method still
                ' returns True.
                CellValue = String.Empty
            End If
            Return True
        Catch ex As Exception
            ' When Excel cannot resolve the text, the text itself is passed back, and the method
            ' returns False below.
            CellValue = aCell
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the names from the Names collection of the active workbook. Excel's collection is
    ''' 1-based, so name i is stored at array index i - 1.
    ''' </summary>
    Public Function GetNames() As String()
        Dim n(ExcelApp.Names.Count) As String
        Dim i As Integer
        For i = 1 To ExcelApp.Names.Count
            n(i - 1) = ExcelApp.Names.Item(i).Name
        Next
        Return n
    End Function
    ''' <summary>
    ''' Every member reaches Excel through this property, which casts the module's HostApplication
    ''' to the Excel application interface.
    ''' </summary>
    Public ReadOnly Property ExcelApp() As Excel._Application
        Get
            Return CType(Me.HostApplication, Excel._Application)
        End Get
    End Property
End Class
