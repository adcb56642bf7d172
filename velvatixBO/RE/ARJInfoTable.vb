' Keeps a process-wide table of journal rows for the current business entity and lets callers step
' through journal numbers. GetJInfoTable builds the table on first use, and again whenever the
' current business-entity code differs from the one the table was built for. FillJInfoTable finds
' or creates the current user's saved query, makes sure the journal columns are selected, and
' extracts the rows. Every navigation function reads through GetJInfoTable, and InvalidateCache
' makes the next read rebuild. ARJInfo is a read-only holder of one journal's ids, with lookups
' for its client and contract.
Imports velvatix.Helper
Imports velvatix.BO.SQLBuilder
Imports System.Data.Linq.SqlClient
Imports System.Data.SqlClient

Namespace RE
Public Class ARJInfo
Private _jrnalNo As Integer
Private _jrnalType As String = String.Empty
Private _jrnalSrce As String = String.Empty
Private _clientId As String = String.Empty
Private _agentId As String = String.Empty
Private _propertyId As String = String.Empty
Private _contractId As String = String.Empty

    ''' <summary>
    ''' DataObjectField(True, False) marks JrnalNo as the key for data binding, not as an identity
    ''' column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JrnalNo() As Integer
        Get
            Return _jrnalNo
        End Get
    End Property
    Public ReadOnly Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
    End Property
    Public ReadOnly Property JrnalSrce() As String
        Get
            Return _jrnalSrce
        End Get
    End Property
    Public ReadOnly Property ClientId() As String
        Get
            Return _clientId
        End Get
    End Property
    Public ReadOnly Property ClientName() As String
        Get
            ' ClientName is the Address1 value of the client record that CLInfoList returns for
            ' _clientId.
            Return LA.CLInfoList.GetCLInfo(_clientId).Address1
        End Get
    End Property
    Public ReadOnly Property AgentId() As String
        Get
            Return _agentId
        End Get
    End Property
    Public ReadOnly Property PropertyId() As String
        Get
            Return _propertyId
        End Get
    End Property
    Public ReadOnly Property ContractId() As String
        Get
            Return _contractId
        End Get
    End Property
    ''' <summary>
    ''' Each call looks the contract up again through CTRInfoList; the result is not stored on this
    ''' object.
    ''' </summary>
    Public Function ContractInfo() As CTRInfo
        Return CTRInfoList.GetCTRInfo(_contractId)
    End Function

End Class

<Serializable()> _
Public Class ARJInfoTable
    Inherits Csla.ReadOnlyBase(Of ARJInfoTable)
    ''' <summary>
    ''' The user code is joined to this suffix to form the saved query's code, so user "ABC" gets
    ''' "ABC-ARJQ".
    ''' </summary>
    Public Const QD_JQ As String = "ARJQ"
    ''' <summary>
    ''' Both fields are Shared, so one table and one entity code serve every caller in the process.
    ''' </summary>
    Private Shared _list As DataTable
    Private Shared _DTB As String = String.Empty
    Protected Overrides Function GetIdValue() As Object
        ' The object's identity is the business-entity code that the cached table belongs to.
        Return String.Format("{0}", _DTB)
    End Function

#Region " Business Methods "
    Public Shared Function HighestJournal() As Integer
        ' Sorts descending and keeps one row, so the largest JRNAL_NO comes first; an empty table
        ' returns 0.
        Dim q = From r As DataRow In GetJInfoTable.Rows Order By r.Field(Of Integer)("JRNAL_NO") Descending Take 1
        If q.Count > 0 Then
            ' Reads column 0 of the single remaining row as the journal number.
            Return q.Single.Field(Of Integer)(0)
        Else
            Return 0
        End If
    End Function
    Public Shared Function LowestJournal() As Integer
        Dim q = From r As DataRow In GetJInfoTable.Rows Order By r.Field(Of Integer)("JRNAL_NO") Take 1
        If q.Count > 0 Then
            Return q.Single.Field(Of Integer)(0)
        Else
            Return 0
        End If
    End Function
    Public Shared Function NextJournal(ByVal currentJournalNo As Integer) As Integer
        ' Picks the smallest number above the current one: with journals 3, 5 and 9, current 5
        ' gives 9, and current 9 hits the business-rule stop.
        Dim q = From r As DataRow In GetJInfoTable.Rows _
        Where r.Field(Of Integer)("JRNAL_NO") > currentJournalNo _
        Order By r.Field(Of Integer)("JRNAL_NO") _
        Take 1
        If q.Count > 0 Then
            Return q.Single.Field(Of Integer)(0)
        Else
            ExceptionThower.BusinessRuleStop("This is the last journal")
        End If
        Return 0
    End Function
    Public Shared Function PreviousJournal(ByVal currentJournalNo As Integer) As Integer
        ' Picks the largest number below the current one: with 3, 5 and 9, current 5 gives 3, and
        ' current 3 stops.
        Dim q = From r As DataRow In GetJInfoTable.Rows _
        Where r.Field(Of Integer)("JRNAL_NO") < currentJournalNo _
        Order By r.Field(Of Integer)("JRNAL_NO") Descending _
        Take 1
        If q.Count > 0 Then
            Return q.Single.Field(Of Integer)(0)
        Else
            ExceptionThower.BusinessRuleStop("This is the first journal")
        End If
        Return 0
    End Function
#End Region

#Region " Static Caching "
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub
    Public Shared Function GetJInfoTable() As DataTable
        ' A rebuild happens when the table was cleared or the entity changed, so switching from
        ' entity A to B reloads the table.
        If _list Is Nothing OrElse _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then
            Dim code As String = velvatix.Helper.Context.velvatixContext.CurrentBECode
            Dim tbl As DataTable = Nothing
            ' FillJInfoTable is ByRef and puts a new table into tbl.
            FillJInfoTable(tbl)
            _DTB = code
            _list = tbl
        End If
        Return _list
    End Function
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub
    Private Shared Sub FillJInfoTable(ByRef theList As DataTable)
        theList = New DataTable("JournalTable")
        Dim qCode As String = velvatix.Helper.Context.velvatixContext.CurrentUserCode & "-" & QD_JQ
        Dim fJourNo, fTickBkNo, fJourType, fClientId, fContractId, fPropertyId As Field
        Dim fJourCount As Field
        Dim qdi As QDinfo = Nothing
        Dim query As QD
        ' An existing query is loaded by its code; otherwise a new one is created, given an owner,
        ' analysis "ARJ" and a description, and saved.
        If QDInfoList.ContainsCode(qCode, qdi) Then
            query = QD.GetQD(velvatix.Helper.Context.velvatixContext.CurrentUserCode & "-" & QD_JQ)
        Else
            query = QD.NewQD(velvatix.Helper.Context.velvatixContext.CurrentUserCode & "-" & QD_JQ)
            query.Owner = velvatix.Helper.Context.velvatixContext.CurrentUserCode
            query.AnalQ0 = "ARJ"
            query.Descriptn = "RE - Journal List Table"
            query.Save()
        End If
        fJourNo = New Field(String.Empty, "ARJ\JRNAL_NO", String.Empty, String.Empty, False)
        ' The Contains checks keep a column from being added twice when the query is loaded again
        ' on a later rebuild.
        If Not query.Selected.Contains(fJourNo) Then
            query.Selected.AddField(fJourNo)
        End If
        fTickBkNo = New Field(String.Empty, "ARJ\TREFERENCE", String.Empty, String.Empty, False)
        If Not query.Selected.Contains(fTickBkNo) Then
            query.Selected.AddField(fTickBkNo)
        End If
        fJourType = New Field(String.Empty, "ARJ\JRNAL_TYPE", String.Empty, String.Empty, False)
        If Not query.Selected.Contains(fJourType) Then
            query.Selected.AddField(fJourType)
        End If
        fClientId = New Field(String.Empty, "ARJ\CLIENT_ID", String.Empty, String.Empty, False)
        If Not query.Selected.Contains(fClientId) Then
            query.Selected.AddField(fClientId)
        End If
        fContractId = New Field(String.Empty, "ARJ\CONTRACT_ID", String.Empty, String.Empty, False)
        If Not query.Selected.Contains(fContractId) Then
            query.Selected.AddField(fContractId)
        End If
        fPropertyId = New Field(String.Empty, "ARJ\PROPERTY_ID", String.Empty, String.Empty, False)
        If Not query.Selected.Contains(fPropertyId) Then
            query.Selected.AddField(fPropertyId)
        End If
        ' Adds a COUNT over ARJ\JRNAL_LINE next to the plain columns.
        fJourCount = New Field("COUNT", "ARJ\JRNAL_LINE", String.Empty, String.Empty, False)
        If Not query.Selected.Contains(fJourCount) Then
            query.Selected.AddField(fJourCount)
        End If
        ' The extracted table replaces the empty one created at the start of this method.
        theList = query.Extract("", "")
    End Sub

#End Region

End Class
End Namespace
