Imports velvatix.Helper
Imports velvatix.Helper.Context

Public Class ColumnSetRepository
    Inherits velvatix.BO.RFMSCRepository
    ''' <summary>
    ''' Retourne le nom de la table pour la sauvegarde dans le répertoire
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property TBL() As String
        Get
            ' Every query in this class filters on VELVATIX_TB equal to this code, so column sets
            ' are kept apart from other kinds of record in velvatix_RFMSC.
            Return "GCS"
        End Get
    End Property
    Private _DTB As String = String.Empty
    Public Sub New()
        MyBase.New()
        ' The business-entity code is read once, here, so this instance keeps using it even if the
        ' current context later switches to another entity.
        _DTB = velvatixContext.CurrentBECode
    End Sub
    Public Sub UploadColumnSet(ByVal LayoutId As String, ByVal ColumnSetString As String)
        ' A Nothing or empty column set is ignored, so an upload can never blank out the stored
        ' value.
        If String.IsNullOrEmpty(ColumnSetString) Then Return
        Try
            ' The lookup value is the save time as HHmmss, so a save at 14:05:09 stores "140509".
            Me.SaveToRepositoryWithLookup(LayoutId, ColumnSetString, False, _
            String.Format("{0:HHmmss}", Now))
            ' The UPDATE only matches an existing row, so it must run after the save that creates
            ' or refreshes that row.
            Me.WriteUpdatedDate(LayoutId)

        Catch ex As Exception
            ' Failures are logged and swallowed, so the caller gets no sign that the upload did
            ' not happen.
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Return the column set stored on server
    ''' </summary>
    ''' <param name="LayoutId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetColumnSetFromServer(ByVal LayoutId As String) As String
        ' The stored string is returned exactly as uploaded, with no decompression step.
        Dim _layout = Me.LoadFromRepository(LayoutId, False)
        Return _layout
    End Function
#Region "Timestamp..."
    Public Function GetTimeStamp(ByVal key As String) As String
        ' UPDATED (yyyyMMdd) joined to LOOKUP (HHmmss) gives a date-plus-time stamp that changes
        ' on every upload, letting callers tell whether the server copy is newer.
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
        ' The key is quote-escaped the same way as in the other queries, and the function returns
        ' whatever RunInsertUpdate reports for the delete.
        Return SQLCommander.RunInsertUpdate(sqlStr, "", 0)
    End Function
End Class
