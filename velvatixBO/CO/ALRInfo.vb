' Loads read-only records from the velvatix_RFMSC reference rows tagged "ALR" for the current BE
' code, and reads each record's settings from XML attributes in PSM_DATA. ALRInfoList keeps one
' shared cached list and refetches it when the BE code changes or InvalidateCache clears it;
' lookups, validation, export and reporting all read through GetALRInfoList. ALRInfo also rewrites
' a JI's lines in one of three ways: fixed value, percentage or proportional ratio. Each of these
' reads the shared fields _ratioJILines, _analysisCodesInRatio and _totalAmount, and RatioOption
' maps the stored letter to one of the three options.
Imports velvatix.BO.CO
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.LA
Imports velvatix.BO.My
Imports velvatix.Helper
Imports Csla

Namespace CO
<Serializable()> Partial Public Class ALRInfo : Inherits ReadOnlyBase(Of ALRInfo) : Implements IComparable, velvatix.Helper.IInfo


#Region " Business Methods "

    ''' <summary>
    ''' Trimmed from KEY_FIELDS in the row constructor, but left untrimmed by EmptyALRInfo; used as
    ''' the identity value and as the comparison key.
    ''' </summary>
    Private _alrCode As String = String.Empty
    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' Raw XML text that MyQD parses on first use; _Qd holds the parsed result from then on.
    ''' </summary>
    Private _myQd As String = String.Empty
    Private _Qd As QD = Nothing
    ''' <summary>
    ''' Each _tN field is set by converting a trimmed attribute string to Boolean. A missing or
    ''' non-Boolean attribute makes that conversion throw, which stops parsing in the constructor
    ''' and leaves the later fields at their defaults.
    ''' </summary>
    Private _t0 As Boolean
    Private _t1 As Boolean = False
    Private _t2 As Boolean = False
    Private _t3 As Boolean = False
    Private _t4 As Boolean = False
    Private _t5 As Boolean = False
    Private _t6 As Boolean = False
    Private _t7 As Boolean = False
    Private _t8 As Boolean = False
    Private _t9 As Boolean = False
    Private _updated As String = String.Empty
    Private _ratioOption As String = String.Empty

    ''' <summary>
    ''' Only key presence is tested: "AnalT0" to "AnalT9" and "Descriptn" select which values a
    ''' generated line takes from the ratio line. The Integer values are never read here.
    ''' </summary>
    Dim _analysisCodesInRatio As New Dictionary(Of String, Integer)
    Dim _ratioJILines As New List(Of JILine)
    ''' <summary>
    ''' Divisor for the proportional split; FillJI_Ratio does nothing when it is zero.
    ''' </summary>
    Dim _totalAmount As Decimal

    ''' <summary>
    ''' Discards the JI's existing lines and adds the ratio lines themselves, with RatioValue set to
    ''' each line's own SAmount and SourceAmount set to 0. Lines that are zero are skipped.
    ''' </summary>
    Private Sub FillJI_FixedValue(ByRef pJI As JI)
        pJI.Clear()
        For Each line As JILine In _ratioJILines
            line.AllocationOption = SatResourceProxy.ResStr("Fixed Value")
            line.SourceAmount = 0
            line.RatioValue = line.SAmount
            line.Descriptn = _descriptn
            If Not line.IsZero Then pJI.AddLine(line)
        Next
    End Sub

    Private Sub FillJI_Percent(ByRef pJI As JI)
        Dim newLines As New List(Of JILine)

        For Each sourceLine As JILine In pJI
            For Each ratioLine As JILine In _ratioJILines
                ' The ratio line's sign is dropped, so the result keeps the source line's sign.
                Dim pct As Decimal = Math.Abs(ratioLine.SAmount)
                Dim newLine As JILine = sourceLine.Clone
                newLine.AllocationOption = SatResourceProxy.ResStr("Fixed Percentage")
                newLine.SourceAmount = sourceLine.SAmount
                newLine.RatioValue = pct
                newLine.Amount = CStr(sourceLine.SAmount * pct / 100)
                newLine.OtherAmt = CStr(sourceLine.SOtherAmt * pct / 100)

                ' Analysis codes not named in the map keep the values cloned from the source line.
                If _analysisCodesInRatio.ContainsKey("AnalT0") Then newLine.AnalT0 = ratioLine.AnalT0
                If _analysisCodesInRatio.ContainsKey("AnalT1") Then newLine.AnalT1 = ratioLine.AnalT1
                If _analysisCodesInRatio.ContainsKey("AnalT2") Then newLine.AnalT2 = ratioLine.AnalT2
                If _analysisCodesInRatio.ContainsKey("AnalT3") Then newLine.AnalT3 = ratioLine.AnalT3
                If _analysisCodesInRatio.ContainsKey("AnalT4") Then newLine.AnalT4 = ratioLine.AnalT4
                If _analysisCodesInRatio.ContainsKey("AnalT5") Then newLine.AnalT5 = ratioLine.AnalT5
                If _analysisCodesInRatio.ContainsKey("AnalT6") Then newLine.AnalT6 = ratioLine.AnalT6
                If _analysisCodesInRatio.ContainsKey("AnalT7") Then newLine.AnalT7 = ratioLine.AnalT7
                If _analysisCodesInRatio.ContainsKey("AnalT8") Then newLine.AnalT8 = ratioLine.AnalT8
                If _analysisCodesInRatio.ContainsKey("AnalT9") Then newLine.AnalT9 = ratioLine.AnalT9
                If _analysisCodesInRatio.ContainsKey("Descriptn") Then
                    newLine.Descriptn = ratioLine.Descriptn
                Else
                    newLine.Descriptn = _descriptn
                End If

                newLine.Normalize_DC()
                newLines.Add(newLine)
            Next
        Next

        ' The JI is cleared only after the loops finish because they enumerate pJI itself;
        ' clearing earlier would leave nothing to split.
        pJI.Clear()
        pJI.AddLines(newLines, True)
    End Sub

    ''' <summary>
    ''' Splits each source line across the ratio lines by weight/_totalAmount. The last ratio line
    ''' takes the remainder, so the parts add back to the source. For example, a source of 100 with
    ''' weights 1 and 3 and a total of 4 gives 25, then 100-25=75. The remainder ignores the last
    ''' weight: with a total of 5, the same weights give 20 and 80.
    ''' </summary>
    Private Sub FillJI_Ratio(ByRef pJI As JI)
        ' A zero total returns before any division, leaving the JI unchanged.
        If _totalAmount = 0 Then Exit Sub

        Dim newLines As New List(Of JILine)

        For Each sourceLine As JILine In pJI
            ' The running sums restart for each source line, so every remainder is computed
            ' against its own source.
            Dim allocatedAmount As Decimal = 0
            Dim allocatedOtherAmt As Decimal = 0

            For idx As Integer = 0 To _ratioJILines.Count - 1
                Dim ratioLine As JILine = _ratioJILines(idx)
                Dim ratio As Decimal = Math.Abs(ratioLine.SAmount)
                Dim newLine As JILine = sourceLine.Clone
                newLine.AllocationOption = SatResourceProxy.ResStr("Propotional Ratio")
                newLine.SourceAmount = sourceLine.SAmount
                newLine.RatioValue = ratio
                newLine.D_C = String.Empty

                If idx < _ratioJILines.Count - 1 Then
                    newLine.Amount = CStr(sourceLine.SAmount * ratio / _totalAmount)
                    newLine.OtherAmt = CStr(sourceLine.SOtherAmt * ratio / _totalAmount)
                    newLine.Normalize_DC()
                    ' The values are accumulated as read back through SAmount after Normalize_DC,
                    ' so the remainder is computed from the amounts the earlier lines actually
                    ' hold.
                    allocatedAmount += newLine.SAmount
                    allocatedOtherAmt += newLine.SOtherAmt
                Else
                    newLine.Amount = CStr(sourceLine.SAmount - allocatedAmount)
                    newLine.OtherAmt = CStr(sourceLine.SOtherAmt - allocatedOtherAmt)
                    newLine.Normalize_DC()
                End If

                If _analysisCodesInRatio.ContainsKey("AnalT0") Then newLine.AnalT0 = ratioLine.AnalT0
                If _analysisCodesInRatio.ContainsKey("AnalT1") Then newLine.AnalT1 = ratioLine.AnalT1
                If _analysisCodesInRatio.ContainsKey("AnalT2") Then newLine.AnalT2 = ratioLine.AnalT2
                If _analysisCodesInRatio.ContainsKey("AnalT3") Then newLine.AnalT3 = ratioLine.AnalT3
                If _analysisCodesInRatio.ContainsKey("AnalT4") Then newLine.AnalT4 = ratioLine.AnalT4
                If _analysisCodesInRatio.ContainsKey("AnalT5") Then newLine.AnalT5 = ratioLine.AnalT5
                If _analysisCodesInRatio.ContainsKey("AnalT6") Then newLine.AnalT6 = ratioLine.AnalT6
                If _analysisCodesInRatio.ContainsKey("AnalT7") Then newLine.AnalT7 = ratioLine.AnalT7
                If _analysisCodesInRatio.ContainsKey("AnalT8") Then newLine.AnalT8 = ratioLine.AnalT8
                If _analysisCodesInRatio.ContainsKey("AnalT9") Then newLine.AnalT9 = ratioLine.AnalT9
                If _analysisCodesInRatio.ContainsKey("Descriptn") Then
                    newLine.Descriptn = ratioLine.Descriptn
                Else
                    newLine.Descriptn = _descriptn
                End If

                newLines.Add(newLine)
            Next
        Next

        ' Zero-amount results are dropped, for example a ratio line with weight 0.
        pJI.Clear()
        For Each line As JILine In newLines
            If Not line.IsZero Then pJI.AddLine(line)
        Next
    End Sub

#Region " AutoIncrement "
    Public ReadOnly Property AlrCode() As String
        Get
            Return _alrCode
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' Parses _myQd on the first call only. Any failure, including an empty string, falls back to
    ''' BlankQD for this code. Either result is cached, so a failed parse is not retried.
    ''' </summary>
    Friend Function MyQD() As QD
        If _Qd Is Nothing Then
            Try
                Dim xDoc As XElement = XElement.Parse(_myQd)
                _Qd = QD.NewQD(xDoc)
                _Qd.Descriptn = _descriptn.ToUnicode
            Catch ex As Exception
                _Qd = QD.BlankQD(_alrCode)
            End Try
        End If

        Return _Qd
    End Function


    Public ReadOnly Property T0() As Boolean
        Get
            Return _t0
        End Get
    End Property

    Public ReadOnly Property T1() As Boolean
        Get
            Return _t1
        End Get
    End Property

    Public ReadOnly Property T2() As Boolean
        Get
            Return _t2
        End Get
    End Property

    Public ReadOnly Property T3() As Boolean
        Get
            Return _t3
        End Get
    End Property

    Public ReadOnly Property T4() As Boolean
        Get
            Return _t4
        End Get
    End Property

    Public ReadOnly Property T5() As Boolean
        Get
            Return _t5
        End Get
    End Property

    Public ReadOnly Property T6() As Boolean
        Get
            Return _t6
        End Get
    End Property

    Public ReadOnly Property T7() As Boolean
        Get
            Return _t7
        End Get
    End Property

    Public ReadOnly Property T8() As Boolean
        Get
            Return _t8
        End Get
    End Property

    Public ReadOnly Property T9() As Boolean
        Get
            Return _t9
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property
    ''' <summary>
    ''' Trims and upper-cases the stored letter: "F" gives Fixed, "P" gives Percent, and "R", an
    ''' empty string or any other letter gives Ratio. For example, " p" gives Percent.
    ''' </summary>
    Public ReadOnly Property RatioOption() As ALRatio
        Get
            Dim H As ALRatio
            Dim _Letter As String = _ratioOption.Trim.ToUpper
            If _Letter = "F" Then
                H = ALRatio.Fixed

            ElseIf _Letter = "R" Then
                H = ALRatio.Ratio

            ElseIf _Letter = "P" Then
                H = ALRatio.Percent

            Else
                H = ALRatio.Ratio
            End If
            Return H
        End Get
    End Property

#End Region

    Protected Overrides Function GetIdValue() As Object

        Return _alrCode

    End Function


    ''' <summary>
    ''' Compares the trimmed code with the argument's trimmed ToString text, so a plain code string
    ''' can be passed directly; ContainsCode relies on this. A Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

        Dim itemName As String = IDObject.ToString
        Dim sCmpCode As String = itemName.Trim
        If _alrCode.Trim < sCmpCode Then
            Return -1
        ElseIf _alrCode.Trim > sCmpCode Then
            Return 1
        Else
            Return 0
        End If
    End Function


    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _alrCode
        End Get
    End Property

    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _descriptn.ToUnicode
        End Get
    End Property

    ''' <summary>
    ''' Clears the list cache shared by every caller, not just this record.
    ''' </summary>
    Public Sub InvalidateCache()
        velvatix.BO.CO.ALRInfoList.InvalidateCache()
    End Sub

#End Region 'Business Methods

#Region " Factory Methods "

    Friend Shared Function GetALRInfo(ByVal dr As velvatix_RFMSC) As ALRInfo
        Return New ALRInfo(dr)
    End Function

    ''' <summary>
    ''' Returns a placeholder with only the code set. Its RatioOption is Ratio, and its MyQD is a
    ''' BlankQD because an empty string fails to parse.
    ''' </summary>
    Friend Shared Function EmptyALRInfo(Optional ByVal pAlrCode As String = "") As ALRInfo
        Dim _info As New ALRInfo
        With _info
            ._alrCode = pAlrCode
        End With
        Return _info
    End Function

    ''' <summary>
    ''' The key and Updated are read before the try block, so they survive a malformed PSM_DATA. On
    ''' a parse failure the raw data and the exception are logged, and the object is still created
    ''' with the remaining fields at their defaults.
    ''' </summary>
    Private Sub New(ByVal _ALR As velvatix_RFMSC)

        _alrCode = _ALR.KEY_FIELDS.Trim
        _updated = _ALR.UPDATED.Trim

        Try
            Dim _xDoc As XElement = XElement.Parse(_ALR.PSM_DATA)
            _descriptn = Nz(_xDoc.@<_descriptn>, String.Empty).Trim
            _t0 = Nz(_xDoc.@<_t0>, String.Empty).Trim
            _t1 = Nz(_xDoc.@<_t1>, String.Empty).Trim
            _t2 = Nz(_xDoc.@<_t2>, String.Empty).Trim
            _t3 = Nz(_xDoc.@<_t3>, String.Empty).Trim
            _t4 = Nz(_xDoc.@<_t4>, String.Empty).Trim
            _t5 = Nz(_xDoc.@<_t5>, String.Empty).Trim
            _t6 = Nz(_xDoc.@<_t6>, String.Empty).Trim
            _t7 = Nz(_xDoc.@<_t7>, String.Empty).Trim
            _t8 = Nz(_xDoc.@<_t8>, String.Empty).Trim
            _t9 = Nz(_xDoc.@<_t9>, String.Empty).Trim

            _myQd = Nz(_xDoc.@<_myQd>, String.Empty).Trim

            _ratioOption = Nz(_xDoc.@<_ratioOption>, String.Empty).Trim

        Catch ex As Exception
            TextLogger.Log("Parsing ALRinfo failed. row data: {0}", _ALR.PSM_DATA)
            TextLogger.Log(ex)
        End Try

    End Sub

    Private Sub New()

    End Sub

#End Region 'Factory Methods

End Class
End Namespace

Namespace CO

<Serializable()> Public Class ALRInfoList : Inherits ReadOnlyListBase(Of ALRInfoList, ALRInfo)

#Region " Singleton "

    ''' <summary>
    ''' A single cached list shared across the process; it is refetched when it is Nothing or _DTB
    ''' no longer matches the current BE code.
    ''' </summary>
    Private Shared _list As ALRInfoList

    Private Const _SUNTB As String = "ALR"

#End Region

#Region " Get "

    ''' <summary>
    ''' The BE code the cache was loaded for; DataPortal_Fetch also filters by it, so it must be set
    ''' before each fetch.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Exports the full objects whose codes fall in the inclusive string range to an XML file as
    ''' attributes, and returns the number of rows written.
    ''' </summary>
    Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer
        Dim dt As New DataTable(GetType(velvatix.BO.CO.ALR).ToString)
        Dim myAdapter As New Csla.Data.ObjectAdapter

        For Each Item As velvatix.BO.CO.ALRInfo In GetALRInfoList()

            ' String comparison: with a range from "A" to "C", "C1" is excluded because it sorts
            ' after "C".
            If Item.Code < Code_From OrElse Item.Code > Code_To Then Continue For

            myAdapter.Fill(dt, velvatix.BO.CO.ALR.GetBO(Item.ToString))

        Next

        ' Removes the object-state columns from the export. If a column is absent, for example
        ' when no code matched and the table has no columns, the exception skips the remaining
        ' removals and is ignored.
        Try

            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")

        Catch ex As Exception

        End Try

        For Each dc As DataColumn In dt.Columns
            dc.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)
        Return dt.Rows.Count

    End Function

    Public Shared Function GetMyReportDataset() As List(Of DataTable)


        ' The cache is cleared so the report always reflects a fresh fetch.
        InvalidateCache()

        Dim _list As List(Of ALRInfo) = GetALRInfoList.ToList

        Dim shredder As New ObjectShredder(Of ALRInfo)()
        Dim oMyDataTables As New List(Of DataTable)

        oMyDataTables.Add(shredder.Shred(_list, Nothing, LoadOption.OverwriteChanges))

        Return oMyDataTables

    End Function


    ''' <summary>
    ''' Runs when the data portal creates the list, resetting the shared _DTB to the current BE
    ''' code.
    ''' </summary>
    Private Sub New()

        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()

    End Sub

    ''' <summary>
    ''' Never returns Nothing: either the matching record or a placeholder carrying the requested
    ''' code.
    ''' </summary>
    Public Shared Function GetALRInfo(ByVal pAlrCode As String) As ALRInfo
        Dim _key As ALRInfo = ALRInfo.EmptyALRInfo(pAlrCode)
        ContainsCode(pAlrCode, _key)
        Return _key
    End Function

    ''' <summary>
    ''' An unknown code yields the placeholder's empty description.
    ''' </summary>
    Public Shared Overloads Function GetDescription(ByVal pAlrCode As String) As String
        Dim _info As ALRInfo = GetALRInfo(pAlrCode)
        Return _info.Description
    End Function

    Public Shared Function GetALRInfoList() As ALRInfoList

        ' _DTB is updated before the fetch because DataPortal_Fetch reads it as its filter.
        If _list Is Nothing OrElse _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode() Then
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
            _list = DataPortal.Fetch(Of ALRInfoList)(New FilterCriteria())
        End If
        Return _list
    End Function


    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

#End Region ' Get 

#Region " Contains "
    ''' <summary>
    ''' Linear scan that stops at the first match. When nothing matches, RetInfo receives a
    ''' placeholder with the searched code.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pAlrCode As String, Optional ByRef RetInfo As ALRInfo = Nothing) As Boolean

        Dim searchCode As String = pAlrCode
        Dim _key As ALRInfo = ALRInfo.EmptyALRInfo(searchCode)

        Dim _result = From info In GetALRInfoList Where info.CompareTo(searchCode) = 0

        For Each Item As ALRInfo In _result
            RetInfo = Item
            Return True
        Next

        RetInfo = _key
        Return False

    End Function

    ''' <summary>
    ''' Validation rule that reads the property named in the rule arguments through late binding.
    ''' Empty values pass; an unknown code fails, with a resource-formatted message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean

        Dim _value As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(_value) Then
            Return True
        Else
            If ContainsCode(_value) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), _value)

                Return False
            End If

        End If
    End Function

#End Region

#Region " Data Access "

    <Serializable()> Private Class FilterCriteria

    End Class

    ''' <summary>
    ''' List-changed events are suppressed and the list unlocked while rows are added; it is locked
    ''' read-only again afterward.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            Dim _qry = From _ALR As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs _
            Where _ALR.VELVATIX_DB = _DTB AndAlso _ALR.VELVATIX_TB = _SUNTB

            For Each _dr As velvatix_RFMSC In _qry
                Dim _newObject As ALRInfo = ALRInfo.GetALRInfo(_dr)
                Me.Add(_newObject)
            Next
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
