' Renders a FlexCel template with supplied data and reads a DataTable back out of the rendered
' workbook. The three Transform overloads take a single table, a list of tables or a
' SQLBuilder.QD. Each one reads from a named range when one is given, and otherwise from the
' workbook's mapping ranges. When the template defines no mappings, the input data is used
' instead. The resulting table is renamed after the template or the QD id.
Imports System.Collections.Generic
Imports System.Data
Imports PAF.Scripts
Imports QDBO
Imports velvatix.Helper
Imports FlexCel.Core
Imports FlexCel.Render
Imports FlexCel.XlsAdapter



Public Class FlexcelTransformer
    ''' <summary>
    ''' Source -> Template -> Rendered -> Template.Xls.Read (NameRange or MapDef) --> Out Source
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="template"></param>
    ''' <param name="NameRange"></param>
    ''' <returns></returns>
    ''' <remarks>due X collumn can be vary location need correction depends on template</remarks>
    Public Shared Function Transform(source As DataTable, template As String, Optional NameRange As String = "", Optional dic As Dictionary(Of String, String) = Nothing) As DataTable
        ' With no template the input table is returned as it is, without being renamed.
        If String.IsNullOrEmpty(template) Then Return source
        Dim xlsin As XlsFile = Nothing

        Dim lst As New List(Of DataTable)
        lst.Add(source)
        FlexelReporter.CreateReportInMemory(xlsin, lst, template, dic)

        Dim xlsr As ExcelReader = New ExcelReader(xlsin)

        Dim dst As DataTable

        If String.IsNullOrEmpty(NameRange) Then
            ' An empty name makes GetMapFields look across the whole workbook. Zero mapped fields
            ' means there is nothing to read, so the source table itself is returned and is
            ' renamed to the template below.
            If xlsr.GetMapFields("").Count = 0 Then
                dst = source
            Else
                dst = xlsr.ReadMappingRanges("")
            End If

        Else

            dst = xlsr.ReadExcelRange(NameRange)
        End If

        If Not dst Is Nothing Then dst.TableName = template
        Return dst
    End Function
    Public Shared Function Transform(SourceData As List(Of DataTable), template As String, Optional NameRange As String = "", Optional dic As Dictionary(Of String, String) = Nothing) As DataTable
        ' Null or empty input gives a new empty table. With no template, the first table is
        ' returned without being renamed.
        If (SourceData Is Nothing OrElse SourceData.Count = 0) Then Return New DataTable
        If String.IsNullOrEmpty(template) Then Return SourceData(0)
        Dim xlsin As XlsFile = Nothing

        FlexelReporter.CreateReportInMemory(xlsin, SourceData, template, dic)

        Dim xlsr As ExcelReader = New ExcelReader(xlsin)

        Dim dst As DataTable

        If String.IsNullOrEmpty(NameRange) Then
            If xlsr.GetMapFields("").Count = 0 Then
                dst = SourceData(0)
            Else
                dst = xlsr.ReadMappingRanges("")
            End If

        Else

            dst = xlsr.ReadExcelRange(NameRange)
        End If

        If Not dst Is Nothing Then dst.TableName = template
        Return dst
    End Function
    Public Shared Function Transform(_qd As SQLBuilder.QD, Optional NameRange As String = "", Optional dic As Dictionary(Of String, String) = Nothing) As DataTable
        Dim dst As DataTable = Nothing
        ' Without a range name, the QD is extracted directly and no template is rendered.
        If String.IsNullOrEmpty(NameRange) Then
            dst = _qd.Extract("", "")
        Else
            Dim xlsin As XlsFile = Nothing
            ' The QD id serves as the template name, and the range name reaches ReadToDataTable
            ' under the key range.
            FlexelReporter.CreateReportInMemory(xlsin, _qd, _qd.QdId, dic)
            Dim xlsr As ExcelReader = New ExcelReader(xlsin)
            Dim dic1 As New Dictionary(Of String, String)
            dic1.Add("range", NameRange)
            dst = xlsr.ReadToDataTable(dic1)
        End If

        If Not dst Is Nothing Then dst.TableName = _qd.QdId
        Return dst

    End Function
End Class
