' Holds budget records from velvatix_WBI_BUDGET as read-only BIVInfo objects and keeps a shared
' cached BIVInfoList of the default budget rows for the current BE code and site. DataPortal_Fetch
' runs either the default query or a caller-supplied SQL text and builds each item from the
' reader; the list getters then copy WBS code, name and AnalW0-AnalW9 from WBIInfoList into each
' item's Friend fields. Lookups by id go through the cached list, which reloads when it has been
' cleared or the current BE code has changed. Items also report lock state through LOCK, keyed on
' their WBS id, and split that id into dotted hierarchy prefixes.
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace PCM

    <Serializable()> _
    Partial Public Class BIVInfo
        Inherits Csla.ReadOnlyBase(Of BIVInfo)
        Implements System.IComparable
        Implements velvatix.Helper.IInfo
        Implements ILockable

        Private _id As Integer
        Private _recType As String
        Private _wbsId As String
        Private _referenceNo As String
        Private _descriptn As String
        Private _apprStatus As String
        Private _apprDate As SmartDate
        Private _apprNotes As String
        Private _apprBy As String
        ''' <summary>
        ''' Friend so that code in the same assembly can read or set the effective date directly;
        ''' CheckOpenDateBeforeEditing validates this value.
        ''' </summary>
        Friend _effectiveDate As SmartDate
        Private _period As SmartPeriod
        Private _amount As SmartFloat
        Private _transAmount As SmartFloat
        Private _convCode As String
        Private _convRate As Decimal
        Private _value1 As SmartFloat
        Private _value2 As SmartFloat
        Private _value3 As SmartFloat
        Private _value4 As SmartFloat
        Private _value5 As SmartFloat
        Private _analB0 As String
        Private _analB1 As String
        Private _analB2 As String
        Private _analB3 As String
        Private _analB4 As String
        Private _analB5 As String
        Private _analB6 As String
        Private _analB7 As String
        Private _analB8 As String
        Private _analB9 As String
        Private _entryBy As String
        Private _entryDate As SmartDate
        ''' <summary>
        ''' _wbsCode, _wbsName and _analW0-_analW9 are never filled by the item itself.
        ''' GetBIVInfoList and GetBIVInfoListByCriteria copy them from the matching WBIInfo, and
        ''' they stay Nothing when the WBS id has no match.
        ''' </summary>
        Friend _wbsCode As String
        Friend _wbsName As String
        Friend _analW0 As String
        Friend _analW1 As String
        Friend _analW2 As String
        Friend _analW3 As String
        Friend _analW4 As String
        Friend _analW5 As String
        Friend _analW6 As String
        Friend _analW7 As String
        Friend _analW8 As String
        Friend _analW9 As String


        ''' <summary>
        ''' User code of the lock holder, as read by isLocked, isLockedBy and LockingMessage; it is
        ''' passed to every LOCK call.
        ''' </summary>
        Private _cu As Object
        Private _lockClass As Object

        ''' <summary>
        ''' _l0-_l9 hold the cumulative dotted prefixes of _wbsId built by ParseLevel; levels deeper
        ''' than the id stay Nothing.
        ''' </summary>
        Private _l0 As Object
        Private _l1 As Object
        Private _l2 As Object
        Private _l3 As Object
        Private _l4 As Object
        Private _l5 As Object
        Private _l6 As Object
        Private _l7 As Object
        Private _l8 As Object
        Private _l9 As Object

        Public ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property
        Public ReadOnly Property RecType() As RecType
            Get
                ' Only the trimmed codes "B", "A" and "E" map to their own types. Any other code,
                ' including an empty one, falls through to VOWD.
                Select Case _recType.Trim
                    Case "B"
                        Return PCM.RecType.Budget
                    Case "A"
                        Return PCM.RecType.EFC_Adj
                    Case "E"
                        Return PCM.RecType.Forecast
                    Case Else

                        Return PCM.RecType.VOWD
                End Select
            End Get
        End Property
        Public ReadOnly Property WbsId() As String
            Get
                Return _wbsId
            End Get
        End Property
        Public Function GetWBIInfo() As WBIInfo
            Return WBIInfoList.GetWBIInfo(_wbsId)
        End Function

        Public ReadOnly Property BudgetCode() As String
            Get
                Return _wbsCode
            End Get
        End Property
        Public ReadOnly Property ReferenceNo() As String
            Get
                Return _referenceNo
            End Get
        End Property
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property
        Public ReadOnly Property ApprStatus() As String
            Get
                Return _apprStatus
            End Get
        End Property
        Public ReadOnly Property ApprDate() As String
            Get
                Return _apprDate.ToString("yyyy-MM-dd")
            End Get
        End Property
        ''' <summary>
        ''' Formats the same approval date as ApprDate.
        ''' </summary>
        Public ReadOnly Property FinishDate() As String
            Get
                Return _apprDate.ToString("yyyy-MM-dd")
            End Get
        End Property
        Public ReadOnly Property ApprNotes() As String
            Get
                Return _apprNotes
            End Get
        End Property
        Public ReadOnly Property ApprBy() As String
            Get
                Return _apprBy
            End Get
        End Property
        Public ReadOnly Property EffectiveDate() As String
            Get
                Return _effectiveDate.ToString("yyyy-MM-dd")
            End Get
        End Property
        ''' <summary>
        ''' Formats the same effective date as EffectiveDate.
        ''' </summary>
        Public ReadOnly Property ForecastDate() As String
            Get
                Return _effectiveDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property Period() As String
            Get
                Return _period.ToString("yyyy-ppp")
            End Get
        End Property
        Public ReadOnly Property Amount() As Decimal
            Get
                Return _amount.Float
            End Get
        End Property
        Public ReadOnly Property TransAmount() As Decimal
            Get
                Return _transAmount.Float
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
        Public ReadOnly Property AnalB0() As String
            Get
                Return _analB0
            End Get
        End Property
        Public ReadOnly Property AnalB1() As String
            Get
                Return _analB1
            End Get
        End Property
        Public ReadOnly Property AnalB2() As String
            Get
                Return _analB2
            End Get
        End Property
        Public ReadOnly Property AnalB3() As String
            Get
                Return _analB3
            End Get
        End Property
        Public ReadOnly Property AnalB4() As String
            Get
                Return _analB4
            End Get
        End Property
        Public ReadOnly Property AnalB5() As String
            Get
                Return _analB5
            End Get
        End Property
        Public ReadOnly Property AnalB6() As String
            Get
                Return _analB6
            End Get
        End Property
        Public ReadOnly Property AnalB7() As String
            Get
                Return _analB7
            End Get
        End Property
        Public ReadOnly Property AnalB8() As String
            Get
                Return _analB8
            End Get
        End Property
        Public ReadOnly Property AnalB9() As String
            Get
                Return _analB9
            End Get
        End Property
        Public ReadOnly Property EntryBy() As String
            Get
                Return _entryBy
            End Get
        End Property
        Public ReadOnly Property EntryDate() As String
            Get
                Return _entryDate.Text
            End Get
        End Property

        ''' <summary>
        ''' Zero-pads the id to eight digits, so id 42 becomes "00000042". Code uses the same
        ''' format.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0:00000000}", _id)
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            ' The argument is turned into text and then into an Integer through Nz, so the
            ' comparison is on the numeric id. ContainsCode relies on this to match a padded or
            ' unpadded id string.
            Dim d As String = IDObject.ToString
            Dim PId As Integer = Nz(d, 0)
            If _id < PId Then
                Return -1
            ElseIf _id > PId Then
                Return 1
            Else
                Return 0
            End If
        End Function
        Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
            Get
                Return String.Format("{0:00000000}", _id)
            End Get
        End Property
        Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
            Get
                Return _wbsCode
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property
        Public ReadOnly Property WbsCode() As String
            Get
                Return _wbsCode
            End Get
        End Property
        Public ReadOnly Property WbsName() As String
            Get
                Return _wbsName
            End Get
        End Property
        Public ReadOnly Property AnalW0() As String
            Get
                Return _analW0
            End Get
        End Property
        Public ReadOnly Property AnalW1() As String
            Get
                Return _analW1
            End Get
        End Property
        Public ReadOnly Property AnalW2() As String
            Get
                Return _analW2
            End Get
        End Property
        Public ReadOnly Property AnalW3() As String
            Get
                Return _analW3
            End Get
        End Property
        Public ReadOnly Property AnalW4() As String
            Get
                Return _analW4
            End Get
        End Property
        Public ReadOnly Property AnalW5() As String
            Get
                Return _analW5
            End Get
        End Property
        Public ReadOnly Property AnalW6() As String
            Get
                Return _analW6
            End Get
        End Property
        Public ReadOnly Property AnalW7() As String
            Get
                Return _analW7
            End Get
        End Property
        Public ReadOnly Property AnalW8() As String
            Get
                Return _analW8
            End Get
        End Property
        Public ReadOnly Property AnalW9() As String
            Get
                Return _analW9
            End Get
        End Property

        ''' <summary>
        ''' Clears the shared caches of BIVInfoList, FCVInfoList and FCAInfoList together, so their
        ''' next reads go back to the database.
        ''' </summary>
        Public Sub InvalidateCache()
            BIVInfoList.InvalidateCache()
            FCVInfoList.InvalidateCache()
            FCAInfoList.InvalidateCache()
        End Sub

        Public Sub CheckOpenTimeBeforeEditing()
            ' The period is checked before the date, so a closed period is reported even when the
            ' date is also outside the open range.
            CheckOpenPeriodBeforeEditing()
            CheckOpenDateBeforeEditing()
        End Sub
        Private Sub CheckOpenPeriodBeforeEditing()
            ' LDInfo.ContainsValidPeriod decides whether the item's period is open; if it is not,
            ' BusinessRuleStop is called with the localized PERIODNOTOPEN message.
            If Not velvatix.BO.LA.LDInfo.ContainsValidPeriod(_period) Then
                velvatix.Helper.ExceptionThower.BusinessRuleStop( _
                String.Format(SatResourceProxy.ResStr("PERIODNOTOPEN"), _period.Text))
            End If
        End Sub
        Private Sub CheckOpenDateBeforeEditing()
            If Not velvatix.BO.LA.LDInfo.ContainsValidDate(_effectiveDate) Then
                Helper.ExceptionThower.BusinessRuleStop( _
                  String.Format(Helper.SatResourceProxy.ResStr("Date {0} is not in the range of open date"), _
                  _effectiveDate.Text))
            End If
        End Sub

        Friend Shared Function GetBIVInfo(ByVal dr As SafeDataReader) As BIVInfo
            Return New BIVInfo(dr)
        End Function
        Friend Shared Function GetFCVInfo(ByVal dr As velvatix_WBI_FORECAST) As BIVInfo
            Return New BIVInfo(dr)
        End Function
        ''' <summary>
        ''' Builds a blank item that carries only an id. Integer.TryParse leaves _id at 0 when pId
        ''' is empty or not numeric, so any unknown or non-numeric id yields an item with id 0.
        ''' </summary>
        Friend Shared Function EmptyBIVInfo(Optional ByVal pId As String = "") As BIVInfo
            Dim RetInfo As New BIVInfo
            With RetInfo
                Integer.TryParse(pId, ._id)
            End With
            Return RetInfo
        End Function
        Public Function isLocked() As Boolean Implements ILockable.isLocked
            ' Reports locked only when LOCK finds a lock on the WBS id, _cu is not empty, and _cu
            ' differs from the current user. A lock held by the current user therefore does not
            ' count as locked.
            If LOCK.IsLockedByID(_wbsId, _lockClass, _cu) AndAlso _cu <> velvatixContext.CurrentUserCode AndAlso Not String.IsNullOrEmpty(_cu) Then
                Return True
            End If
            Return False
        End Function
        Public Function isLockedBy() As String Implements ILockable.isLockedBy
            Return _cu
        End Function
        Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
            ' No family-wide locking is checked; this always returns False.
            Return False
        End Function
        Public Function LockingMessage() As String Implements ILockable.LockingMessage
            Return String.Format("Budget Item has been locked by {0}", _cu)
        End Function
        Public Function LockMe() As Boolean Implements ILockable.LockMe
            ' Locks on the WBS id and returns LOCK's result, so every budget item sharing a WBS id
            ' shares one lock.
            Return LOCK.LockObjectById(_wbsId, _lockClass, _cu)
        End Function
        Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        End Function

        ''' <summary>
        ''' Walks _wbsId through hasFamily, Root and Child, and builds each level as the previous
        ''' level, a dot, and the next part. It stops at the first part with no further family, so a
        ''' three-part id fills _l0-_l2 and leaves _l3-_l9 as Nothing. At most ten levels are built,
        ''' and anything left after _l9 is dropped.
        ''' </summary>
        Friend Sub ParseLevel()
            Dim pId As String
            pId = _wbsId
            If pId.hasFamily Then
                _l0 = pId.Root : pId = pId.Child
            Else
                _l0 = pId : Exit Sub
            End If
            If pId.hasFamily Then
                _l1 = String.Format("{0}.{1}", _l0, pId.Root) : pId = pId.Child
            Else
                _l1 = String.Format("{0}.{1}", _l0, pId) : Exit Sub
            End If
            If pId.hasFamily Then
                _l2 = String.Format("{0}.{1}", _l1, pId.Root) : pId = pId.Child
            Else
                _l2 = String.Format("{0}.{1}", _l1, pId) : Exit Sub
            End If
            If pId.hasFamily Then
                _l3 = String.Format("{0}.{1}", _l2, pId.Root) : pId = pId.Child
            Else
                _l3 = String.Format("{0}.{1}", _l2, pId) : Exit Sub
            End If
            If pId.hasFamily Then
                _l4 = String.Format("{0}.{1}", _l3, pId.Root) : pId = pId.Child
            Else
                _l4 = String.Format("{0}.{1}", _l3, pId) : Exit Sub
            End If
            If pId.hasFamily Then
                _l5 = String.Format("{0}.{1}", _l4, pId.Root) : pId = pId.Child
            Else
                _l5 = String.Format("{0}.{1}", _l4, pId) : Exit Sub
            End If
            If pId.hasFamily Then
                _l6 = String.Format("{0}.{1}", _l5, pId.Root) : pId = pId.Child
            Else
                _l6 = String.Format("{0}.{1}", _l5, pId) : Exit Sub
            End If
            If pId.hasFamily Then
                _l7 = String.Format("{0}.{1}", _l6, pId.Root) : pId = pId.Child
            Else
                _l7 = String.Format("{0}.{1}", _l6, pId) : Exit Sub
            End If
            If pId.hasFamily Then
                _l8 = String.Format("{0}.{1}", _l7, pId.Root) : pId = pId.Child
            Else
                _l8 = String.Format("{0}.{1}", _l7, pId) : Exit Sub
            End If
            If pId.hasFamily Then
                _l9 = String.Format("{0}.{1}", _l8, pId.Root) : pId = pId.Child
            Else
                _l9 = String.Format("{0}.{1}", _l8, pId) : Exit Sub
            End If
        End Sub
        Public ReadOnly Property Level0() As String
            Get
                Return _l0
            End Get
        End Property
        Public ReadOnly Property Level1() As String
            Get
                Return _l1
            End Get
        End Property
        Public ReadOnly Property Level2() As String
            Get
                Return _l2
            End Get
        End Property
        Public ReadOnly Property Level3() As String
            Get
                Return _l3
            End Get
        End Property
        Public ReadOnly Property Level4() As String
            Get
                Return _l4
            End Get
        End Property
        Public ReadOnly Property Level5() As String
            Get
                Return _l5
            End Get
        End Property
        Public ReadOnly Property Level6() As String
            Get
                Return _l6
            End Get
        End Property
        Public ReadOnly Property Level7() As String
            Get
                Return _l7
            End Get
        End Property
        Public ReadOnly Property Level8() As String
            Get
                Return _l8
            End Get
        End Property
        Public ReadOnly Property Level9() As String
            Get
                Return _l9
            End Get
        End Property
    End Class

    <System.SerializableAttribute()> _
    Public Class BIVInfoList
        Inherits Csla.ReadOnlyListBase(Of BIVInfoList, BIVInfo)
        Implements IQueryWorkSheet

        '------ Export
        Public Shared Function TransferOut(ByVal Code_From As String, _
            ByVal Code_To As String, ByVal FileName As String) As Integer

            ' The table is named after the BIV type, and XML written from it is shaped by that
            ' name.
            Dim dt_Out As New DataTable(GetType(BIV).ToString)
            Dim oAdp As New Csla.Data.ObjectAdapter
            For Each bi As BIVInfo In GetBIVInfoList()
                ' Codes are compared as strings. Because they are zero-padded to eight digits,
                ' text order matches numeric order, e.g. "00000009" < "00000010", but Code_From
                ' and Code_To must use the same padding. Both bounds are inclusive.
                If bi.Code >= Code_From AndAlso bi.Code <= Code_To Then
                    '-- we cannot simply dump the cms values back to 
                    '-- table, because in dictionary, teh provides data controls the data conversion
                    oAdp.Fill(dt_Out, BIV.GetBO(bi.ToString))
                End If
            Next
            Try
                ' Drops the CSLA state columns that the object adapter adds, so only data fields
                ' are written. Errors during removal are ignored.
                dt_Out.Columns.Remove("IsNew")
                dt_Out.Columns.Remove("IsValid")
                dt_Out.Columns.Remove("IsSavable")
                dt_Out.Columns.Remove("IsDeleted")
                dt_Out.Columns.Remove("IsDirty")
                dt_Out.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try

            For Each dc As DataColumn In dt_Out.Columns
                ' Mapping every column as an attribute writes each record as a single XML element
                ' with its values as attributes.
                dc.ColumnMapping = MappingType.Attribute
            Next
            dt_Out.WriteXml(FileName)
            ' Returns the number of exported records; 0 when no code falls in the range.
            Return dt_Out.Rows.Count
        End Function
        '-- ReportDS implementation
        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            ' Clears the cache first so the report is built from a fresh fetch rather than a
            ' possibly stale shared list.
            InvalidateCache() : Return GetBIVInfoList.ToReportDataset()
        End Function
        Public Function ToReportDataset() As List(Of DataTable)
            Dim dlist As List(Of BIVInfo) = Me.ToList
            Dim shredder As New ObjectShredder(Of BIVInfo)
            Dim dt As New List(Of DataTable)
            ' ObjectShredder turns the items into one DataTable, and that table is the only entry
            ' of the returned list.
            dt.Add(shredder.Shred(dlist, Nothing, LoadOption.OverwriteChanges))
            Return dt
        End Function

        '-- non shared part
        Private Sub New()
            ' The constructor writes the shared _DTB and _SITE, so every new list records the
            ' current BE code and site. The default query in DataPortal_Fetch reads those shared
            ' values.
            _DTB = velvatixContext.CurrentBECode
            _SITE = velvatixContext.MySite()
        End Sub

        ''' <summary>
        ''' Shared cache of the default budget list. _listDTB records which BE code it was loaded
        ''' for.
        ''' </summary>
        Private Shared _list As BIVInfoList
        Private Shared _DTB As String = String.Empty
        Private Shared _SITE As String = String.Empty
        Private Shared _listDTB As String = String.Empty

        ''' <summary>
        ''' Never returns Nothing. An unknown id gives a blank item whose id is parsed from pId.
        ''' </summary>
        Public Shared Function GetBIVInfo(ByVal pId As String) As BIVInfo
            Dim RetInfo As BIVInfo
            RetInfo = BIVInfo.EmptyBIVInfo(pId)
            ContainsCode(pId, RetInfo)
            Return RetInfo
        End Function
        Public Shared Function GetDescription(ByVal pId As String) As String
            ' For an unknown id this returns the blank item's description, which is Nothing.
            Return GetBIVInfo(pId).Description
        End Function

        Public Shared Function EmptyBIVInfoList() As BIVInfoList
            Return New BIVInfoList()
        End Function
        Public Shared Function GetBIVInfoList() As BIVInfoList
            ' Reloads when the cache is empty or the BE code has changed. A change of site alone
            ' does not trigger a reload.
            If _list Is Nothing OrElse _listDTB <> velvatixContext.CurrentBECode Then
                ' _DTB is set before the fetch so the default query filters on the current BE
                ' code.
                _DTB = velvatixContext.CurrentBECode()
                _list = Csla.DataPortal.Fetch(Of BIVInfoList) _
                 (New FilterCriteria())
                _listDTB = velvatixContext.CurrentBECode()

                ' The WBI cache is cleared first, so the WBS fields copied below come from a fresh
                ' WBI list.
                WBIInfoList.InvalidateCache()
                Dim _wbi As WBIInfo

                For Each _bi As BIVInfo In _list
                    _wbi = Nothing
                    If WBIInfoList.ContainsCode(_bi.WbsId, _wbi) Then
                        _bi._wbsCode = _wbi.WbsCode
                        _bi._wbsName = _wbi.WbsName
                        _bi._analW0 = _wbi.AnalW0
                        _bi._analW1 = _wbi.AnalW1
                        _bi._analW2 = _wbi.AnalW2
                        _bi._analW3 = _wbi.AnalW3
                        _bi._analW4 = _wbi.AnalW4
                        _bi._analW5 = _wbi.AnalW5
                        _bi._analW6 = _wbi.AnalW6
                        _bi._analW7 = _wbi.AnalW7
                        _bi._analW8 = _wbi.AnalW8
                        _bi._analW9 = _wbi.AnalW9
                    End If
                Next
            End If
            Return _list
        End Function
        ''' <summary>
        ''' Not cached. The LIKE prefix match with "%" means "1.2" also returns "1.2.3" and "1.20".
        ''' If pWbsId is Nothing the pattern becomes "%" and matches every WBS id. Only rows with
        ''' REC_TYPE 'B' are returned.
        ''' </summary>
        Public Shared Function GetBIVInfoListByWbsId(ByVal pWbsId As String) As BIVInfoList
            Dim crit As FilterCriteria = New FilterCriteria
            crit._sqlText = "SELECT * FROM velvatix_WBI_BUDGET WHERE DTB=@DTB AND SITE=@SITE" & vbLf & _
                " AND REC_TYPE='B' AND WBS_ID LIKE @WBS_ID"
            crit._params("@DTB") = velvatixContext.CurrentBECode
            crit._params("@SITE") = velvatixContext.MySite
            crit._params("@WBS_ID") = pWbsId & "%"
            Return GetBIVInfoListByCriteria(crit)
        End Function
        ''' <summary>
        ''' Same prefix match as GetBIVInfoListByWbsId, but without the REC_TYPE filter, so rows of
        ''' every record type are returned.
        ''' </summary>
        Public Shared Function GetEFCInfoListByWbsId(ByVal pWbsId As String) As BIVInfoList
            Dim crit As FilterCriteria = New FilterCriteria
            crit._sqlText = "SELECT * FROM velvatix_WBI_BUDGET WHERE DTB=@DTB AND SITE=@SITE" & vbLf & _
                "            AND WBS_ID LIKE @WBS_ID"
            crit._params("@DTB") = velvatixContext.CurrentBECode
            crit._params("@SITE") = velvatixContext.MySite
            crit._params("@WBS_ID") = pWbsId & "%"
            Return GetBIVInfoListByCriteria(crit)
        End Function
        Public Shared Function GetBIVInfoListByScript(ByVal Script As String) As BIVInfoList
            ' The script runs with no parameters and its rows are built by GetBIVInfo(dr). An
            ' empty script makes DataPortal_Fetch fall back to its default budget query.
            Dim crit As FilterCriteria = New FilterCriteria : crit._sqlText = Script
            Return GetBIVInfoListByCriteria(crit)
        End Function
        ''' <summary>
        ''' Fetches a fresh, uncached list for the given criteria and adds the same WBS fields that
        ''' GetBIVInfoList copies, after clearing the WBI cache.
        ''' </summary>
        Private Shared Function GetBIVInfoListByCriteria(ByVal crit As FilterCriteria) As BIVInfoList
            Dim RetList As BIVInfoList = Csla.DataPortal.Fetch(Of BIVInfoList) _
                    (crit)
            WBIInfoList.InvalidateCache()
            Dim _wbi As WBIInfo
            For Each _bi As BIVInfo In RetList
                _wbi = Nothing
                If WBIInfoList.ContainsCode(_bi.WbsId, _wbi) Then
                    _bi._wbsCode = _wbi.WbsCode
                    _bi._wbsName = _wbi.WbsName
                    _bi._analW0 = _wbi.AnalW0
                    _bi._analW1 = _wbi.AnalW1
                    _bi._analW2 = _wbi.AnalW2
                    _bi._analW3 = _wbi.AnalW3
                    _bi._analW4 = _wbi.AnalW4
                    _bi._analW5 = _wbi.AnalW5
                    _bi._analW6 = _wbi.AnalW6
                    _bi._analW7 = _wbi.AnalW7
                    _bi._analW8 = _wbi.AnalW8
                    _bi._analW9 = _wbi.AnalW9
                End If
            Next
            Return RetList
        End Function

        Public Shared Sub InvalidateCache()
            ' The next GetBIVInfoList call will reload from the database.
            _list = Nothing
        End Sub

        Public Shared Shadows Function ContainsCode( _
            ByVal pId As String, Optional ByRef RetInfo As BIVInfo = Nothing) As Boolean

            ' RetInfo is always assigned. On a miss it receives a blank item with the parsed id,
            ' so callers never get Nothing back.
            Dim sLookup As BIVInfo = BIVInfo.EmptyBIVInfo(pId)
            ' Linear scan of the cached list, which loads it if needed. CompareTo matches on the
            ' numeric id, so "42" and "00000042" find the same item.
            Dim found As BIVInfo = GetBIVInfoList.Where(Function(info) info.CompareTo(pId) = 0).FirstOrDefault()
            If found Is Nothing Then
                RetInfo = sLookup : Return False
            Else
                RetInfo = found : Return True
            End If
        End Function

        ''' <summary>
        ''' CSLA validation rule handler. It reads the property named in e.PropertyName from Target
        ''' by late binding. An empty value passes, so a blank field is not reported. Any other
        ''' value must exist in the cached list, or a localized NOSUCHITEM message is set and the
        ''' rule fails.
        ''' </summary>
        Public Shared Shadows Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim pId As String = CallByName(Target, e.PropertyName, CallType.Get)
            If String.IsNullOrEmpty(pId) Then Return True
            If ContainsCode(pId) Then Return True
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("BIV"), pId)
            Return False
        End Function

#Region " Data Access "
        <Serializable()> _
        Private Class FilterCriteria
            Friend _sqlText As String = String.Empty
            Friend _params As New Dictionary(Of String, Object)
            ' leave blank to take as default.
        End Class
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' Change events and read-only mode are switched off while items are added, then
            ' restored at the end.
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            If Not String.IsNullOrEmpty(criteria._sqlText) Then
                '----  Provide a string for full Sql statement
                Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                    cn.Open()
                    Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                        cm.CommandType = CommandType.Text
                        cm.CommandText = criteria._sqlText
                        For Each p As KeyValuePair(Of String, Object) In criteria._params
                            ' Parameters whose value is Nothing are sent as empty strings.
                            cm.Parameters.AddWithValue(p.Key, If(p.Value, CObj(String.Empty)))
                        Next
                        Using dr As New SafeDataReader(cm.ExecuteReader)
                            While dr.Read
                                Dim info As BIVInfo = BIVInfo.GetBIVInfo(dr)
                                Me.Add(info)
                            End While
                        End Using
                    End Using
                End Using
            Else
                Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                    cn.Open()
                    Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                        cm.CommandType = CommandType.Text

                        ' Default query: budget rows only, for the BE code and site held in the
                        ' shared _DTB and _SITE.
                        cm.CommandText = "SELECT * FROM velvatix_WBI_BUDGET WHERE DTB=@DTB AND SITE=@SITE AND REC_TYPE='B'"
                        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                        cm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                        Using dr As New SafeDataReader(cm.ExecuteReader)
                            While dr.Read
                                Dim info As BIVInfo = BIVInfo.GetBIVInfo(dr)
                                Me.Add(info)
                            End While
                        End Using
                    End Using
                End Using
            End If
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

#Region " Export "
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return velvatix.Helper.Action.CommandOf(shortcut)
        End Function
        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function
        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "BIV"
        End Function
        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "BIVList"
        End Function
        ''' <summary>
        ''' Command names offered for this list in the query worksheet.
        ''' </summary>
        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Dim xcmds As String() = {"Examine", "Create", "Amend", _
                    "Delete", "Report", "|", "Approve"}
            Return xcmds
        End Function
        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return GetType(BIV).ToString
        End Function
        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            ' Always returns 0.
            Return (0)
        End Function
        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
            ' Releases all locks held under the BIV type name.
            LOCK.UnLockClass(GetType(BIV).ToString)
        End Sub
#End Region
    End Class
End Namespace
