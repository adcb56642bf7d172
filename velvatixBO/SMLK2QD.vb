Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper

''' <summary>
''' The query of an AG_SMLK formula: the quoted query text, read as XLF2QD reads it, with the
''' formula's further arguments as its parameters {P}1, {P}2 ...
''' </summary>
Public Class SMLK2QD
    Private ReadOnly _parser As XLF2QD
    Private _qd As QD

    Public Sub New(ByVal formula As String)
        _parser = New XLF2QD(formula)
    End Sub

    Public Sub AddParameter(ByVal index As Integer, ByVal value As String)
        _parser.AddParameter(index, value)
        _qd = Nothing
    End Sub

    Public Function BuildQD() As QD
        _qd = _parser.BuildQD()
        Return _qd
    End Function

    Public Function Extract() As DataTable
        Return If(_qd, BuildQD()).Extract()
    End Function

    ''' <summary>The first value of the result as a number (0 when there is none).</summary>
    Public Function ExtractScalar() As Decimal
        Dim dt As DataTable = Extract()
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 Then Return 0D
        Return StrUtilities.DNz(dt.Rows(0)(0), "0").ToDecimal
    End Function
End Class
