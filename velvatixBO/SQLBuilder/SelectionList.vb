Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace SQLBuilder

    ''' <summary>
    ''' The fields a data source offers: its columns (declared in its QDA, else read from the table),
    ''' the columns of its ext links, and those of its links, as paths "LA\CA\ACCNT_NAME".
    ''' </summary>
    Public NotInheritable Class SelectionList
        ''' <summary>
        ''' Collect starts at depth 1 and recurses into a linked source only while depth is below
        ''' this limit, so non-ext links are expanded at most two hops deep, as in "LA\L1\L2\COL".
        ''' Ext links are still merged at the deepest level.
        ''' </summary>
        Private Const MaxDepth As Integer = 3
        ''' <summary>
        ''' Guards both caches. The .NET Monitor behind SyncLock is reentrant, so Columns can take
        ''' this lock while GetSelectionList already holds it on the same thread.
        ''' </summary>
        Private Shared ReadOnly _lock As New Object
        ''' <summary>
        ''' Column lists keyed "table|connection string". A hit returns the cached instance itself.
        ''' </summary>
        Private Shared _columns As New Dictionary(Of String, List(Of Field))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Finished selection lists keyed "BE code|table".
        ''' </summary>
        Private Shared _lists As New Dictionary(Of String, List(Of Field))(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        ''' <summary>A fresh copy of the source's fields; an unknown source gives an empty list.</summary>
        Public Shared Function GetSelectionList(ByVal table As String) As List(Of Field)
            ' The current BE code is part of the key, so each entity builds its own list for the
            ' same table name.
            Dim key As String = Context.velvatixContext.CurrentBECode & "|" & If(table, String.Empty).Trim
            Dim l As List(Of Field) = Nothing
            ' The whole build runs under the lock, so concurrent first requests for a key build it
            ' once.
            SyncLock _lock
                If Not _lists.TryGetValue(key, l) Then
                    l = New List(Of Field)
                    Dim q As QDA = QDAInfoList.GetSchema(table)
                    ' An unknown source still stores an empty list, so later calls do not look it
                    ' up again.
                    If q IsNot Nothing Then Collect(q, q.Code, l, 1, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                    _lists(key) = l
                End If
            End SyncLock
            ' The returned list is new, so adding or removing items leaves the cached list as it
            ' was. Each item is whatever CloneFilter returns.
            Return l.Select(Function(f) f.CloneFilter).ToList
        End Function

        ''' <summary>
        ''' seen holds the source codes on the current path only. Each recursive call receives its
        ''' own copy, so one source may appear under two sibling links but never twice along one
        ''' chain.
        ''' </summary>
        Private Shared Sub Collect(ByVal q As QDA, ByVal path As String, ByVal l As List(Of Field), ByVal depth As Integer, ByVal seen As HashSet(Of String))
            seen.Add(q.Code)
            ' Own columns are placed under path, so with path "LA" the column ACCNT_NAME becomes
            ' "LA\ACCNT_NAME".
            For Each f In Columns(q, q.LookUp)
                l.Add(Rebase(f, path))
            Next
            For Each lnk In q.Links
                Dim target As QDA = If(lnk.Value.@source Is Nothing, Nothing, QDAInfoList.GetSchema(lnk.Value.@source))
                ' Ext columns go under the current path, not the link key. When a code is already
                ' present, the earlier field is kept.
                If lnk.Value.@ext = "Y" Then
                    For Each f In Columns(target, If(target Is Nothing, lnk.Value.@lookup, target.LookUp))
                        If Not l.Any(Function(x) x.Code.Equals(path & "\" & f.Code, StringComparison.OrdinalIgnoreCase)) Then l.Add(Rebase(f, path))
                    Next
                ElseIf depth < MaxDepth Then
                    ' A link whose source has no schema lists its lookup table's columns under the
                    ' link key and is not followed further.
                    If target Is Nothing Then
                        For Each f In Columns(Nothing, lnk.Value.@lookup)
                            l.Add(Rebase(f, path & "\" & lnk.Key))
                        Next
                    ElseIf Not seen.Contains(target.Code) Then
                        Collect(target, path & "\" & lnk.Key, l, depth + 1, New HashSet(Of String)(seen, StringComparer.OrdinalIgnoreCase))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Only the code, type and description carry over to the rebased field.
        ''' </summary>
        Private Shared Function Rebase(ByVal f As Field, ByVal path As String) As Field
            Dim n As New Field("", path & "\" & f.Code, "", f.FType)
            n.DecorateDescriptn(f.Description)
            Return n
        End Function

        ''' <summary>
        ''' The columns of one table as fields coded by column name: the QDA's declared fields, else
        ''' the columns SQL Server reports for the table (cached). Unreadable tables give none.
        ''' </summary>
        Friend Shared Function Columns(ByVal q As QDA, ByVal lookup As String) As List(Of Field)
            ' Declared fields take precedence and are not cached. Type "uni" becomes an empty
            ' type.
            If q IsNot Nothing AndAlso q.DeclaredFields.Count > 0 Then
                Return q.DeclaredFields.Select(Function(d)
                                                   Dim f As New Field("", d.Node, "", If(d.Type = "uni", "", d.Type))
                                                   f.DecorateDescriptn(d.Name)
                                                   Return f
                                               End Function).ToList
            End If
            Dim table As String = QD.ResolveTable(If(lookup, String.Empty), Context.velvatixContext.CurrentBECode, Context.velvatixContext.CurrentLDG)
            Dim con As String = If(q Is Nothing, String.Empty, q.ConStr)
            Dim l As List(Of Field) = Nothing
            SyncLock _lock
                ' Returning inside SyncLock still releases the lock.
                If _columns.TryGetValue(table & "|" & con, l) Then Return l
            End SyncLock
            l = New List(Of Field)
            ' The name is concatenated into SQL, so only plain names pass this pattern.
            ' "dbo.ACCNT" passes, while "[dbo].[ACCNT]" gives an empty list, which is cached like
            ' any other.
            If Regex.IsMatch(table, "^[A-Za-z_][A-Za-z0-9_.]*$") Then
                Try
                    ' WHERE 1=0 returns no rows but still yields the column schema.
                    For Each c As DataColumn In SQLCommander.Extract("SELECT * FROM " & table & " WHERE 1=0", con, 0).Columns
                        l.Add(New Field("", c.ColumnName, "", TypeOfColumn(c)))
                    Next
                Catch ex As Exception
                    ' After a failure, whatever was gathered (usually nothing) is cached, so the
                    ' table is not queried again until InvalidateCache.
                    TextLogger.Log(ex)
                End Try
            End If
            SyncLock _lock
                _columns(table & "|" & con) = l
            End SyncLock
            Return l
        End Function

        ''' <summary>Date time columns are Date; columns named like dates SD (not UPDATED_BY, UPDATED_TIME), like periods SP; numbers N (decimals) or N1.</summary>
        Private Shared Function TypeOfColumn(ByVal c As DataColumn) As String
            ' The order of the checks matters. Name checks run before numeric ones, so a decimal
            ' column named "PERIOD_NO" gives SP, not N.
            If c.DataType Is GetType(Date) Then Return "Date"
            ' The lookahead skips DATE when it is directly followed by "D_". "DOC_DATE" gives SD,
            ' while "UPDATED_BY" does not match here.
            If c.ColumnName.MatchesRegExp("DATE(?!D_)", True) Then Return "SD"
            If c.ColumnName.MatchesRegExp("PERIOD|PRD$|PERD$", True) Then Return "SP"
            If c.DataType Is GetType(Decimal) OrElse c.DataType Is GetType(Double) OrElse c.DataType Is GetType(Single) Then Return "N"
            If c.DataType Is GetType(Integer) OrElse c.DataType Is GetType(Long) OrElse c.DataType Is GetType(Short) OrElse c.DataType Is GetType(Byte) Then Return "N1"
            ' Strings, booleans and any other types get an empty type.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Whether pCode (with or without the leading source code) is one of the source's fields;
        ''' RetField receives it.
        ''' </summary>
        Public Shared Function ContainsField(ByVal table As String, ByVal pCode As String, Optional ByRef RetField As Field = Nothing) As Boolean
            Dim c As String = Field.NormalizeCode(pCode)
            Dim l = GetSelectionList(table)
            ' The code is tried as given first, then prefixed with table. With table "LA" and code
            ' "ACCNT_NAME", the second try looks for "LA\ACCNT_NAME".
            RetField = l.FirstOrDefault(Function(f) f.Code.Equals(c, StringComparison.OrdinalIgnoreCase))
            If RetField Is Nothing Then RetField = l.FirstOrDefault(Function(f) f.Code.Equals(table & "\" & c, StringComparison.OrdinalIgnoreCase))
            Return RetField IsNot Nothing
        End Function

        Public Shared Sub InvalidateCache()
            SyncLock _lock
                ' The dictionaries are replaced rather than cleared, so column lists already
                ' returned by Columns are left as they are.
                _columns = New Dictionary(Of String, List(Of Field))(StringComparer.OrdinalIgnoreCase)
                _lists = New Dictionary(Of String, List(Of Field))(StringComparer.OrdinalIgnoreCase)
            End SyncLock
        End Sub

    End Class

End Namespace
