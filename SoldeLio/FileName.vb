''' <summary>The add-in's file-name prompts.</summary>
Public Class FileName
    ''' <summary>Asks where to save a file of this type (e.g. "PDF file", "*.pdf"); "" when the user cancels.</summary>
    Public Shared Function AskSaveAsFileName(fileType As String, pattern As String, title As String, defaultName As String) As String
        Using dlg As New SaveFileDialog With {.Filter = String.Format("{0} ({1})|{1}", fileType, pattern), .Title = title, .FileName = defaultName}
            Return If(dlg.ShowDialog() = DialogResult.OK, dlg.FileName, "")
        End Using
    End Function
End Class
