' Stand-in for GenericParsing (not served): GenericParserAdapter reads a comma-separated file into a DataTable with TextFieldParser.
Imports Microsoft.VisualBasic.FileIO

Namespace GenericParsing
    Public Class GenericParserAdapter
        Implements IDisposable

        Private ReadOnly _parser As TextFieldParser
        Public Property FirstRowHasHeader As Boolean
        Public Property TrimResults As Boolean

        Public Sub New(fileName As String)
            _parser = New TextFieldParser(fileName) With {.TextFieldType = FieldType.Delimited, .HasFieldsEnclosedInQuotes = True}
            _parser.SetDelimiters(",")
        End Sub

        ''' <summary>Columns are named by the header row, or Column1, Column2, ... (also for empty or repeated header names and for extra fields).</summary>
        Public Function GetDataTable() As DataTable
            Dim dt As New DataTable
            _parser.TrimWhiteSpace = TrimResults
            Dim first = True
            Do While Not _parser.EndOfData
                Dim fields = _parser.ReadFields()
                If fields Is Nothing Then Continue Do
                If first AndAlso FirstRowHasHeader Then
                    For Each name In fields
                        AddColumn(dt, name)
                    Next
                Else
                    Do While dt.Columns.Count < fields.Length
                        AddColumn(dt, Nothing)
                    Loop
                    dt.Rows.Add(fields)
                End If
                first = False
            Loop
            Return dt
        End Function

        Private Shared Sub AddColumn(dt As DataTable, name As String)
            If String.IsNullOrEmpty(name) OrElse dt.Columns.Contains(name) Then name = "Column" & (dt.Columns.Count + 1)
            dt.Columns.Add(name, GetType(String))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _parser.Dispose()
        End Sub
    End Class
End Namespace
