' Keeps a shared, read-only cache of NAInfo records for the current business entity code, loaded
' from SSRFADD rows whose SUN_DB matches that code, and offers lookup, validation and export
' helpers over it. GetNAInfoList loads the list through the data portal, under a lock, when the
' list is absent or the entity code has changed. GetNADic builds a dictionary keyed by Code from
' that list when it is needed. GetDebtorsWithTrans and GetCreditorWithTrans run a ledger query and
' keep only cached entries whose AddCode appears in its first column. InvalidateCache clears both
' the list and the dictionary so that the next call reloads them.
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports System.Data.SqlClient
Namespace LA

<Serializable()> _
Public Class NAInfoList
    Inherits Csla.ReadOnlyListBase(Of NAInfoList, NAInfo)

#Region " Business Methods "
    Private Shared _DTB As String = String.Empty
    Private Shared _list As NAInfoList
    Private Shared _naDic As Generic.Dictionary(Of String, NAInfo)
    Private Shared _lockObj As New Object()

    ''' <summary>
    ''' Codes are compared as strings, so the range is lexical: From "A10" To "A20" also takes
    ''' "A100". Each matching code is reloaded as a full NA object, which becomes one row, and the
    ''' row count is returned.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(NA).ToString())
        Dim oa As New Csla.Data.ObjectAdapter
        For Each Nai As NAInfo In GetNAInfoList
            If Nai.Code >= Code_From AndAlso Nai.Code <= Code_To Then
                oa.Fill(dt, NA.GetBO(Nai.Code))
            End If
        Next
        ' All removals share one Try, so a missing column stops the removals there and the columns
        ' after it stay in the output.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        ' Each column is written as an attribute of its row element instead of as a child element.
        For Each dc As DataColumn In dt.Columns
            dc.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function
    Public Shared Function GetDescription(ByVal NACode As String) As String
        Return GetNAInfo(NACode).Description
    End Function
    Public Shared Function GetNAInfoList() As NAInfoList
        SyncLock _lockObj
            ' A reload also clears _naDic so that the dictionary is rebuilt from the new list and
            ' never from the old entity's rows.
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
                _DTB = Context.velvatixContext.CurrentBECode
                _list = Csla.DataPortal.Fetch(Of NAInfoList)(New FilterCriteria())
                _naDic = Nothing
            End If
            Return _list
        End SyncLock
    End Function
    Public Shared Function GetDebtorsWithTrans() As NAInfoList
        If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()

        ' The ledger definition picks the analysis column, for example "t1" selects "LAS\ANAL_T1".
        Dim tCode As String = LDInfo.GetLDInfo.ClientND.ToUpper
        If String.IsNullOrEmpty(tCode) Then ExceptionThower.BusinessRuleStop("T-Code mapping to customers is not defined in Ledger Definition")

        Dim sdf As BO.SQLBuilder.QD = BO.SQLBuilder.QD.SysNewQD("SYSDEBTORS")
        If sdf.DAG <> "SYSTM" Then sdf.Descriptn = "System Query - Ledger"

        With sdf
            .AnalQ0 = "LAS"
            .Share = False
            ._doGrouping = True
            .Selected.AddField(New BO.SQLBuilder.Field("", String.Format("LAS\ANAL_{0}", tCode)))
            Dim f As BO.SQLBuilder.Field = New BO.SQLBuilder.Field("", "LAS\CA\ACCNT_TYPE")
            ' Restricts the query to account type D; the creditor version differs only by using
            ' "C".
            f.FilterFrom = "D"
            .Filters.AddField(f.CloneFilter)
        End With
        Dim dtb As DataTable = sdf.Extract


        ' Used as a set of the trimmed first-column values; duplicates are added once.
        Dim dic As New Generic.Dictionary(Of String, Integer)
        For Each dr As DataRow In dtb.Rows
            Dim s As String = DNz(dr(0), String.Empty).Trim
            If Not dic.ContainsKey(s) Then dic.Add(s, 0)
        Next

        Dim rtnLst As New NAInfoList
        Dim Lst As NAInfoList = GetNAInfoList()
        ' Events are paused and the read-only lock is lifted only while adding. The results are
        ' the cached objects themselves, in ADD_CODE order.
        rtnLst.RaiseListChangedEvents = False
        rtnLst.IsReadOnly = False
        For Each info As NAInfo In Lst
            If dic.ContainsKey(info.AddCode) Then rtnLst.Add(info)
        Next
        rtnLst.IsReadOnly = True
        rtnLst.RaiseListChangedEvents = True
        Return rtnLst

    End Function


    ''' <summary>
    ''' Same query name and steps as GetDebtorsWithTrans, but filtered on account type C.
    ''' </summary>
    Public Shared Function GetCreditorWithTrans() As NAInfoList
        If _DTB <> Context.velvatixContext.CurrentBECode Then InvalidateCache()

        Dim tCode As String = LDInfo.GetLDInfo.ClientND.ToUpper
        If String.IsNullOrEmpty(tCode) Then ExceptionThower.BusinessRuleStop("T-Code mapping to suppliers is not defined in Ledger Definition")

        Dim sdf As BO.SQLBuilder.QD = BO.SQLBuilder.QD.SysNewQD("SYSDEBTORS")
        If sdf.DAG <> "SYSTM" Then sdf.Descriptn = "System Query - Ledger"

        With sdf
            .AnalQ0 = "LAS"
            .Share = False
            ._doGrouping = True
            .Selected.AddField(New BO.SQLBuilder.Field("", String.Format("LAS\ANAL_{0}", tCode)))
            Dim f As BO.SQLBuilder.Field = New BO.SQLBuilder.Field("", "LAS\CA\ACCNT_TYPE")
            f.FilterFrom = "C"
            .Filters.AddField(f.CloneFilter)
        End With
        Dim dtb As DataTable = sdf.Extract


        Dim dic As New Generic.Dictionary(Of String, Integer)
        For Each dr As DataRow In dtb.Rows
            Dim s As String = DNz(dr(0), String.Empty).Trim
            If Not dic.ContainsKey(s) Then dic.Add(s, 0)
        Next

        Dim rtnLst As New NAInfoList
        Dim Lst As NAInfoList = GetNAInfoList()
        rtnLst.RaiseListChangedEvents = False
        rtnLst.IsReadOnly = False
        For Each info As NAInfo In Lst
            If dic.ContainsKey(info.AddCode) Then rtnLst.Add(info)
        Next
        rtnLst.IsReadOnly = True
        rtnLst.RaiseListChangedEvents = True
        Return rtnLst

    End Function

    ''' <summary>
    ''' Private, so instances come only from the data portal or this class; it also records the
    ''' entity code.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub
    ''' <summary>
    ''' On a miss ContainsCode overwrites info with EmptyNAInfo(""), so the placeholder returned has
    ''' an empty code, not Code.
    ''' </summary>
    Public Shared Function GetNAInfo(ByVal Code As String) As NAInfo
        Dim info As NAInfo = LA.NAInfo.EmptyNAInfo(Code)
        ContainsCode(Code, info)
        Return info
    End Function
    Public Shared Function GetMyNAInfo() As NAInfo
        Dim Code As String = "0000000000"
        Dim info As NAInfo = LA.NAInfo.EmptyNAInfo(Code)
        ContainsCode(Code, info)
        Return info
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
        _naDic = Nothing
    End Sub
    ''' <summary>
    ''' The default dictionary comparer is case-sensitive, so " ab " finds "ab" but not "AB".
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As NAInfo = Nothing) As Boolean
        Code = Code.Trim 'not changing case
        If GetNADic.ContainsKey(Code) Then
            RetInfo = GetNADic()(Code)
            Return True
        End If
        RetInfo = LA.NAInfo.EmptyNAInfo("")
        Return False
    End Function
    ''' <summary>
    ''' Validation rule form: it reads the named property by late binding. An empty value passes,
    ''' and an unknown code fails with a formatted "no such item" message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim s As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If Not String.IsNullOrEmpty(s) Then
            If Not ContainsCode(s) Then
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("NA"), s)
                Return False
            End If
        End If
        Return True
    End Function

#End Region
#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
    End Class
    ''' <summary>
    ''' The criteria carry no filter; the entity code comes from _DTB.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        Me.RaiseListChangedEvents = False
        IsReadOnly = False

        Using cn As New SqlConnection(Helper.Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using

        IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As FilterCriteria)

        Using cm As SqlCommand = cn.CreateSQLCommand()
            ' The ORDER BY sets the order of the cached list and of every filtered list built from
            ' it.
            cm.CommandText = <Script>SELECT * FROM SSRFADD WHERE SUN_DB = @SUN_DB ORDER BY [ADD_CODE]</Script>.Value
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)

                Dim ro As NAInfo
                While dr.Read
                    ro = NAInfo.GetNAInfo(dr)
                    Add(ro)
                End While

            End Using
        End Using

    End Sub

#End Region
    ''' <summary>
    ''' Rebuilt when missing or stale. Dictionary.Add throws if two rows share a Code.
    ''' </summary>
    Private Shared Function GetNADic() As Generic.Dictionary(Of String, NAInfo)
        If _naDic Is Nothing OrElse _DTB <> Helper.Context.velvatixContext.CurrentBECode Then
            Dim lst As NAInfoList = GetNAInfoList()
            _naDic = New Generic.Dictionary(Of String, NAInfo)
            For Each info As NAInfo In lst
                _naDic.Add(info.Code, info)
            Next
        End If
        Return _naDic
    End Function

End Class
End Namespace
