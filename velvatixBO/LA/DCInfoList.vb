Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace LA
''' <summary>Daily conversion rates (SSRFDCR) of the current business entity, cached until the
''' entity changes or InvalidateCache is called.</summary>
<Serializable()> _
Public Class DCInfoList
    Inherits ReadOnlyListBase(Of DCInfoList, DCInfo)

    Private Shared _list As DCInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object

    Private Sub New()
    End Sub

    Public Shared Function GetDCInfoList() As DCInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of DCInfoList)(New FilterCriteria)
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>ID is the "code:date:from:to" identity of a rate.</summary>
    Public Shared Function ContainsCode(ByVal ID As String, Optional ByRef RetInfo As DCInfo = Nothing) As Boolean
        Dim found As DCInfo = GetDCInfoList.FirstOrDefault(Function(i) i.ToString = ID)
        If found Is Nothing Then Return False
        RetInfo = found
        Return True
    End Function

    ''' <summary>
    ''' The rate of the code on the date, or the last one before it; a rate whose account range
    ''' covers the account wins over one for other accounts. Stops when the code has no rate up to
    ''' that date.
    ''' </summary>
    Public Shared Function GetConverter(ByVal code As String, ByVal convDate As SmartDate, ByVal Acct As String) As DCInfo
        code = If(code, String.Empty).Trim.ToUpper
        Acct = If(Acct, String.Empty)
        Dim day As Integer = CInt(StrUtilities.Nz(convDate.DBValue, 0))
        Dim best = (From info As DCInfo In GetDCInfoList()
                    Where info.Code.ToUpper = code AndAlso CInt(StrUtilities.Nz(info.ConvDate.DBValue, 0)) <= day
                    Let coversAcct = (info.FromAcct = Acct OrElse (info.FromAcct <= Acct AndAlso info.ToAcct >= Acct))
                    Order By CInt(StrUtilities.Nz(info.ConvDate.DBValue, 0)) Descending, coversAcct Descending
                    Select info).FirstOrDefault
        If best Is Nothing Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Daily rate for conversion code {0} is not found"), code)
            Return DCInfo.EmptyDCInfo()
        End If
        Return best
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandText = "SELECT * FROM [SSRFDCR] WHERE SUN_DB=@SUN_DB"
                cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(DCInfo.GetDCInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
End Namespace
