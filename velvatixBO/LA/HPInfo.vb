' Holds one read-only journal header row read from a SafeDataReader: period, number, line count,
' totals, type, source, posting date and lock fields. It also claims journals on the underlying
' ledger table. Lock state comes from the in-use flag and the holding operator read with the row.
' isLocked reports only a lock held by someone else. LockMe checks the database for another holder
' before claiming the journal with an UPDATE. The family variants delegate to the single-object
' methods.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports velvatix.Helper

Namespace LA
<Serializable()> _
Partial Public Class HPInfo
  Inherits ReadOnlyBase(Of HPInfo)
  Implements IInfo
  Implements ILockable

#Region " Properties "

  Private _period As New velvatix.Helper.SmartPeriod
  Public ReadOnly Property Period() As String
    Get
      Return _period.Text
    End Get
  End Property

  Private _treference As String = String.Empty
  Public ReadOnly Property Treference() As String
    Get
      Return _treference
    End Get
  End Property

  Private _jrnalNo As Integer = 0
  ''' <summary>
  ''' Marks the property as a key field for data-binding tools. CSLA identity is the journal number
  ''' returned by GetIdValue.
  ''' </summary>
  <DataObjectField(True, False)> _
  Public ReadOnly Property JrnalNo() As Integer
    Get
      Return _jrnalNo
    End Get
  End Property
  Public ReadOnly Property Code() As String Implements IInfo.Code
    Get
      Return _jrnalNo.ToString
    End Get
  End Property

  Private _lines As Integer = 0
  <DataObjectField(True, False)> _
  Public ReadOnly Property Lines() As Integer
    Get
      Return _lines
    End Get
  End Property

  Private _debit As New SmartFloat
  Public ReadOnly Property Debit() As String
    Get
      Return _debit.Text
    End Get
  End Property

  Private _credit As New SmartFloat
  Public ReadOnly Property Credit() As String
    Get
      Return _credit.Text
    End Get
  End Property

  Private _jrnalType As String = String.Empty
  Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
    Get
      Return _jrnalType
    End Get
  End Property

  ''' <summary>
  ''' Looked up on every read through JDInfoList.GetDescription, using the journal type code.
  ''' </summary>
  Public ReadOnly Property JrnalName() As String
    Get
      Return JDInfoList.GetDescription(_jrnalType)
    End Get
  End Property

  Private _descriptn As String = String.Empty
  Public ReadOnly Property Description() As String Implements IInfo.Description
    Get
      Return _descriptn
    End Get
  End Property

  Private _jrnalSrce As String = String.Empty
  Public ReadOnly Property JrnalSrce() As String
    Get
      Return _jrnalSrce
    End Get
  End Property

  Private _postingDate As New velvatix.Helper.SmartDate
  Public ReadOnly Property PostingDate() As String
    Get
      Return _postingDate.Text
    End Get
  End Property


  Private _inUseFlag As String = String.Empty
  ''' <summary>
  ''' Any case of 'Y' counts as in use; every other value, including empty, reads False.
  ''' </summary>
  Public ReadOnly Property InUseFlag() As Boolean
    Get
      Return _inUseFlag.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Private _holdOpId As String = String.Empty
  Public ReadOnly Property HoldOpId() As String
    Get
      Return _holdOpId
    End Get
  End Property

  Private _key As Guid
  Protected Overrides Function GetIdValue() As Object

    Return _jrnalNo

  End Function

  Public Overrides Function GetHashCode() As Integer

    Return _key.GetHashCode

  End Function

#End Region

#Region " Invalidate Cache "

  Public Sub InvalidateCache()
    HPInfoList.InvalidateCache()
  End Sub

#End Region

#Region " Factory Methods "
  Friend Shared Function GetHPInfo(ByVal dr As SafeDataReader) As HPInfo

    Return New HPInfo(dr)

  End Function
#End Region
#Region " Data Access "

  Private Sub Fetch(ByVal dr As SafeDataReader)

    FetchObject(dr)

  End Sub

  Private Sub FetchObject(ByVal dr As SafeDataReader)
    _period.Text = dr.GetInt32("PERIOD")
    _jrnalNo = dr.GetInt32("JRNAL_NO")
    _lines = dr.GetInt32("LINES")
    ' A row with DEBIT 100 and CREDIT 0 shows Credit 100 and Debit 0.
    _credit.Float = dr.GetDecimal("DEBIT") '  REVERSE
    _debit.Float = dr.GetDecimal("CREDIT")
    _jrnalType = dr.GetString("JRNAL_TYPE").Trim
    _jrnalSrce = dr.GetString("JRNAL_SRCE").Trim
    ' Reference and description keep their leading spaces, while the code fields are fully
    ' trimmed.
    _treference = dr.GetString("TREFERENCE").TrimEnd
    _descriptn = dr.GetString("DESCRIPTN").TrimEnd
    _postingDate.Text = dr.GetInt32("POSTING_DATE")
    _inUseFlag = dr.GetString("IN_USE_FLAG").Trim
    _holdOpId = dr.GetString("HOLD_OP_ID").Trim

  End Sub
#End Region
#Region " Lockable Implementation "
  Public Function isLocked() As Boolean Implements ILockable.isLocked
    ' Counts as locked only for other users. A 'Y' flag held by 'JS' is not locked for current
    ' user 'js', because both tests ignore case.
    If _inUseFlag.Equals("Y", StringComparison.OrdinalIgnoreCase) AndAlso Not (isLockedBy.Equals(velvatix.Helper.Context.velvatixContext.CurrentUserCode, StringComparison.OrdinalIgnoreCase)) Then
       Return True
     End If
    Return False
  End Function
  Public Function isLockedBy() As String Implements ILockable.isLockedBy
    Return _holdOpId
  End Function
  Public Function LockingMessage() As String Implements ILockable.LockingMessage
    Return String.Empty
  End Function
  Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
    Return isLocked()
  End Function
  Public Function LockMe() As Boolean Implements ILockable.LockMe
    ' The journal is already held by this user, so no database call is made. This test is
    ' case-sensitive, unlike isLocked.
    If _holdOpId = velvatix.Helper.Context.velvatixContext.CurrentUserCode AndAlso _inUseFlag = "Y" Then
      Return True
    End If
    ' The table name combines the ledger, with 'A' replaced by 'L', and the BE code. For example,
    ' ledger 'XA' and BE 'ABC' give SAXLFLDGABC.
    Dim ldgTable As String = String.Format("SA{0}FLDG{1}", velvatix.Helper.Context.velvatixContext.CurrentLDG.Replace("A", "L"), velvatix.Helper.Context.velvatixContext.CurrentBECode)
    _inUseFlag = "Y"
    ' Counts rows of this journal held by another operator. Quotes in the user code are doubled so
    ' the SQL literal stays valid.
    Dim tmpScript = <Script>
                      SELECT COUNT(*) FROM <%= ldgTable %> WHERE [JRNAL_NO] = <%= _jrnalNo %> <%= " " %>
                       AND [IN_USE_FLAG] = 'Y' AND [HOLD_OP_ID] &lt;&gt; '<%= velvatix.Helper.Context.velvatixContext.CurrentUserCode.Replace("'", "''") %>'
                           <%= "" %></Script>.Value
    Dim ret As Boolean = Helper.SQLCommander.GetScalarInteger(tmpScript, "") > 0
    ' Any other holder causes the lock to be refused.
    If ret Then
      Return False
    End If
    _holdOpId = velvatix.Helper.Context.velvatixContext.CurrentUserCode

    ' Claims every row of the journal for the current user. The update's result is not checked, so
    ' True is returned once it runs.
    tmpScript = <Script>
                  UPDATE  <%= ldgTable %> SET [IN_USE_FLAG] = 'Y', <%= " " %> HOLD_OP_ID = '<%= _holdOpId.Replace("'", "''") %>' WHERE [JRNAL_NO] = <%= _jrnalNo %> <%= "" %></Script>.Value
    Helper.SQLCommander.RunInsertUpdate(tmpScript, "", 0)
    Return True
  End Function
  Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
    Return LockMe()
  End Function

#End Region

End Class
End Namespace
