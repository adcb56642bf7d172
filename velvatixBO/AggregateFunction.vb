''' <summary>Aggregate of a grid column set up by VELSARIA.GridExDecor.GridExCol.</summary>
Public Enum AggregateFunction
    None
End Enum
