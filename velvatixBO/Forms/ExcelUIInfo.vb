Imports velvatix.Helper

Namespace Forms
''' <summary>
''' Holds a sheet element's name, position, size, colours, optional image bytes and control type;
''' the constructor is Protected, so instances come from GetImageInfo or from subclasses.
''' </summary>
Public Class ExcelUIInfo
    Private _filename As String = String.Empty
    Public Property FileName() As String
        Get
            Return _filename
        End Get
        Set(ByVal value As String)
            _filename = value
        End Set
    End Property

    Private _sheetname As String = String.Empty
    Public Property Sheetname() As String
        Get
            Return _sheetname
        End Get
        Set(ByVal value As String)
            _sheetname = value
        End Set
    End Property


    Private _name As String = String.Empty
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

#Region "Properties"
    ''' <summary>
    ''' The id joins the shortened file name from StrUtilities.ShortFileName(_filename, True), the
    ''' sheet name and the element name with underscores, so sheet "Sheet1" and name "logo" end in
    ''' "_Sheet1_logo".
    ''' </summary>
    Public Function GetImageId() As String
        Return String.Format("{0}_{1}_{2}", StrUtilities.ShortFileName(_filename, True), _sheetname, _name)
    End Function

    ''' <summary>
    ''' True when the element name begins with an underscore; an empty name gives False.
    ''' </summary>
    Public Function LatestImage() As Boolean
        Return _name.StartsWith("_")
    End Function

    Private _x1 As Integer
    Public Property X1() As Integer
        Get
            Return _x1
        End Get
        Set(ByVal value As Integer)
            _x1 = value
        End Set
    End Property

    Private _y1 As Integer
    Public Property Y1() As Integer
        Get
            Return _y1
        End Get
        Set(ByVal value As Integer)
            _y1 = value
        End Set
    End Property

    Private _width As Integer
    Public Property Width() As Integer
        Get
            Return _width
        End Get
        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property

    Private _height As Integer
    Public Property Height() As Integer
        Get
            Return _height
        End Get
        Set(ByVal value As Integer)
            _height = value
        End Set
    End Property


    ''' <summary>
    ''' The colour fields are Friend, so code in the same assembly sets them while other callers
    ''' only read them through the read-only properties.
    ''' </summary>
    Friend _foreColor As System.Drawing.Color
    Public ReadOnly Property ForeColor() As System.Drawing.Color
        Get
            Return _foreColor
        End Get
    End Property

    Friend _backColor As System.Drawing.Color
    Public ReadOnly Property BackColor() As System.Drawing.Color
        Get
            Return _backColor
        End Get
    End Property


    Friend _borderColor As System.Drawing.Color
    Public Overridable ReadOnly Property BorderColor() As System.Drawing.Color
        Get
            Return (_borderColor)
        End Get
    End Property


    Friend _image As Byte()
    Friend _shape As System.Drawing.Image

    ''' <summary>
    ''' Decodes the stored bytes into an image on the first call and caches it in _shape, so later
    ''' calls return the same object. If there are no bytes, or decoding throws, the exception is
    ''' logged and Nothing is returned. Because _shape stays Nothing in those cases, every later
    ''' call tries the decode again.
    ''' </summary>
    Public Function Image() As System.Drawing.Image
        If _shape Is Nothing Then
            If _image IsNot Nothing Then
                Try
                    ' The stream is not disposed because Image.FromStream needs its stream to stay
                    ' open while the image is in use.
                    Dim lStream As New System.IO.MemoryStream(_image)
                    _shape = System.Drawing.Image.FromStream(lStream)
                Catch ex As Exception
                    velvatix.Helper.TextLogger.Log(ex)

                End Try
            End If
        End If
        Return _shape
    End Function

#End Region

    Protected _controlType As CtrlType = CtrlType.NA
    Public Overridable Function ControlType() As CtrlType
        Return _controlType
    End Function

    ''' <summary>
    ''' The result is always an Image element, except when shape properties are passed and their
    ''' shape type is Line, which makes it a Line element. Called with no argument, it always gives
    ''' Image.
    ''' </summary>
    Public Shared Function GetImageInfo(Optional ByVal ImgProps As FlexCel.Core.TShapeProperties = Nothing) As ExcelUIInfo
        Dim lRet As New ExcelUIInfo
        lRet._controlType = CtrlType.Image
        With lRet
            If ImgProps IsNot Nothing AndAlso ImgProps.ShapeType = FlexCel.Core.TShapeType.Line Then
                ._controlType = CtrlType.Line
            End If
        End With
        Return lRet
    End Function

    Protected Sub New()
        MyBase.New()
    End Sub
End Class
End Namespace
