' Stand-in for FlexCel (TMS, not served here): FlexCel.Render / FlexCel.Pdf, plain PDF and HTML writers of the cell texts of a sheet.
Imports System.IO
Imports System.Net
Imports System.Text
Imports FlexCel.Core

Namespace FlexCel.Render

    Public Enum THtmlVersion
        Html_5 = 3
    End Enum

    Friend Module SheetArea
        ''' <summary>The print range given (0 = not set) or else the used cells of the active sheet.</summary>
        Friend Function Area(xls As ExcelFile, top As Integer, left As Integer, bottom As Integer, right As Integer) As TXlsCellRange
            Dim b = If(bottom > 0, bottom, xls.RowCount)
            Dim r = right
            If r <= 0 Then
                For row = 1 To b
                    r = Math.Max(r, xls.ColFromIndex(row, xls.ColCountInRow(row)))
                Next
            End If
            Return New TXlsCellRange(Math.Max(top, 1), Math.Max(left, 1), b, r)
        End Function
    End Module

    ''' <summary>Writes a PDF: each visible sheet's cell texts as lines of a fixed-width font (60 lines a page). Layout, fonts and images are not rendered.</summary>
    Public Class FlexCelPdfExport
        Private _out As Stream
        Private ReadOnly _pages As New List(Of List(Of String))

        Public Property Workbook As ExcelFile
        Public Property AllowOverwritingFiles As Boolean
        Public ReadOnly Property Properties As New FlexCel.Pdf.TPdfProperties
        Public Property PrintRangeTop As Integer
        Public Property PrintRangeLeft As Integer
        Public Property PrintRangeBottom As Integer
        Public Property PrintRangeRight As Integer
        ' Content streams are written uncompressed; inert.
        Public Property Compress As Boolean

        Public Sub BeginExport(outStream As Stream)
            _out = outStream
            _pages.Clear()
        End Sub

        ''' <summary>
        ''' Both arguments are ignored here, so the pages of every visible sheet simply follow one
        ''' another. In the library, True for the first argument restarts page numbering at each
        ''' sheet.
        ''' </summary>
        Public Sub ExportAllVisibleSheets(resetPageNumberOnEachSheet As Boolean, pdfFileName As String)
            Dim keep = Workbook.ActiveSheet
            For s = 1 To Workbook.SheetCount
                Workbook.ActiveSheet = s
                If Workbook.SheetVisible <> TXlsSheetVisible.Visible Then Continue For
                Dim lines = TextLines(Area(Workbook, PrintRangeTop, PrintRangeLeft, PrintRangeBottom, PrintRangeRight))
                For i = 0 To Math.Max(lines.Count - 1, 0) Step 60
                    _pages.Add(lines.Skip(i).Take(60).ToList())
                Next
            Next
            Workbook.ActiveSheet = keep
        End Sub

        ' Visible rows as text, columns padded to their widest text (at most 40).
        Private Function TextLines(a As TXlsCellRange) As List(Of String)
            Dim rows As New List(Of String())
            For r = a.Top To a.Bottom
                If Workbook.GetRowHidden(Workbook.ActiveSheet, r) Then Continue For
                Dim row = r
                rows.Add(Enumerable.Range(a.Left, Math.Max(a.ColCount, 0)).Select(Function(c) Workbook.GetStringFromCell(row, c).Value.Replace(vbLf, " ")).ToArray())
            Next
            Dim widths = Enumerable.Range(0, Math.Max(a.ColCount, 0)).Select(Function(i) Math.Min(40, rows.Select(Function(x) x(i).Length).DefaultIfEmpty(0).Max())).ToArray()
            Return rows.Select(Function(x) String.Join("  ", x.Select(Function(t, i) If(t.Length > widths(i), t.Substring(0, widths(i)), t.PadRight(widths(i))))).TrimEnd()).ToList()
        End Function

        Private Shared Function PdfText(s As String) As String
            Dim sb As New StringBuilder
            For Each ch In s
                If ch = "\"c OrElse ch = "("c OrElse ch = ")"c Then
                    sb.Append("\"c).Append(ch)
                ElseIf AscW(ch) < 32 Then
                    sb.Append(" "c)
                ElseIf AscW(ch) > 255 Then
                    sb.Append("?"c)
                Else
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString()
        End Function

        Public Sub EndExport()
            If _pages.Count = 0 Then _pages.Add(New List(Of String))
            Dim objs As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                String.Format("<< /Type /Pages /Kids [{0}] /Count {1} >>", String.Join(" ", _pages.Select(Function(p, i) (5 + 2 * i) & " 0 R")), _pages.Count),
                "<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>",
                String.Format("<< /Title ({0}) /Author ({1}) /Creator ({2}) >>", PdfText(If(Properties.Title, "")), PdfText(If(Properties.Author, "")), PdfText(If(Properties.Creator, "")))}
            For i = 0 To _pages.Count - 1
                objs.Add(String.Format("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents {0} 0 R >>", 6 + 2 * i))
                Dim content = "BT /F1 9 Tf 12 TL 36 800 Td" & String.Concat(_pages(i).Select(Function(l) " (" & PdfText(l) & ") Tj T*")) & " ET"
                objs.Add(String.Format("<< /Length {0} >>{1}stream{1}{2}{1}endstream", content.Length, vbLf, content))
            Next
            Dim latin1 = Encoding.GetEncoding(28591)
            Dim ms As New MemoryStream()
            Dim offsets As New List(Of Long)
            Dim put = Sub(t As String)
                          Dim b = latin1.GetBytes(t)
                          ms.Write(b, 0, b.Length)
                      End Sub
            put("%PDF-1.4" & vbLf)
            For i = 0 To objs.Count - 1
                offsets.Add(ms.Length)
                put(String.Format("{0} 0 obj{1}{2}{1}endobj{1}", i + 1, vbLf, objs(i)))
            Next
            Dim xref = ms.Length
            put(String.Format("xref{0}0 {1}{0}0000000000 65535 f {0}", vbLf, objs.Count + 1))
            For Each o In offsets
                put(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            put(String.Format("trailer{0}<< /Size {1} /Root 1 0 R /Info 4 0 R >>{0}startxref{0}{2}{0}%%EOF{0}", vbLf, objs.Count + 1, xref))
            ms.WriteTo(_out)
        End Sub
    End Class

    ''' <summary>Writes the active sheet (or the print range) as an HTML table: texts, merged cells, bold, fill colour, alignment and links. Images are not exported.</summary>
    Public Class FlexCelHtmlExport
        Implements IDisposable
        Private ReadOnly _xls As ExcelFile

        Public Property AllowOverwritingFiles As Boolean
        ' Inert: files are written at once.
        Public Property IgnoreSharingViolations As Boolean
        ''' <summary>
        ''' Whatever this is set to, Export always writes an HTML5 document, whereas the library
        ''' writes markup for the chosen HTML version.
        ''' </summary>
        Public Property HtmlVersion As THtmlVersion = THtmlVersion.Html_5
        ' Inert: no images are written.
        Public Property EmbedImages As Boolean
        Public Property PrintRangeTop As Integer
        Public Property PrintRangeLeft As Integer
        Public Property PrintRangeBottom As Integer
        Public Property PrintRangeRight As Integer

        Public Sub New(xls As ExcelFile, allowOverwritingFiles As Boolean)
            _xls = xls
            Me.AllowOverwritingFiles = allowOverwritingFiles
        End Sub

        Public Sub Export(htmlFileName As String, imagesFolder As String)
            If File.Exists(htmlFileName) AndAlso Not AllowOverwritingFiles Then Throw New IOException(String.Format("File ""{0}"" already exists.", htmlFileName))
            File.WriteAllText(htmlFileName, "<!DOCTYPE html>" & vbLf & "<html><head><meta charset=""utf-8""><title>" & WebUtility.HtmlEncode(_xls.SheetName) & "</title></head>" & vbLf &
                              "<body>" & vbLf & Table() & "</body></html>" & vbLf, New UTF8Encoding(False))
        End Sub

        ''' <summary>
        ''' Only the table of the active sheet is added, and the file name, the image path and
        ''' exportAllVisibleSheets are ignored. In the library, True for the last argument adds
        ''' every visible sheet.
        ''' </summary>
        Public Sub PartialExportAdd(exportState As TPartialExportState, htmlFileName As String, relativeImagePath As String, exportAllVisibleSheets As Boolean)
            exportState.Tables.Add(Table())
        End Sub

        Friend Function Table() As String
            Dim a = Area(_xls, PrintRangeTop, PrintRangeLeft, PrintRangeBottom, PrintRangeRight)
            Dim covered As New HashSet(Of Long)
            Dim sb As New StringBuilder("<table style=""border-collapse:collapse"">" & vbLf)
            For r = a.Top To a.Bottom
                If _xls.GetRowHidden(_xls.ActiveSheet, r) Then Continue For
                sb.Append("<tr>")
                For c = a.Left To a.Right
                    If covered.Contains(r * 100000L + c) Then Continue For
                    Dim m = _xls.CellMergedBounds(r, c)
                    For rr = r To Math.Min(m.Bottom, a.Bottom)
                        For cc = c To Math.Min(m.Right, a.Right)
                            covered.Add(rr * 100000L + cc)
                        Next
                    Next
                    Dim f = _xls.GetCellVisibleFormatDef(r, c)
                    Dim style As New StringBuilder
                    If (f.Font.Style And TFlxFontStyles.Bold) <> 0 Then style.Append("font-weight:bold;")
                    If f.FillPattern.Pattern = TFlxPatternStyle.Solid Then style.Append("background-color:" & THtmlColors.GetColor(f.FillPattern.FgColor.ToColor(_xls)) & ";")
                    If f.HAlignment = THFlxAlignment.center OrElse f.HAlignment = THFlxAlignment.right Then style.Append("text-align:" & f.HAlignment.ToString() & ";")
                    sb.Append("<td")
                    If m.Right > c Then sb.Append(" colspan=""" & (Math.Min(m.Right, a.Right) - c + 1) & """")
                    If m.Bottom > r Then sb.Append(" rowspan=""" & (Math.Min(m.Bottom, a.Bottom) - r + 1) & """")
                    If style.Length > 0 Then sb.Append(" style=""" & style.ToString() & """")
                    Dim text = WebUtility.HtmlEncode(_xls.GetStringFromCell(r, c).Value)
                    Dim cell = _xls.CellAt(_xls.ActiveSheet, r, c, False)
                    If cell IsNot Nothing AndAlso cell.Hyperlink IsNot Nothing Then text = "<a href=""" & WebUtility.HtmlEncode(cell.Hyperlink.Address) & """>" & text & "</a>"
                    sb.Append(">").Append(text).Append("</td>")
                Next
                sb.Append("</tr>" & vbLf)
            Next
            Return sb.Append("</table>" & vbLf).ToString()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Tables collected by PartialExportAdd, written as body fragments.</summary>
    Public Class TPartialExportState
        Friend ReadOnly Tables As New List(Of String)

        Public Sub New(cssFolder As String, baseImagePath As String)
        End Sub

        ''' <summary>Writes the sheetNumber-th (1-based) table added.</summary>
        Public Sub SaveBody(html As TextWriter, sheetNumber As Integer, tableCssId As String)
            html.Write(Tables(sheetNumber - 1))
        End Sub
    End Class

End Namespace

Namespace FlexCel.Pdf

    Public Class TPdfProperties
        Public Property Author As String
        Public Property Creator As String
        Public Property Title As String
    End Class

    Public Class TPngInformation
        Friend Sub New()
        End Sub
    End Class

    Public NotInheritable Class TPdfPng
        ''' <summary>Information of a PNG stream; Nothing when the data is not PNG.</summary>
        Public Shared Function GetPngInfo(stream As Stream) As TPngInformation
            Dim sig As Byte() = {137, 80, 78, 71, 13, 10, 26, 10}
            Dim b(7) As Byte
            If stream.Read(b, 0, 8) <> 8 OrElse Not b.SequenceEqual(sig) Then Return Nothing
            Return New TPngInformation()
        End Function
    End Class

End Namespace
