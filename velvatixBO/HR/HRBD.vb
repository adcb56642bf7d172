Namespace HR

    ''' <summary>The HR business definition as a saved object (HRBDInfo reads it). AuditTrail and
    ''' PS.AUDInfo name this type: it is audited under AudLd, like LA.LD, PI.BD and PO.POBD.</summary>
    <Serializable()> Public Class HRBD
    End Class

End Namespace
