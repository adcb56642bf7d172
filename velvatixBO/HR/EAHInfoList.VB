Imports Csla.Serialization
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix
Imports velvatix.Helper
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess
Namespace HR
<Serializable()> _
Public Class EAHInfoList
    Inherits ReadOnlyListBase(Of EAHInfoList, EAHInfo)
    Implements IQueryWorkSheet

#Region " TransferOut "

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String _
                                       , ByVal FileName As String) As Integer


        Dim Table As New DataTable(GetType(EAH).ToString)
        Dim oa As New ObjectAdapter

        For Each x As EAHInfo In GetEAHInfoList
            If x.Code < Code_From OrElse x.Code > Code_To Then Continue For
            oa.Fill(table, EAH.GetBO(x.ToString))
        Next
        Try
            Table.Columns.Remove("IsNew")
            Table.Columns.Remove("IsValid")
            Table.Columns.Remove("IsSavable")
            Table.Columns.Remove("IsDeleted")
            Table.Columns.Remove("IsDirty")
            Table.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try
        For Each X As DataColumn In Table.Columns
            X.ColumnMapping = MappingType.Attribute
        Next
        Table.WriteXml(FileName)
        Return Table.Rows.Count
    End Function

#End Region

#Region " Report "
    Public Shared Function GetMyReportDataset() As System.Collections.Generic.List(Of DataTable)
        'invalid cache (make sure out of date infomation is post)
        InvalidateCache()
        Dim ls As System.Collections.Generic.List(Of EAHInfo) = GetEAHInfoList().ToList
        'load business objects into datatable
        Dim x As New ObjectShredder(Of EAHInfo)
        Dim r As New System.Collections.Generic.List(Of DataTable)
        r.Add(x.Shred(ls, Nothing, LoadOption.OverwriteChanges))
        Return r
    End Function
#End Region

#Region " CSLA Criteria "

    <Serializable()> _
    Private Class FilterCriteria
        Public _SqlText As String
        Public Sub New()
            _SqlText = String.Empty
        End Sub
    End Class

#End Region

#Region " Constructor "

    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

#End Region

#Region " Factory Get "

    Public Shared Function GetEAHInfo(ByVal pAppraisalNo As Integer) As EAHInfo
        Dim RetIndex As EAHInfo = EAHInfo.EmptyEAHInfo(pAppraisalNo)
        EAHInfoList.ContainsCode(pAppraisalNo, RetIndex)
        Return RetIndex
    End Function

    Public Shared Function GetDescription(ByVal pAppraisalNo As Integer) As String
        Return GetEAHInfo(pAppraisalNo).Description
    End Function

    Private Shared _list As EAHInfoList
    Private Shared _lockObj As Object = New Object

    Private Shared _DTB As String = String.Empty

    Public Shared Function GetEAHInfoList() As EAHInfoList
        If _list Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = Context.velvatixContext.CurrentBECode
                Dim BO As EAHInfoList = DataPortal.Fetch(Of EAHInfoList)(New FilterCriteria())
                _list = ApplyDAG(BO)
            End SyncLock
        End If
        Return _list
    End Function

    Private Shared Function ApplyDAG(ByVal fulllist As EAHInfoList) As EAHInfoList
        Dim zlist As New EAHInfoList
        zlist.RaiseListChangedEvents = False
        zlist.IsReadOnly = False
        For Each x As EAHInfo In fulllist
            If EMPInfoList.ContainsCode(x.EmplCode, Nothing) = False Then
                Continue For
            End If
            zlist.Add(x)
        Next
        zlist.IsReadOnly = True
        zlist.RaiseListChangedEvents = True

        Return zlist
    End Function

    Public Shared Function EmptyEAHInfoList() As EAHInfoList
        Return New EAHInfoList
    End Function


    Public Shared Function GetEAHInfoListByQD(ByVal _qd As SQLBuilder.QD) As EAHInfoList
        If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
        Dim sql As String = _qd.BuildSQL("", "")

        Dim crt As New FilterCriteria
        crt._SqlText = sql
        Dim BO As EAHInfoList = DataPortal.Fetch(Of EAHInfoList)(crt)
        Return ApplyDAG(BO)
    End Function

    Public Shared Function GetEAHInfoListByEmpl(ByVal pEmplCode As String) As EAHInfoList
        If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()
        Dim v As New EAHInfoList
        v.RaiseListChangedEvents = False
        v.IsReadOnly = False
        For Each x As EAHInfo In GetEAHInfoList()
            If x.EmplCode.Trim.Equals(pEmplCode.Trim) = False Then Continue For
            v.Add(x)
        Next
        v.IsReadOnly = True
        v.RaiseListChangedEvents = True

        Return v
    End Function
#End Region

#Region " Validaiton Rules "

    Public Shared Sub InvalidateCache()
        EAHInfoList._list = Nothing
        EAHInfoList._eahDic = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pAppraisalNo As Int32 _
                                        , Optional ByRef RetInfo As EAHInfo = Nothing) As Boolean
        RetInfo = EAHInfo.EmptyEAHInfo(pAppraisalNo)
        If GetEAHDic.ContainsKey(pAppraisalNo) = True Then
            RetInfo = GetEAHDic.Item(pAppraisalNo)
            Return True
        Else : Return False
        End If
    End Function

    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean

        Dim sKey As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(sKey) Then Return True
        If sKey.ToInteger <= 0 Then Return True
        If ContainsCode(CInt(sKey)) Then Return True
        e.Description = String.Format(Velvatix.Helper.SatResourceProxy.ResStr("NOSUCHITEM"), Velvatix.Helper.SatResourceProxy.ResStr("EAH"), sKey)
        Return False

    End Function

#End Region

#Region " Data Access "

    Private Shadows Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                If Not String.IsNullOrEmpty(criteria._SqlText) Then
                    cm.CommandText = criteria._SqlText
                Else : cm.CommandText = <Script>SELECT * FROM velvatix_HR_APPRHDR<%= _DTB %></Script>.Value.Trim
                End If
                Using dr As New SafeDataReader(cm.ExecuteReader)

                    While dr.Read
                        Dim obj As EAHInfo = EAHInfo.GetEAHInfo(dr)
                        Me.Add(obj)
                    End While

                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

#Region " Optimization Tools "
    Private Shared _eahDic As Dictionary(Of String, EAHInfo)
    Private Shared Function GetEAHDic() As Dictionary(Of String, EAHInfo)
        If _eahDic Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
            _eahDic = New Dictionary(Of String, EAHInfo)
            For Each x As EAHInfo In GetEAHInfoList()
                _eahDic.Add(x.Code, x)
            Next
        End If
        Return _eahDic
    End Function
#End Region

#Region " IQueryWorkSheet Interface "

    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Select Case shortcut
            Case "L" : Return "Lock"
            Case "DT" : Return "AmendDetails"
            Case Else : Return Velvatix.Helper.Action.CommandOf(shortcut)
        End Select
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "EAH"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "EmployeeAppraisal"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return New String() {"Create", "Amend", "Delete", "|", "GenerateList", "AmendDetails", "Lock", "|", "Document"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return Me.GetType().ToClassSchemaName
    End Function
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

    End Sub

#End Region

End Class
End Namespace
