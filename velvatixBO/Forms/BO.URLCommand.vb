' Holds a command link together with its confirmation and error-handling options, and turns it
' into velvatixCmdArgs. The options are appended as query parameters before the link is parsed.
Imports velvatix.Helper

Namespace Forms

    ''' <summary>
    ''' The ExpandableObjectConverter lets property grids show these settings as an expandable
    ''' nested object.
    ''' </summary>
    <Serializable(), System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
    Public Class URLCommand

        Public Sub New()

        End Sub

        Public Property CommandText As String = String.Empty
        Public Property Confirmation As String = String.Empty
        Public Property IgnoreError As String = String.Empty
        Public Property RunImmediately As Boolean = False

        Public DecoratedCommandText As String = String.Empty

        Public Function Command() As String
            ' Prefers DecoratedCommandText and falls back to CommandText through StrUtilities.Nz.
            Return StrUtilities.Nz(DecoratedCommandText, CommandText)
        End Function

        Public Function CreateCmdArgs() As velvatixCmdArgs
            Dim cmd As String = Command()
            ' For example, "cmd" with Confirmation "Y" and IgnoreError "1" becomes
            ' "cmd?confirmation=Y&ignore_error=1". "&" is used instead when a query already
            ' exists.
            If Not String.IsNullOrEmpty(Confirmation) Then
                If cmd.Contains("?") Then
                    cmd = String.Format("{0}&confirmation={1}&ignore_error={2}", cmd, Confirmation, IgnoreError)
                Else
                    cmd = String.Format("{0}?confirmation={1}&ignore_error={2}", cmd, Confirmation, IgnoreError)
                End If
            End If
            Return velvatixCmdArgs.NewArgsFromURLLink(cmd)
        End Function

        Public Function CreateSilentCmdArgs() As velvatixCmdArgs
            Dim cmd As String = Command()
            ' The ignore_error parameter is added only when a Confirmation is set, but the
            ' confirmation itself is left out.
            If Not String.IsNullOrEmpty(Confirmation) Then
                If cmd.Contains("?") Then
                    cmd = String.Format("{0}&ignore_error={1}", cmd, IgnoreError)
                Else
                    cmd = String.Format("{0}?ignore_error={1}", cmd, IgnoreError)
                End If
            End If
            Return velvatixCmdArgs.NewArgsFromURLLink(cmd)
        End Function

        Public Overrides Function ToString() As String
            ' Returns the plain CommandText, never the decorated text.
            Return CommandText
        End Function

    End Class

End Namespace
