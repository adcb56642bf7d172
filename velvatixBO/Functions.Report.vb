Imports System.Text.RegularExpressions

' Functions of the server-side reports (FlexelReporter): over the report's tables, prices,
' numbering, images, user checks and encodings. Errors come back as text, as in the sibling engines
' (the image functions log them and give no image).

''' <summary>
''' A function over the tables of a report run: the tables given at the start and those loaded
''' later (AddTable), found by name (as given or as the report names it); the latest one wins.
''' </summary>
Public MustInherit Class ReportTable_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Private ReadOnly _tables As List(Of DataTable)
    Protected Sub New(ByVal tables As List(Of DataTable))
        _tables = New List(Of DataTable)(If(tables, New List(Of DataTable)))
    End Sub
    Public Sub AddTable(ByVal dt As DataTable)
        If dt IsNot Nothing Then _tables.Add(dt)
    End Sub
    Protected Function GetTable(ByVal name As Object) As DataTable
        Dim n As String = UdfArgs.AsText(name).Trim
        Dim dt = _tables.LastOrDefault(Function(t) t.TableName.Equals(n, StringComparison.OrdinalIgnoreCase) OrElse FlexelReporter.NormalizeTableName(t.TableName).Equals(n, StringComparison.OrdinalIgnoreCase))
        If dt Is Nothing Then Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("Table {0} is not in the report"), n))
        Return dt
    End Function
    Protected Shared Function GetColumn(ByVal dt As DataTable, ByVal name As Object) As DataColumn
        Dim n As String = UdfArgs.AsText(name).Trim
        If Not dt.Columns.Contains(n) Then Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("Column {0} is not in table {1}"), n, dt.TableName))
        Return dt.Columns(n)
    End Function
    ''' <summary>Numbers compare as numbers, anything else as trimmed text in any case.</summary>
    Protected Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
        Dim ta As String = UdfArgs.AsText(a).Trim, tb As String = UdfArgs.AsText(b).Trim
        If Not TypeOf a Is Date AndAlso Not TypeOf b Is Date AndAlso ta.isNumeric AndAlso tb.isNumeric Then Return CDec(ta).CompareTo(CDec(tb))
        Return String.Compare(ta, tb, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>CSum(column; table; key column; key value; ...): sum of the column over the rows whose key columns hold the key values.</summary>
Public Class CSum_Imp
    Inherits ReportTable_Imp
    Public Sub New(ByVal tables As List(Of DataTable))
        MyBase.New(tables)
    End Sub
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            If parameters Is Nothing OrElse parameters.Length < 2 OrElse parameters.Length Mod 2 = 1 Then Throw New ArgumentException("CSum accept the column to sum, the table and pairs of key column and key value")
            Dim dt As DataTable = GetTable(parameters(1)), col As DataColumn = GetColumn(dt, parameters(0))
            Dim keys = Enumerable.Range(0, (parameters.Length - 2) \ 2).Select(Function(i) New With {.Col = GetColumn(dt, parameters(2 + 2 * i)), .Value = parameters(3 + 2 * i)}).ToList
            Return (From r As DataRow In dt.Rows Where keys.All(Function(k) CompareValues(r(k.Col), k.Value) = 0) AndAlso UdfArgs.AsText(r(col)).isNumeric Select CDec(r(col))).Sum
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>
''' FindUp(value; column; table): the smallest value of the column at or above the value;
''' FindDown: the largest at or below it (e.g. the bracket a figure falls in). "" when none.
''' </summary>
Public Class FindUp_Imp
    Inherits ReportTable_Imp
    Public Sub New(ByVal tables As List(Of DataTable))
        MyBase.New(tables)
    End Sub
    Protected Overridable ReadOnly Property Direction As Integer
        Get
            Return 1
        End Get
    End Property
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 3, 3, Me.GetType.Name.Replace("_Imp", "") & " accept 3 parameters: the value, the column and the table")
            Dim dt As DataTable = GetTable(parameters(2)), col As DataColumn = GetColumn(dt, parameters(1))
            Dim found As Object = String.Empty
            For Each r As DataRow In dt.Rows
                If IsDBNull(r(col)) OrElse CompareValues(r(col), parameters(0)) * Direction < 0 Then Continue For
                If TypeOf found Is String AndAlso CStr(found) = String.Empty OrElse CompareValues(r(col), found) * Direction < 0 Then found = r(col)
            Next
            Return found
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

Public Class FindDown_Imp
    Inherits FindUp_Imp
    Public Sub New(ByVal tables As List(Of DataTable))
        MyBase.New(tables)
    End Sub
    Protected Overrides ReadOnly Property Direction As Integer
        Get
            Return -1
        End Get
    End Property
End Class

''' <summary>
''' MatchSeqPattern(value; pattern column; table[; result column]): the rows are tried in their
''' order and the first whose pattern (a regular expression) matches the value gives its result
''' column (or the pattern); "" when none matches.
''' </summary>
Public Class MatchSeqPattern_Imp
    Inherits ReportTable_Imp
    Public Sub New(ByVal tables As List(Of DataTable))
        MyBase.New(tables)
    End Sub
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 3, 4, "MatchSeqPattern accept 3 or 4 parameters: the value, the pattern column, the table and optionally the result column")
            Dim dt As DataTable = GetTable(parameters(2)), pat As DataColumn = GetColumn(dt, parameters(1))
            Dim res As DataColumn = If(parameters.Length = 4, GetColumn(dt, parameters(3)), pat), value As String = UdfArgs.AsText(parameters(0))
            Dim row = dt.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) DNz(r(pat), String.Empty).Trim <> String.Empty AndAlso value.MatchesRegExp(DNz(r(pat), String.Empty).Trim, True))
            Return If(row Is Nothing, String.Empty, row(res))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>
''' GetImg(file): the bytes of an image file for an image tag; a leading "My Documents" or a
''' relative path is under FileRepository.RootFolder (as the Images user table reads them).
''' Nothing (no image) when the file is missing.
''' </summary>
Public Class GetImg_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 1, "GetImg accept one parameter: the image file")
            If TypeOf parameters(0) Is Byte() Then Return parameters(0)
            Dim f As String = Regex.Replace(UdfArgs.AsText(parameters(0)).Trim, "^My Documents", FileRepository.RootFolder, RegexOptions.IgnoreCase)
            If f = String.Empty Then Return Nothing
            If Not IO.Path.IsPathRooted(f) Then f = IO.Path.Combine(FileRepository.RootFolder, f)
            If Not IO.File.Exists(f) Then Return Nothing
            Return IO.File.ReadAllBytes(f)
        Catch ex As Exception
            TextLogger.Log(ex)
            Return Nothing
        End Try
    End Function
End Class

''' <summary>GetBarCode(value; profile): the value encoded by the barcode profile (BAR) as PNG bytes for an image tag; Nothing for an empty value.</summary>
Public Class GetBarCode_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 2, 2, "GetBarCode accept 2 parameters: the value and the barcode profile")
            Dim profile As BarCode.BARInfo = Nothing
            If Not BarCode.BARInfoList.ContainsCode(UdfArgs.AsText(parameters(1)).Trim, profile) Then Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("Barcode profile {0} does not exist"), parameters(1)))
            Using pic As Drawing.Image = profile.Encode(UdfArgs.AsText(parameters(0)), True)
                If pic Is Nothing Then Return Nothing
                Using ms As New IO.MemoryStream
                    pic.Save(ms, Drawing.Imaging.ImageFormat.Png)
                    Return ms.ToArray
                End Using
            End Using
        Catch ex As Exception
            TextLogger.Log(ex)
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' PriceBook(book; date; selection 1; selection 2; selection 3; quantity[; extended]): the unit
''' rate of the tier the quantity falls in, in the newest usable price book whose selections match
''' (PBKInfo.GetBestPrice); extended (1, True, Y) gives the extended rate.
''' </summary>
Public Class PriceBook_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 6, 7, Me.GetType.Name.Replace("_Imp", "") & " accept 6 or 7 parameters: price book, date, selection 1 to 3, quantity and optionally extended")
            Dim a = parameters.Select(Function(p) UdfArgs.AsText(p).Trim).ToArray
            Return Calculate(a(0), New SmartDate(UdfArgs.AsDate(parameters(1))), a(2), a(3), a(4), New SmartFloat(a(5)).Float, parameters.Length = 7 AndAlso a(6).MatchesRegExp("^(1|true|y|yes)$", True))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    Protected Overridable Function Calculate(ByVal book As String, ByVal d As SmartDate, ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal qty As Decimal, ByVal ext As Boolean) As Decimal
        Return PB.PBKInfo.GetBestPrice(book, d, s1, s2, s3, qty, ext)
    End Function
End Class

''' <summary>ProgressiveProduct(same parameters as PriceBook): the quantity charged tier by tier (PBKInfo.GetProgressiveProduct).</summary>
Public Class ProgressiveProduct_Imp
    Inherits PriceBook_Imp
    Protected Overrides Function Calculate(ByVal book As String, ByVal d As SmartDate, ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal qty As Decimal, ByVal ext As Boolean) As Decimal
        Return PB.PBKInfo.GetProgressiveProduct(book, d, s1, s2, s3, qty, ext)
    End Function
End Class

''' <summary>
''' NextSeqNo(numbering id[, type]): the next code of a numbering template (TPL, its keys with
''' {0:000...} for the number), e.g. INV{0:0000} with counter 41 gives INV0042. It only reads
''' the counter; a report may be calculated many times.
''' </summary>
Public Class NextSeqNo_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 2, "NextSeqNo accept 1 or 2 parameters: the numbering template id and optionally its type")
            Dim id As String = UdfArgs.AsText(parameters(0)).Trim, tp As String = If(parameters.Length = 2, UdfArgs.AsText(parameters(1)).Trim, Nothing)
            Dim tpl = TPLInfoList.GetTPLInfoList.FirstOrDefault(Function(t) t.TplId.Equals(id, StringComparison.OrdinalIgnoreCase) AndAlso (tp Is Nothing OrElse t.TplType = tp))
            If tpl Is Nothing Then Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("Numbering template {0} does not exist"), id))
            Return tpl.GetNextID()
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>DAG(group): True when the user may see records of the data access group.</summary>
Public Class DAG_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 1, "DAG accept one parameter: the data access group")
            Return velvatix.UsrMan.DAG.CanAccess(UdfArgs.AsText(parameters(0)))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>Permission(id): True when the user is granted the permission (e.g. velvatix.BO.LA.J.Post).</summary>
Public Class Permission_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 1, "Permission accept one parameter: the permission id")
            Return velvatix.UsrMan.Permission.isPermited(UdfArgs.AsText(parameters(0)))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>RunAs(): the user the report runs as; RunAs(users): True when that user is one of the codes (joined by "||" or ";").</summary>
Public Class RunAs_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 0, 1, "RunAs accept no parameter or the user codes")
            Dim user As String = Context.velvatixContext.CurrentUserCode.Trim
            If parameters Is Nothing OrElse parameters.Length = 0 Then Return user
            Return UdfArgs.AsText(parameters(0)).Split({"||", ";"}, StringSplitOptions.RemoveEmptyEntries).Any(Function(u) u.Trim.Equals(user, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>Setting(id; key[; default]): a value of a setting group of the entity (Apps.Setting).</summary>
Public Class Setting_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 2, 3, "Setting accept 2 or 3 parameters: setting id, key and optionally the default")
            Return Apps.Setting.GetCurrentSettingOf(UdfArgs.AsText(parameters(0)).Trim).GetValueByKey(UdfArgs.AsText(parameters(1)).Trim.ToLower, If(parameters.Length = 3, UdfArgs.AsText(parameters(2)), String.Empty))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>
''' STR2VAL(text[; thousand separator[; decimal separator]]): the number in a text, the reverse of
''' SValue; without separators the text is read as SmartFloat reads it.
''' </summary>
Public Class STR2VAL_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 3, "STR2VAL accept 1 to 3 parameters: the text, optionally the thousand and the decimal separator")
            Dim s As String = UdfArgs.AsText(parameters(0)).Trim
            If parameters.Length = 1 Then Return New SmartFloat(s).Float
            s = s.Replace(UdfArgs.AsText(parameters(1)), String.Empty)
            If parameters.Length = 3 Then s = s.Replace(UdfArgs.AsText(parameters(2)), ".")
            Return Decimal.Parse(s.Replace(" ", String.Empty), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>
''' LunaDate(date[; format]): the date in the lunar calendar, day, month and year as {0}, {1}, {2}
''' of the format (by default {0:00}/{1:00}/{2}); a leap month keeps its month number.
''' </summary>
Public Class LunaDate_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 2, "LunaDate accept one or two parameters: the date and optionally the format")
            Dim d As Date = UdfArgs.AsDate(parameters(0)), cal As New Globalization.ChineseLunisolarCalendar
            Dim y As Integer = cal.GetYear(d), m As Integer = cal.GetMonth(d), leap As Integer = cal.GetLeapMonth(y)
            If leap > 0 AndAlso m >= leap Then m -= 1
            Return String.Format(If(parameters.Length = 2, UdfArgs.AsText(parameters(1)), "{0:00}/{1:00}/{2}"), cal.GetDayOfMonth(d), m, y)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>SConv(base amount; conversion code[; period]): the base amount in the code's currency at its rate of the period (the current one by default), the reverse of Conv2BA.</summary>
Public Class SConv_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 2, 3, "SConv accept 2 or 3 parameters: the base amount, the conversion code and optionally the period")
            Dim sp As SmartPeriod = If(parameters.Length = 3, New SmartPeriod(UdfArgs.AsText(parameters(2))), SmartPeriod.CurrentPeriod)
            Dim cv = LA.CVInfoList.GetConverter(UdfArgs.AsText(parameters(1)), sp, String.Empty)
            Return cv.Convert2OtherAmount(New SmartFloat(UdfArgs.AsText(parameters(0))).Float, cv.DefaultRate)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>
''' HSBC(value[; length]): a field of a bank batch file: marks removed, only the characters banks
''' take (letters, digits, single spaces and / - ? : ( ) . , ' +), cut to the length; a number with 2 decimals.
''' </summary>
Public Class HSBCFormat_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 2, "HSBC accept one or two parameters: the value and optionally the maximum length")
            Dim s As String
            If TypeOf parameters(0) Is Double OrElse TypeOf parameters(0) Is Decimal Then
                s = Convert.ToDecimal(parameters(0)).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            Else
                s = Regex.Replace(Regex.Replace(StrUtilities.Uni2Eng(UdfArgs.AsText(parameters(0))), "[^A-Za-z0-9 /\-?:().,'+]", String.Empty), " {2,}", " ").Trim
            End If
            If parameters.Length = 2 Then s = s.Substring(0, Math.Min(s.Length, CInt(New SmartFloat(UdfArgs.AsText(parameters(1))).Float)))
            Return s.TrimEnd
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>Vni2Uni(text): VNI-encoded Vietnamese text as Unicode.</summary>
Public Class Vni2Uni_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 1, "Vni2Uni accept only one parameter")
            Return StrUtilities.Vni2Uni(UdfArgs.AsText(parameters(0)))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>Read_VNI(number; currency; sub currency): Read_VN for VNI fonts, the currencies given and the words returned in VNI.</summary>
Public Class Read_VNI_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 3, 3, "Read_VNI accept 3 parameters: number, currency and sub currency")
            Dim p = parameters.Select(Function(v, i) If(i = 0, v, StrUtilities.Vni2Uni(UdfArgs.AsText(v)))).ToArray
            Return StrUtilities.Uni2Vni(New Read_VN_Imp().Evaluate(p))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

Public Class VISION_VELSARIA_EB : Inherits TT_VELSARIA_EB
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class NextSeqNo : Inherits XlsUdf(Of NextSeqNo_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class PriceBook : Inherits XlsUdf(Of PriceBook_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class ProgressiveProduct : Inherits XlsUdf(Of ProgressiveProduct_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class SConv : Inherits XlsUdf(Of SConv_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class Read_VNI : Inherits XlsUdf(Of Read_VNI_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class Vni2Uni : Inherits XlsUdf(Of Vni2Uni_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
