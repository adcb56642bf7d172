' Holds one read-only work-breakdown item, loaded from a single data-reader row through the
' GetWBIInfo factory, or created blank with only an id through EmptyWBIInfo. The reader
' constructor trims every text column, splits the combined WBS_STATUS column into status and
' suspend flags, and ends by calling ParseLevel, which fills the Level0 to Level9 segments from
' the id. The seven money figures are not read from the row; they stay zero until SetValues
' queries CMBDInfo, and Different and CheckIfMileStonesPut rely on that call having been made. The
' id also serves as the object's identity, its sort key and its combo value.
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace PCM

    <Serializable()> _
    Public Class WBIInfo
        Inherits Csla.ReadOnlyBase(Of WBIInfo)
        Implements System.IComparable
        Implements velvatix.Helper.IInfo
        Implements IDocLink

        ''' <summary>
        ''' Identity of the item; GetIdValue, CompareTo, Code, Level, ParentWbsId and ParseLevel all
        ''' derive their results from this value.
        ''' </summary>
        Private _wbsId As String = String.Empty
        Private _wbsCode As String = String.Empty
        Private _wbsName As String = String.Empty
        ''' <summary>
        ''' Both this field and _suspend come from the one WBS_STATUS column, split apart in the
        ''' reader constructor.
        ''' </summary>
        Private _wbsStatus As String = String.Empty
        Private _suspend As String = String.Empty
        Private _respManager As String = String.Empty
        Private _isBdgItem As String = String.Empty
        Private _dag As String = String.Empty
        Private _startDate As New SmartDate
        Private _finishDate As New SmartDate
        Private _updated As Integer
        Private _updatedBy As String = String.Empty
        Private _analW0 As String = String.Empty
        Private _analW1 As String = String.Empty
        Private _analW2 As String = String.Empty
        Private _analW3 As String = String.Empty
        Private _analW4 As String = String.Empty
        Private _analW5 As String = String.Empty
        Private _analW6 As String = String.Empty
        Private _analW7 As String = String.Empty
        Private _analW8 As String = String.Empty
        Private _analW9 As String = String.Empty
        ''' <summary>
        ''' Money figures are left at Decimal zero by both constructors; only SetValues, or other
        ''' Friend code in the assembly, fills them.
        ''' </summary>
        Friend _budget As Decimal
        Friend _efc As Decimal
        Friend _commitment As Decimal
        Friend _vowd As Decimal
        Friend _forecast As Decimal
        Friend _payment As Decimal
        Friend _paid As Decimal

        Public ReadOnly Property WbsId() As String
            Get
                Return _wbsId
            End Get
        End Property

        Public ReadOnly Property WbsCode() As String
            Get
                Return _wbsCode
            End Get
        End Property

        Public ReadOnly Property WbsName() As String
            Get
                Return _wbsName
            End Get
        End Property

        Public ReadOnly Property WbsStatus() As String
            Get
                Return _wbsStatus
            End Get
        End Property

        Public ReadOnly Property Suspend() As String
            Get
                Return _suspend
            End Get
        End Property

        Public ReadOnly Property Status() As Byte
            Get
                ' The flag is trimmed and upper-cased, so " s" gives OnHold and "c" gives
                ' Completed; any other value, including empty, counts as Active, and the enum
                ' value is returned as a Byte.
                Select Case _suspend.Trim.ToUpper
                    Case "S"
                        Return WBIStatus.OnHold
                    Case "C"
                        Return WBIStatus.Completed
                    Case Else
                        Return WBIStatus.Active
                End Select
            End Get
        End Property

        Public ReadOnly Property RespManager() As String
            Get
                Return _respManager
            End Get
        End Property

        Public ReadOnly Property IsBdgItem() As Boolean
            Get
                ' Only "Y" in either case is true; the constructor already trims, so a padded " y
                ' " still counts, while empty or "N" gives False.
                Return _isBdgItem.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property DataAccessGroup() As String
            Get
                Return _dag
            End Get
        End Property

        Public ReadOnly Property StartDate() As String
            Get
                ' The dates are stored from integer columns in the constructor and are formatted
                ' as year-month-day text every time they are read.
                Return _startDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property FinishDate() As String
            Get
                Return _finishDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property Updated() As String
            Get
                ' The raw integer is kept as it is and re-parsed through SmartDate on each read,
                ' so the text is built fresh every time.
                Return SmartDate.Parse(_updated).Text
            End Get
        End Property

        Public ReadOnly Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
        End Property

        Public ReadOnly Property AnalW0() As String
            Get
                Return _analW0
            End Get
        End Property

        Public ReadOnly Property AnalW1() As String
            Get
                Return _analW1
            End Get
        End Property

        Public ReadOnly Property AnalW2() As String
            Get
                Return _analW2
            End Get
        End Property

        Public ReadOnly Property AnalW3() As String
            Get
                Return _analW3
            End Get
        End Property

        Public ReadOnly Property AnalW4() As String
            Get
                Return _analW4
            End Get
        End Property

        Public ReadOnly Property AnalW5() As String
            Get
                Return _analW5
            End Get
        End Property

        Public ReadOnly Property AnalW6() As String
            Get
                Return _analW6
            End Get
        End Property

        Public ReadOnly Property AnalW7() As String
            Get
                Return _analW7
            End Get
        End Property

        Public ReadOnly Property AnalW8() As String
            Get
                Return _analW8
            End Get
        End Property

        Public ReadOnly Property AnalW9() As String
            Get
                Return _analW9
            End Get
        End Property

        Public ReadOnly Property Budget() As Decimal
            Get
                Return _budget
            End Get
        End Property

        Public ReadOnly Property EFC() As Decimal
            Get
                Return _efc
            End Get
        End Property

        Public ReadOnly Property Commitment() As Decimal
            Get
                Return _commitment
            End Get
        End Property

        Public ReadOnly Property VOWD() As Decimal
            Get
                Return _vowd
            End Get
        End Property

        Public ReadOnly Property Forecast() As Decimal
            Get
                Return _forecast
            End Get
        End Property

        Public ReadOnly Property Different() As String
            Get
                ' Exact Decimal equality with no tolerance: VOWD 40 plus Forecast 60 against EFC
                ' 100 gives "N", while EFC 100.01 gives "Y". Before SetValues runs, all three are
                ' zero, so the result is "N".
                If Me.VOWD + Me.Forecast = Me.EFC Then
                    Return "N"
                Else
                    Return "Y"
                End If
            End Get
        End Property

        Public ReadOnly Property Payment() As Decimal
            Get
                Return _payment
            End Get
        End Property

        Public ReadOnly Property Paid() As Decimal
            Get
                Return _paid
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            ' Csla uses this value for object identity, so two instances with the same WBS id are
            ' treated as the same item.
            Return _wbsId
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

            ' Takes any object and compares against its ToString text, so callers may pass a plain
            ' id string; a Nothing argument fails here with a NullReferenceException.
            Dim compareid As String = IDObject.ToString
            Dim trimid As String = compareid.Trim

            ' Both sides are trimmed before comparing, so "A.1 " and "A.1" sort as equal; the
            ' ordering follows the project's Option Compare setting for VB string operators.
            If _wbsId.Trim < trimid Then ' a is in front of b
                Return -1
            ElseIf _wbsId.Trim > trimid Then ' b is in front of a
                Return 1
            End If
            Return 0 ' a & b are the same
        End Function

#Region " ComboDataMember "

        ''' <summary>
        ''' The IInfo members map id, code and name onto the value, lookup and display slots used
        ''' for combo binding.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return Me._wbsId
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return Me._wbsCode
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return Me._wbsName
            End Get
        End Property

        Public Sub InvalidateCache()
            ' Clears the shared WBIInfoList cache, not anything held by this instance, so every
            ' cached list is affected.
            WBIInfoList.InvalidateCache()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetWBIInfo(ByVal dr As Csla.Data.SafeDataReader) As WBIInfo
            Return New WBIInfo(dr)
        End Function

        ''' <summary>
        ''' The result has only its id set: every other text field is empty and ParseLevel is not
        ''' called, so Level0 to Level9 stay empty even though Level and ParentWbsId still work from
        ''' the id.
        ''' </summary>
        Friend Shared Function EmptyWBIInfo(Optional ByVal pWbsId As String = "") As WBIInfo
            Dim info As New WBIInfo
            With info
                ._wbsId = pWbsId
            End With
            Return info
        End Function

        ''' <summary>
        ''' The column reads must run before ParseLevel at the end, because ParseLevel works from
        ''' _wbsId.
        ''' </summary>
        Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
            _wbsId = dr.GetString("WBS_ID").Trim
            _wbsCode = dr.GetString("WBS_CODE").Trim
            _wbsName = dr.GetString("WBS_NAME").Trim
            Dim states As String = dr.GetString("WBS_STATUS")
            ' GetSubData takes each flag out of the same WBS_STATUS text by field name, using the
            ' WBI class schema.
            _wbsStatus = ClassSchema(Of WBI).GetSubData("_wbsStatus", states).Trim
            _suspend = ClassSchema(Of WBI).GetSubData("_suspend", states).Trim
            _respManager = dr.GetString("RESP_MANAGER").Trim
            _isBdgItem = dr.GetString("IS_BDG_ITEM").Trim
            _dag = dr.GetString("DAG").Trim
            ' The integer columns are assigned to SmartDate.Text through implicit string
            ' conversion, so SmartDate parses them as text.
            _startDate.Text = dr.GetInt32("START_DATE")
            _finishDate.Text = dr.GetInt32("FINISH_DATE")
            _updated = dr.GetInt32("UPDATED")
            _updatedBy = dr.GetString("UPDATED_BY").Trim
            _analW0 = dr.GetString("ANAL_W0").Trim
            _analW1 = dr.GetString("ANAL_W1").Trim
            _analW2 = dr.GetString("ANAL_W2").Trim
            _analW3 = dr.GetString("ANAL_W3").Trim
            _analW4 = dr.GetString("ANAL_W4").Trim
            _analW5 = dr.GetString("ANAL_W5").Trim
            _analW6 = dr.GetString("ANAL_W6").Trim
            _analW7 = dr.GetString("ANAL_W7").Trim
            _analW8 = dr.GetString("ANAL_W8").Trim
            _analW9 = dr.GetString("ANAL_W9").Trim
            ParseLevel()
        End Sub

        ''' <summary>
        ''' Private so that instances are only created through GetWBIInfo or EmptyWBIInfo.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " IDocLink "
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' Joins the transaction type and the WBS code with '#', so code "1100" gives
            ' "WBS#1100".
            Return String.Format("{0}#{1}", Get_TransType(), _wbsCode)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return "WBS"
        End Function
#End Region

        Public ReadOnly Property ParentWbsId() As String
            Get
                ' Uses the helper string extensions: when the id has a family, that family is
                ' returned as the parent, otherwise an empty string.
                If _wbsId.hasFamily Then
                    Return _wbsId.Family
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                ' Depth is the count of dots in the id: "A.B.C" gives 2 and an id with no dot
                ' gives 0.
                Return System.Text.RegularExpressions.Regex.Matches(_wbsId, "\.").Count
            End Get
        End Property

        Public Function GetMyLabel() As String
            ' A budget item always gets the "Budget Item" resource text. Otherwise the key is
            ' built from Level, so depth 2 looks up "Level2", falling back to the "WbsCode"
            ' resource when no such label exists.
            Dim labelkey As String = String.Format("Level{0}", Level)
            If IsBdgItem Then
                Return SatResourceProxy.ResStr("Budget Item")
            Else
                If LabelInfo.HasLabel(labelkey) Then
                    Return LabelInfo.GetLabel(labelkey)
                Else
                    Return SatResourceProxy.ResStr("WbsCode")
                End If
            End If
        End Function

        ''' <summary>
        ''' These fields are declared without a type, so they are Object fields initialised to empty
        ''' strings; any slot beyond the depth that ParseLevel reaches stays empty.
        ''' </summary>
        Private _l0 = String.Empty, _l1 = String.Empty, _l2 = String.Empty, _l3 = String.Empty, _l4 = String.Empty, _l5 = String.Empty, _l6 = String.Empty, _l7 = String.Empty, _l8 = String.Empty, _l9 = String.Empty

        ''' <summary>
        ''' Each step stores the current Root in the next slot and continues with the Child part.
        ''' When no family is left, the remaining text fills that slot and the method returns.
        ''' Anything still left after the tenth slot is dropped.
        ''' </summary>
        Friend Sub ParseLevel()
            Dim parentwbs As String = _wbsId
            If parentwbs.hasFamily Then
                _l0 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l0 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l1 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l1 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l2 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l2 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l3 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l3 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l4 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l4 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l5 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l5 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l6 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l6 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l7 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l7 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l8 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l8 = parentwbs
                Exit Sub
            End If

            If parentwbs.hasFamily Then
                _l9 = parentwbs.Root
                parentwbs = parentwbs.Child
            Else
                _l9 = parentwbs
                Exit Sub
            End If
        End Sub

        Public ReadOnly Property Level0 As String
            Get
                Return _l0
            End Get
        End Property

        Public ReadOnly Property Level1 As String
            Get
                Return _l1
            End Get
        End Property

        Public ReadOnly Property Level2 As String
            Get
                Return _l2
            End Get
        End Property

        Public ReadOnly Property Level3 As String
            Get
                Return _l3
            End Get
        End Property

        Public ReadOnly Property Level4 As String
            Get
                Return _l4
            End Get
        End Property

        Public ReadOnly Property Level5 As String
            Get
                Return _l5
            End Get
        End Property

        Public ReadOnly Property Level6 As String
            Get
                Return _l6
            End Get
        End Property

        Public ReadOnly Property Level7 As String
            Get
                Return _l7
            End Get
        End Property

        Public ReadOnly Property Level8 As String
            Get
                Return _l8
            End Get
        End Property

        Public ReadOnly Property Level9 As String
            Get
                Return _l9
            End Get
        End Property

        Public Sub CheckIfMileStonesPut()
            ' Gets the FCV entries for this WBS id and keeps those whose ReferenceNo matches this
            ' item's code; any match reports a business-rule stop.
            Dim fcvlist As FCVInfoList = FCVInfoList.GetFCVInfoListByWbsId(_wbsId)
            Dim milestones As List(Of BIVInfo) = (From info As BIVInfo In fcvlist Where info.ReferenceNo = _wbsCode).ToList
            If milestones.Count > 0 Then
                ExceptionThower.BusinessRuleStop("Milestones for {0} has been put", _wbsCode)
            Else
                ' When there is no matching entry, the money figures are refreshed first, which
                ' overwrites the current field values. A stop is then reported if EFC already
                ' equals VOWD plus Forecast.
                Me.SetValues()
                If Me.EFC = Me.VOWD + Me.Forecast Then
                    ExceptionThower.BusinessRuleStop("Milestones for {0} has been put", _wbsCode)
                End If
            End If
        End Sub

        Public Function GetMyBudgetTrans_Unscheduled() As List(Of BIVInfo)
            Dim bivs As List(Of BIVInfo) = BIVInfoList.GetEFCInfoListByWbsId(_wbsId).ToList
            ' Returns at once on an empty list, so the FCV query is skipped.
            If bivs.Count = 0 Then Return bivs
            Dim fcvlist As FCVInfoList = FCVInfoList.GetFCVInfoListByWbsId(_wbsId)
            ' Distinct reference numbers already present in the FCV list are collected. For
            ' example, EFC entries R1, R2 and R3 against FCV entries R2 and R2 give the set {R2},
            ' and only R1 and R3 are returned.
            Dim recurredbivs As List(Of String) = (From mile As BIVInfo In fcvlist Select mile.ReferenceNo).Distinct.ToList
            Return (From info As BIVInfo In bivs Where Not recurredbivs.Contains(info.ReferenceNo)).ToList
        End Function

        Public Sub SetValues()
            ' Makes seven separate CMBDInfo queries, one per QryType, and overwrites every Friend
            ' money field, so the figures reflect the moment of this call.
            _budget = CMBDInfo.GetValue(Me.WbsId, QryType.Budget)
            _commitment = CMBDInfo.GetValue(Me.WbsId, QryType.Commitment)
            _efc = CMBDInfo.GetValue(Me.WbsId, QryType.EFC)
            _vowd = CMBDInfo.GetValue(Me.WbsId, QryType.VOWD)
            _forecast = CMBDInfo.GetValue(Me.WbsId, QryType.Forecast)
            _payment = CMBDInfo.GetValue(Me.WbsId, QryType.Payment)
            _paid = CMBDInfo.GetValue(Me.WbsId, QryType.Paid)
        End Sub
    End Class
End Namespace
