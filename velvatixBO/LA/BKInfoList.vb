Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace LA
''' <summary>A bank account (one SSRFBKA row), identified as "code:sequence" like BK.</summary>
<Serializable()> _
Public Class BKInfo
    Inherits ReadOnlyBase(Of BKInfo)
    Implements IInfo

    ''' <summary>
    ''' Text fields start empty, so an EmptyBKInfo placeholder returns empty strings, not Nothing,
    ''' from its text properties.
    ''' </summary>
    Private _bankCode As String = String.Empty
    Private _bankSequence As String = String.Empty
    Private _lookup As String = String.Empty
    Private _bank As String = String.Empty
    Private _branch As String = String.Empty
    Private _sortCode As String = String.Empty
    Private _accName As String = String.Empty
    Private _accNum As String = String.Empty
    ''' <summary>
    ''' Not trimmed like the text columns; it is zero on a placeholder.
    ''' </summary>
    Private _transLimit As Decimal
    Private _transRef As String = String.Empty
    Private _firstPayment As String = String.Empty
    Private _comments As String = String.Empty
    Private _addressCode As String = String.Empty

    ''' <summary>
    ''' Holds the bank code without the sequence, so two accounts under one code report the same
    ''' Code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _bankCode
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    ''' <summary>
    ''' The bank name doubles as the description shown through IInfo.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _bank
        End Get
    End Property
    Public ReadOnly Property Bank() As String
        Get
            Return _bank
        End Get
    End Property
    Public ReadOnly Property Branch() As String
        Get
            Return _branch
        End Get
    End Property
    Public ReadOnly Property SortCode() As String
        Get
            Return _sortCode
        End Get
    End Property
    Public ReadOnly Property AccName() As String
        Get
            Return _accName
        End Get
    End Property
    Public ReadOnly Property AccNum() As String
        Get
            Return _accNum
        End Get
    End Property
    Public ReadOnly Property TransLimit() As Decimal
        Get
            Return _transLimit
        End Get
    End Property
    Public ReadOnly Property TransRef() As String
        Get
            Return _transRef
        End Get
    End Property
    Public ReadOnly Property FirstPayment() As String
        Get
            Return _firstPayment
        End Get
    End Property
    Public ReadOnly Property Comments() As String
        Get
            Return _comments
        End Get
    End Property
    Public ReadOnly Property AddressCode() As String
        Get
            Return _addressCode
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        ' Code 01 with sequence 2 gives 01:2; ContainsCode and GetBKInfo build ids in this same
        ' format and compare them with each item's ToString, so all three must change together.
        Return String.Format("{0}:{1}", _bankCode, _bankSequence)
    End Function

    Friend Shared Function EmptyBKInfo(ByVal bankCode As String, ByVal bankSequence As String) As BKInfo
        ' Nothing for either part becomes empty, so the placeholder's id is never built from
        ' Nothing; all other fields keep their defaults.
        Return New BKInfo With {._bankCode = If(bankCode, String.Empty), ._bankSequence = If(bankSequence, String.Empty)}
    End Function

    Friend Shared Function GetBKInfo(ByVal dr As SafeDataReader) As BKInfo
        Dim info As New BKInfo
        ' Every text column is trimmed, so a padded value such as "01  " still matches an id built
        ' from "01".
        info._bankCode = dr.GetString("BANK_CODE").Trim
        info._bankSequence = dr.GetString("BANK_SEQUENCE").Trim
        info._lookup = dr.GetString("LOOKUP").Trim
        info._bank = dr.GetString("BANK").Trim
        info._branch = dr.GetString("BRANCH").Trim
        info._sortCode = dr.GetString("SORT_CODE").Trim
        info._accName = dr.GetString("ACC_NAME").Trim
        info._accNum = dr.GetString("ACC_NUM").Trim
        info._transLimit = dr.GetDecimal("TRANS_LIMIT")
        info._transRef = dr.GetString("TRANS_REF").Trim
        info._firstPayment = dr.GetString("FIRST_PAYMENT").Trim
        info._comments = dr.GetString("COMMENTS").Trim
        info._addressCode = dr.GetString("ADDRESS_CODE").Trim
        Return info
    End Function

    Private Sub New()
    End Sub
End Class

''' <summary>Bank accounts of the current business entity, cached until the entity changes or
''' InvalidateCache is called.</summary>
<Serializable()> _
Public Class BKInfoList
    Inherits ReadOnlyListBase(Of BKInfoList, BKInfo)

    ''' <summary>
    ''' Shared by all instances: one cached list, the business entity code it was loaded for, and
    ''' the lock used while reloading.
    ''' </summary>
    Private Shared _list As BKInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetBKInfoList() As BKInfoList
        ' Reloads when nothing is cached or the current business entity differs from the one the
        ' cache was filled for; otherwise the cached list is returned with no database call.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' DataPortal_Fetch filters on _DTB, so it is updated before the fetch is started.
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of BKInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Only the list is dropped; _DTB stays, and the next GetBKInfoList call reloads because
        ' _list is Nothing.
        _list = Nothing
    End Sub

    ''' <summary>ID is "code:sequence".</summary>
    Public Shared Function ContainsCode(ByVal ID As String) As Boolean
        ' Loads the list first if needed, then scans it; an ID such as "01:2" must match exactly,
        ' including case and spacing.
        Return GetBKInfoList.Any(Function(i) i.ToString = ID)
    End Function

    ''' <summary>The account, or an empty one carrying the key.</summary>
    Public Shared Function GetBKInfo(ByVal bankCode As String, ByVal bankSequence As String) As BKInfo
        Dim id As String = String.Format("{0}:{1}", bankCode, bankSequence)
        ' If returns the placeholder when no item matches, so the result is never Nothing; an
        ' unknown code 99 with sequence 1 gives an empty account whose id is 99:1.
        Return If(GetBKInfoList.FirstOrDefault(Function(i) i.ToString = id), BKInfo.EmptyBKInfo(bankCode, bankSequence))
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List events are silenced and the read-only lock is lifted so Add can fill the list; both
        ' are restored once the reader is done.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                ' Rows come back ordered by bank code, then sequence, and the list keeps that
                ' order because each row is appended in turn.
                cm.CommandText = "SELECT * FROM SSRFBKA WHERE SUN_DB=@SUN_DB ORDER BY BANK_CODE, BANK_SEQUENCE"
                cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(BKInfo.GetBKInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace
