Namespace DM
    ''' <summary>Scanner pixel types (TWAIN order).</summary>
    Public Enum PixelType
        BW
        Gray
        RGB
    End Enum

    ''' <summary>Scanner bits per pixel.</summary>
    Public Enum BitDepth
        BW = 1
        Gray = 8
        Color = 24
    End Enum
End Namespace
