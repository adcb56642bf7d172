Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>One task of a job plan, copied into a work order when the plan is applied.</summary>
<Serializable()> _
Public Class JOTInfo
    Inherits ReadOnlyBase(Of JOTInfo)

    ''' <summary>
    ''' Reads the tasks of one job plan for the current business entity into read-only summaries.
    ''' GetJOTInfoListByJobPlanNum packs the plan number and the entity code into a criteria object
    ''' and hands it to the data portal. The portal's fetch runs one query ordered by TASK_SEQUENCE
    ''' and builds one JOTInfo per row through GetJOTInfo. Nothing is cached, so each call hits the
    ''' database.
    ''' </summary>
    Private _jpNum As String = String.Empty
    Private _jpTask As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _taskDuration As SmartDuration
    Private _pointName As String = String.Empty
    Private _taskSequence As Integer

    Public ReadOnly Property JpTask() As String
        Get
            Return _jpTask
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>The task duration, stored in hours.</summary>
    Public ReadOnly Property STaskDuration() As TimeSpan
        Get
            ' A TotalHours of 1.5, for example, gives a span of 1 hour 30 minutes.
            Return TimeSpan.FromHours(_taskDuration.TotalHours)
        End Get
    End Property

    Public ReadOnly Property PointName() As String
        Get
            Return _pointName
        End Get
    End Property

    Public ReadOnly Property TaskSequence() As Integer
        Get
            Return _taskSequence
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        ' The key is the plan and the task joined by a colon, e.g. "100:10", so a task with the
        ' same code in another plan gets a different id.
        Return String.Format("{0}:{1}", _jpNum, _jpTask)
    End Function

    Friend Shared Function GetJOTInfo(ByVal dr As SafeDataReader) As JOTInfo
        Dim info As New JOTInfo
        ' TrimEnd on each code keeps the id free of trailing padding from the column.
        info._jpNum = dr.GetString("JP_NUM").TrimEnd
        info._jpTask = dr.GetString("JP_TASK").TrimEnd
        info._descriptn = dr.GetString("DESCRIPTN").TrimEnd
        info._taskDuration.Text = dr.GetDecimal("TASK_DURATION")
        info._pointName = dr.GetString("POINT_NAME").TrimEnd
        info._taskSequence = dr.GetInt32("TASK_SEQUENCE")
        Return info
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>The tasks of one job plan in sequence order, read afresh on each call.</summary>
<Serializable()> _
Public Class JOTInfoList
    Inherits ReadOnlyListBase(Of JOTInfoList, JOTInfo)

    Private Sub New()
    End Sub

    Public Shared Function GetJOTInfoListByJobPlanNum(ByVal jpNum As String) As JOTInfoList
        ' A Nothing plan number becomes String.Empty, so @JP_NUM always gets a string value.
        Return DataPortal.Fetch(Of JOTInfoList)(New FilterCriteria With {._jpNum = If(jpNum, String.Empty)})
    End Function

    <Serializable()> _
    Private Class FilterCriteria
        ''' <summary>
        ''' The entity code is captured when the criteria is built on the caller's side, before the
        ''' data portal runs the fetch.
        ''' </summary>
        Friend _DTB As String = velvatixContext.CurrentBECode
        Friend _jpNum As String
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                ' Rows arrive sorted by TASK_SEQUENCE, and Add keeps that order in the list.
                cm.CommandText = "SELECT * FROM velvatix_EAM_JOBTASK WHERE DTB=@DTB AND JP_NUM=@JP_NUM ORDER BY TASK_SEQUENCE"
                cm.Parameters.AddWithValue("@DTB", criteria._DTB)
                cm.Parameters.AddWithValue("@JP_NUM", criteria._jpNum)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(JOTInfo.GetJOTInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
