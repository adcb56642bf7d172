Imports System.IO
Imports System.IO.File
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports System.Linq
Imports System

Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context

Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports FlexCel.Render
Imports FlexCel.Report
Imports FlexCel.Pdf

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports velvatix.Helper.spcExtensions
Public Class FlexcelRepository
    Inherits velvatix.BO.RFMSCRepository
#Region "Save, Backup, Delete Template in RFMSC"
    ''' <summary>
    ''' Retourne le nom de la table pour la sauvegarde dans le RFMSC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property TBL() As String
        Get
            If _backup Then
                Return "FLB"
            Else
                Return "FLX"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The business entity code is read once at construction and scopes every query.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' _fileDate and _fileTime are filled only by UploadFile, from the file's LastWriteTime.
    ''' </summary>
    Private _fileDate As String = String.Empty
    Private _fileTime As String = String.Empty
    ''' <summary>
    ''' _backup is changed only by LoadBackupTemplate, on its own instance.
    ''' </summary>
    Private _backup As Boolean = False

    Public Sub New()
        MyBase.New()
        _DTB = velvatixContext.CurrentBECode
    End Sub
#Region "Backup..."
    Private Sub BackupTemplate(ByVal key As String)
        Try
            ' Copies the live row into FLB under the key plus "_" and Now.ToDateTimeString, with
            ' single quotes in the key doubled. SaveTemplate runs this before writing new content,
            ' so the backup holds the previous workbook.
            Dim _bckSql As String = <Script>INSERT INTO velvatix_RFMSC (VELVATIX_DB, VELVATIX_TB, KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA)
                             SELECT VELVATIX_DB, 'FLB' AS VELVATIX_TB,'<%= Replace(key, "'", "''") + "_" + Now.ToDateTimeString %>'  AS KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA FROM velvatix_RFMSC 
                             WHERE VELVATIX_DB='<%= _DTB %>' AND VELVATIX_TB='<%= TBL %>' AND KEY_FIELDS='<%= Replace(key, "'", "''") %>'</Script>.Value.Trim()
            ' With _backup set, TBL is "FLB", so this copies from a backup row rather than from
            ' the live template.
            SQLCommander.RunInsertUpdate(_bckSql, "", 0)
        Catch ex As Exception
            ' A failure is only logged, so the save goes on without a backup.
            TextLogger.Log(ex)
        End Try
    End Sub
#End Region

    Public Function GetTimeStamp(ByVal key As String) As String
        ' Returns UPDATED followed by LOOKUP. SaveTemplate stores an HHmmss time as LOOKUP, so a
        ' date of D and a time of 142530 come back as D followed by "142530".
        Dim sqlstr As String = <Script>
                             SELECT UPDATED + LOOKUP FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= _DTB %>' AND VELVATIX_TB='<%= TBL %>' AND KEY_FIELDS='<%= Replace(key, "'", "''") %>'
                         </Script>.Value.Trim()
        Return SQLCommander.GetScalarString(sqlstr, "")
    End Function

    ''' <summary>
    ''' Write updated Date from file 
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Private Sub WriteUpdatedDate(ByVal key As String)
        ' Only UploadFile fills _fileDate. A direct SaveTemplate call on a fresh instance leaves
        ' UPDATED as the repository save writes it.
        If String.IsNullOrEmpty(_fileDate) Then Exit Sub
        Dim sqlstr As String = <Script>
                             UPDATE velvatix_RFMSC SET UPDATED='<%= _fileDate %>' WHERE VELVATIX_DB='<%= _DTB %>' AND VELVATIX_TB='<%= TBL %>' AND KEY_FIELDS='<%= Replace(key, "'", "''") %>'
                         </Script>.Value.Trim()
        SQLCommander.RunInsertUpdate(sqlstr, "", 0)
    End Sub

    ''' <summary>
    ''' Save on server the template. The template bytes array is compressed
    ''' </summary>
    ''' <param name="_xls"></param>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Sub SaveTemplate(ByVal _xls As XlsFile, ByVal key As String)
        If _xls Is Nothing Then Return
        Using ms As New MemoryStream
            Try
                ' The storage format is the workbook bytes, then Base64, then Compressor.
                ' LoadTemplate and LoadBackupTemplate undo these steps in reverse order.
                _xls.Save(ms)
                Dim html64 As String = Convert.ToBase64String(ms.ToArray())
                Dim comptext = Compressor.Compress(html64)
                '' Before saving back up the existing template
                Me.BackupTemplate(key)
                ' Nz falls back to the current HHmmss time when _fileTime is empty, meaning no
                ' upload has set it on this instance.
                Me.SaveToRepositoryWithLookup(key, comptext, False, _
                 StrUtilities.Nz(_fileTime, String.Format("{0:HHmmss}", Now)))
                Me.WriteUpdatedDate(key)
            Catch ex As Exception
                TextLogger.Log(ex)
                ' The exception is logged and then rethrown, so the caller sees the failure.
                Throw
            End Try

        End Using
    End Sub

    Public Sub UploadTemplate(ByVal TemplateName As String)
        Dim myFileName = FlexelReporter.GetTemplateName(TemplateName)
        UploadFile(myFileName)
    End Sub
    ''' <summary>
    ''' A template in this code is saved on server. Existing template will be backup.
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <remarks></remarks>
    Public Sub UploadFile(ByVal FileName As String)
        If My.Computer.FileSystem.FileExists(FileName) Then
            Dim _xls As New XlsFile(False)
            _xls.Open(FileName)
            Dim _fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FileName)
            ' The stored date and time come from the file's LastWriteTime, not from the moment of
            ' upload. Both fields stay on this instance after the save.
            _fileDate = _fi.LastWriteTime.ToSunDate
            _fileTime = String.Format("{0:HHmmss}", _fi.LastWriteTime)
            ' The key is the file name without its folder.
            Me.SaveTemplate(_xls, FileName.ShortFileName)
            ALOG.Log(GetType(TMPLInfo).ToString(), "Uploaded", _
                         String.Format("User {0} has uploaded template '{1}'", _
                                       Context.velvatixContext.CurrentUserCode, FileName), _
                                       "Upload")

        Else
            ' When the file is missing, this stops with a business-rule error and nothing is saved
            ' or logged.
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("File {0} doesn't exists"), FileName)
        End If
    End Sub
    ''' <summary>
    ''' Load a template from server and return it to be used.
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadTemplate(ByVal key As String) As XlsFile
        Dim _xls As XlsFile = Nothing
        Dim html64 = Me.LoadFromRepository(key, False)
        ' Decompress first, then decode Base64, which reverses the encoding done in SaveTemplate.
        Using ms As New MemoryStream(Convert.FromBase64String(Compressor.Decompress(html64)))
            ' The XlsFile is opened from the stream inside the Using block, and it is returned
            ' after the stream is disposed.
            _xls = New XlsFile(True)
            _xls.Open(ms)
        End Using

        Return _xls
    End Function

    ''' <summary>
    ''' Delete the Template
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Sub DeleteTemplate(ByVal key As String)
        ' The delete is scoped to the current business entity and to TBL, so only the live
        ' template is removed, while its FLB backups stay. With _backup set, only the backup row
        ' with this exact key is removed.
        Dim sqlStr As String = <Script>
                             DELETE velvatix_RFMSC WHERE VELVATIX_DB='<%= _DTB %>' AND VELVATIX_TB='<%= TBL %>' AND KEY_FIELDS='<%= Replace(key, "'", "''") %>'
                         </Script>.Value.Trim()
        SQLCommander.RunInsertUpdate(sqlStr, "", 0)
        ALOG.Log(GetType(TMPLInfo).ToString(), "Deleted", _
                     String.Format("User {0} has deleted template '{1}'", _
                                   Context.velvatixContext.CurrentUserCode, key), _
                                   "Delete")
    End Sub

#End Region
#Region "Special Aplication"
    ''' <summary>
    ''' Load a template from backup and return it to be used.
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadBackupTemplate(ByVal key As String) As XlsFile
        ' A new instance takes the current business entity as _DTB.
        Dim _frp As New FlexcelRepository
        ' Setting _backup switches TBL to "FLB", so the key must be a full backup key, including
        ' the "_" and timestamp suffix added by BackupTemplate.
        _frp._backup = True
        Dim _xls As XlsFile = Nothing
        Dim html64 = _frp.LoadFromRepository(key, False)
        Using ms As New MemoryStream(Convert.FromBase64String(Compressor.Decompress(html64)))
            _xls = New XlsFile(True)
            _xls.Open(ms)
        End Using

        Return _xls
    End Function

#End Region

End Class
