' Serves equipment lookups from one shared, read-only list that is cached per business entity code
' held in _DTB. GetEQUInfoList loads the list when none is cached or the entity code changes.
' Otherwise it reloads only rows whose ROW_STAMP is newer, but only when _latestRowStamp, set by
' UpdateLatestRowVersion, is later than _currentRowStamp, set by DataPortal_Fetch. GetEQUDic keeps
' a dictionary keyed by EquNo in step with that list for ContainsCode and GetEQUInfo. The other
' shared methods filter or export the cached items, and the IQueryWorkSheet members describe the
' list to a query worksheet.
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla
Imports Csla.Data

Namespace EAM

    <Serializable()> _
    Public Class EQUInfoList
        Inherits ReadOnlyListBase(Of EQUInfoList, EQUInfo)
        Implements IQueryWorkSheet

#Region " Business Methods "
        ''' <summary>
        ''' Exports every cached item whose Code falls between Code_From and Code_To by string
        ''' comparison, loading the full EQU object for each row. For example, with "A" to "C", "B1"
        ''' is included, while "C1" and "D" sort after "C" and are skipped. Returns the number of
        ''' rows written.
        ''' </summary>
        Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer
            Dim dt As New DataTable(GetType(EQU).ToString)
            Dim da As New ObjectAdapter

            For Each i As EQUInfo In GetEQUInfoList()
                If i.Code < Code_From OrElse i.Code > Code_To Then Continue For
                da.Fill(dt, EQU.GetBO(i.ToString))
            Next

            ' The removals share one Try, so the first column that is missing throws and leaves
            ' the later columns in place; the export goes on either way.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception

            End Try

            ' Attribute mapping makes WriteXml emit each row as a single element with its values
            ' as attributes.
            For Each dc As DataColumn In dt.Columns
                dc.ColumnMapping = MappingType.Attribute
            Next
            dt.WriteXml(FileName)

            Return dt.Rows.Count
        End Function

        ''' <summary>
        ''' Clears the cache first, so the report reflects a fresh load rather than a stale list.
        ''' </summary>
        Public Shared Function GetMyReportDataset() As List(Of DataTable)
            InvalidateCache()

            Dim theList = GetEQUInfoList().ToList
            Dim shredder As New ObjectShredder(Of EQUInfo)
            Dim lstDT As New List(Of DataTable)
            lstDT.Add(shredder.Shred(theList, Nothing, LoadOption.OverwriteChanges))
            Return lstDT

        End Function

        Private Const _SUNTB As String = ""
        ''' <summary>
        ''' Entity code that the cached list, dictionary and row stamps belong to.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Serialises DataPortal_Fetch and UpdateLatestRowVersion, which both write shared row
        ''' stamps.
        ''' </summary>
        Private Shared _lockObj As New Object

        ''' <summary>
        ''' Private, so instances come only from the factory methods and the data portal. Creating
        ''' any list under a different entity code drops the cache. GetEQUInfoList sets _DTB before
        ''' fetching, so its own fetch does not trigger this.
        ''' </summary>
        Private Sub New()
            If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Never returns Nothing for a missing number; it falls back to the placeholder from
        ''' EmptyEQUInfo carrying pEquNo.
        ''' </summary>
        Public Shared Function GetEQUInfo(pEquNo As String) As EQUInfo
            Dim ret As EQUInfo = EQUInfo.EmptyEQUInfo(pEquNo)
            ContainsCode(pEquNo, ret)
            Return ret
        End Function

        Public Shared Function GetDescription(pEquNo As String) As String
            Return GetEQUInfo(pEquNo).Description
        End Function

        ''' <summary>
        ''' Runs the built SQL directly and bypasses the cache; the result is not stored, and the
        ''' SQL branch of the fetch leaves _currentRowStamp untouched.
        ''' </summary>
        Public Shared Function GetByQD(_qd As SQLBuilder.QD) As EQUInfoList
            Dim sqlText As String = _qd.BuildSQL("", "")
            Dim criteria As New FilterCriteria
            criteria._sqlText = sqlText
            Return Csla.DataPortal.Fetch(Of EQUInfoList)(criteria)
        End Function

        ''' <summary>
        ''' Keeps the cached items whose EquNo appears in the work-order table for the current
        ''' entity; the table name is formed by appending _DTB.
        ''' </summary>
        Public Shared Function GetEquWithTrans() As EQUInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
            Dim list = GetEQUInfoList()
            Dim sqlText = <Script>SELECT DISTINCT EQU_NO FROM velvatix_EAM_WO<%= _DTB %> ORDER BY EQU_NO</Script>.Value
            Dim dt As DataTable = velvatix.Helper.SQLCommander.Extract(sqlText, "", 0)
            ' Used only as a set of trimmed work-order equipment numbers; the values are unused.
            Dim dic As New Dictionary(Of String, Integer)
            For Each row As DataRow In dt.Rows
                dic.Add(row(0).ToString.Trim, 0)
            Next
            Dim ret As New EQUInfoList
            ' A CSLA read-only list rejects Add until IsReadOnly is cleared. Events are suppressed
            ' so adding many items raises no notification per item.
            ret.RaiseListChangedEvents = False
            ret.IsReadOnly = False
            For Each i As EQUInfo In list
                If dic.ContainsKey(i.EquNo) Then
                    ret.Add(i)
                End If
            Next
            ret.IsReadOnly = True
            ret.RaiseListChangedEvents = True
            Return ret
        End Function

        Public Shared Function EmptyEQUInfoList() As EQUInfoList
            Return New EQUInfoList
        End Function

        ''' <summary>
        ''' Newest ROW_STAMP seen in the database, recorded by UpdateLatestRowVersion; when it
        ''' passes _currentRowStamp, the cache is stale.
        ''' </summary>
        Private Shared _latestRowStamp As Byte()
        Private Shared _list As EQUInfoList

        ''' <summary>
        ''' The first branch fetches every row stamped after _currentRowStamp, which is all of them
        ''' after InvalidateCache or at start-up.
        ''' </summary>
        Public Shared Function GetEQUInfoList() As EQUInfoList
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
                _DTB = Context.velvatixContext.CurrentBECode
                _list = Csla.DataPortal.Fetch(Of EQUInfoList)(New FilterCriteria())
                FillTreeCode(_list)

            ElseIf _currentRowStamp IsNot Nothing AndAlso _latestRowStamp IsNot Nothing Then
                ' Example: the cache was loaded up to stamp ...05 and the database now holds
                ' ...07. The fetch returns only rows stamped ...06 and ...07, and it advances
                ' _currentRowStamp to ...07, so later calls skip this block until the latest stamp
                ' rises again.
                If IsRowVersionLater(_latestRowStamp, _currentRowStamp) Then
                    Dim fetched As EQUInfoList = Csla.DataPortal.Fetch(Of EQUInfoList)(New FilterCriteria())
                    Dim modifiedList As New List(Of EQUInfo)
                    For Each item As EQUInfo In fetched
                        ' Finds the cached instance of each changed row, through the dictionary
                        ' when it exists or else by a CompareTo scan. Removing the dictionary
                        ' entry lets the new instance take its key further down.
                        If _equDic IsNot Nothing AndAlso _equDic.ContainsKey(item.EquNo) Then
                            modifiedList.Add(_equDic.Item(item.EquNo))
                            _equDic.Remove(item.EquNo)
                        Else
                            For Each i2 As EQUInfo In _list
                                If i2.CompareTo(item) = 0 Then modifiedList.Add(i2)
                            Next
                        End If
                    Next

                    _list.RaiseListChangedEvents = False
                    _list.IsReadOnly = False
                    ' Old instances are removed before the new ones are appended, so a changed row
                    ' appears only once.
                    For Each item As EQUInfo In modifiedList
                        _list.Remove(item)
                    Next

                    For Each item As EQUInfo In fetched
                        _list.Add(item)
                        ' When the dictionary has not been built yet, it is left alone; GetEQUDic
                        ' builds it later from the refreshed list.
                        If _equDic IsNot Nothing AndAlso Not _equDic.ContainsKey(item.EquNo) Then
                            _equDic.Add(item.EquNo, item)
                        End If
                    Next
                    _list.RaiseListChangedEvents = True
                    _list.IsReadOnly = True
                    ' Tree codes are rebuilt for the whole list because a changed parent alters
                    ' every descendant's path.
                    FillTreeCode(_list)
                End If
            End If
            Return _list
        End Function

        ''' <summary>
        ''' Items with an empty ParentEquNo are roots, and their tree code is their own number. An
        ''' item whose parent chain never reaches a root is not visited and keeps its previous tree
        ''' code.
        ''' </summary>
        Private Shared Sub FillTreeCode(ByVal thelist As EQUInfoList)
            Dim roots As New List(Of EQUInfo)
            For Each i As EQUInfo In thelist
                If String.IsNullOrEmpty(i.ParentEquNo) Then
                    i.SetTreeCode(i.EquNo)
                    roots.Add(i)
                End If
            Next
            For Each root As EQUInfo In roots
                FillTreeCode(root, thelist)
            Next
        End Sub
        ''' <summary>
        ''' Builds slash-separated paths depth-first. Root "P1", child "C1" and grandchild "G1" get
        ''' "P1", "P1/C1" and "P1/C1/G1".
        ''' </summary>
        Private Shared Sub FillTreeCode(ByVal theRoot As EQUInfo, ByVal thelist As EQUInfoList)
            For Each i As EQUInfo In thelist
                If i.ParentEquNo.Equals(theRoot.EquNo) Then
                    i.SetTreeCode(String.Format("{0}/{1}", theRoot.TreeCode, i.EquNo))
                    FillTreeCode(i, thelist)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Matches after trimming both sides, using String.Equals, which is case-sensitive.
        ''' </summary>
        Public Shared Function GetEQUInfoListByLocation(ByVal pLocation As String) As EQUInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
            pLocation = Nz(pLocation, String.Empty).Trim

            Dim ret As New EQUInfoList
            ret.RaiseListChangedEvents = False
            ret.IsReadOnly = False

            Dim myInfoList = (From EQI As EQUInfo In GetEQUInfoList() _
                       Where EQI.Location.Trim.Equals(pLocation) _
                       Select EQI)
            For Each i As EQUInfo In myInfoList
                ret.Add(i)
            Next

            ret.RaiseListChangedEvents = True
            ret.IsReadOnly = True
            Return ret
        End Function


        ''' <summary>
        ''' Resetting the stamp to eight zero bytes makes the next fetch take every row with a
        ''' nonzero stamp. _latestRowStamp is kept.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
            _currentRowStamp = New Byte(7) {}
            _equDic = Nothing
        End Sub

        Private Shared _equDic As Dictionary(Of String, EQUInfo)
        ''' <summary>
        ''' Goes through GetEQUDic, so a lookup may first refresh a stale cache. On a miss, RetInfo
        ''' receives the placeholder for pEquNo.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pEquNo As String, Optional ByRef RetInfo As EQUInfo = Nothing) As Boolean
            If GetEQUDic.ContainsKey(pEquNo) Then
                RetInfo = GetEQUDic.Item(pEquNo)
                Return True
            Else
                RetInfo = EQUInfo.EmptyEQUInfo(pEquNo)
                Return False
            End If
        End Function

        ''' <summary>
        ''' CSLA validation rule that reads the named property by late binding. An empty value
        ''' passes; an unknown number fails with the localized "no such item" message.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, _
       ByVal e As Csla.Validation.RuleArgs) As Boolean

            Dim value As String = CStr(CallByName(Target, _
               e.PropertyName, CallType.Get))
            If String.IsNullOrEmpty(value) Then
                Return True
            End If
            Dim xInfo As EQUInfo = Nothing
            If ContainsCode(value, xInfo) Then
                Return True
            Else
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("EQU"), value)
                Return False
            End If

        End Function

#End Region

#Region " Data Access "
        ''' <summary>
        ''' An empty _sqlText selects the incremental equipment query in DataPortal_Fetch; any other
        ''' text is run as given.
        ''' </summary>
        <Serializable()> _
            Private Class FilterCriteria
            Friend _sqlText As String = String.Empty
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            SyncLock _lockObj
                Me.RaiseListChangedEvents = False
                Me.IsReadOnly = False
                Using connection = New SqlClient.SqlConnection( _
                      velvatix.Helper.Database.LanletecConnection)

                    connection.Open()
                    If Not String.IsNullOrEmpty(criteria._sqlText) Then
                        Using command As SqlClient.SqlCommand = _
                        connection.CreateSQLCommand()
                            command.CommandText = criteria._sqlText
                            Using dataReader = _
                                New Csla.Data.SafeDataReader( _
                                    command.ExecuteReader)
                                While dataReader.Read
                                    Dim t As EQUInfo = EQUInfo.GetEQUInfo(dataReader)
                                    Me.Add(t)
                                End While
                            End Using
                        End Using
                    Else

                        Using cmd = connection.CreateSQLCommand()
                            With cmd
                                ' Only rows stamped after _currentRowStamp are read, which is what
                                ' makes the refresh in GetEQUInfoList incremental.
                                .CommandText = <SqlText>SELECT * FROM velvatix_EQUIPMENT WHERE DTB= @DTB AND ROW_STAMP > @ROW_STAMP </SqlText>.Value.Trim
                                .Parameters.AddWithValue("@DTB", _DTB)
                                ' Typed as an 8-byte Timestamp so the byte array compares as a
                                ' rowversion rather than as binary text.
                                Dim param = .Parameters.Add("@ROW_STAMP", System.Data.SqlDbType.Timestamp, 8)
                                param.Value = _currentRowStamp
                                Using dataReader = New Csla.Data.SafeDataReader(.ExecuteReader)
                                    While dataReader.Read
                                        Dim equi As EQUInfo = EQUInfo.GetEQUInfo(dataReader)
                                        Me.Add(equi)
                                    End While
                                End Using
                            End With
                        End Using

                        Using cmd = connection.CreateSQLCommand()
                            With cmd
                                ' The highest stamp for the entity becomes the new starting point.
                                ' When the entity has no rows, the result is DBNull and the old
                                ' stamp stays.
                                .CommandText = <SqlText>SELECT max(ROW_STAMP) FROM velvatix_EQUIPMENT WHERE DTB= @DTB</SqlText>.Value.Trim
                                .Parameters.AddWithValue("@DTB", _DTB)
                                Dim rt = cmd.ExecuteScalar
                                If (rt IsNot Nothing) AndAlso Not IsDBNull(rt) Then
                                    _currentRowStamp = CType(rt, Byte())
                                End If
                            End With
                        End Using
                    End If
                End Using
                Me.IsReadOnly = True
                Me.RaiseListChangedEvents = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Rebuilt when missing, when the entity changed, or when the database holds newer rows.
        ''' GetEQUInfoList runs first, so the dictionary mirrors the refreshed list; a duplicate
        ''' EquNo would make Add throw.
        ''' </summary>
        Private Shared Function GetEQUDic() As Dictionary(Of String, EQUInfo)
            If _equDic Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode OrElse _
                (_currentRowStamp IsNot Nothing AndAlso _latestRowStamp IsNot Nothing AndAlso IsRowVersionLater(_latestRowStamp, _currentRowStamp)) Then
                Dim list = GetEQUInfoList()
                _equDic = New Dictionary(Of String, EQUInfo)
                For Each c As EQUInfo In list
                    _equDic.Add(c.EquNo, c)
                Next
            End If
            Return _equDic

        End Function

        ''' <summary>
        ''' Same zero value that InvalidateCache restores.
        ''' </summary>
        Private Shared _currentRowStamp As Byte() = {0, 0, 0, 0, 0, 0, 0, 0}
        ''' <summary>
        ''' Compares two rowstamps if the first row version is later than the second.
        ''' </summary>
        ''' <param name="arr1">The first row version</param>
        ''' <param name="arr2">The second row version</param>
        ''' <returns>True if the first is later than the second, False otherwise.</returns>
        Private Shared Function IsRowVersionLater(ByVal arr1 As Byte(), ByVal arr2 As Byte()) As Boolean
            ' Compares bytes from index 0 as big-endian, and the first differing byte decides. For
            ' example, {…,1,0} against {…,0,255} returns True at the first of those two bytes.
            ' Equal arrays return False. arr2 must be at least as long as arr1.
            For i = 0 To arr1.Count - 1
                If arr1(i) > arr2(i) Then
                    Return True
                ElseIf arr1(i) < arr2(i) Then
                    Return False
                End If
            Next
            Return False
        End Function

        Public Shared Sub UpdateLatestRowVersion(ByVal theDB As String)
            Try
                ' An empty code or "***" leaves the latest stamp unchanged.
                If String.IsNullOrEmpty(theDB) OrElse theDB = "***" Then Return
                SyncLock _lockObj
                    ' The entity code is embedded with quotes doubled; failures are logged instead
                    ' of thrown, so the cache simply stays as it is.
                    Dim sqlText = <Script>SELECT MAX(ROW_STAMP) FROM velvatix_EQUIPMENT WHERE DTB='<%= theDB.Replace("'", "''") %>'</Script>.Value
                    _latestRowStamp = SQLCommander.GetScalarRowStamp(sqlText, "")
                End SyncLock
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub

#End Region

#Region "IQueryWorkSheet"
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return velvatix.Helper.Action.CommandOf(shortcut)
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "Equipment"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "EquipmentList"
        End Function

        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            ' Entries and their spelling are returned as they stand, with "Seperator" appearing
            ' between groups.
            Dim test As String() = {"View", "Meter", "MeterReading", "WO", "Seperator", "Amend", "PostRevision", "Seperator", "Document"}
            Return test
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return GetType(EQU).ToString
        End Function

        ''' <summary>
        ''' Calls AdjustMeters on each item that has either meter adjustment set, and returns how
        ''' many items were adjusted, boxed as Object.
        ''' </summary>
        Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Dim cnt As Integer = 0
            For Each i In Me
                If i.Meter1Adjustment.HasValue OrElse i.Meter2Adjustment.HasValue Then
                    i.AdjustMeters()
                    cnt += 1
                End If

            Next
            Return cnt

        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

        End Sub


#End Region


    End Class

End Namespace
