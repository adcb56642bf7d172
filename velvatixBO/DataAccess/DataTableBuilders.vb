Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports velvatix.Helper

''' <summary>
''' Business objects built from imported or queried tables. Columns are named like the
''' properties they fill (JrnalType, OrderRef, ...); a column that names no writable property is
''' left out.
''' </summary>
Partial Public Module DataTableExtensions

    ''' <summary>Column name to index, ignoring case.</summary>
    <Extension()>
    Public Function MyColumns(ByVal dt As DataTable) As Dictionary(Of String, Integer)
        Dim d As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataColumn In dt.Columns
            If Not d.ContainsKey(c.ColumnName) Then d.Add(c.ColumnName, c.Ordinal)
        Next
        Return d
    End Function

    <Extension()>
    Public Function MyColumnHeaders(ByVal dt As DataTable) As Dictionary(Of String, Integer)
        Return MyColumns(dt)
    End Function

    ''' <summary>Sets each writable property named by a column to the row's value (null values are skipped).</summary>
    Private Sub FillFromRow(ByVal obj As Object, ByVal row As DataRow)
        Dim props = obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
        For Each c As DataColumn In row.Table.Columns
            Dim p As PropertyInfo = props.FirstOrDefault(Function(x) x.Name.Equals(c.ColumnName, StringComparison.OrdinalIgnoreCase) AndAlso x.GetSetMethod IsNot Nothing AndAlso x.GetIndexParameters.Length = 0)
            If p Is Nothing OrElse Convert.IsDBNull(row(c)) Then Continue For
            Try
                CallByName(obj, p.Name, CallType.Let, row(c))
            Catch ex As Exception
                ExceptionThower.BusinessRuleStop("{0} = {1}: {2}", c.ColumnName, row(c), If(ex.InnerException, ex).Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' One header per value of joinCol: the stored one when it exists (if iuMode allows "u"pdate),
    ''' else a new one (if iuMode allows "i"nsert), filled from the first row of that value.
    ''' </summary>
    Private Function BuildHeaders(Of T)(ByVal dt As DataTable, ByVal joinCol As String, ByVal exists As Func(Of String, Boolean), ByVal getBO As Func(Of String, T), ByVal newBO As Func(Of String, DataRow, T), Optional ByVal iuMode As String = "iu") As Dictionary(Of String, T)
        Dim d As New Dictionary(Of String, T)
        If dt Is Nothing Then Return d
        If Not dt.Columns.Contains(joinCol) Then ExceptionThower.BusinessRuleStop("Column {0} is missing", joinCol)
        iuMode = If(iuMode, "iu").ToLower
        For Each row As DataRow In dt.Rows
            Dim key As String = StrUtilities.DNz(row(joinCol), String.Empty).Trim
            If key = String.Empty OrElse d.ContainsKey(key) Then Continue For
            Dim found As Boolean = exists(key)
            If found AndAlso Not iuMode.Contains("u") OrElse Not found AndAlso Not iuMode.Contains("i") Then Continue For
            Dim bo As T = If(found, getBO(key), newBO(key, row))
            FillFromRow(bo, row)
            d.Add(key, bo)
        Next
        Return d
    End Function

    <Extension()>
    Public Function Build_WOs(ByVal dt As DataTable, ByVal joinCol As String, ByVal iuMode As String) As Dictionary(Of String, EAM.WO)
        Return BuildHeaders(dt, joinCol, AddressOf EAM.WO.Exists, AddressOf EAM.WO.GetWO, Function(k, r) EAM.WO.NewWO(k), iuMode)
    End Function

    <Extension()>
    Public Function Build_EAHs(ByVal dt As DataTable, ByVal joinCol As String) As Dictionary(Of String, HR.EAH)
        Return BuildHeaders(dt, joinCol, AddressOf HR.EAH.Exists, AddressOf HR.EAH.GetEAH, Function(k, r) HR.EAH.NewEAH(k))
    End Function

    ''' <summary>A new order takes its transaction type from column TransType.</summary>
    <Extension()>
    Public Function Build_POHs(ByVal dt As DataTable, ByVal joinCol As String) As Dictionary(Of String, PO.POH)
        Return BuildHeaders(dt, joinCol, Function(k) PO.POH.Exists(k), AddressOf PO.POH.GetPOH,
                            Function(k, r) PO.POH.NewPOH(If(r.Table.Columns.Contains("TransType"), StrUtilities.DNz(r("TransType"), String.Empty).Trim, String.Empty)))
    End Function

    <Extension()>
    Public Function Build_PRHs(ByVal dt As DataTable, ByVal joinCol As String) As Dictionary(Of String, PO.PRH)
        Return BuildHeaders(dt, joinCol, AddressOf PO.PRH.Exists, AddressOf PO.PRH.GetPRH, Function(k, r) PO.PRH.NewPRH(k))
    End Function

    <Extension()>
    Public Function Build_RQHs(ByVal dt As DataTable, ByVal joinCol As String) As Dictionary(Of String, PO.RQH)
        Return BuildHeaders(dt, joinCol, AddressOf PO.RQH.Exists, AddressOf PO.RQH.GetRQH, Function(k, r) PO.RQH.NewRQH(k))
    End Function

    ''' <summary>
    ''' Columns may also be named as the ledger names them (ACCNT_CODE for AccntCode, as the
    ''' allocation queries over the ledger give them); a field the table lacks is read as empty.
    ''' The caller's table is left as it is.
    ''' </summary>
    <Extension()>
    Public Function Build_JILines(ByVal dt As DataTable, ByVal SuppressValidation As Boolean) As List(Of LA.JILine)
        dt = dt.Copy
        For Each n In GetType(LA.JILine).GetProperties.Select(Function(p) p.Name).Concat({"IMPORT_KEY"}).Distinct
            Dim c = dt.Columns.Cast(Of DataColumn).FirstOrDefault(Function(x) x.ColumnName.Replace("_", "").Equals(n.Replace("_", ""), StringComparison.OrdinalIgnoreCase))
            If c Is Nothing Then dt.Columns.Add(n) Else c.ColumnName = n
        Next
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) LA.JILine.GetJILine(r, SuppressValidation)).ToList
    End Function

    <Extension()>
    Public Function Build_ARJILines(ByVal dt As DataTable, ByVal SuppressValidation As Boolean) As List(Of RE.ARJILine)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) RE.ARJILine.GetJILine(r, SuppressValidation)).ToList
    End Function

    ''' <summary>Each row is read as a movement line element (columns = attributes), as the XML import does.</summary>
    <Extension()>
    Public Function Build_MILines(ByVal dt As DataTable, ByVal SuppressValidation As Boolean) As List(Of PI.MILine)
        Dim l As New List(Of PI.MILine)
        For Each r As DataRow In dt.Rows
            Dim e As New XElement("row", From c As DataColumn In dt.Columns Where Not Convert.IsDBNull(r(c))
                                         Select New XAttribute(XmlConvert.EncodeName(c.ColumnName), StrUtilities.DNz(r(c), String.Empty)))
            Using rd As XmlReader = e.CreateReader
                rd.MoveToContent()
                l.Add(PI.MILine.GetMILine(rd))
            End Using
        Next
        Return l
    End Function

    <Extension()>
    Public Function Build_ALVAS_Lines(ByVal dt As DataTable) As List(Of LA.ALVAS)
        Dim l As New List(Of LA.ALVAS)
        For Each r As DataRow In dt.Rows
            Dim a = DirectCast(Activator.CreateInstance(GetType(LA.ALVAS), True), LA.ALVAS)
            FillFromRow(a, r)
            l.Add(a)
        Next
        Return l
    End Function

    ''' <summary>One timesheet per EmplCode for the period, a line per row.</summary>
    <Extension()>
    Public Function Build_TSMs(ByVal dt As DataTable, ByVal pPeriod As String) As Dictionary(Of String, HR.TSMs)
        Dim d As New Dictionary(Of String, HR.TSMs)
        If dt Is Nothing Then Return d
        If Not dt.Columns.Contains("EmplCode") Then ExceptionThower.BusinessRuleStop("Column {0} is missing", "EmplCode")
        For Each r As DataRow In dt.Rows
            Dim empl As String = StrUtilities.DNz(r("EmplCode"), String.Empty).Trim
            If empl = String.Empty Then Continue For
            If Not d.ContainsKey(empl) Then d.Add(empl, HR.TSMs.NewTSMs(empl, pPeriod))
            Dim line As HR.TSM = HR.TSM.NewTSM(0)
            FillFromRow(line, r)
            d(empl).AddNewLine(line)
        Next
        Return d
    End Function

    ''' <summary>
    ''' A receipient per row (columns KeyCols, Name, Email, P1...P20, others as extended
    ''' parameters); fields the row leaves empty take the sample's literal values. Rows whose keys
    ''' are in sentKeys (already mailed) are left out.
    ''' </summary>
    <Extension()>
    Public Function Build_Receipients(ByVal dt As DataTable, ByVal sentKeys As List(Of String), ByVal sample As Mail.Receipient) As Mail.MaillingList
        Dim result As New Mail.MaillingList
        Dim fields = GetType(Mail.Receipient).GetProperties.Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite).ToList
        For Each r As DataRow In dt.Rows
            Dim dic = dt.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) StrUtilities.DNz(r(c), String.Empty).Trim)
            Dim rc As Mail.Receipient = Mail.Receipient.NewReceipient(dic)
            If sample IsNot Nothing Then
                For Each p In fields
                    If String.IsNullOrEmpty(CStr(p.GetValue(rc, Nothing))) Then p.SetValue(rc, p.GetValue(sample, Nothing), Nothing)
                Next
            End If
            If sentKeys IsNot Nothing AndAlso rc.KeyCols <> String.Empty AndAlso sentKeys.Contains(rc.KeyCols) Then Continue For
            result.Add(rc)
        Next
        Return result
    End Function

End Module
