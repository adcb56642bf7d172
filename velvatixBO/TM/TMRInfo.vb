' Holds one ratio-mapping definition as a read-only CSLA object and uses it to split journal lines
' by ratio. The constructor reads the code and lookup id from a data row and parses its PSM_DATA
' XML into string settings. Each setting is empty, a token or column name, or an expression
' starting with "=". Both ApplyRatio overloads fetch ratio lines and match them to each source
' line by ratio filter. They split the source amounts in proportion and copy the date, period,
' reference, account and analysis fields named by the settings from the matching ratio line. MyQD
' separately loads the query definition named by the lookup id, caches it and returns a clone.
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports Csla


Namespace TM
    <Serializable()> Partial Public Class TMRInfo
        Inherits ReadOnlyBase(Of TMRInfo)
        Implements IComparable
        Implements IInfo

#Region " Properties "

        ''' <summary>
        ''' Key of the definition, trimmed from KEY_FIELDS on load; it is the CSLA identity, the
        ''' CompareTo key and IInfo.Code.
        ''' </summary>
        Private _tmrCode As String = String.Empty
        Public ReadOnly Property TmrCode() As String
            Get
                Return _tmrCode
            End Get
        End Property
        ''' <summary>
        ''' Trimmed from the row's LOOKUP column; MyQD passes it to SQLBuilder.QD.GetQD, and it is
        ''' exposed as IInfo.LookUp.
        ''' </summary>
        Private _qdId As String = String.Empty
        Public ReadOnly Property QdId() As String
            Get
                Return _qdId
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the _sourceLDG element of PSM_DATA like the other settings; the ratio logic
        ''' below does not read it.
        ''' </summary>
        Private _sourceLDG As String = String.Empty
        Public ReadOnly Property SourceLDG() As String
            Get
                Return _sourceLDG
            End Get
        End Property
        Private _sourceDTB As String = String.Empty
        Public ReadOnly Property SourceDTB() As String
            Get
                Return _sourceDTB
            End Get
        End Property
        ''' <summary>
        ''' $period or Period-column or =[period-expression] 
        ''' </summary>
        ''' <remarks>$period:  import session period</remarks>
        Private _period As String = String.Empty
        ''' <summary>
        ''' A non-empty value makes ApplyRatio overwrite each share's period from the ratio line,
        ''' either absolutely or by a relative offset; an empty value leaves the cloned period
        ''' alone.
        ''' </summary>
        Public ReadOnly Property Period() As String
            Get
                Return _period
            End Get
        End Property
        ''' <summary>
        ''' $filedate or $today or TransDate-column or =[transdate-expression]
        ''' </summary>
        Private _transDate As String = String.Empty
        ''' <summary>
        ''' A non-empty value, even an "=" expression, makes ApplyRatio take each share's
        ''' transaction date from the ratio line or shift it by the ratio line's relative days.
        ''' </summary>
        Public ReadOnly Property TransDate() As String
            Get
                Return _transDate
            End Get
        End Property
        ''' <summary>
        ''' $reference or Reference-column  or =[reference-epresssion]
        ''' </summary>
        Private _treference As String = String.Empty
        ''' <summary>
        ''' Any non-empty value, including an "=" expression, makes ApplyRatio copy the reference of
        ''' the matching ratio line onto each share.
        ''' </summary>
        Public ReadOnly Property Treference() As String
            Get
                Return _treference
            End Get
        End Property
        ''' <summary>
        ''' $DueDate or DueDate-column or =[due-date expression]
        ''' </summary>
        Private _dueDate As String = String.Empty
        ''' <summary>
        ''' Any non-empty value makes ApplyRatio copy the due date of the matching ratio line onto
        ''' each share.
        ''' </summary>
        Public ReadOnly Property DueDate() As String
            Get
                Return _dueDate
            End Get
        End Property
        ''' <summary>
        ''' Any value
        ''' </summary>
        Private _accntCode As String = String.Empty
        ''' <summary>
        ''' Any non-empty value makes ApplyRatio copy the account code of the matching ratio line
        ''' onto each share.
        ''' </summary>
        Public ReadOnly Property AccntCode() As String
            Get
                Return _accntCode
            End Get
        End Property
        ''' <summary>
        ''' Any value
        ''' </summary>
        Private _descriptn As String = String.Empty
        ''' <summary>
        ''' Any non-empty value makes ApplyRatio copy the description of the matching ratio line
        ''' onto each share.
        ''' </summary>
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property

        Private _factor As String = String.Empty
        Public ReadOnly Property Factor() As String
            Get
                Return _factor
            End Get
        End Property

        ''' <summary>
        ''' $ product.. or AnalT0-column  or =[analT0-expression]
        ''' </summary>
        Private _analT0 As String = String.Empty
        ''' <summary>
        ''' Unlike the date and reference settings, the analysis settings are judged through
        ''' GetMappedCols: an "=" expression here does not cause copying from the ratio line.
        ''' </summary>
        Public ReadOnly Property AnalT0() As String
            Get
                Return _analT0
            End Get
        End Property
        ''' <summary>
        ''' AnalT1-column or "=...." expression
        ''' </summary>
        Private _analT1 As String = String.Empty
        Public ReadOnly Property AnalT1() As String
            Get
                Return _analT1
            End Get
        End Property
        ''' <summary>
        ''' AnalT2-column or "=...." expression
        ''' </summary>
        Private _analT2 As String = String.Empty
        Public ReadOnly Property AnalT2() As String
            Get
                Return _analT2
            End Get
        End Property
        ''' <summary>
        ''' AnalT3-column or "=...." expression
        ''' </summary>
        Private _analT3 As String = String.Empty
        Public ReadOnly Property AnalT3() As String
            Get
                Return _analT3
            End Get
        End Property
        ''' <summary>
        ''' AnalT4-column or "=...." expression
        ''' </summary>
        Private _analT4 As String = String.Empty
        Public ReadOnly Property AnalT4() As String
            Get
                Return _analT4
            End Get
        End Property
        ''' <summary>
        ''' AnalT5-column or "=...." expression
        ''' </summary>
        Private _analT5 As String = String.Empty
        Public ReadOnly Property AnalT5() As String
            Get
                Return _analT5
            End Get
        End Property
        ''' <summary>
        ''' AnalT6-column or "=...." expression
        ''' </summary>
        Private _analT6 As String = String.Empty
        Public ReadOnly Property AnalT6() As String
            Get
                Return _analT6
            End Get
        End Property
        ''' <summary>
        ''' AnalT7-column or "=...." expression
        ''' </summary>
        Private _analT7 As String = String.Empty
        Public ReadOnly Property AnalT7() As String
            Get
                Return _analT7
            End Get
        End Property
        ''' <summary>
        ''' AnalT8-column or "=...." expression
        ''' </summary>
        Private _analT8 As String = String.Empty
        Public ReadOnly Property AnalT8() As String
            Get
                Return _analT8
            End Get
        End Property
        ''' <summary>
        ''' AnalT9-column or "=...." expression
        ''' </summary>
        Private _analT9 As String = String.Empty
        Public ReadOnly Property AnalT9() As String
            Get
                Return _analT9
            End Get
        End Property

        ''' <summary>
        ''' RatioFilter column
        ''' </summary>
        Private _ratioFilter As String = String.Empty
        Public ReadOnly Property RatioFilter() As String
            Get
                Return _ratioFilter
            End Get
        End Property

        ''' <summary>
        ''' Has no public property of its own; it is reachable only through IInfo.Description.
        ''' </summary>
        Private _comments As String = String.Empty

#End Region

#Region " Csla "

        ''' <summary>
        ''' Gives the CSLA base the TMR code as this object's identity value.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return Me._tmrCode
        End Function

        ''' <summary>
        ''' Compares this code with the trimmed ToString of any object, using VB string operators,
        ''' so ordering follows the project's Option Compare setting. Example: code "A01" against "
        ''' A02 " trims to "A02" and returns -1. A Nothing argument throws on ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim tmpObject As String = IDObject.ToString
            Dim tmpCode As String = tmpObject.Trim
            If Me._tmrCode.Trim < tmpCode Then
                Return -1
            ElseIf Me._tmrCode.Trim > tmpCode Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

#Region " IInfo "

        Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
            Get
                Return _tmrCode
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
            Get
                Return _qdId
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
            Get
                Return _comments
            End Get
        End Property

        ''' <summary>
        ''' Carries no state of its own to reset; it only forwards to the shared
        ''' TMRInfoList.InvalidateCache.
        ''' </summary>
        Public Sub InvalidateCache()
            TMRInfoList.InvalidateCache()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Builds an info from a loaded RFMSC row through the private row constructor.
        ''' </summary>
        Friend Shared Function GetTMRInfo(ByVal dr As velvatix_RFMSC) As TMRInfo
            Return New TMRInfo(dr)
        End Function

        ''' <summary>
        ''' Creates a placeholder with only the code set. Every other setting stays String.Empty, so
        ''' ApplyRatio on it copies no date, period, reference or mapped analysis field.
        ''' </summary>
        Friend Shared Function EmptyTMRInfo(Optional ByVal pTmrCode As String = "") As TMRInfo
            Dim _Info As New TMRInfo()
            With _Info
                ._tmrCode = pTmrCode
            End With
            Return _Info
        End Function

        ''' <summary>
        ''' Code and lookup are read before the XML is parsed, so they are set even when PSM_DATA is
        ''' unreadable.
        ''' </summary>
        Private Sub New(ByVal _row As velvatix_RFMSC)
            Me._tmrCode = _row.KEY_FIELDS.Trim
            Me._qdId = _row.LOOKUP.Trim
            Dim td As String = _row.PSM_DATA
            ' Each element is read in turn. A missing element yields Nothing from .Value, and its
            ' Trim throws. Malformed XML makes XElement.Parse throw. The empty Catch then keeps
            ' the fields read so far and leaves every later one at String.Empty. Example: with no
            ' _factor element, _period through _accntCode load but all analysis fields, _comments
            ' and the sources stay empty.
            Try
                Dim pe As XElement = XElement.Parse(td)
                _period = pe.<_period>.Value.Trim
                _transDate = pe.<_transDate>.Value.Trim
                _treference = pe.<_treference>.Value.Trim
                _dueDate = pe.<_dueDate>.Value.Trim
                _descriptn = pe.<_descriptn>.Value.Trim
                _accntCode = pe.<_accntCode>.Value.Trim
                _factor = pe.<_factor>.Value.Trim
                _analT0 = pe.<_analT0>.Value.Trim
                _analT1 = pe.<_analT1>.Value.Trim
                _analT2 = pe.<_analT2>.Value.Trim
                _analT3 = pe.<_analT3>.Value.Trim
                _analT4 = pe.<_analT4>.Value.Trim
                _analT5 = pe.<_analT5>.Value.Trim
                _analT6 = pe.<_analT6>.Value.Trim
                _analT7 = pe.<_analT7>.Value.Trim
                _analT8 = pe.<_analT8>.Value.Trim
                _analT9 = pe.<_analT9>.Value.Trim
                _ratioFilter = pe.<_ratioFilter>.Value.Trim
                _comments = pe.<_comments>.Value.Trim
                _sourceDTB = pe.<_sourceDTB>.Value.Trim
                _sourceLDG = pe.<_sourceLDG>.Value.Trim
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Used by EmptyTMRInfo; leaves all fields at their String.Empty defaults.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " MyQD Info object "

        ''' <summary>
        ''' Cache for MyQD; it lives with the instance and is reloaded only when Nothing or when its
        ''' QdId is empty.
        ''' </summary>
        Dim _qd As SQLBuilder.QD = Nothing
        ''' <summary>
        ''' Loads the query definition on first use, or again when the cached one has no QdId. Any
        ''' exception from GetQD clears the cache and yields Nothing. Otherwise it returns _qd.Clone
        ''' rather than the cached instance itself.
        ''' </summary>
        Public Function MyQD() As SQLBuilder.QD
            Try
                If _qd Is Nothing OrElse String.IsNullOrEmpty(_qd.QdId) Then _qd = SQLBuilder.QD.GetQD(_qdId)
            Catch ex As Exception
                _qd = Nothing
            End Try
            Return If(_qd Is Nothing, Nothing, _qd.Clone)
        End Function


        ''' <summary>
        ''' Names the settings that count as column mappings: non-empty and not an "=" expression.
        ''' Example: _period "$period", _transDate "=[x]" and _analT2 "Dept" give {"_period",
        ''' "_analT2"}. ApplyRatio consults this list only for the ten analysis fields.
        ''' </summary>
        Private Function GetMappedCols() As List(Of String)
            Dim lst As New List(Of String)
            If Not String.IsNullOrEmpty(_period) AndAlso Not _period.StartsWith("=") Then lst.Add("_period")
            If Not String.IsNullOrEmpty(_transDate) AndAlso Not _transDate.StartsWith("=") Then lst.Add("_transDate")
            If Not String.IsNullOrEmpty(_dueDate) AndAlso Not _dueDate.StartsWith("=") Then lst.Add("_dueDate")
            If Not String.IsNullOrEmpty(_treference) AndAlso Not _treference.StartsWith("=") Then lst.Add("_treference")
            If Not String.IsNullOrEmpty(_descriptn) AndAlso Not _descriptn.StartsWith("=") Then lst.Add("_descriptn")
            If Not String.IsNullOrEmpty(_accntCode) AndAlso Not _accntCode.StartsWith("=") Then lst.Add("_accntCode")
            If Not String.IsNullOrEmpty(_analT0) AndAlso Not _analT0.StartsWith("=") Then lst.Add("_analT0")
            If Not String.IsNullOrEmpty(_analT1) AndAlso Not _analT1.StartsWith("=") Then lst.Add("_analT1")
            If Not String.IsNullOrEmpty(_analT2) AndAlso Not _analT2.StartsWith("=") Then lst.Add("_analT2")
            If Not String.IsNullOrEmpty(_analT3) AndAlso Not _analT3.StartsWith("=") Then lst.Add("_analT3")
            If Not String.IsNullOrEmpty(_analT4) AndAlso Not _analT4.StartsWith("=") Then lst.Add("_analT4")
            If Not String.IsNullOrEmpty(_analT5) AndAlso Not _analT5.StartsWith("=") Then lst.Add("_analT5")
            If Not String.IsNullOrEmpty(_analT6) AndAlso Not _analT6.StartsWith("=") Then lst.Add("_analT6")
            If Not String.IsNullOrEmpty(_analT7) AndAlso Not _analT7.StartsWith("=") Then lst.Add("_analT7")
            If Not String.IsNullOrEmpty(_analT8) AndAlso Not _analT8.StartsWith("=") Then lst.Add("_analT8")
            If Not String.IsNullOrEmpty(_analT9) AndAlso Not _analT9.StartsWith("=") Then lst.Add("_analT9")
            Return lst
        End Function
#End Region

#Region " Applying Ratio "
        ''' <summary>
        ''' Replaces every line of the journal by its ratio shares. It mutates the passed JI through
        ''' Clear and AddLines, so the ByRef reference itself is not reassigned.
        ''' </summary>
        Public Sub ApplyRatio(ByRef pJI As BO.LA.JI)
            ' A Nothing or empty journal is left as it is, and GetRatio is not called.
            If pJI Is Nothing OrElse pJI.Count = 0 Then Return
            Dim ratio As JI = GetRatio()
            ' With no ratio lines at all, the journal is returned untouched.
            If ratio.Count = 0 Then Return
            Dim mappedLst As List(Of String) = GetMappedCols() ' gat the  mapped columns from TMR Info 
            Dim nJI As New List(Of JILine)

            For Each jL As JILine In pJI
                Dim sum As Decimal = 0
                Dim sum2 As Decimal = 0
                Dim filter As String = jL._ratioFilter
                ' Ratio lines are matched to the source line by equal ratio filter. The match is
                ' recomputed for every source line, unlike the SJI overload, which caches it per
                ' filter.
                Dim arLines As List(Of JILine) = ratio.Where(Function(r) r._ratioFilter = filter).ToList
                ' Ratio signs are ignored: shares are taken from absolute values, so ratios 2 and
                ' -2 split 50/50.
                Dim total As Decimal = arLines.Sum(Function(l) Math.Abs(l.RatioValue))
                ' Lines whose filter matches no ratio line, or only zero ratios, pass through
                ' unchanged, so no amount is lost.
                If arLines.Count = 0 OrElse total = 0 Then
                    nJI.Add(jL) ' no ratio for this line
                Else
                    ' Every share but the last gets amount times ratio over total, and the last
                    ' gets the source minus the running sum, so rounding lands on the last share.
                    ' Example: 100 split 1:1:1 gives 33.3333333333333333333333333333 twice and
                    ' 33.3333333333333333333333333334 last, when SAmount reads back the amount as
                    ' set.
                    For i As Integer = 0 To arLines.Count - 1
                        Dim rLine As JILine = arLines(i)
                        Dim ratioVal As Decimal = Math.Abs(rLine.RatioValue)
                        ' Each share starts as a clone of the source line, so fields not
                        ' overwritten below keep the source values.
                        Dim nLine = jL.Clone
                        nLine.AllocationOption = SatResourceProxy.ResStr("Propotional Ratio")
                        ' The unsplit source amount and the absolute ratio are recorded on the
                        ' share before its own amount is set.
                        nLine.SourceAmount = jL.SAmount
                        nLine.RatioValue = ratioVal
                        nLine.D_C = String.Empty

                        If i < arLines.Count - 1 Then
                            nLine.Amount = jL.SAmount * ratioVal / total
                            nLine.OtherAmt = jL.SOtherAmt * ratioVal / total
                            nLine.Normalize_DC()
                            ' The running sums are read back through SAmount and SOtherAmt after
                            ' Normalize_DC, the same accessors used for the source amounts.
                            sum += nLine.SAmount
                            sum2 += nLine.SOtherAmt
                        Else
                            nLine.Amount = jL.SAmount - sum
                            nLine.OtherAmt = jL.SOtherAmt - sum2
                            nLine.Normalize_DC()
                        End If

                        ' Reference, due date, account and description are copied when the setting
                        ' is non-empty, whether a column name or an "=" expression.
                        If Not String.IsNullOrEmpty(Me._treference) Then nLine.Treference = rLine.Treference
                        If Not String.IsNullOrEmpty(Me._transDate) Then

                            ' A relative date such as "R-3" has every "R" removed, is parsed as a
                            ' number of days and is added to the share's own date. Example: 10th
                            ' of the month with "R5" gives the 15th. A share with an empty date
                            ' keeps it.
                            If Not String.IsNullOrEmpty(rLine._relativeTransDate) Then
                                If Not nLine.SDate.IsEmpty Then
                                    Dim rd As SmartFloat = SmartFloat.Parse(rLine._relativeTransDate.Replace("R", String.Empty))
                                    Dim days As Decimal = rd.Float
                                    nLine.TransDate = nLine.SDate.Date.AddDays(days).ToSunDate
                                End If
                            Else
                                nLine.TransDate = rLine.TransDate

                            End If
                        End If

                        ' The period is set after the date, so the "Auto" case below reads the
                        ' share's date after any shift above.
                        If Not String.IsNullOrEmpty(Me._period) Then
                            If Not String.IsNullOrEmpty(rLine._relativePeriod) Then ' relative period
                                If Not nLine.SPeriod.isempty Then
                                    Dim rp As String = rLine._relativePeriod
                                    ' "Auto" anywhere in the relative value takes the period from
                                    ' the share's date instead of adding an offset.
                                    If rp.Contains("Auto") Then ' $auto  nextperiod may not be $auto+1
                                        nLine.Period = nLine.SDate.Date.toSunPeriod
                                    Else

                                        ' Other relative values, such as "R2", have every "R"
                                        ' removed and are added as whole periods. Example: a
                                        ' period of 3 with "R2" gives 5, and "R-1" gives 2.
                                        nLine.Period = (nLine.SPeriod + SmartInt32.Parse(rp.Replace("R", String.Empty)).Int).toSunPeriod ' forcing period in negative sense
                                    End If

                                End If
                            Else ' Absolute period
                                ' Without a relative period, the ratio line's own period is used
                                ' as an absolute value.
                                nLine.Period = rLine.Period
                            End If
                        End If
                        If Not String.IsNullOrEmpty(Me._dueDate) Then nLine.DueDate = rLine.DueDate
                        If Not String.IsNullOrEmpty(Me._accntCode) Then nLine.AccntCode = rLine.AccntCode
                        If Not String.IsNullOrEmpty(Me._descriptn) Then nLine.Descriptn = rLine.Descriptn
                        ' Mapped analysis fields come from the ratio line; unmapped ones keep the
                        ' value cloned from the source line.
                        If mappedLst.Contains("_analT0") Then
                            nLine.AnalT0 = rLine.AnalT0
                        Else
                            If Me._analT0 = "-" Then nLine.AnalT0 = String.Empty
                        End If
                        If mappedLst.Contains("_analT1") Then
                            nLine.AnalT1 = rLine.AnalT1
                        Else
                            If Me._analT1 = "-" Then nLine.AnalT1 = String.Empty
                        End If
                        If mappedLst.Contains("_analT2") Then
                            nLine.AnalT2 = rLine.AnalT2
                        Else
                            If Me._analT2 = "-" Then nLine.AnalT2 = String.Empty
                        End If
                        If mappedLst.Contains("_analT3") Then
                            nLine.AnalT3 = rLine.AnalT3
                        Else
                            If Me._analT3 = "-" Then nLine.AnalT3 = String.Empty
                        End If
                        If mappedLst.Contains("_analT4") Then
                            nLine.AnalT4 = rLine.AnalT4
                        Else
                            If Me._analT4 = "-" Then nLine.AnalT4 = String.Empty
                        End If
                        If mappedLst.Contains("_analT5") Then
                            nLine.AnalT5 = rLine.AnalT5
                        Else
                            If Me._analT5 = "-" Then nLine.AnalT5 = String.Empty
                        End If
                        If mappedLst.Contains("_analT6") Then
                            nLine.AnalT6 = rLine.AnalT6
                        Else
                            If Me._analT6 = "-" Then nLine.AnalT6 = String.Empty
                        End If
                        If mappedLst.Contains("_analT7") Then
                            nLine.AnalT7 = rLine.AnalT7
                        Else
                            If Me._analT7 = "-" Then nLine.AnalT7 = String.Empty
                        End If
                        If mappedLst.Contains("_analT8") Then
                            nLine.AnalT8 = rLine.AnalT8
                        Else
                            If Me._analT8 = "-" Then nLine.AnalT8 = String.Empty
                        End If
                        If mappedLst.Contains("_analT9") Then
                            nLine.AnalT9 = rLine.AnalT9
                        Else
                            If Me._analT9 = "-" Then nLine.AnalT9 = String.Empty
                        End If

                        nJI.Add(nLine)
                    Next
                End If
            Next
            ' The rebuilt list keeps the source order, with each split line replaced in place by
            ' its shares in ratio-line order.
            pJI.Clear()
            pJI.AddLines(nJI, True)
        End Sub

        ''' <summary>
        ''' Same split for SJI, but amounts are read through Amount and OtherAmt and the fields
        ''' directly. Ratio matches are cached per filter. The result is a new SJI assigned to the
        ''' ByRef argument, so other references to the old SJI still hold the unsplit lines.
        ''' </summary>
        Public Sub ApplyRatio(ByRef pSJI As SJI)
            If pSJI Is Nothing OrElse pSJI.Count = 0 Then Return
            Dim ratio As SJI = GetRatioAsSJI()
            If ratio.Count = 0 Then Return
            ' Keyed by ratio filter, so the Where scan over the ratio lines runs once per distinct
            ' filter, not once per source line.
            Dim dic As New Dictionary(Of String, List(Of SJILine))
            Dim mappedLst As List(Of String) = GetMappedCols() ' gat the  mapped columns from TMR Info 
            Dim nSJI As New SJI

            For Each sL As SJILine In pSJI
                Dim sum As Decimal = 0
                Dim sum2 As Decimal = 0
                Dim filter As String = sL._ratioFilter
                Dim arLines As List(Of SJILine)
                If Not dic.ContainsKey(filter) Then
                    arLines = ratio.Where(Function(r) r._ratioFilter = filter).ToList
                    dic.Add(filter, arLines)
                Else
                    arLines = dic(filter)
                End If

                ' As in the JI overload, shares use absolute ratio values, and a zero total leaves
                ' the line unsplit.
                Dim total As Decimal = arLines.Sum(Function(l) Math.Abs(l._RatioValue))
                If arLines.Count = 0 OrElse total = 0 Then
                    nSJI.Add(sL) ' no ratio for this line
                Else
                    For i As Integer = 0 To arLines.Count - 1
                        Dim rLine As SJILine = arLines(i)
                        Dim ratioVal As Decimal = Math.Abs(rLine._RatioValue)
                        Dim nLine = sL.Clone
                        nLine._SourceAmount = sL.Amount
                        nLine._RatioValue = ratioVal
                        nLine._dc = String.Empty

                        ' Same remainder rule as the JI overload: shares take Amount times ratio
                        ' over total, and the last share takes the source Amount minus the sum of
                        ' the earlier ones.
                        If i < arLines.Count - 1 Then
                            nLine.Amount = sL.Amount * ratioVal / total
                            nLine.OtherAmt = sL.OtherAmt * ratioVal / total
                            nLine.Normalize_DC()
                            sum += nLine.Amount
                            sum2 += nLine.OtherAmt
                        Else
                            nLine.Amount = sL.Amount - sum
                            nLine.OtherAmt = sL.OtherAmt - sum2
                            nLine.Normalize_DC()
                        End If

                        If Not String.IsNullOrEmpty(Me._treference) Then nLine._treference = rLine._treference
                        If Not String.IsNullOrEmpty(Me._transDate) Then
                            If Not String.IsNullOrEmpty(rLine._relativeTransDate) Then
                                ' The date is held as text here: a non-empty one is parsed with
                                ' SmartDate, shifted by the relative days and written back in
                                ' ToSunDate form.
                                If Not String.IsNullOrEmpty(nLine._transDate) Then
                                    Dim rd As SmartFloat = SmartFloat.Parse(rLine._relativeTransDate.Replace("R", String.Empty))
                                    Dim days As Decimal = rd.Float
                                    nLine._transDate = SmartDate.Parse(nLine._transDate).Date.AddDays(days).ToSunDate
                                End If
                            Else
                                nLine._transDate = rLine._transDate

                            End If
                        End If

                        ' Handled after the date, so the "Auto" branch parses the share's date as
                        ' already shifted above.
                        If Not String.IsNullOrEmpty(Me._period) Then
                            If Not String.IsNullOrEmpty(rLine._relativePeriod) Then ' relative period
                                If Not String.IsNullOrEmpty(nLine._period) Then
                                    Dim rp As String = rLine._relativePeriod
                                    If rp.Contains("Auto") Then ' $auto  nextperiod may not be $auto+1
                                        ' "Auto" derives the period from the share's transaction
                                        ' date just computed, so a relative date shift carries
                                        ' into the period.
                                        nLine._period = SmartDate.Parse(nLine._transDate).Date.ToSunPeriod
                                    Else

                                        ' Whole-period offset applied through SmartPeriod
                                        ' arithmetic on the text period. Example: "R-1" moves the
                                        ' share one period back.
                                        nLine._period = (New SmartPeriod(nLine._period) + SmartInt32.Parse(rp.Replace("R", String.Empty)).Int).toSunPeriod ' forcing period in negative sense
                                    End If

                                End If
                            Else ' Absolute period
                                ' Without a relative period, the ratio line's period text is
                                ' copied as it stands.
                                nLine._period = rLine._period
                            End If
                        End If
                        If Not String.IsNullOrEmpty(Me._dueDate) Then nLine._dueDate = rLine._dueDate
                        If Not String.IsNullOrEmpty(Me._accntCode) Then nLine._accntCode = rLine._accntCode
                        If Not String.IsNullOrEmpty(Me._descriptn) Then nLine._descriptn = rLine._descriptn
                        ' Analysis fields follow the same mapped-list rule as the JI overload.
                        If mappedLst.Contains("_analT0") Then
                            nLine._analT0 = rLine._analT0
                        Else
                            If Me._analT0 = "-" Then nLine._analT0 = String.Empty
                        End If
                        If mappedLst.Contains("_analT1") Then
                            nLine._analT1 = rLine._analT1
                        Else
                            If Me._analT1 = "-" Then nLine._analT1 = String.Empty
                        End If
                        If mappedLst.Contains("_analT2") Then
                            nLine._analT2 = rLine._analT2
                        Else
                            If Me._analT2 = "-" Then nLine._analT2 = String.Empty
                        End If
                        If mappedLst.Contains("_analT3") Then
                            nLine._analT3 = rLine._analT3
                        Else
                            If Me._analT3 = "-" Then nLine._analT3 = String.Empty
                        End If
                        If mappedLst.Contains("_analT4") Then
                            nLine._analT4 = rLine._analT4
                        Else
                            If Me._analT4 = "-" Then nLine._analT4 = String.Empty
                        End If
                        If mappedLst.Contains("_analT5") Then
                            nLine._analT5 = rLine._analT5
                        Else
                            If Me._analT5 = "-" Then nLine._analT5 = String.Empty
                        End If
                        If mappedLst.Contains("_analT6") Then
                            nLine._analT6 = rLine._analT6
                        Else
                            If Me._analT6 = "-" Then nLine._analT6 = String.Empty
                        End If
                        If mappedLst.Contains("_analT7") Then
                            nLine._analT7 = rLine._analT7
                        Else
                            If Me._analT7 = "-" Then nLine._analT7 = String.Empty
                        End If
                        If mappedLst.Contains("_analT8") Then
                            nLine._analT8 = rLine._analT8
                        Else
                            If Me._analT8 = "-" Then nLine._analT8 = String.Empty
                        End If
                        If mappedLst.Contains("_analT9") Then
                            nLine._analT9 = rLine._analT9
                        Else
                            If Me._analT9 = "-" Then nLine._analT9 = String.Empty
                        End If

                        nSJI.Add(nLine)
                    Next
                End If
            Next
            ' Rebinds the caller's variable to the new collection, which also holds the unsplit
            ' lines in their original order.
            pSJI = nSJI
        End Sub
#End Region
    End Class
End Namespace
