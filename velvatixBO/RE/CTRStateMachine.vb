Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Velvatix.BO.RE

Namespace RE
''' <summary>
'''  This class holds a collection of methods relative to business rules to manage contract status changes.  
''' </summary>
''' <remarks></remarks>
Public Class CTRStateMachine


    ''' <summary>
    '''     Check if a contract has transactions (all but commitmenet) posted so far
    ''' </summary>
    ''' <remarks>We don't take into account the COMMITMENT in this check rule, else we would always find a trans posted (even if only a change of status of the contract is done)</remarks>
    Public Shared Sub CheckIfContractHaveTrans(ByVal pContractId As String)
        ' The business entity code is appended to the table name. A null contract id is treated as
        ' empty, and quotes in it are doubled to keep it inside the string literal.
        Dim xs = <Script>SELECT COUNT(*) FROM velvatix_ARLDG<%= velvatixContext.CurrentBECode %> 
                              WHERE CONTRACT_ID='<%= If(pContractId, String.Empty).Replace("'", "''") %>' AND NOT ALLOCATION='C'</Script>.Value.Trim
        ' Any positive count stops the change.
        If Not SQLCommander.GetScalarInteger(xs, "") <= 0 Then ExceptionThower.BusinessRuleStop("Contract#{0} has transactions posted", pContractId)
    End Sub

    ''' <summary>
    '''     Check if a contract has receivable transactions
    ''' </summary>

    Public Shared Sub CheckIfPaymentPosted(ByVal pCTR As CTRInfo)
        ' Only ARJ journal rows are counted, and commitments are again ignored.
        Dim xs = <Script>SELECT COUNT(*) FROM velvatix_ARLDG<%= velvatixContext.CurrentBECode %> 
                              WHERE CONTRACT_ID='<%= If(pCTR.ContractId, String.Empty).Replace("'", "''") %>' AND JRNAL_TYPE='ARJ' AND NOT ALLOCATION='C'</Script>.Value.Trim
        If Not SQLCommander.GetScalarInteger(xs, "") <= 0 Then ExceptionThower.BusinessRuleStop("Contract#{0} has receivable transaction posted", pCTR.ContractId)

    End Sub

    ''' <summary>
    '''   Check if a ARJ  Payments Plan can be generated. A contract must be issued 
    ''' </summary>
    ''' <param name="pCTR"></param>
    ''' <remarks></remarks>


    Public Shared Sub CheckIfCanGenerateARJ(ByVal pCTR As CTRInfo)
        ' Issued and suspended contracts fall through and pass.
        Select Case pCTR.ContrStatus
            Case CTRStatus.Draft, CTRStatus.Released
                ExceptionThower.BusinessRuleStop("Contract#{0} hasn't been issued yet", pCTR.ContractId)
            Case CTRStatus.Closed
                ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Contract# {0} has been closed"), pCTR.ContractId))
        End Select
    End Sub

    ''' <summary>
    '''     Check if a contract can be modified
    ''' </summary>
    Public Shared Function IsEditable(ByVal pCTR As CTR) As Boolean
        ' Issued, suspended and closed contracts are not editable.
        Return pCTR.ContrStatus = CTRStatus.Draft OrElse pCTR.ContrStatus = CTRStatus.Released
    End Function

    ''' <summary>
    ''' Set a contract to Released
    ''' </summary>
    ''' <param name="pCTR"></param>
    ''' <remarks></remarks>

    Public Shared Sub ReleaseCTR(ByVal pCTR As CTR)
        Dim ul As String
        Select Case pCTR.ContrStatus
            Case CTRStatus.Released, CTRStatus.Issued, CTRStatus.Suspended
                ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Contract# {0} has been released already"), pCTR.ContractId))
            Case CTRStatus.Closed
                ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Contract# {0} has been closed"), pCTR.ContractId))
            Case CTRStatus.Draft
                ' This is checked before locking, so a zero-value contract is rejected without
                ' taking a lock. Negative values pass.
                If pCTR.SAmount = 0D Then ExceptionThower.BusinessRuleStop("Cannot release contract with value = 0")
                ul = String.Empty
                ' When locking fails, ul receives the name of whoever holds the lock.
                If Not LOCK.LockObject(pCTR, ul) Then ExceptionThower.BusinessRuleStop("Contract# {0} is locked for editing by {1}", pCTR.ContractId, ul)
                ' If Save fails, the lock is still released, but the new status stays on the
                ' object in memory.
                Try
                    pCTR.ContrStatus = CTRStatus.Released
                    pCTR.Save()
                Finally
                    LOCK.UnLock(pCTR)
                End Try
            Case Else
                ' Covers any status not listed above.
                ExceptionThower.BusinessRuleStop("You can released only draft contracts")
        End Select
    End Sub

    Public Shared Sub IssueCTR(ByVal pCTR As CTR)
        Dim ul As String
        Select Case pCTR.ContrStatus
            ' Only released contracts can be issued, and there is no amount check at this step.
            Case CTRStatus.Released
                ul = String.Empty
                If Not LOCK.LockObject(pCTR, ul) Then ExceptionThower.BusinessRuleStop("Contract# {0} is locked for editing by {1}", pCTR.ContractId, ul)
                Try
                    pCTR.ContrStatus = CTRStatus.Issued
                    pCTR.Save()
                Finally
                    LOCK.UnLock(pCTR)
                End Try
            Case CTRStatus.Issued, CTRStatus.Suspended
                ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Contract# {0} has been issued already"), pCTR.ContractId))
            Case CTRStatus.Closed
                ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Contract# {0} has been closed"), pCTR.ContractId))
            Case Else
                ' Draft contracts end up here.
                ExceptionThower.BusinessRuleStop("You can issue only released contracts")
        End Select
    End Sub

End Class
End Namespace
