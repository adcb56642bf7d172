Imports Csla.Serialization
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Namespace HR
<Serializable()> _
Public Class EAHInfo
    Inherits ReadOnlyBase(Of EAHInfo)
    Implements System.IComparable
    Implements velvatix.Helper.IInfo
    Implements IDocLink

#Region " Business Properties & List"

    Private _appraisalNo As Int32
    Private _emplCode As String = String.Empty
    Private _emplName As String = String.Empty
    Private _workLocation As String = String.Empty
    Private _analL0 As String = String.Empty
    Private _analL1 As String = String.Empty
    Private _analL2 As String = String.Empty
    Private _analL3 As String = String.Empty
    Private _analL4 As String = String.Empty
    Private _analL5 As String = String.Empty
    Private _analL6 As String = String.Empty
    Private _analL7 As String = String.Empty
    Private _analL8 As String = String.Empty
    Private _analL9 As String = String.Empty
    Private _appraisalType As String = String.Empty
    Private _appraisalDate As New SmartDate
    Private _performanceReviewCycle As New SmartPeriod
    Private _wloId As String = String.Empty
    Private _yearInPosition As String = String.Empty
    Private _superior As String = String.Empty
    Private _superiorWloId As String = String.Empty
    Private _superiorPosition As String = String.Empty
    Private _apprStatus As String = String.Empty
    Private _userData As String = String.Empty
    Private _dueDate As New SmartDate

    'Define Property Access Methods;

    Public ReadOnly Property AppraisalNo() As Int32
        Get
            Return _AppraisalNo
        End Get
    End Property

    Public ReadOnly Property EmplCode() As String
        Get
            Return _emplCode
        End Get
    End Property

    Public ReadOnly Property EmplName() As String
        Get
            If String.IsNullOrEmpty(_emplName) Then _emplName = GetEmpInfo.Description
            Return _emplName
        End Get
    End Property

    Public ReadOnly Property WorkLocation() As String
        Get
            If String.IsNullOrEmpty(_workLocation) Then _workLocation = WLOInfoList.GetWLOInfo(_wloId).Description
            Return _workLocation
        End Get
    End Property

    Public ReadOnly Property AnalL0() As String
        Get
            If String.IsNullOrEmpty(_analL0) Then _analL0 = WLOInfoList.GetWLOInfo(_wloId).AnalL0
            Return _analL0
        End Get
    End Property

    Public ReadOnly Property AnalL1() As String
        Get
            If String.IsNullOrEmpty(_analL1) Then _analL1 = WLOInfoList.GetWLOInfo(_wloId).AnalL1
            Return _analL1
        End Get
    End Property

    Public ReadOnly Property AnalL2() As String
        Get
            If String.IsNullOrEmpty(_analL2) Then _analL2 = WLOInfoList.GetWLOInfo(_wloId).AnalL2
            Return _analL2
        End Get
    End Property

    Public ReadOnly Property AnalL3() As String
        Get
            If String.IsNullOrEmpty(_analL3) Then _analL3 = WLOInfoList.GetWLOInfo(_wloId).AnalL3
            Return _analL3
        End Get
    End Property

    Public ReadOnly Property AnalL4() As String
        Get
            If String.IsNullOrEmpty(_analL4) Then _analL4 = WLOInfoList.GetWLOInfo(_wloId).AnalL4
            Return _analL4
        End Get
    End Property

    Public ReadOnly Property AnalL5() As String
        Get
            If String.IsNullOrEmpty(_analL5) Then _analL5 = WLOInfoList.GetWLOInfo(_wloId).AnalL5
            Return _analL5
        End Get
    End Property

    Public ReadOnly Property AnalL6() As String
        Get
            If String.IsNullOrEmpty(_analL6) Then _analL6 = WLOInfoList.GetWLOInfo(_wloId).AnalL6
            Return _analL6
        End Get
    End Property

    Public ReadOnly Property AnalL7() As String
        Get
            If String.IsNullOrEmpty(_analL7) Then _analL7 = WLOInfoList.GetWLOInfo(_wloId).AnalL7
            Return _analL7
        End Get
    End Property

    Public ReadOnly Property AnalL8() As String
        Get
            If String.IsNullOrEmpty(_analL8) Then _analL8 = WLOInfoList.GetWLOInfo(_wloId).AnalL8
            Return _analL8
        End Get
    End Property

    Public ReadOnly Property AnalL9() As String
        Get
            If String.IsNullOrEmpty(_analL9) Then _analL9 = WLOInfoList.GetWLOInfo(_wloId).AnalL9
            Return _analL9
        End Get
    End Property

    Public ReadOnly Property AppraisalType() As String
        Get
            Return _appraisalType
        End Get
    End Property


    Public ReadOnly Property AppraisalDate() As String
        Get
            Return _appraisalDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public ReadOnly Property PerformanceReviewCycle() As String
        Get
            Return _performanceReviewCycle.ToString("yyyy-ppp")
        End Get
    End Property

    Public ReadOnly Property WloId() As String
        Get
            Return _wloId
        End Get
    End Property

    Public ReadOnly Property YearInPosition() As String
        Get
            Return _yearInPosition
        End Get
    End Property

    Public ReadOnly Property Superior() As String
        Get
            Return _superior
        End Get
    End Property

    Public ReadOnly Property SuperiorWloId() As String
        Get
            Return _superiorWloId
        End Get
    End Property

    Public ReadOnly Property SuperiorPosition() As String
        Get
            Return _superiorPosition
        End Get
    End Property

    Public ReadOnly Property ApprStatus() As String
        Get
            Return _apprStatus
        End Get
    End Property

    Public ReadOnly Property UserData() As String
        Get
            Return _userData
        End Get
    End Property

#End Region

#Region " IInfo ICompare "

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim B As String = IDObject.ToString
        Dim O As Integer = B.Trim.ToInteger
        If _appraisalNo < O Then Return -1
        If _appraisalNo > O Then Return 1
        Return 0
    End Function

    Public Overloads ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _AppraisalNo
        End Get
    End Property

    Public Overloads ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _emplCode
        End Get
    End Property

    Public ReadOnly Property DueDate() As String
        Get
            Return _dueDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    Public Function GetEmpInfo() As EMPInfo
        Return EMPInfoList.GetEMPInfo(_emplCode)
    End Function
    Public Overloads ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _emplName
        End Get
    End Property

#End Region

#Region " Prop Init Factory & Constructors "

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0:00000000}", _AppraisalNo)
    End Function

    Public Sub InvalidateCache()
        EAHInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetEAHInfo(ByVal dr As SafeDataReader) As EAHInfo
        Return New EAHInfo(dr)
    End Function

    Public Shared Function EmptyEAHInfo(Optional ByVal pAppraisalNo As Integer = 0) As EAHInfo
        Dim p As New EAHInfo
        With p
            ._AppraisalNo = pAppraisalNo
        End With
        Return p
    End Function

    Private Sub New(ByVal dr As SafeDataReader)
        'Load Incoming Dr to Myself )), so that I will populate my inner property ;
        _appraisalNo = dr.GetInt32("APPRAISAL_NO")
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _appraisalType = dr.GetString("APPRAISAL_TYPE").TrimEnd
        _appraisalDate.Text = dr.GetInt32("APPRAISAL_DATE")
        _performanceReviewCycle.Text = dr.GetInt32("PERFORMANCE_REVIEW_CYCLE")
        _wloId = dr.GetString("WLO_ID").TrimEnd
        _yearInPosition = dr.GetString("YEAR_IN_POSITION").TrimEnd
        _superior = dr.GetString("SUPERIOR").TrimEnd
        _superiorWloId = dr.GetString("SUPERIOR_WLO_ID").TrimEnd
        _superiorPosition = dr.GetString("SUPERIOR_POSITION").TrimEnd
        _apprStatus = dr.GetString("APPR_STATUS").TrimEnd
        _dueDate.Text = dr.GetInt32("DUE_DATE")
        _userData = dr.GetString("USER_DATA")

    End Sub

    Private Sub New()
        ' Require use of factory methods
    End Sub
#End Region

#Region "DOL"

  Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
    Return String.Format("{0}#{1}", Me.Get_TransType, _emplCode)
  End Function

  Public Function Get_TransType() As String Implements IDocLink.Get_TransType
    Return Leaf(GetType(EAH).ToString)
  End Function

#End Region


End Class
End Namespace
