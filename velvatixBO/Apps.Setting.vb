Imports System.Data.SqlClient
Imports velvatix.Helper

Namespace Apps
    ''' <summary>
    ''' Named groups of settings of the current entity (velvatix_RFMSC, table code SET; the key is
    ''' the setting id, the data "key=value&amp;..."; keys are kept in lower case). As a worksheet
    ''' function, =Setting(id, key[, default]) gives one value.
    ''' </summary>
    Public Class Setting
        Inherits FlexCel.Core.TUserDefinedFunction
        Private Const TBL As String = "SET"
        Private Shared ReadOnly _cache As New Dictionary(Of String, Dictionary(Of String, String))

        Public Sub New(ByVal functionName As String)
            MyBase.New(functionName)
        End Sub

        Public Shared Function GetCurrentSettingOf(ByVal id As String) As Dictionary(Of String, String)
            ' The cache key joins the current entity code and the setting id, e.g. "E1:print", so
            ' each entity keeps its own copy of the same id.
            Dim key As String = Context.velvatixContext.CurrentBECode & ":" & id
            SyncLock _cache
                ' Loads from the repository only on a miss; the lock keeps concurrent first reads
                ' from both writing the entry. The cached dictionary itself is returned, so
                ' callers that change values must copy it first.
                If Not _cache.ContainsKey(key) Then _cache(key) = New RFMSCRepository(TBL).LoadFromRepository(id).SplitToParaDic(True)
                Return _cache(key)
            End SyncLock
        End Function

        ''' <summary>lanletec://setting?id=X&amp;key=value...: the values (all but id) join the stored ones.</summary>
        Public Shared Sub SaveSetting(ByVal args As velvatixCmdArgs)
            Dim id As String = args.GetValueByKey("id", String.Empty)
            If String.IsNullOrEmpty(id) Then ExceptionThower.BusinessRuleStop("Setting id is missing. Syntax: lanletec://setting?id=settingId&key=value")
            ' A copy, so the cached dictionary is not altered before the save succeeds; the
            ' case-insensitive comparer merges keys that differ only in case.
            Dim dic = New Dictionary(Of String, String)(GetCurrentSettingOf(id), StringComparer.OrdinalIgnoreCase)
            For Each kv In args.GetDictionary()
                ' Empty keys and the id itself are skipped, and keys are lowered so Evaluate's
                ' lowered lookup finds them, e.g. ?id=print&Copies=2 stores copies=2 under print.
                If kv.Key <> String.Empty AndAlso Not kv.Key.Equals("id", StringComparison.OrdinalIgnoreCase) Then dic(kv.Key.ToLower) = kv.Value
            Next
            Dim rep As New RFMSCRepository(TBL)
            rep.SaveToRepository(id, dic.DumpToString)
            ' Clears every entry, for all entities and ids, so the next read of any setting
            ' reloads it.
            SyncLock _cache
                _cache.Clear()
            End SyncLock
        End Sub

        ''' <summary>Every setting of the current entity as rows Id, Key, Value.</summary>
        Public Shared Function GetSettingTable(ByVal tableName As String) As DataTable
            Dim dt As New DataTable(tableName)
            dt.Columns.Add("Id") : dt.Columns.Add("Key") : dt.Columns.Add("Value")
            ' Reads the table directly rather than through the cache, so it reflects stored data
            ' even for ids never loaded.
            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlCommand = cn.CreateCommand
                    cm.CommandText = "SELECT KEY_FIELDS, PSM_DATA FROM velvatix_RFMSC WHERE VELVATIX_DB = @db AND VELVATIX_TB = @tb ORDER BY KEY_FIELDS"
                    cm.Parameters.AddWithValue("@db", Context.velvatixContext.CurrentBECode)
                    cm.Parameters.AddWithValue("@tb", TBL)
                    Using dr = cm.ExecuteReader
                        While dr.Read
                            ' A null data column yields no rows for that id; the id is trimmed.
                            For Each kv In StrUtilities.DNz(dr(1), String.Empty).SplitToParaDic(True)
                                dt.Rows.Add(StrUtilities.DNz(dr(0), String.Empty).Trim, kv.Key, kv.Value)
                            Next
                        End While
                    End Using
                End Using
            End Using
            Return dt
        End Function

        Public Overrides Function Evaluate(ByVal arguments As FlexCel.Core.TUdfEventArgs, ByVal parameters() As Object) As Object
            Dim e As FlexCel.Core.TFlxFormulaErrorValue = FlexCel.Core.TFlxFormulaErrorValue.ErrValue
            Dim id As String = String.Empty, key As String = String.Empty, fallback As String = String.Empty
            ' Fewer than two arguments gives the #VALUE! error.
            If parameters Is Nothing OrElse parameters.Length < 2 Then Return e
            ' TryGetString may replace e with another error value, which is then returned.
            If Not TryGetString(arguments.Xls, parameters(0), id, e) OrElse Not TryGetString(arguments.Xls, parameters(1), key, e) Then Return e
            If parameters.Length > 2 AndAlso Not TryGetString(arguments.Xls, parameters(2), fallback, e) Then Return e
            Try
                ' The key is lowered to match stored keys; a missing key gives the fallback, which
                ' is empty without a third argument.
                Return GetCurrentSettingOf(id).GetValueByKey(key.ToLower, fallback)
            Catch ex As Exception
                ' Load failures are logged and surface in the cell as the error value rather than
                ' raising.
                TextLogger.Log(ex)
                Return e
            End Try
        End Function
    End Class
End Namespace
