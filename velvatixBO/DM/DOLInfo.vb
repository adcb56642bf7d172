Namespace DM
    Partial Public Class DOLInfo
        ''' <summary>
        ''' Empty info that code lookups return when no match exists.
        ''' </summary>
        Friend Sub New()
        End Sub

        Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
            ' Loads all fields from the reader's current row.
            FetchObject(dr)
        End Sub
    End Class
End Namespace
