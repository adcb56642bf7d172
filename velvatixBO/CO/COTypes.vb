Namespace CO

''' <summary>How a ratio rule splits a source amount: by proportional ratio, fixed value or fixed percentage.</summary>
Public Enum ALRatio
    Ratio
    Fixed
    Percent
End Enum

''' <summary>Which offset line an allocation target writes: per allocation line, per original source line, or none.</summary>
Public Enum OffsetOptions
    NoOffset
    Allocation
    Original
End Enum

End Namespace
