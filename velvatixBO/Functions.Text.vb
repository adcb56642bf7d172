' Text, number-format and encoding functions. Most keep their logic in the RTF classes (padleft_rtf.vb ...).
Public Class PadLeft_Imp : Inherits RtfImp(Of PadLeft_rtf) : End Class
''' <summary>
''' The _Imp classes add nothing of their own; each takes all of its behaviour from RtfImp and the
''' _rtf class given as its type argument.
''' </summary>
Public Class PadRight_Imp : Inherits RtfImp(Of PadRight_rtf) : End Class
Public Class Cindex_Imp : Inherits RtfImp(Of Cindex_rtf) : End Class
Public Class SValue_Imp : Inherits RtfImp(Of SValue_rtf) : End Class
Public Class Read_EN_Imp : Inherits RtfImp(Of Read_EN_rtf) : End Class
Public Class Read_RU_Imp : Inherits RtfImp(Of Read_RU_rtf) : End Class
Public Class Read_VN_Imp : Inherits RtfImp(Of Read_VN_rtf) : End Class
Public Class Uni2Eng_Imp : Inherits RtfImp(Of Uni2Eng_rtf) : End Class
Public Class Uni2Vni_Imp : Inherits RtfImp(Of Uni2Vni_rtf) : End Class
Public Class Vni2Eng_Imp : Inherits RtfImp(Of Vni2Eng_rtf) : End Class
Public Class Translate_Imp : Inherits RtfImp(Of Translate_rtf) : End Class
Public Class NextCode_Imp : Inherits RtfImp(Of NextCode_rtf) : End Class

''' <summary>Unicode(text): stored VNI text as Unicode (left as it is when the database holds Unicode).</summary>
Public Class Unicode_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    ''' <summary>
    ''' Any exception is returned as its message text rather than thrown, so a report cell shows the
    ''' error and the run goes on. That includes a wrong argument count reported by UdfArgs.Check.
    ''' </summary>
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 1, "Unicode accept only one parameter")
            Return UdfArgs.AsText(parameters(0)).ToUnicode
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>Base-36 numbers (digits 0-9 and A-Z, a leading "-" for negatives).</summary>
Public NotInheritable Class Base36
    ''' <summary>
    ''' A digit's position in this string is its value, so the same string serves for both encoding
    ''' and decoding.
    ''' </summary>
    Private Const Digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    ''' <summary>
    ''' Builds the digits from least significant upward, putting n Mod 36 in front each pass.
    ''' Do...Loop While runs at least once, so 0 gives "0". Example: 1295 = 35*36 + 35 gives "ZZ",
    ''' and -71 = -(1*36 + 35) gives "-1Z".
    ''' </summary>
    Public Shared Function NumberToBase36(ByVal number As Long) As String
        Dim n As Long = Math.Abs(number), s As String = String.Empty
        Do
            s = Digits(CInt(n Mod 36)) & s
            n \= 36
        Loop While n > 0
        Return If(number < 0, "-" & s, s)
    End Function
    ''' <summary>
    ''' Input is trimmed and upper-cased, so " zz " reads as 1295. An empty text gives 0. Any other
    ''' character, including an inner "-" or space, throws with the text as it was given.
    ''' </summary>
    Public Shared Function Base36ToNumber(ByVal text As String) As Long
        Dim t As String = Nz(text).Trim.ToUpper, n As Long
        For Each c As Char In t.TrimStart("-"c)
            If Digits.IndexOf(c) < 0 Then Throw New ArgumentException(String.Format(SatResourceProxy.ResStr("{0} is not a base-36 number"), text))
            n = n * 36 + Digits.IndexOf(c)
        Next
        Return If(t.StartsWith("-"), -n, n)
    End Function
End Class

''' <summary>Report-side form of FromBase36: the number of a base-36 text, or an error message as text.</summary>
Public Class FromBase36_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    ''' <summary>
    ''' Unlike Unicode_Imp, a missing or extra argument returns the syntax hint without raising an
    ''' exception. A parse failure returns the error message followed by the same hint.
    ''' </summary>
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        If parameters Is Nothing OrElse parameters.Length <> 1 Then Return "Syntax: FromBase36(Text as string)"
        Try
            Return Base36.Base36ToNumber(UdfArgs.AsText(parameters(0)))
        Catch ex As Exception
            Return ex.Message & ". Syntax: FromBase36(Text as string)"
        End Try
    End Function
End Class

''' <summary>
''' These wrappers only pass the function name to XlsUdf; the work is done by the _Imp type given as
''' the type argument.
''' </summary>
Public Class SValue : Inherits XlsUdf(Of SValue_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class Read_EN : Inherits XlsUdf(Of Read_EN_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class Read_RU : Inherits XlsUdf(Of Read_RU_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class Read_VN : Inherits XlsUdf(Of Read_VN_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class FromBase36 : Inherits XlsUdf(Of FromBase36_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
