Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>Summary of one work order header, for lookups and query lists.</summary>
<Serializable()> _
Public Class WOInfo
    Inherits ReadOnlyBase(Of WOInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' The fields start empty, so CompareTo can call Trim even on an info that was never loaded.
    ''' </summary>
    Private _woNum As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _status As String = String.Empty

    Public ReadOnly Property WoNum() As String
        Get
            Return _woNum
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            Return _status
        End Get
    End Property

    ''' <summary>
    ''' Code, LookUp and Description map the IInfo interface onto the order number, the status and
    ''' the description.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _woNum
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' The order number is the identity CSLA uses for this object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _woNum
    End Function

    ''' <summary>
    ''' Both sides are trimmed before the string comparison, so "WO1 " and " WO1" compare as 0.
    ''' Passing Nothing as the argument throws, from ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Return _woNum.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    Friend Shared Function GetWOInfo(ByVal dr As SafeDataReader) As WOInfo
        Dim info As New WOInfo
        ' Only trailing padding is removed from the three columns read here.
        info._woNum = dr.GetString("WO_NUM").TrimEnd
        info._descriptn = dr.GetString("DESCRIPTN").TrimEnd
        info._status = dr.GetString("STATUS").TrimEnd
        Return info
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Work order headers of the current business entity (the rows of its order table without a
''' task number), cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class WOInfoList
    Inherits ReadOnlyListBase(Of WOInfoList, WOInfo)

    ''' <summary>
    ''' The cached list and the entity code it was loaded for are shared by every caller in the
    ''' process.
    ''' </summary>
    Private Shared _list As WOInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetWOInfoList() As WOInfoList
        ' The list is reloaded when nothing is cached or when the current business entity differs
        ' from the cached one. Switching to another entity and back reloads it each time.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            ' _DTB is updated before the fetch because DataPortal_Fetch builds the table name from
            ' it.
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of WOInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Only the list is cleared. The next GetWOInfoList call reloads it for whatever entity is
        ' current then.
        _list = Nothing
    End Sub

    ''' <summary>
    ''' This type carries no data. It only lets the data portal route the fetch to DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        ' The list is made writable only while rows are added, and it is locked again at the end.
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                ' _DTB is appended to the table name. Only header rows with an empty TASK_NUM are
                ' read, and they come sorted by WO_NUM.
                cm.CommandText = "SELECT * FROM velvatix_EAM_WO" & _DTB & " WHERE TASK_NUM='' ORDER BY WO_NUM"
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(WOInfo.GetWOInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
