' Accounting-period functions (yyyyppp). Most keep their logic in the RTF classes (fp_rtf.vb ...).
Public Class FP_Imp : Inherits PeriodImp(Of FP_rtf) : End Class
Public Class PA_Imp : Inherits PeriodImp(Of PA_rtf) : End Class
Public Class PE_Imp : Inherits PeriodImp(Of PE_rtf) : End Class
Public Class PH_Imp : Inherits PeriodImp(Of PH_rtf) : End Class
Public Class PN_Imp : Inherits PeriodImp(Of PN_rtf) : End Class
Public Class QAF_Imp : Inherits PeriodImp(Of QAF_rtf) : End Class
Public Class QAT_Imp : Inherits PeriodImp(Of QAT_rtf) : End Class
Public Class QEF_Imp : Inherits PeriodImp(Of QEF_rtf) : End Class
Public Class QET_Imp : Inherits PeriodImp(Of QET_rtf) : End Class
Public Class QHF_Imp : Inherits PeriodImp(Of QHF_rtf) : End Class
Public Class QHT_Imp : Inherits PeriodImp(Of QHT_rtf) : End Class
Public Class QNF_Imp : Inherits PeriodImp(Of QNF_rtf) : End Class
Public Class QNT_Imp : Inherits PeriodImp(Of QNT_rtf) : End Class
Public Class YEF_Imp : Inherits PeriodImp(Of YEF_rtf) : End Class
Public Class YH_Imp : Inherits PeriodImp(Of YH_rtf) : End Class
Public Class PERIODDIFF_Imp : Inherits PeriodImp(Of PERIODDIFF_rtf) : End Class
Public Class PERIODOFFSET_Imp : Inherits RtfImp(Of PERIODOFFSET_rtf) : End Class
Public Class PERIOD2STR_Imp : Inherits RtfImp(Of PERIOD2STR_rtf) : End Class
Public Class MONTH2PERIOD_Imp : Inherits RtfImp(Of MONTH2PERIOD_rtf) : End Class
Public Class DayCount_Imp : Inherits PeriodImp(Of DayCount_rtf) : End Class

''' <summary>A yyyyppp function: an empty period is refused (the message is the result), as an invalid one is.</summary>
Public MustInherit Class PeriodImp(Of T As {RtfUDF, New})
    Inherits RtfImp(Of T)
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        If If(parameters, New Object() {}).Any(Function(p) UdfArgs.AsText(p).Trim = String.Empty) Then Return SatResourceProxy.ResStr("The period is empty")
        Return MyBase.Evaluate(parameters)
    End Function
End Class

''' <summary>SPeriod(period[, format]): the period as yyyyppp, or in the format ("yyyy", "ppp", "pp"); "" when empty.</summary>
Public Class SPeriod_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 2, "SPeriod accept one or two parameters: the period and optionally its format")
            Dim sp As New SmartPeriod(UdfArgs.AsText(parameters(0)))
            If sp.IsEmpty Then Return String.Empty
            If parameters.Length = 2 Then Return sp.ToString(UdfArgs.AsText(parameters(1)))
            Return sp.toSunPeriod
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>
''' IsPeriodClosed(period[, module]): True when the period is not open to the user in the ledger
''' settings (LDInfo), or in the HR settings with module "HR".
''' </summary>
Public Class IsPeriodClosed_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 2, "IsPeriodClosed accept one or two parameters: the period and optionally the module (LA or HR)")
            Dim sp As New SmartPeriod(UdfArgs.AsText(parameters(0)))
            If parameters.Length = 2 AndAlso UdfArgs.AsText(parameters(1)).Trim.Equals("HR", StringComparison.OrdinalIgnoreCase) Then Return Not HR.HRBDInfo.ContainsValidPeriod(sp)
            Return Not LA.LDInfo.ContainsValidPeriod(sp)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

Public Class DayCount : Inherits XlsUdf(Of DayCount_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class SPeriod : Inherits XlsUdf(Of SPeriod_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
