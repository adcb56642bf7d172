Imports velvatix.Helper

Namespace Mail
    ''' <summary>A mail body template: velvatix_RFMSC row "MCT", its HTML body stored compressed in PSM_DATA.</summary>
    <Serializable()> Public Class MCT
        Inherits Csla.BusinessBase(Of MCT)

        ''' <summary>
        ''' Captured when the object is built, so the fetch looks up the template in the business
        ''' entity that was current at construction.
        ''' </summary>
        Private _DTB As String = Context.velvatixContext.CurrentBECode
        Private _templateCode As String = String.Empty
        Private _dag As String = String.Empty
        Private _updated As String = String.Empty
        Private _body As String = String.Empty

        <System.ComponentModel.DataObjectField(True, False)>
        Public ReadOnly Property TemplateCode As String
            Get
                Return _templateCode
            End Get
        End Property

        Public ReadOnly Property Dag As String
            Get
                Return _dag
            End Get
        End Property

        Public ReadOnly Property Updated As String
            Get
                Return _updated
            End Get
        End Property

        Public ReadOnly Property Body As String
            Get
                Return _body
            End Get
        End Property

        ''' <summary>
        ''' The template code is the object's identity.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _templateCode
        End Function

        Private Sub New()
        End Sub

        Public Shared Function GetBO(ByVal ID As String) As MCT
            ' The ID is trimmed before the query. A Nothing ID throws here.
            Return Csla.DataPortal.Fetch(Of MCT)(New Criteria(ID.Trim))
        End Function

        <Serializable()> Private Class Criteria
            Public _templateCode As String
            Public Sub New(ByVal pTemplateCode As String)
                _templateCode = pTemplateCode
            End Sub
        End Class

        ''' <summary>
        ''' When no row matches, every field keeps its empty default and no error is raised.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' At most one row is read. Exit For stops after the first match.
                For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = "MCT" AndAlso r.KEY_FIELDS = criteria._templateCode
                    _templateCode = row.KEY_FIELDS.Trim
                    ' The LOOKUP column holds the data access group of the template.
                    _dag = row.LOOKUP.Trim
                    _updated = row.UPDATED.Trim
                    ' PSM_DATA is trimmed first and then decompressed to give the HTML body.
                    _body = Compressor.Decompress(row.PSM_DATA.Trim)
                    Exit For
                Next
            End Using
        End Sub
    End Class
End Namespace
