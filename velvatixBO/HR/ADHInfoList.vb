' Loads and caches the read-only advance headers of the current business entity and answers
' lookups by advance number. GetADHInfoList fetches all rows for the BE code held in _DTB and
' keeps them in a shared list. GetADHDic indexes that list by Code, and ContainsCode, GetADHInfo
' and GetDescription read through it. Both caches are rebuilt when the current BE code no longer
' matches _DTB, or after InvalidateCache clears them. GetADHInfoListByQD runs a query built from a
' QD and returns a list that is not cached.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.DataAccess
Namespace HR
<Serializable()> _
Public Class ADHInfoList
    Inherits ReadOnlyListBase(Of ADHInfoList, ADHInfo)
    Implements IQueryWorkSheet

    Private Const _SUNTB As String = ""
    Shared _list As ADHInfoList
    Shared _adhDic As Dictionary(Of String, ADHInfo)
    Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Serializes DataPortal_Fetch runs across threads.
    ''' </summary>
    Shared _lockObj As New Object

#Region " Business Methods "

    ''' <summary>
    ''' Writes the advances whose Code lies between Code_From and Code_To inclusive, by string
    ''' comparison, to an XML file. For example, a range of "A100" to "A200" takes "A150" but not
    ''' "A2000". Each in-range item is loaded as a full ADH through ADH.GetBO and added as a row by
    ''' the ObjectAdapter, and the count of rows written is returned.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(ADH).ToString)
        Dim adapter As New Csla.Data.ObjectAdapter
        For Each Pinfo As ADHInfo In GetADHInfoList
            If Pinfo.Code >= Code_From AndAlso Pinfo.Code <= Code_To Then
                adapter.Fill(dt, ADH.GetBO(Pinfo.ToString))
            End If
        Next
        Try
            ' Removes the state columns named here so only data fields are written; the empty
            ' Catch ignores the error that removing an absent column raises.
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        For Each column As DataColumn In dt.Columns
            ' Each column is written as an XML attribute, so every row becomes a single element.
            column.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function


    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode 'must set before of select
    End Sub

    Public Shared Function GetADHInfo(ByVal pAdvNo As String) As ADHInfo
        Dim retval As ADHInfo = ADHInfo.EmptyADHInfo(pAdvNo)
        ContainsCode(pAdvNo, retval)
        Return retval
    End Function

    Public Shared Function GetDescription(ByVal pAdvNo As String) As String
        Return GetADHInfo(pAdvNo).Description
    End Function
    Public Shared Function GetADHInfoList() As ADHInfoList
        ' Refetches when nothing is cached or when the current BE code differs from the one the
        ' cache was built for. _DTB is updated first because the fetch binds it to @DTB.
        If _list Is Nothing Or Not _DTB = Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of ADHInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Function GetADHInfoListByQD(ByVal pQD As QD) As ADHInfoList
        If Not _DTB = Context.velvatixContext.CurrentBECode Then
            ADHInfoList.InvalidateCache()
        End If
        ' Works on a clone so the caller's QD keeps its filters. With no filters, a filter with
        ' value "<ALL>" on ADH\LINE_NO is added before BuildSQL. The result is not stored in the
        ' shared cache.
        Dim qd1 As QD = pQD.Clone
        If qd1.Filters.Count = 0 Then qd1.AddFilter("ADH\LINE_NO", "", "<ALL>", "")
        Dim sql As String = qd1.BuildSQL("", "")
        Dim criteria As New FilterCriteria
        criteria._sqlText = sql
        Return DataPortal.Fetch(Of ADHInfoList)(criteria)
    End Function

    Public Shared Function EmptyADHInfoList() As ADHInfoList
        If Not _DTB = Context.velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Return New ADHInfoList
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
        _adhDic = Nothing
    End Sub
    ''' <summary>
    ''' Returns True and the cached info when the code is a key in the dictionary; otherwise RetInfo
    ''' is an empty info carrying the requested code. Keys must match exactly, so neither "A1 " nor
    ''' "a1" finds "A1".
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pAdvNo As String, Optional ByRef RetInfo As ADHInfo = Nothing) As Boolean
        RetInfo = ADHInfo.EmptyADHInfo(pAdvNo)
        If GetADHDic.ContainsKey(pAdvNo) Then
            RetInfo = GetADHDic()(pAdvNo)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Validation-rule form: reads the checked property by name from Target and passes empty or
    ''' Nothing values. Any other value not found fails with the NOSUCHITEM resource text, filled
    ''' with the ADH resource text and the code.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim pAdvNo As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(pAdvNo) Then Return True
        If ContainsCode(pAdvNo) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("ADH"), pAdvNo)
            Return False
        End If
    End Function

#End Region
#Region " Data Access "
    <Serializable()> _
    Private Class FilterCriteria
        Public _sqlText As String = String.Empty
    End Class
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' Turning off list-changed events and the read-only flag lets Add fill the list; both are
        ' set back once the reader is drained.
        SyncLock _lockObj
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Using connection As New SqlClient.SqlConnection(Database.LanletecConnection)
                connection.Open()
                Using command As SqlClient.SqlCommand = connection.CreateSQLCommand()
                    ' Without SQL text, the fetch selects every header whose DTB equals _DTB, with
                    ' Nothing sent as an empty string. Given SQL text runs as written, with no DTB
                    ' parameter.
                    If String.IsNullOrEmpty(criteria._sqlText) Then
                        command.CommandText = <SqlText>SELECT * FROM velvatix_HR_ADVHDR WHERE DTB=@DTB</SqlText>.Value.Trim
                        command.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    Else
                        command.CommandText = criteria._sqlText
                    End If
                    Using dr As New SafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Dim info As ADHInfo = ADHInfo.GetADHInfo(dr)
                            Me.Add(info)
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End SyncLock

    End Sub


#End Region

    Private Shared Function GetADHDic() As Dictionary(Of String, ADHInfo)
        Dim dic As Dictionary(Of String, ADHInfo) = _adhDic
        ' Rebuilds when the dictionary is missing or the BE code changed, and dic.Add throws if
        ' two infos share a Code. The new dictionary is stored only once it is complete.
        If dic Is Nothing OrElse Not _DTB = Context.velvatixContext.CurrentBECode Then
            dic = New Dictionary(Of String, ADHInfo)
            For Each info As ADHInfo In ADHInfoList.GetADHInfoList()
                dic.Add(info.Code, info)
            Next
            _adhDic = dic
        End If
        Return dic
    End Function

#Region " IQueryWorkSheet "

    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        ' Shortcut "L" maps to "Lock" here; every other shortcut goes to the shared Action
        ' mapping.
        If shortcut = "L" Then
            Return "Lock"
        Else
            Return velvatix.Helper.Action.CommandOf(shortcut)
        End If
    End Function
    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "ADH"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "AdvanceHeader"
    End Function
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return New String() {"Create", "Amend", "Delete", "Seperator", "Verify", "Approve", "Document"}
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return Me.GetType.ToClassSchemaName
    End Function
    ''' <summary>
    ''' Returns 0 without posting anything, and UnlockAll below has an empty body.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function
    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub
#End Region

End Class
End Namespace
