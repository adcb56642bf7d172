''' <summary>
''' Lets an object report whether it, or anything in its family, is locked, and by whom. It can also
''' request a lock on itself or on its family.
''' </summary>
Public Interface ILockable
    Function isLocked() As Boolean
    Function isLockedBy() As String
    Function LockingMessage() As String
    Function isLockedsomeWhereInFamily() As Boolean
    Function LockMe() As Boolean
    Function LockMyFamily() As Boolean
End Interface
