' Summarises one ALD code for code lists: ALDInfoList.GetALDHeaders sets the Friend fields,
' putting the line-count text in the look-up value and the description of each line, one per line,
' in the description. InvalidateCache clears the shared list those headers come from.
Imports velvatix.Helper

Namespace CO
Public Class ALDHeaderInfo
    Implements IInfo

    Friend _ald As String = String.Empty
    Friend _descriptn As String = String.Empty
    Friend _lookUp As String = String.Empty

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _ald
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public Shadows Sub InvalidateCache()
        ' Unload the cache so it will be refetched
        ALDInfoList.InvalidateCache()
    End Sub

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _ald
    End Function

End Class
End Namespace
