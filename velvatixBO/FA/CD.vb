' Builds a depreciation journal from the depreciation plans of a set of assets. CalculateDepn
' picks the path from DepnOption: "S" posts one catch-up line per asset for the latest plan period
' up to DepnPeriod, and any other value posts one line per plan period in that range.
' Get_BaseJILine prices each line, and CloneBaseLineDependOnAAInfoList splits it across analysis
' entries and pairs it with a reversed line on the profit-and-loss account. After all assets are
' done, every journal line gets the transaction date and any custom description. GetCDTemplate
' loads the saved option and accounts, which sit in Shared fields that every CD instance shares.
Imports Csla
Imports velvatix.Helper
Imports System

Namespace FA
<Serializable()> _
Public Class CD
    Inherits BusinessBase(Of CD)

    ''' <summary>
    ''' Key under which the saved template is stored in the repository and looked up by
    ''' GetCDTemplate.
    ''' </summary>
    Public Const STR_CDTemplate As String = "CDTemplate"

#Region " Business Methods "
    ''' <summary>
    ''' Journal source code, set both on the journal and on every line built here.
    ''' </summary>
    Public Const STR_DepnJT As String = "DPRCN"
    Private _depnPeriod As New velvatix.Helper.SmartPeriod
    Private _depnGapAmount As Decimal
    Private _depnGapOtherAmt As Decimal
    Private _transDate As New velvatix.Helper.SmartDate
    ''' <summary>
    ''' Filled at the start of CalculateDepn and used only when a plan has no analysis entries, so
    ''' the private helpers depend on CalculateDepn running first.
    ''' </summary>
    Private _defautAA As AAInfo
    Private Const _defaultDescriptn As String = "DEPRECIATION"
    Private _descriptn As String
    ''' <summary>
    ''' Shared, so one value serves every CD instance; the default "H" takes the historic path, as
    ''' does every value other than "S".
    ''' </summary>
    Private Shared _depnOption As String = "H"
    ''' <summary>
    ''' Shared fallback account codes, used only when the asset's own balance-sheet or
    ''' profit-and-loss account is empty.
    ''' </summary>
    Private Shared _BsAc As String = String.Empty
    Private Shared _PlAc As String = String.Empty

    Protected Overrides Function GetIdValue() As Object

        ' A constant, so every CD instance has the same identity.
        Return "FACD"

    End Function
    Public Property DepnPeriod() As String
        Get
            Return _depnPeriod.Text
        End Get
        Set(ByVal value As String)
            If _depnPeriod.Equals(value) Then Exit Property
            _depnPeriod.Text = value
            PropertyHasChanged("DepnPeriod")
        End Set
    End Property

    Public Property TransDate() As String
        Get
            Return _transDate.Text
        End Get
        Set(ByVal value As String)
            ' Nothing becomes an empty string before the comparison, so assigning Nothing clears
            ' the date.
            value = StrUtilities.Nz(value, String.Empty)
            If _transDate.Equals(value) Then Exit Property
            _transDate.Text = value
            PropertyHasChanged("TransDate")
        End Set
    End Property


    Public Property DepnOption() As String
        Get
            Return _depnOption
        End Get
        Set(ByVal value As String)
            ' The backing field is Shared, so the new value is seen by all instances, while
            ' PropertyHasChanged runs only for this one.
            If _depnOption.Equals(StrUtilities.Nz(value, String.Empty)) Then Exit Property
            _depnOption = StrUtilities.Nz(value, String.Empty)
            PropertyHasChanged("DepnOption")
        End Set
    End Property

    Public Property BSAC() As String
        Get
            Return _BsAc
        End Get
        Set(ByVal value As String)
            If _BsAc.Equals(StrUtilities.Nz(value, String.Empty)) Then Exit Property
            _BsAc = StrUtilities.Nz(value, String.Empty)
            PropertyHasChanged("BSAC")
        End Set
    End Property
    Public Property PLAC() As String
        Get
            Return _PlAc
        End Get
        Set(ByVal value As String)
            If _PlAc.Equals(StrUtilities.Nz(value, String.Empty)) Then Exit Property
            _PlAc = StrUtilities.Nz(value, String.Empty)
            PropertyHasChanged("PLAC")
        End Set
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' Raises no change notification and runs no rules; a blank or whitespace value keeps
            ' the descriptions already on the lines.
            _descriptn = value
        End Set
    End Property
    Public Shared Function BlankCD() As CD

        Return New CD
    End Function



    ''' <summary>
    ''' Adds lines for each asset in AssetCodes to _depnJ, creating the journal if it is Nothing,
    ''' and appends each failing asset's message to trace.
    ''' </summary>
    Public Sub CalculateDepn(ByVal AssetCodes As IEnumerable(Of String), ByRef _depnJ As LA.JI, ByRef trace As String)

        'Validate
        _defautAA = AAInfoList.GetAAInfo(String.Empty, String.Empty)
        CDPlan.InvalidateAssetReference()

        If _depnJ Is Nothing Then
            _depnJ = LA.JI.NewSystemGeneratedJI(STR_DepnJT)
        Else
            _depnJ._JrnalSource = STR_DepnJT
        End If

        ' Case-insensitive, so "s" also selects the single-line path; an empty value falls through
        ' to the historic path.
        If DepnOption.Equals("S", StringComparison.OrdinalIgnoreCase) = True Then
            For Each assetCode As String In AssetCodes
                ' A failing asset is logged and skipped. Each failure appends its message to
                ' trace.
                Try
                    Me.CalculateDepnSingle(assetCode, _depnJ)
                Catch ex As Exception
                    velvatix.Helper.TextLogger.Log(ex)
                    trace += Environment.NewLine
                    trace += ex.Message
                End Try
            Next
        Else
            For Each assetCode As String In AssetCodes
                Try
                    Me.CalculateDepnHistoric(assetCode, _depnJ)
                Catch ex As Exception
                    velvatix.Helper.TextLogger.Log(ex)
                    trace += Environment.NewLine
                    trace += ex.Message
                End Try
            Next
        End If
        ' Runs after the lines are built, so an unset date becomes today on every line.
        If _transDate.IsEmpty Then _transDate.Date = Today

        'get default description
        Dim useDefaultDescr As Boolean = Not String.IsNullOrEmpty(_descriptn) AndAlso Not String.IsNullOrEmpty(_descriptn.Trim)
        ' Covers every line in the journal, including lines it already held when it was passed in.
        For Each line As LA.JILine In _depnJ
            line.TransDate = _transDate.DBValue
            If useDefaultDescr Then
                line.Descriptn = _descriptn
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds one unsplit line for a plan line on the asset's balance-sheet account. For the next
    ''' depreciation period, the amount is the cumulative plan amount plus the depreciation already
    ''' accumulated, e.g. 300 + 50 = 350. For any later period it is that period's plan amount
    ''' alone.
    ''' </summary>
    Private Function Get_BaseJILine(ByVal pCDPlan As CDPlan, ByVal pCDPlanLine As CDPlanLine) As LA.JILine

        Dim newLine As LA.JILine = LA.JILine.NewJILine("SYSTM", False)
        newLine.JrnalSrce = STR_DepnJT
        ' Placeholder date; CalculateDepn overwrites it with the transaction date.
        newLine.TransDate = DateAndTime.Today.ToSunDate
        newLine.Treference = String.Empty 'e.g. '1/1/2006'
        newLine.Descriptn = _defaultDescriptn
        newLine.Period = pCDPlanLine.AccountingPeriod
        ' The asset's own account wins; the Shared BSAC is used only when it is empty.
        newLine.AccntCode = If(String.IsNullOrEmpty(pCDPlan._AssetInfo.BsAc), BSAC, pCDPlan._AssetInfo.BsAc)
        newLine.AssetCode = pCDPlan.AssetCode
        newLine.AssetInd = "D"
        If pCDPlanLine._period = pCDPlan.GetNextDepnPeriod Then
            If pCDPlan.isMultiCurrency Then
                newLine.ConvCode = pCDPlan._convCode
                ' A zero plan amount for the period gives zero, even when the cumulative total is
                ' not zero.
                newLine.Amount = If(pCDPlanLine._planAmount = 0, 0, pCDPlanLine.PlanAmountCummulative + pCDPlan.AccumulativeDepnBase)
                newLine.OtherAmt = If(pCDPlanLine._planOtherAmt = 0, 0, pCDPlanLine.PlanOtherAmtCummulative + pCDPlan.AccumulativeDepnOther)
                ' Base and other cumulative amounts with opposite signs are refused for this
                ' asset.
                If (newLine.SAmount > 0 AndAlso newLine.SOtherAmt < 0) _
                       OrElse (newLine.SAmount < 0 AndAlso newLine.SOtherAmt > 0) Then
                    ' DEN-13185 had change the business rule here
                    ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The asset {0} has the cummulative depn. in Base Amount {1:#,###.00} and Other Amount {2:#,###.00} differ in D/C. Depn of such assets cannot be calculated automatically"), pCDPlan.AssetCode, newLine.SAmount, newLine.SOtherAmt)
                End If

            Else
                newLine.Amount = If(pCDPlanLine._planAmount = 0, 0, pCDPlanLine.PlanAmountCummulative + pCDPlan.AccumulativeDepnBase)
            End If
        Else
            If pCDPlan.isMultiCurrency Then
                newLine.ConvCode = pCDPlan._convCode
                newLine.OtherAmt = pCDPlanLine.PlanOtherAmt
                newLine.Amount = pCDPlanLine.PlanAmount
            Else
                newLine.Amount = pCDPlanLine.PlanAmount
            End If
        End If
        newLine.Normalize_DC()
        Return newLine

    End Function

    ''' <summary>
    ''' Splits the base line in proportion to each analysis entry's Factor over _TotalAAFactor. Each
    ''' share goes to the journal with a reversed copy on the profit-and-loss account, with the
    ''' asset fields cleared on the copy. If there are no entries, or the total factor is not
    ''' positive, one pair is posted using the default analysis entry.
    ''' </summary>
    Private Sub CloneBaseLineDependOnAAInfoList(ByRef pDepnJ As LA.JI, pCDPlan As CDPlan, pBaseJILine As LA.JILine)
        'if there are AAInfo
        If pCDPlan._myAAInfoList.Count > 0 AndAlso pCDPlan._TotalAAFactor > 0 Then

            'clone the base line into as many clones as there are AAInfo 
            Dim totalBaseAmount, totalOtherAmount As Decimal


            For Each aaInfo As AAInfo In pCDPlan._myAAInfoList

                'distributeAmount
                pBaseJILine.AssetSub = aaInfo.AssetSubCode
                pBaseJILine.Descriptn = aaInfo.Description
                pBaseJILine.AnalT0 = aaInfo.AnalT0
                pBaseJILine.AnalT1 = aaInfo.AnalT1
                pBaseJILine.AnalT2 = aaInfo.AnalT2
                pBaseJILine.AnalT3 = aaInfo.AnalT3
                pBaseJILine.AnalT4 = aaInfo.AnalT4
                pBaseJILine.AnalT5 = aaInfo.AnalT5
                pBaseJILine.AnalT6 = aaInfo.AnalT6
                pBaseJILine.AnalT7 = aaInfo.AnalT7
                pBaseJILine.AnalT8 = aaInfo.AnalT8
                pBaseJILine.AnalT9 = aaInfo.AnalT9

                Dim clonedLine As LA.JILine = pBaseJILine.Clone
                ' Example: 100 with factors 1, 1, 1 gives each share 100 * 1 / 3 before any
                ' adjustment.
                clonedLine.Amount = pBaseJILine.SAmount * aaInfo.Factor / pCDPlan._TotalAAFactor
                clonedLine.OtherAmt = pBaseJILine.SOtherAmt * aaInfo.Factor / pCDPlan._TotalAAFactor
                'adjust the rounding difference to the last : last amount - total amount so far
                If pCDPlan._myAAInfoList.IndexOf(aaInfo) = pCDPlan._myAAInfoList.Count - 1 Then
                    ' The last share takes whatever is left, e.g. 100 minus the first two shares,
                    ' so the shares always add up to the base amount.
                    clonedLine.Amount = pBaseJILine.SAmount - totalBaseAmount
                    clonedLine.OtherAmt = pBaseJILine.SOtherAmt - totalOtherAmount
                Else
                    totalBaseAmount += clonedLine.SAmount
                    totalOtherAmount += clonedLine.SOtherAmt 'add to total base

                End If

                ' Zero lines are skipped; the reverse of a zero line is also zero and is skipped
                ' too.
                If clonedLine.IsZero = False Then pDepnJ.AddLine(clonedLine)
                Dim clonedLineReverse As LA.JILine = clonedLine.Clone
                clonedLineReverse.ReverseMe()
                ' The asset's profit-and-loss account wins over the Shared PLAC.
                clonedLineReverse.AccntCode = If(String.IsNullOrEmpty(pCDPlan._AssetInfo.PlAc), PLAC, pCDPlan._AssetInfo.PlAc)
                clonedLineReverse.AssetCode = String.Empty
                clonedLineReverse.AssetInd = String.Empty
                clonedLineReverse.AssetSub = String.Empty
                If clonedLineReverse.IsZero = False Then pDepnJ.AddLine(clonedLineReverse)
            Next

        Else 'if there is no AAInfo

            'if defaultAAInfo exists (in case cdinfo Shows "D"
            If _defautAA IsNot Nothing Then
                pBaseJILine.AssetSub = _defautAA.AssetSubCode
                pBaseJILine.Descriptn = _defautAA.Description
                pBaseJILine.AnalT0 = _defautAA.AnalT0
                pBaseJILine.AnalT1 = _defautAA.AnalT1
                pBaseJILine.AnalT2 = _defautAA.AnalT2
                pBaseJILine.AnalT3 = _defautAA.AnalT3
                pBaseJILine.AnalT4 = _defautAA.AnalT4
                pBaseJILine.AnalT5 = _defautAA.AnalT5
                pBaseJILine.AnalT6 = _defautAA.AnalT6
                pBaseJILine.AnalT7 = _defautAA.AnalT7
                pBaseJILine.AnalT8 = _defautAA.AnalT8
                pBaseJILine.AnalT9 = _defautAA.AnalT9
            End If
            ' Adds a clone, so the caller's line object never becomes a journal line itself.
            Dim baseLine As LA.JILine = pBaseJILine.Clone
            If baseLine.IsZero = False Then pDepnJ.AddLine(baseLine)
            Dim reversebaseLine As LA.JILine = pBaseJILine.Clone
            reversebaseLine.AccntCode = If(String.IsNullOrEmpty(pCDPlan._AssetInfo.PlAc), PLAC, pCDPlan._AssetInfo.PlAc)
            reversebaseLine.ReverseMe()
            reversebaseLine.AssetCode = String.Empty
            reversebaseLine.AssetInd = String.Empty
            reversebaseLine.AssetSub = String.Empty
            If reversebaseLine.IsZero = False Then pDepnJ.AddLine(reversebaseLine)
        End If

    End Sub
    ''' <summary>
    ''' Posts a pair of lines for every plan line from the asset's next depreciation period through
    ''' DepnPeriod, in the order the plan enumerates them.
    ''' </summary>
    Private Sub CalculateDepnHistoric(ByVal assetCode As String, ByRef _depnJ As LA.JI)


        If _depnJ Is Nothing Then
            _depnJ = LA.JI.NewSystemGeneratedJI(STR_DepnJT)
        End If


        'loop through all asset plan, create JIS that has all transactions till this period
        Dim _cdPlan As CDPlan = CDPlan.GetCDPlan(assetCode)
        ' A plan marked to stop depreciation adds nothing and raises no error.
        If _cdPlan.StopDepreciation Then Exit Sub
        Dim historicLines As IEnumerable(Of CDPlanLine) = _
            From Line As CDPlanLine In _cdPlan Where Line._period <= Me._depnPeriod AndAlso Line._period >= _cdPlan.GetNextDepnPeriod
        For Each hist As CDPlanLine In historicLines
            Dim baseLine As LA.JILine = Get_BaseJILine(_cdPlan, hist)
            CloneBaseLineDependOnAAInfoList(_depnJ, _cdPlan, baseLine)
        Next


    End Sub

    ''' <summary>
    ''' Posts one line per asset, priced from the latest plan line in range, as the sort is
    ''' descending by period.
    ''' </summary>
    Private Sub CalculateDepnSingle(ByVal assetCode As String, ByRef _depnJ As LA.JI)


        If _depnJ Is Nothing Then
            _depnJ = LA.JI.NewSystemGeneratedJI(STR_DepnJT)
        End If


        'loop through all asset plan, create JIS that has all transactions till this period
        Dim _cdPlan As CDPlan = CDPlan.GetCDPlan(assetCode)
        If _cdPlan.StopDepreciation Then Exit Sub

        Dim historicline As List(Of CDPlanLine) = (From Line As CDPlanLine In _cdPlan Where Line._period <= Me._depnPeriod AndAlso Line._period >= _cdPlan.GetNextDepnPeriod Order By Line._period.DBValue Descending).ToList
        ' Nothing falls in the range, so no lines are added for this asset.
        If historicline.Count = 0 Then Return 'there is not line to calculate, could happen if CDPlan has just been refreshed.
        'a historic line is an unposted CDPlanLine(no Trnsqnc), that has the same period with user's load period
        Dim lastLine As CDPlanLine = historicline(0)

        Dim newLine As LA.JILine = Get_BaseJILine(_cdPlan, lastLine)

        ' Every amount lands in the load period, whatever period the plan line holds.
        newLine.Period = _depnPeriod.toSunPeriod          'History calculation to use this period
        If _cdPlan.isMultiCurrency Then
            newLine.ConvCode = _cdPlan._convCode
            ' Always cumulative, even when the latest line is not the next depreciation period.
            ' Example: for lines January to March, Get_BaseJILine gives March's own amount, but
            ' here it becomes the total through March plus the accumulated depreciation.
            newLine.Amount = If(lastLine._planAmount = 0, 0, lastLine.PlanAmountCummulative + _cdPlan.AccumulativeDepnBase)
            newLine.OtherAmt = If(lastLine._planOtherAmt = 0, 0, lastLine.PlanOtherAmtCummulative + _cdPlan.AccumulativeDepnOther)

        Else
            newLine.Amount = If(lastLine._planAmount = 0, 0, lastLine.PlanAmountCummulative + _cdPlan.AccumulativeDepnBase)
        End If
        newLine.Normalize_DC()
        CloneBaseLineDependOnAAInfoList(_depnJ, _cdPlan, newLine)
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Returns a new CD with the saved option and accounts, and the current period when a saved
    ''' template exists.
    ''' </summary>
    Public Shared Function GetCDTemplate() As CD
        Dim d As New CD
        Dim depnJTrxRepository As New RFMSCRepository

        Dim CDtext As String
        ' An empty fallback element, so if parsing fails the lookups below find nothing and give
        ' empty strings.
        Dim CDElem As New XElement("CD")
        CDElem.Add("")
        Dim theCD As XElement
        theCD = CDElem
        ' Without a saved template, DepnPeriod stays empty and the required-period rule fails.
        If depnJTrxRepository.DataExists(CD.STR_CDTemplate) Then
            CDtext = depnJTrxRepository.LoadFromRepository(CD.STR_CDTemplate, False)

            Try
                theCD = XElement.Parse(CDtext)
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try

            ' Sets the field directly, so no change notification or rule runs here.
            d._depnPeriod.Text = velvatix.Helper.SmartPeriod.CurrentPeriod.toSunPeriod.ToString

            ' These setters write Shared fields, so loading a template changes the values seen by
            ' every instance.
            d.DepnOption = StrUtilities.Nz(theCD.Descendants("DepnOption").Value, String.Empty)  'get the saved preferences
            d.BSAC = StrUtilities.Nz(theCD.Descendants("BSAC").Value, String.Empty)  'get the saved preferences
            d.PLAC = StrUtilities.Nz(theCD.Descendants("PLAC").Value, String.Empty)  'get the saved preferences
        End If

        ' Rules are checked at once, so a fresh template already shows what must be filled in.
        d.ValidationRules.CheckRules()
        Return d

    End Function

#End Region

#Region " Data Access "

#End Region

#Region " Validation Rules "
    Private Sub AddSharedCommonRules()

        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "DepnPeriod", 0)
        ' Accepts exactly "H" or "S", or a blank or whitespace-only value.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs("DepnOption", "^[HS]$|^\s*$"))

        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "BSAC", 0)
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "PLAC", 0)
        ' Priority 1 places these checks after the priority 0 required checks on the same
        ' property.
        ValidationRules.AddRule(AddressOf LA.LDInfo.ContainsValidPeriod, "DepnPeriod", 1)

        'finish setting business rule 
        ValidationRules.AddRule(AddressOf LA.CAInfoList.ContainsLiveCode, "BSAC", 1)
        ValidationRules.AddRule(AddressOf LA.CAInfoList.ContainsLiveCode, "PLAC", 1)
    End Sub
    ''' <summary>
    ''' Registers this class's rules before the base class adds its own.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()
        MyBase.AddBusinessRules()

    End Sub


#End Region

End Class
End Namespace
