Imports velvatix.Helper

''' <summary>An entry of a navigation tree (a form, a workflow folder).</summary>
Public Interface INavigatorItem
    ReadOnly Property Code As String
    ReadOnly Property Description As String
    ReadOnly Property DAG As String
    ReadOnly Property Group As String
    ReadOnly Property GroupName As String
    Property URLCommand As String
End Interface

''' <summary>Layout generation of a form (render method "4" is the 4.5 layout).</summary>
Public Enum FormVersion
    v35
    v45
End Enum

''' <summary>Status codes of reference items: C (closed) is 1, S (suspended) is 2.</summary>
Public Enum IStatus As Byte
    Active = 0
    Closed = 1
    Suspended = 2
End Enum

''' <summary>Status codes as stored: C (closed) is 1, S (suspended) is 2.</summary>
Public Enum DBStatus As Byte
    Active = 0
    Closed = 1
    Suspended = 2
End Enum

''' <summary>Status of a SUN-style reference item, as InfoStatusEnum gives it.</summary>
Public Enum SatBaseStatusEnum As Byte
    ACT = InfoStatusEnum.Active
    SSP = InfoStatusEnum.Suspended
    CLS = InfoStatusEnum.Closed
End Enum

''' <summary>Kind of a general payment run.</summary>
Public Enum velvatixPaymentType
    Payment
    Debit
End Enum

''' <summary>An object that can make a copy of itself under a new id.</summary>
Public Interface ICloneNew
    Function CloneByID(ByVal Id As String) As ICloneNew
End Interface

''' <summary>A budget value dated by day and period.</summary>
Public Interface BudgetValue
    Function SDate() As SmartDate
    Function YearMonth() As String
    Function SPeriod() As SmartPeriod
End Interface

''' <summary>A line whose amounts convert through the rate of its date or period and account.</summary>
Public Interface ICurrencyConvertable
    Function SDate() As SmartDate
    Function SPeriod() As SmartPeriod
    Property AccntCode As String
End Interface
