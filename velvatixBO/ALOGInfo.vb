' Holds one read-only audit entry built from a SafeDataReader row of VELVATIX_AUDLOG, with every
' text column trimmed on load. ALOGInfoList's fetch creates entries through GetALOGInfo.
' GetIdValue joins source, time, key and operator with colons. CompareTo orders entries by those
' four parts, taking either another ALOGInfo or a string that it splits on colons.
Imports System.Text.RegularExpressions
Imports velvatix.Helper

''' <summary>
''' Emulate an AuditLogger as a Business Object able to track an account of activity on other Business objects.
''' ALOG and ALOGInfo are special BOs. They implement only persistency and Logging capabilities into table VELVATIX_AUDLOG
''' Format is: Source [env/table name]e.g. 'velvatix/PSGI' ; TimeStamp
''' </summary>
<Serializable()> _
Public Class ALOGInfo
    Inherits Csla.ReadOnlyBase(Of ALOGInfo)
    Implements IComparable

#Region " Business Methods "
    Private _source As String = String.Empty
    Private _timeStamp As Date
    Private _dataKey As String = String.Empty
    Private _operator As String = String.Empty
    Private _activity As String = String.Empty
    Private _workstation As String = String.Empty
    Private _auditData As String = String.Empty

    Public ReadOnly Property Source() As String
        Get
            Return _source
        End Get
    End Property
    Public ReadOnly Property TimeStamp() As Date
        Get
            Return _timeStamp
        End Get
    End Property
    Public ReadOnly Property DataKey() As String
        Get
            Return _dataKey
        End Get
    End Property
    Public ReadOnly Property [Operator]() As String
        Get
            Return _operator
        End Get
    End Property
    Public ReadOnly Property Activity() As String
        Get
            Return _activity
        End Get
    End Property
    Public ReadOnly Property Workstation() As String
        Get
            Return _workstation
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the stored XML text unchanged, which may still be compressed; ALOGInfoList expands
    ''' it before parsing.
    ''' </summary>
    Public Function AuditData() As String
        Return _auditData
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}:{2}:{3}",
        _source.Trim, _timeStamp.ToDateTimeString, _dataKey.Trim, [_operator].Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

        Dim Source As String
        Dim TimeStamp As Date
        Dim DataKey As String
        Dim [Operator] As String
        ' Another ALOGInfo supplies its own trimmed fields; any other object is read through
        ' ToString, so Nothing throws there.
        Dim Other As ALOGInfo = TryCast(IDObject, ALOGInfo)
        If Other IsNot Nothing Then
            Source = Other._source.Trim
            TimeStamp = Other._timeStamp
            DataKey = Other._dataKey.Trim
            [Operator] = Other._operator.Trim
        Else
            ' The pattern matches the text before the first colon and each run after a colon, so
            ' "A:B:C:D" yields A, B, C and D in order; with fewer than four parts Tokens(n)
            ' throws, and CDate throws when the second part is not a date.
            Dim Tokens As MatchCollection = Regex.Matches(IDObject.ToString,
                                                    "(?<=[\:])[^\:]*|^[^\:]*")
            'Tokens(0),Tokens(1) , etc.

            Source = Tokens(0).Value.Trim
            TimeStamp = CDate(Tokens(1).Value)
            DataKey = Tokens(2).Value.Trim
            [Operator] = Tokens(3).Value.Trim
        End If

        'Default Compare => Value of properties

        If _source.Trim < Source Then Return -1
        If _source.Trim > Source Then Return 1
        ' Timestamps decide only when sources are equal; e.g. the same source with an earlier
        ' timestamp here returns -1 whatever the key or operator.
        If _timeStamp < TimeStamp Then Return -1
        If _timeStamp > TimeStamp Then Return 1
        If _dataKey.Trim < DataKey Then Return -1
        If _dataKey.Trim > DataKey Then Return 1
        If _operator.Trim < [Operator] Then Return -1
        If _operator.Trim > [Operator] Then Return 1

        ' Zero means all four key parts match; activity, workstation and audit data never affect
        ' ordering.
        Return 0
    End Function

#Region " Data Access "

    Friend Shared Function GetALOGInfo(ByVal dr As Csla.Data.SafeDataReader) As ALOGInfo
        Return New ALOGInfo(dr)
    End Function

    ''' <summary>
    ''' Uses the private empty constructor, so all fields keep their String.Empty or Date defaults.
    ''' </summary>
    Friend Shared Function EmptyALOGInfo() As ALOGInfo
        Dim Info As ALOGInfo = New ALOGInfo
        Return (Info)
    End Function

    ' used to load data from a safeDataReader.
    Private Sub New(ByVal dr As Csla.Data.SafeDataReader)

        _source = dr.GetString("SOURCE").Trim
        _timeStamp = dr.GetDateTime("TIME_STAMP")
        _dataKey = dr.GetString("DATA_KEY").Trim
        _operator = dr.GetString("OPERATOR").Trim
        _activity = dr.GetString("ACTIVITY").Trim
        _workstation = dr.GetString("WORKSTATION").Trim
        _auditData = dr.GetString("AUDIT_DATA").Trim
    End Sub

    Private Sub New()
        'internal constructor
    End Sub
#End Region

End Class
