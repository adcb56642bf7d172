' Holds an identifier, a display caption and a URL command string, each defaulting to empty, and
' builds its display text from the caption.
Namespace Gadget
Public Class URLCommand

    Public Property Id As String = String.Empty

    Public Property Caption As String = String.Empty

    Public Property UrlCommand As String = String.Empty

    Public Overrides Function ToString() As String
        Return velvatix.Helper.StrUtilities.Nz(Caption, MyBase.ToString())
    End Function


End Class
End Namespace
