' Represents one sequence line under an ALD code for selection lists, built by
' ALDInfoList.GetALDSequenceByCode. Code returns the sequence and LookUp returns the ALD code, the
' reverse of ALDInfo. Description is looked up in the cached list on every read, and ToString
' gives the code:sequence ID.
Imports velvatix.Helper

Namespace CO
Public Class ALDSequenceInfo
    Implements IInfo

    Friend _sequence As String = String.Empty
    Friend _ald As String = String.Empty

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _sequence
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return ALDInfoList.GetALDInfo(_ald, _sequence).Description
        End Get
    End Property

    Public Shadows Sub InvalidateCache()
        ' Unload the cache so it will be refetched
        ALDInfoList.InvalidateCache()
    End Sub

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _ald
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0}:{1}", _ald, _sequence)
    End Function

End Class
End Namespace
