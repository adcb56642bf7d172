' Holds one read-only row that is loaded from a velvatix_RFMSC record and identified by its code
' and line number. Its getters turn stored strings and Smart values into typed results. The
' identity string "code:line" from GetIdValue is what CompareTo parses, and MSTInfoList uses it to
' find entries. RoundingDayofWeek moves a date one day at a time, following per-weekday "+" or "-"
' flags, until it lands on a day whose flag is neither. EmptyMSTInfo builds a key-only instance
' that serves as a search probe and as a fallback result.
Imports Csla
Imports System.Linq
Imports System.Text.RegularExpressions
Imports velvatix.Linq
Imports velvatix.Helper

Namespace PCM

	<Serializable()> _
	Partial Public Class MSTInfo
		Inherits ReadOnlyBase(Of MSTInfo)
		Implements IComparable, IInfo

#Region " Properties "

		''' <summary>
		''' Values are kept much as they come from the row; flags and numbers stay as strings and
		''' are only decoded in their getters.
		''' </summary>
		Private _code As String
		Private _lineNo As String
		Private _percentage As SmartFloat
		Private _timeUnit As String
		Private _fixedDueDate As SmartDate
		Private _quantity As String
		Private _periodOffset As String
		Private _monthOfDueDate As String
		Private _roundToMonthEnd As String
		Private _roundingDate1 As SmartInt32
		Private _roundingDate2 As SmartInt32
		Private _roundingDate3 As SmartInt32
		Private _roundingDate4 As SmartInt32
		''' <summary>
		''' RoundingDay1 to RoundingDay7 are read by RoundingDayofWeek in Sunday-to-Saturday order:
		''' Day1 is Sunday and Day7 is Saturday.
		''' </summary>
		Private _roundingDay1 As String
		Private _roundingDay2 As String
		Private _roundingDay3 As String
		Private _roundingDay4 As String
		Private _roundingDay5 As String
		Private _roundingDay6 As String
		Private _roundingDay7 As String
		Private _analB0 As String
		Private _analB1 As String
		Private _analB2 As String
		Private _analB3 As String
		Private _analB4 As String
		Private _analB5 As String
		Private _analB6 As String
		Private _analB7 As String
		Private _analB8 As String
		Private _analB9 As String
		Private _presetDesc As String
		Private _presetNotes As String
#End Region

#Region " CSLA specifics "
		Public ReadOnly Property Code() As String
			Get
				Return _code
			End Get
		End Property

		''' <summary>
		''' Returns the same field as Code.
		''' </summary>
		Public ReadOnly Property MstCode() As String
			Get
				Return _code
			End Get
		End Property


		Public ReadOnly Property LineNo() As String
			Get
				Return _lineNo
			End Get
		End Property

#End Region

#Region " Business and Validation Rules "
		Public ReadOnly Property Percentage() As Decimal
			Get
				Return _percentage.Float
			End Get
		End Property

		Public ReadOnly Property TimeUnit() As String
			Get
				Return _timeUnit
			End Get
		End Property

		Public ReadOnly Property FixedDueDate() As String
			Get
				Return _fixedDueDate.ToString("yyyy-MM-dd")
			End Get
		End Property

		Public ReadOnly Property Quantity() As Integer
			Get
				' The raw string goes through StrUtilities.Nz with 0 as the fallback.
				Dim result As Integer = StrUtilities.Nz(_quantity, 0)
				Return result
			End Get
		End Property

		Public ReadOnly Property PeriodOffset() As Integer
			Get
				' TryParse leaves a non-numeric, empty or Nothing value at 0; for example "3"
				' gives 3 and "x" gives 0.
				Dim result As Integer
				If Integer.TryParse(_periodOffset, result) Then Return result
				Return 0
			End Get
		End Property

		Public ReadOnly Property MonthOfDueDate() As Boolean
			Get
				' The match is case-insensitive, so "y" and "Y" both give True and any other text
				' gives False.
				Return _monthOfDueDate.Equals("Y", StringComparison.OrdinalIgnoreCase)
			End Get
		End Property

		Public ReadOnly Property RoundToMonthEnd() As Boolean
			Get
				Return _roundToMonthEnd.Equals("Y", StringComparison.OrdinalIgnoreCase)
			End Get
		End Property

		Public ReadOnly Property RoundingDate1() As Integer
			Get
				Return _roundingDate1.Int
			End Get
		End Property

		Public ReadOnly Property RoundingDate2() As Integer
			Get
				Return _roundingDate2.Int
			End Get
		End Property

		Public ReadOnly Property RoundingDate3() As Integer
			Get
				Return _roundingDate3.Int
			End Get
		End Property

		Public ReadOnly Property RoundingDate4() As Integer
			Get
				Return _roundingDate4.Int
			End Get
		End Property

		Public ReadOnly Property RoundingDay1() As String
			Get
				Return _roundingDay1
			End Get
		End Property

		Public ReadOnly Property RoundingDay2() As String
			Get
				Return _roundingDay2
			End Get
		End Property

		Public ReadOnly Property RoundingDay3() As String
			Get
				Return _roundingDay3
			End Get
		End Property

		Public ReadOnly Property RoundingDay4() As String
			Get
				Return _roundingDay4
			End Get
		End Property

		Public ReadOnly Property RoundingDay5() As String
			Get
				Return _roundingDay5
			End Get
		End Property

		Public ReadOnly Property RoundingDay6() As String
			Get
				Return _roundingDay6
			End Get
		End Property

		Public ReadOnly Property RoundingDay7() As String
			Get
				Return _roundingDay7
			End Get
		End Property

		Public ReadOnly Property analB0() As String
			Get
				Return _analB0
			End Get
		End Property

		Public ReadOnly Property analB1() As String
			Get
				Return _analB1
			End Get
		End Property

		Public ReadOnly Property analB2() As String
			Get
				Return _analB2
			End Get
		End Property

		Public ReadOnly Property analB3() As String
			Get
				Return _analB3
			End Get
		End Property

		Public ReadOnly Property analB4() As String
			Get
				Return _analB4
			End Get
		End Property

		Public ReadOnly Property analB5() As String
			Get
				Return _analB5
			End Get
		End Property

		Public ReadOnly Property analB6() As String
			Get
				Return _analB6
			End Get
		End Property

		Public ReadOnly Property analB7() As String
			Get
				Return _analB7
			End Get
		End Property

		Public ReadOnly Property analB8() As String
			Get
				Return _analB8
			End Get
		End Property

		Public ReadOnly Property analB9() As String
			Get
				Return _analB9
			End Get
		End Property


		Public ReadOnly Property PresetDesc() As String
			Get
				Return _presetDesc
			End Get
		End Property


		Public ReadOnly Property PresetNotes() As String
			Get
				Return _presetNotes
			End Get
		End Property

		''' <summary>
		''' Works in place on the caller's date. A "+" flag on the current weekday moves the date
		''' forward a day, a "-" flag moves it back, and the method then checks the new weekday
		''' again. Example: if Saturday and Sunday are both "+" and Monday has no flag, a Saturday
		''' becomes the following Monday.
		''' </summary>
		Private Sub RoundingDayofWeek(ByRef pdate As Date)
			Select Case pdate.DayOfWeek
				Case DayOfWeek.Sunday
					If RoundingDay1 = "+" Then
						pdate = pdate.AddDays(1)
						RoundingDayofWeek(pdate)
					ElseIf RoundingDay1 = "-" Then
						pdate = pdate.AddDays(-1)
						RoundingDayofWeek(pdate)
					End If
				Case DayOfWeek.Monday
					If RoundingDay2 = "+" Then
						pdate = pdate.AddDays(1)
						RoundingDayofWeek(pdate)
					ElseIf RoundingDay2 = "-" Then
						pdate = pdate.AddDays(-1)
						RoundingDayofWeek(pdate)
					End If
				Case DayOfWeek.Tuesday
					If RoundingDay3 = "+" Then
						pdate = pdate.AddDays(1)
						RoundingDayofWeek(pdate)
					ElseIf RoundingDay3 = "-" Then
						pdate = pdate.AddDays(-1)
						RoundingDayofWeek(pdate)
					End If
				Case DayOfWeek.Wednesday
					If RoundingDay4 = "+" Then
						pdate = pdate.AddDays(1)
						RoundingDayofWeek(pdate)
					ElseIf RoundingDay4 = "-" Then
						pdate = pdate.AddDays(-1)
						RoundingDayofWeek(pdate)
					End If
				Case DayOfWeek.Thursday
					If RoundingDay5 = "+" Then
						pdate = pdate.AddDays(1)
						RoundingDayofWeek(pdate)
					ElseIf RoundingDay5 = "-" Then
						pdate = pdate.AddDays(-1)
						RoundingDayofWeek(pdate)
					End If
				Case DayOfWeek.Friday
					If RoundingDay6 = "+" Then
						pdate = pdate.AddDays(1)
						RoundingDayofWeek(pdate)
					ElseIf RoundingDay6 = "-" Then
						pdate = pdate.AddDays(-1)
						RoundingDayofWeek(pdate)
					End If
				Case DayOfWeek.Saturday
					If RoundingDay7 = "+" Then
						pdate = pdate.AddDays(1)
						RoundingDayofWeek(pdate)
					ElseIf RoundingDay7 = "-" Then
						pdate = pdate.AddDays(-1)
						RoundingDayofWeek(pdate)
					End If
			End Select
		End Sub
#End Region

#Region " IComparable "

		''' <summary>
		''' Trims both parts, so code " A1 " with line "02" gives "A1:02"; CompareTo and
		''' MSTInfoList's lookups rely on this format.
		''' </summary>
		Protected Overrides Function GetIdValue() As Object
			Return String.Format("{0}:{1}", _code.Trim, _lineNo.Trim)
		End Function

		''' <summary>
		''' Orders by code and then by line number, using string comparison on both.
		''' </summary>
		Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
			Dim IDstr As String
			IDstr = IDObject.ToString
			Dim m As MatchCollection
			' The first alternative takes the text after a colon and the second takes the text
			' from the start up to the first colon. For "A1:02", match 0 is "A1" and match 1 is
			' "02". The argument's string form therefore needs a colon so that a second match
			' exists.
			m = Regex.Matches(IDstr, "(?<=[\:])[^\:]*|^[^\:]*")
			Dim rPTD As String = m(0).Value.Trim
			Dim rLineNO As String = m(1).Value.Trim
			If _code.CompareTo(rPTD) <> 0 Then
				Return _code.CompareTo(rPTD)
			Else
				Return _lineNo.CompareTo(rLineNO)
			End If
		End Function

#End Region

#Region " IInfo "
		''' <summary>
		''' Through IInfo, Code gives the line number, not _code.
		''' </summary>
		Private ReadOnly Property Code1() As String Implements IInfo.Code
			Get
				Return _lineNo
			End Get
		End Property

		Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
			Get
				Return _lineNo
			End Get
		End Property

		Public ReadOnly Property [Description]() As String Implements velvatix.Helper.IInfo.Description
			Get
				' Five decimals are always shown, so 12.5 becomes "12.50000%".
				Return String.Format("{0:0.00000}%", _percentage.Float)
			End Get
		End Property

		''' <summary>
		''' Clears the shared list cache, so the next GetMSTInfoList call reloads everything.
		''' </summary>
		Public Sub InvalidateCache()
			MSTInfoList.InvalidateCache()
		End Sub

#End Region

#Region " Factory Methods "

		Friend Shared Function GetMSTInfo(ByVal dr As velvatix_RFMSC) As MSTInfo
			Return New MSTInfo(dr)
		End Function

		''' <summary>
		''' Only the key is set and every other field stays Nothing, so the result is good only for
		''' comparing and as a placeholder.
		''' </summary>
		Friend Shared Function EmptyMSTInfo(Optional ByVal pCode As String = "", Optional ByVal pLineNo As String = "") As MSTInfo
			Return New MSTInfo() With {._code = pCode, ._lineNo = pLineNo}
		End Function
#End Region


	End Class

End Namespace
