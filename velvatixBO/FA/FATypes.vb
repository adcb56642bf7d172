Imports velvatix.Helper

Namespace FA

''' <summary>Live status of an asset (ARInfo/ABInfo.LiveStatus): a disposed flag wins, then
''' STATUS "D" (marked for disposal) and "S" (suspended).</summary>
Public Enum AssetStatus
    ''' <summary>
    ''' Members count from 0 in declaration order: Working 0, Suspended 1, MarkDisposal 2, Disposed
    ''' 3.
    ''' </summary>
    Working
    Suspended
    MarkDisposal
    Disposed
    ''' <summary>
    ''' Disposable is an alias, not a fifth state. It shares MarkDisposal's value 2, so the two
    ''' compare equal and a stored 2 cannot be told apart as one or the other.
    ''' </summary>
    Disposable = MarkDisposal
End Enum

''' <summary>Lock reporting of an asset record.</summary>
Public Interface ILockable
    Function isLockedBy() As String
    Function LockingMessage() As String
    Function isLockedsomeWhereInFamily() As Boolean
    Function LockMe() As Boolean
    Function LockMyFamily() As Boolean
End Interface

''' <summary>What depreciation (CDPlan, DI) reads of an asset: the register record (ARInfo) for
''' the actual ledger, the budget record (ABInfo) for a budget ledger.</summary>
Public Interface IAssetInfo
    ''' <summary>
    ''' Depreciation code written against this interface reads the same members from either record
    ''' type, so it does not branch on whether the ledger is actual or budget.
    ''' </summary>
    ReadOnly Property Code() As String
    ReadOnly Property Status() As String
    ReadOnly Property BsAc() As String
    ReadOnly Property PlAc() As String
    ReadOnly Property BasePerc() As Decimal
    ReadOnly Property BaseDays1stPd() As Integer
    ReadOnly Property BaseActiveDays() As Integer
    ReadOnly Property BasePostFinVal() As Decimal
    ReadOnly Property OtherPostFinVal() As Decimal
    ReadOnly Property Depreciable() As Boolean
    ReadOnly Property ExcludeFinalValue() As Boolean
    Function isLocked() As Boolean
    Function SStartPerd() As SmartPeriod
    Function SEndPerd() As SmartPeriod
    Function SDispPerd() As SmartPeriod
End Interface

Partial Public Class ARInfo
    ''' <summary>
    ''' These implementations are private, so they are reached only through an IInfo or IAssetInfo
    ''' reference. Description maps to the asset's Name, and every other member forwards to the
    ''' class member of the same name.
    ''' </summary>
    Private ReadOnly Property IInfo_Description() As String Implements IInfo.Description
        Get
            Return Name
        End Get
    End Property
    Private ReadOnly Property IInfo_LookUp() As String Implements IInfo.LookUp
        Get
            Return LookUp
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_Status() As String Implements IAssetInfo.Status
        Get
            Return Status
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_BsAc() As String Implements IAssetInfo.BsAc
        Get
            Return BsAc
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_PlAc() As String Implements IAssetInfo.PlAc
        Get
            Return PlAc
        End Get
    End Property
    ''' <summary>
    ''' The period functions hand back what the class's own SStartPerd, SEndPerd and SDispPerd
    ''' return, with nothing added at this layer.
    ''' </summary>
    Private Function IAssetInfo_SStartPerd() As SmartPeriod Implements IAssetInfo.SStartPerd
        Return SStartPerd()
    End Function
    Private Function IAssetInfo_SEndPerd() As SmartPeriod Implements IAssetInfo.SEndPerd
        Return SEndPerd()
    End Function
    Private Function IAssetInfo_SDispPerd() As SmartPeriod Implements IAssetInfo.SDispPerd
        Return SDispPerd()
    End Function
End Class

Partial Public Class ABInfo
    ''' <summary>
    ''' These members mirror the register record's links. ABInfo also maps the base-method and
    ''' final-value members here, so a budget record answers the whole depreciation interface.
    ''' </summary>
    Private ReadOnly Property IAssetInfo_Status() As String Implements IAssetInfo.Status
        Get
            Return Status
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_BsAc() As String Implements IAssetInfo.BsAc
        Get
            Return BsAc
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_PlAc() As String Implements IAssetInfo.PlAc
        Get
            Return PlAc
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_BasePerc() As Decimal Implements IAssetInfo.BasePerc
        Get
            Return BasePerc
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_BaseDays1stPd() As Integer Implements IAssetInfo.BaseDays1stPd
        Get
            Return BaseDays1stPd
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_BaseActiveDays() As Integer Implements IAssetInfo.BaseActiveDays
        Get
            Return BaseActiveDays
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_BasePostFinVal() As Decimal Implements IAssetInfo.BasePostFinVal
        Get
            Return BasePostFinVal
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_OtherPostFinVal() As Decimal Implements IAssetInfo.OtherPostFinVal
        Get
            Return OtherPostFinVal
        End Get
    End Property
    Private ReadOnly Property IAssetInfo_Depreciable() As Boolean Implements IAssetInfo.Depreciable
        Get
            Return Depreciable
        End Get
    End Property
    ''' <summary>As for the register record: FV_OVER "Y" turns the ledger's setting round for this
    ''' asset.</summary>
    Private ReadOnly Property IAssetInfo_ExcludeFinalValue() As Boolean Implements IAssetInfo.ExcludeFinalValue
        Get
            ' The ledger setting is read afresh on each access. The comparison ignores case: a
            ' ledger setting of True with FvOver "y" gives False, and False with "Y" gives True.
            ' Any other FvOver, including an empty string, keeps the ledger's setting.
            Return LA.LDInfo.GetLDInfo.ExcludeFinalValue Xor FvOver.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Private Function IAssetInfo_isLocked() As Boolean Implements IAssetInfo.isLocked
        ' The budget record forwards its own lock check so depreciation can skip locked assets
        ' through the interface.
        Return isLocked()
    End Function
    Private Function IAssetInfo_SStartPerd() As SmartPeriod Implements IAssetInfo.SStartPerd
        Return SStartPerd()
    End Function
    Private Function IAssetInfo_SEndPerd() As SmartPeriod Implements IAssetInfo.SEndPerd
        Return SEndPerd()
    End Function
    Private Function IAssetInfo_SDispPerd() As SmartPeriod Implements IAssetInfo.SDispPerd
        Return SDispPerd()
    End Function
End Class

End Namespace
