''' <summary>
''' Shared action names. Each value equals its field name without the underscore, and because the
''' fields are not ReadOnly, they can be reassigned.
''' </summary>
Public Class PCMAction
    Public Shared _Payment As String = "Payment"
    Public Shared _Forecast As String = "Forecast"
    Public Shared _PhasingVOWD As String = "PhasingVOWD"
    Public Shared _Budget As String = "Budget"
    Public Shared _Commitment As String = "Commitment"
    Public Shared _Finish As String = "Finish"
    Public Shared _Milestones As String = "Milestones"


End Class
