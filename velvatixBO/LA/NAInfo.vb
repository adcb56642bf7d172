' Read-only summary of one address row, filled from a SafeDataReader that the caller has
' positioned on a row, and exposed to generic lookups through IInfo. Instances come from GetNAInfo
' for database rows or from EmptyNAInfo for a blank entry holding only a code. Address texts pass
' through StrUtilities.VNI2UniCode on every read, while phone, contact, comment and web fields
' come back as stored. InvalidateCache forwards to the shared NAInfoList.
Imports System.Data.SqlClient
Imports System.Data
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Namespace LA
<Serializable()> _
Public Class NAInfo
    Inherits ReadOnlyBase(Of NAInfo)
    Implements IInfo
    Implements IComparable

    ''' <summary>
    ''' Filled once by FetchObject, or only the key by EmptyNAInfo. There are no setters, so the
    ''' values never change afterwards.
    ''' </summary>
    Private _addCode As String = String.Empty
    Private _lookup As String = String.Empty
    Private _address1 As String = String.Empty
    Private _address2 As String = String.Empty
    Private _address3 As String = String.Empty
    Private _address4 As String = String.Empty
    Private _address5 As String = String.Empty
    Private _address6 As String = String.Empty
    Private _telephone As String = String.Empty
    Private _contact As String = String.Empty
    Private _telex As String = String.Empty
    Private _comment1 As String = String.Empty
    Private _userArea As String = String.Empty
    Private _comment2 As String = String.Empty
    Private _eMail As String = String.Empty
    Private _webPage As String = String.Empty

    Public ReadOnly Property AddCode() As String
        Get
            Return _addCode
        End Get
    End Property

    ''' <summary>
    ''' Same value as AddCode, offered under the IInfo name.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _addCode
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property

    ''' <summary>
    ''' IInfo.Description is bound to this private property. Code using the interface gets Address1
    ''' alone, while the public Description below gives the combined text.
    ''' </summary>
    Private ReadOnly Property InfoDescription() As String Implements IInfo.Description
        Get
            Return StrUtilities.VNI2UniCode(_address1)
        End Get
    End Property

    Public ReadOnly Property Address2() As String
        Get
            Return StrUtilities.VNI2UniCode(_address2)
        End Get
    End Property

    Public ReadOnly Property Address3() As String
        Get
            Return StrUtilities.VNI2UniCode(_address3)
        End Get
    End Property

    Public ReadOnly Property Address4() As String
        Get
            Return StrUtilities.VNI2UniCode(_address4)
        End Get
    End Property

    Public ReadOnly Property Address5() As String
        Get
            Return StrUtilities.VNI2UniCode(_address5)
        End Get
    End Property

    Public ReadOnly Property Address6() As String
        Get
            Return StrUtilities.VNI2UniCode(_address6)
        End Get
    End Property

    Public ReadOnly Property Telephone() As String
        Get
            Return _telephone
        End Get
    End Property

    Public ReadOnly Property Contact() As String
        Get
            Return _contact
        End Get
    End Property

    Public ReadOnly Property Telex() As String
        Get
            Return _telex
        End Get
    End Property

    Public ReadOnly Property Comment1() As String
        Get
            Return _comment1
        End Get
    End Property

    Public ReadOnly Property UserArea() As String
        Get
            Return _userArea
        End Get
    End Property

    Public ReadOnly Property Comment2() As String
        Get
            Return _comment2
        End Get
    End Property

    Public ReadOnly Property EMail() As String
        Get
            Return _eMail
        End Get
    End Property

    Public ReadOnly Property WebPage() As String
        Get
            Return _webPage
        End Get
    End Property

    ''' <summary>
    ''' Joins Address1, Address2, Telephone and Contact with single spaces before VNI2UniCode runs,
    ''' so empty parts leave extra spaces. For example, "Main", "", "555" and "Ann" become "Main
    ''' 555 Ann".
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return StrUtilities.VNI2UniCode(_address1 & " " & _address2 & " " & _telephone & " " & _contact)
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _addCode
    End Function

    ''' <summary>
    ''' Compares the trimmed key with the trimmed string form of the argument using
    ''' String.CompareTo, which is culture-sensitive. A Nothing argument raises a
    ''' NullReferenceException.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
        Return _addCode.Trim.CompareTo(ID.ToString.Trim)
    End Function

    Public Sub InvalidateCache()
        NAInfoList.InvalidateCache()
    End Sub

#Region " Factory Methods "

    ''' <summary>
    ''' The reader must already be on a row, since the constructor reads every column at once.
    ''' </summary>
    Friend Shared Function GetNAInfo(ByVal dr As SafeDataReader) As NAInfo
        Return New NAInfo(dr)
    End Function

    Private Sub New(ByVal dr As SafeDataReader)
        Fetch(dr)
    End Sub

    Private Sub New()
    End Sub

#End Region

    ''' <summary>
    ''' Placeholder with every field empty except the code, which defaults to an empty string.
    ''' </summary>
    Public Shared Function EmptyNAInfo(Optional Code As String = "") As NAInfo
        Dim r As New NAInfo
        r._addCode = Code
        Return r
    End Function


    ''' <summary>
    ''' FetchChildren runs after the row fields but reads nothing.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        FetchObject(dr)
        FetchChildren(dr)
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _addCode = dr.GetString("ADD_CODE").Trim
        _lookup = dr.GetString("LOOKUP").Trim
        _address1 = dr.GetString("ADDRESS_1").Trim
        _address2 = dr.GetString("ADDRESS_2").Trim
        _address3 = dr.GetString("ADDRESS_3").Trim
        _address4 = dr.GetString("ADDRESS_4").Trim
        _address5 = dr.GetString("ADDRESS_5").Trim
        _address6 = dr.GetString("ADDRESS_6").Trim
        _telephone = dr.GetString("TELEPHONE").Trim
        _contact = dr.GetString("CONTACT").Trim
        _telex = dr.GetString("TELEX").Trim
        _comment1 = dr.GetString("COMMENT_1").Trim
        _userArea = dr.GetString("USER_AREA").Trim
        _comment2 = dr.GetString("COMMENT_2").Trim
        _eMail = dr.GetString("E_MAIL").Trim
        _webPage = dr.GetString("WEB_PAGE").Trim
    End Sub

    Private Sub FetchChildren(ByVal dr As SafeDataReader)
    End Sub

End Class
End Namespace
