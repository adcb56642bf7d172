Imports System.Runtime.CompilerServices

Namespace Global.velvatix.Core.XL

    ''' <summary>Extensions of Excel ranges.</summary>
    Public Module RangeExtensions
        ''' <summary>True when the range is one single cell.</summary>
        <Extension>
        Public Function IsOneCell(r As Microsoft.Office.Interop.Excel.Range) As Boolean
            Return r IsNot Nothing AndAlso r.Cells.Count = 1
        End Function
    End Module

End Namespace
