Imports velvatix.Helper.Context

Namespace DM
    ''' <summary>A document registered in velvatix_DOC (layout "DOC" of SchemaProvider).</summary>
    Public Class DOC
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Registers the file as a document and returns its new ID. With copyToStorage the file is
        ''' first copied into the DMD storage folder (when one is set), following the DMD Overwrite
        ''' and ClearSource settings, and the stored copy is registered.
        ''' </summary>
        Public Shared Function SubmitFile(ByVal fileName As String, ByVal copyToStorage As Boolean) As Integer
            If Not My.Computer.FileSystem.FileExists(fileName) Then ExceptionThower.BusinessRuleStop("File {0} is not found", fileName)
            Dim url As String = fileName
            Dim setup As DMD = DMD.GetDMDInfo
            Dim storage As String = Nz(setup.StorageLoc).Trim
            If copyToStorage AndAlso storage <> String.Empty Then
                url = My.Computer.FileSystem.CombinePath(storage, IO.Path.GetFileName(fileName))
                If My.Computer.FileSystem.FileExists(url) AndAlso Not setup.Overwrite Then ExceptionThower.BusinessRuleStop("File {0} already exists in the document storage", url)
                My.Computer.FileSystem.CopyFile(fileName, url, True)
                If setup.ClearSource Then My.Computer.FileSystem.DeleteFile(fileName)
            End If
            Using ctx = ConnectionManager.GetManager
                Using cm = ctx.Connection.CreateSQLCommand
                    cm.CommandText = "INSERT INTO velvatix_DOC (URL,TITLE,CATEGORY,SUBJECT,AUTHOR,KEYWORDS,COMMENTS) VALUES (@URL,@TITLE,@CATEGORY,'',@AUTHOR,'',''); SELECT CAST(SCOPE_IDENTITY() AS int)"
                    cm.Parameters.AddWithValue("@URL", url)
                    cm.Parameters.AddWithValue("@TITLE", IO.Path.GetFileName(url))
                    cm.Parameters.AddWithValue("@CATEGORY", IO.Path.GetExtension(url).TrimStart("."c).ToUpper)
                    cm.Parameters.AddWithValue("@AUTHOR", velvatixContext.CurrentUserCode)
                    Return CInt(cm.ExecuteScalar)
                End Using
            End Using
        End Function
    End Class
End Namespace
