' Read-only snapshot of one mail log row with the same fields as MailLog. It is built either from
' a data reader row or as an empty placeholder that carries only the key pair. Its identity is
' "code:keys" as in MailLog. The IInfo members map Keys to Code, the creation time to Description
' and McdCode to LookUp, for generic lookup code.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Common
Imports velvatix.BO.DataAccess


Namespace Mail
<Serializable()> _
Public Class MailLogInfo
  Inherits ReadOnlyBase(Of MailLogInfo)
  Implements IComparable
  Implements Helper.IInfo


#Region " Business Methods "


  Private _mcdCode As String = String.Empty
  Public ReadOnly Property McdCode() As String
    Get
      Return _mcdCode
    End Get
  End Property

  Private _keys As String = String.Empty
  Public ReadOnly Property Keys() As String
    Get
      Return _keys
    End Get
  End Property

  Private _created As DateTime
  Public ReadOnly Property [Created]() As DateTime
    Get
      Return _created
    End Get
  End Property

  Private _createdBy As String = String.Empty
  Public ReadOnly Property [CreatedBy]() As String
    Get
      Return _createdBy
    End Get
  End Property

  Private _date1 As DateTime
  Public ReadOnly Property [Date1]() As DateTime
    Get
      Return _date1
    End Get
  End Property

  Private _sender1 As String = String.Empty
  Public ReadOnly Property [Sender1]() As String
    Get
      Return _sender1
    End Get
  End Property

  Private _date2 As DateTime
  Public ReadOnly Property [Date2]() As DateTime
    Get
      Return _date2
    End Get
  End Property

  Private _sender2 As String = String.Empty
  Public ReadOnly Property [Sender2]() As String
    Get
      Return _sender2
    End Get
  End Property

  Private _date3 As DateTime
  Public ReadOnly Property [Date3]() As DateTime
    Get
      Return _date3
    End Get
  End Property

  Private _sender3 As String = String.Empty
  Public ReadOnly Property [Sender3]() As String
    Get
      Return _sender3
    End Get
  End Property

  Private _date4 As DateTime
  Public ReadOnly Property [Date4]() As DateTime
    Get
      Return _date4
    End Get
  End Property

  Private _sender4 As String = String.Empty
  Public ReadOnly Property [Sender4]() As String
    Get
      Return _sender4
    End Get
  End Property

  Private _date5 As DateTime
  Public ReadOnly Property [Date5]() As DateTime
    Get
      Return _date5
    End Get
  End Property

  Private _sender5 As String = String.Empty
  Public ReadOnly Property [Sender5]() As String
    Get
      Return _sender5
    End Get
  End Property

  ''' <summary>
  ''' Trimmed code and keys joined by a colon, for example "M01:INV-7". A placeholder made with both
  ''' defaults gives ":".
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return String.Format("{0}:{1}", _mcdCode.Trim, _keys.Trim)
  End Function

  ''' <summary>
  ''' Parses the other object's ToString as code:keys with the same regex as MailLog, so it throws
  ''' when that string has no colon. Orders by code, then by keys.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
    Dim IDString As String = IDObject.ToString
    Dim matches As MatchCollection = Regex.Matches(IDString, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim pMcdCode As String = matches(0).Value.Trim
    Dim pKeys As String = matches(1).Value.Trim
    If _mcdCode.Trim < pMcdCode Then
      Return -1
    ElseIf _mcdCode.Trim > pMcdCode Then
      Return 1
    Else
      If _keys.Trim < pKeys Then
        Return -1
      ElseIf _keys.Trim > pKeys Then
        Return 1
      Else
        Return 0
      End If
    End If
  End Function

#End Region

#Region "IInfo"
  Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
    Get
      Return _keys
    End Get
  End Property

  Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
    Get
      ' CStr formats the creation time using the current culture. A placeholder shows the default
      ' DateTime.
      Return CStr(_created)
    End Get
  End Property

    Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
        Get
            Return _mcdCode
        End Get
    End Property

  ''' <summary>
  ''' Clears the shared cache of MailLogInfoList; nothing in this object changes.
  ''' </summary>
  Public Sub InvalidateCache()
    MailLogInfoList.InvalidateCache()
  End Sub
#End Region

#Region " Data Access "

  Friend Shared Function GetMailLogInfo(ByVal dr As SafeDataReader) As MailLogInfo
    Return New MailLogInfo(dr)
  End Function
  ''' <summary>
  ''' Placeholder holding only the key pair. Dates keep the default value and the other strings stay
  ''' empty.
  ''' </summary>
  Friend Shared Function EmptyMailLogInfo(Optional ByVal pMcdCode As String = "", Optional ByVal pKeys As String = "") As MailLogInfo
    Dim info = New MailLogInfo()
    With info
      ._mcdCode = pMcdCode
      ._keys = pKeys
    End With
    Return info
  End Function
  ''' <summary>
  ''' SafeDataReader maps null columns to empty strings and the default DateTime, so no field is
  ''' left Nothing. TrimEnd drops trailing spaces, as in MailLog.
  ''' </summary>
  Private Sub New(ByVal dr As SafeDataReader)
    _mcdCode = dr.GetString("MCD_CODE").TrimEnd
    _keys = dr.GetString("KEYS").TrimEnd
    _created = dr.GetDateTime("CREATED")
    _createdBy = dr.GetString("CREATED_BY").TrimEnd
    _date1 = dr.GetDateTime("DATE1")
    _sender1 = dr.GetString("SENDER1").TrimEnd
    _date2 = dr.GetDateTime("DATE2")
    _sender2 = dr.GetString("SENDER2").TrimEnd
    _date3 = dr.GetDateTime("DATE3")
    _sender3 = dr.GetString("SENDER3").TrimEnd
    _date4 = dr.GetDateTime("DATE4")
    _sender4 = dr.GetString("SENDER4").TrimEnd
    _date5 = dr.GetDateTime("DATE5")
    _sender5 = dr.GetString("SENDER5").TrimEnd
  End Sub

  ''' <summary>
  ''' Used only by EmptyMailLogInfo.
  ''' </summary>
  Private Sub New()
  End Sub

#End Region


End Class
End Namespace
