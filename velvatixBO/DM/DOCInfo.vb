' Holds read-only metadata about one document: its location, title, category, subject, author,
' keywords, comments and three timestamps. Every setter is Friend, so only code in the same
' assembly fills an instance, and callers outside it get blank instances from EmptyDOCInfo.
' Through IInfo the object presents its Id as Code, its category as LookUp and its title as
' Description. FileExists checks the stored location against the local file system, and
' InvalidateCache forwards to the shared cache of DOCInfoList.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports Csla.Validation
Imports Csla
Imports velvatix
Imports velvatix.Helper

Namespace DM
<Serializable()> _
Public Class DOCInfo
    Inherits ReadOnlyBase(Of DOCInfo)
    Implements IComparable, IInfo

#Region " Business Methods "


#Region " Properties "
    Private _id As Integer
    ''' <summary>
    ''' Marks Id as both the primary key and an identity column for designers that bind to data
    ''' objects.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)> _
    Public Property Id() As Integer
        Get
            Return _id
        End Get
        Friend Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' The integer Id rendered as text, so an Id of 42 is reported as the code "42".
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _id.ToString
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _category
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _title
        End Get
    End Property
#End Region

#Region "Uncommon Interface"

    Private _url As String
    Public Property Url() As String
        Get
            Return _url
        End Get
        Friend Set(ByVal Value As String)
            _url = Value
        End Set
    End Property

    Private _title As String
    Public Property Title() As String
        Get
            Return _title
        End Get
        Friend Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    Private _category As String
    Public Property Category() As String
        Get
            Return _category
        End Get
        Friend Set(ByVal Value As String)
            _category = Value
        End Set
    End Property

    Private _subject As String
    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Friend Set(ByVal Value As String)
            _subject = Value
        End Set
    End Property

    Private _author As String
    Public Property Author() As String
        Get
            Return _author
        End Get
        Friend Set(ByVal Value As String)
            _author = Value
        End Set
    End Property

    Private _keywords As String
    Public Property Keywords() As String
        Get
            Return _keywords
        End Get
        Friend Set(ByVal Value As String)
            _keywords = Value
        End Set
    End Property

    Private _comments As String
    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Friend Set(ByVal Value As String)
            _comments = Value
        End Set
    End Property

    Private _creationTime As velvatix.Helper.SmartDate
    ''' <summary>
    ''' The stored SmartDate's Date is converted to a nullable Date, and the other two timestamps
    ''' follow the same pattern.
    ''' </summary>
    Public ReadOnly Property CreationTime() As Nullable(Of Date)
        Get
            Return CType(_creationTime.Date, Nullable(Of Date))
        End Get
    End Property

    Private _lastAccessTime As velvatix.Helper.SmartDate
    Public ReadOnly Property LastAccessTime() As Nullable(Of Date)
        Get
            Return CType(_lastAccessTime.Date, Nullable(Of Date))
        End Get
    End Property

    Private _lastWriteTime As velvatix.Helper.SmartDate
    Public ReadOnly Property LastWriteTime() As Nullable(Of Date)
        Get
            Return CType(_lastWriteTime.Date, Nullable(Of Date))
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the unique field.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        ' CSLA's base class uses this value as the object's identity, so two instances with the
        ' same Id are treated as the same object.
        Return _id
    End Function

#End Region

#Region " Methods "

    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
        ' An Integer is compared with a String here, so under Option Strict Off VB compares them
        ' as numbers: Id 5 against an argument of 12 returns -1. Text that is not numeric raises a
        ' conversion error.
        If _id < ID.ToString Then
            Return -1
        ElseIf _id > ID.ToString Then
            Return 1
        Else
            Return 0
        End If
    End Function
    Public Function FileExists() As Boolean
        ' A null or empty location returns False without touching the file system.
        If String.IsNullOrEmpty(_url) Then Return False
        Return My.Computer.FileSystem.FileExists(_url)
    End Function
#End Region

#Region " Factory Methods "

    Public Shared Function EmptyDOCInfo() As DOCInfo
        Return New DOCInfo
    End Function

    ''' <summary>
    ''' The constructor is Friend, so outside this assembly EmptyDOCInfo is the only way to create
    ''' an instance.
    ''' </summary>
    Friend Sub New()
        ' require use of factory methods
    End Sub

#End Region

    Public Sub InvalidateCache()
        ' Calls the Shared method on DOCInfoList, and this object's own fields are left unchanged.
        DOCInfoList.InvalidateCache()
    End Sub

End Class
End Namespace
