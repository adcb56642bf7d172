Namespace PCM

''' <summary>The value figures of a work breakdown item, each read by its configured query (CMBD); the short names are the same figures.</summary>
Public Enum QryType
    BudgetValue
    CommitmentValue
    ForecastValue
    EfcValue
    VowdValue
    PaymentValue
    PaidValue
    Budget = BudgetValue
    Commitment = CommitmentValue
    Forecast = ForecastValue
    EFC = EfcValue
    VOWD = VowdValue
    Payment = PaymentValue
    Paid = PaidValue
End Enum

''' <summary>The span a forecast value is phased over.</summary>
Public Enum PhasingLevel
    Day
    Month
    Year
End Enum

''' <summary>Kind of a budget line (REC_TYPE "B", "A", "E", else VOWD).</summary>
Public Enum RecType
    Budget
    EFC_Adj
    Forecast
    VOWD
End Enum

''' <summary>Status of a work breakdown item (suspend flag "S", "C", else active).</summary>
Public Enum WBIStatus As Byte
    Active
    OnHold
    Completed
End Enum

End Namespace
