Namespace RE

''' <summary>Contract life cycle, stored as its number in CONTR_STATUS; a new contract is a Draft.</summary>
Public Enum CTRStatus
    Draft
    Released
    Issued
    Suspended
    Closed
End Enum

''' <summary>Where an AR journal stands: NewJ until it is held, posted or posted rough.</summary>
Public Enum ARJStatus
    NewJ
    Hold
    Post
    PostRough
End Enum

''' <summary>Invoice state of a ledger line; the STATUS column holds the name ("Issued").</summary>
Public Enum SaleInvStatus
    NoInvoice
    Proforma
    Issued
End Enum

''' <summary>Kind of a property feature line, stored as its number in FEATURE_TYPE.</summary>
Public Enum FeatureType
    Feature
    Inclusion
    Service
End Enum

''' <summary>Kind of a property event, stored as its number in EVENT_TYPE.</summary>
Public Enum EventType
    NotSpecified
End Enum

''' <summary>An item shown with its picture.</summary>
Public Interface IImageInfo
    ReadOnly Property Code As String
    ReadOnly Property Description As String
    ReadOnly Property Img As System.Drawing.Image
End Interface

''' <summary>Activity names the RE objects write to the audit log.</summary>
Friend Module AuditActivities
    Friend Const ACT_Update As String = "Update"
End Module

End Namespace
