Namespace WF
    ''' <summary>Status of a workflow definition or task: open (0), cancelled (1) or suspended (2).</summary>
    Public Enum TaskStatus As Byte
        Open
        Cancelled
        Suspended
    End Enum
End Namespace
