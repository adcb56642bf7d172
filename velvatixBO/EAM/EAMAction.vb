Namespace EAM
    ''' <summary>
    ''' These are fixed action names; changing a value changes which action matches.
    ''' </summary>
    Public Class EAMAction
        Public Const _MarkAsScheduled As String = "MarkAsScheduled"

        'Main action (action with EAMA rule, not the sub action)
        Public Const _Meter As String = "Meter"
        Public Const _MeterReading As String = "MeterReading"


    End Class

End Namespace
