Namespace PO

''' <summary>Order header status, stored as its number (STATUS).</summary>
Public Enum POHStatus
    Held = 0
    Issued = 1
    EnteredAsInv = 2
End Enum

''' <summary>Goods received note header status.</summary>
Public Enum GRHStatus
    [New] = 0
    Complete = 1
End Enum

''' <summary>Invoice header status.</summary>
Public Enum INHStatus
    New_ = 0
    Complete = 1
End Enum

''' <summary>
''' Order side of a line (ORD_STATUS, two digits). 05 is on order (PB.OrderStatus.OverSea); the 6x
''' states are finished order lines, which are also copied to the DTO table.
''' </summary>
Public Enum POLineStatus
    Held = 1
    Issued = 5
    Issued_Over_Delivered = 61
    EnteredAsInv = 62
End Enum

''' <summary>Receiving side of a line (GRN_STATUS); 60 is received and approved (copied to DTG).</summary>
Public Enum GRNLineStatus
    Awaiting = 1
    Matched_H = 2
    Over_Delivered = 3
    Match_R_Appr_R = 60
End Enum

''' <summary>Invoicing side of a line (INV_STATUS); 60 is invoiced and approved (copied to DTI).</summary>
Public Enum InvoiceLineStatus
    Awaiting = 1
    Match_H = 2
    Match_R_Appr_R = 60
End Enum

''' <summary>The document a purchasing line is being worked in.</summary>
Public Enum WorkingMode
    Order
    GRN
    Invoice
End Enum

End Namespace
