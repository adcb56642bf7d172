Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>Summary of one maintenance profile (PM).</summary>
<Serializable()> _
Public Class PMInfo
    Inherits ReadOnlyBase(Of PMInfo)
    Implements IComparable, IInfo

    Private _pmNum As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _equNo As String = String.Empty
    Private _parentPm As String = String.Empty
    Private _updMeter1 As String = String.Empty
    Private _updMeter2 As String = String.Empty

    Public ReadOnly Property ParentPmNum() As String
        Get
            Return _parentPm
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _pmNum
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _equNo
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _pmNum
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Return _pmNum.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>
    ''' The chain of parent PMs, nearest first (this PM first when includeMe); it stops at a PM
    ''' without a known parent or when the chain comes back on itself.
    ''' </summary>
    Public Function GetMyAncestor(ByVal includeMe As Boolean) As List(Of String)
        Dim result As New List(Of String)
        If includeMe Then result.Add(_pmNum)
        Dim parent As String = _parentPm
        Dim info As PMInfo = Nothing
        While Not String.IsNullOrEmpty(parent) AndAlso Not result.Contains(parent) AndAlso parent <> _pmNum
            result.Add(parent)
            If Not PMInfoList.ContainsCode(parent, info) Then Exit While
            parent = info.ParentPmNum
        End While
        Return result
    End Function

    ''' <summary>
    ''' UpdMeter1 and UpdMeter2 say when a new maintenance cycle restarts each equipment meter:
    ''' "C" when the work order completes, any other non-empty value when it is created.
    ''' </summary>
    Public Sub ResetMetersOnNewWO(ByVal woNum As String, ByVal resetDate As Object)
        ResetMeters(_updMeter1 <> "C" AndAlso _updMeter1 <> "", _updMeter2 <> "C" AndAlso _updMeter2 <> "", woNum, resetDate)
    End Sub

    Public Sub ResetMetersOnComplete(ByVal woNum As String, ByVal resetDate As Object)
        ResetMeters(_updMeter1 = "C", _updMeter2 = "C", woNum, resetDate)
    End Sub

    ''' <summary>Records a reset of the chosen meters of the PM's equipment back to zero.</summary>
    Private Sub ResetMeters(ByVal meter1 As Boolean, ByVal meter2 As Boolean, ByVal woNum As String, ByVal resetDate As Object)
        If Not (meter1 OrElse meter2) OrElse String.IsNullOrEmpty(_equNo) Then Return
        Dim equ As EQUInfo = EQUInfoList.GetEQUInfo(_equNo)
        Meter.ResetMeters(If(meter1, equ.MeterReading, 0D), If(meter2, equ.MeterReading2, 0D), woNum, _equNo, New SmartDate(resetDate).Text)
        EQUInfoList.InvalidateCache()
    End Sub

    ''' <summary>A completed work order closes a cycle of the PM: last completion is today and the counter grows.</summary>
    Public Shared Sub UpdateCompletedDate(ByVal pPmNum As String)
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                cm.CommandText = "UPDATE velvatix_EAM_PM SET LAST_COMP_DATE=@DATE, PM_COUNTER=ISNULL(PM_COUNTER,0)+1 WHERE DTB=@DTB AND PM_NUM=@PM_NUM"
                cm.Parameters.AddWithValue("@DATE", New SmartDate(Today).DBValue)
                cm.Parameters.AddWithValue("@DTB", velvatixContext.CurrentBECode)
                cm.Parameters.AddWithValue("@PM_NUM", If(pPmNum, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
        PMInfoList.InvalidateCache()
    End Sub

    ''' <summary>Same columns and trimming as PM.FetchObject.</summary>
    Friend Shared Function GetPMInfo(ByVal dr As SafeDataReader) As PMInfo
        Dim info As New PMInfo
        info._pmNum = dr.GetString("PM_NUM").TrimEnd
        info._descriptn = dr.GetString("DESCRIPTN").TrimEnd
        info._equNo = dr.GetString("EQU_NO").TrimEnd
        info._parentPm = dr.GetString("PARENT_PM").TrimEnd
        info._updMeter1 = dr.GetString("UPD_METER1").TrimEnd
        info._updMeter2 = dr.GetString("UPD_METER2").TrimEnd
        Return info
    End Function

    Friend Shared Function EmptyPMInfo(Optional ByVal pCode As String = "") As PMInfo
        Return New PMInfo With {._pmNum = pCode}
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Maintenance profile (PM)s of the current business entity, cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class PMInfoList
    Inherits ReadOnlyListBase(Of PMInfoList, PMInfo)

    Private Shared _list As PMInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetPMInfoList() As PMInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of PMInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown code gives the placeholder carrying only the code.</summary>
    Public Shared Function GetPMInfo(ByVal pCode As String) As PMInfo
        Dim info As PMInfo = Nothing
        ContainsCode(pCode, info)
        Return info
    End Function

    Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As PMInfo = Nothing) As Boolean
        For Each info As PMInfo In GetPMInfoList()
            If info.CompareTo(pCode) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = PMInfo.EmptyPMInfo(pCode)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_EAM_PM WHERE DTB=@DTB"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(PMInfo.GetPMInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
