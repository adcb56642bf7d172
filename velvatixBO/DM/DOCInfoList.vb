Namespace DM
    ''' <summary>The documents of velvatix_DOC as DOCInfo items. Nothing is cached, so there is nothing to clear.</summary>
    <Serializable()> Public Class DOCInfoList
        Inherits Csla.ReadOnlyListBase(Of DOCInfoList, DOCInfo)

        Private Sub New()
        End Sub

        Public Shared Sub InvalidateCache()
        End Sub
    End Class
End Namespace
