' Scans folders for image files and loads each one, including its bytes, into an IMG DataTable.
' LoadFiles takes both folder entries and filter entries from one parameter dictionary. It builds
' the table with BuildImgTable and fills the columns by position, so the column order there and
' the row indexes in LoadFiles must stay in step.
Imports System.Collections.Generic
Imports System.Data
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Public Class ReportImageList

 
    ''' <summary>
    ''' The columns are Code, Lookup, FileName, Path, extension, Img, group1, group2 and group3, and
    ''' LoadFiles writes them by index 0 to 8 in this order.
    ''' </summary>
    Private Shared Function BuildImgTable() As DataTable
        Dim tbl As New DataTable()
        tbl.TableName = "IMG"
        Dim v = New DataColumn("Code", GetType(String))
        Dim cls As DataColumn = New DataColumn("Lookup", GetType(String))
         
        Dim nam As DataColumn = New DataColumn("FileName", GetType(String))
        Dim pth As DataColumn = New DataColumn("Path", GetType(String))
        Dim ext As DataColumn = New DataColumn("extension", GetType(String))
        Dim img As DataColumn = New DataColumn("Img", GetType(Byte()))

        Dim grp1 As DataColumn = New DataColumn("group1", GetType(String))
        Dim grp2 As DataColumn = New DataColumn("group2", GetType(String))
        Dim grp3 As DataColumn = New DataColumn("group3", GetType(String))
        tbl.Columns.Add(v)
        tbl.Columns.Add(cls)
        tbl.Columns.Add(nam)
        tbl.Columns.Add(pth)
        tbl.Columns.Add(ext)
        tbl.Columns.Add(img)

        tbl.Columns.Add(grp1)
        tbl.Columns.Add(grp2)
        tbl.Columns.Add(grp3)

        Return tbl
    End Function
    ''' <summary>
    ''' Params file path -> Substition Value
    ''' </summary>
    ''' <param name="Params"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadFiles(Params As Dictionary(Of String, String)) As DataTable

        Dim dt As DataTable = BuildImgTable()
        ' Every key that starts with filter, in any case, supplies a regex, and a file is kept if
        ' any one of them matches. With no filters, only png, jpg, gif, tiff and bmp endings are
        ' accepted.
        Dim filters As List(Of KeyValuePair(Of String, String)) = Params.Where(Function(itm) _
                                                                       itm.Key.StartsWith("filter", StringComparison.OrdinalIgnoreCase)).ToList
        For Each kpv As KeyValuePair(Of String, String) In Params
            ' Each entry whose key is empty or starts with dir names a folder, which is searched
            ' including subfolders. Folders that do not exist are skipped silently.
            If kpv.Key = String.Empty OrElse kpv.Key.StartsWith("dir", StringComparison.OrdinalIgnoreCase) Then
                ' A leading My Documents, matched in any case, is replaced by the repository root
                ' folder.
                Dim SourceIMGFolder As String = Regex.Replace(kpv.Value, "^My Documents", FileRepository.RootFolder, RegexOptions.IgnoreCase)
                If My.Computer.FileSystem.DirectoryExists(SourceIMGFolder) Then
                    Dim files = My.Computer.FileSystem.GetFiles(SourceIMGFolder, FileIO.SearchOption.SearchAllSubDirectories)

                    For Each fname As String In files
                        Try
                            Dim usefile As Boolean = False
                            '' to apply filters
                            If filters.Count > 0 Then
                                For Each flt In filters
                                    If fname.MatchesRegExp(flt.Value, True) Then
                                        usefile = True
                                        Exit For
                                    End If
                                Next
                            Else
                                If fname.MatchesRegExp("\.png$|\.jpg$|\.gif$|\.tiff$|\.bmp$", True) Then usefile = True
                            End If

                            If usefile Then

                                Dim row As DataRow = dt.NewRow()
                                Dim fn As String = StrUtilities.FileName(fname)
                                row(0) = StrUtilities.ShortFileName(fname, False)

                                ' Lookup is the file's folder relative to the scanned folder. With
                                ' folder C:\img, file C:\img\a\b\x.png and fn as x.png, the prefix
                                ' C:\img\a\b\ loses C:\img and is trimmed to a\b.
                                row(1) = fname.Substring(0, fname.Length - fn.Length).Replace(SourceIMGFolder, String.Empty).Trim("\"c)
                                row(2) = fn
                                row(3) = fname
                                ' Takes the text after the last dot, so photo.final.jpg gives jpg
                                ' and a name without a dot gives an empty string.
                                row(4) = Regex.Match(fname, "(?<=\.)[^\.]+$", RegexOptions.IgnoreCase).Value
                                row(5) = My.Computer.FileSystem.ReadAllBytes(fname)

                                Dim g1, g2, g3 As String

                                ' Takes the last three segments of the scanned folder, read right
                                ' to left and split on either slash. For example,
                                ' C:\data\img\logos gives logos, img and data, and a shorter path
                                ' leaves the missing groups empty.
                                g1 = Regex.Match(SourceIMGFolder, "[^\\\/]+", RegexOptions.RightToLeft).Value
                                g2 = Regex.Match(SourceIMGFolder, "[^\\\/]+", RegexOptions.RightToLeft).NextMatch.Value
                                g3 = Regex.Match(SourceIMGFolder, "[^\\\/]+", RegexOptions.RightToLeft).NextMatch.NextMatch.Value
                                row(6) = g1
                                row(7) = g2
                                row(8) = g3
                                dt.Rows.Add(row)
                            End If
                        Catch ex As Exception
                            ' A file that fails here is logged and left out, because the row is
                            ' added only after all of its columns are filled.
                            TextLogger.Log(ex)
                        End Try
                    Next

                End If
            End If
        Next
        Return dt
    End Function

End Class
