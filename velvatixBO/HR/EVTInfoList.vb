' Loads all event type records for the current business-entity code into a read-only list and
' caches it, together with a code-keyed dictionary, in shared fields so repeated lookups avoid the
' database. GetEVTInfoList reloads when nothing is cached or the current business-entity code
' differs from the one it loaded for; GetEVTDic builds the dictionary from that list, and
' GetEVTInfo, GetDescription and both ContainsCode overloads read through it. InvalidateCache
' drops both caches, while TransferOut and GetMyReportDataset export the records to an XML file or
' DataTables.
Imports velvatix.Helper

Namespace HR

    <Serializable()> _
        Public Class EVTInfoList
            Inherits Csla.ReadOnlyListBase(Of EVTInfoList, EVTInfo)

#Region " Object "

        ''' <summary>
        ''' Table key used both to filter rows in DataPortal_Fetch and as the resource key in the
        ''' validation message.
        ''' </summary>
        Const _SUNTB As String = "EVT"
        ''' <summary>
        ''' Business-entity code the cached list was loaded for; compared against the current one to
        ''' detect a switch.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object
        Private Shared _list As EVTInfoList
        Private Shared _evtDic As Dictionary(Of String, EVTInfo)

        ''' <summary>
        ''' Exports records whose code lies in an inclusive string range; with Code_From "A" and
        ''' Code_To "C", "B1" is written but "C1" is not, since "C1" &gt; "C".
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

            Dim dt As New Data.DataTable(GetType(EVT).ToString)
            Dim dp As New Csla.Data.ObjectAdapter


            For Each itm As EVTInfo In GetEVTInfoList()

                If itm.Code >= Code_From AndAlso itm.Code <= Code_To Then
                    ' Each matching code loads its full EVT object, which the adapter adds as a
                    ' row.
                    dp.Fill(dt, EVT.GetBO(itm.ToString))
                End If

            Next

            ' Drops CSLA state columns; if one is missing, Remove throws and the empty catch
            ' leaves the columns after it in place.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try

            ' Mapping every column as an attribute makes WriteXml write each row as one element
            ' with attributes.
            For Each dc As Data.DataColumn In dt.Columns
                dc.ColumnMapping = Data.MappingType.Attribute
            Next

            dt.WriteXml(FileName)

            Return dt.Rows.Count

        End Function

#End Region

#Region "Reports"

        Public Shared Function GetMyReportDataset() As List(Of System.Data.DataTable)

            ' Clears the cache first so the report always reflects the database.
            InvalidateCache()

            Dim mlist = GetEVTInfoList.ToList
            Dim shredder = New ObjectShredder(Of EVTInfo)
            Dim dt = New List(Of System.Data.DataTable)()

            dt.Add(shredder.Shred(mlist, Nothing, System.Data.LoadOption.OverwriteChanges))

            Return dt
        End Function

#End Region

#Region " Factory Functions "

        '-----------------------------------------------------------------------------
        ''' <remarks>
        ''' To force load from database use: Csla.DataPortal.Fetch(Of EVTInfoList)
        ''' </remarks>
        Private Sub New()
            ' require use of factory methods 
            _DTB = Helper.Context.velvatixContext.CurrentBECode()
        End Sub
        '-----------------------------------------------------------------------------
        ''' <remarks>
        ''' To force load from database use: Csla.DataPortal.Fetch(Of EVTInfoList)
        ''' </remarks>
        Public Shared Function GetEVTInfo(ByVal pEventType As String) As EVTInfo
            ' Starts from a placeholder so a missing code still returns an object carrying that
            ' code with empty fields.
            GetEVTInfo = EVTInfo.EmptyEVTInfo(pEventType)
            ContainsCode(pEventType, GetEVTInfo)
        End Function
        '-----------------------------------------------------------------------------
        ''' <remarks>
        ''' To force load from database use: Csla.DataPortal.Fetch(Of EVTInfoList)
        ''' </remarks>
        Public Shared Function GetDescription(ByVal pEventType As String) As String
            GetDescription = GetEVTInfo(pEventType).Description
        End Function
        '-----------------------------------------------------------------------------
        ''' <remarks>
        ''' To force load from database use: Csla.DataPortal.Fetch(Of EVTInfoList)
        ''' </remarks>
        Public Shared Function GetEVTInfoList() As EVTInfoList

            ' Or evaluates both sides; either an empty cache or a changed business-entity code
            ' triggers a reload.
            If _list Is Nothing Or _DTB <> Helper.Context.velvatixContext.CurrentBECode() Then
                SyncLock _lockObj
                    ' _DTB must be set before the fetch because DataPortal_Fetch filters rows on
                    ' it.
                    _DTB = Helper.Context.velvatixContext.CurrentBECode()
                    _list = Csla.DataPortal.Fetch(Of EVTInfoList)(New FilterCriteria)
                    ' The dictionary is cleared so GetEVTDic rebuilds it from the new list.
                    _evtDic = Nothing
                End SyncLock
            End If
            Return _list

        End Function
        '-----------------------------------------------------------------------------
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _evtDic = Nothing
        End Sub

        '-----------------------------------------------------------------------------
        Public Shared Function ContainsCode(ByVal pEventType As String, _
                                      Optional ByRef RetInfo As EVTInfo = Nothing) As Boolean

            ContainsCode = False
            ' RetInfo is a placeholder even on a miss; the key match is exact and case-sensitive,
            ' so " ABC" does not find "ABC".
            RetInfo = EVTInfo.EmptyEVTInfo(pEventType)

            If GetEVTDic.ContainsKey(pEventType) Then
                RetInfo = GetEVTDic.Item(pEventType)
                Return True
            Else
                Return False
            End If

        End Function

#End Region

#Region " ValidationRules "

        '-----------------------------------------------------------------------------
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Reads the validated property by name through late binding and converts it to String.
            Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))

            ' An empty value passes, so the rule only rejects codes that are present but unknown.
            If String.IsNullOrEmpty(value) Then
                Return True
            End If

            If ContainsCode(value) Then
                Return True
            Else
                ' The message combines the localized "no such item" text, the localized name for
                ' this table key and the rejected value.
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), value)
                Return False
            End If

        End Function

#End Region

#Region " Data Access "

        <Serializable()> _
        Private Class FilterCriteria

        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

            ' List-changed events are silenced and the list unlocked while rows are added, then
            ' both are restored afterwards.
            Me.RaiseListChangedEvents = False
            IsReadOnly = False

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

                ' Only rows for the current business-entity code and this table key are loaded.
                Dim q = From _EVT In ctx.DataContext.velvatix_RFMSCs _
                Where _EVT.VELVATIX_DB = _DTB AndAlso _EVT.VELVATIX_TB = _SUNTB

                For Each Row In q
                    Dim Info As EVTInfo = EVTInfo.GetEVTInfo(Row)
                    Add(Info)
                Next
            End Using

            IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Private "

        '-----------------------------------------------------------------------------
        Private Shared Function GetEVTDic() As Dictionary(Of String, EVTInfo)

            Dim vDic As Dictionary(Of String, EVTInfo) = _evtDic
            ' Rebuilds when no dictionary exists or the business-entity code changed since the
            ' last load.
            If vDic Is Nothing OrElse _DTB <> Helper.Context.velvatixContext.CurrentBECode() Then
                SyncLock _lockObj
                    vDic = New Dictionary(Of String, EVTInfo)

                    For Each vEVTInfo As EVTInfo In GetEVTInfoList()
                        ' Add throws on a duplicate code, so two rows whose trimmed keys match
                        ' stop the rebuild.
                        vDic.Add(vEVTInfo.Code, vEVTInfo)
                    Next

                    _evtDic = vDic
                End SyncLock
            End If

            Return vDic

        End Function

#End Region

    End Class

End Namespace
