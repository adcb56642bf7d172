Imports Csla.Data
Imports velvatix.Helper

Namespace EAM

''' <summary>Summary of one tool line of a job plan; its id is "JpNum:JpTask:ToolNum" as in JPT.</summary>
<Serializable()> _
Public Class JPTInfo
    Inherits ReadOnlyBase(Of JPTInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Holds one tool line of a job plan as read-only fields, filled from a reader row by
    ''' GetJPTInfo. The id joins the plan, task and tool with colons, and CompareTo matches a given
    ''' id string against it ordinally, which is how JPTInfoList finds a line. The IInfo members
    ''' expose the tool number as the code, the first description as the description, and the plan
    ''' and task joined by an underscore as the lookup.
    ''' </summary>
    Private _jpNum As String = String.Empty
    Private _jpTask As String = String.Empty
    Private _toolNum As String = String.Empty
    Private _toolQty As SmartInt32
    Private _toolHrs As SmartFloat
    Private _jtDesc1 As String = String.Empty

    Public ReadOnly Property JpTask() As String
        Get
            Return _jpTask
        End Get
    End Property

    Public ReadOnly Property ToolNum() As String
        Get
            Return _toolNum
        End Get
    End Property

    Public ReadOnly Property ToolQty() As Integer
        Get
            Return _toolQty.Int
        End Get
    End Property

    Public ReadOnly Property ToolHrs() As String
        Get
            Return _toolHrs.Text
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _toolNum
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            ' For example, plan "100" and task "10" give "100_10".
            Return String.Format("{0}_{1}", _jpNum, _jpTask)
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _jtDesc1
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        ' Each part is trimmed again here, so the id never carries leading or trailing blanks,
        ' e.g. "100:10:T5".
        Return String.Format("{0}:{1}:{2}", _jpNum.Trim, _jpTask.Trim, _toolNum.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The match is ordinal and case-sensitive: " 100:10:T5 " matches once its outer blanks are
        ' trimmed, but "100:10:t5" does not; a Nothing argument throws on ToString.
        Return String.CompareOrdinal(GetIdValue().ToString, IDObject.ToString.Trim)
    End Function

    ''' <summary>Same columns and trimming as JPT.FetchObject.</summary>
    Friend Shared Function GetJPTInfo(ByVal dr As SafeDataReader) As JPTInfo
        Dim info As New JPTInfo
        info._jpNum = dr.GetString("JP_NUM").TrimEnd
        info._jpTask = dr.GetString("JP_TASK").TrimEnd
        info._toolNum = dr.GetString("TOOL_NUM").TrimEnd
        info._toolQty.Text = dr.GetInt32("TOOL_QTY")
        info._toolHrs.Text = dr.GetDecimal("TOOL_HRS")
        info._jtDesc1 = dr.GetString("JT_DESC1").TrimEnd
        Return info
    End Function

    Private Sub New()
    End Sub

End Class

End Namespace
