Imports System.Data.SqlClient
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace RE

''' <summary>
''' Sales invoice header of the current business entity and site (a row of SIMFHDR), identified by
''' its pro-forma number. An import may also name the ledger lines the invoice bills (detail rows
''' with ProformaNo, JrnalNo and JrnalLine); saving gives those lines the pro-forma number and
''' date, as ARLQList.PopulateProformaNo does.
''' </summary>
<Serializable()> _
Public Class SINV
    Inherits TextFieldsBase(Of SINV)

    ''' <summary>
    ''' Entity and site are fixed at construction from the context. They choose the table and row
    ''' the invoice is read from and written to.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty
    Private _proformaNo As String = String.Empty
    ''' <summary>
    ''' Dates and period are held as Smart types, exposed as text and written as their DB values.
    ''' </summary>
    Private _proformaDate As SmartDate
    Private _invPrefix As String = String.Empty
    Private _invNo As String = String.Empty
    Private _period As New SmartPeriod
    Private _invDate As SmartDate
    Private _clientId As String = String.Empty
    Private _purchName As String = String.Empty
    Private _clientName As String = String.Empty
    Private _address As String = String.Empty
    Private _bankCode As String = String.Empty
    Private _bankDetail As String = String.Empty
    Private _payMethod As String = String.Empty
    Private _taxCode As String = String.Empty
    Private _salesman As String = String.Empty
    Private _contractId As String = String.Empty
    Private _convCode As String = String.Empty
    Private _convRate As Decimal
    Private _notes As String = String.Empty
    Private _flag1 As String = String.Empty
    Private _flag2 As String = String.Empty
    Private _entryBy As String = String.Empty
    ''' <summary>
    ''' This is an integer date, from today at construction or from ENTRY_DATE on fetch.
    ''' </summary>
    Private _entryDate As Int32
    ''' <summary>
    ''' Status starts as Proforma. Only a stored STATUS of Issued changes it, and nothing in this
    ''' class sets it any other way.
    ''' </summary>
    Private _status As SaleInvStatus = SaleInvStatus.Proforma
    ''' <summary>
    ''' These are pairs of journal number (Key) and journal line (Value). Only ImportFromDataTable
    ''' fills them, so a fetched invoice starts with none and its save touches no ledger lines.
    ''' </summary>
    Private _ledgerLines As New List(Of KeyValuePair(Of Integer, Integer))

#Region " Properties "

    ''' <summary>
    ''' This marks ProformaNo as the key field for data binding. With no setter, only construction,
    ''' import or fetch give it a value.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ProformaNo() As String
        Get
            Return _proformaNo
        End Get
    End Property

    Public Property ProformaDate() As String
        Get
            Return _proformaDate.Text
        End Get
        Set(ByVal value As String)
            ' If(value, String.Empty) keeps Nothing out of the comparison, so clearing an already
            ' empty date raises no change.
            If Not _proformaDate.Equals(If(value, String.Empty)) Then
                _proformaDate.Text = value
                PropertyHasChanged("ProformaDate")
            End If
        End Set
    End Property

    Public Property InvPrefix() As String
        Get
            Return _invPrefix
        End Get
        Set(ByVal value As String)
            SetText(_invPrefix, value, "InvPrefix")
        End Set
    End Property

    Public Property InvNo() As String
        Get
            Return _invNo
        End Get
        Set(ByVal value As String)
            SetText(_invNo, value, "InvNo")
        End Set
    End Property

    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal value As String)
            ' The period is compared by text, so re-entering the same period marks nothing dirty.
            If _period.Text <> value Then
                _period.Text = value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    Public Property InvDate() As String
        Get
            Return _invDate.Text
        End Get
        Set(ByVal value As String)
            If Not _invDate.Equals(If(value, String.Empty)) Then
                _invDate.Text = value
                PropertyHasChanged("InvDate")
            End If
        End Set
    End Property

    Public Property ClientId() As String
        Get
            Return _clientId
        End Get
        Set(ByVal value As String)
            SetText(_clientId, value, "ClientId")
        End Set
    End Property

    Public Property PurchName() As String
        Get
            Return _purchName
        End Get
        Set(ByVal value As String)
            SetText(_purchName, value, "PurchName")
        End Set
    End Property

    Public Property ClientName() As String
        Get
            Return _clientName
        End Get
        Set(ByVal value As String)
            SetText(_clientName, value, "ClientName")
        End Set
    End Property

    Public Property Address() As String
        Get
            Return _address
        End Get
        Set(ByVal value As String)
            SetText(_address, value, "Address")
        End Set
    End Property

    Public Property BankCode() As String
        Get
            Return _bankCode
        End Get
        Set(ByVal value As String)
            SetText(_bankCode, value, "BankCode")
        End Set
    End Property

    Public Property BankDetail() As String
        Get
            Return _bankDetail
        End Get
        Set(ByVal value As String)
            SetText(_bankDetail, value, "BankDetail")
        End Set
    End Property

    Public Property PayMethod() As String
        Get
            Return _payMethod
        End Get
        Set(ByVal value As String)
            SetText(_payMethod, value, "PayMethod")
        End Set
    End Property

    Public Property TaxCode() As String
        Get
            Return _taxCode
        End Get
        Set(ByVal value As String)
            SetText(_taxCode, value, "TaxCode")
        End Set
    End Property

    Public Property Salesman() As String
        Get
            Return _salesman
        End Get
        Set(ByVal value As String)
            SetText(_salesman, value, "Salesman")
        End Set
    End Property

    Public Property ContractId() As String
        Get
            Return _contractId
        End Get
        Set(ByVal value As String)
            SetText(_contractId, value, "ContractId")
        End Set
    End Property

    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            SetText(_convCode, value, "ConvCode")
        End Set
    End Property

    Public Property ConvRate() As Decimal
        Get
            Return _convRate
        End Get
        Set(ByVal value As Decimal)
            If _convRate <> value Then
                _convRate = value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            SetText(_notes, value, "Notes")
        End Set
    End Property

    Public Property Flag1() As String
        Get
            Return _flag1
        End Get
        Set(ByVal value As String)
            SetText(_flag1, value, "Flag1")
        End Set
    End Property

    Public Property Flag2() As String
        Get
            Return _flag2
        End Get
        Set(ByVal value As String)
            SetText(_flag2, value, "Flag2")
        End Set
    End Property

    Public ReadOnly Property Status() As SaleInvStatus
        Get
            Return _status
        End Get
    End Property

#End Region

    Protected Overrides Function GetIdValue() As Object
        Return _proformaNo
    End Function

#Region " Factory Methods "

    ''' <summary>The stored invoice with this pro-forma number (trimmed), or a new one carrying it.</summary>
    Public Shared Function GetBO(ByVal ID As String) As SINV
        ' ID must not be Nothing; surrounding spaces are dropped before the lookup.
        Return DataPortal.Fetch(Of SINV)(New Criteria(ID.Trim))
    End Function

    ''' <summary>
    ''' One new invoice per master row, its columns naming SINV properties (ProformaNo names the
    ''' invoice); detail rows with the same ProformaNo name the ledger lines it bills.
    ''' </summary>
    Public Shared Function ImportFromDataTable(ByVal master As DataTable, ByVal detail As DataTable) As SINVList
        Dim result As New SINVList
        For Each row As DataRow In master.Rows
            Dim inv As New SINV
            ' The number is set directly because ProformaNo has no setter, which is also why the
            ' column loop below skips it. A master table without a ProformaNo column fails here.
            inv._proformaNo = StrUtilities.DNz(row("ProformaNo"), String.Empty).Trim
            For Each col As DataColumn In master.Columns
                ' Properties are found by exact column name. DBNull cells, columns naming no
                ' property, and read-only properties such as Status are skipped.
                Dim prop = GetType(SINV).GetProperty(col.ColumnName)
                If IsDBNull(row(col)) OrElse prop Is Nothing OrElse prop.GetSetMethod() Is Nothing Then Continue For
                ' Late-bound assignment converts the cell to the property's type, so a value that
                ' cannot convert stops the import.
                CallByName(inv, col.ColumnName, CallType.Let, row(col))
            Next
            ' Detail rows are optional, and without a ProformaNo column none are linked. Every
            ' detail row is scanned once for each master row.
            If detail IsNot Nothing AndAlso detail.Columns.Contains("ProformaNo") Then
                For Each line As DataRow In detail.Rows
                    If StrUtilities.DNz(line("ProformaNo"), String.Empty).Trim <> inv._proformaNo Then Continue For
                    ' JrnalNo and JrnalLine must convert to Integer. A repeated pair is added
                    ' twice and updated twice on save.
                    inv._ledgerLines.Add(New KeyValuePair(Of Integer, Integer)(CInt(line("JrnalNo")), CInt(line("JrnalLine"))))
                Next
            End If
            ' Rules run after all values are set, so broken rules reflect the imported data; for
            ' example, an empty ProformaNo breaks StringRequired.
            inv.ValidationRules.CheckRules()
            result.Add(inv)
        Next
        Return result
    End Function

    Public Overrides Function Save() As SINV
        ' An unchanged invoice is refused before validity is checked, and each case has its own
        ' localized message.
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("SINV")))
        ' Open edit levels are committed so the base save works on the current values.
        ApplyEdit()
        ' The info list cache is dropped before saving, so its next read reloads from the
        ' database.
        SINVInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Private Sub New()
        ' Context values are captured once here, so later changes of entity, site or user do not
        ' affect this object.
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
        _entryBy = velvatixContext.CurrentUserCode
        _entryDate = New SmartDate(Today).DBValueInt
    End Sub

#End Region

    Protected Overrides Sub AddBusinessRules()
        ' The rule is checked by property name, so it covers ProformaNo even though it has no
        ' setter.
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "ProformaNo")
        MyBase.AddBusinessRules()
    End Sub

#Region " Data Access "

    <Serializable()> _
    Private Class Criteria
        Public ReadOnly ProformaNo As String
        Public Sub New(ByVal pProformaNo As String)
            ProformaNo = pProformaNo
        End Sub
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' The number is stored before the query, so an unmatched number still yields an object
        ' carrying it. MarkOld is called only when a row was read.
        _proformaNo = criteria.ProformaNo
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' The table name ends with the entity code, so each entity has its own header
                ' table; site and number are passed as parameters. Only the first matching row is
                ' read.
                cm.CommandText = "SELECT * FROM SIMFHDR" & _DTB & " WHERE SITE=@SITE AND PROFORMA_NO=@PROFORMA_NO"
                cm.Parameters.AddWithValue("@SITE", _SITE)
                cm.Parameters.AddWithValue("@PROFORMA_NO", _proformaNo)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>Same columns and trimming as SINVInfo.</summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' Dates and period are stored as integers and loaded through their text form. Text columns
        ' are trimmed on both sides except ENTRY_BY, which is trimmed only at the end.
        _proformaDate.Text = CStr(dr.GetInt32("PROFORMA_DATE"))
        _invPrefix = dr.GetString("INV_PREFIX").Trim
        _invNo = dr.GetString("INV_NO").Trim
        _period.Text = CStr(dr.GetInt32("PERIOD"))
        _invDate.Text = CStr(dr.GetInt32("INV_DATE"))
        _clientId = dr.GetString("CLIENT_ID").Trim
        _purchName = dr.GetString("PURCH_NAME").Trim
        _clientName = dr.GetString("CLIENT_NAME").Trim
        _address = dr.GetString("ADDRESS").Trim
        _bankCode = dr.GetString("BANK_CODE").Trim
        _bankDetail = dr.GetString("BANK_DETAIL").Trim
        _payMethod = dr.GetString("PAY_METHOD").Trim
        _taxCode = dr.GetString("TAX_CODE").Trim
        _salesman = dr.GetString("SALESMAN").Trim
        _contractId = dr.GetString("CONTRACT_ID").Trim
        _convCode = dr.GetString("CONV_CODE").Trim
        _convRate = dr.GetDecimal("CONV_RATE")
        _notes = dr.GetString("NOTES").Trim
        _flag1 = dr.GetString("FLAG_1").Trim
        _flag2 = dr.GetString("FLAG_2").Trim
        _entryBy = dr.GetString("ENTRY_BY").TrimEnd
        _entryDate = dr.GetInt32("ENTRY_DATE")
        ' Any STATUS other than Issued, including a stored NoInvoice, leaves the default Proforma.
        If dr.GetString("STATUS").TrimEnd = SaleInvStatus.Issued.ToString Then _status = SaleInvStatus.Issued
    End Sub

    ''' <summary>Insert and update share one statement that updates the row when it exists.</summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' One statement serves both paths: the row keyed by site and pro-forma number is
                ' updated when present and inserted otherwise. On update, ENTRY_BY and ENTRY_DATE
                ' are rewritten with the values this object holds.
                cm.CommandText = "IF EXISTS (SELECT PROFORMA_NO FROM SIMFHDR" & _DTB & " WHERE SITE=@SITE AND PROFORMA_NO=@PROFORMA_NO)" & _
                    " UPDATE SIMFHDR" & _DTB & " SET PROFORMA_DATE=@PROFORMA_DATE, INV_PREFIX=@INV_PREFIX, INV_NO=@INV_NO, PERIOD=@PERIOD, INV_DATE=@INV_DATE, CLIENT_ID=@CLIENT_ID, PURCH_NAME=@PURCH_NAME, CLIENT_NAME=@CLIENT_NAME, ADDRESS=@ADDRESS, BANK_CODE=@BANK_CODE, BANK_DETAIL=@BANK_DETAIL, PAY_METHOD=@PAY_METHOD, TAX_CODE=@TAX_CODE, SALESMAN=@SALESMAN, CONTRACT_ID=@CONTRACT_ID, CONV_CODE=@CONV_CODE, CONV_RATE=@CONV_RATE, NOTES=@NOTES, FLAG_1=@FLAG_1, FLAG_2=@FLAG_2, ENTRY_BY=@ENTRY_BY, ENTRY_DATE=@ENTRY_DATE, STATUS=@STATUS WHERE SITE=@SITE AND PROFORMA_NO=@PROFORMA_NO" & _
                    " ELSE INSERT INTO SIMFHDR" & _DTB & " (PROFORMA_NO, SITE, PROFORMA_DATE, INV_PREFIX, INV_NO, PERIOD, INV_DATE, CLIENT_ID, PURCH_NAME, CLIENT_NAME, ADDRESS, BANK_CODE, BANK_DETAIL, PAY_METHOD, TAX_CODE, SALESMAN, CONTRACT_ID, CONV_CODE, CONV_RATE, NOTES, FLAG_1, FLAG_2, ENTRY_BY, ENTRY_DATE, STATUS) VALUES (@PROFORMA_NO, @SITE, @PROFORMA_DATE, @INV_PREFIX, @INV_NO, @PERIOD, @INV_DATE, @CLIENT_ID, @PURCH_NAME, @CLIENT_NAME, @ADDRESS, @BANK_CODE, @BANK_DETAIL, @PAY_METHOD, @TAX_CODE, @SALESMAN, @CONTRACT_ID, @CONV_CODE, @CONV_RATE, @NOTES, @FLAG_1, @FLAG_2, @ENTRY_BY, @ENTRY_DATE, @STATUS)"
                cm.Parameters.AddWithValue("@PROFORMA_NO", _proformaNo.Trim)
                cm.Parameters.AddWithValue("@SITE", _SITE)
                cm.Parameters.AddWithValue("@PROFORMA_DATE", _proformaDate.DBValue)
                cm.Parameters.AddWithValue("@INV_PREFIX", _invPrefix.Trim)
                cm.Parameters.AddWithValue("@INV_NO", _invNo.Trim)
                cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
                cm.Parameters.AddWithValue("@INV_DATE", _invDate.DBValue)
                cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
                cm.Parameters.AddWithValue("@PURCH_NAME", _purchName.Trim)
                cm.Parameters.AddWithValue("@CLIENT_NAME", _clientName.Trim)
                cm.Parameters.AddWithValue("@ADDRESS", _address.Trim)
                cm.Parameters.AddWithValue("@BANK_CODE", _bankCode.Trim)
                cm.Parameters.AddWithValue("@BANK_DETAIL", _bankDetail.Trim)
                cm.Parameters.AddWithValue("@PAY_METHOD", _payMethod.Trim)
                cm.Parameters.AddWithValue("@TAX_CODE", _taxCode.Trim)
                cm.Parameters.AddWithValue("@SALESMAN", _salesman.Trim)
                cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
                cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
                cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
                cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
                cm.Parameters.AddWithValue("@FLAG_1", _flag1.Trim)
                cm.Parameters.AddWithValue("@FLAG_2", _flag2.Trim)
                cm.Parameters.AddWithValue("@ENTRY_BY", _entryBy)
                cm.Parameters.AddWithValue("@ENTRY_DATE", _entryDate)
                cm.Parameters.AddWithValue("@STATUS", _status.ToString)
                cm.ExecuteNonQuery()
            End Using
            ' After the header, each linked ledger line gets this invoice's number and pro-forma
            ' date on the same connection. Rows are matched by journal number and line only.
            For Each key In _ledgerLines
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandText = "UPDATE velvatix_ARLDG" & _DTB & " SET PROF_INV_NO=@PROF_INV_NO, PROF_INV_DATE=@PROF_INV_DATE WHERE JRNAL_NO=@JRNAL_NO AND JRNAL_LINE=@JRNAL_LINE"
                    cm.Parameters.AddWithValue("@PROF_INV_NO", _proformaNo.Trim)
                    cm.Parameters.AddWithValue("@PROF_INV_DATE", _proformaDate.DBValue)
                    cm.Parameters.AddWithValue("@JRNAL_NO", key.Key)
                    cm.Parameters.AddWithValue("@JRNAL_LINE", key.Value)
                    cm.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Updates reuse the insert, so an old invoice whose row has gone is inserted again.
        DataPortal_Insert()
    End Sub

#End Region

End Class

''' <summary>Invoices built by an import, checked and saved together.</summary>
Public Class SINVList
    Inherits List(Of SINV)

    ''' <summary>
    ''' Every invoice is checked before any is saved; one message lists all invalid ones. Returns
    ''' the saved pro-forma numbers in list order.
    ''' </summary>
    Public Function PostRevision() As List(Of String)
        Dim invalid As New List(Of String)
        ' The first pass only collects messages, so nothing is saved if any invoice is invalid.
        For Each x As SINV In Me
            ' Each message is one line: the pro-forma number, then that invoice's broken rules.
            If Not x.IsValid Then invalid.Add(String.Format("{0}: {1}", x.ProformaNo, x.BrokenRulesCollection.ToString))
        Next
        ' All messages are passed in one call, joined by new lines, before any save.
        If invalid.Count > 0 Then ExceptionThower.Invalid(String.Join(Environment.NewLine, invalid.ToArray))
        Dim saved As New List(Of String)
        For Each x As SINV In Me
            ' The number of the object returned by Save is recorded, and the list keeps the
            ' instances it held. A failing save ends the loop, and the invoices saved before it
            ' stay saved.
            saved.Add(x.Save.ProformaNo)
        Next
        Return saved
    End Function

End Class

End Namespace
