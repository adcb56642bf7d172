Imports velvatix.Helper
Imports velvatix.Helper.Context

Public Class LayoutRepository
    Inherits velvatix.BO.RFMSCRepository
    ''' <summary>
    ''' Retourne le nom de la table pour la sauvegarde dans le RFMSC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property TBL() As String
        Get
            ' Every query in this class filters on VELVATIX_TB equal to this code, so layouts are
            ' kept apart from other kinds of record in velvatix_RFMSC.
            Return "LAY"
        End Get
    End Property
    Private _DTB As String = String.Empty
    Public Sub New()
        MyBase.New()
        ' The entity code is fixed at construction, so later context switches do not affect this
        ' instance.
        _DTB = velvatixContext.CurrentBECode
    End Sub
    Public Sub UploadLayout(ByVal LayoutId As String, ByVal layout As String)
        ' A Nothing or empty layout is skipped, so the stored layout is never replaced with
        ' nothing.
        If String.IsNullOrEmpty(layout) Then Return
        Try
            ' Layouts are stored compressed, and GetLayoutFromServer reverses this with
            ' Decompress.
            Dim comptext = Compressor.Compress(layout)
            ' The lookup records the save time as HHmmss, for example "140509" for 14:05:09.
            Me.SaveToRepositoryWithLookup(LayoutId, comptext, False, _
            String.Format("{0:HHmmss}", Now))
            ' It must follow the save, because the UPDATE only touches a row that already exists.
            Me.WriteUpdatedDate(LayoutId)
        Catch ex As Exception
            ' Errors are logged and not rethrown, so a failed upload is silent to the caller.
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Return the layout stored on server
    ''' </summary>
    ''' <param name="LayoutId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLayoutFromServer(ByVal LayoutId As String) As String
        Dim _layout = Me.LoadFromRepository(LayoutId, False)
        ' The stored text is decompressed before it is returned, matching the compression applied
        ' in UploadLayout.
        Return Compressor.Decompress(_layout)
    End Function
#Region "Timestamp..."
    Public Function GetTimeStamp(ByVal key As String) As String
        ' UPDATED (yyyyMMdd) followed by LOOKUP (HHmmss) forms a timestamp that changes with each
        ' upload.
        Dim sqlstr As String = <Script>
                             SELECT UPDATED + LOOKUP FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= _DTB %>' AND VELVATIX_TB='<%= TBL %>' AND KEY_FIELDS='<%= Replace(key, "'", "''") %>'
                         </Script>.Value.Trim()
        Return SQLCommander.GetScalarString(sqlstr, "")
    End Function

    Private Sub WriteUpdatedDate(ByVal key As String)
        Dim sqlstr As String = <Script>
                             UPDATE velvatix_RFMSC SET UPDATED='<%= String.Format("{0:yyyyMMdd}", Now)%>' WHERE VELVATIX_DB='<%= _DTB %>' AND VELVATIX_TB='<%= TBL %>' AND KEY_FIELDS='<%= Replace(key, "'", "''") %>'
                         </Script>.Value.Trim()
        SQLCommander.RunInsertUpdate(sqlstr, "", 0)
    End Sub
#End Region

    Public Function DeleteLayout(ByVal key As String) As String
        Dim sqlStr As String = <Script>
                             DELETE velvatix_RFMSC WHERE VELVATIX_DB='<%= _DTB %>' AND VELVATIX_TB='<%= TBL %>' AND KEY_FIELDS='<%= Replace(key, "'", "''") %>'
                         </Script>.Value.Trim()
        ' The key is quote-escaped, and the result of RunInsertUpdate is returned as the
        ' function's string result.
        Return SQLCommander.RunInsertUpdate(sqlStr, "", 0)
    End Function
End Class
