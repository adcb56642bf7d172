' Turns stored barcode profiles into barcode images and barcode records. BARInfo is filled from a
' row whose PSM_DATA XML attributes land in string fields, and its properties turn those strings
' into typed settings with defaults. Encode picks one of four encoder builders by BcType, encodes
' the text, and crops the picture by the stored edge values. BarCodeDecorator finds a profile per
' DataTable column through BARInfoList and stores each image as PNG bytes. GenerateListOfBarCodes
' expands the profile formula once per sequence number and creates BRC entries for codes not
' already stored. All four builders share one non-serialized _generator field, so with useCache
' one encoder is reused between calls.
Imports MessagingToolkit.Barcode
Imports System.Drawing.Imaging
Imports System.Drawing
Imports os = System.Environment
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Text.RegularExpressions
Imports velvatix.Helper


Namespace BarCode

    Public Class BarCodeDecorator
        ''' <summary>
        ''' For each column named after a barcode profile, adds a column "&lt;name&gt;_IMG" holding
        ''' each row's value encoded by that profile as PNG bytes (DBNull for an empty value), so a
        ''' report template can show it as an image.
        ''' </summary>
        Public Shared Sub AddBarcode(ByVal dt As DataTable)
            If dt Is Nothing Then Return
            ' ToList takes a snapshot of the columns first, because the loop adds _IMG columns and
            ' enumerating dt.Columns directly while adding to it would throw a collection-modified
            ' exception.
            For Each col As DataColumn In dt.Columns.Cast(Of DataColumn).ToList
                Dim profile As BARInfo = Nothing
                ' A column is skipped if no profile matches its name, or if its _IMG companion
                ' already exists, so a second call on the same table neither adds nor overwrites
                ' image columns.
                If Not BARInfoList.ContainsCode(col.ColumnName, profile) OrElse dt.Columns.Contains(col.ColumnName & "_IMG") Then Continue For
                Dim img As DataColumn = dt.Columns.Add(col.ColumnName & "_IMG", GetType(Byte()))
                For Each row As DataRow In dt.Rows
                    ' useCache True builds the profile's encoder for the first row and reuses it
                    ' for the others. An empty value gives Nothing, and Continue For then leaves
                    ' that cell DBNull. Using disposes each image once its bytes are copied.
                    Using pic As Image = profile.Encode(DNz(row(col)), True)
                        If pic Is Nothing Then Continue For
                        Using ms As New IO.MemoryStream
                            pic.Save(ms, ImageFormat.Png)
                            row(img) = ms.ToArray
                        End Using
                    End Using
                Next
            Next
        End Sub
    End Class

    <Serializable()> Public Class BARInfo
        Inherits Csla.ReadOnlyBase(Of BARInfo)
        Implements IComparable
        Implements IInfo

#Region " Business Methods "

        ''' <summary>
        ''' Profile key, trimmed from KEY_FIELDS; it also serves as the CSLA identity, the IInfo
        ''' Code and the value CompareTo checks.
        ''' </summary>
        Private _bcId As String = String.Empty
        Private _name As String = String.Empty
        Private _qdCode As String = String.Empty
        Private _barCodeData As String = String.Empty
        Private _suspend As String = String.Empty
        Private _bcType As String = String.Empty
        ''' <summary>
        ''' The settings are kept as the raw strings read from XML, and the typed properties convert
        ''' them. These initial values are what those properties fall back to when a field is not
        ''' filled: margin 0, quiet zone 4, error correction Low, module size 5, PDF417 compaction
        ''' 0.
        ''' </summary>
        Private _marginSize As String = "0"
        Private _formula As String = String.Empty
        Private _seqStep As Int32 = 1
        Private _top As Int32
        Private _bottom As Int32
        Private _left As Int32
        Private _right As Int32
        Private _bcFormat As String = String.Empty
        ''' <summary>
        ''' Friend, so code in the same assembly can set the format's display name; BcFormatName
        ''' only returns it.
        ''' </summary>
        Friend _bcFormatName As String = String.Empty
        Private _backColor As String = String.Empty
        Private _foreColor As String = String.Empty
        Private _width As String = String.Empty
        Private _height As String = String.Empty
        Private _includeLabel As String = String.Empty
        Private _alignment As String = String.Empty
        Private _labelPosition As String = String.Empty
        Private _characterSet As String = String.Empty
        Private _quietZone As String = "4"
        Private _errorCorrectionLevel As String = "Low"
        Private _moduleSize As String = "5"
        Private _pdfCompaction As String = "0"
        Private _updated As String = String.Empty
        Private _updatedBy As String = String.Empty
        Private _test$

        Public ReadOnly Property BcId() As String
            Get
                Return _bcId
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property QdCode() As String
            Get
                Return _qdCode
            End Get
        End Property

        ''' <summary>
        ''' Checks the profile's query code in two steps, first that one is set and then that the
        ''' query exists, before it loads it. Each BusinessRuleStop is followed by Return Nothing,
        ''' so if that call returns instead of throwing, the caller gets Nothing.
        ''' </summary>
        Private Function GetQD() As velvatix.BO.SQLBuilder.QD

            If String.IsNullOrEmpty(_qdCode) Then
                ExceptionThower.BusinessRuleStop("No DataSource defined for this barcode profile")
                Return Nothing
            End If

            If Not SQLBuilder.QD.Exists(_qdCode) Then
                ExceptionThower.BusinessRuleStop("Query {0} does not exists or its owner does not shared it", _qdCode)
                Return Nothing
            End If
            Return SQLBuilder.QD.GetQD(_qdCode)

        End Function

        ''' <summary>
        ''' Any failure is caught and turned into Nothing: no query code, an unknown query, a filter
        ''' error or an extraction error. Callers must test for Nothing instead of catching
        ''' exceptions.
        ''' </summary>
        Public Function GetDataSource(ByVal params As Dictionary(Of String, String)) As DataTable

            Dim _dt As DataTable

            Try

                Dim _qd = GetQD()
                ' The caller's parameters are applied as filters on the query before it is
                ' extracted, so they narrow the rows returned.
                _qd.DecorateFilters(params)
                _dt = _qd.Extract("", "")

                Return _dt

            Catch ex As Exception

                Return Nothing

            End Try

        End Function

        Public ReadOnly Property BarCodeData() As String
            Get
                Return _barCodeData
            End Get
        End Property

        Public ReadOnly Property Suspend() As String
            Get
                Return _suspend
            End Get
        End Property

        ''' <summary>
        ''' True only when Suspend is "C" in either case; any other value, empty included, is False.
        ''' </summary>
        Public ReadOnly Property Close() As Boolean
            Get
                Return _suspend.Equals("C", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property BcType() As String
            Get
                Return _bcType
            End Get
        End Property

        ''' <summary>
        ''' Nz supplies "0" when the stored margin is empty, so a blank margin becomes 0 instead of
        ''' failing to convert.
        ''' </summary>
        Public ReadOnly Property MarginSize() As Int32
            Get
                Return StrUtilities.Nz(_marginSize, CStr(0)).ToInteger
            End Get
        End Property

        Public ReadOnly Property Formula() As String
            Get
                Return _formula
            End Get
        End Property

        Public ReadOnly Property SeqStep() As Int32
            Get
                Return _seqStep
            End Get
        End Property

        Public ReadOnly Property Top() As Int32
            Get
                Return _top
            End Get
        End Property

        Public ReadOnly Property Bottom() As Int32
            Get
                Return _bottom
            End Get
        End Property

        Public ReadOnly Property Left() As Int32
            Get
                Return _left
            End Get
        End Property

        Public ReadOnly Property Right() As Int32
            Get
                Return _right
            End Get
        End Property

        ''' <summary>
        ''' An empty format string falls back to 14. The integer is passed straight to the encoder
        ''' as the linear barcode format. CInt throws on non-numeric text.
        ''' </summary>
        Public ReadOnly Property BcFormat() As Int32
            Get
                Return CInt(StrUtilities.Nz(_bcFormat, CStr(14)))
            End Get
        End Property

        Public ReadOnly Property BcFormatName() As String
            Get
                Return _bcFormatName
            End Get
        End Property

        ''' <summary>
        ''' Empty means White. Any other value is parsed by ColorTranslator.FromHtml, which accepts
        ''' "#RRGGBB" or a known color name and throws on text it cannot parse. ForeColor works the
        ''' same way with Black.
        ''' </summary>
        Public ReadOnly Property BackColor() As System.Drawing.Color
            Get
                Return If(String.IsNullOrEmpty(_backColor), System.Drawing.Color.White, ColorTranslator.FromHtml(_backColor))
            End Get
        End Property

        Public ReadOnly Property ForeColor() As System.Drawing.Color
            Get
                Return If(String.IsNullOrEmpty(_foreColor), System.Drawing.Color.Black, ColorTranslator.FromHtml(_foreColor))
            End Get
        End Property

        ''' <summary>
        ''' Linear and PDF417 codes default to 300 wide and 150 high. The QR builder reads the raw
        ''' fields itself and defaults both sides to 150.
        ''' </summary>
        Public ReadOnly Property Width() As Int32
            Get
                Return CInt(StrUtilities.Nz(_width, CStr(300)))
            End Get
        End Property

        Public ReadOnly Property Height() As Int32
            Get
                Return CInt(StrUtilities.Nz(_height, CStr(150)))
            End Get
        End Property

        ''' <summary>
        ''' Only "Y" in either case turns the label on; an empty or any other value leaves it off.
        ''' </summary>
        Public ReadOnly Property IncludeLabel() As Boolean
            Get
                Return _includeLabel.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property Alignment() As Int32
            Get
                Return CInt(StrUtilities.Nz(_alignment, CStr(0)))
            End Get
        End Property

        ''' <summary>
        ''' Defaults to 4 when empty, as Alignment defaults to 0; both are passed to the linear
        ''' encoder unchanged.
        ''' </summary>
        Public ReadOnly Property LabelPosition() As Int32
            Get
                Return CInt(StrUtilities.Nz(_labelPosition, CStr(4)))
            End Get
        End Property

        Public ReadOnly Property CharacterSet() As String
            Get
                Return _characterSet
            End Get
        End Property

        Public ReadOnly Property QuietZone() As Int32
            Get
                Return StrUtilities.Nz(_quietZone, CStr(4)).ToInteger
            End Get
        End Property

        ''' <summary>
        ''' Maps the stored names "Medium", "Quality" and "High" to M, Q and H. Anything else, empty
        ''' included, gives L.
        ''' </summary>
        Public ReadOnly Property ErrorCorrectionLevel() As QRCode.Decoder.ErrorCorrectionLevel
            Get
                Select Case _errorCorrectionLevel
                    Case "Medium" : Return QRCode.Decoder.ErrorCorrectionLevel.M
                    Case "Quality" : Return QRCode.Decoder.ErrorCorrectionLevel.Q
                    Case "High" : Return QRCode.Decoder.ErrorCorrectionLevel.H
                    Case Else : Return QRCode.Decoder.ErrorCorrectionLevel.L
                End Select
            End Get


        End Property

        ''' <summary>
        ''' The codes listed here are the exact strings ErrorCorrectionLevel recognises, so a pick
        ''' list built from this method stores values the property can map. A new level has to be
        ''' added in both places.
        ''' </summary>
        Public Shared Function GetErroCorrectionLevels() As List(Of SimpleInfo)

            Dim _ecl = New List(Of SimpleInfo)

            _ecl.Add(New SimpleInfo With {._Code = "Low", ._Description = "Low Error Correction Level"})
            _ecl.Add(New SimpleInfo With {._Code = "Medium", ._Description = "Medium Low Error Correction Level"})
            _ecl.Add(New SimpleInfo With {._Code = "Quality", ._Description = "Quality Error Correction Level"})
            _ecl.Add(New SimpleInfo With {._Code = "High", ._Description = "High Error Correction Level"})

            Return _ecl

        End Function

        Public ReadOnly Property ModuleSize() As Int32
            Get
                Return StrUtilities.Nz(_moduleSize, CStr(5)).ToInteger
            End Get
        End Property

        Public ReadOnly Property PdfCompaction() As Int32
            Get
                Return StrUtilities.Nz(_pdfCompaction, CStr(0)).ToInteger
            End Get
        End Property

        ''' <summary>
        ''' Builds the pick list from the library's compaction enum. PdfCompaction reads the stored
        ''' choice back as an integer and hands it to the PDF417 encoder.
        ''' </summary>
        Public Shared Function GetPdfCompactions() As List(Of SimpleInfo)

            Return SimpleInfoLists.Enum2InfoList(Of Pdf417.Encoder.Compaction)()

        End Function

        Public ReadOnly Property Test() As String
            Get
                Return _test
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            Return _bcId
        End Function

        ''' <summary>
        ''' Compares the trimmed id with the trimmed text of the argument using VB string operators,
        ''' so " A1 " and "A1" give 0. A Nothing argument throws NullReferenceException from
        ''' ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim strObject As String = IDObject.ToString
            Dim stringToCompare As String = strObject.Trim
            If _bcId.Trim < stringToCompare Then
                Return -1
            ElseIf _bcId.Trim > stringToCompare Then
                Return 1
            Else
                Return 0
            End If

        End Function

        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _bcId
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _bcType
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Though it is an instance method, it clears the shared BARInfoList cache, which affects
        ''' every profile and not just this one.
        ''' </summary>
        Public Sub InvalidateCache()
            BARInfoList.InvalidateCache()
        End Sub

#End Region

        Friend Shared Function GetBARInfo(ByVal dr As velvatix_RFMSC) As BARInfo
            Return New BARInfo(dr)
        End Function

        ''' <summary>
        ''' Returns a profile that has only an id. Every setting falls back to its property default,
        ''' and BcType is empty, so Encode takes the linear path with format 14.
        ''' </summary>
        Friend Shared Function EmptyBARInfo(Optional pBcId As String = "") As BARInfo
            Return New BARInfo With {._bcId = pBcId}
        End Function

        ''' <summary>
        ''' Reads each setting from an attribute of the PSM_DATA XML. The VB @ axis yields Nothing
        ''' for a missing attribute, and DNz replaces that with the given default. Everything runs
        ''' in one Try: a parse or conversion error is logged, the fields after it keep their
        ''' initial values, and the object is still created.
        ''' </summary>
        Private Sub New(ByVal _BAR As velvatix_RFMSC)

            _bcId = _BAR.KEY_FIELDS.Trim
            _updated = _BAR.UPDATED
            Try
                Dim _xData As XElement = XElement.Parse(_BAR.PSM_DATA.Trim)
                _name = StrUtilities.DNz(_xData.@_name, String.Empty).Trim()
                _bcType = StrUtilities.DNz(_xData.@_bcType, String.Empty).Trim()
                _bcFormat = StrUtilities.DNz(_xData.@_bcFormat, String.Empty).Trim()
                _backColor = StrUtilities.DNz(_xData.@_backColor, String.Empty).Trim()
                _foreColor = StrUtilities.DNz(_xData.@_foreColor, String.Empty).Trim()
                _width = StrUtilities.DNz(_xData.@_width, String.Empty).Trim()
                _height = StrUtilities.DNz(_xData.@_height, String.Empty).Trim()
                _includeLabel = StrUtilities.DNz(_xData.@_includeLabel, String.Empty).Trim()
                _test = StrUtilities.DNz(_xData.@_test, String.Empty).Trim()
                _barCodeData = StrUtilities.DNz(_xData.@_barCodeData, String.Empty).Trim()
                _qdCode = StrUtilities.DNz(_xData.@_qdCode, String.Empty).Trim()
                ' CInt throws on non-numeric text, which ends parsing here, so every attribute
                ' read after this line keeps its initial value.
                _top = CInt(StrUtilities.DNz(_xData.@_top, CStr(0)).Trim())
                _bottom = CInt(StrUtilities.DNz(_xData.@_bottom, CStr(0)).Trim())
                _left = CInt(StrUtilities.DNz(_xData.@_left, CStr(0)).Trim())
                _right = CInt(StrUtilities.DNz(_xData.@_right, CStr(0)).Trim())
                _formula = StrUtilities.DNz(_xData.@_formula, String.Empty).Trim()
                ' A missing seqStep is read as 1; a non-numeric seqStep makes CInt throw, so label
                ' position, alignment and updatedBy are then left unset.
                _seqStep = CInt(StrUtilities.DNz(_xData.@_seqStep, CStr(1)).Trim())
                _labelPosition = StrUtilities.DNz(_xData.@_labelPosition, String.Empty).Trim()
                _alignment = StrUtilities.DNz(_xData.@_alignment, String.Empty).Trim()
                _updatedBy = StrUtilities.DNz(_xData.@_updatedBy, String.Empty).Trim()
            Catch Ex As Exception
                TextLogger.Log(Ex)
            End Try

        End Sub

        Private Sub New()
        End Sub


        ''' <summary>
        ''' With UseCache False, a new encoder is configured on every call. With UseCache True, an
        ''' existing _generator is returned as is, whichever builder made it, and Encode passes
        ''' BcFormat explicitly when it encodes.
        ''' </summary>
        Private Function GetBarCodeGenerator(Optional UseCache As Boolean = False) As BarcodeEncoder
            If Not UseCache OrElse _generator Is Nothing Then
                _generator = New BarcodeEncoder()
                _generator.EncodedBarcodeFormat = BcFormat
                _generator.ForeColor = ForeColor
                _generator.BackColor = BackColor
                _generator.Width = Width
                _generator.Height = Height
                _generator.IncludeLabel = IncludeLabel
                _generator.Alignment = Alignment
                _generator.LabelPosition = LabelPosition
                _generator.MarginSize = MarginSize
            End If

            Return _generator
        End Function


        ''' <summary>
        ''' Unlike Width and Height, the QR size defaults to 150 by 150. The character set defaults
        ''' to ISO-8859-1. When a cached encoder is reused, only its format is reset, because the
        ''' shared field may have been built by another builder, and its other settings stay as that
        ''' builder left them.
        ''' </summary>
        Private Function GetQRCodeGenerator(Optional UseCache As Boolean = False) As BarcodeEncoder
            If Not UseCache OrElse _generator Is Nothing Then
                _generator = New BarcodeEncoder()
                _generator.EncodedBarcodeFormat = BarcodeFormat.QRCode
                _generator.ForeColor = ForeColor
                _generator.BackColor = BackColor
                _generator.Width = CInt(StrUtilities.Nz(_width, CStr(150)))
                _generator.Height = CInt(StrUtilities.Nz(_height, CStr(150)))
                _generator.QuietZone = QuietZone
                _generator.ErrorCorrectionLevel = ErrorCorrectionLevel
                _generator.CharacterSet = StrUtilities.Nz(_characterSet, "ISO-8859-1")
                _generator.MarginSize = MarginSize
            Else
                _generator.EncodedBarcodeFormat = BarcodeFormat.QRCode
            End If

            Return _generator
        End Function


        ''' <summary>
        ''' NonSerialized keeps the encoder out of the serialized CSLA object. After deserialisation
        ''' the field is Nothing, and the next builder call creates it again.
        ''' </summary>
        <NonSerialized()> Private _generator As MessagingToolkit.Barcode.BarcodeEncoder = Nothing

        ''' <summary>
        ''' DataMatrix size comes from ModuleSize, default 5, rather than from Width and Height,
        ''' which this builder does not set.
        ''' </summary>
        Private Function GetDataMatrixCodeGenerator(Optional UseCache As Boolean = False) As BarcodeEncoder
            If Not UseCache OrElse _generator Is Nothing Then
                _generator = New BarcodeEncoder()
                _generator.EncodedBarcodeFormat = BarcodeFormat.DataMatrix
                _generator.ForeColor = ForeColor
                _generator.BackColor = BackColor
                _generator.ModuleSize = ModuleSize
                _generator.MarginSize = MarginSize
            Else
                _generator.EncodedBarcodeFormat = BarcodeFormat.DataMatrix
            End If

            Return _generator
        End Function

        ''' <summary>
        ''' PDF417 uses Width and Height like the linear path, and adds the stored compaction mode.
        ''' </summary>
        Private Function GetPdf417Generator(Optional UseCache As Boolean = False) As BarcodeEncoder


            If Not UseCache OrElse _generator Is Nothing Then
                _generator = New BarcodeEncoder()
                _generator.EncodedBarcodeFormat = BarcodeFormat.Pdf417
                _generator.Width = Width
                _generator.Height = Height
                _generator.ForeColor = ForeColor
                _generator.BackColor = BackColor
                _generator.MarginSize = MarginSize
                _generator.Pdf417Compaction = PdfCompaction
            Else
                _generator.EncodedBarcodeFormat = BarcodeFormat.Pdf417
            End If

            Return _generator

        End Function

        ''' <summary>
        ''' Empty or Nothing data returns Nothing without touching the encoder. The type tests run
        ''' in order: QR code, then DataMatrix, then Pdf417. Any other BcType, empty included, is
        ''' encoded as a linear barcode with BcFormat.
        ''' </summary>
        Public Function Encode(data As String, Optional ByVal useCache As Boolean = False) As Drawing.Image

            If String.IsNullOrEmpty(data) Then
                Return Nothing
            End If

            Dim _retImate As Drawing.Image
            If BcType.MatchesRegExp("QRcode", True) Then

                Dim _qrCoder = GetQRCodeGenerator(useCache)
                _retImate = _qrCoder.Encode(BarcodeFormat.QRCode, data)

            ElseIf BcType.MatchesRegExp("DataMatrix", True) Then

                Dim _dmCoder = GetDataMatrixCodeGenerator(useCache)
                _retImate = _dmCoder.Encode(BarcodeFormat.DataMatrix, data)

            ElseIf BcType.MatchesRegExp("Pdf417", True) Then

                Dim _pdfCoder = GetPdf417Generator(useCache)
                _retImate = _pdfCoder.Encode(BarcodeFormat.Pdf417, data)


            Else

                Dim _bcCoder = GetBarCodeGenerator(useCache)
                _retImate = _bcCoder.Encode(BcFormat, data)

            End If

            ' With all four edge values at zero, the encoder's image is returned uncropped and no
            ' copy is made.
            If _left = 0 AndAlso _right = 0 AndAlso _top = 0 AndAlso _bottom = 0 Then
                Return _retImate
            End If

            ' Example: a 300 by 150 image with left 10, right 20, top 5 and bottom 5 gives the
            ' rectangle (10, 5, 270, 140). X and Y are clamped to the image size, but width and
            ' height are not. If they reach zero or less, Clone throws, and CropBitmap logs the
            ' error and returns the uncropped image.
            Dim _imgX As Int32 = System.Math.Min(_left, _retImate.Width)
            Dim _imgY As Int32 = System.Math.Min(_top, _retImate.Height)
            Dim _imgW As Int32 = _retImate.Width - _left - _right
            Dim _imgH As Int32 = _retImate.Height - _top - _bottom
            Dim _final = CropBitmap(_retImate, _imgX, _imgY, _imgW, _imgH)
            Return _final


        End Function

        ''' <summary>
        ''' Copies the image into a Bitmap, clones the requested rectangle with the same pixel
        ''' format, and disposes the temporary copy. The caller owns whichever image comes back: the
        ''' cropped one, or the original if cropping failed.
        ''' </summary>
        Private Function CropBitmap(ByVal img As System.Drawing.Image, ByVal cropX As Integer, ByVal cropY As Integer, ByVal cropWidth As Integer, ByVal cropHeight As Integer) As System.Drawing.Image
            Try
                Dim cropped As System.Drawing.Bitmap
                Using orig As System.Drawing.Bitmap = New System.Drawing.Bitmap(img)
                    Dim rect As System.Drawing.Rectangle = New System.Drawing.Rectangle(cropX, cropY, cropWidth, cropHeight)
                    cropped = orig.Clone(rect, orig.PixelFormat)
                End Using
                ' The input is disposed only on success, because then only the cropped copy goes
                ' back to the caller; on failure the input itself is returned.
                img.Dispose()
                Return cropped
            Catch ex As Exception
                TextLogger.Log(ex)
                Return img
            End Try

        End Function

        ''' <summary>
        ''' Runs Quantity times with sequence numbers Starting, Starting+1 and so on; a Quantity of
        ''' zero or less returns an empty list. An empty formula uses the plain sequence number as
        ''' the code. Example: formula "A{0:0000}", Starting 100 and Quantity 3 give A0100, A0101
        ''' and A0102.
        ''' </summary>
        Public Function GenerateListOfBarCodes(dic As Dictionary(Of String, String), Quantity As Int32, Optional Starting As Int32 = 1) As List(Of BRC)

            Dim _brcs As New List(Of BRC)

            For _ito = 0 To Quantity - 1
                Dim _theCode As String = _formula
                If String.IsNullOrEmpty(_theCode) Then
                    _theCode = CStr(_ito + Starting)
                End If
                _theCode = EvaluateFormula(dic, _theCode, _ito + Starting)
                ' A code already stored for this profile is logged and skipped, so the list can
                ' hold fewer than Quantity entries.
                If Not BRC.KeyDuplicated(BcId, _theCode) Then
                    Dim _brc = BRC.NewBRC(BcId, _theCode)
                    _brc.SeqNumber = CStr(_ito + Starting)
                    _brc.IssueDate = "T"
                    ' BarCodeData holds a dictionary key, and that key's value becomes the master
                    ' item tying the new codes to a record; if the key is absent, MasterItem is
                    ' not set.
                    If dic.ContainsKey(BarCodeData) Then _brc.MasterItem = dic(BarCodeData)
                    _brc.CreatedBy = velvatix.Helper.Context.velvatixContext.CurrentUserCode
                    _brcs.Add(_brc)
                Else
                    TextLogger.Log("Barcode {0} already exists for {1}", _theCode, BcId)
                End If
            Next

            Return _brcs

        End Function
        ''' <summary>
        ''' We will search the string for expressions "{something}" present with in a string
        ''' They are not case sensitive
        ''' If there exists a column in dic or if the column name is YY, YYYY, MM, MMM, MMMM (DDD...) DD will return 
        ''' The delimeted string will be substituted by a value encountered on the dictionary using the intrisic
        ''' ie {CODE} we will look for dic["CODE"] and replace everywhere we find "{CODE}"
        ''' </summary>
        ''' <param name="dic">Dictionary of column names (UpperCase) ant its value as string</param>
        ''' <param name="thecode">the code that may contains embedded column names as in "{CODE}"</param>
        ''' <param name="seq">The sequence number that will be replaced appropriately if a formated 0:0...0 is found</param>
        ''' <returns>thecode with replaced {codenames} generally used as BarCodeData </returns>
        ''' <remarks></remarks>
        Private Function EvaluateFormula(dic As Dictionary(Of String, String), thecode As String, seq As Int32) As String

            ' The pattern picks brace-delimited tokens that contain no braces or commas, such as
            ' "{CODE}" or "{0:000}". Each token is first looked up in dic with the dictionary's
            ' own key comparison, and if found its value replaces every occurrence of the token.
            Dim _mc = Regex.Matches(thecode, "\{[^\{,\}]+\}")
            For Each _m As Match In _mc
                Dim _s = _m.Value
                Dim _code = Regex.Replace(_s, "\{|\}", String.Empty)
                If dic.ContainsKey(_code) Then
                    thecode = thecode.Replace(_s, dic(_code))
                End If

                ' Keywords are tried longest first (YYYY before YY, MMMM before MMM before MM, DDD
                ' before DD) because the match tests the pattern inside the token, so "{YYYY}"
                ' would otherwise also match YY. Dates use the current local time and the current
                ' culture for month and day names. CP and CY insert the current period and year
                ' from SmartPeriod, padded to two digits.
                If _code.MatchesRegExp("YYYY", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:yyyy}", Now))
                ElseIf _code.MatchesRegExp("YY", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:yy}", Now))
                ElseIf _code.MatchesRegExp("MMMM", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:MMMM}", Now))
                ElseIf _code.MatchesRegExp("MMM", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:MMM}", Now))
                ElseIf _code.MatchesRegExp("MM", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:MM}", Now))
                ElseIf _code.MatchesRegExp("DDD", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:ddd}", Now))
                ElseIf _code.MatchesRegExp("DD", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:dd}", Now))
                ElseIf _code.MatchesRegExp("CP", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:00}", SmartPeriod.CurrentPeriod().Period))
                ElseIf _code.MatchesRegExp("CY", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format("{0:00}", SmartPeriod.CurrentPeriod().Year))
                End If

                ' This test is separate from the keyword chain. The token itself is used as the
                ' format string, so "{0:00000}" with seq 42 becomes "00042", and "{YY}-{0:000}"
                ' with seq 7 ends with "-007".
                If _code.MatchesRegExp("0\:[0]+", True) Then
                    thecode = Regex.Replace(thecode, _s, String.Format(_s, seq))
                End If
            Next

            Return thecode

        End Function

        Public Function GetLastSeq(MasterItem As String) As Int32
            ' The table name is built by appending the current BE code. Single quotes in the
            ' master item and profile id are doubled so they stay inside the SQL literals, and a
            ' Nothing master item is treated as empty text. The query returns the highest sequence
            ' number stored for that master item under this profile.
            Dim _sql = <Script>SELECT MAX(SEQ_NUMBER) AS SEQ_NUMBER FROM velvatix_BARCODE<%= velvatix.Helper.Context.velvatixContext.CurrentBECode %> WHERE MASTER_ITEM='<%= If(MasterItem, String.Empty).Replace("'", "''") %>' AND PROFILE='<%= BcId.Replace("'", "''") %>'</Script>.Value.Trim
            Return SQLCommander.GetScalarInteger(_sql, "")
        End Function

    End Class
End Namespace
