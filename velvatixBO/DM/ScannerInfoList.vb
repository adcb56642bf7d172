' Loads and caches the scanner records for the current business-entity code, and answers code
' lookups, validation checks, XML export and report tables from that cache. GetScannerInfoList
' holds the shared list and refetches it through the data portal when it is empty or the context's
' CurrentBECode has changed. GetScannerDic builds a code-keyed dictionary from that list for
' ContainsCode, GetScannerInfo and GetDescription. InvalidateCache clears both caches, so the next
' call reloads from the velvatix_RFMSC table under a shared lock.
Imports Csla

Namespace DM
    <Serializable()> _
    Public Class ScannerInfoList
        Inherits ReadOnlyListBase(Of ScannerInfoList, ScannerInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Shared cache of the fetched list; it is valid only for the entity code held in _DTB.
        ''' </summary>
        Private Shared _list As ScannerInfoList
        Private Shared _scannerDic As Dictionary(Of String, ScannerInfo)
        ''' <summary>
        ''' Entity code of the cached list; the constructor sets it, and DataPortal_Fetch uses it as
        ''' the query parameter.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Entity code that _scannerDic was built for, compared separately so the dictionary is
        ''' rebuilt even when only the list was refreshed.
        ''' </summary>
        Private Shared _dicDTB As String = String.Empty
        Private Const _SUNTB As String = "SCN"
        Private Shared _lockObj As New Object()

        ''' <summary>
        ''' Exports scanners whose Code lies in the inclusive string range Code_From..Code_To, e.g.
        ''' "A".."C" takes "B2" but not "C1", which sorts after "C".
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dt As New DataTable(GetType(velvatix.BO.DM.Scanner).ToString)
            Dim adp As New Data.ObjectAdapter
            ' Each matching entry is reloaded as a full Scanner business object, so the exported
            ' columns come from Scanner, not ScannerInfo.
            For Each deci As ScannerInfo In GetScannerInfoList()
                If deci.Code >= Code_From AndAlso deci.Code <= Code_To Then
                    adp.Fill(dt, velvatix.BO.DM.Scanner.GetBO(deci.ToString))
                End If
            Next
            ' All removals share one Try, so if one column is missing and Remove throws, the
            ' columns after it stay in the table.
            Try '_isNew, _isDeleted, _brokenRules
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception

            End Try

            ' Attribute mapping writes each field as an XML attribute on its row element instead
            ' of as a child element.
            For Each col As DataColumn In dt.Columns
                col.ColumnMapping = MappingType.Attribute
            Next
            dt.WriteXml(FileName)
            Return dt.Rows.Count
        End Function

        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            ' Clears the cache first so the report always reflects a fresh fetch.
            InvalidateCache()
            Dim reports As List(Of ScannerInfo) = ScannerInfoList.GetScannerInfoList.ToList
            Dim rpts As New ObjectShredder(Of ScannerInfo)
            Dim dt As New List(Of DataTable)
            dt.Add(rpts.Shred(reports, Nothing, LoadOption.OverwriteChanges))

            Return dt
        End Function

        Private Sub New()
            ' Captures the entity code at construction, so a list fetched through the data portal
            ' is tied to the code current at that moment.
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetScannerInfo(ByVal pScanProfile As String) As ScannerInfo
            Dim tmpRet As ScannerInfo = ScannerInfo.EmptyScannerInfo(pScanProfile)

            ' The return value is ignored; tmpRet keeps the empty info when the code is not found.
            ScannerInfoList.ContainsCode(pScanProfile, tmpRet)
            Return tmpRet
        End Function
        Public Shared Function GetDescription(ByVal pScanProfile As String) As String
            Return GetScannerInfo(pScanProfile).Description
        End Function

        Public Shared Function GetScannerInfoList() As ScannerInfoList
            ' Uses Or, so both conditions are always evaluated.
            If _list Is Nothing Or Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode Then
                _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of ScannerInfoList)(New FilterCriteria())
            End If
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            _list = Nothing
            _scannerDic = Nothing
        End Sub

        Public Shared Function ContainsCode(ByVal pScanProfile As String, Optional ByRef RetInfo As ScannerInfo = Nothing) As Boolean
            ' Sets the output to the empty info first, so a miss still hands the caller a value
            ' for that code.
            RetInfo = ScannerInfo.EmptyScannerInfo(pScanProfile)
            If GetScannerDic.ContainsKey(pScanProfile) Then
                RetInfo = GetScannerDic(pScanProfile)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Validation rule: reads the named property's value, passes when it is empty, and
        ''' otherwise needs a known code or sets a localized "no such item" message.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim strTarget As String = CallByName(Target, e.PropertyName, CallType.Get)

            If String.IsNullOrEmpty(strTarget) Then
                Return True
            End If

            If ScannerInfoList.ContainsCode(strTarget) Then
                Return True
            Else
                e.Description = String.Format(Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Helper.SatResourceProxy.ResStr("Scanner"), strTarget)
                Return False
            End If
        End Function

#End Region

#Region " Data Access "
        <Serializable()> _
        Private Class FilterCriteria
            Public Sub New()
            End Sub
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

            ' The lock makes concurrent fetches fill their lists one at a time.
            SyncLock _lockObj
                ' Events are suppressed and the list is briefly unlocked so Add can run; both are
                ' restored after loading.
                Me.RaiseListChangedEvents = False
                Me.IsReadOnly = False
                Using cn As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
                    cn.Open()
                    Using cm As SqlClient.SqlCommand = cn.CreateCommand
                        cm.CommandType = CommandType.Text
                        ' The table code is embedded from the constant _SUNTB, while the entity
                        ' code is passed as a parameter.
                        cm.CommandText = <SqlText>SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB='<%= _SUNTB %>'</SqlText>.Value.Trim
                        cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                        Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                            While dr.Read
                                Dim obj As ScannerInfo = ScannerInfo.GetScannerInfo(dr)
                                Me.Add(obj)
                            End While
                        End Using
                    End Using
                End Using

                Me.IsReadOnly = True
                Me.RaiseListChangedEvents = True
            End SyncLock
        End Sub

        Private Shared Function GetScannerDic() As Dictionary(Of String, ScannerInfo)
            ' Calling GetScannerInfoList below also resyncs _DTB, so _dicDTB takes the current
            ' code.
            If _scannerDic Is Nothing Or _dicDTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then
                _scannerDic = New Dictionary(Of String, ScannerInfo)
                For Each sum As ScannerInfo In GetScannerInfoList()
                    ' Add throws if two entries share a Code.
                    _scannerDic.Add(sum.Code, sum)
                Next
                _dicDTB = _DTB
            End If

            Return _scannerDic
        End Function
#End Region

    End Class
End Namespace
