' Stand-in for MessagingToolkit.Barcode (not served): BarcodeEncoder draws through ZXing.Net; the format numbers are this stand-in's own.
Imports System.Drawing
Imports ZXing

Namespace MessagingToolkit.Barcode
    ''' <summary>0-2 are two-dimensional, 5-38 the linear range the callers list (default 14).</summary>
    Public Enum BarcodeFormat
        QRCode = 0
        DataMatrix = 1
        Pdf417 = 2
        UPCA = 5
        UPCE = 6
        EAN13 = 7
        EAN8 = 8
        Interleaved2of5 = 9
        Code39 = 10
        Code93 = 11
        Codabar = 12
        MSI = 13
        Code128 = 14
        Plessey = 15
    End Enum

    Public Enum AlignmentPositions
        Center
        Left
        Right
    End Enum

    Public Enum LabelPositions
        TopLeft
        TopCenter
        TopRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    Public Class BarcodeEncoder
        Public Property EncodedBarcodeFormat As BarcodeFormat = BarcodeFormat.QRCode
        Public Property ForeColor As Color = Color.Black
        Public Property BackColor As Color = Color.White
        ''' <summary>Size of the whole image in pixels; 0 lets the code take its least size (times ModuleSize for DataMatrix).</summary>
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property IncludeLabel As Boolean
        ''' <summary>Kept only: ZXing stretches the code over the whole width, so there is nothing to align.</summary>
        Public Property Alignment As AlignmentPositions
        Public Property LabelPosition As LabelPositions = LabelPositions.BottomCenter
        ''' <summary>Blank border in pixels around the code (and label).</summary>
        Public Property MarginSize As Integer
        ''' <summary>QR quiet zone in modules.</summary>
        Public Property QuietZone As Integer = 4
        Public Property ErrorCorrectionLevel As QRCode.Decoder.ErrorCorrectionLevel = QRCode.Decoder.ErrorCorrectionLevel.L
        Public Property CharacterSet As String = "ISO-8859-1"
        ''' <summary>DataMatrix module size in pixels.</summary>
        Public Property ModuleSize As Integer = 5
        Public Property Pdf417Compaction As Pdf417.Encoder.Compaction

        Public Function Encode(format As BarcodeFormat, content As String) As Image
            EncodedBarcodeFormat = format
            Dim font = SystemFonts.DefaultFont
            Dim labelH = If(IncludeLabel, CInt(Math.Ceiling(font.GetHeight())), 0)
            Dim opt As New Common.EncodingOptions With {.PureBarcode = True,
                .Width = Math.Max(0, Width - 2 * MarginSize), .Height = Math.Max(0, Height - 2 * MarginSize - labelH)}
            Select Case format
                Case BarcodeFormat.QRCode
                    opt.Margin = QuietZone
                    opt.Hints(EncodeHintType.ERROR_CORRECTION) = {ZXing.QrCode.Internal.ErrorCorrectionLevel.L, ZXing.QrCode.Internal.ErrorCorrectionLevel.M,
                        ZXing.QrCode.Internal.ErrorCorrectionLevel.Q, ZXing.QrCode.Internal.ErrorCorrectionLevel.H}(ErrorCorrectionLevel)
                    If Not String.IsNullOrEmpty(CharacterSet) Then opt.Hints(EncodeHintType.CHARACTER_SET) = CharacterSet
                Case BarcodeFormat.Pdf417
                    opt.Hints(EncodeHintType.PDF417_COMPACTION) = CType(Pdf417Compaction, ZXing.PDF417.Internal.Compaction)
            End Select
            Dim writer As New BarcodeWriter With {.Format = ToZXing(format), .Options = opt,
                .Renderer = New Rendering.BitmapRenderer With {.Foreground = ForeColor, .Background = BackColor}}
            If format = BarcodeFormat.DataMatrix AndAlso opt.Width = 0 Then
                Dim modules = writer.Encode(content)
                opt.Width = modules.Width * Math.Max(1, ModuleSize) : opt.Height = modules.Height * Math.Max(1, ModuleSize)
            End If
            Dim code = writer.Write(content)
            If MarginSize <= 0 AndAlso labelH = 0 Then Return code
            Dim img As New Bitmap(code.Width + 2 * MarginSize, code.Height + 2 * MarginSize + labelH)
            Dim top = LabelPosition <= LabelPositions.TopRight
            Using g = Graphics.FromImage(img), brush As New SolidBrush(ForeColor)
                g.Clear(BackColor)
                g.DrawImage(code, MarginSize, MarginSize + If(top, labelH, 0), code.Width, code.Height)
                If labelH > 0 Then
                    Dim sf As New StringFormat With {.Alignment = {StringAlignment.Near, StringAlignment.Center, StringAlignment.Far}(LabelPosition Mod 3)}
                    g.DrawString(content, font, brush, New RectangleF(MarginSize, If(top, MarginSize, MarginSize + code.Height), code.Width, labelH), sf)
                End If
            End Using
            code.Dispose()
            Return img
        End Function

        Private Shared Function ToZXing(format As BarcodeFormat) As ZXing.BarcodeFormat
            Select Case format
                Case BarcodeFormat.QRCode : Return ZXing.BarcodeFormat.QR_CODE
                Case BarcodeFormat.DataMatrix : Return ZXing.BarcodeFormat.DATA_MATRIX
                Case BarcodeFormat.Pdf417 : Return ZXing.BarcodeFormat.PDF_417
                Case BarcodeFormat.UPCA : Return ZXing.BarcodeFormat.UPC_A
                Case BarcodeFormat.UPCE : Return ZXing.BarcodeFormat.UPC_E
                Case BarcodeFormat.EAN13 : Return ZXing.BarcodeFormat.EAN_13
                Case BarcodeFormat.EAN8 : Return ZXing.BarcodeFormat.EAN_8
                Case BarcodeFormat.Interleaved2of5 : Return ZXing.BarcodeFormat.ITF
                Case BarcodeFormat.Code39 : Return ZXing.BarcodeFormat.CODE_39
                Case BarcodeFormat.Code93 : Return ZXing.BarcodeFormat.CODE_93
                Case BarcodeFormat.Codabar : Return ZXing.BarcodeFormat.CODABAR
                Case BarcodeFormat.MSI : Return ZXing.BarcodeFormat.MSI
                Case BarcodeFormat.Code128 : Return ZXing.BarcodeFormat.CODE_128
                Case BarcodeFormat.Plessey : Return ZXing.BarcodeFormat.PLESSEY
                Case Else : Throw New ArgumentException("Unknown barcode format " & CInt(format), "format")
            End Select
        End Function
    End Class
End Namespace

Namespace MessagingToolkit.Barcode.QRCode.Decoder
    Public Enum ErrorCorrectionLevel
        L
        M
        Q
        H
    End Enum
End Namespace

Namespace MessagingToolkit.Barcode.Pdf417.Encoder
    ''' <summary>Same order as ZXing's PDF417 compaction.</summary>
    Public Enum Compaction
        Auto
        Text
        [Byte]
        Numeric
    End Enum
End Namespace
