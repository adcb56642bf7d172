Partial Public Class LoginForm
    ''' <summary>Starts a drag of the borderless form by its header: the pointer's offset is kept for Me_MouseMove.</summary>
    Private Sub Me_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        mouseOffset = New Point(-e.X, -e.Y)
    End Sub
End Class
