' Read-only CSLA business object for one property image row. The private constructor copies and
' trims the row's ids, lookup and notes and converts its image bytes. Friend factories wrap it for
' PRIInfoList's fetch and build id-only blanks used as search keys. Identity, string form and
' ordering all rest on the image id, and the IImageInfo image is decoded from the stored bytes
' when it is read.
Imports System.Drawing
Imports Csla
Imports Csla.Data
Imports velvatix.Helper.Context
Imports System.Data.SqlClient
Imports velvatix.Helper

Namespace RE
<Serializable()> _
Public Class PRIInfo
    Inherits ReadOnlyBase(Of PRIInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo
    Implements IImageInfo

#Region " Constructors "

    Private Sub New()
    End Sub

#End Region

#Region " Properties "

    Private _propertyId As String = String.Empty
    Private _imageId As Integer
    Private _lookup As String = String.Empty
    Private _notes As String = String.Empty
    Private _img As Byte()

    Public ReadOnly Property PropertyId() As String
        Get
            Return _propertyId
        End Get
    End Property

    Public ReadOnly Property ImageId() As Integer
        Get
            Return _imageId
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property

    Public ReadOnly Property Img() As Byte()
        Get
            Return _img
        End Get
    End Property

    ' Used by CSLA's Equals, GetHashcode and ToString() methods
    Protected Overrides Function GetIdValue() As Object
        Return _imageId
    End Function
#End Region

#Region " Implements IComparable "

    ''' <summary>
    ''' The argument's ToString is trimmed and parsed by SmartInt32, so the argument may be an id
    ''' string or another PRIInfo, whose ToString is its image id; with _imageId 5 and argument " 7
    ''' " the result is -1.
    ''' </summary>
    Public Shadows Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim TempString As String = IDObject.ToString
        Dim ReceivedID As Int32 = SmartInt32.Parse(TempString.Trim).Int
        If _imageId < ReceivedID Then
            Return -1
        ElseIf _imageId > ReceivedID Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#Region " IInfo "

    Shadows _
        ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code, IImageInfo.Code
        Get
            ' The integer id converts implicitly to String, so id 12 gives "12".
            Return _imageId
        End Get
    End Property

    Shadows _
        ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            ' Interface lookup text is the property id, not the _lookup field.
            Return _propertyId
        End Get
    End Property

    Shadows _
        ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description, IImageInfo.Description
        Get
            Return _notes
        End Get
    End Property

#End Region

#Region " Factory Methods, Constructors "

    Public Sub InvalidateCache()
        PRIInfoList.InvalidateCache()
    End Sub

    Friend Shared _
        Function GetPRIInfo(ByVal dr As velvatix_REM_PROPERTY_IMAGE) As PRIInfo
        Return New PRIInfo(dr)
    End Function

    Friend Shared _
        Function EmptyPRIInfo(Optional ByVal pPropertyId As String = "", Optional ByVal pImageId As Integer = 0) As PRIInfo
        ' Only the two ids are set; all text fields stay empty and _img stays Nothing.
        Return New PRIInfo With {._propertyId = pPropertyId, ._imageId = pImageId}
    End Function

    Private Sub New(ByVal _row As velvatix_REM_PROPERTY_IMAGE)
        _propertyId = _row.PROPERTY_ID.Trim
        _imageId = _row.IMAGE_ID
        _lookup = _row.LOOKUP.Trim
        _notes = _row.NOTES.Trim
        ' A null IMG leaves _img as Nothing, which the Image property reports as no image.
        If _row.IMG IsNot Nothing Then
            _img = _row.IMG.ToArray()
        End If
    End Sub

#End Region

#Region " Display "

    Private ReadOnly _
        Property Image() As Image Implements IImageInfo.Img
        Get
            ' Bytes the ImageConverter cannot decode yield Nothing rather than an exception.
            Try
                If _img Is Nothing Then
                    Return Nothing
                End If
                Dim ic As New ImageConverter()
                Return DirectCast(ic.ConvertFrom(_img), Image)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

#End Region

End Class
End Namespace
