' Read-only snapshot of one logged-in user row, built from an SSINSTAL row through GetUTRInfo. It
' decodes the packed fields UTR writes, using ClassSchema(Of UTR), and exposes them as display
' strings and through IInfo, where Code is the user code, LookUp the login time and Description
' the current activity.
Imports CSLA
Imports CSLA.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports velvatix.Helper
Namespace PS

<Serializable()> _
Public Class UTRInfo
    Inherits ReadOnlyBase(Of UTRInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo

    Private _odCode As String = String.Empty
    Private _loginTime As Date = Date.MinValue
    Private _loginAttempt As String = String.Empty
    Private _workStation As String = String.Empty
    Private _currentActivity As String = String.Empty

    Public ReadOnly Property OdCode() As String
        Get
            Return _odCode
        End Get
    End Property

    ''' <summary>
    ''' The name is looked up in ODInfoList on every read, not stored in the object.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return velvatix.UsrMan.ODInfoList.GetName(_odCode)
        End Get
    End Property

    ''' <summary>
    ''' An unparsed time shows as "0001-01-01 00:00:00", because MinValue is hour 0 and HH prints it
    ''' as 00.
    ''' </summary>
    Public ReadOnly Property LoginTime() As String
        Get
            Return _loginTime.ToString("yyyy-MM-dd HH:mm:ss")
        End Get
    End Property

    Public ReadOnly Property LoginAttempt() As String
        Get
            Return _loginAttempt
        End Get
    End Property

    Public ReadOnly Property WorkStation() As String
        Get
            Return _workStation
        End Get
    End Property

    Public ReadOnly Property CurrentActivity() As String
        Get
            Return _currentActivity
        End Get
    End Property
#Region "IComparable"
    Protected Overrides Function GetIdValue() As Object
        Return _odCode
    End Function
    ''' <summary>
    ''' Same trimmed comparison as UTR, so " ABC" sorts equal to "ABC".
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim Str As String = IDObject.ToString()
        Dim str1 As String = Str.ToString.Trim
        If (_odCode.Trim < str1) Then Return -1
        If (_odCode.Trim > str1) Then Return 1
        Return 0
    End Function
#End Region

#Region "IInfo"
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _odCode
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            ' LookUp uses the culture's default date format, unlike LoginTime's fixed yyyy-MM-dd
            ' HH:mm:ss text.
            Return _loginTime.ToString()
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _currentActivity
        End Get
    End Property
    ''' <summary>
    ''' Clears the whole UTRInfoList cache, not just this item.
    ''' </summary>
    Public Sub InvalidateCache()
        UTRInfoList.InvalidateCache()
    End Sub
#End Region

#Region " Constructors "

    Friend Shared Function GetUTRInfo(ByVal dr As SSINSTAL) As UTRInfo
        Return New UTRInfo(dr)
    End Function

    ''' <summary>
    ''' Yields empty strings and a MinValue login time, the same defaults a failed time parse gives.
    ''' </summary>
    Friend Shared Function EmptyUTRInfo() As UTRInfo
        Dim classInfo As New UTRInfo
        Return classInfo
    End Function

    Private Sub New(ByVal _UTR As SSINSTAL)
        ' The code comes from INS_KEY, while all other fields are read from SUN_DATA.
        _odCode = ClassSchema(Of UTR).GetSubData("_odCode", _UTR.INS_KEY).TrimEnd()
        ' Same fallback as UTR's fetch: an unreadable time becomes MinValue.
        If Not Date.TryParse(ClassSchema(Of UTR).GetSubData("_loginTime", _UTR.SUN_DATA).TrimEnd(), _loginTime) Then
            _loginTime = Date.MinValue
        End If
        _loginAttempt = ClassSchema(Of UTR).GetSubData("_loginAttempt", _UTR.SUN_DATA).TrimEnd()
        _workStation = ClassSchema(Of UTR).GetSubData("_workStation", _UTR.SUN_DATA).TrimEnd()
        _currentActivity = ClassSchema(Of UTR).GetSubData("_currentActivity", _UTR.SUN_DATA).TrimEnd()
    End Sub

    Private Sub New()
    End Sub

#End Region

End Class

End Namespace
