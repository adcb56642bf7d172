' Holds one read-only advance header row for the current business entity and moves it through its
' status workflow. The display properties return the stored fields, and dates are formatted as
' yyyy-MM-dd. The IInfo members expose the advance number, employee code and purpose for generic
' lookups. Approve and Verify check the status, take an object lock, and run an UPDATE on
' velvatix_HR_ADVHDR. They then copy the new status, user and date into the fields, while
' ResetStatus writes to the table only. Instances come from ADHInfoList's fetch or from
' EmptyADHInfo, and InvalidateCache drops that list's shared cache.
Imports Csla.Data
Imports velvatix.Helper
Namespace HR
<Serializable()> _
Partial Public Class ADHInfo
    Inherits Csla.ReadOnlyBase(Of ADHInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' The advance number is the key used for identity, for comparison, for the IInfo Code and for
    ''' the ADV_NO filter of every UPDATE.
    ''' </summary>
    Private _advNo As String
    Private _advDate As SmartDate
    Friend _period As SmartPeriod
    Private _emplCode As String
    Private _receivedBy As String
    Private _purpose As String
    Private _approvedBy As String
    Private _approvedDate As SmartDate
    Private _submitBy As String
    Private _submitDate As SmartDate
    Private _verifiedBy As String
    Private _verifiedDate As SmartDate
    Private _txnAmount As SmartFloat
    Private _convCode As String
    Private _value1 As SmartFloat
    Private _value2 As SmartFloat
    Private _value3 As SmartFloat
    Private _value4 As SmartFloat
    Private _value5 As SmartFloat
    Private _extDesc1 As String
    Private _extDesc2 As String
    Private _extDesc3 As String
    ''' <summary>
    ''' Workflow status, compared against the literal codes "APPR" and "CHKD". Any other value
    ''' counts as neither approved nor verified.
    ''' </summary>
    Private _advStatus As String
    Private _flag1 As String
    Private _flag2 As String
    Private _updatedBy As String
    Private _updated As SmartDate

    Public ReadOnly Property AdvNo() As String
        Get
            Return _advNo
        End Get
    End Property
    Public ReadOnly Property AdvDate() As String
        Get
            Return _advDate.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property Period() As String
        Get
            Return _period.Text
        End Get
    End Property
    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property
    ''' <summary>
    ''' Looks up the employee through EMPInfoList by _emplCode on every call; nothing is kept on
    ''' this object.
    ''' </summary>
    Public Function GetEmpInfo() As EMPInfo
        Return EMPInfoList.GetEMPInfo(_emplCode)
    End Function
    Public ReadOnly Property ReceivedBy() As String
        Get
            Return _receivedBy
        End Get
    End Property
    Public ReadOnly Property Purpose() As String
        Get
            Return _purpose
        End Get
    End Property
    Public ReadOnly Property ApprovedBy() As String
        Get
            Return _approvedBy
        End Get
    End Property
    Public ReadOnly Property ApprovedDate() As String
        Get
            Return _approvedDate.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property SubmitBy() As String
        Get
            Return _submitBy
        End Get
    End Property
    Public ReadOnly Property SubmitDate() As String
        Get
            Return _submitDate.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property VerifiedBy() As String
        Get
            Return _verifiedBy
        End Get
    End Property
    Public ReadOnly Property VerifiedDate() As String
        Get
            Return _verifiedDate.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property TxnAmount() As Decimal
        Get
            Return _txnAmount.Float
        End Get
    End Property
    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property
    Public ReadOnly Property Value1() As Decimal
        Get
            Return _value1.Float
        End Get
    End Property
    Public ReadOnly Property Value2() As Decimal
        Get
            Return _value2.Float
        End Get
    End Property
    Public ReadOnly Property Value3() As Decimal
        Get
            Return _value3.Float
        End Get
    End Property
    Public ReadOnly Property Value4() As Decimal
        Get
            Return _value4.Float
        End Get
    End Property
    Public ReadOnly Property Value5() As Decimal
        Get
            Return _value5.Float
        End Get
    End Property
    Public ReadOnly Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
    End Property
    Public ReadOnly Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
    End Property
    Public ReadOnly Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
    End Property
    Public ReadOnly Property AdvStatus() As String
        Get
            Return _advStatus
        End Get
    End Property
    Public ReadOnly Property Flag1() As String
        Get
            Return _flag1
        End Get
    End Property
    Public ReadOnly Property Flag2() As String
        Get
            Return _flag2
        End Get
    End Property
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.ToString("yyyy-MM-dd")
        End Get
    End Property

    ''' <summary>
    ''' Supplies the advance number as the identity value that CSLA asks for.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _advNo
    End Function
    ''' <summary>
    ''' Orders by ordinal comparison of the trimmed advance number against the trimmed string form
    ''' of the argument, so case matters and digits compare character by character. For example,
    ''' "A10" against "A9" gives -1 because '1' sorts before '9'. A Nothing argument throws on
    ''' ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim IDString As String = IDObject.ToString
        Dim IDStr As String = IDString.Trim()
        If String.CompareOrdinal(_advNo.Trim(), IDStr) < 0 Then
            Return -1
        ElseIf String.CompareOrdinal(_advNo.Trim(), IDStr) > 0 Then
            Return 1
        Else
            Return 0
        End If
    End Function

#Region " IInfo "
    ''' <summary>
    ''' Code, LookUp and Description map to the advance number, employee code and purpose.
    ''' ADHInfoList keys its dictionary on Code, and its GetDescription returns Description.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _advNo
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _emplCode
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _purpose
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Drops the shared list and dictionary held by ADHInfoList so the next lookup refetches from
    ''' the database; this instance itself is not changed.
    ''' </summary>
    Public Overloads Sub InvalidateCache()
        ADHInfoList.InvalidateCache()
    End Sub

#Region " Factory Methods "

    ''' <summary>
    ''' Friend, so only code in this assembly, such as ADHInfoList's fetch loop, builds items from a
    ''' reader row.
    ''' </summary>
    Friend Shared Function GetADHInfo(ByVal dr As SafeDataReader) As ADHInfo
        Return New ADHInfo(dr)
    End Function

    ''' <summary>
    ''' Returns an instance with only the advance number set and every other field at its default.
    ''' ContainsCode hands this back when a code is not found, so callers get an object rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function EmptyADHInfo(Optional ByVal pAdvNo As String = "") As ADHInfo
        Dim retval As New ADHInfo()
        With retval
            ._advNo = pAdvNo
        End With
        Return retval
    End Function
#End Region

    ''' <summary>
    ''' Stops with a business-rule message only for approved advances; any other status, including
    ''' verified, lets editing go on.
    ''' </summary>
    Public Sub CheckStatusBeforeEditing()
        If _advStatus = "APPR" Then
            ExceptionThower.BusinessRuleStop("Advance record has been approved. You can not edit/delete it anymore")
        End If
    End Sub
    ''' <summary>
    ''' A verified ("CHKD") advance can still be approved, so approval works either after Verify or
    ''' directly from any other status.
    ''' </summary>
    Public Sub Approve()
        If _advStatus = "APPR" Then
            ExceptionThower.BusinessRuleStop("Advance has been approved")
        Else
            Dim lockedBy As String = String.Empty
            ' When locking fails, LockObject fills lockedBy with the current holder, and that name
            ' feeds the message in the Else branch.
            If LOCK.LockObject(Me, lockedBy) Then
                ' The Finally releases the lock even when the UPDATE throws.
                Try
                Dim xScript As XElement
                Dim sql As String
                ' The XML literal's embedded expressions build the SQL text. Each string value has
                ' its single quotes doubled so it fits inside a quoted SQL literal. The row is
                ' matched on both the current BE code and the advance number.
                xScript = <Script>UPDATE velvatix_HR_ADVHDR SET ADV_STATUS='APPR' ,APPROVED_BY='<%= Replace(Context.velvatixContext.CurrentUserCode(), "'", "''") %>', APPROVED_DATE=<%= Today.ToSunDate %> WHERE DTB='<%= Replace(Context.velvatixContext.CurrentBECode(), "'", "''") %>' AND ADV_NO='<%= Replace(_advNo, "'", "''") %>'</Script>
                ' .Value returns the element's text without its tags, and Trim removes the
                ' surrounding whitespace.
                sql = xScript.Value.Trim()
                Call SQLCommander.RunInsertUpdate(sql, "", 0)
                ' The fields change only after RunInsertUpdate returns, so a failed update leaves
                ' this object's status, approver and date as they were.
                _advStatus = "APPR"
                _approvedBy = Context.velvatixContext.CurrentUserCode()
                _approvedDate.Text = Today.ToSunDate
                Finally
                LOCK.UnLock(Me)
                End Try
            Else
                ExceptionThower.BusinessRuleStop("Entry is locked for editing by {0}. Please wait until he/she finish", lockedBy)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears the status and approver on the stored row without a status check or a lock, and
    ''' leaves this object's fields as they were.
    ''' </summary>
    Public Sub ResetStatus()
        Dim xScript As XElement
        Dim sql As String
        xScript = <Script>UPDATE velvatix_HR_ADVHDR SET ADV_STATUS='' ,APPROVED_BY=''  WHERE DTB='<%= Replace(Context.velvatixContext.CurrentBECode(), "'", "''") %>' AND ADV_NO='<%= Replace(_advNo, "'", "''") %>'</Script>
        sql = xScript.Value.Trim()
        Call SQLCommander.RunInsertUpdate(sql, "", 0)
    End Sub
    ''' <summary>
    ''' Verification is refused once the advance is approved or already verified, so it happens at
    ''' most once before approval. The locking, update and field refresh follow the same steps as
    ''' Approve, using VERIFIED_BY, VERIFIED_DATE and status "CHKD".
    ''' </summary>
    Public Sub Verify()
        If _advStatus = "APPR" Then
            ExceptionThower.BusinessRuleStop("Advance has been approved")
        ElseIf _advStatus = "CHKD" Then
            ExceptionThower.BusinessRuleStop("Advance has been verified")
        Else
            Dim lockedBy As String = String.Empty
            If LOCK.LockObject(Me, lockedBy) Then
                Try
                Dim xScript As XElement
                Dim sql As String
                xScript = <Script>UPDATE velvatix_HR_ADVHDR SET ADV_STATUS='CHKD' ,VERIFIED_BY='<%= Replace(Context.velvatixContext.CurrentUserCode(), "'", "''") %>', VERIFIED_DATE=<%= Today.ToSunDate %> WHERE DTB='<%= Replace(Context.velvatixContext.CurrentBECode(), "'", "''") %>' AND ADV_NO='<%= Replace(_advNo, "'", "''") %>'</Script>
                sql = xScript.Value.Trim()
                Call SQLCommander.RunInsertUpdate(sql, "", 0)
                _advStatus = "CHKD"
                _verifiedBy = Context.velvatixContext.CurrentUserCode()
                _verifiedDate.Text = Today.ToSunDate
                Finally
                LOCK.UnLock(Me)
                End Try
            Else
                ExceptionThower.BusinessRuleStop("Entry is locked for editing by {0}. Please wait until he/she finish", lockedBy)
            End If
        End If
    End Sub

End Class
End Namespace
