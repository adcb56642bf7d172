Imports FlexCel.Core, FlexCel.XlsAdapter, FlexCel.Render
Imports velvatix.Helper

''' <summary>
''' Renders a workbook, or one of its named ranges, to HTML with FlexCel. The output goes to a
''' timestamped file that is read back as text and then deleted. Both methods switch to the range's
''' sheet and put the original active sheet back afterwards.
''' </summary>
Public Class Xls2Htm
      Private _xls As XlsFile
      Private _templateID As String = String.Empty
      Public Sub New(ByVal pXls As XlsFile, ByVal pTemplateID As String)
          _xls = pXls
          _templateID = Nz(pTemplateID, ShortFileName(pXls.ActiveFileName, True))
      End Sub
      Public Function BuildHtmlForm(ByVal theRange As String) As String
          If _xls Is Nothing Then
              Return String.Empty
          End If
          ' Saved because a named range switches the active sheet; it is restored after the
          ' export.
          Dim curSheet As Integer = _xls.ActiveSheet
          'skicka med theRange till filnamn
          Dim exportFile As String = FlexcelRepository.GetReportHtmFileNameWithTimeStamp(_templateID & theRange)
          Using form As New FlexCelHtmlExport(_xls, True)
          form.AllowOverwritingFiles = True
          form.IgnoreSharingViolations = True
          form.HtmlVersion = THtmlVersion.Html_5
          form.EmbedImages = True
          ' The print range is narrowed only when the name exists in the workbook. Otherwise
          ' Export runs with the exporter's default range settings.
          If Not String.IsNullOrEmpty(theRange) AndAlso _xls.GetNames.Contains(theRange) Then
              Dim tnr As TXlsNamedRange = _xls.GetNamedRange(theRange, 0)
              _xls.ActiveSheet = tnr.SheetIndex
              form.PrintRangeTop = tnr.Top
              form.PrintRangeBottom = tnr.Bottom
              form.PrintRangeLeft = tnr.Left
              form.PrintRangeRight = tnr.Right
              form.Export(exportFile, FlexcelRepository.GetReportImageFolder)
          Else
              form.Export(exportFile, FlexcelRepository.GetReportImageFolder)
          End If
          End Using
          _xls.ActiveSheet = curSheet
          ' The whole file is read into the returned string before the file is deleted.
          Dim ret As String = My.Computer.FileSystem.ReadAllText(exportFile)
          My.Computer.FileSystem.DeleteFile(exportFile)
          Return ret
      End Function

      ''' <summary>
      ''' Exports only the named range as an HTML body fragment. It returns an empty string when
      ''' there is no workbook, no range name, or the name is not found.
      ''' </summary>
      Public Function ReadRangeTo_HtmlText(ByVal theRange As String) As String
          If _xls Is Nothing Then
              Return String.Empty
          End If
          Dim ret As String = String.Empty
          If Not String.IsNullOrEmpty(theRange) AndAlso _xls.GetNames.Contains(theRange) Then
              Dim tnr As TXlsNamedRange = _xls.GetNamedRange(theRange, 0)
              Dim curSheet As Integer = _xls.ActiveSheet
              _xls.ActiveSheet = tnr.SheetIndex
              'build partial exportState
              Dim pes As New TPartialExportState(Nothing, Nothing)
              Using exp As New FlexCelHtmlExport(_xls, True)
                  exp.PrintRangeTop = tnr.Top
                  exp.PrintRangeBottom = tnr.Bottom
                  exp.PrintRangeLeft = tnr.Left
                  exp.PrintRangeRight = tnr.Right
                  exp.HtmlVersion = THtmlVersion.Html_5
                  exp.EmbedImages = True
                  Dim htmFile As String = FlexcelRepository.GetReportHtmFileNameWithTimeStamp(String.Format("{0}_{1}", _templateID, theRange))
                  exp.PartialExportAdd(pes, _templateID, Nothing, False)

                  Using tw As IO.TextWriter = New IO.StreamWriter(htmFile)
                      ' Index 1 picks the first, and only, entry added to pes. The writer is
                      ' closed by Using before the file is read back, so the content is complete
                      ' on disk.
                      pes.SaveBody(tw, 1, Nothing)
                  End Using
                  ret = My.Computer.FileSystem.ReadAllText(htmFile)
                  My.Computer.FileSystem.DeleteFile(htmFile)
              End Using
              ' Puts back the sheet that was active before the range's sheet was selected.
              _xls.ActiveSheet = curSheet
          End If
          Return ret
      End Function
  End Class
