' Plain container of public fields with defaults. Strings start empty and _date is set to today's
' date when the object is created, so unset fields never hold Nothing.
Imports velvatix.Linq
Imports velvatix.BO.ACM
Imports Csla
Imports velvatix.Helper

Namespace PCM

	Public Class MileStone
		Public _mstCode As String = String.Empty
		Public _no As String = String.Empty
		''' <summary>
		''' Today is read when each object is created, not once for the whole class.
		''' </summary>
		Public _date As Date = Today
		Public _periodOffset As Integer
		Public _monthOfDueDate As Boolean
		Public _amount As Decimal
		Public _desc As String = String.Empty
		Public _notes As String = String.Empty
		Public _analB0 As String = String.Empty
		Public _analB1 As String = String.Empty
		Public _analB2 As String = String.Empty
		Public _analB3 As String = String.Empty
		Public _analB4 As String = String.Empty
		Public _analB5 As String = String.Empty
		Public _analB6 As String = String.Empty
		Public _analB7 As String = String.Empty
		Public _analB8 As String = String.Empty
		Public _analB9 As String = String.Empty
	End Class

End Namespace
