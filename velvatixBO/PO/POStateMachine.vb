Imports velvatix.Helper

Namespace PO

''' <summary>
''' The purchasing cycle of a line: ordered (held, then issued on its order), received through a
''' GRN when its transaction type uses GRNs, then matched to a supplier invoice. Each stage keeps
''' the line held in its document until the document is closed.
''' </summary>
Public Module POStateMachine

    ''' <summary>The order of the line has been issued (the line or, for a held line, its stored order header).</summary>
    Private Function IsOrderIssued(ByVal line As POLine) As Boolean
        Select Case line.OrdStatus
            Case POLineStatus.Issued, POLineStatus.Issued_Over_Delivered, POLineStatus.EnteredAsInv
                Return True
        End Select
        Return POHInfo.GetPOHInfo(line.TransRef).Status = POHStatus.Issued
    End Function

    ''' <summary>An issued line of a GRN type that is still awaiting receipt.</summary>
    Public Function Is_POLine_Ready_For_GRN(ByVal line As POLine) As Boolean
        If line Is Nothing OrElse Not line.GetTransTypeInfo.Grn Then Return False
        Return line.GrnStatus = GRNLineStatus.Awaiting AndAlso IsOrderIssued(line)
    End Function

    ''' <summary>An issued line awaiting its invoice, received first when its type uses GRNs.</summary>
    Public Function Is_POLine_Ready_For_INV(ByVal line As POLine) As Boolean
        If line Is Nothing OrElse line.InvStatus <> InvoiceLineStatus.Awaiting OrElse Not IsOrderIssued(line) Then Return False
        Return Not line.GetTransTypeInfo.Grn OrElse line.GrnStatus = GRNLineStatus.Match_R_Appr_R
    End Function

    ''' <summary>
    ''' A new order line starts held (or entered as an invoice on an invoice-entry order) and
    ''' awaits both receipt and invoice.
    ''' </summary>
    Public Sub AssignStatusFor_NewPOLine(ByVal line As POLine, ByVal header As POH)
        line.OrdStatus = If(header IsNot Nothing AndAlso header.Status = POHStatus.EnteredAsInv, POLineStatus.EnteredAsInv, POLineStatus.Held)
        line.GrnStatus = GRNLineStatus.Awaiting
        line.InvStatus = InvoiceLineStatus.Awaiting
    End Sub

    ''' <summary>
    ''' A directly entered invoice line stands for goods ordered and received at once; it is held
    ''' in its invoice until the invoice is closed.
    ''' </summary>
    Public Sub AssignStatusFor_NewPILine(ByVal line As PILine, ByVal header As PIH)
        line.OrdStatus = POLineStatus.EnteredAsInv
        line.GrnStatus = GRNLineStatus.Match_R_Appr_R
        line.InvStatus = InvoiceLineStatus.Match_H
    End Sub

    Public Sub Check_If_PO_CanGenerateGRH(ByVal order As POH)
        If Not order.TransTypeInfo.Grn Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Transaction type {0} does not use GRN"), order.TransType)
        If order.Status <> POHStatus.Issued Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Order {0} is not issued"), order.OrderRef)
    End Sub

    Public Sub Check_If_PO_CanGenerateINH(ByVal order As POH)
        If order.Status = POHStatus.Held Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Order {0} is not issued"), order.OrderRef)
    End Sub

    Public Sub Check_If_GRN_Is_Not_Close(ByVal grn As GRH)
        If grn.Status = GRHStatus.Complete Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("GRN {0} is closed"), grn.GrnRef)
    End Sub

    Public Sub Check_If_INV_Is_Not_Close(ByVal inv As INH)
        If inv.Status = INHStatus.Complete Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Invoice {0} is closed"), inv.InvRef)
    End Sub

    ''' <summary>The received lines are approved in the period by the current user and the GRN completes.</summary>
    Public Sub CloseGRN(ByVal pPeriod As String, ByVal grn As GRH)
        Check_If_GRN_Is_Not_Close(grn)
        For Each line As POLine In grn.Lines
            line.GrnStatus = GRNLineStatus.Match_R_Appr_R
            line.StockPrdPosted = pPeriod
            line.IdGrn = Context.velvatixContext.CurrentUserCode
        Next
        grn.Status = GRHStatus.Complete
    End Sub

    ''' <summary>The matched lines are approved in the period by the current user and the invoice completes.</summary>
    Public Sub CloseINV(ByVal pPeriod As String, ByVal inv As INH)
        Check_If_INV_Is_Not_Close(inv)
        For Each line As POLine In inv.Lines
            line.InvStatus = InvoiceLineStatus.Match_R_Appr_R
            line.InvPrd = pPeriod
            line.InvApprDate = CStr(Today.ToSunDate)
            line.IdInv = Context.velvatixContext.CurrentUserCode
        Next
        inv.Status = INHStatus.Complete
    End Sub

    ''' <summary>Lines of a stock-updating type need a location.</summary>
    Public Function Is_POLine_Require_Location(ByVal line As IDocLink) As Boolean
        Dim l = TryCast(line, POLine)
        Return l IsNot Nothing AndAlso l.MyPDInfo.UpdateStock
    End Function

    Public Function Is_POLine_Require_AccountCode(ByVal line As IDocLink) As Boolean
        Dim l = TryCast(line, POLine)
        Return l IsNot Nothing AndAlso l.MyPDInfo.AccntPerLine
    End Function

    Public Function Is_POLine_Require_AssetCode(ByVal line As IDocLink) As Boolean
        Dim l = TryCast(line, POLine)
        Return l IsNot Nothing AndAlso l.MyPDInfo.AssetPerLine
    End Function

    ''' <summary>The receipt reference is entered when the goods are received.</summary>
    Public Function Is_POLine_Require_ReceiptRef(ByVal line As IDocLink) As Boolean
        Dim l = TryCast(line, POLine)
        Return l IsNot Nothing AndAlso l._Mode = WorkingMode.GRN AndAlso l.MyPDInfo.ReceiptPerLine
    End Function

    ''' <summary>The delivery due date is entered on the order.</summary>
    Public Function Is_POLine_Require_DeliveryDate(ByVal line As IDocLink) As Boolean
        Dim l = TryCast(line, POLine)
        Return l IsNot Nothing AndAlso l._Mode = WorkingMode.Order AndAlso l.MyPDInfo.DueDatePerLine
    End Function

    ''' <summary>The audit date is entered when the goods are received.</summary>
    Public Function Is_POLine_Require_AuditDate(ByVal line As IDocLink) As Boolean
        Dim l = TryCast(line, POLine)
        Return l IsNot Nothing AndAlso l._Mode = WorkingMode.GRN AndAlso l.MyPDInfo.AuditDate
    End Function

    Public Function Is_PILine_Require_Location(ByVal line As PILine) As Boolean
        Return line IsNot Nothing AndAlso line.MyPDInfo.UpdateStock
    End Function

    Public Function Is_PILine_Require_AccountCode(ByVal line As PILine) As Boolean
        Return line IsNot Nothing AndAlso line.MyPDInfo.AccntPerLine
    End Function

    Public Function Is_PILine_Require_AssetCode(ByVal line As PILine) As Boolean
        Return line IsNot Nothing AndAlso line.MyPDInfo.AssetPerLine
    End Function

    Public Function Is_PILine_Require_ReceiptRef(ByVal line As PILine) As Boolean
        Return line IsNot Nothing AndAlso line.MyPDInfo.ReceiptPerLine
    End Function

    Public Function Is_PILine_Require_DeliveryDate(ByVal line As PILine) As Boolean
        Return line IsNot Nothing AndAlso line.MyPDInfo.DueDatePerLine
    End Function

    Public Function Is_PILine_Require_AuditDate(ByVal line As PILine) As Boolean
        Return line IsNot Nothing AndAlso line.MyPDInfo.AuditDate
    End Function

End Module

''' <summary>
''' Works out the calculated value columns of a purchasing line: each column whose calculation
''' code (PB.CD) has a formula is evaluated in column order, with the line's variables and the
''' columns already worked out in scope; the column just edited keeps what was entered.
''' </summary>
Public Module POCalEngine

    Private ReadOnly _ev As New Evaluator(eParserSyntax.OpenOffice, False)

    ''' <summary>Variables of the line, with the columns worked out so far shadowing their old values.</summary>
    Private Class ColumnBag
        Implements iVariableBag
        Private ReadOnly _line As iVariableBag
        Friend ReadOnly Values As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        Friend Sub New(ByVal line As iVariableBag)
            _line = line
        End Sub
        Public Function GetVariable(ByVal name As String) As iEvalValue Implements iVariableBag.GetVariable
            If Values.ContainsKey(name) Then Return New EvalVariable(Values(name), GetType(Decimal))
            Return _line.GetVariable(name)
        End Function
    End Class

    Public Sub Recalculate(ByVal line As POLine, ByVal editedColumn As Integer)
        Dim wasSuppressed As Boolean = line._SuppressCalculation
        line._SuppressCalculation = True
        Try
            Run(line, line.GetTransTypeInfo, editedColumn)
        Finally
            line._SuppressCalculation = wasSuppressed
        End Try
    End Sub

    Public Sub Recalculate(ByVal line As PILine, ByVal editedColumn As Integer)
        Dim wasSuppressed As Boolean = line._SuppressCalculation
        line._SuppressCalculation = True
        Try
            Run(line, line.MyPDInfo, editedColumn)
        Finally
            line._SuppressCalculation = wasSuppressed
        End Try
    End Sub

    Private Sub Run(ByVal line As Object, ByVal pd As PDInfo, ByVal editedColumn As Integer)
        Dim bag As New ColumnBag(CType(line, iVariableBag))
        For i As Integer = 1 To 17
            Dim calCode As String = CStr(CallByName(pd, String.Format("Cal{0:00}", i), CallType.Get))
            If String.IsNullOrEmpty(calCode) Then Continue For
            Dim cd As PB.CDInfo = PB.CDInfoList.GetCDInfo(calCode)
            Dim value As Decimal = CDec(CallByName(line, "SValue" & i, CallType.Get))
            If i <> editedColumn AndAlso Not String.IsNullOrEmpty(cd.Formula) AndAlso Not cd.Formula.Equals("Excel", StringComparison.OrdinalIgnoreCase) Then
                SyncLock _ev
                    _ev.AddEnvironmentFunctions(bag)
                    Try
                        value = Math.Round(CDec(_ev.Parse(cd.Formula).value), cd.DecimalPlace, MidpointRounding.AwayFromZero)
                    Catch ex As Exception
                        TextLogger.Log(ex)
                    Finally
                        _ev.RemoveEnvironmentFunctions(bag)
                    End Try
                End SyncLock
                CallByName(line, "Value" & i, CallType.Let, CStr(value))
            End If
            bag.Values(calCode) = value
        Next
    End Sub

End Module

End Namespace
