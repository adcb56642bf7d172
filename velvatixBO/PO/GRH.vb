' Models a goods-received header together with its received lines as a CSLA business object. An
' instance is built from a purchase order: NewGRH checks the order's state, locks it and copies
' its header fields. DoReceiving then clones the order lines that are ready into Lines. Save
' validates the header and lines, recalculates under/over deliveries and assigns the next
' reference before the stored-procedure insert or update writes the header and then its lines on
' one connection. CloseGRN can enforce quantity balancing, advances the state, saves and posts an
' inventory movement. Row locking is kept in the VOID_STATUS and EX_TEXT7 columns, and every table
' and procedure name carries the business entity code held in _DTB.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports velvatix.BO.PI
Imports velvatix.BO.DataAccess
Namespace PO
''' <summary>
''' Root object whose validity and dirtiness cover both the header and its Lines collection, so
''' CSLA's IsSavable and Save consider the lines as well.
''' </summary>
<Serializable()> Public Class GRH
    Inherits Csla.BusinessBase(Of GRH)
    Implements IDocLink, ILockable, IXML, IGenPartObject, System.IComparable

#Region " Business Methods "
    ''' <summary>
    ''' COntains all the GRN lines
    ''' </summary>
    ''' <remarks></remarks>
    Private _lines As GRNLines
    ''' <summary>
    ''' Exposes the lines collection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Lines() As GRNLines
        Get
            ' The collection is created empty on first access, so callers never receive Nothing; a
            ' fetch later replaces it through FetchChildren.
            If _lines Is Nothing Then
                _lines = GRNLines.NewGRNLines(Me)
            End If
            Return _lines
        End Get
    End Property
    ''' <summary>
    ''' Checks the validty of the header as well as the lines
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            ' CSLA's IsSavable reads this override, so one invalid line is enough to make Save
            ' reject the whole GRN.
            Return MyBase.IsValid AndAlso Lines.IsValid
        End Get
    End Property
    ''' <summary>
    ''' checks if the GRH OR any of its lines is dirty
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            ' An edit made only to a line still counts as a change, so Save's not-dirty check
            ' passes when the header fields are untouched.
            Return MyBase.IsDirty OrElse Lines.IsDirty
        End Get
    End Property
    ''' <summary>
    ''' Concatenates broken rules messages from the GRH and its lines
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BrokenRulesMsg() As String
        ' Returns an empty string when everything is valid. Otherwise it returns the header's
        ' broken rules followed by one block per invalid line, each headed by that line's
        ' TransLine.
        If IsValid Then Return String.Empty
        Dim msgBuilder As New Text.StringBuilder()
        If Not IsValid Then
            msgBuilder.Append(BrokenRulesCollection.ToString)
            msgBuilder.AppendLine()
            ' GRN lines are POLine objects, because DoReceiving fills Lines with clones of order
            ' lines.
            For Each line As POLine In Lines
                If Not line.IsValid Then
                    msgBuilder.AppendFormat(ResStr("Line {0} contains invalid data :"), line.TransLine)
                    msgBuilder.AppendLine()
                    msgBuilder.AppendFormat("---- {0}", line.BrokenRulesCollection.ToString())
                    msgBuilder.AppendLine()
                End If
            Next
        End If
        Return msgBuilder.ToString
    End Function
    ''' <summary>
    ''' Coordinate "re-calculation" of DOL lines that experiance an under-make-over deliveries
    ''' </summary>
    ''' <remarks>
    ''' The concept of under/over delivery processing is based on changing the prices of the received items for payment accordingly.
    ''' i.e qty received multiplied by the unit cost.
    ''' the recalculted line value will be used to create both PO value and GRN value for the concerned DOL line.
    ''' </remarks>
    Private Sub Process_Under_Over_Delivery()
        ' ToList takes a snapshot of the over- or under-delivered lines before any of them is
        ' recalculated. Only dirty lines are processed, so lines that are unchanged since the last
        ' save are not recalculated again.
        For Each dol As POLine In (From line As POLine In Lines() Where line.Is_Over_Or_Under_Delivery()).ToList()
            If dol.IsDirty Then
                dol.Process_Under_Over_Delivery()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Retrieves the trans type information for the associated tran type.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TransTypeInfo() As PDInfo
        ' Looks up the transaction-type details by the stored trans type code on every call;
        ' nothing is cached in this object.
        Return PDInfoList.GetPDInfo(_transType)
    End Function
    ''' <summary>
    ''' Exposes the delivery address info object for the associated GRH
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DelAddress() As String
        Get
            ' Turns the stored delivery address code into a printable label through NAInfoList.
            Return NAInfoList.GetNAInfo(_delAddr).ToPrintableLabel()
        End Get
    End Property
    ''' <summary>
    ''' Exposes the suppliers address info object for the associated GRH
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SuppAddress() As String
        Get
            ' When no supplier code is set, an empty label is returned without a lookup.
            If String.IsNullOrEmpty(_suppAddr) Then
                Return String.Empty
            Else
                Return CLInfoList.GetCLInfo(_suppAddr).ToPrintableLabel
            End If
        End Get
    End Property
    ''' <summary>
    ''' Records each GRN line as inventory movement and links both DOL and MVMNT/IV lines.
    ''' All GRN lines will be used as MVMNT/IV lines 
    ''' </summary>
    ''' <param name="pPeriod"></param>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Private Sub Generate_Inventory_Movement(ByVal pPeriod As String, ByRef msg As String)
        ' Builds one movement for the GRN's trans type and fills one line per GRN line with the
        ' order and GRN references, the quantity, the three values, the analysis codes, and the
        ' asset and account codes. The movement is then posted and each posted line is
        ' audit-logged. Progress text for every line is appended to msg.
        Dim pIMv As M = M.GenerateGRN(TransType)
        With pIMv
            .Period = pPeriod
            For Each grnLine As POLine In Lines
                Dim lineMsg As String
                Dim newLine As MLine = MLine.GenerateGRNLine(TransType, .Period)
                newLine.PurchOrd = OrderRef
                newLine.PurchOrdLine = grnLine.TransLine
                newLine.MvmntRef = GrnRef
                newLine.RecptRef = grnLine.ReceiptRef
                newLine.MvmntDate = _grnDate.DBValue
                ' The line's audit date is carried across as the string form of its DBValue.
                newLine.AuditDate = grnLine._auditDate.DBValue.ToString
                newLine.ItemCode = grnLine.ItemCode
                newLine.Location = grnLine.Location
                ' The movement quantity comes from ReceivedQty, while the inclusion test further
                ' down uses SQuantity.
                newLine.Quantity = grnLine.ReceivedQty
                newLine.StdValue = grnLine.StdValue
                newLine.LatValue = grnLine.LatValue
                newLine.AveValue = grnLine.AveValue
                newLine.AnalM0 = grnLine.AnalM0
                newLine.AnalM1 = grnLine.AnalM1
                newLine.AnalM2 = grnLine.AnalM2
                newLine.AnalM3 = grnLine.AnalM3
                newLine.AnalM4 = grnLine.AnalM4
                newLine.AnalM5 = grnLine.AnalM5
                newLine.AnalM6 = grnLine.AnalM6
                newLine.AnalM7 = grnLine.AnalM7
                newLine.AnalM8 = grnLine.AnalM8
                newLine.AnalM9 = grnLine.AnalM9
                newLine.AssetCode = grnLine.AssetCode
                newLine.AssetSub = grnLine.AssetSub
                newLine.AccntCode = grnLine.AccntCode

                'Link grn.DOL to M.MLine
                newLine._origLineNo = grnLine.TransLine
                newLine._poValue.Float = grnLine.SLineVal

                ' The message is written to the text log at once and is also collected in msg,
                ' whether or not the line is added below.
                lineMsg = String.Format(ResStr("Creating inventory line {0} for order {1}"), grnLine.TransLine, OrderRef, Now)
                TextLogger.Log(lineMsg)
                msg &= lineMsg & Environment.NewLine
                ' A line whose SQuantity is zero is reported but left out of the movement.
                ' Example: with three lines and quantities 5, 0 and 2, two movement lines are
                ' posted.
                If grnLine.SQuantity <> 0 Then
                    .Mlines.AddNewLine(newLine)
                End If
            Next
        End With
        Dim movementPostedMsg As String = String.Format(ResStr("Inventory Movement {0} for order {1} has been created at {2:yyyy-MM-dd hh:mm:ss}"), GrnRef, OrderRef, Now)
        msg &= movementPostedMsg & Environment.NewLine
        ' Post returns the movement reference, which the second message uses; the first message
        ' quotes GrnRef.
        Dim mvtRef As String = pIMv.Post
        movementPostedMsg = String.Format(ResStr("Inventory Movement {0} has been posted at {1:yyyy-MM-dd hh:mm:ss}"), mvtRef, Now)
        msg &= movementPostedMsg & Environment.NewLine
        Try
            ' Audit logging runs after posting in its own Try, so an exception raised while
            ' logging does not reach CloseGRN.
            For Each posted As velvatix.BO.PI.MLine In pIMv.Mlines
                ALOG.Log(posted, "GRN_POSTED")
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Finalise the GRN Stage and generate MVMNT/IV lines 
    ''' </summary>
    ''' <param name="pPeriod"></param>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Public Sub CloseGRN(pPeriod As String, ByRef msg As String)
        ' When quantity balancing is enabled, MatchQty is first rebuilt as the sum of ReceivedQty
        ' over the lines and then compared with the header GrnQty as text. Example: lines
        ' receiving 4 and 6 give 10, so a header quantity of 10 passes and 12 stops the close.
        If POBDInfo.GetBDInfo().QtyBalancing Then
            Recalculate_GRN_QTY()
            If MatchQty <> GrnQty Then
                ' This runs before any state change or save, so a balancing failure leaves the GRN
                ' open.
                ExceptionThower.BusinessRuleStop(ResStr("Quantity Balancing requires the quantity received ({0}) = '{1}', entered in the GRN header."), MatchQty, GrnQty)
            End If
        End If
        ' The state machine is given the period and this object before Save, so the closed state
        ' it sets is written by that Save.
        POStateMachine.CloseGRN(pPeriod, Me)
        ' The returned object is held in savedGRH, while the steps that follow keep working on
        ' this instance's Lines.
        Dim savedGRH As GRH = Save()
        msg &= String.Format(ResStr("....GRN# {0} has been closed"), _grnRef) & Environment.NewLine
        ' Each line is audit-logged with the "GRN" tag; logging runs inside its own Try.
        Try
            For Each posted As POLine In Lines
                ALOG.Log(posted, "GRN")
            Next
        Catch ex As Exception

        End Try
        ' Movement generation runs after the GRN has been saved and is caught here. On failure the
        ' error text goes into msg rather than up to the caller, and the GRN stays closed.
        Try
            Generate_Inventory_Movement(pPeriod, msg)
            msg &= Environment.NewLine
        Catch ex As Exception
            msg &= ResStr("Error during generation of inventory movement") & Environment.NewLine
            msg &= ex.Message
        End Try
        ' The whole accumulated report is written to the text log once, at the end.
        TextLogger.Log(msg)
    End Sub
    ''' <summary>
    ''' Gets the GRN Receipt summary report.
    ''' </summary>
    ''' <param name="pList">List of lines belong to POHs selected for GRN generation</param>
    ''' <param name="msg">GRN posting report</param>
    ''' <returns>Number of orders ready for GRN generation</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGRNConvertabilityReport(ByVal pList As IEnumerable(Of POLine), ByRef msg As String) As Int32
        ' Dry run of GenerateGRHs that creates nothing. Lines are grouped by OrderRef and each
        ' line is tested with the same readiness check DoReceiving uses. An order counts when at
        ' least one of its lines is ready. Example: PO A with 2 of 3 lines ready and PO B with
        ' none ready returns 1.
        Dim PoGrnCount As Int32 = 0
        Dim PoGroups = From line As POLine In pList
                       Group By OrderRef = line.OrderRef Into Group
        For Each POGroup In PoGroups
            msg &= String.Format(ResStr("..:|Checking PO# {0} |:.."), POGroup.OrderRef) & Environment.NewLine
            Dim LineGrnCount As Int32 = 0
            For index As Int32 = 0 To POGroup.Group.Count - 1
                If POStateMachine.Is_POLine_Ready_For_GRN(POGroup.Group(index)) Then
                    msg &= String.Format(ResStr("....Line {0} is ready for GRN stage"), POGroup.Group(index).TransLine) & Environment.NewLine
                    LineGrnCount += 1
                Else
                    ' Excluded lines are reported together with their current GrnStatus to show
                    ' why they failed the check.
                    msg &= String.Format(ResStr("....Line {0} will be excluded during GRN process.({1})"), POGroup.Group(index).TransLine, POGroup.Group(index).GrnStatus) & Environment.NewLine
                End If
            Next
            If LineGrnCount > 0 Then
                PoGrnCount += 1
                msg &= Environment.NewLine
            Else
                msg &= String.Format(ResStr("..:|PO# {0} will be excluded during GRN process|:.."), POGroup.OrderRef) & Environment.NewLine & Environment.NewLine
            End If
        Next
        If PoGrnCount = 0 Then
            ' The warning is prefixed so it appears above the per-order details.
            msg = ResStr("Non of selected line(s) supports GRN generation.") & Environment.NewLine & msg
        End If
        TextLogger.Log(msg)
        Return PoGrnCount
    End Function
    ''' <summary>
    ''' Generate GRH(s) (and GRN lines) for the passed DOL lines(propably from different OrderRef(s))
    ''' </summary>
    ''' <param name="pList"></param>
    ''' <param name="msg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateGRHs(ByVal pList As IEnumerable(Of POLine), ByRef msg As String) As Int32
        ' Creates at most one GRN per distinct OrderRef in the input. NewGRH locks each order,
        ' DoReceiving brings in that order's ready lines, and the GRN is saved only when it
        ' received at least one line. The return value counts the GRNs saved.
        Dim PoGrnCount As Int32 = 0
        Dim PoGroups = From line As POLine In pList
                       Group By OrderRef = line.OrderRef Into Group
        For Each POGroup In PoGroups
            msg &= String.Format(ResStr("..:|Create GRN for PO# {0} |:.."), POGroup.OrderRef) & Environment.NewLine
            Dim newGrn As GRH = GRH.NewGRH(POGroup.OrderRef)
            ' NewGRH can return Nothing when the order lock fails, so both that case and a GRN
            ' with no received lines are reported as empty and nothing is saved.
            If newGrn IsNot Nothing AndAlso newGrn.DoReceiving(POGroup.Group) > 0 Then
                ' The GRN date is set to today in the format produced by ToSunDate, immediately
                ' before the first save.
                newGrn.GrnDate = Today.ToSunDate
                newGrn.Save()
                msg &= String.Format(ResStr("....GRN# {0} has been generated for PO# {1}"), newGrn.GrnRef, POGroup.OrderRef) & Environment.NewLine & Environment.NewLine
                PoGrnCount += 1
            Else
                msg &= String.Format(ResStr("....GRN for PO#{0} is empty"), POGroup.OrderRef) & Environment.NewLine & Environment.NewLine
            End If
        Next
        If PoGrnCount = 0 Then
            msg = ResStr("Non of selected line(s) supports GRN generation.") & Environment.NewLine & msg
        Else
            ' The count of generated GRNs is prefixed to the report.
            msg = String.Format(ResStr("{0} GRN(s) generated"), PoGrnCount) & Environment.NewLine & msg
        End If
        TextLogger.Log(msg)
        Return PoGrnCount
    End Function
    ''' <summary>
    ''' Generate The GRN lines for the parent GRH. 
    ''' </summary>
    ''' <param name="pPOLines">List of DOL honouring the belows:
    ''' 1)Tied to the same order of the GRN
    ''' 2)Running the correct state
    ''' </param>
    ''' <returns>Number of lines brought into the GRN</returns>
    ''' <remarks>Does NOT Save the result(s) to database </remarks>
    Public Function DoReceiving(ByVal pPOLines As IEnumerable(Of POLine)) As Int32
        ' Rejects the call if this GRN is already closed. A line is added only when it is not
        ' already in Lines, its TransRef equals this GRN's OrderRef and the state machine says it
        ' is ready; a clone is added, never the order line itself. Example: of 5 lines, with 1
        ' from another order and 1 not ready, 3 are added.
        POStateMachine.Check_If_GRN_Is_Not_Close(Me)
        Dim LineCount As Int32 = 0
        For Each poLine As POLine In pPOLines
            If Not Lines.Contains(poLine) AndAlso poLine.TransRef.Equals(OrderRef) Then
                If POStateMachine.Is_POLine_Ready_For_GRN(poLine) Then
                    Dim grnLine As POLine = poLine.CloneGRNLine
                    Lines.Add(grnLine)
                    LineCount += 1
                End If
            End If
        Next
        ' Rules are re-run after adding lines so that IsValid and BrokenRulesMsg reflect the new
        ' lines before any save.
        CheckRules()
        Return LineCount
    End Function
    ''' <summary>
    ''' Generates the GRH and its GRN lines for the given order.
    ''' </summary>
    ''' <param name="pOrderRef"></param>
    ''' <param name="Save">
    ''' Set SAVE to FALSE in the case that the GEN is invoked from browser page.
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateGRH(ByVal pOrderRef As String, Optional ByVal Save As Boolean = True) As GRH
        ' Receives every ready line of one order. It returns Nothing when no line qualifies and,
        ' when Save is true, returns the saved object.
        Dim order As POH = POH.GetPOH(pOrderRef)
        Dim createdGRH As GRH = GRH.NewGRH(order)
        If createdGRH IsNot Nothing AndAlso createdGRH.DoReceiving(order.Lines) > 0 Then
            createdGRH.GrnDate = Today.ToSunDate
            If Save Then
                Return createdGRH.Save()
            Else
                Return createdGRH
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Resets the GRH dependant status from GrnOK to Matched_H
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetGRNStatus()
        ' A completed GRN cannot be reset. For any other status each line is set back to
        ' Matched_H, audit-logged with "GRN_RESET", and the whole GRN is saved.
        If Status = GRHStatus.Complete Then
            ExceptionThower.BusinessRuleStop(ResStr("Can not reset status for completed GRN"))
        Else
            'We can reset as long as GRN is pending closure.
            For Each dol As POLine In Lines
                dol.GrnStatus = GRNLineStatus.Matched_H
                ALOG.Log(dol, "GRN_RESET")
            Next
            Save()
        End If
    End Sub
#End Region
#Region "IDoc"
    ''' <summary>
    ''' Reads the highest GRN_REF in this entity's table and adds one, padding the result to ten
    ''' digits. Example: a maximum of 0000000041 gives 0000000042. With no value returned, the
    ''' fallback 0 passed to DNz gives 0000000001.
    ''' </summary>
    Public Sub GetNextGRNRef()
        Dim qry As XElement = _
            <Script>
SELECT MAX(GRN_REF) FROM SPMFGRN<%= _DTB %>
            </Script>
        Dim cmdString As String = qry.Value
        Using cn = ConnectionManager.GetManager()
            Using cmd As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cmd.CommandText = cmdString.Trim
                Dim result = cmd.ExecuteScalar()
                _grnRef = String.Format("{0:0000000000}", CType(StrUtilities.DNz(result, 0), Int32) + 1)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The link reference is "GRN#" followed by the stored reference, for example GRN#0000000042.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return "GRN#" & _grnRef
    End Function

    Public Function Get_DocTransType() As String Implements IDocLink.Get_TransType
        Return "GRN"
    End Function

    ''' <summary>
    ''' The quantity cross-check applies only to GRNs not yet saved, and only while the QtyBalancing
    ''' setting is on.
    ''' </summary>
    Public Function Enable_QTY_CrossCheck() As Boolean
        Return POBDInfo.GetBDInfo(False).QtyBalancing AndAlso IsNew()
    End Function
    Public Sub Recalculate_GRN_QTY()
        ' The sum of ReceivedQty over all lines, which is 0 for an empty collection, goes through
        ' the MatchQty setter and is therefore rounded and marks the header changed.
        Dim totals As Decimal = (From line As POLine In Lines Select line.ReceivedQty).Sum()
        MatchQty = totals
    End Sub
#End Region
#Region "IFLock"
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        ' A GRN counts as locked only when VOID_STATUS is "L" and the holder differs from the
        ' current user, compared case-insensitively; a lock held by the current user does not
        ' block that user.
        Return _voidStatus.Equals("L") AndAlso Not isLockedBy.Equals(Context.velvatixContext.CurrentUserCode, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        ' "N/A" is the placeholder LockMe writes when another user holds the lock, and it is shown
        ' as the localized text "other user".
        Dim culprint As String = _exText7.Trim
        If culprint = "N/A" Then
            Return ResStr("other user")
        Else
            Return _exText7.Trim
        End If
    End Function

    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        ' Uses the same test as isLocked, because a GRN's family lock is its own lock.
        Return _voidStatus = "L" AndAlso Not isLockedBy.Equals(Context.velvatixContext.CurrentUserCode, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return String.Format(ResStr("This GRN is locked by {0}"), isLockedBy())
    End Function

    Public Function LockMe() As Boolean Implements ILockable.LockMe
        ' A GRN without a reference, or still on the [AUTO] placeholder, has no row to lock, so
        ' the lock is reported as granted.
        If (String.IsNullOrEmpty(_grnRef)) OrElse (_grnRef.Equals(AutoGRNRef)) Then
            Return True
        End If

        ' If the current user already holds the lock, no database query is needed.
        If isLockedBy() = Context.velvatixContext.CurrentUserCode AndAlso isLocked() Then
            Return True
        End If
        'populate the target table name
        Dim target As String = String.Format("SPMFGRN{0}", Context.velvatixContext.CurrentBECode)

        'the atomic check 
        Dim qryX As XElement = _
            <Script>
SELECT COUNT(*) FROM  <%= target %> WHERE [GRN_REF] = '<%= SqlQuote(_grnRef) %>' AND [VOID_STATUS] = 'L' AND [EX_TEXT7] &lt;&gt; '<%= SqlQuote(Context.velvatixContext.CurrentUserCode) %>'
                           </Script>
        Dim atomicCheck As String = qryX.Value
        Dim locked As Boolean = (SQLCommander.GetScalarInteger(atomicCheck, "") > 0)

        ' When another user holds the lock, the in-memory state is marked locked with the "N/A"
        ' holder and False is returned; the database row is left as it is.
        If locked Then
            _voidStatus = "L"
            _exText7 = "N/A" 'can NOT you self, sorry
            Return False
        End If
        ' The lock fields are set directly rather than through their properties, so the object is
        ' not marked dirty just for taking the lock.
        _voidStatus = "L"
        _exText7 = Context.velvatixContext.CurrentUserCode
        'direct updating of DB to reduce delay
        Dim qry As XElement = _
            <Script>
UPDATE  <%= target %> SET [VOID_STATUS] = 'L',  EX_TEXT7 = '<%= SqlQuote(Context.velvatixContext.CurrentUserCode) %>' WHERE [GRN_REF] = '<%= SqlQuote(_grnRef) %>'
                          </Script>
        Dim updateVoidStatusText As String = qry.Value
        ' The row is updated immediately instead of waiting for Save, so other users see the lock
        ' at once.
        SQLCommander.RunInsertUpdate(updateVoidStatusText, "", 0) 'no transaction handler.
        Return True
    End Function

    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        ' A GRN has no dependent documents to lock, so the family lock is just LockMe.
        Return LockMe()
    End Function
    Public Shared Sub UnlockAllGRNHoldByMe()
        ' Clears every GRN lock held by the current user in the current entity's table, emptying
        ' both VOID_STATUS and EX_TEXT7 on those rows.
        Dim qry As XElement = _
            <Script>
UPDATE  SPMFGRN<%= Context.velvatixContext.CurrentBECode %> SET [VOID_STATUS] = '' , EX_TEXT7 = ''
WHERE [EX_TEXT7] = '<%= SqlQuote(Context.velvatixContext.CurrentUserCode) %>' 
                          </Script>
        Dim queryString As String = qry.Value
        SQLCommander.RunInsertUpdate(queryString, "", 0) 'no transaction handler.
    End Sub
    Public Shared Sub UnlockGRN(pGrnRef As String)
        ' Clears the lock on one reference no matter which user holds it.
        Dim qry As XElement = _
            <Script>
UPDATE  SPMFGRN<%= Context.velvatixContext.CurrentBECode %> SET [VOID_STATUS] = '' , EX_TEXT7 = ''
WHERE [GRN_REF] = '<%= SqlQuote(pGrnRef) %>' 
                          </Script>
        Dim queryString As String = qry.Value
        SQLCommander.RunInsertUpdate(queryString, "", 0) 'no transaction handler.
    End Sub
#End Region
#Region "IXmlr"
    ''' <summary>
    ''' ToXMLRow
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToXMLRow() As System.Xml.Linq.XElement Implements velvatix.Helper.IXML.ToXMLRow
        ' Produces a GRN element with id, date and po attributes that holds one child element per
        ' line, taken from each line's own ToXMLRow.
        Dim xdoc As XElement = <GRN id=<%= GrnRef %> date=<%= GrnDate %> po=<%= OrderRef %>><%= From row As POLine In Lines Select xrow = row.ToXMLRow %></GRN>
        Return xdoc
    End Function
#End Region
#Region " Properties "

    ''' <summary>
    ''' Placeholder reference that a new GRN carries until Save replaces it with the next number;
    ''' LockMe and Save both test for it.
    ''' </summary>
    Private Const AutoGRNRef As String = "[AUTO]"

    ''' <summary>GRN Reference</summary>
    Private _grnRef As String = String.Empty
    Private _suppAddr As String = String.Empty
    ''' <summary>
    ''' The date fields are loaded from integer columns in FetchObject and written back as DBValue.
    ''' </summary>
    Private _grnDate As New velvatix.Helper.SmartDate
    Private _suppGrnRef As String = String.Empty
    Private _status As String = String.Empty
    Private _linkText As String = String.Empty
    Private _invCd As String = String.Empty
    Private _delAddr As String = String.Empty
    Private _orderRef As String = String.Empty
    ''' <summary>
    ''' The quantity setters round through RoundBV, so the stored number can differ from the text
    ''' that was typed.
    ''' </summary>
    Private _matchQty As New velvatix.Helper.SmartFloat
    Private _grnQty As New velvatix.Helper.SmartFloat
    Private _comments As String = String.Empty
    Private _transType As String = String.Empty
    Private _idReleased As String = String.Empty
    Private _payDate As New velvatix.Helper.SmartDate
    Private _orderDate As New velvatix.Helper.SmartDate
    ''' <summary>
    ''' "L" here marks the row as locked; the holder's user code is kept in _exText7.
    ''' </summary>
    Private _voidStatus As String = String.Empty
    Private _exSuppCode1 As String = String.Empty
    Private _exSuppCode2 As String = String.Empty
    Private _exText1 As String = String.Empty
    Private _exText2 As String = String.Empty
    Private _exText3 As String = String.Empty
    Private _exText4 As String = String.Empty
    Private _exText5 As String = String.Empty
    Private _exText6 As String = String.Empty
    ''' <summary>
    ''' Besides its data role, _exText7 holds the lock holder's user code, or "N/A" when the holder
    ''' is another user.
    ''' </summary>
    Private _exText7 As String = String.Empty
    Private _exVal1 As Decimal
    Private _exVal2 As Decimal
    Private _exVal3 As Decimal

    ''' <summary>GRN Reference</summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property GrnRef() As String
        Get
            Return _grnRef
        End Get
    End Property

    ''' <summary>Supplier Address</summary>
    Public ReadOnly Property SuppAddr() As String
        Get
            Return _suppAddr
        End Get
    End Property
    ''' <summary>
    ''' Suppliers info for the associated GRH
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSuppInfo() As CLInfo
        Return CLInfoList.GetCLInfo(_suppAddr)
    End Function

    ''' <summary>GRN Date</summary>
    Public Property GrnDate() As String
        Get
            Return _grnDate.Text
        End Get
        Set(ByVal value As String)
            ' CSLA's authorization check with throwOnFalse set to True throws when the user may
            ' not write the property. A null value is stored as empty. PropertyHasChanged runs
            ' only on a real change, marking the object dirty and re-checking that property's
            ' rules; the other string setters follow the same pattern.
            Me.CanWriteProperty("GrnDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _grnDate.Equals(value) Then
                _grnDate.Text = value
                PropertyHasChanged("GrnDate")
            End If
        End Set
    End Property

    ''' <summary>Supplier's GRN Reference</summary>
    Public Property SuppGrnRef() As String
        Get
            Return _suppGrnRef
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("SuppGrnRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _suppGrnRef.Equals(value) Then
                _suppGrnRef = value
                PropertyHasChanged("SuppGrnRef")
            End If
        End Set
    End Property

    ''' <summary>Status</summary>
    Public Property Status() As GRHStatus
        Get
            ' Status is stored as a string and returned as a GRHStatus, with GRHStatus.New passed
            ' to Nz as the fallback value.
            Return StrUtilities.Nz(_status, CInt(GRHStatus.New))
        End Get
        Friend Set(ByVal value As GRHStatus)
            If Not _status.Equals(value) Then
                _status = value
                PropertyHasChanged("Status")
            End If
        End Set
    End Property

    ''' <summary>Link Text</summary>
    Public Property LinkText() As String
        Get
            Return _linkText
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("LinkText", True)
            If value Is Nothing Then value = String.Empty
            If Not _linkText.Equals(value) Then
                _linkText = value
                PropertyHasChanged("LinkText")
            End If
        End Set
    End Property

    ''' <summary>Inventory Holder</summary>
    Public Property InvCd() As String
        Get
            Return _invCd
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("InvCd", True)
            If value Is Nothing Then value = String.Empty
            If Not _invCd.Equals(value) Then
                _invCd = value
                PropertyHasChanged("InvCd")
            End If
        End Set
    End Property

    ''' <summary>Delivery Address</summary>
    Public Property DelAddr() As String
        Get
            Return _delAddr
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("DelAddr", True)
            If value Is Nothing Then value = String.Empty
            If Not _delAddr.Equals(value) Then
                _delAddr = value
                PropertyHasChanged("DelAddr")
            End If
        End Set
    End Property

    ''' <summary>Order Reference</summary>
    Public Property OrderRef() As String
        Get
            Return _orderRef
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("OrderRef", True)
            If value Is Nothing Then value = String.Empty
            If Not _orderRef.Equals(value) Then
                _orderRef = value
                PropertyHasChanged("OrderRef")
            End If
        End Set
    End Property

    ''' <summary>Matched Quantity</summary>
    Public Property MatchQty() As String
        Get
            Return _matchQty.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("MatchQty", True)
            If value Is Nothing Then value = String.Empty
            If Not _matchQty.Equals(value) Then
                _matchQty.Text = value
                ' After the text is parsed, the float is replaced by its RoundBV rounding, so the
                ' later Text and DBValue reflect the rounded amount.
                _matchQty.Float = _matchQty.Float.RoundBV()
                PropertyHasChanged("MatchQty")
            End If
        End Set
    End Property

    ''' <summary>GRN Quantity</summary>
    Public Property GrnQty() As String
        Get
            Return _grnQty.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("GrnQty", True)
            If value Is Nothing Then value = String.Empty
            If Not _grnQty.Equals(value) Then
                _grnQty.Text = value
                ' Rounded the same way as MatchQty, so that CloseGRN's balancing check compares
                ' values rounded alike.
                _grnQty.Float = _grnQty.Float.RoundBV()
                PropertyHasChanged("GrnQty")
            End If
        End Set
    End Property

    ''' <summary>Comments</summary>
    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("Comments", True)
            If value Is Nothing Then value = String.Empty
            If Not _comments.Equals(value) Then
                _comments = value
                PropertyHasChanged("Comments")
            End If
        End Set
    End Property

    ''' <summary>Transaction Type</summary>
    Public Property TransType() As String
        Get
            Return _transType
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("TransType", True)
            If value Is Nothing Then value = String.Empty
            If Not _transType.Equals(value) Then
                _transType = value
                PropertyHasChanged("TransType")
            End If
        End Set
    End Property

    ''' <summary>ID Released</summary>
    Public Property IdReleased() As String
        Get
            Return _idReleased
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("IdReleased", True)
            If value Is Nothing Then value = String.Empty
            If Not _idReleased.Equals(value) Then
                _idReleased = value
                PropertyHasChanged("IdReleased")
            End If
        End Set
    End Property

    ''' <summary>Pay Date</summary>
    Public Property PayDate() As String
        Get
            Return _payDate.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("PayDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _payDate.Equals(value) Then
                _payDate.Text = value
                PropertyHasChanged("PayDate")
            End If
        End Set
    End Property

    ''' <summary>Order Date</summary>
    Public Property OrderDate() As String
        Get
            Return _orderDate.Text
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("OrderDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _orderDate.Equals(value) Then
                _orderDate.Text = value
                PropertyHasChanged("OrderDate")
            End If
        End Set
    End Property

    ''' <summary>Void Status</summary>
    Public Property VoidStatus() As String
        Get
            Return _voidStatus
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("VoidStatus", True)
            If value Is Nothing Then value = String.Empty
            If Not _voidStatus.Equals(value) Then
                _voidStatus = value
                PropertyHasChanged("VoidStatus")
            End If
        End Set
    End Property

    ''' <summary>Exs Supplier 1</summary>
    Public Property ExSuppCode1() As String
        Get
            Return _exSuppCode1
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExSuppCode1", True)
            If value Is Nothing Then value = String.Empty
            If Not _exSuppCode1.Equals(value) Then
                _exSuppCode1 = value
                PropertyHasChanged("ExSuppCode1")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Resolves the first extra supplier code into a printable label through NAInfoList, as
    ''' DelAddress does.
    ''' </summary>
    Public ReadOnly Property ExSuppAddress() As String
        Get
            Return NAInfoList.GetNAInfo(_exSuppCode1).ToPrintableLabel()
        End Get
    End Property
    ''' <summary>Ex Supp Code 2</summary>
    Public Property ExSuppCode2() As String
        Get
            Return _exSuppCode2
        End Get
        Set(ByVal value As String)
            Me.CanWriteProperty("ExSuppCode2", True)
            If value Is Nothing Then value = String.Empty
            If Not _exSuppCode2.Equals(value) Then
                _exSuppCode2 = value
                PropertyHasChanged("ExSuppCode2")
            End If
        End Set
    End Property

    ''' <summary>Exs-Text 1</summary>
    Public Property ExText1() As String
        Get
            Return _exText1
        End Get
        Set(ByVal value As String)
            ' The extra text and value setters make no CanWriteProperty check, so any caller may
            ' change them.
            If value Is Nothing Then value = String.Empty
            If Not _exText1.Equals(value) Then
                _exText1 = value
                PropertyHasChanged("ExText1")
            End If
        End Set
    End Property

    ''' <summary>Exs-Text 2</summary>
    Public Property ExText2() As String
        Get
            Return _exText2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _exText2.Equals(value) Then
                _exText2 = value
                PropertyHasChanged("ExText2")
            End If
        End Set
    End Property

    ''' <summary>Exs-Text 3</summary>
    Public Property ExText3() As String
        Get
            Return _exText3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _exText3.Equals(value) Then
                _exText3 = value
                PropertyHasChanged("ExText3")
            End If
        End Set
    End Property

    ''' <summary>Exs-Text 4</summary>
    Public Property ExText4() As String
        Get
            Return _exText4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _exText4.Equals(value) Then
                _exText4 = value
                PropertyHasChanged("ExText4")
            End If
        End Set
    End Property

    ''' <summary>Exs-Text 5</summary>
    Public Property ExText5() As String
        Get
            Return _exText5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _exText5.Equals(value) Then
                _exText5 = value
                PropertyHasChanged("ExText5")
            End If
        End Set
    End Property

    ''' <summary>Exs-Text 6</summary>
    Public Property ExText6() As String
        Get
            Return _exText6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _exText6.Equals(value) Then
                _exText6 = value
                PropertyHasChanged("ExText6")
            End If
        End Set
    End Property

    ''' <summary>Exs-Text 7</summary>
    Public Property ExText7() As String
        Get
            Return _exText7
        End Get
        Set(ByVal value As String)
            ' Setting ExText7 through this property marks the GRN dirty, and the next Save writes
            ' the value into EX_TEXT7, the column the lock checks read.
            If value Is Nothing Then value = String.Empty
            If Not _exText7.Equals(value) Then
                _exText7 = value
                PropertyHasChanged("ExText7")
            End If
        End Set
    End Property

    ''' <summary>Exs-Value 1</summary>
    Public Property ExVal1() As Decimal
        Get
            Return _exVal1
        End Get
        Set(ByVal value As Decimal)
            ' A change is recorded only when the decimal actually differs, so setting the same
            ' amount leaves the object clean.
            If Not _exVal1.Equals(value) Then
                _exVal1 = value
                PropertyHasChanged("ExVal1")
            End If
        End Set
    End Property

    ''' <summary>Exs-Value 2</summary>
    Public Property ExVal2() As Decimal
        Get
            Return _exVal2
        End Get
        Set(ByVal value As Decimal)
            If Not _exVal2.Equals(value) Then
                _exVal2 = value
                PropertyHasChanged("ExVal2")
            End If
        End Set
    End Property

    ''' <summary>Exs-Value 3</summary>
    Public Property ExVal3() As Decimal
        Get
            Return _exVal3
        End Get
        Set(ByVal value As Decimal)
            If Not _exVal3.Equals(value) Then
                _exVal3 = value
                PropertyHasChanged("ExVal3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Return the Id value
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetIdValue() As Object
        ' CSLA identity is the reference, so an unsaved GRN reports "[AUTO]".
        Return _grnRef
    End Function
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        ' Compares the trimmed reference with the trimmed text of the argument as strings. Because
        ' references are zero-padded to ten digits, text order matches numeric order; for example,
        ' 0000000042 against 0000000043 returns -1.
        Dim _IDObject As String = IDObject.ToString
        Dim idx As String = _IDObject.Trim
        If _grnRef.Trim < idx Then Return -1
        If _grnRef.Trim > idx Then Return 1
        Return 0
    End Function
#End Region

#Region " Validation Rules "
    ''' <summary>
    ''' Check both GRH and its lines
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CheckRules()
        ' Runs the header rules and then each line's own CheckRules, so broken rules on lines
        ' become visible before a save.
        ValidationRules.CheckRules()
        For Each line As POLine In Lines
            line.CheckRules()
        Next
    End Sub

    Private Sub AddSharedCommonRules()

        ' GrnRef must be present; "[AUTO]" meets this for new objects. GrnDate's required rule has
        ' priority 0 and its date-validity rule priority 1.
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "GrnRef")
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, "GrnDate", 0)
        ValidationRules.AddRule(AddressOf LDInfo.ContainsValidDate, "GrnDate", 1)
    End Sub

    ''' <summary>
    ''' Create validation rules
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' Further rules come from the class schema: a required check at priority 0, a
        ' regular-expression match at priority 1 when a pattern is set, and a live lookup-code
        ' check at priority 2 for fields found in CATMAPInfoList.
        For Each field As BusinessRules.ClassField In BusinessRules.ClassSchema(Of GRH)._fieldList
            If field.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, field.FieldName, 0)
            If Not String.IsNullOrEmpty(field.RegexPattern) Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
            If CATMAPInfoList.ContainsCode(field.FieldName) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
        Next
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region " Factory Methods "

    Public Shared Function BlankGRH() As GRH
        ' Builds an instance without the DataPortal create path, so GrnRef stays empty and no
        ' order data is copied.
        Return New GRH()
    End Function

    Public Shared Function NewGRH(ByVal OrderRef As String) As GRH
        ' Loads the order by reference and forwards to the overload that takes the order object.
        Dim pPOH As POH = POH.GetPOH(OrderRef)
        Return NewGRH(pPOH)
    End Function
    Public Shared Function NewGRH(ByVal pPOH As POH) As GRH
        ' The order's state is checked first, and then the order is locked so that no one else can
        ' change it during receiving. If the lock fails, the order's locking message is raised and
        ' Nothing is returned.
        POStateMachine.Check_If_PO_CanGenerateGRH(pPOH) ''Throw Exception
        If pPOH.LockMe Then
            ' Creating through the DataPortal with the [AUTO] placeholder runs DataPortal_Create,
            ' which sets the reference and runs the rules.
            Dim Result As GRH = DataPortal.Create(Of GRH)(New Criteria(AutoGRNRef))
            With Result
                ' Header fields are copied into the private fields directly, so no
                ' PropertyHasChanged events are raised; a newly created CSLA object already counts
                ' as dirty.
                ._orderRef = pPOH.OrderRef
                ._orderDate.Text = pPOH.GetOrderDate().DBValue
                ._invCd = pPOH.OrderCd
                ._transType = pPOH.TransType
                ' The order's supplier code is kept as _suppAddr, which SuppAddress and
                ' GetSuppInfo resolve later.
                ._suppAddr = pPOH.SuppCode
                ._delAddr = pPOH.DelAdd
                ._exSuppCode1 = pPOH.ExSuppCode1
                ._exSuppCode2 = pPOH.ExSuppCode2
                ._exText1 = pPOH.ExText1
                ._exText2 = pPOH.ExText2
                ._exText3 = pPOH.ExText3
                ._exText4 = pPOH.ExText4
                ._exText5 = pPOH.ExText5
                ._exText6 = pPOH.ExText6
                ._exText7 = pPOH.ExText7
                ._exVal1 = pPOH.ExVal1
                ._exVal2 = pPOH.ExVal2
                ._exVal3 = pPOH.ExVal3
            End With
            Return Result
        Else
            ExceptionThower.BusinessRuleStop(pPOH.LockingMessage)
            Return Nothing
        End If

    End Function

    Public Shared Function GetGRH(ByVal pGrnRef As String) As GRH
        ' After the fetch, each line's received quantity is taken from its stored SStockQty, so
        ' that ReceivedQty-based code such as quantity balancing and movement generation sees the
        ' persisted figures.
        Dim result As GRH = DataPortal.Fetch(Of GRH)(New Criteria(pGrnRef))
        For Each dol As POLine In result.Lines
            dol._receivedQty = dol.SStockQty '' Link Rec_Qty to SStockQty for persistance
        Next
        ' Completed GRNs are returned without re-running rules; any other status has its header
        ' and line rules checked at once.
        If result.Status <> GRHStatus.Complete Then
            result.CheckRules()
        End If
        Return result
    End Function

    Public Shared Sub DeleteGRH(ByVal pGrnRef As String)
        ' Routes through the DataPortal to DataPortal_Delete, which only writes a log entry and
        ' removes no row.
        DataPortal.Delete(New Criteria(pGrnRef))
    End Sub

#End Region

#Region " Save, Data Access  "
    'GRH is updated every time a GRN would be the subject of the following;
    '1) GRN creation
    '2) GRN QC
    '3) GRN Closure
    Private Sub Check_SavingTarget()
        ' _DTB is captured when the object is constructed. If the user has since switched business
        ' entity, the save is stopped. Example: a GRN created under entity A cannot be saved while
        ' B is current.
        If Not _DTB.Equals(Context.velvatixContext.CurrentBECode) Then
            ExceptionThower.BusinessRuleStop(ResStr("GRN# {0} is created for Business Entity {1}. You can not save it to {2}"), _grnRef, _DTB, Context.velvatixContext.CurrentBECode)
        End If
    End Sub
    ''' <summary>
    ''' Steps run in this order: entity check, header rules, under/over recalculation, the dirty and
    ''' savable checks, reference assignment, duplicate check, cache invalidation, and finally
    ''' CSLA's Save, which calls DataPortal_Insert or DataPortal_Update.
    ''' </summary>
    Public Overrides Function Save() As GRH
        ' Add any Pre-Save checking before jumping into the base method.
        Check_SavingTarget()
        ValidationRules.CheckRules()
        ' Recalculation runs before the dirty and savable checks so that the changed line values
        ' are validated and saved.
        Process_Under_Over_Delivery()
        If Not IsDirty() Then
            ' Saving an unchanged GRN is refused with the localized NOTDIRTY message.
            Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
        End If
        If Not Me.IsSavable Then
            Dim _strMsg As String = String.Format(ResStr("INVALID"), ResStr("GRH"))
            _strMsg &= Environment.NewLine & BrokenRulesMsg()
            Throw New Csla.Validation.ValidationException(_strMsg)
        End If
        ' The number is assigned only at save time, so unsaved GRNs keep the placeholder.
        If _grnRef = AutoGRNRef Then GetNextGRNRef()

        ' Only inserts are checked for a duplicate reference in this GRN's own entity table.
        If IsNew AndAlso Exists(_grnRef, _DTB) Then
            ExceptionThower.BusinessRuleStop(ResStr("GRN Reference {0} already exists."), _grnRef)
        End If
        GRHInfoList.InvalidateCache() ' Invalidate the cache when a GRH is Insert/Update/Delete
        ' CSLA refuses to save a root object that still has an open edit level, so pending edits
        ' are committed first.
        ApplyEdit()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client side of the DataPortal; creation only takes the
    ''' reference from the criteria and runs the rules.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _grnRef = criteria._grnRef
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn = ConnectionManager.GetManager()
            ExecuteFetch(cn.Connection, criteria)
        End Using
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
        Dim cmdHText As String
        Dim cmdLText As String

        Dim qryH As XElement = _
         <Script>SELECT * FROM SPMFGRN<%= _DTB %> WHERE GRN_REF = @GRN_REF</Script>
        cmdHText = qryH.Value
        Dim qryL As XElement = _
            <Script> SELECT * FROM SPMFDET<%= _DTB %> WHERE GRN_REF = @GRN_REF ORDER BY [TRANS_LINE]</Script>
        cmdLText = qryL.Value

        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            With cm
                .CommandType = CommandType.Text
                ' A null reference is sent as an empty string.
                .Parameters.AddWithValue("@GRN_REF", If(criteria._grnRef, String.Empty))
                .CommandText = cmdHText.Trim
                Using dr As New Csla.Data.SafeDataReader(.ExecuteReader)
                    dr.Read()
                    FetchObject(dr)
                End Using
                .CommandText = cmdLText.Trim
                Using dr As New Csla.Data.SafeDataReader(.ExecuteReader)
                    FetchChildren(dr)
                End Using
            End With
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
        ' Value properties
        _grnRef = dr.GetString("GRN_REF").TrimEnd
        _suppAddr = dr.GetString("SUPP_ADDR").Trim
        _grnDate.Text = dr.GetInt32("GRN_DATE")
        _suppGrnRef = dr.GetString("SUPP_GRN_REF").Trim
        _status = dr.GetString("STATUS").Trim
        _linkText = dr.GetString("LINK_TEXT").Trim
        _invCd = dr.GetString("INV_CD").Trim
        _delAddr = dr.GetString("DEL_ADDR").Trim
        _orderRef = dr.GetString("ORDER_REF").TrimEnd
        _matchQty.Float = dr.GetDecimal("MATCH_QTY")
        _grnQty.Float = dr.GetDecimal("GRN_QTY")
        _comments = dr.GetString("COMMENTS").Trim
        _transType = dr.GetString("TRANS_TYPE").Trim
        _idReleased = dr.GetString("ID_RELEASED").Trim
        _payDate.Text = dr.GetInt32("PAY_DATE")
        _orderDate.Text = dr.GetInt32("ORDER_DATE")
        _voidStatus = dr.GetString("VOID_STATUS").Trim
        _exSuppCode1 = dr.GetString("EX_SUPP_CODE1").Trim
        _exSuppCode2 = dr.GetString("EX_SUPP_CODE2").Trim
        _exText1 = dr.GetString("EX_TEXT1").Trim
        _exText2 = dr.GetString("EX_TEXT2").Trim
        _exText3 = dr.GetString("EX_TEXT3").Trim
        _exText4 = dr.GetString("EX_TEXT4").Trim
        _exText5 = dr.GetString("EX_TEXT5").Trim
        _exText6 = dr.GetString("EX_TEXT6").Trim
        _exText7 = dr.GetString("EX_TEXT7").Trim
        _exVal1 = dr.GetDecimal("EX_VAL1")
        _exVal2 = dr.GetDecimal("EX_VAL2")
        _exVal3 = dr.GetDecimal("EX_VAL3")
    End Sub


    Private Sub FetchChildren(ByVal dr As Csla.Data.SafeDataReader)
        ' Replaces any collection that was created lazily before the fetch.
        _lines = GRNLines.GetGRNLines(dr, Me)
    End Sub
    ''' <summary>
    ''' Entity code captured at construction; it suffixes the table and stored-procedure names used
    ''' by fetch, insert, update and GetNextGRNRef.
    ''' </summary>
    Friend _DTB As String = Context.velvatixContext.CurrentBECode
    ''' <summary>
    ''' The header row is inserted through the entity's stored procedure first, and the lines are
    ''' then written on the same connection.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn = ConnectionManager.GetManager()
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_SPMFGRN{0}_Insert", _DTB)

                AddInsertParameters(cm)

                cm.ExecuteNonQuery()

                UpdateChildren(cn.Connection)
            End Using
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        ' The reference must be numeric by now, since Save has already replaced "[AUTO]". CInt
        ' parses it and the result is padded again, so 42 is written as 0000000042.
        cm.Parameters.AddWithValue("@GRN_REF", String.Format("{0:0000000000}", CInt(_grnRef)))
        cm.Parameters.AddWithValue("@SUPP_ADDR", _suppAddr.Trim)
        cm.Parameters.AddWithValue("@GRN_DATE", _grnDate.DBValue)
        cm.Parameters.AddWithValue("@SUPP_GRN_REF", _suppGrnRef.Trim)
        cm.Parameters.AddWithValue("@STATUS", _status.Trim)
        cm.Parameters.AddWithValue("@LINK_TEXT", _linkText.Trim)
        cm.Parameters.AddWithValue("@INV_CD", _invCd.Trim)
        cm.Parameters.AddWithValue("@DEL_ADDR", _delAddr.Trim)
        cm.Parameters.AddWithValue("@ORDER_REF", _orderRef.TrimEnd)
        cm.Parameters.AddWithValue("@MATCH_QTY", _matchQty.DBValue)
        cm.Parameters.AddWithValue("@GRN_QTY", _grnQty.DBValue)
        cm.Parameters.AddWithValue("@COMMENTS", _comments.Trim)
        cm.Parameters.AddWithValue("@TRANS_TYPE", _transType.Trim)
        cm.Parameters.AddWithValue("@ID_RELEASED", _idReleased.Trim)
        cm.Parameters.AddWithValue("@PAY_DATE", _payDate.DBValue)
        cm.Parameters.AddWithValue("@ORDER_DATE", _orderDate.DBValue)
        cm.Parameters.AddWithValue("@VOID_STATUS", _voidStatus.Trim)
        cm.Parameters.AddWithValue("@EX_SUPP_CODE1", _exSuppCode1.Trim)
        cm.Parameters.AddWithValue("@EX_SUPP_CODE2", _exSuppCode2.Trim)
        cm.Parameters.AddWithValue("@EX_TEXT1", _exText1.Trim)
        cm.Parameters.AddWithValue("@EX_TEXT2", _exText2.Trim)
        cm.Parameters.AddWithValue("@EX_TEXT3", _exText3.Trim)
        cm.Parameters.AddWithValue("@EX_TEXT4", _exText4.Trim)
        cm.Parameters.AddWithValue("@EX_TEXT5", _exText5.Trim)
        cm.Parameters.AddWithValue("@EX_TEXT6", _exText6.Trim)
        cm.Parameters.AddWithValue("@EX_TEXT7", _exText7.Trim)
        cm.Parameters.AddWithValue("@EX_VAL1", _exVal1)
        cm.Parameters.AddWithValue("@EX_VAL2", _exVal2)
        cm.Parameters.AddWithValue("@EX_VAL3", _exVal3)
    End Sub

    ''' <summary>
    ''' The update procedure receives exactly the same parameter set as the insert.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn = ConnectionManager.GetManager()
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_SPMFGRN{0}_Update", _DTB)

                AddInsertParameters(cm)

                cm.ExecuteNonQuery()

                UpdateChildren(cn.Connection)
            End Using
        End Using
    End Sub

    Private Sub UpdateChildren(ByVal cn As SqlClient.SqlConnection)
        ' The line collection writes its own rows and receives this header as parent.
        _lines.Update(cn, Me)
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Self-deletion goes to the same handler as DeleteGRH.
        DataPortal_Delete(New Criteria(_grnRef))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        TextLogger.Log("Delete GRH is not allowed")
    End Sub

#End Region

#Region " Parent specific methods "

    ''' <summary>
    ''' Uses the current entity's table when no entity is given. The reference is embedded with its
    ''' quotes doubled, and the function answers True when at least one row matches.
    ''' </summary>
    Public Shared Function Exists(ByVal pGrnRef As String, Optional ByVal pDTB As String = "") As Boolean
        If String.IsNullOrEmpty(pDTB) Then pDTB = Context.velvatixContext.CurrentBECode
        Dim qryX As XElement = _
                     <Script>
SELECT COUNT(*) FROM SPMFGRN<%= pDTB %> WHERE GRN_REF = '<%= SqlQuote(pGrnRef) %>'
                  </Script>
        Dim SQLCommandtext As String = qryX.Value
        Dim count As Integer = SQLCommander.GetScalarInteger(SQLCommandtext, "")
        Return (count > 0)
    End Function

    ''' <summary>
    ''' Doubles the single quotes of a value written into a SQL string literal
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SqlQuote(ByVal value As String) As String
        ' Nothing becomes an empty string, and each single quote is doubled, so O'Brien becomes
        ' O''Brien inside the literal.
        Return If(value, String.Empty).Replace("'", "''")
    End Function
#End Region

#Region " Criteria "

    ''' <summary>
    ''' Serializable so that the reference can travel through the DataPortal to create, fetch and
    ''' delete.
    ''' </summary>
    <Serializable()> Private Class Criteria
        Public _grnRef As String = String.Empty
        Public Sub New(ByVal pGrnRef As String)
            _grnRef = pGrnRef
        End Sub
    End Class
#End Region
#Region "  ICLoneable and IGetObject  "
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return Me
    End Function

    Public Function GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        ' Goes through GetGRH, so the line quantity copy and the rule check also apply here.
        Return GetGRH(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(GRH).ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(GRH).ToString.Leaf()
    End Function

    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        ' This is the same info list whose cache Save invalidates.
        Return GRHInfoList.GetGRHInfoList
    End Function
#End Region

End Class


End Namespace
