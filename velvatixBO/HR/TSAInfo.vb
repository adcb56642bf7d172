' Builds a read-only monthly grid for one employee from a list of TSHInfo rows. LoadValuesFrom
' files each row into one of 31 day lists by its offset from the period start date. It then runs
' FillAbbr to turn each day into a display string and a decimal total, FillApprStatus to derive
' one overall status, and FillAnalysisE to copy ten analysis fields from the employee record.
' Approve, Reject, UnApprove, LockMe and UnLockMe write straight to the current business entity's
' timesheet table, filtered by employee code and numeric period. None of them refreshes this
' object's fields, so the object must be loaded again to see the new state.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.BusinessRules

Namespace HR
''' <summary>
''' Serializable CSLA read-only object. GetIdValue, Code and CompareTo all use the employee code
''' alone, so two instances for the same employee in different periods have the same identity and
''' sort as equal.
''' </summary>
<Serializable()> Public Class TSAInfo
    Inherits ReadOnlyBase(Of TSAInfo)
    Implements System.IComparable, velvatix.Helper.IInfo, velvatix.BO.IDocLink, velvatix.Helper.IApprovable, ILockable
#Region " Constructors (private) "
    ''' <summary>
    ''' Sets only the employee code and leaves the period empty. On such an instance, every method
    ''' that calls SqlPeriod throws a FormatException from Long.Parse before any SQL is built.
    ''' </summary>
    Friend Shared Function EmptyTSAInfo(Optional ByVal pEmplCode As String = "") As TSAInfo
        Dim aTSA As New TSAInfo
        aTSA._emplCode = pEmplCode
        Return aTSA
    End Function

    ''' <summary>
    ''' Sets both keys that the approval and lock SQL filter on. pPeriod must be the text of a whole
    ''' number, with surrounding spaces allowed, for SqlPeriod to accept it.
    ''' </summary>
    Friend Shared Function NewTSAInfo(ByVal pEmplCode As String, _
                ByVal pPeriod As String) As TSAInfo
        Dim aTSA As New TSAInfo
        aTSA._period = pPeriod
        aTSA._emplCode = pEmplCode
        Return aTSA
    End Function

    ''' <summary>
    ''' Private, so code outside the class gets instances only through the two Friend factories.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region

#Region " Handle Properties "
    ''' <summary>
    ''' Raw period text. It is used as-is in Get_DOL_Reference and in the QDFactory lookups, and in
    ''' parsed form through SqlPeriod in every SQL statement.
    ''' </summary>
    Private _period As String = String.Empty
    Private _emplCode As String = String.Empty
    Private _name As String = String.Empty
    ''' <summary>
    ''' The ten analysis fields stay empty until FillAnalysisE copies them from the employee record
    ''' at the end of LoadValuesFrom.
    ''' </summary>
    Private _analE0 As String = String.Empty
    Private _analE1 As String = String.Empty
    Private _analE2 As String = String.Empty
    Private _analE3 As String = String.Empty
    Private _analE4 As String = String.Empty
    Private _analE5 As String = String.Empty
    Private _analE6 As String = String.Empty
    Private _analE7 As String = String.Empty
    Private _analE8 As String = String.Empty
    Private _analE9 As String = String.Empty
    ''' <summary>
    ''' Display text per day offset, day 1 being the period start date. A day with no rows keeps
    ''' String.Empty, because FillAbbr assigns only when the day's list has at least one row.
    ''' </summary>
    Private _d01 As String = String.Empty
    Private _d02 As String = String.Empty


    Private _d03 As String = String.Empty
    Private _d04 As String = String.Empty
    Private _d05 As String = String.Empty
    Private _d06 As String = String.Empty
    Private _d07 As String = String.Empty
    Private _d08 As String = String.Empty
    Private _d09 As String = String.Empty
    Private _d10 As String = String.Empty
    Private _d11 As String = String.Empty
    Private _d12 As String = String.Empty
    Private _d13 As String = String.Empty
    Private _d14 As String = String.Empty
    Private _d15 As String = String.Empty
    Private _d16 As String = String.Empty
    Private _d17 As String = String.Empty
    Private _d18 As String = String.Empty
    Private _d19 As String = String.Empty
    Private _d20 As String = String.Empty
    Private _d21 As String = String.Empty
    Private _d22 As String = String.Empty
    Private _d23 As String = String.Empty
    Private _d24 As String = String.Empty
    Private _d25 As String = String.Empty
    Private _d26 As String = String.Empty
    Private _d27 As String = String.Empty
    Private _d28 As String = String.Empty
    Private _d29 As String = String.Empty
    Private _d30 As String = String.Empty
    Private _d31 As String = String.Empty
    ''' <summary>
    ''' Rows whose date falls on day N of the window, filled by LoadValuesFrom. The lists are only
    ''' appended to and never cleared, so each call to LoadValuesFrom adds to what an earlier call
    ''' left.
    ''' </summary>
    Friend _d01Infos As New List(Of TSHInfo)
    Friend _d02Infos As New List(Of TSHInfo)
    Friend _d03Infos As New List(Of TSHInfo)
    Friend _d04Infos As New List(Of TSHInfo)
    Friend _d05Infos As New List(Of TSHInfo)
    Friend _d06Infos As New List(Of TSHInfo)
    Friend _d07Infos As New List(Of TSHInfo)
    Friend _d08Infos As New List(Of TSHInfo)
    Friend _d09Infos As New List(Of TSHInfo)
    Friend _d10Infos As New List(Of TSHInfo)
    Friend _d11Infos As New List(Of TSHInfo)
    Friend _d12Infos As New List(Of TSHInfo)
    Friend _d13Infos As New List(Of TSHInfo)
    Friend _d14Infos As New List(Of TSHInfo)
    Friend _d15Infos As New List(Of TSHInfo)
    Friend _d16Infos As New List(Of TSHInfo)
    Friend _d17Infos As New List(Of TSHInfo)
    Friend _d18Infos As New List(Of TSHInfo)
    Friend _d19Infos As New List(Of TSHInfo)
    Friend _d20Infos As New List(Of TSHInfo)
    Friend _d21Infos As New List(Of TSHInfo)
    Friend _d22Infos As New List(Of TSHInfo)
    Friend _d23Infos As New List(Of TSHInfo)
    Friend _d24Infos As New List(Of TSHInfo)
    Friend _d25Infos As New List(Of TSHInfo)
    Friend _d26Infos As New List(Of TSHInfo)
    Friend _d27Infos As New List(Of TSHInfo)
    Friend _d28Infos As New List(Of TSHInfo)
    Friend _d29Infos As New List(Of TSHInfo)
    Friend _d30Infos As New List(Of TSHInfo)
    Friend _d31Infos As New List(Of TSHInfo)

    ''' <summary>
    ''' Sum of SQty for each day's list, set by FillAbbr. A day with no rows sums to zero.
    ''' </summary>
    Private _sD01 As Decimal
    Private _sD02 As Decimal
    Private _sD03 As Decimal
    Private _sD04 As Decimal
    Private _sD05 As Decimal
    Private _sD06 As Decimal
    Private _sD07 As Decimal
    Private _sD08 As Decimal
    Private _sD09 As Decimal
    Private _sD10 As Decimal
    Private _sD11 As Decimal
    Private _sD12 As Decimal
    Private _sD13 As Decimal
    Private _sD14 As Decimal
    Private _sD15 As Decimal
    Private _sD16 As Decimal
    Private _sD17 As Decimal
    Private _sD18 As Decimal
    Private _sD19 As Decimal
    Private _sD20 As Decimal
    Private _sD21 As Decimal
    Private _sD22 As Decimal
    Private _sD23 As Decimal
    Private _sD24 As Decimal
    Private _sD25 As Decimal
    Private _sD26 As Decimal
    Private _sD27 As Decimal
    Private _sD28 As Decimal
    Private _sD29 As Decimal
    Private _sD30 As Decimal
    Private _sD31 As Decimal
    ''' <summary>
    ''' Set by FillApprStatus to empty, "Approved", "Reject", "LeavesReject" or "LeavesPending".
    ''' CheckBeforeEditing, Approve and Reject read it as their guard, and nothing here updates it
    ''' after those methods write to the database.
    ''' </summary>
    Private _tsStatus As String = String.Empty
    ''' <summary>
    ''' Becomes "Y" as soon as any loaded row reports itself locked; isLocked reads it. LockMe and
    ''' UnLockMe change the stored rows, not this field.
    ''' </summary>
    Private _isLocked As String = String.Empty
#End Region

#Region " Properties "

    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property
    ''' <summary>
    ''' Looks the description up in EMPInfoList on every call instead of returning the stored _name,
    ''' so it follows later changes to that list.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return EMPInfoList.GetDescription(_emplCode)

        End Get
    End Property
    Public ReadOnly Property AnalE0() As String
        Get
            Return _analE0
        End Get
    End Property
    Public ReadOnly Property AnalE1() As String
        Get
            Return _analE1
        End Get
    End Property
    Public ReadOnly Property AnalE2() As String
        Get
            Return _analE2
        End Get
    End Property
    Public ReadOnly Property AnalE3() As String
        Get
            Return _analE3
        End Get
    End Property
    Public ReadOnly Property AnalE4() As String
        Get
            Return _analE4
        End Get
    End Property
    Public ReadOnly Property AnalE5() As String
        Get
            Return _analE5
        End Get
    End Property
    Public ReadOnly Property AnalE6() As String
        Get
            Return _analE6
        End Get
    End Property

    Public ReadOnly Property AnalE7() As String
        Get
            Return _analE7
        End Get
    End Property
    Public ReadOnly Property AnalE8() As String
        Get
            Return _analE8
        End Get
    End Property
    Public ReadOnly Property AnalE9() As String
        Get
            Return _analE9
        End Get
    End Property

    ''' <summary>
    ''' Text for the period start date: an abbreviation, a formatted quantity, or empty, as decided
    ''' by FillAbbr.
    ''' </summary>
    Public ReadOnly Property D01() As String
        Get
            Return _d01
        End Get
    End Property

    Public ReadOnly Property D02() As String
        Get
            Return _d02
        End Get
    End Property

    Public ReadOnly Property D03() As String
        Get
            Return _d03
        End Get
    End Property

    Public ReadOnly Property D04() As String
        Get
            Return _d04
        End Get
    End Property
    Public ReadOnly Property D05() As String
        Get
            Return _d05
        End Get
    End Property
    Public ReadOnly Property D06() As String
        Get
            Return _d06
        End Get
    End Property
    Public ReadOnly Property D07() As String
        Get
            Return _d07
        End Get
    End Property
    Public ReadOnly Property D08() As String
        Get
            Return _d08
        End Get
    End Property
    Public ReadOnly Property D09() As String
        Get
            Return _d09
        End Get
    End Property
    Public ReadOnly Property D10() As String
        Get
            Return _d10
        End Get
    End Property

    Public ReadOnly Property D11() As String
        Get
            Return _d11
        End Get
    End Property


    Public ReadOnly Property D12() As String
        Get
            Return _d12
        End Get
    End Property

    Public ReadOnly Property D13() As String
        Get
            Return _d13
        End Get
    End Property

    Public ReadOnly Property D14() As String
        Get
            Return _d14
        End Get
    End Property

    Public ReadOnly Property D15() As String
        Get
            Return _d15
        End Get
    End Property

    Public ReadOnly Property D16() As String
        Get
            Return _d16
        End Get
    End Property

    Public ReadOnly Property D17() As String
        Get
            Return _d17
        End Get
    End Property

    Public ReadOnly Property D18() As String
        Get
            Return _d18
        End Get
    End Property


    Public ReadOnly Property D19() As String
        Get
            Return _d19
        End Get
    End Property

    Public ReadOnly Property D20() As String
        Get
            Return _d20
        End Get
    End Property

    Public ReadOnly Property D21() As String
        Get
            Return _d21
        End Get
    End Property

    Public ReadOnly Property D22() As String
        Get
            Return _d22
        End Get
    End Property

    Public ReadOnly Property D23() As String
        Get
            Return _d23
        End Get
    End Property

    Public ReadOnly Property D24() As String
        Get
            Return _d24
        End Get
    End Property

    Public ReadOnly Property D25() As String
        Get
            Return _d25
        End Get
    End Property

    Public ReadOnly Property D26() As String
        Get
            Return _d26
        End Get
    End Property

    Public ReadOnly Property D27() As String
        Get
            Return _d27
        End Get
    End Property

    Public ReadOnly Property D28() As String
        Get
            Return _d28
        End Get
    End Property

    Public ReadOnly Property D29() As String
        Get
            Return _d29
        End Get
    End Property

    Public ReadOnly Property D30() As String
        Get
            Return _d30
        End Get
    End Property

    Public ReadOnly Property D31() As String
        Get
            Return _d31
        End Get
    End Property

    ''' <summary>
    ''' Numeric total for day 1, the unformatted counterpart of D01. It is zero when that day has no
    ''' rows.
    ''' </summary>
    Public ReadOnly Property SD01() As Decimal
        Get
            Return _sD01
        End Get
    End Property
    Public ReadOnly Property SD02() As Decimal
        Get
            Return _sD02
        End Get
    End Property


    Public ReadOnly Property SD03() As Decimal
        Get
            Return _sD03
        End Get
    End Property
    Public ReadOnly Property SD04() As Decimal
        Get
            Return _sD04
        End Get
    End Property
    Public ReadOnly Property SD05() As Decimal
        Get
            Return _sD05
        End Get
    End Property
    Public ReadOnly Property SD06() As Decimal
        Get
            Return _sD06
        End Get
    End Property
    Public ReadOnly Property SD07() As Decimal
        Get
            Return _sD07
        End Get
    End Property
    Public ReadOnly Property SD08() As Decimal
        Get
            Return _sD08
        End Get
    End Property
    Public ReadOnly Property SD09() As Decimal
        Get
            Return _sD09
        End Get
    End Property
    Public ReadOnly Property SD10() As Decimal
        Get
            Return _sD10
        End Get
    End Property

    Public ReadOnly Property SD11() As Decimal
        Get
            Return _sD11
        End Get
    End Property


    Public ReadOnly Property SD12() As Decimal
        Get
            Return _sD12
        End Get
    End Property

    Public ReadOnly Property SD13() As Decimal
        Get
            Return _sD13
        End Get
    End Property

    Public ReadOnly Property SD14() As Decimal
        Get
            Return _sD14
        End Get
    End Property

    Public ReadOnly Property SD15() As Decimal
        Get
            Return _sD15
        End Get
    End Property

    Public ReadOnly Property SD16() As Decimal
        Get
            Return _sD16
        End Get
    End Property

    Public ReadOnly Property SD17() As Decimal
        Get
            Return _sD17
        End Get
    End Property

    Public ReadOnly Property SD18() As Decimal
        Get
            Return _sD18
        End Get
    End Property


    Public ReadOnly Property SD19() As Decimal
        Get
            Return _sD19
        End Get
    End Property

    Public ReadOnly Property SD20() As Decimal
        Get
            Return _sD20
        End Get
    End Property

    Public ReadOnly Property SD21() As Decimal
        Get
            Return _sD21
        End Get
    End Property

    Public ReadOnly Property SD22() As Decimal
        Get
            Return _sD22
        End Get
    End Property

    Public ReadOnly Property SD23() As Decimal
        Get
            Return _sD23
        End Get
    End Property

    Public ReadOnly Property SD24() As Decimal
        Get
            Return _sD24
        End Get
    End Property

    Public ReadOnly Property SD25() As Decimal
        Get
            Return _sD25
        End Get
    End Property

    Public ReadOnly Property SD26() As Decimal
        Get
            Return _sD26
        End Get
    End Property

    Public ReadOnly Property SD27() As Decimal
        Get
            Return _sD27
        End Get
    End Property

    Public ReadOnly Property SD28() As Decimal
        Get
            Return _sD28
        End Get
    End Property

    Public ReadOnly Property SD29() As Decimal
        Get
            Return _sD29
        End Get
    End Property

    Public ReadOnly Property SD30() As Decimal
        Get
            Return _sD30
        End Get
    End Property

    Public ReadOnly Property SD31() As Decimal
        Get
            Return _sD31
        End Get
    End Property
    ''' <summary>
    ''' The single status that FillApprStatus derived from all loaded rows, not only those inside
    ''' the date window.
    ''' </summary>
    Public ReadOnly Property TsStatus() As String
        Get
            Return _tsStatus
        End Get
    End Property

    ''' <summary>
    ''' Gives CSLA the employee code as the object's identity. The period is not part of the
    ''' identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _emplCode
    End Function

#End Region

#Region " Common properties "
    ''' <summary>
    ''' Compares the trimmed employee code with the trimmed ToString of the argument, so " E01 "
    ''' against "E01" returns 0. The argument is taken as a code, not as another TSAInfo, and a
    ''' Nothing argument throws on ToString. The &lt; and &gt; operators follow the file's Option
    ''' Compare setting.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

        Dim ID As String = IDObject.ToString
        Dim checkID As String = ID.Trim
        If _emplCode.Trim < checkID Then
            Return -1
        ElseIf _emplCode.Trim > checkID Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns the same employee code as GetIdValue and EmplCode.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _emplCode
        End Get
    End Property


    ''' <summary>
    ''' Always returns an empty string; no look-up text is kept.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored _name field, unlike Name, which queries EMPInfoList each time.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _name
        End Get
    End Property
    Public Sub InvalidateCache()
    End Sub
#End Region

#Region " Built-in validate rules "
    ''' <summary>
    ''' pStartDate must be parseable by SmartDate.Parse. The window runs from that date through one
    ''' month later minus a day, so a start on the 15th covers the 15th through the 14th of the next
    ''' month. Each row inside the window goes to the day list numbered by its offset plus one.
    ''' Because a month has at most 31 days, the offset is at most 30, and every in-window row lands
    ''' in one of the 31 cases.
    ''' </summary>
    Friend Sub LoadValuesFrom(ByVal tsh As List(Of TSHInfo), ByVal pStartDate As String)
        ' Only the date part is kept, so the day offsets below count whole calendar days.
        Dim thatDate As DateTime = velvatix.Helper.SmartDate.Parse(pStartDate).Date
        Dim dateTo As DateTime = thatDate.AddMonths(1).AddDays(-1)
        For Each curTSH As TSHInfo In tsh
            ' Runs before the window test, so a locked row outside the window still marks the
            ' whole object locked. Once _isLocked is "Y", the isLocked call short-circuits the
            ' check for later rows.
            If Not isLocked() AndAlso curTSH.isLocked Then
                _isLocked = "Y"
            End If
            Dim thisDateSpan As TimeSpan
            ' Dropping the time of day makes a row stamped late on the start date give a zero span
            ' and so count as day 1.
            Dim thisDate = curTSH._timesheetDate.Date
            ' Out-of-window rows are skipped for the day lists only. The full tsh list still goes
            ' to FillApprStatus below, so those rows affect the status.
            If thisDate < thatDate OrElse thisDate > dateTo Then Continue For
            thisDateSpan = thisDate - thatDate
            Dim thisDayInt As Integer
            ' The +1 turns a zero span into day 1. For a start on the 1st of a 30-day month, the
            ' last day maps to 30 and the day 31 list stays empty.
            thisDayInt = thisDateSpan.Days + 1
            Select Case thisDayInt
                Case 1
                    Me._d01Infos.Add(curTSH)
                Case 2
                    Me._d02Infos.Add(curTSH)
                Case 3
                    Me._d03Infos.Add(curTSH)
                Case 4
                    Me._d04Infos.Add(curTSH)
                Case 5
                    Me._d05Infos.Add(curTSH)
                Case 6
                    Me._d06Infos.Add(curTSH)
                Case 7
                    Me._d07Infos.Add(curTSH)
                Case 8
                    Me._d08Infos.Add(curTSH)
                Case 9
                    Me._d09Infos.Add(curTSH)
                Case 10
                    Me._d10Infos.Add(curTSH)
                Case 11
                    Me._d11Infos.Add(curTSH)
                Case 12
                    Me._d12Infos.Add(curTSH)
                Case 13
                    Me._d13Infos.Add(curTSH)
                Case 14
                    Me._d14Infos.Add(curTSH)
                Case 15
                    Me._d15Infos.Add(curTSH)
                Case 16
                    Me._d16Infos.Add(curTSH)
                Case 17
                    Me._d17Infos.Add(curTSH)
                Case 18
                    Me._d18Infos.Add(curTSH)
                Case 19
                    Me._d19Infos.Add(curTSH)
                Case 20
                    Me._d20Infos.Add(curTSH)
                Case 21
                    Me._d21Infos.Add(curTSH)
                Case 22
                    Me._d22Infos.Add(curTSH)
                Case 23
                    Me._d23Infos.Add(curTSH)
                Case 24
                    Me._d24Infos.Add(curTSH)
                Case 25
                    Me._d25Infos.Add(curTSH)
                Case 26
                    Me._d26Infos.Add(curTSH)
                Case 27
                    Me._d27Infos.Add(curTSH)
                Case 28
                    Me._d28Infos.Add(curTSH)
                Case 29
                    Me._d29Infos.Add(curTSH)
                Case 30
                    Me._d30Infos.Add(curTSH)
                Case 31
                    Me._d31Infos.Add(curTSH)
            End Select
        Next
        ' Must run after the loop, because FillAbbr reads the day lists. FillApprStatus also
        ' relies on _period, which only the NewTSAInfo factory sets.
        FillAbbr()
        FillApprStatus(tsh)
        FillAnalysisE()
    End Sub

    ''' <summary>
    ''' For each day, FillAbbr stores the SQty total and then picks the display text. A single row
    ''' whose TsGroup is a key in the reverse abbreviation dictionary shows its DisplayTSA. Any
    ''' other single row, or a day with several rows, shows the total formatted as "#.#". With that
    ''' format 7.24 shows as "7.2", 8 as "8", 0.5 as ".5" and 0 as an empty string.
    ''' </summary>
    Private Sub FillAbbr()
        ' Loaded once and shared by all 31 day blocks below; abbrValue is reused from block to
        ' block as scratch.
        Dim abbrDic As Dictionary(Of String, ABBR) = TSAbbreviation.GetReverseABBRDic
        Dim abbrValue As String = String.Empty
        ' The total is taken before the display choice, so SD01 holds the sum even when D01 ends
        ' up showing an abbreviation.
        _sD01 = _d01Infos.Sum(Function(itm) itm.SQty)
        ' Only one row is looked up in the dictionary. Two rows on the same day, even in the same
        ' group, always fall to the numeric branch.
        If _d01Infos.Count = 1 Then
            abbrValue = _d01Infos(0).TsGroup
            ' TsGroup must not be Nothing here, since Dictionary.ContainsKey throws
            ' ArgumentNullException on a null key.
            If abbrDic.ContainsKey(abbrValue) Then
                _d01 = abbrDic(abbrValue).DisplayTSA
                ' Nz receives the single row's formatted SQty as its second argument. For one row
                ' that equals the formatted total, since the sum of one row is that row's
                ' quantity.
                _d01 = Nz(_d01, String.Format("{0:#.#}", _d01Infos(0).SQty))
            Else
                ' The group has no abbreviation, so the day shows its quantity, for example 7.5
                ' shows as "7.5".
                _d01 = String.Format("{0:#.#}", _sD01)

            End If
            
        ElseIf _d01Infos.Count > 1 Then
            ' With several rows, the day shows their formatted sum, for example rows of 4 and 3.5
            ' show "7.5".
            _d01 = String.Format("{0:#.#}", _sD01)
        End If
            ' Days 2 through 31 repeat the day 1 block unchanged, each with its own list, total
            ' field and display field. A change to the display rule has to be made in all 31
            ' blocks to keep the days consistent.
            _sD02 = _d02Infos.Sum(Function(itm) itm.SQty)
        If _d02Infos.Count = 1 Then
            abbrValue = _d02Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d02 = abbrDic(abbrValue).DisplayTSA
                _d02 = Nz(_d02, String.Format("{0:#.#}", _d02Infos(0).SQty))
            Else
                _d02 = String.Format("{0:#.#}", _sD02)

            End If

        ElseIf _d02Infos.Count > 1 Then
            _d02 = String.Format("{0:#.#}", _sD02)

        End If
            _sD03 = _d03Infos.Sum(Function(itm) itm.SQty)
        If _d03Infos.Count = 1 Then
            abbrValue = _d03Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d03 = abbrDic(abbrValue).DisplayTSA
                _d03 = Nz(_d03, String.Format("{0:#.#}", _d03Infos(0).SQty))
            Else
                _d03 = String.Format("{0:#.#}", _sD03)

            End If

        ElseIf _d03Infos.Count > 1 Then
            _d03 = String.Format("{0:#.#}", _sD03)

        End If
            _sD04 = _d04Infos.Sum(Function(itm) itm.SQty)
        If _d04Infos.Count = 1 Then
            abbrValue = _d04Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d04 = abbrDic(abbrValue).DisplayTSA
                _d04 = Nz(_d04, String.Format("{0:#.#}", _d04Infos(0).SQty))
            Else
                _d04 = String.Format("{0:#.#}", _sD04)

            End If

        ElseIf _d04Infos.Count > 1 Then
            _d04 = String.Format("{0:#.#}", _sD04)

        End If
            _sD05 = _d05Infos.Sum(Function(itm) itm.SQty)
        If _d05Infos.Count = 1 Then
            abbrValue = _d05Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d05 = abbrDic(abbrValue).DisplayTSA
                _d05 = Nz(_d05, String.Format("{0:#.#}", _d05Infos(0).SQty))
            Else
                _d05 = String.Format("{0:#.#}", _sD05)

            End If

        ElseIf _d05Infos.Count > 1 Then
            _d05 = String.Format("{0:#.#}", _sD05)

        End If
            _sD06 = _d06Infos.Sum(Function(itm) itm.SQty)
        If _d06Infos.Count = 1 Then
            abbrValue = _d06Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d06 = abbrDic(abbrValue).DisplayTSA
                _d06 = Nz(_d06, String.Format("{0:#.#}", _d06Infos(0).SQty))
            Else
                _d06 = String.Format("{0:#.#}", _sD06)

            End If

        ElseIf _d06Infos.Count > 1 Then
            _d06 = String.Format("{0:#.#}", _sD06)

        End If
            _sD07 = _d07Infos.Sum(Function(itm) itm.SQty)
        If _d07Infos.Count = 1 Then
            abbrValue = _d07Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d07 = abbrDic(abbrValue).DisplayTSA
                _d07 = Nz(_d07, String.Format("{0:#.#}", _d07Infos(0).SQty))
            Else
                _d07 = String.Format("{0:#.#}", _sD07)

            End If

        ElseIf _d07Infos.Count > 1 Then
            _d07 = String.Format("{0:#.#}", _sD07)

        End If
            _sD08 = _d08Infos.Sum(Function(itm) itm.SQty)
        If _d08Infos.Count = 1 Then
            abbrValue = _d08Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d08 = abbrDic(abbrValue).DisplayTSA
                _d08 = Nz(_d08, String.Format("{0:#.#}", _d08Infos(0).SQty))
            Else
                _d08 = String.Format("{0:#.#}", _sD08)

            End If

        ElseIf _d08Infos.Count > 1 Then
            _d08 = String.Format("{0:#.#}", _sD08)

        End If
            _sD09 = _d09Infos.Sum(Function(itm) itm.SQty)
        If _d09Infos.Count = 1 Then
            abbrValue = _d09Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d09 = abbrDic(abbrValue).DisplayTSA
                _d09 = Nz(_d09, String.Format("{0:#.#}", _d09Infos(0).SQty))
            Else
                _d09 = String.Format("{0:#.#}", _sD09)

            End If

        ElseIf _d09Infos.Count > 1 Then
            _d09 = String.Format("{0:#.#}", _sD09)

        End If
            _sD10 = _d10Infos.Sum(Function(itm) itm.SQty)
        If _d10Infos.Count = 1 Then
            abbrValue = _d10Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d10 = abbrDic(abbrValue).DisplayTSA
                _d10 = Nz(_d10, String.Format("{0:#.#}", _d10Infos(0).SQty))
            Else
                _d10 = String.Format("{0:#.#}", _sD10)

            End If

        ElseIf _d10Infos.Count > 1 Then
            _d10 = String.Format("{0:#.#}", _sD10)

        End If
            _sD11 = _d11Infos.Sum(Function(itm) itm.SQty)
        If _d11Infos.Count = 1 Then
            abbrValue = _d11Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d11 = abbrDic(abbrValue).DisplayTSA
                _d11 = Nz(_d11, String.Format("{0:#.#}", _d11Infos(0).SQty))
            Else
                _d11 = String.Format("{0:#.#}", _sD11)

            End If

        ElseIf _d11Infos.Count > 1 Then
            _d11 = String.Format("{0:#.#}", _sD11)

        End If
            _sD12 = _d12Infos.Sum(Function(itm) itm.SQty)
        If _d12Infos.Count = 1 Then
            abbrValue = _d12Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d12 = abbrDic(abbrValue).DisplayTSA
                _d12 = Nz(_d12, String.Format("{0:#.#}", _d12Infos(0).SQty))
            Else
                _d12 = String.Format("{0:#.#}", _sD12)

            End If

        ElseIf _d12Infos.Count > 1 Then
            _d12 = String.Format("{0:#.#}", _sD12)

        End If
            _sD13 = _d13Infos.Sum(Function(itm) itm.SQty)
        If _d13Infos.Count = 1 Then
            abbrValue = _d13Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d13 = abbrDic(abbrValue).DisplayTSA
                _d13 = Nz(_d13, String.Format("{0:#.#}", _d13Infos(0).SQty))
            Else
                _d13 = String.Format("{0:#.#}", _sD13)

            End If

        ElseIf _d13Infos.Count > 1 Then
            _d13 = String.Format("{0:#.#}", _sD13)

        End If
            _sD14 = _d14Infos.Sum(Function(itm) itm.SQty)
        If _d14Infos.Count = 1 Then
            abbrValue = _d14Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d14 = abbrDic(abbrValue).DisplayTSA
                _d14 = Nz(_d14, String.Format("{0:#.#}", _d14Infos(0).SQty))
            Else
                _d14 = String.Format("{0:#.#}", _sD14)

            End If

        ElseIf _d14Infos.Count > 1 Then
            _d14 = String.Format("{0:#.#}", _sD14)

        End If
            _sD15 = _d15Infos.Sum(Function(itm) itm.SQty)
        If _d15Infos.Count = 1 Then
            abbrValue = _d15Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d15 = abbrDic(abbrValue).DisplayTSA
                _d15 = Nz(_d15, String.Format("{0:#.#}", _d15Infos(0).SQty))
            Else
                _d15 = String.Format("{0:#.#}", _sD15)

            End If

        ElseIf _d15Infos.Count > 1 Then
            _d15 = String.Format("{0:#.#}", _sD15)

        End If
            _sD16 = _d16Infos.Sum(Function(itm) itm.SQty)
        If _d16Infos.Count = 1 Then
            abbrValue = _d16Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d16 = abbrDic(abbrValue).DisplayTSA
                _d16 = Nz(_d16, String.Format("{0:#.#}", _d16Infos(0).SQty))
            Else
                _d16 = String.Format("{0:#.#}", _sD16)

            End If

        ElseIf _d16Infos.Count > 1 Then
            _d16 = String.Format("{0:#.#}", _sD16)

        End If
            _sD17 = _d17Infos.Sum(Function(itm) itm.SQty)
        If _d17Infos.Count = 1 Then
            abbrValue = _d17Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d17 = abbrDic(abbrValue).DisplayTSA
                _d17 = Nz(_d17, String.Format("{0:#.#}", _d17Infos(0).SQty))
            Else
                _d17 = String.Format("{0:#.#}", _sD17)

            End If

        ElseIf _d17Infos.Count > 1 Then
            _d17 = String.Format("{0:#.#}", _sD17)

        End If
            _sD18 = _d18Infos.Sum(Function(itm) itm.SQty)
        If _d18Infos.Count = 1 Then
            abbrValue = _d18Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d18 = abbrDic(abbrValue).DisplayTSA
                _d18 = Nz(_d18, String.Format("{0:#.#}", _d18Infos(0).SQty))
            Else
                _d18 = String.Format("{0:#.#}", _sD18)

            End If

        ElseIf _d18Infos.Count > 1 Then
            _d18 = String.Format("{0:#.#}", _sD18)

        End If
            _sD19 = _d19Infos.Sum(Function(itm) itm.SQty)
        If _d19Infos.Count = 1 Then
            abbrValue = _d19Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d19 = abbrDic(abbrValue).DisplayTSA
                _d19 = Nz(_d19, String.Format("{0:#.#}", _d19Infos(0).SQty))
            Else
                _d19 = String.Format("{0:#.#}", _sD19)

            End If

        ElseIf _d19Infos.Count > 1 Then
            _d19 = String.Format("{0:#.#}", _sD19)

        End If
            _sD20 = _d20Infos.Sum(Function(itm) itm.SQty)
        If _d20Infos.Count = 1 Then
            abbrValue = _d20Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d20 = abbrDic(abbrValue).DisplayTSA
                _d20 = Nz(_d20, String.Format("{0:#.#}", _d20Infos(0).SQty))
            Else
                _d20 = String.Format("{0:#.#}", _sD20)

            End If

        ElseIf _d20Infos.Count > 1 Then
            _d20 = String.Format("{0:#.#}", _sD20)

        End If
            _sD21 = _d21Infos.Sum(Function(itm) itm.SQty)
        If _d21Infos.Count = 1 Then
            abbrValue = _d21Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d21 = abbrDic(abbrValue).DisplayTSA
                _d21 = Nz(_d21, String.Format("{0:#.#}", _d21Infos(0).SQty))
            Else
                _d21 = String.Format("{0:#.#}", _sD21)

            End If

        ElseIf _d21Infos.Count > 1 Then
            _d21 = String.Format("{0:#.#}", _sD21)

        End If
            _sD22 = _d22Infos.Sum(Function(itm) itm.SQty)
        If _d22Infos.Count = 1 Then
            abbrValue = _d22Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d22 = abbrDic(abbrValue).DisplayTSA
                _d22 = Nz(_d22, String.Format("{0:#.#}", _d22Infos(0).SQty))
            Else
                _d22 = String.Format("{0:#.#}", _sD22)

            End If

        ElseIf _d22Infos.Count > 1 Then
            _d22 = String.Format("{0:#.#}", _sD22)

        End If
            _sD23 = _d23Infos.Sum(Function(itm) itm.SQty)
        If _d23Infos.Count = 1 Then
            abbrValue = _d23Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d23 = abbrDic(abbrValue).DisplayTSA
                _d23 = Nz(_d23, String.Format("{0:#.#}", _d23Infos(0).SQty))
            Else
                _d23 = String.Format("{0:#.#}", _sD23)

            End If

        ElseIf _d23Infos.Count > 1 Then
            _d23 = String.Format("{0:#.#}", _sD23)

        End If
            _sD24 = _d24Infos.Sum(Function(itm) itm.SQty)
        If _d24Infos.Count = 1 Then
            abbrValue = _d24Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d24 = abbrDic(abbrValue).DisplayTSA
                _d24 = Nz(_d24, String.Format("{0:#.#}", _d24Infos(0).SQty))
            Else
                _d24 = String.Format("{0:#.#}", _sD24)

            End If

        ElseIf _d24Infos.Count > 1 Then
            _d24 = String.Format("{0:#.#}", _sD24)

        End If
            _sD25 = _d25Infos.Sum(Function(itm) itm.SQty)
        If _d25Infos.Count = 1 Then
            abbrValue = _d25Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d25 = abbrDic(abbrValue).DisplayTSA
                _d25 = Nz(_d25, String.Format("{0:#.#}", _d25Infos(0).SQty))
            Else
                _d25 = String.Format("{0:#.#}", _sD25)

            End If

        ElseIf _d25Infos.Count > 1 Then
            _d25 = String.Format("{0:#.#}", _sD25)

        End If
            _sD26 = _d26Infos.Sum(Function(itm) itm.SQty)
        If _d26Infos.Count = 1 Then
            abbrValue = _d26Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d26 = abbrDic(abbrValue).DisplayTSA
                _d26 = Nz(_d26, String.Format("{0:#.#}", _d26Infos(0).SQty))
            Else
                _d26 = String.Format("{0:#.#}", _sD26)

            End If

        ElseIf _d26Infos.Count > 1 Then
            _d26 = String.Format("{0:#.#}", _sD26)

        End If
            _sD27 = _d27Infos.Sum(Function(itm) itm.SQty)
        If _d27Infos.Count = 1 Then
            abbrValue = _d27Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d27 = abbrDic(abbrValue).DisplayTSA
                _d27 = Nz(_d27, String.Format("{0:#.#}", _d27Infos(0).SQty))
            Else
                _d27 = String.Format("{0:#.#}", _sD27)

            End If

        ElseIf _d27Infos.Count > 1 Then
            _d27 = String.Format("{0:#.#}", _sD27)

        End If
            _sD28 = _d28Infos.Sum(Function(itm) itm.SQty)
        If _d28Infos.Count = 1 Then
            abbrValue = _d28Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d28 = abbrDic(abbrValue).DisplayTSA
                _d28 = Nz(_d28, String.Format("{0:#.#}", _d28Infos(0).SQty))
            Else
                _d28 = String.Format("{0:#.#}", _sD28)

            End If

        ElseIf _d28Infos.Count > 1 Then
            _d28 = String.Format("{0:#.#}", _sD28)

        End If
            _sD29 = _d29Infos.Sum(Function(itm) itm.SQty)
        If _d29Infos.Count = 1 Then
            abbrValue = _d29Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d29 = abbrDic(abbrValue).DisplayTSA
                _d29 = Nz(_d29, String.Format("{0:#.#}", _d29Infos(0).SQty))
            Else
                _d29 = String.Format("{0:#.#}", _sD29)

            End If

        ElseIf _d29Infos.Count > 1 Then
            _d29 = String.Format("{0:#.#}", _sD29)

        End If
            _sD30 = _d30Infos.Sum(Function(itm) itm.SQty)
        If _d30Infos.Count = 1 Then
            abbrValue = _d30Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d30 = abbrDic(abbrValue).DisplayTSA
                _d30 = Nz(_d30, String.Format("{0:#.#}", _d30Infos(0).SQty))
            Else
                _d30 = String.Format("{0:#.#}", _sD30)

            End If

        ElseIf _d30Infos.Count > 1 Then
            _d30 = String.Format("{0:#.#}", _sD30)

        End If
            ' This is the last day block. After it, each day that had rows has its display text
            ' and total set. Days without rows keep their earlier display value, which is empty on
            ' a fresh instance.
            _sD31 = _d31Infos.Sum(Function(itm) itm.SQty)
        If _d31Infos.Count = 1 Then
            abbrValue = _d31Infos(0).TsGroup
            If abbrDic.ContainsKey(abbrValue) Then
                _d31 = abbrDic(abbrValue).DisplayTSA
                _d31 = Nz(_d31, String.Format("{0:#.#}", _d31Infos(0).SQty))
            Else
                _d31 = String.Format("{0:#.#}", _sD31)

            End If

        ElseIf _d31Infos.Count > 1 Then
            _d31 = String.Format("{0:#.#}", _sD31)

        End If
    End Sub

    ''' <summary>
    ''' Checks are tried in order: an empty list, then all rows approved, then all rows rejected,
    ''' then a scan of leave rows. If none of them assigns a value, _tsStatus keeps what it held,
    ''' which is empty on a fresh instance. Example: with three rows, two "Approved" and one blank,
    ''' apprCount is 2, not 3, so the code moves on to the reject count and then the leave scan.
    ''' </summary>
    Private Sub FillApprStatus(ByVal tsh As List(Of TSHInfo))
        ' An empty list gives an empty status and skips the leave lookup and its QDFactory call.
        If tsh.Count = 0 Then
            _tsStatus = String.Empty
            Exit Sub
        End If
        ' StartsWith with OrdinalIgnoreCase also counts statuses such as "Approved.LR" as
        ' approved, so a mix of "Approved" and "Approved.LR" rows yields "Approved".
        Dim apprCount As Integer = tsh.Where(Function(itm) itm.TsStatus.StartsWith("Approved", StringComparison.OrdinalIgnoreCase)).Count
        If apprCount = tsh.Count Then
            _tsStatus = "Approved"
        Else
            ' Every row must match "Reject"; a single row in any other state sends the code on to
            ' the leave scan.
            Dim rejectCount As Integer = tsh.Where(Function(itm) itm.TsStatus.MatchesRegExp("Reject", True)).Count
            If rejectCount = tsh.Count Then
                _tsStatus = "Reject"
            Else
                ' The leave list holds line numbers as strings for this employee and period. It is
                ' compared with LineNo.ToString below, so both sides must use the same text form
                ' of the number.
                Dim leavesList As List(Of String) = QDFactory.GetAllLeavesInPeriod(_emplCode, _period)
                For Each curTSH As TSHInfo In tsh
                    If leavesList.Contains(curTSH.LineNo.ToString) Then
                        ' Uses exact = comparisons rather than the prefix or pattern checks above,
                        ' so only the literal "Reject" and the empty string trigger the leave
                        ' statuses.
                        If curTSH.TsStatus = "Reject" Then
                            _tsStatus = "LeavesReject"
                            ' Exit For means the first qualifying leave row, in list order,
                            ' decides between LeavesReject and LeavesPending.
                            Exit For
                        ElseIf curTSH.TsStatus = "" Then  ' LEAVES BUT NOT APPROVED YET
                            _tsStatus = "LeavesPending"
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the ten analysis values once, at load time. Later changes to the employee record show
    ''' up only after a reload, unlike Name, which is looked up on each call.
    ''' </summary>
    Private Sub FillAnalysisE()
        Dim anEMPInfo As EMPInfo = EMPInfoList.GetEMPInfo(_emplCode)
        _analE0 = anEMPInfo.AnalE0
        _analE1 = anEMPInfo.AnalE1
        _analE2 = anEMPInfo.AnalE2
        _analE3 = anEMPInfo.AnalE3
        _analE4 = anEMPInfo.AnalE4
        _analE5 = anEMPInfo.AnalE5
        _analE6 = anEMPInfo.AnalE6
        _analE7 = anEMPInfo.AnalE7
        _analE8 = anEMPInfo.AnalE8
        _analE9 = anEMPInfo.AnalE9
    End Sub

#End Region


#Region " IApprove members "

    ''' <summary>
    ''' Builds the link key as the type, then "#", the employee code, "_" and the raw period;
    ''' employee "E01" with period "12" gives "TSM#E01_12". It uses _period as stored, not the
    ''' parsed SqlPeriod text.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}_{2}", Get_TransType, _emplCode, _period)
    End Function

    ''' <summary>
    ''' The same literal "TSM" that every SQL statement here uses in its SITE filter.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "TSM"
    End Function

    ''' <summary>
    ''' Relies on _tsStatus from the last load. Only a status matching "Approved" blocks editing;
    ''' "Reject" and the two leave statuses let it go on.
    ''' </summary>
    Public Sub CheckBeforeEditing()
        If _tsStatus.MatchesRegExp("Approved", True) Then
            ExceptionThower.BusinessRuleStop( _
                "Timesheet is approved. You can not edit/delete it anymore")
        End If
    End Sub

    ''' <summary>
    ''' Stops with a business-rule exception if the loaded status matches "Approved". Otherwise it
    ''' updates the stored rows in one of two ways, depending on whether the employee has leave rows
    ''' in the period. Every updated row gets status 'Approved', today's date, the current user code
    ''' and the notes.
    ''' </summary>
    Public Sub Approve(ByVal pNotes As String) Implements IApprovable.Approve

        Dim note As String = String.Empty
        ' The notes text reaches note through ClassSchema(Of TSH).SetSubData, which is given the
        ' "_apprNotes" field name along with pNotes.
        ClassSchema(Of TSH).SetSubData("_apprNotes", pNotes, note)
        ' Doubling single quotes lets the notes sit inside a quoted SQL literal, so O'Neil becomes
        ' O''Neil. A Nothing result becomes an empty string first.
        note = If(note, String.Empty).Replace("'", "''")

        'Timesheet contains leaves entries and they should be approved
        ' separately, so , if timesheet is for user who has leaves submitted and approved
        ' then don't change any status of leaves

        If _tsStatus.MatchesRegExp("Approved", True) Then
            ExceptionThower.BusinessRuleStop( _
                "Timesheet Entry has been approved already")
        Else
            ' Leave line numbers are joined with commas for the IN list; {"12","15"} becomes
            ' "12,15". The join happens only when the list is non-empty, so the IN clause is never
            ' built from an empty string.
            Dim leavesTSHList As List(Of String) = QDFactory.GetLeavesTSHInPeriod(_emplCode, _period)
            Dim leavesTSHsep As String = String.Empty
            If leavesTSHList.Count > 0 Then leavesTSHsep = String.Join(",", leavesTSHList.ToArray)
            Dim aStr As String = String.Empty
            If leavesTSHList.Count > 0 Then
                ' Two statements are separated by a GO_Splitter line. The first approves every
                ' non-leave row not yet 'Approved'. The second turns only leave rows whose status
                ' is exactly 'Approved.LR' into 'Approved', so leave rows that are pending or
                ' rejected keep their status.
                aStr = <Script><![CDATA[
UPDATE velvatix_HR_TIMESHEET]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ 
SET TS_STATUS='Approved', APPR_DATE=]]><%= Today.ToSunDate %><![CDATA[, APPR_BY=']]><%= Context.velvatixContext.CurrentUserCode %><![CDATA[',APPR_NOTES=']]><%= note %><![CDATA[']]><![CDATA[
WHERE SITE='TSM' AND (NOT LINE_NO IN (]]><%= leavesTSHsep %><![CDATA[)) AND PERIOD=]]><%= SqlPeriod() %><![CDATA[ AND EMPL_CODE=']]><%= SqlText(_emplCode) %><![CDATA[' AND TS_STATUS <>'Approved'

GO_Splitter

UPDATE velvatix_HR_TIMESHEET]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ 
SET TS_STATUS='Approved', APPR_DATE=]]><%= Today.ToSunDate %><![CDATA[, APPR_BY=']]><%= Context.velvatixContext.CurrentUserCode %><![CDATA[',APPR_NOTES=']]><%= note %><![CDATA[']]><![CDATA[
WHERE SITE='TSM' AND (LINE_NO IN (]]><%= leavesTSHsep %><![CDATA[)) AND PERIOD=]]><%= SqlPeriod() %><![CDATA[ AND EMPL_CODE=']]><%= SqlText(_emplCode) %><![CDATA[' AND TS_STATUS='Approved.LR'

]]></>.Value.Trim

            Else
                ' With no leave rows, one statement approves every row for the employee and period
                ' that is not already 'Approved'.
                aStr = <Script><![CDATA[
UPDATE velvatix_HR_TIMESHEET]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ 
SET TS_STATUS='Approved', APPR_DATE=]]><%= Today.ToSunDate %><![CDATA[, APPR_BY=']]><%= Context.velvatixContext.CurrentUserCode %><![CDATA[',APPR_NOTES=']]><%= note %><![CDATA[']]><![CDATA[
WHERE SITE='TSM' AND PERIOD=]]><%= SqlPeriod() %><![CDATA[ AND EMPL_CODE=']]><%= SqlText(_emplCode) %><![CDATA[' AND TS_STATUS <>'Approved']]></>.Value.Trim

            End If
            ' The row count returned by RunInsertUpdate is not checked, and _tsStatus is not
            ' changed. This object still shows its old status until it is reloaded.
            SQLCommander.RunInsertUpdate(aStr, "", 0)
        End If
    End Sub
    ''' <summary>
    ''' Stops if the loaded status matches "Approved" or "Reject". Otherwise it sets rows to
    ''' 'Reject' with the same date, user and notes columns that Approve writes.
    ''' </summary>
    Public Sub Reject(ByVal pNotes As String) Implements IApprovable.Reject

        Dim note As String = String.Empty
        ClassSchema(Of TSH).SetSubData("_apprNotes", pNotes, note)
        ' Same quote doubling as in Approve, applied to the notes before they go into the SQL
        ' literal.
        note = If(note, String.Empty).Replace("'", "''")

        If _tsStatus.MatchesRegExp("Approved|Reject", True) Then
            ExceptionThower.BusinessRuleStop( _
                "Timesheet Entry has been finished already")
        Else
            Dim leavesTSHList As List(Of String) = QDFactory.GetLeavesTSHInPeriod(_emplCode, _period)
            Dim leavesTSHsep As String = String.Empty
            If leavesTSHList.Count > 0 Then leavesTSHsep = String.Join(",", leavesTSHList.ToArray)
            Dim aStr As String = String.Empty
            ' When leave rows exist, only non-leave rows are rejected. Unlike Approve, there is no
            ' second statement, so leave rows keep whatever status they have.
            If leavesTSHList.Count > 0 Then
                aStr = <Script><![CDATA[
UPDATE velvatix_HR_TIMESHEET]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ 
SET TS_STATUS='Reject', APPR_DATE=]]><%= Today.ToSunDate %><![CDATA[, APPR_BY=']]><%= Context.velvatixContext.CurrentUserCode %><![CDATA[',APPR_NOTES=']]><%= note %><![CDATA[']]><![CDATA[
WHERE SITE='TSM' AND (NOT LINE_NO IN (]]><%= leavesTSHsep %><![CDATA[)) AND PERIOD=]]><%= SqlPeriod() %><![CDATA[ AND EMPL_CODE=']]><%= SqlText(_emplCode) %><![CDATA[' AND TS_STATUS <>'Reject' ]]></>.Value.Trim
            Else
                ' With no leave rows, every row not already 'Reject' is rejected.
                aStr = <Script><![CDATA[
UPDATE velvatix_HR_TIMESHEET]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ 
SET TS_STATUS='Reject', APPR_DATE=]]><%= Today.ToSunDate %><![CDATA[, APPR_BY=']]><%= Context.velvatixContext.CurrentUserCode %><![CDATA[',APPR_NOTES=']]><%= note %><![CDATA[']]><![CDATA[
WHERE SITE='TSM' AND PERIOD=]]><%= SqlPeriod() %><![CDATA[ AND EMPL_CODE=']]><%= SqlText(_emplCode) %><![CDATA[' AND TS_STATUS <>'Reject' ]]></>.Value.Trim

            End If
            ' As in Approve, the result is not checked and the loaded status on this object is
            ' left as it was.
            SQLCommander.RunInsertUpdate(aStr, "", 0)
        End If
    End Sub


    ''' <summary>
    ''' Has no status guard. It clears status, approval date, approver and notes only on rows whose
    ''' status is exactly 'Approved'. Rows in 'Approved.LR', 'Reject' or blank are left untouched.
    ''' The notes come from SetSubData given an empty input.
    ''' </summary>
    Public Sub UnApprove()
        Dim note As String = String.Empty
        ClassSchema(Of TSH).SetSubData("_apprNotes", String.Empty, note)
        Dim aStr As String = <Script><![CDATA[
UPDATE velvatix_HR_TIMESHEET]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ 
SET TS_STATUS='', APPR_DATE=0, APPR_BY='',APPR_NOTES=']]><%= SqlText(note) %><![CDATA[']]><![CDATA[
WHERE SITE='TSM' AND PERIOD=]]><%= SqlPeriod() %><![CDATA[ AND EMPL_CODE=']]><%= SqlText(_emplCode) %><![CDATA[' AND TS_STATUS='Approved']]></>.Value.Trim
        SQLCommander.RunInsertUpdate(aStr, "", 0)
    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string and doubles single quotes so the value can sit inside a
    ''' quoted SQL literal; "O'Neil" becomes "O''Neil".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Parses the period with the invariant culture, allowing only surrounding white space, and
    ''' returns plain digits for the unquoted PERIOD= comparison; " 42 " gives "42". A sign, a
    ''' letter or an empty period throws FormatException, and a value beyond Long throws
    ''' OverflowException, in both cases before any SQL runs.
    ''' </summary>
    Private Function SqlPeriod() As String
        Return Long.Parse(_period, System.Globalization.NumberStyles.AllowLeadingWhite Or System.Globalization.NumberStyles.AllowTrailingWhite, _
                          System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region " ILockable "
    ''' <summary>
    ''' Reads the flag set during LoadValuesFrom. It reflects the rows as loaded, not any later
    ''' LockMe or UnLockMe call.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        Return _isLocked.MatchesRegExp("Y", True)
    End Function

    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        Return String.Empty
    End Function

    ''' <summary>
    ''' Always returns False, so the lock is never reported as coming from a related record.
    ''' </summary>
    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return False
    End Function

    ''' <summary>
    ''' Passes the English text to SatResourceProxy.ResStr, which is given that text as its key.
    ''' </summary>
    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return (SatResourceProxy.ResStr("Timesheet is locked, no more editing"))
    End Function

    ''' <summary>
    ''' Keeps the first three characters of UPDATED_BY and appends 'Y' on every row of the employee
    ''' and period, with no SITE filter; "ABCDE" becomes "ABCY". Returns True when at least one row
    ''' was updated. It does not set _isLocked on this object.
    ''' </summary>
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        Dim emplCode As String = Me._emplCode
        Dim period As String = Me._period
        Dim isLockedMe As String = <Script><![CDATA[
UPDATE velvatix_HR_TIMESHEET]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ SET UPDATED_BY=SUBSTRING(UPDATED_BY, 1, 3) + 'Y' WHERE EMPL_CODE=']]><%= SqlText(_emplCode) %><![CDATA[' AND PERIOD=]]><%= SqlPeriod() %></>.Value.Trim
        Return SQLCommander.RunInsertUpdate(isLockedMe, "", 0) > 0
    End Function

    ''' <summary>
    ''' Works like LockMe but writes a space as the fourth character of UPDATED_BY instead of 'Y',
    ''' and returns True when any row changed. It is a plain public method, outside the ILockable
    ''' implementation list.
    ''' </summary>
    Public Function UnLockMe() As Boolean
        Dim emplCode As String = Me._emplCode
        Dim period As String = Me._period
        Dim isUnLockedMe As String = <Script><![CDATA[
UPDATE velvatix_HR_TIMESHEET]]><%= Context.velvatixContext.CurrentBECode %><![CDATA[ SET UPDATED_BY=SUBSTRING(UPDATED_BY, 1, 3) + ' ' WHERE EMPL_CODE=']]><%= SqlText(_emplCode) %><![CDATA[' AND PERIOD=]]><%= SqlPeriod() %></>.Value.Trim

        Return SQLCommander.RunInsertUpdate(isUnLockedMe, "", 0) > 0
    End Function

    ''' <summary>
    ''' Always returns False; calling it updates no rows and changes no state.
    ''' </summary>
    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        Return False
    End Function

#End Region
End Class

End Namespace
