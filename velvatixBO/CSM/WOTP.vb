Namespace CSM

''' <summary>
''' Work order preset of the service module. Its packed layout in the reference table is the one
''' ClassSchema(Of WOTP) describes; the stored presets are read through WOTPInfoList.
''' </summary>
Public NotInheritable Class WOTP

    Private Sub New()
    End Sub

    ''' <summary>The stored preset with this code (trimmed), or an empty one carrying the code.</summary>
    Public Shared Function GetBO(ByVal ID As String) As WOTPInfo
        Return WOTPInfoList.GetWOTPInfo(ID.Trim)
    End Function

End Class

End Namespace
