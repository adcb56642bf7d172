' Holds a read-only copy of one log row for lists and lookups. SMSLogInfoList builds each item
' from its reader through GetSMSLogInfo. EmptySMSLogInfo makes a key-only item, which the list
' uses both as a search probe and as a not-found result. Items are matched by the same "code:keys"
' identity as SMSLog. The IInfo members expose keys, SMS code and creation time for lookup
' displays.
Imports Csla.Data

Namespace SMS

  <Serializable()> _
    Public Class SMSLogInfo : Inherits Csla.ReadOnlyBase(Of SMSLogInfo) : Implements velvatix.Helper.IInfo, System.IComparable

    ''' <summary>
    ''' Follows the same rule as SMSLog.CompareTo. The text is split at colons, so "A01:K9" becomes
    ''' "A01" and "K9", and items compare by SMS code, then by keys. Text with no colon throws when
    ''' the second part is read. SMSLogInfoList treats a result of zero as a match.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim idText As String = IDObject.ToString

        Dim idParts As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(idText, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim sxID As String = idParts(0).Value.Trim
        Dim sxCode As String = idParts(1).Value.Trim

        If _smsCode.Trim < sxID Then
            Return -1
        ElseIf _smsCode.Trim > sxID Then
            Return 1
        Else
            If _keys.Trim < sxCode Then
                Return -1
            ElseIf _keys.Trim > sxCode Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function
#Region " Properties "

    Private _smsCode As String = String.Empty
    Public ReadOnly Property SMSCode() As String
        Get
            Return _smsCode
        End Get
    End Property

    Private _keys As String = String.Empty
    Public ReadOnly Property Keys() As String
        Get
            Return _keys
        End Get
    End Property

    Private _created As Date
    Public ReadOnly Property Created() As Date
        Get
            Return _created
        End Get
    End Property

    Private _createdBy As String = String.Empty
    Public ReadOnly Property CreatedBy() As String
        Get
            Return _createdBy
        End Get
    End Property

    Private _date1 As Date
    Public ReadOnly Property Date1() As Date
        Get
            Return _date1
        End Get
    End Property

    Private _sender1 As String = String.Empty
    Public ReadOnly Property Sender1() As String
        Get
            Return _sender1
        End Get
    End Property

    Private _date2 As Date
    Public ReadOnly Property Date2() As Date
        Get
            Return _date2
        End Get
    End Property

    Private _sender2 As String = String.Empty
    Public ReadOnly Property Sender2() As String
        Get
            Return _sender2
        End Get
    End Property

    Private _date3 As Date
    Public ReadOnly Property Date3() As Date
        Get
            Return _date3
        End Get
    End Property

    Private _sender3 As String = String.Empty
    Public ReadOnly Property Sender3() As String
        Get
            Return _sender3
        End Get
    End Property

    Private _date4 As Date
    Public ReadOnly Property Date4() As Date
        Get
            Return _date4
        End Get
    End Property

    Private _sender4 As String = String.Empty
    Public ReadOnly Property Sender4() As String
        Get
            Return _sender4
        End Get
    End Property

    Private _date5 As Date
    Public ReadOnly Property Date5() As Date
        Get
            Return _date5
        End Get
    End Property

    Private _sender5 As String = String.Empty
    Public ReadOnly Property Sender5() As String
        Get
            Return _sender5
        End Get
    End Property

#End Region

#Region " Base Overrides "
    ''' <summary>
    ''' Returns the business object's ID property.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        ' This is the text that the list feeds back into CompareTo, for example through the
        ' probe's ToString in ContainsCode.
        Return String.Format("{0}:{1}", _
                                  _smsCode.Trim, _
                                  _keys.Trim)
    End Function
#End Region

#Region "Implemented IInfo.... To Avoid the Readonly Property Conflict, in codes above"
    ''' <summary> 
    ''' For Code-to-Look Up purposes
    ''' </summary>
    ''' <remarks>Primary Key code, e.g. BizUnit_Code</remarks>
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            ' Code maps to the keys value, not to the SMS code, so TransferOut's range filter
            ' works on keys.
            Return _keys
        End Get
    End Property
    ''' <summary>
    ''' For Code-to-Look Up purposes
    ''' </summary>
    ''' <remarks>Most relevant parent Code or Description, e.g. BizUnit_Name</remarks>
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _smsCode
        End Get
    End Property
    ''' <summary>
    ''' The Most Informative Description
    ''' </summary>
    ''' <remarks>When displayed in a lookup Grid, ideally the only info displayed</remarks>
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            ' Created is converted with CStr, so the text format follows the current culture.
            Return CStr(_created)
        End Get
    End Property
    ''' <summary>
    ''' Clears the shared cache of SMSLogInfoList, so the next GetSMSLogInfoList call reloads from
    ''' the database.
    ''' </summary>
    Public Sub InvalidateCache()
        SMSLogInfoList.InvalidateCache()
    End Sub
#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' The list's fetch calls this once for each row the reader returns.
    ''' </summary>
    Friend Shared Function GetSMSLogInfo(ByVal dr As SafeDataReader) As SMSLogInfo
        Return New SMSLogInfo(dr)
    End Function

    ''' <summary>
    ''' Builds an item holding only the key pair, with every other field at its default. Called with
    ''' no arguments, it gives an item whose code and keys are empty strings.
    ''' </summary>
    Friend Shared Function EmptySMSLogInfo(Optional ByVal pSMSCode As String = "", _
               Optional ByVal pKeys As String = "") As SMSLogInfo

        Dim _info As SMSLogInfo = New SMSLogInfo()
        With _info
            ._smsCode = pSMSCode
            ._keys = pKeys
        End With
        Return _info
    End Function

    ''' <summary>
    ''' Reads the same columns as SMSLog.FetchObject and trims trailing spaces from strings.
    ''' SafeDataReader gives an empty string or Date's default for NULL columns.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _smsCode = dr.GetString("SMS_CODE").TrimEnd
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
    Private Sub New()
        ' require use of factory methods
    End Sub
#End Region

End Class
End Namespace
