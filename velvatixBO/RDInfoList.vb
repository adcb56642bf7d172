Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context

''' <summary>The report definitions (velvatix_RDLC), cached per entity.</summary>
<Serializable()>
Public Class RDInfoList
    Inherits ReadOnlyListBase(Of RDInfoList, RDInfo)

    ''' <summary>
    ''' The cached list is shared by every caller in the process and holds the report definitions of
    ''' one business entity at a time.
    ''' </summary>
    Private Shared _list As RDInfoList
    ''' <summary>
    ''' Holds the entity code the cached list was loaded for. GetRDInfoList compares it with the
    ''' current code on every call.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared ReadOnly _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetRDInfoList() As RDInfoList
        SyncLock _lockObj
            ' The list reloads when nothing is cached or the entity has changed. Example: a list
            ' loaded for "A" is fetched again the first time it is asked for under "B".
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of RDInfoList)(New Criteria)
            End If
            Return _list
        End SyncLock
    End Function

    ''' <summary>
    ''' This does not take the lock and leaves _DTB as it is. The next GetRDInfoList call sees
    ''' Nothing and fetches again.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' A Nothing code is treated as empty and the code is trimmed. On a miss, RetInfo is set to a
    ''' new RDInfo that carries only that code, so RetInfo is never left as Nothing.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal code As String, Optional ByRef RetInfo As RDInfo = Nothing) As Boolean
        Dim c As String = If(code, String.Empty).Trim
        RetInfo = GetRDInfoList.FirstOrDefault(Function(i) i.Code = c)
        If RetInfo IsNot Nothing Then Return True
        RetInfo = New RDInfo With {._reportDefinition = c}
        Return False
    End Function

    ''' <summary>Validation rule: the property is empty or names a report definition.</summary>
    Public Shared Function LiveOrEmptyCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The property is read by name through late binding. A null value becomes empty, and an
        ' empty value passes the rule.
        Dim code As String = StrUtilities.DNz(CallByName(Target, e.PropertyName, CallType.Get), String.Empty).Trim
        If code = String.Empty OrElse ContainsCode(code) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("RD"), code)
        Return False
    End Function

    <Serializable()>
    Private Class Criteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                ' The list keeps the row order, so entries are sorted by REPORT_DEFINITION.
                cm.CommandText = "SELECT * FROM velvatix_RDLC ORDER BY REPORT_DEFINITION"
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(RDInfo.GetRDInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
