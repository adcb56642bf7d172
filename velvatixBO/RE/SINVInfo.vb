' Holds a read-only snapshot of one sales invoice header row. It is filled once from a
' SafeDataReader, column by column, and then exposed through getters that format the dates and
' turn the flag strings into booleans. The proforma number is the single identity: it backs
' GetIdValue, CompareTo, Code and the document-link reference, so lookups in SINVInfoList match on
' it alone. Instances come only from the two shared factories, either from a reader row during a
' list fetch or as an empty placeholder carrying just a proforma number.
Namespace RE

<Serializable()> _
Public Class SINVInfo
    Inherits Csla.ReadOnlyBase(Of SINVInfo)
    Implements System.IComparable
    Implements velvatix.Helper.IInfo
    Implements IDocLink


#Region " Declarations "

    ''' <summary>
    ''' Identity of the record; every comparison, lookup and document link uses this value, and it
    ''' is the only field an empty placeholder sets.
    ''' </summary>
    Private _proformaNo As String = String.Empty
    ''' <summary>
    ''' SmartDate fields start at their default and are set only by assigning Text in the reader
    ''' constructor, so a placeholder from EmptySINVInfo keeps them at that default.
    ''' </summary>
    Private _proformaDate As SmartDate = Nothing
    Private _invPrefix As String = String.Empty
    Private _invNo As String = String.Empty
    ''' <summary>
    ''' Created eagerly, unlike the dates; its Text is filled from the PERIOD integer column.
    ''' </summary>
    Private _period As SmartPeriod = New SmartPeriod
    Private _invDate As SmartDate = Nothing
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
    Private _entryBy As String = String.Empty
    ''' <summary>
    ''' Kept as the raw integer from ENTRY_DATE rather than converted to a SmartDate like the other
    ''' dates, so callers receive the stored number.
    ''' </summary>
    Private _entryDate As Int32
    ''' <summary>
    ''' Defaults to Proforma; the reader constructor changes it only when the STATUS text equals the
    ''' Issued enum name.
    ''' </summary>
    Private _status As SaleInvStatus = SaleInvStatus.Proforma
    ''' <summary>
    ''' Raw marker strings; Flag1 and Flag2 treat only "Y" in any case as set. The interface queries
    ''' in SINVInfoList select rows where these columns are empty or null.
    ''' </summary>
    Private _flag1 As String = String.Empty
    Private _flag2 As String = String.Empty

#End Region

#Region " Properties "

    Public ReadOnly Property ProformaNo() As String
        Get
            Return _proformaNo
        End Get
    End Property

    Public ReadOnly Property ProformaDate() As String
        Get
            Return _proformaDate.Date.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public ReadOnly Property InvPrefix() As String
        Get
            Return _invPrefix
        End Get
    End Property

    Public ReadOnly Property InvNo() As String
        Get
            Return _invNo
        End Get
    End Property

    ''' <summary>
    ''' Shown as a four-digit year, a dash and the abbreviated month name, so the month text depends
    ''' on the current culture.
    ''' </summary>
    Public ReadOnly Property Period() As String
        Get
            Return _period.ToString("yyyy-MMM")
        End Get
    End Property

    Public ReadOnly Property InvDate() As String
        Get
            Return _invDate.Date.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public ReadOnly Property ClientId() As String
        Get
            Return _clientId
        End Get
    End Property

    Public ReadOnly Property PurchName() As String
        Get
            Return _purchName
        End Get
    End Property

    Public ReadOnly Property ClientName() As String
        Get
            Return _clientName
        End Get
    End Property

    Public ReadOnly Property Address() As String
        Get
            Return _address
        End Get
    End Property

    Public ReadOnly Property BankCode() As String
        Get
            Return _bankCode
        End Get
    End Property

    Public ReadOnly Property BankDetail() As String
        Get
            Return _bankDetail
        End Get
    End Property

    Public ReadOnly Property PayMethod() As String
        Get
            Return _payMethod
        End Get
    End Property

    Public ReadOnly Property TaxCode() As String
        Get
            Return _taxCode
        End Get
    End Property

    Public ReadOnly Property Salesman() As String
        Get
            Return _salesman
        End Get
    End Property

    Public ReadOnly Property ContractId() As String
        Get
            Return _contractId
        End Get
    End Property

    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property

    Public ReadOnly Property ConvRate() As Decimal
        Get
            Return _convRate
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property

    Public ReadOnly Property EntryBy() As String
        Get
            Return _entryBy
        End Get
    End Property

    Public ReadOnly Property EntryDate() As Int32
        Get
            Return _entryDate
        End Get
    End Property

    Public ReadOnly Property Status() As SaleInvStatus
        Get
            Return _status
        End Get
    End Property

    ''' <summary>
    ''' Case-insensitive match on "Y": "y" or "Y" gives True, while "", "N" or any other text gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property Flag1() As Boolean
        Get
            Return _flag1.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property Flag2() As Boolean
        Get
            Return _flag2.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

#End Region

#Region " ID, LookUp, Description"
    '''<summary>Return identifier</summary>
    Protected Overrides Function GetIdValue() As Object

        Return _proformaNo

    End Function
    '''<summary>Compare to BO</summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

        ' Compares against the argument's ToString, so passing the proforma number as a string
        ' works; this uses String.CompareTo, which is culture-sensitive, and 0 means the same
        ' code.
        Return Me._proformaNo.CompareTo(IDObject.ToString)

    End Function

    '''<summary>
    ''' Returns the primary indentifier of the business object.  
    ''' Override with specific Code
    ''' </summary>
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return Me._proformaNo
        End Get

    End Property

    '''<summary>
    ''' Returns a Secondary (Short) Description or the Look Up Description of the business object.  
    ''' Override the specific LookUp Description
    ''' </summary>
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            ' Joins prefix and number with a dash, e.g. prefix "INV" and number "0012" give
            ' "INV-0012"; an empty prefix yields "-0012".
            Return String.Format("{0}-{1}", _invPrefix, _invNo)
        End Get

    End Property

    ''' <summary>Returns the primary Description of the business object</summary>
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _clientName
        End Get

    End Property


#End Region

#Region " Cache Invalidation "

    '''<summary> Invalidate the cache. </summary>
    Public Sub InvalidateCache()

        ' Clears the shared list cache, not this object; the next SINVInfoList.GetSINVInfoList
        ' call reloads every row from the database.
        SINVInfoList.InvalidateCache()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Called by SINVInfoList.DataPortal_Fetch once per row; the reader must already be positioned
    ''' on that row.
    ''' </summary>
    Friend Shared Function GetSINVInfo(ByVal dr As Csla.Data.SafeDataReader) As SINVInfo

        Return New SINVInfo(dr)

    End Function

    '''<summary>
    ''' Returns an empty SINVInfo containing the pProformaNo as characteristic (and only this).
    ''' </summary>
    Friend Shared Function EmptySINVInfo(Optional ByVal pProformaNo As String = "") As SINVInfo

        ' Only the identity is set; every other field keeps its initializer, so the strings are
        ' empty and Status is Proforma.
        Dim ret As New SINVInfo
        With ret
            ._proformaNo = pProformaNo
        End With

        Return ret

    End Function

    Private Sub New(ByVal dr As Csla.Data.SafeDataReader)

        With dr
            ' Code-like columns use Trim, while names, invoice numbers, notes and ENTRY_BY use
            ' TrimEnd, which keeps any leading spaces.
            _proformaNo = .GetString("PROFORMA_NO").Trim
            ' Dates and the period are read as integers and handed to SmartDate or SmartPeriod in
            ' text form.
            _proformaDate.Text = CStr(.GetInt32("PROFORMA_DATE"))
            _invPrefix = .GetString("INV_PREFIX").TrimEnd
            _invNo = .GetString("INV_NO").TrimEnd
            _period.Text = CStr(.GetInt32("PERIOD"))
            _invDate.Text = CStr(.GetInt32("INV_DATE"))
            _clientId = .GetString("CLIENT_ID").Trim
            _purchName = .GetString("PURCH_NAME").TrimEnd
            _clientName = .GetString("CLIENT_NAME").TrimEnd
            _address = .GetString("ADDRESS").Trim
            _bankCode = .GetString("BANK_CODE").Trim
            _bankDetail = .GetString("BANK_DETAIL").Trim
            _payMethod = .GetString("PAY_METHOD").Trim
            _taxCode = .GetString("TAX_CODE").Trim
            _salesman = .GetString("SALESMAN").Trim
            _contractId = .GetString("CONTRACT_ID").Trim
            _convCode = .GetString("CONV_CODE").Trim
            _convRate = .GetDecimal("CONV_RATE")
            _notes = .GetString("NOTES").TrimEnd
            _entryBy = .GetString("ENTRY_BY").TrimEnd
            _entryDate = .GetInt32("ENTRY_DATE")
            ' Only text equal to the Issued enum name maps to Issued; any other value, including
            ' an empty column, falls back to Proforma.
            Select Case .GetString("STATUS").TrimEnd
                Case SaleInvStatus.Issued.ToString
                    _status = SaleInvStatus.Issued
                Case Else
                    _status = SaleInvStatus.Proforma     'Default
            End Select
            _flag1 = .GetString("FLAG_1").Trim
            _flag2 = .GetString("FLAG_2").Trim
        End With

    End Sub

    ''' <summary>
    ''' Private, so instances come only from GetSINVInfo or EmptySINVInfo.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

    ''' <summary>
    ''' The document link reuses the proforma number as its reference with the fixed type "SINV",
    ''' matching Code.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return _proformaNo
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "SINV"
    End Function
End Class


End Namespace
