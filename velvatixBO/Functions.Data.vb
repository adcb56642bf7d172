Imports FlexCel.Core

''' <summary>
''' TT_VELSARIA_EB(query, own cell, values ...), the arguments of the formula or tag that
''' TT_VELSARIA writes: the formula is rebuilt and extracted through TT_VELSARIA. One
''' row gives its first value, several rows of one column their distinct values joined by "||".
''' Errors come back as text.
''' </summary>
Public Class TT_VELSARIA_EB_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 33, "TT_VELSARIA_EB accept the query text, its cell and up to 31 values")
            ' Values go into the formula text (numbers invariant, as filters read them); an empty one
            ' as a lone apostrophe (literal empty text), so later values keep their {P}n numbers.
            Dim args = (From p In parameters.Skip(1) Let s = If(TypeOf p Is Date, UdfArgs.AsText(p), Convert.ToString(p, Globalization.CultureInfo.InvariantCulture)).Trim Select If(s = String.Empty, "'", s)).ToList
            If args.Count = 0 Then args.Add("A1")
            Dim q As New VELSARIA.TT_VELSARIA(String.Format("=TT_VELSARIA_EB(""{0}"",{1})", UdfArgs.AsText(parameters(0)), String.Join(",", args)), args(0), String.Empty)
            q._IsCellAddress = AddressOf AsWritten
            Dim dtb As DataTable = q.Extract()
            If dtb Is Nothing Then Return String.Empty
            If dtb.Rows.Count > 1 AndAlso dtb.Columns.Count = 1 Then
                Return String.Join("||", (From r As DataRow In dtb.Rows Let s = DNz(r(0), String.Empty).TrimEnd Where s <> String.Empty Select s).Distinct.ToArray)
            End If
            Return dtb.Rows(0)(0)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Values are taken as written; no cell is read.</summary>
    Private Shared Function AsWritten(ByVal address As String, ByRef result As String) As Boolean
        result = address
        Return False
    End Function
End Class

''' <summary>FlexCel form of TT_VELSARIA_EB: the own cell is not read, the other references are.</summary>
Public Class TT_VELSARIA_EB
    Inherits TUserDefinedFunction
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
    Public Overrides Function Evaluate(ByVal arguments As TUdfEventArgs, ByVal parameters() As Object) As Object
        Try
            Return New TT_VELSARIA_EB_Imp().Evaluate(parameters.Select(Function(p, i) If(i = 1, "A1", ParseCellValue.GetParameterValue(p, arguments.Xls))).ToArray)
        Catch ex As Exception
            TextLogger.Log(ex)
            Return TFlxFormulaErrorValue.ErrValue
        End Try
    End Function
End Class

''' <summary>
''' SLookup(category, code[, property]): the description of a lookup code, or the property named
''' (e.g. LookupAlt, Descriptn1); "" when the code is not in the category.
''' </summary>
Public Class SLookup_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 2, 3, "SLookup accept 2 or 3 parameters: category, code and optionally the property to return")
            Dim code As String = UdfArgs.AsText(parameters(1)).Trim
            Dim info = LOOKUPInfoList.GetLOOKUPInfoList_ByCategory(UdfArgs.AsText(parameters(0)).Trim).FirstOrDefault(Function(i) i.Code.Trim = code)
            If info Is Nothing Then Return String.Empty
            If parameters.Length = 3 Then Return CallByName(info, UdfArgs.AsText(parameters(2)).Trim, CallType.Get)
            Return info.Description
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>Conv2BA(amount, conversion code): the base amount at the code's rate of the current period.</summary>
Public Class Conv2BA_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 2, 2, "Conv2BA accept 2 parameters: the amount and the conversion code")
            Dim cv = LA.CVInfoList.GetConverter(UdfArgs.AsText(parameters(1)), SmartPeriod.CurrentPeriod, String.Empty)
            Return cv.Convert2BaseAmount(New SmartFloat(UdfArgs.AsText(parameters(0))).Float, cv.DefaultRate)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>ConvRate(conversion code[, period]): the code's rate for the period (the current one by default).</summary>
Public Class ConvRate_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 2, "ConvRate accept 1 or 2 parameters: the conversion code and optionally the period")
            Dim sp As SmartPeriod = If(parameters.Length = 2, New SmartPeriod(UdfArgs.AsText(parameters(1))), SmartPeriod.CurrentPeriod)
            Return LA.CVInfoList.GetConverter(UdfArgs.AsText(parameters(0)), sp, String.Empty).DefaultRate
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>Employee or location codes from MyCompany, joined by "||" as TT_VELSARIA_EB joins lists.</summary>
Public MustInherit Class CodeList_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Protected MustOverride Function Codes(ByVal parameters() As Object) As List(Of String)
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            Return String.Join("||", Codes(parameters).ToArray)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    Protected Function EmployeeCode(ByVal parameters() As Object) As String
        UdfArgs.Check(parameters, 1, 1, Me.GetType.Name.Replace("_Imp", "") & " accept one parameter: the employee code")
        Return UdfArgs.AsText(parameters(0)).Trim
    End Function
End Class

''' <summary>MyStaff(): the user's staff and the user.</summary>
Public Class MyStaff_Imp
    Inherits CodeList_Imp
    Protected Overrides Function Codes(ByVal parameters() As Object) As List(Of String)
        Return MyCompany.MyStaff()
    End Function
End Class

Public Class StaffOf_Imp
    Inherits CodeList_Imp
    Protected Overrides Function Codes(ByVal parameters() As Object) As List(Of String)
        Return MyCompany.StaffOff(EmployeeCode(parameters))
    End Function
End Class

Public Class MyBoss_Imp
    Inherits CodeList_Imp
    Protected Overrides Function Codes(ByVal parameters() As Object) As List(Of String)
        Return MyCompany.MyBoss()
    End Function
End Class

Public Class BossOf_Imp
    Inherits CodeList_Imp
    Protected Overrides Function Codes(ByVal parameters() As Object) As List(Of String)
        Return MyCompany.BossOf(EmployeeCode(parameters))
    End Function
End Class

''' <summary>MyWLO(): the user's working locations.</summary>
Public Class MyWLO_Imp
    Inherits CodeList_Imp
    Protected Overrides Function Codes(ByVal parameters() As Object) As List(Of String)
        Return MyCompany.MyWLOs()
    End Function
End Class

Public Class SLookup : Inherits XlsUdf(Of SLookup_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class Conv2BA : Inherits XlsUdf(Of Conv2BA_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class ConvRate : Inherits XlsUdf(Of ConvRate_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
