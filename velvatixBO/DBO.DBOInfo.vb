Partial Public Class DBO

    ''' <summary>
    ''' Holds one database object's name and type together with the scripts that drop it and that
    ''' install it.
    ''' </summary>
    Friend Class DBOInfo
        Public DBOName As String
        Public Type As String
        Public DeleteScript As String
        Public InstallScript As String
    End Class

End Class
