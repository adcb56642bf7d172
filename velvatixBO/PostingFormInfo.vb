''' <summary>The form (and its data id and action) an import or command was posted from:
''' parameters pbformcode, pfdataid and pfaction.</summary>
<Serializable()>
Public Class PostingFormInfo
    Private _formCode As String = String.Empty
    Private _dataId As String = String.Empty
    Private _action As String = String.Empty

    Public ReadOnly Property FormCode As String
        Get
            Return _formCode
        End Get
    End Property

    Public ReadOnly Property DataId As String
        Get
            Return _dataId
        End Get
    End Property

    Public ReadOnly Property Action As String
        Get
            Return _action
        End Get
    End Property

    ''' <summary>Nothing when the parameters name no form.</summary>
    Public Shared Function GetPostingFormInfo(ByVal dic As Dictionary(Of String, String)) As PostingFormInfo
        If dic Is Nothing OrElse Not dic.ContainsKey("pbformcode") Then Return Nothing
        Return New PostingFormInfo With {._formCode = dic("pbformcode"),
            ._dataId = If(dic.ContainsKey("pfdataid"), dic("pfdataid"), String.Empty),
            ._action = If(dic.ContainsKey("pfaction"), dic("pfaction"), String.Empty)}
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0}#{1}", _formCode, _dataId)
    End Function
End Class
