' Holds a read-only copy of one velvatix_EAM_JOBPLAN row with the same fields as JOP. GetJOPInfo
' builds an instance from a data reader row, and EmptyJOPInfo builds one carrying only a key.
' Through IInfo it exposes the key as Code, the supervisor as LookUp and the description as
' Description. Its helpers fetch related task, labor, material and tool lists by JpNum, can filter
' them by a set of added tasks, and sum labor hours from those lists.
Option Explicit On

Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports System.Security.Principal
Imports Csla.Validation
Imports System.Security
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.spcExtensions

Namespace EAM

<Serializable()>
Partial Public Class JOPInfo
    Inherits ReadOnlyBase( Of JOPInfo)
    Implements IComparable,Helper.IInfo
    #Region " Business Properties and Methods "

        ' if you rename this data, 
        ' you also need to change it in the Criteria's constructor values
        Private _jpNum As String = String.Empty ' PK
    Private _descriptn As String = string.Empty
    Private _jpDuration As New Helper.SmartDuration
    Private _laborCode As String = string.Empty
    Private _interruptable As String = string.Empty
    Private _downTime As String = string.Empty
    Private _supervisor As String = string.Empty
    Private _calendar As String = string.Empty
    Private _priority As New Helper.SmartInt32
    Private _crewId As String = string.Empty
    Private _jpExtDesc1 As String = string.Empty
    Private _jpExtDesc2 As String = string.Empty
    Private _jpExtDesc3 As String = string.Empty
    Private _jpValue1 As Decimal
    Private _jpValue2 As Decimal
    Private _jpValue3 As Decimal
    Private _jpExtDate1 As New Helper.SmartDate
    Private _jpExtDate2 As New Helper.SmartDate
    Private _jpExtDate3 As New Helper.SmartDate

   Public ReadOnly Property JpNum() As String
        Get
            Return _jpNum
        End Get
    End Property

    Public ReadOnly Property Descriptn( ) As string
    Get
        Return _Descriptn
    End Get
    End Property

    Public ReadOnly Property JpDuration( ) As string
    Get
        Return _JpDuration.Text
    End Get
    End Property

    Public ReadOnly Property LaborCode( ) As string
    Get
        Return _LaborCode
    End Get
    End Property

    Public ReadOnly Property Interruptable( ) As string
    Get
        Return _Interruptable
    End Get
    End Property

    Public ReadOnly Property DownTime( ) As string
    Get
        Return _DownTime
    End Get
    End Property

    Public ReadOnly Property Supervisor( ) As string
    Get
        Return _Supervisor
    End Get
    End Property

    Public ReadOnly Property Calendar( ) As string
    Get
        Return _Calendar
    End Get
    End Property

    Public ReadOnly Property Priority( ) As string
    Get
        Return _Priority.Text
    End Get
    End Property

    Public ReadOnly Property CrewId( ) As string
    Get
        Return _CrewId
    End Get
    End Property

    Public ReadOnly Property JpExtDesc1( ) As string
    Get
        Return _JpExtDesc1
    End Get
    End Property

    Public ReadOnly Property JpExtDesc2( ) As string
    Get
        Return _JpExtDesc2
    End Get
    End Property

    Public ReadOnly Property JpExtDesc3( ) As string
    Get
        Return _JpExtDesc3
    End Get
    End Property

    Public ReadOnly Property JpValue1( ) As decimal
    Get
        Return _JpValue1
    End Get
    End Property

    Public ReadOnly Property JpValue2( ) As decimal
    Get
        Return _JpValue2
    End Get
    End Property

    Public ReadOnly Property JpValue3( ) As decimal
    Get
        Return _JpValue3
    End Get
    End Property

    Public ReadOnly Property JpExtDate1( ) As string
    Get
        Return _JpExtDate1.Text
    End Get
    End Property

    Public ReadOnly Property JpExtDate2( ) As string
    Get
        Return _JpExtDate2.Text
    End Get
    End Property

    Public ReadOnly Property JpExtDate3( ) As string
    Get
        Return _JpExtDate3.Text
    End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _jpNum
    End Function

    ''' <summary>
    ''' Same rule as JOP.CompareTo: both sides are trimmed, and a null argument throws on ToString.
    ''' </summary>
    Public Function CompareTo(IDObject as object) as Integer Implements IComparable.CompareTo
        Dim ID as string =IDObject.ToString
        Dim _ID as string = ID.Trim
        if _jpNum.Trim < _ID then return -1
        if _jpNum.Trim > _ID then return 1
        return 0
    End Function

    ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _jpNum
        End Get
    End Property

    ''' <summary>
    ''' Generic lookups read the supervisor value here, not a separate lookup column.
    ''' </summary>
    ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _supervisor
        End Get
    End Property

    ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _Descriptn
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides any base member of this name; the call clears the JOPInfoList cache shared by
    ''' all instances.
    ''' </summary>
    Public Shadows Sub InvalidateCache()
        JOPInfoList.InvalidateCache
    End Sub

    Friend Shared Function GetJOPInfo(dr As Csla.Data.SafeDataReader) As JOPInfo
        Return New JOPInfo(dr)
    End Function

    ''' <summary>
    ''' Only the key is set, so every other field keeps its default empty or zero value; with no
    ''' argument, the key is an empty string.
    ''' </summary>
    Friend Shared Function EmptyJOPInfo(optional pJpNum as string = "") As JOPInfo
        Return New JOPInfo() With {._jpNum = pJpNum} 
    End Function

    #End Region
    #Region " Data Access Extensions "
    ''' <summary>
    ''' Returns the full task list for this key as a plain IEnumerable.
    ''' </summary>
    Public Function GetMyTasks(ByVal pNextOrderNum as integer) As IEnumerable
        Dim result = JOTInfoList.GetJOTInfoListByJobPlanNum(JpNum)
        Return result
    End Function

    ''' <summary>
    ''' Keeps labor lines that have no task, or whose task is in pAddedTasks; with added tasks "10"
    ''' and "20", lines for "" and "10" stay and "30" is dropped. OrElse skips Contains for taskless
    ''' lines, so a null list throws only when some line names a task.
    ''' </summary>
    Public Function GetMyLabors(ByVal pAddedTasks as List( of String)) As List(Of JPLInfo)
        Dim Jpls = JPLInfoList.GetJPLInfoListByJobPlanNum(JpNum)
        Return ( From lab in Jpls where (string.isNullOrEmpty(lab.JpTask) OrElse pAddedTasks.Contains( lab.JpTask)) ).ToList
    End Function

    Public Function GetMyLabors() As JPLInfoList
        Return JPLInfoList.GetJPLInfoListByJobPlanNum(JpNum)
    End Function

    ''' <summary>
    ''' Material lines are filtered by the same rule as labor lines.
    ''' </summary>
    Public Function GetMyMaterials(ByVal pAddedTasks as List( of String)) As List(Of JPMInfo)
        Dim Jpms = JPMInfoList.GetJPMInfoListByJobPlanNum(JpNum)
        Return ( From mat in Jpms where (string.isNullOrEmpty(mat.JpTask) OrElse pAddedTasks.Contains( mat.JpTask)) ).ToList
    End Function

    ''' <summary>
    ''' Tool lines are filtered by the same rule as labor lines.
    ''' </summary>
    Public Function GetMyTools(ByVal pAddedTasks as List( of String)) As List(Of JPTInfo)
        Dim Jpts = JPTInfoList.GetJPTInfoListByJobPlanNum(JpNum)
        Return ( From tool in Jpts where (string.isNullOrEmpty(tool.JpTask) OrElse pAddedTasks.Contains( tool.JpTask)) ).ToList
    End Function

    #End Region

    ''' <summary>
    ''' Returns the SmartDuration field itself, not its Text string.
    ''' </summary>
    Public Function EstDuration() As SmartDuration
        Return _jpDuration
    End Function

    ''' <summary>
    ''' Sums LaborHrs over every labor line for this key, with no task filter; lines of 2.5 and 1.5
    ''' give 4, and an empty list gives 0.
    ''' </summary>
    Public Function EstLabHrs() As DECIMAL
        Dim Hrs as decimal 
        For Each lab As JPLInfo in GetMyLabors()
            Hrs = Hrs + lab.LaborHrs
        Next
        Return Hrs
    End Function
End Class

End Namespace
