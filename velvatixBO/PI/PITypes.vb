Namespace PI

''' <summary>How issued stock is matched against received lots (item or business default).</summary>
Public Enum IARule
    NoIA
    Manual
    FIFO
    LIFO
    FEFO
End Enum

''' <summary>Where an imported movement (MI) goes: the hold file or straight into the ledger.</summary>
Public Enum MIDest
    Hold
    Movement
End Enum

''' <summary>Stock count status; the value is what PC stores in STATUS ("2", "4", "8", else counting).</summary>
Public Enum PCStatus
    Counting = 0
    Approved = 2
    Cancel = 4
    Closed = 8
End Enum

End Namespace
