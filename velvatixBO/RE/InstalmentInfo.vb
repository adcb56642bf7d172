' Carries one instalment's values as public fields with no logic of their own; each string starts
' empty and _date starts at the current date.
Imports System.Data.Linq.SqlClient
Imports velvatix.Helper
Imports velvatix.Data
Imports velvatix.BO.LQuery
Imports velvatix.Helper.Context
Imports velvatix.Data.Configuration
Imports velvatix.BO.SQLBuilder

Namespace RE
Public Class InstalmentInfo

    Public _ptiCode As String = String.Empty
    Public _no As String = String.Empty
    Public _date As Date = Today
    ''' <summary>
    ''' Typed as Integer and Boolean here, while PTIInfo keeps its same-named settings as strings
    ''' and converts them when they are read.
    ''' </summary>
    Public _periodOffset As Integer
    Public _monthOfDueDate As Boolean
    Public _amount As Decimal
    Public _desc As String = String.Empty
    Public _analR0 As String = String.Empty
    Public _analR1 As String = String.Empty
    Public _analR2 As String = String.Empty
    Public _analR3 As String = String.Empty
    Public _analR4 As String = String.Empty
    Public _analR5 As String = String.Empty
    Public _analR6 As String = String.Empty
    Public _analR7 As String = String.Empty
    Public _analR8 As String = String.Empty
    Public _analR9 As String = String.Empty



End Class
End Namespace
