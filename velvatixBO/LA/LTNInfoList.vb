' Reads rows of the entity's velvatix_LOAN_TXN table into read-only LTNInfo items and keeps them
' in a shared LTNInfoList cache tied to the current entity code. Lookups by line id go through a
' dictionary built lazily from that cached list. When the entity code changes, GetLTNInfoList and
' GetLTNDic rebuild the cache; InvalidateCache clears both. The cache also feeds the XML export,
' the report dataset and the validation rule. Per-contract and query-built fetches bypass the
' cache and return separate lists. MiscExtensions adds helpers that turn name and address records
' into multi-line labels.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Extensions
Imports velvatix.Helper.SpcExtensionsV9
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.DataAccess.DataPortalExtensions

Namespace LA
<Serializable()> _
Partial Public Class LTNInfo
    Inherits ReadOnlyBase(Of LTNInfo)
    Implements IComparable, IInfo, ILockable, IDocLink

	''' <summary>
	''' Within this class the fields are only read by the properties below; the one exception is
	''' _lineId, which EmptyLTNInfo sets on a placeholder.
	''' </summary>
	Dim _lineId As Integer
    Dim _ctrNo As String
    Dim _transType As String
    Dim _treference As String
    Dim _transDate As velvatix.Helper.SmartDate
    Dim _interestPrd As Integer
    Dim _interestDate As velvatix.Helper.SmartDate
    Dim _payDate As velvatix.Helper.SmartDate
    Dim _descriptn As String
    Dim _transAmount As velvatix.Helper.SmartFloat
    Dim _convCode As String
    Dim _convRate As Decimal
    Dim _amount As velvatix.Helper.SmartFloat
    Dim _interest As Decimal
    Dim _txnStatus As String
    Dim _interfaced As String
    Dim _nclt0 As String
    Dim _nclt1 As String
    Dim _nclt2 As String
    Dim _nclt3 As String
    Dim _nclt4 As String
    Dim _nclt5 As String
    Dim _nclt6 As String
    Dim _nclt7 As String
    Dim _nclt8 As String
    Dim _nclt9 As String
    Dim _extDesc1 As String
    Dim _extDesc2 As String
    Dim _extDesc3 As String
    Dim _extDesc4 As String
    Dim _extDesc5 As String
    Dim _extDate1 As velvatix.Helper.SmartDate
    Dim _extDate2 As velvatix.Helper.SmartDate
    Dim _extDate3 As velvatix.Helper.SmartDate
    Dim _extDate4 As velvatix.Helper.SmartDate
    Dim _extDate5 As velvatix.Helper.SmartDate
    Dim _value1 As velvatix.Helper.SmartFloat
    Dim _value2 As velvatix.Helper.SmartFloat
    Dim _value3 As velvatix.Helper.SmartFloat
    Dim _value4 As velvatix.Helper.SmartFloat
    Dim _value5 As velvatix.Helper.SmartFloat
    Dim _entryBy As String
    Dim _entryDate As velvatix.Helper.SmartDate
    
#Region "Property"
    Public ReadOnly Property LineId() As Integer
        Get
            Return _lineId
        End Get
    End Property
    Public ReadOnly Property CtrNo() As String
        Get
            Return _ctrNo
        End Get
    End Property
    Public ReadOnly Property TransType() As String
        Get
            Return _transType
        End Get
    End Property
    Public ReadOnly Property Treference() As String
        Get
            Return _treference
        End Get
    End Property
    ''' <summary>
    ''' Each date property returns text in yyyy-MM-dd form rather than the SmartDate itself. Because
    ''' the text is fixed-width year-month-day, comparing it as a string keeps chronological order.
    ''' </summary>
    Public ReadOnly Property TransDate() As String
        Get
            Return _transDate.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property InterestPrd() As Integer
        Get
            Return _interestPrd
        End Get
    End Property
    Public ReadOnly Property InterestDate() As String
        Get
            Return _interestDate.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property PayDate() As String
        Get
            Return _payDate.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property
    ''' <summary>
    ''' TransAmount is rounded by RoundOA using this row's own ConvCode. Amount uses RoundBA and the
    ''' Value properties use RoundBV, while _convRate and _interest are returned unrounded.
    ''' </summary>
    Public ReadOnly Property TransAmount() As Decimal
        Get
            Return _transAmount.Float.RoundOA(ConvCode)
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
    Public ReadOnly Property Amount() As Decimal
        Get
            Return _amount.Float.RoundBA
        End Get
    End Property
    Public ReadOnly Property Interest() As Decimal
        Get
            Return _interest
        End Get
    End Property
    Public ReadOnly Property TxnStatus() As String
        Get
            Return _txnStatus
        End Get
    End Property
    Public ReadOnly Property Interfaced() As String
        Get
            Return _interfaced
        End Get
    End Property
    Public ReadOnly Property Nclt0() As String
        Get
            Return _nclt0
        End Get
    End Property
    Public ReadOnly Property Nclt1() As String
        Get
            Return _nclt1
        End Get
    End Property
    Public ReadOnly Property Nclt2() As String
        Get
            Return _nclt2
        End Get
    End Property
    Public ReadOnly Property Nclt3() As String
        Get
            Return _nclt3
        End Get
    End Property
    Public ReadOnly Property Nclt4() As String
        Get
            Return _nclt4
        End Get
    End Property
    Public ReadOnly Property Nclt5() As String
        Get
            Return _nclt5
        End Get
    End Property
    Public ReadOnly Property Nclt6() As String
        Get
            Return _nclt6
        End Get
    End Property
    Public ReadOnly Property Nclt7() As String
        Get
            Return _nclt7
        End Get
    End Property
    Public ReadOnly Property Nclt8() As String
        Get
            Return _nclt8
        End Get
    End Property
    Public ReadOnly Property Nclt9() As String
        Get
            Return _nclt9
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
    Public ReadOnly Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
    End Property
    Public ReadOnly Property ExtDesc5() As String
        Get
            Return _extDesc5
        End Get
    End Property
    Public ReadOnly Property ExtDate1() As String
        Get
            Return _extDate1.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property ExtDate2() As String
        Get
            Return _extDate2.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property ExtDate3() As String
        Get
            Return _extDate3.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property ExtDate4() As String
        Get
            Return _extDate4.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property ExtDate5() As String
        Get
            Return _extDate5.ToString("yyyy-MM-dd")
        End Get
    End Property
    ''' <summary>
    ''' Value1 to Value5 all go through the same RoundBV rounding as each other.
    ''' </summary>
    Public ReadOnly Property Value1() As Decimal
        Get
            Return _value1.Float.RoundBV
        End Get
    End Property
    Public ReadOnly Property Value2() As Decimal
        Get
            Return _value2.Float.RoundBV
        End Get
    End Property
    Public ReadOnly Property Value3() As Decimal
        Get
            Return _value3.Float.RoundBV
        End Get
    End Property
    Public ReadOnly Property Value4() As Decimal
        Get
            Return _value4.Float.RoundBV
        End Get
    End Property
    Public ReadOnly Property Value5() As Decimal
        Get
            Return _value5.Float.RoundBV
        End Get
    End Property
    Public ReadOnly Property EntryBy() As String
        Get
            Return _entryBy
        End Get
    End Property
    Public ReadOnly Property EntryDate() As String
        Get
            Return _entryDate.ToString("yyyy-MM-dd")
        End Get
    End Property
#End Region

    #Region "Interfaces"
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0:00000000}", _lineId)
    End Function
    ''' <summary>
    ''' The argument goes through ToString and then ToInteger, so either another LTNInfo (whose
    ''' ToString gives "00000042", read as 42) or a plain code string compares by numeric line id.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sIDObject As String = IDObject.ToString
        Dim IDObjectId As Integer = sIDObject.ToInteger
        If _lineId < IDObjectId Then Return -1
        If _lineId > IDObjectId Then Return 1
        Return 0
    End Function
    ''' <summary>
    ''' Code is the unpadded line id, such as "42". The lookup dictionary is keyed by this form, so
    ''' lookups must not pass the eight-digit padded id.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return CStr(_lineId)
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _ctrNo
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property
    ''' <summary>
    ''' Clears the shared cache for every item and list, not just the list this item came from.
    ''' </summary>
    Public Sub InvalidateCache()
        LTNInfoList.InvalidateCache()
    End Sub
    #End Region
    #Region "Factory"
    Friend Shared Function GetLTNInfo(ByVal dr As SafeDataReader) As LTNInfo
        Return New LTNInfo(dr)
    End Function
    ''' <summary>
    ''' Builds a placeholder whose only set field is the line id; every other field keeps its
    ''' default. The default "0" gives line id 0.
    ''' </summary>
    Friend Shared Function EmptyLTNInfo(Optional ByVal pLineId As String = "0") As LTNInfo
        Dim r As New LTNInfo
        With r
            ._lineId = pLineId.ToInteger
        End With
        Return r
    End Function

    #End Region
    #Region "ILockable"
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        ' The status and interface checks come first, so a LOCKED or interfaced row stays locked
        ' even for the user who entered it.
        If Me.TxnStatus.MatchesRegExp("LOCKED", True) OrElse Me.Interfaced.MatchesRegExp("Y", True) Then Return True
        ' If neither flag is set, the row is open to its entry user or to holders of the
        ' amend-other-user permission, and locked for everyone else. For example, a row entered by
        ' user A with status OPEN is unlocked for A but locked for a user B who lacks the
        ' permission.
        If velvatix.Helper.Context.velvatixContext.CurrentUserCode.Equals(_entryBy) OrElse velvatix.UsrMan.Permission.isPermited("velvatix.BO.LA.LTN.AmendTransOfOtherUser") Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Returns the entry user whether or not the row is currently locked.
    ''' </summary>
    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        Return Me._entryBy
    End Function
    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return String.Format(SatResourceProxy.ResStr("Transaction '{0}' has been locked or marked as interfaced"), _lineId)
    End Function
    ''' <summary>
    ''' These three members return fixed values without touching any lock state.
    ''' </summary>
    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return False
    End Function
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        Return True
    End Function
    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        Return True
    End Function
    #End Region
    #Region "check opentime before editing"
    Public Sub CheckOpenTimeBeforeEditing()
        CheckOpenDateBeforeEditing()
    End Sub
    ''' <summary>
    ''' Passes the transaction date's text to a business-rule stop when LDInfo.ContainsValidDate
    ''' rejects _transDate; an accepted date does nothing.
    ''' </summary>
    Private Sub CheckOpenDateBeforeEditing()
        If Not LDInfo.ContainsValidDate(Me._transDate) Then
            ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("Date {0} is not in the range of open date"), Me._transDate.Text))
        End If
    End Sub
    #End Region
    ''' <summary>
    ''' The reference joins the type part from IDocLink_Get_TransType, a "#", and _treference, so a
    ''' treference of R gives "&lt;type part&gt;#R".
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", IDocLink_Get_TransType, _treference)
    End Function

    Public Function IDocLink_Get_TransType() As String Implements IDocLink.Get_TransType
        Return Me.GetType.ToClassSchemaName.Leaf
    End Function
End Class
	
''' <summary>
''' Only one cached list is kept, shared across threads and tied to the entity code held in _DTB.
''' Fetches made by script return separate lists that are never cached.
''' </summary>
<Serializable()> _
Public Class LTNInfoList
    Inherits Csla.ReadOnlyListBase(Of LTNInfoList, LTNInfo)
    Implements velvatix.BO.IQueryWorkSheet
    
#Region "Business Methods"
    ''' <summary>
    ''' Walks the cached list and keeps rows whose line id lies in the inclusive range, so From "10"
    ''' and To "20" keep ids 10 through 20. Each kept row is reloaded as a full LTN through its
    ''' padded id, and ObjectAdapter adds it to dt as a row. The return value is the number of rows
    ''' written; an empty range writes a file with no rows and returns 0.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(LTN).ToString)
        Dim adapter As New ObjectAdapter
        Dim LTNInfo As LTNInfo
        For Each LTNInfo In GetLTNInfoList()
            If LTNInfo.LineId < Code_From.ToInteger OrElse LTNInfo.LineId > Code_To.ToInteger Then Continue For
            adapter.Fill(dt, LTN.GetBO(LTNInfo.ToString))
        Next
        ' These removals drop CSLA state columns from the export. Any exception ends the Try
        ' block, so the removals after a failing one are skipped, and nothing is reported.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        ' Mapping every column as an attribute writes each row as a single XML element carrying
        ' its values as attributes.
        For Each col As DataColumn In dt.Columns
            col.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function
	
    ''' <summary>
    ''' Returns all rows. Client app can shred the list object to a 
    ''' list of Data Tables by using ObjectShredder class. 
    ''' </summary>
    ''' <returns>List of Data Tables holding the LTNInfo objects</returns>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clearing the cache first makes the report read current database rows instead of a stale
        ' cached list.
        InvalidateCache()
        Dim list As List(Of LTNInfo) = GetLTNInfoList.ToList
        Dim shredder As New ObjectShredder(Of LTNInfo)()
        Dim ListOfDTs As New List(Of DataTable)
        ' The returned list always holds exactly one table, shredded from all cached rows.
        ListOfDTs.Add(shredder.Shred(list, Nothing, LoadOption.OverwriteChanges))
        Return ListOfDTs
    End Function
#End Region 'Business Methods
    #Region "Factory Methods"

    ''' <summary>
    ''' Creating an instance while no list is cached sets the shared _DTB to the current entity code,
    ''' and the cache checks compare against that value.
    ''' </summary>
    Private Sub New()
        ' Fetches made by script also run this constructor, so a script fetch made before any list
        ' is cached sets _DTB as well.
        If _list Is Nothing Then _DTB = Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Never returns Nothing. An unknown id yields the placeholder from EmptyLTNInfo, which has
    ''' only its line id set.
    ''' </summary>
    Public Shared Function GetLTNInfo(ByVal pLineId As String) As LTNInfo
        Dim item As LTNInfo = LTNInfo.EmptyLTNInfo(pLineId)
        LTNInfoList.ContainsCode(pLineId, item)
        Return item
    End Function
    ''' <summary>
    ''' For an unknown id, this returns the placeholder's unset description, which is Nothing.
    ''' </summary>
    Public Shared Function GetDescription(ByVal pLineId As String) As String
        Return GetLTNInfo(pLineId).Description
    End Function
    ''' <summary>
    ''' Returns an empty list that does not come from the cache or the database.
    ''' </summary>
    Public Shared Function EmptyLTNInfoList() As LTNInfoList
        Return New LTNInfoList()
    End Function

    Public Shared Function GetLTNInfoList() As LTNInfoList
        ' The list is reloaded when nothing is cached or the current entity code differs from
        ' _DTB. Or evaluates both sides, and the entity code is read again inside the lock.
        If _list Is Nothing Or Not _DTB = Helper.Context.velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = Helper.Context.velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of LTNInfoList)(New FilterCriteria())
                ' Clearing _ltnDic makes the next lookup rebuild the dictionary from the newly
                ' fetched list.
                _ltnDic = Nothing
            End SyncLock
        End If
        Return _list
    End Function
    ''' <summary>
    ''' Turns the dictionary of conditions into SQL through QDFactory and fetches an uncached list.
    ''' </summary>
    Public Shared Function GetLTNInfoListByDic(ByVal dic As Generic.Dictionary(Of String, String)) As LTNInfoList
        Dim qDef As QD = QDFactory.BuildLTNQByDic(dic)
        Dim Script As String = qDef.BuildSQL("", "")
        Return GetLTNInfoListByScript(Script)
    End Function
    Public Shared Function GetLTNInfoListByContract(ByVal CtrNo As String) As LTNInfoList
        ' XElement is used only to join text: each Add appends a text node, and Value returns all
        ' of them concatenated.
        Dim xElem As New XElement("Script")
        xElem.Add("SELECT * FROM velvatix_LOAN_TXN")
        ' The entity code is appended directly to the table name, so each entity reads its own
        ' table: code "01" gives "SELECT * FROM velvatix_LOAN_TXN01 WHERE CTR_NO='...'".
        xElem.Add(Helper.Context.velvatixContext.CurrentBECode)
        xElem.Add(" WHERE CTR_NO='")
        ' Doubling single quotes keeps the contract number inside the SQL literal, so O'Neil
        ' becomes O''Neil. A Nothing contract number becomes an empty string, which matches rows
        ' with an empty CTR_NO.
        xElem.Add(If(CtrNo, String.Empty).Replace("'", "''"))
        xElem.Add("'")
        Dim Script As String = xElem.Value.Trim
        Return GetLTNInfoListByScript(Script)
    End Function
    ''' <summary>
    ''' A script that is empty after trimming falls through to the full-table branch of
    ''' DataPortal_Fetch, which uses _DTB.
    ''' </summary>
    Private Shared Function GetLTNInfoListByScript(ByVal Script As String) As LTNInfoList
        Dim retList As LTNInfoList
        Dim crit As New FilterCriteria
        crit._sqlText = Script.Trim
        retList = Csla.DataPortal.Fetch(Of LTNInfoList)(crit)
        Return retList
    End Function

    ''' <summary>
    ''' Both fields must be cleared together, since GetLTNDic rebuilds only when _ltnDic is Nothing
    ''' or the entity code has changed.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
        _ltnDic = Nothing
    End Sub
    ''' <summary>
    ''' On a hit, RetInfo becomes the cached item and the result is True. Otherwise RetInfo stays
    ''' the placeholder, and the function ends without a Return, giving the default False.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pLineId As String, Optional ByRef RetInfo As LTNInfo = Nothing) As Boolean
        RetInfo = LTNInfo.EmptyLTNInfo(pLineId)
        If GetLTNDic.ContainsKey(pLineId) Then
            RetInfo = GetLTNDic.Item(pLineId)
            Return True
        End If
    End Function
    ''' <summary>
    ''' A validation rule that reads the named property by late binding and treats an empty value as
    ''' valid. An unknown code fills e.Description from the NOSUCHITEM resource with "LTN" and the
    ''' code, then fails.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim TargetCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(TargetCode) Then Return True
        If LTNInfoList.ContainsCode(TargetCode) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("LTN"), TargetCode)
        Return False
    End Function
    #End Region
    #Region "Criteria"
    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' An empty _sqlText selects the whole entity table in DataPortal_Fetch; any other value
        ''' runs as the command text.
        ''' </summary>
        Friend _sqlText As String = String.Empty

        Public Sub New()
        End Sub

    End Class
    #End Region
    #Region "Data Access Portal"
    Private Sub DataPortal_Fetch(ByVal criteria As LTNInfoList.FilterCriteria)
        ' List-changed events stay off and the list is opened for adding while rows are read. Both
        ' settings are restored only after a load that completes.
        RaiseListChangedEvents = False
        IsReadOnly = False
        If Not String.IsNullOrEmpty(criteria._sqlText) Then
            Using cn As New SqlConnection(Helper.Database.LanletecConnection)
                cn.Open()
                Using cm As SqlCommand = cn.CreateSQLCommand()
                    cm.CommandText = criteria._sqlText
                    Using dr As New SafeDataReader(cm.ExecuteReader())
                        While dr.Read()
                            Dim item As LTNInfo = LTNInfo.GetLTNInfo(dr)
                            Me.Add(item)
                        End While
                    End Using
                End Using
            End Using
        Else
            Using cn As New SqlConnection(Helper.Database.LanletecConnection)
                cn.Open()
                Using cm As SqlCommand = cn.CreateSQLCommand()
                    Dim script As New XElement("Script")
                    script.Add("SELECT * FROM velvatix_LOAN_TXN")
                    ' The table suffix comes from _DTB, which GetLTNInfoList or the constructor
                    ' set before this fetch runs.
                    script.Add(_DTB)
                    cm.CommandText = script.Value.Trim()
                    Using dr As New SafeDataReader(cm.ExecuteReader())
                        While dr.Read()
                            Dim item As LTNInfo = LTNInfo.GetLTNInfo(dr)
                            Me.Add(item)
                        End While
                    End Using
                End Using
            End Using
        End If
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
    #End Region
    #Region "Data Objects"
    Private Shared _list As LTNInfoList
    Private Shared _lockObj As New Object
    Private Shared _DTB As String = String.Empty
    Private Shared _ltnDic As Generic.Dictionary(Of String, LTNInfo)
    ''' <summary>
    ''' The dictionary is keyed by each item's Code. Dictionary.Add raises an ArgumentException if
    ''' two rows share a line id, and the rebuild condition matches the one in GetLTNInfoList.
    ''' </summary>
    Private Shared Function GetLTNDic() As Generic.Dictionary(Of String, LTNInfo)
        If _ltnDic Is Nothing OrElse Not _DTB = Helper.Context.velvatixContext.CurrentBECode Then
            _ltnDic = New Generic.Dictionary(Of String, LTNInfo)
            For Each item As LTNInfo In GetLTNInfoList()
                _ltnDic.Add(item.Code, item)
            Next
        End If
        Return _ltnDic
    End Function
    #End Region
    
#Region "Implementation of IQueryWorkSheet"
	''' <summary>
	''' Names the editable LTN type that the worksheet works on.
	''' </summary>
	Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
		Return GetType(LTN).ToString
	End Function
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        ' The array holds seven entries, including a "|" entry placed between TransferIn and
        ' Document.
        Return New String(6) {"Examine", "Create", "Delete", "TransferIn", "|", "Document", "Lock"}
    End Function

    Public Function IconName() As String Implements velvatix.BO.IQueryWorkSheet.IconName
        Return "LTN"
    End Function
    Public Function ExtendedDescriptn() As String Implements velvatix.BO.IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IsolatedFileName() As String Implements velvatix.BO.IQueryWorkSheet.IsolatedFileName
        Return "LTNList"
    End Function
    Public Function CommandOf(ByVal shortcut As String) As String Implements velvatix.BO.IQueryWorkSheet.CommandOf
        Return Helper.Action.CommandOf(shortcut)
    End Function
    ''' <summary>
    ''' Releases the locks recorded for the LTN class as a whole, using its type name.
    ''' </summary>
    Public Sub UnlockAll() Implements velvatix.BO.IQueryWorkSheet.UnlockAll
        velvatix.BO.LOCK.UnLockClass(GetType(LTN).ToString)
    End Sub
	
	''' <summary>
	''' Returns 0 without doing any other work.
	''' </summary>
	Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements velvatix.BO.IQueryWorkSheet.PostRevision
		Return 0
	End Function
	#End Region
	
End Class

End Namespace
''' <summary>
''' Each label starts from a description, trims trailing whitespace and adds Address2 to Address6 on
''' new lines, skipping lines that are blank after trimming. For example, a description "Name  ",
''' Address2 "1 Road" and a blank Address3 give "Name" and "1 Road" on two lines.
''' </summary>
Module MiscExtensions
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToPrintableLabel(ByVal pCLInfo As velvatix.BO.LA.CLInfo) As String
        If pCLInfo Is Nothing Then Return String.Empty
        ToPrintableLabel = pCLInfo.AdbCodeInfo.Description.TrimEnd
        If Not String.IsNullOrEmpty(pCLInfo.AdbCodeInfo.Address2.Trim) Then ToPrintableLabel &= Environment.NewLine & pCLInfo.AdbCodeInfo.Address2.TrimEnd
        If Not String.IsNullOrEmpty(pCLInfo.AdbCodeInfo.Address3.Trim) Then ToPrintableLabel &= Environment.NewLine & pCLInfo.AdbCodeInfo.Address3.TrimEnd
        If Not String.IsNullOrEmpty(pCLInfo.AdbCodeInfo.Address4.Trim) Then ToPrintableLabel &= Environment.NewLine & pCLInfo.AdbCodeInfo.Address4.TrimEnd
        If Not String.IsNullOrEmpty(pCLInfo.AdbCodeInfo.Address5.Trim) Then ToPrintableLabel &= Environment.NewLine & pCLInfo.AdbCodeInfo.Address5.TrimEnd
        If Not String.IsNullOrEmpty(pCLInfo.AdbCodeInfo.Address6.Trim) Then ToPrintableLabel &= Environment.NewLine & pCLInfo.AdbCodeInfo.Address6.TrimEnd
    End Function
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToPrintableLabel(ByVal pNAInfo As velvatix.BO.LA.NAInfo) As String
        If pNAInfo Is Nothing Then Return String.Empty
        ToPrintableLabel = pNAInfo.Description.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address2.Trim) Then ToPrintableLabel &= Environment.NewLine & pNAInfo.Address2.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address3.Trim) Then ToPrintableLabel &= Environment.NewLine & pNAInfo.Address3.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address4.Trim) Then ToPrintableLabel &= Environment.NewLine & pNAInfo.Address4.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address5.Trim) Then ToPrintableLabel &= Environment.NewLine & pNAInfo.Address5.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address6.Trim) Then ToPrintableLabel &= Environment.NewLine & pNAInfo.Address6.TrimEnd
    End Function
    ''' <summary>
    ''' Unlike ToPrintableLabel, this leaves out the description. If Address2 is blank, the first
    ''' kept address line is prefixed with a newline, so a blank Address2 with Address3 "X" gives a
    ''' newline followed by "X".
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToAddressLabel(ByVal pNAInfo As velvatix.BO.LA.NAInfo) As String
        If pNAInfo Is Nothing Then Return String.Empty
        ToAddressLabel = String.Empty
        If Not String.IsNullOrEmpty(pNAInfo.Address2.Trim) Then ToAddressLabel &= pNAInfo.Address2.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address3.Trim) Then ToAddressLabel &= Environment.NewLine & pNAInfo.Address3.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address4.Trim) Then ToAddressLabel &= Environment.NewLine & pNAInfo.Address4.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address5.Trim) Then ToAddressLabel &= Environment.NewLine & pNAInfo.Address5.TrimEnd
        If Not String.IsNullOrEmpty(pNAInfo.Address6.Trim) Then ToAddressLabel &= Environment.NewLine & pNAInfo.Address6.TrimEnd
    End Function
End Module
