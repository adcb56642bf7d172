' Stand-in for the VBA extensibility interop (Microsoft.Vbe.Interop): a workbook's VBA modules as lines of text, never run.
Imports System.Text.RegularExpressions

Namespace Microsoft.Vbe.Interop

    Public Enum vbext_ComponentType
        vbext_ct_StdModule = 1
    End Enum

    Public Enum vbext_ProcKind
        vbext_pk_Proc = 0
    End Enum

    Public Class VBProject
        Public ReadOnly Property VBComponents As New VBComponents
    End Class

    Public Class VBComponents
        Implements IEnumerable

        Private ReadOnly _list As New List(Of VBComponent)

        Public Function Add(ComponentType As vbext_ComponentType) As VBComponent
            Dim c As New VBComponent With {.Type = ComponentType}
            _list.Add(c)
            Return c
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function
    End Class

    Public Class VBComponent
        Public Property Type As vbext_ComponentType
        Public ReadOnly Property CodeModule As New CodeModule
    End Class

    ''' <summary>Code lines; line numbers are 1-based.</summary>
    Public Class CodeModule
        Friend ReadOnly Lines As New List(Of String)

        ''' <summary>
        ''' Every line is searched and the four position arguments are ignored: they neither bound
        ''' the search nor receive the match's position, unlike the VBA CodeModule.Find.
        ''' </summary>
        Public Function Find(Target As String, StartLine As Integer, StartColumn As Integer, EndLine As Integer, EndColumn As Integer, Optional WholeWord As Boolean = False, Optional MatchCase As Boolean = False, Optional PatternSearch As Boolean = False) As Boolean
            Dim pattern = If(PatternSearch, Target, Regex.Escape(Target))
            If WholeWord Then pattern = "\b" & pattern & "\b"
            Return Lines.Any(Function(l) Regex.IsMatch(l, pattern, If(MatchCase, RegexOptions.None, RegexOptions.IgnoreCase)))
        End Function

        Public Sub AddFromString(Text As String)
            Lines.AddRange(Text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf))
        End Sub

        ''' <summary>The line after the previous procedure's end (blank and comment lines above belong to the procedure).</summary>
        Public Function ProcStartLine(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            ' ProcKind is ignored and the first Sub, Function or Property with the name is taken,
            ' whereas VBA tells property procedures apart by kind.
            Dim i = Declaration(ProcName)
            Do While i > 0 AndAlso Not IsEnd(Lines(i - 1))
                i -= 1
            Loop
            Return i + 1
        End Function

        Public Function ProcCountLines(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            Dim last = Declaration(ProcName)
            Do Until IsEnd(Lines(last))
                last += 1
            Loop
            Return last + 1 - ProcStartLine(ProcName, ProcKind) + 1
        End Function

        Public Sub DeleteLines(StartLine As Integer, Optional Count As Integer = 1)
            Lines.RemoveRange(StartLine - 1, Count)
        End Sub

        Private Function Declaration(name As String) As Integer
            Dim i = Lines.FindIndex(Function(l) Regex.IsMatch(l, "^\s*((Public|Private|Friend|Static)\s+)*(Function|Sub|Property\s+(Get|Let|Set))\s+" & Regex.Escape(name) & "\b", RegexOptions.IgnoreCase))
            If i < 0 Then Throw New ArgumentException("Sub or Function not defined: " & name)
            Return i
        End Function

        Private Shared Function IsEnd(line As String) As Boolean
            Return Regex.IsMatch(line, "^\s*End\s+(Function|Sub|Property)\b", RegexOptions.IgnoreCase)
        End Function
    End Class

End Namespace
