' Defines an SMS profile record parsed from a packed reference-data row, its cached
' per-business-entity list, and a data view that presents SMS rows as a query worksheet.
' SMDInfoList fetches the profile rows for the current business entity, keeps only those the
' user's data access group may see, and caches them in shared fields until InvalidateCache or a
' change of business entity. Run and Preview on a profile build a parameter dictionary from the
' profile's key-column and mobile-number settings, then process one data row at a time, or a
' single pass with no row when the data is empty. GenerateSMSO builds each message; it saves the
' message only outside preview.
Imports System.Collections.Generic

Imports System.Text.RegularExpressions
Imports System.Xml.Linq


Imports System.Linq
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.BusinessRules
Imports velvatix.UsrMan

Namespace SMS
    <Serializable()> _
    Partial Public Class SMDInfo
        Inherits ReadOnlyBase(Of SMDInfo)
        Implements IComparable, IInfo

#Region " Structure"
        ''' <summary>
        ''' Profile key, taken from the row's KEY_FIELDS with surrounding spaces trimmed; it is also
        ''' the CSLA identity and the sort and search key.
        ''' </summary>
        Private _code As String = String.Empty
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _code
            End Get
        End Property
        Private _descriptn As String = String.Empty
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property

        Private _qdId As String = String.Empty
        Public ReadOnly Property QdId As String
            Get
                Return _qdId
            End Get
        End Property
        Private _dataRange As String = String.Empty
        Public ReadOnly Property DataRange As String
            Get
                Return _dataRange
            End Get
        End Property
        Private _qd As QD = Nothing
        ''' <summary>
        ''' Loads the linked QD lazily and caches it in _qd. It reloads when the cached object has
        ''' an empty QdId. Any exception during loading clears the cache and returns Nothing, so the
        ''' next call tries again.
        ''' </summary>
        Public Function LinkedQD() As QD
            Try
                If _qd Is Nothing OrElse String.IsNullOrEmpty(_qd.QdId) Then
                    _qd = QD.GetQD(_qdId)
                End If
            Catch ex As Exception
                _qd = Nothing
            End Try
            Return _qd
        End Function
        ''' <summary>
        ''' Saves only a QD that LinkedQD has already loaded and that reports itself savable. Errors
        ''' are logged, not raised, so callers cannot tell whether the save happened.
        ''' </summary>
        Public Sub SaveCriteria()
            Try
                If Not _qd Is Nothing AndAlso _qd.IsSavable Then
                    _qd.Save()
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub
        Private _template As String = String.Empty
        Public ReadOnly Property Template As String
            Get
                Return _template
            End Get
        End Property

        Private _dag As String = String.Empty
        Public ReadOnly Property DataAccessGroup As String
            Get
                Return _dag
            End Get
        End Property

        Private _noApproval As String = String.Empty
        ''' <summary>
        ''' Only the flag "Y", in any case, counts as true. Any other text, including an empty
        ''' string, means messages need approval.
        ''' </summary>
        Public ReadOnly Property NoApproval As Boolean
            Get
                Return _noApproval.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Private _suspend As String = String.Empty
        Public ReadOnly Property Suspend As String
            Get
                Return _suspend
            End Get
        End Property

        ''' <summary>
        ''' Maps the trimmed, upper-cased suspend flag to an after-SMS status: " s " becomes "S",
        ''' which gives Suspended; "C" gives Closed; anything else, blank included, gives Default.
        ''' Every Run overload checks this value before it sends.
        ''' </summary>
        Public ReadOnly Property Status() As Byte
            Get
                Dim lsRSP As String = _suspend.Trim.ToUpper
                Select Case lsRSP
                    Case "S"
                        Return SMSLogActions.enuAfterSMSStatus.Suspended
                    Case "C"
                        Return SMSLogActions.enuAfterSMSStatus.Closed
                    Case Else
                        Return SMSLogActions.enuAfterSMSStatus.Default
                End Select
            End Get
        End Property

        Private _mobileNo As String = String.Empty
        Public ReadOnly Property MobileNo As String
            Get
                Return _mobileNo
            End Get
        End Property
        Private _keyCols As String = String.Empty
        Public ReadOnly Property KeyCols As String
            Get
                Return _keyCols
            End Get
        End Property
        Private _attachmentType As String = String.Empty
        Public ReadOnly Property AttachmentType As String
            Get
                Return _attachmentType
            End Get
        End Property
#End Region

#Region " Base Implementation "
        Protected Overrides Function GetIdValue() As Object
            Return _code
        End Function
        ''' <summary>
        ''' Compares the trimmed code with the trimmed text of the argument using VB string
        ''' comparison, so "A1" equals " A1 ". ContainsCode relies on this to match codes. A Nothing
        ''' argument fails on ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim CompareToObject As String = IDObject.ToString
            Dim ss As String = CompareToObject.Trim
            If _code.Trim < ss Then
                Return -1
            ElseIf _code.Trim > ss Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

        ''' <summary>
        ''' Lookup text for IInfo is the linked query id, not the data access group stored in the
        ''' LOOKUP column.
        ''' </summary>
        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return _qdId
            End Get
        End Property

        Public Sub InvalidateCache()
            SMDInfoList.InvalidateCache()
        End Sub

#Region " Constructor "
        Friend Shared Function GetSMDInfo(ByVal dr As velvatix_RFMSC) As SMDInfo
            Return New SMDInfo(dr)
        End Function
        ''' <summary>
        ''' Builds a profile with only a code set and every other field empty, so Status is Default
        ''' and NoApproval is false.
        ''' </summary>
        Friend Shared Function EmptySMDInfo(Optional ByVal pCode As String = "") As SMDInfo
            Dim empty As New SMDInfo()
            With empty
                ._code = pCode
            End With
            Return empty
        End Function

        ''' <summary>
        ''' Each setting is read by name from the packed PSM_DATA text through the SMD schema.
        ''' Description and template keep leading spaces (TrimEnd only), while the mobile,
        ''' key-column, approval, suspend and range settings are fully trimmed.
        ''' </summary>
        Private Sub New(ByVal _SMS As velvatix_RFMSC)
            _code = _SMS.KEY_FIELDS.Trim
            Dim lsSMX As String = _SMS.PSM_DATA.TrimEnd()
            _descriptn = ClassSchema(Of SMD).GetSubData("_descriptn", lsSMX).TrimEnd()
            _qdId = ClassSchema(Of SMD).GetSubData("_qdId", _SMS.PSM_DATA).TrimEnd()
            _template = ClassSchema(Of SMD).GetSubData("_template", lsSMX).TrimEnd()

            _mobileNo = ClassSchema(Of SMD).GetSubData("_mobileNo", lsSMX).Trim
            _keyCols = ClassSchema(Of SMD).GetSubData("_keyCols", lsSMX).Trim
            _noApproval = ClassSchema(Of SMD).GetSubData("_noApproval", lsSMX).Trim
            _suspend = ClassSchema(Of SMD).GetSubData("_suspend", lsSMX).Trim
            _dataRange = ClassSchema(Of SMD).GetSubData("_dataRange", lsSMX).Trim
            ' The data access group is read from the row's LOOKUP column; DataPortal_Fetch uses it
            ' to decide visibility.
            _dag = _SMS.LOOKUP.TrimEnd()
        End Sub
        Private Sub New()
        End Sub
#End Region

#Region "Methods"
        Public Function GetMyBodyTemplate() As String
            Return SMTInfoList.GetSMTInfo(Template).Body
        End Function
        ''' <summary>
        ''' Splits the recipient list on commas, drops exact duplicates and skips empty entries,
        ''' then builds one message per remaining recipient. For example, "a,b,a,," yields messages
        ''' for "a" and "b" only. Entries are not trimmed, so "a" and " a" count as different
        ''' recipients.
        ''' </summary>
        Private Function GenerateSMSOs(ByVal pReceipients As String, ByVal Params As Dictionary(Of String, String), Optional ByVal Preview As Boolean = False) As List(Of SMSO)
            Dim arr() As String = pReceipients.Split(","c)
            Dim ret As New List(Of SMSO)
            Dim recList As New List(Of String)
            For Each s As String In arr
                If Not recList.Contains(s) Then
                    recList.Add(s)
                    If Not String.IsNullOrEmpty(s) Then
                        Dim info As SMSO
                        info = GenerateSMSO(s, Params, Preview)
                        If Not info Is Nothing Then ret.Add(info)
                    End If
                End If
            Next
            Return ret
        End Function
        ''' <summary>
        ''' The body is chosen by precedence: a "body" parameter first, then "sms", otherwise the
        ''' profile's template body filled in from Params. The message is pre-approved when
        ''' NoApproval is set. In preview nothing is saved or logged. A save failure is logged, and
        ''' the unsaved message is still returned.
        ''' </summary>
        Private Function GenerateSMSO(ByVal pReceipient As String, ByVal Params As Dictionary(Of String, String), Optional ByVal Preview As Boolean = False) As SMSO
            TextLogger.Debug("Generate sms for receipient {0}", pReceipient)
            TextLogger.Debug("Receipient:", pReceipient)
            TextLogger.Debug(Params)
            Dim ret As SMSO = SMSO.NewSMSO(0)
            ret.MsgType = _code
            ret.Notes = pReceipient
            If Params.ContainsKey("body") Then
                ret.Body = Params("body")
            ElseIf Params.ContainsKey("sms") Then
                ret.Body = Params("sms")
            Else
                ret.Body = Me.GetMyBodyTemplate
                ret.Body = ret.Body.DecorateWithDictionary(Params, True, "")
            End If
            If NoApproval Then
                ret._msgStatus = "Approved"
            Else
                ret._msgStatus = "Generated"
            End If
            ret.Receipient = pReceipient
            TextLogger.Debug("Receipient cell phone:", ret.Receipient)
            TextLogger.Debug("Set status for message {0}:{1}", pReceipient, ret._msgStatus)
            Try
                If Not Preview Then
                    ret.Save()
                    ' The SMS log entry is written only after a successful save, and only when
                    ' GetDictionary or the caller supplied KeyCols.
                    If Params.ContainsKey("KeyCols") Then
                        SMSLog.Log(Code, Params("KeyCols"))
                    End If
                    TextLogger.Debug("{0} has been save", ret.Notes)

                End If
            Catch ex As Exception
                TextLogger.Debug("Sending {0} failed", ret.Notes)
                TextLogger.Log(ex)
            End Try
            TextLogger.Flush()
            Return ret
        End Function

        ''' <summary>
        ''' Accepts either a ready string dictionary or any object that BOFactory converts into one.
        ''' It then runs once with no data row, and any error, including a closed or suspended
        ''' profile, is only logged.
        ''' </summary>
        Public Sub SendSMS(ByVal obj As Object)
            Try
                If TypeOf obj Is Dictionary(Of String, String) Then
                    Dim Params As Dictionary(Of String, String) = DirectCast(obj, Dictionary(Of String, String))
                    Run(Params, CType(Nothing, DataRow))
                Else
                    Dim Params As Dictionary(Of String, String) = BOFactory.Obj2Dictionary(obj)
                    Run(Params, CType(Nothing, DataRow))
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Checks in order: closed, suspended, then blank code; each stops with a business-rule
        ''' error before anything is sent. An empty or missing table still runs once with no row.
        ''' Otherwise each row is run with the same merged dictionary, and every row's result is
        ''' followed by a newline, so two rows give two result lines.
        ''' </summary>
        Public Function Run(ByVal Params As Dictionary(Of String, String), ByVal SMSData As DataTable) As String
            If Status = SMSLogActions.enuAfterSMSStatus.Closed Then ExceptionThower.BusinessRuleStop("SMS Profile {0} has been closed", Me.Code)
            If Status = SMSLogActions.enuAfterSMSStatus.Suspended Then ExceptionThower.BusinessRuleStop("SMS Profile {0} has been suspended", Me.Code)
            If String.IsNullOrEmpty(_code) Then ExceptionThower.BusinessRuleStop("SMS Profile is blank")
            TextLogger.Debug("Sending SMS with parameters below:")
            TextLogger.Debug(Params.DumpToString)
            TextLogger.Debug(SMSData)
            Dim mainDic As Dictionary(Of String, String) = GetDictionary(Params)
            Dim ret As String = String.Empty
            If SMSData Is Nothing OrElse SMSData.Rows.Count = 0 Then
                ret &= Run(mainDic, CType(Nothing, DataRow)) & Environment.NewLine
            Else
                For Each drow As DataRow In SMSData.Rows
                    ret &= Run(mainDic, drow) & Environment.NewLine
                Next
            End If
            Return ret
        End Function
        ''' <summary>
        ''' Same flow as the DataTable overload but over a list of rows; it does not log the row
        ''' data.
        ''' </summary>
        Public Function Run(ByVal Params As Dictionary(Of String, String), ByVal SMSData As List(Of DataRow)) As String
            If Status = SMSLogActions.enuAfterSMSStatus.Closed Then ExceptionThower.BusinessRuleStop("SMS Profile {0} has been closed", Me.Code)
            If Status = SMSLogActions.enuAfterSMSStatus.Suspended Then ExceptionThower.BusinessRuleStop("SMS Profile {0} has been suspended", Me.Code)
            If String.IsNullOrEmpty(_code) Then ExceptionThower.BusinessRuleStop("SMS Profile is blank")
            TextLogger.Debug("Sending SMS with parameters below:")
            TextLogger.Debug(Params.DumpToString)
            Dim mainDic As Dictionary(Of String, String) = GetDictionary(Params)
            Dim ret As String = String.Empty
            If SMSData Is Nothing OrElse SMSData.Count = 0 Then
                ret &= Run(mainDic, CType(Nothing, DataRow)) & Environment.NewLine
            Else
                For Each drow As DataRow In SMSData
                    ret &= Run(mainDic, drow) & Environment.NewLine
                Next
            End If
            Return ret
        End Function
        ''' <summary>
        ''' Resolves the KeyCols and receipient entries, then merges them with the caller's Params.
        ''' A setting starting with "=" is a literal: only the leading "=" is stripped, so "=ORDER"
        ''' gives "ORDER". Otherwise the setting names a parameter: with _keyCols "CUSTNO" and
        ''' Params("CUSTNO") = "C1", KeyCols becomes "C1". With no match, or Params Nothing, the
        ''' entry is left out.
        ''' </summary>
        Private Function GetDictionary(ByVal Params As Dictionary(Of String, String)) As Dictionary(Of String, String)
            Dim Rev As New Dictionary(Of String, String)
            If _keyCols.StartsWith("=") Then
                Rev.Add("KeyCols", Regex.Replace(_keyCols, "^=", String.Empty))
            ElseIf Params IsNot Nothing AndAlso Params.ContainsKey(_keyCols) Then
                Rev.Add("KeyCols", Params(_keyCols))
            End If

            If _mobileNo.StartsWith("=") Then 'receipient come from query
                Rev.Add("receipient", Regex.Replace(_mobileNo, "^=", String.Empty))
            ElseIf Params IsNot Nothing AndAlso Params.ContainsKey(_mobileNo) Then
                Rev.Add("receipient", Params(_mobileNo))
            End If

            Return spcExtensions.Merge(Rev, Params, False)
        End Function
        ''' <summary>
        ''' Runs the profile against its own data source. The dictionary built here only selects
        ''' that source. The nested Run gets Nothing as parameters and builds the dictionary again
        ''' itself.
        ''' </summary>
        Public Function Run() As String
            If Status = SMSLogActions.enuAfterSMSStatus.Closed Then ExceptionThower.BusinessRuleStop("SMS Profile {0} has been closed", Me.Code)
            If Status = SMSLogActions.enuAfterSMSStatus.Suspended Then ExceptionThower.BusinessRuleStop("SMS Profile {0} has been suspended", Me.Code)
            Dim mainDic As Dictionary(Of String, String) = GetDictionary(Nothing)
            Dim lst As SMSList = GetDataSourceTable(mainDic)
            Return Run(Nothing, lst.Table)
        End Function

        ''' <summary>
        ''' Builds preview messages from the profile's data table, one Preview call per row, or a
        ''' single call with no row when the table is empty. Unlike Run, it checks neither status
        ''' nor blank code.
        ''' </summary>
        Public Function Preview() As List(Of SMSO)
            Dim mainDic As Dictionary(Of String, String) = GetDictionary(Nothing)
            Dim dt As DataTable = GetDataTable(mainDic)
            Dim Rets As New List(Of SMSO)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                Dim drList As List(Of SMSO) = Preview(mainDic, Nothing)
                If Not drList Is Nothing Then Rets.AddRange(drList)
            Else
                For Each drow As DataRow In dt.Rows
                    Dim drList As List(Of SMSO) = Preview(mainDic, drow)
                    If Not drList Is Nothing Then
                        Rets.AddRange(Preview(mainDic, drow))
                    End If

                Next
            End If
            Return Rets
        End Function


#End Region
    End Class

    <Serializable()> _
    Public Class SMDInfoList
        Inherits ReadOnlyListBase(Of SMDInfoList, SMDInfo)
        ''' <summary>
        ''' Business entity code that the cached list was loaded for; a different current code makes
        ''' GetSMDInfoList and GetSMSDic reload.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Table tag that selects SMS profile rows in the shared reference-data table.
        ''' </summary>
        Private Const _SUNTB As String = "SMD"

#Region "Utilities"
        ''' <summary>
        ''' Writes every profile whose code falls within the inclusive range From..To, by string
        ''' comparison, to an XML file with all fields as attributes, and returns the number of rows
        ''' written. Full SMD objects are fetched so that all stored fields are exported, not only
        ''' those on SMDInfo.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dt As New DataTable(GetType(SMD).ToString)
            Dim oa As New Csla.Data.ObjectAdapter
            For Each pi As SMDInfo In GetSMDInfoList
                If pi.Code >= Code_From AndAlso pi.Code <= Code_To Then
                    oa.Fill(dt, SMD.GetBO(pi.ToString))
                End If
            Next
            ' Removes CSLA state columns so that only data fields are exported. One Try covers all
            ' removals, so the first failed removal skips the rest without an error, for example
            ' when no profile matched and the table has no columns.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception

            End Try
            For Each c As DataColumn In dt.Columns
                c.ColumnMapping = MappingType.Attribute
            Next
            dt.WriteXml(FileName)
            Return dt.Rows.Count
        End Function
        ''' <summary>
        ''' Clears the cache first so the report reflects current stored data, then shreds the list
        ''' into a single DataTable.
        ''' </summary>
        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            SMDInfoList.InvalidateCache()
            Dim myList As List(Of SMDInfo) = SMDInfoList.GetSMDInfoList.ToList
            Dim shred As New ObjectShredder(Of SMDInfo)
            Dim dsList As New List(Of DataTable)
            dsList.Add(shred.Shred(myList, Nothing, LoadOption.OverwriteChanges))
            Return dsList
        End Function
#End Region
#Region " Factory Methods "
        Private Shared _list As SMDInfoList
        Private Sub New()
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End Sub
        ''' <summary>
        ''' Never returns Nothing: an unknown code yields an empty profile that carries the
        ''' requested code.
        ''' </summary>
        Public Shared Function GetSMDInfo(ByVal pCode As String) As SMDInfo
            Dim catLine As SMDInfo = SMDInfo.EmptySMDInfo(pCode)
            SMDInfoList.ContainsCode(pCode, catLine)
            Return catLine
        End Function
        Public Shared Function GetDescription(ByVal pCode As String) As String
            Return GetSMDInfo(pCode).Description
        End Function
        ''' <summary>
        ''' Loads rows for the current business entity with the SMD tag. Only profiles whose data
        ''' access group passes DAG.CanAccess are added, so the cached list reflects the access of
        ''' the user at fetch time. The list is made writable only while it is filled.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim List As IQueryable(Of velvatix_RFMSC) = From _SMS In ctx.DataContext.velvatix_RFMSCs _
                                           Where _SMS.VELVATIX_DB = _DTB AndAlso _SMS.VELVATIX_TB = _SUNTB
                For Each doc As velvatix_RFMSC In List
                    Dim info As SMDInfo = SMDInfo.GetSMDInfo(doc)
                    If DAG.CanAccess(info.DataAccessGroup) Then
                        Me.Add(info)
                    End If
                Next
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
        Public Shared Function EmptySMDInfoList() As SMDInfoList
            Return New SMDInfoList()
        End Function
        Public Shared Function GetSMDInfoList() As SMDInfoList
            ' Reloads when nothing is cached or the current business entity differs from the one
            ' cached. _DTB is updated before the fetch so that DataPortal_Fetch filters by the new
            ' code.
            If _list Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode Then
                _DTB = Context.velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of SMDInfoList)(New FilterCriteria())
            End If
            Return _list
        End Function
        ''' <summary>
        ''' Clears both the list and the code dictionary so that the next lookup fetches again from
        ''' the database.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _SMSDic = Nothing
        End Sub
#End Region

        Private Shared _SMSDic As Dictionary(Of String, SMDInfo)
        ''' <summary>
        ''' Builds a code-to-profile dictionary from the cached list. Dictionary.Add throws when two
        ''' profiles share a code.
        ''' </summary>
        Private Shared Function GetSMSDic() As Dictionary(Of String, SMDInfo)
            If _SMSDic Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
                Dim SMSList As SMDInfoList = GetSMDInfoList()
                _SMSDic = New Dictionary(Of String, SMDInfo)
                For Each item As SMDInfo In SMSList
                    _SMSDic.Add(item.Code, item)
                Next
            End If
            Return _SMSDic
        End Function

        ''' <summary>
        ''' Finds the first profile whose trimmed code matches, and returns True with it in RetInfo.
        ''' With no match, RetInfo gets an empty profile carrying the key, and the function ends
        ''' without a Return, so it yields False, the default Boolean.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As SMDInfo = Nothing) As Boolean
            Dim key As String = pCode
            Dim RetIF As SMDInfo = SMDInfo.EmptySMDInfo(key)
            For Each found As SMDInfo In GetSMDInfoList.Where(Function(info) info.CompareTo(key) = 0)
                RetInfo = found
                Return True
            Next
            RetInfo = RetIF
        End Function

        ''' <summary>
        ''' Validation rule: reads the named property late-bound through CallByName. A blank value
        ''' passes. An unknown code fails with a localized "no such item" description naming the SMS
        ''' item and the code.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim key As String = CallByName(Target, e.PropertyName, CallType.Get)
            If String.IsNullOrEmpty(key) Then Return True
            If ContainsCode(key) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("SMS"), key)
                Return False
            End If
        End Function

#Region " FilterCriteria "
        ''' <summary>
        ''' Empty criteria class; CSLA's DataPortal uses its type to route a fetch to
        ''' DataPortal_Fetch.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria

        End Class
#End Region
    End Class
    ''' <summary>
    ''' DataView over a table of SMS data rows, exposed as a query worksheet that offers Preview and
    ''' Run commands and has no posting or locking behaviour.
    ''' </summary>
    Public Class SMSList
        Inherits DataView
        Implements IQueryWorkSheet
        Sub New(ByVal dt As DataTable)
            Table = dt
        End Sub

        ''' <summary>
        ''' Shortcut resolution is delegated entirely to Action.CommandOf.
        ''' </summary>
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return Action.CommandOf(shortcut)
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "Mail"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "SMSList"
        End Function

        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return New String() {"Preview", "Run"}
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return GetType(SMSList).ToString
        End Function

        ''' <summary>
        ''' Posting has no effect for this worksheet; it always returns 0.
        ''' </summary>
        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Return 0
        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

        End Sub
    End Class
End Namespace
