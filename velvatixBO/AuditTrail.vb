' Decides whether a business object should be audited by mapping its exact runtime type to one
' flag on the audit settings returned by AUDInfo.GetAUDInfo. A set flag answers True directly. An
' unset flag or an unlisted type hands the decision to AuditList.Audit, keyed by the type's class
' schema name. Matching is done on full type-name strings, so only the exact listed types hit a
' flag.
Imports velvatix.Helper

Public Class AuditTrail
    ''' <summary>
    ''' Returns False for Nothing. Otherwise it returns True when the type's flag is set, or else
    ''' the AuditList answer for the type's schema name.
    ''' </summary>
    Public Shared Function Audit(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        ' Settings are fetched on every call, so the flags read below are those GetAUDInfo returns
        ' at this moment.
        Dim audInfo As BO.PS.AUDInfo = BO.PS.AUDInfo.GetAUDInfo
        Dim curAudit As Boolean
        ' GetType.ToString yields the namespace-qualified name, so a type derived from a listed
        ' type produces a different string and takes the AuditList path. For example, a BO.LA.CA
        ' object with AudCa set returns True without consulting AuditList.
        Select Case obj.GetType.ToString
            ' Four detail types share the single AudLd flag, so one setting switches auditing for
            ' all of them together.
            Case GetType(BO.LA.LD).ToString, GetType(BO.PI.BD).ToString, _
            GetType(BO.HR.HRBD).ToString, GetType(BO.PO.POBD).ToString
                curAudit = audInfo.AudLd
            Case GetType(BO.LA.CA).ToString
                curAudit = audInfo.AudCa
            Case GetType(BO.LA.SN).ToString
                curAudit = audInfo.AudSn
            Case GetType(BO.LA.CL).ToString
                curAudit = audInfo.AudCl
            Case GetType(BO.FA.AR).ToString
                curAudit = audInfo.AudAr
            Case GetType(BO.FA.AB).ToString
                curAudit = audInfo.AudAb
            Case GetType(BO.FA.AA).ToString
                curAudit = audInfo.AudAa
            Case GetType(BO.LA.NA).ToString
                curAudit = audInfo.AudNa
            Case GetType(BO.LA.NC).ToString
                curAudit = audInfo.AudNc
            Case GetType(BO.LA.ND).ToString
                curAudit = audInfo.AudNd
            Case GetType(BO.LA.CN).ToString
                curAudit = audInfo.AudCn
            Case GetType(BO.LA.CV).ToString
                curAudit = audInfo.AudCv
            Case GetType(BO.LA.DC).ToString
                curAudit = audInfo.AudDc
            Case GetType(BO.LA.BK).ToString
                curAudit = audInfo.AudBk
            Case GetType(BO.LA.JD).ToString
                curAudit = audInfo.AudJd
            Case GetType(BO.LA.JP).ToString
                curAudit = audInfo.AudJp
            Case GetType(BO.LA.LQ).ToString
                curAudit = audInfo.AudLq
            Case GetType(BO.LA.JLine).ToString
                curAudit = audInfo.AudJline
            Case GetType(BO.PS.DB).ToString
                curAudit = audInfo.AudDb
            Case GetType(UsrMan.OD).ToString
                curAudit = audInfo.AudOd
            Case GetType(UsrMan.OG).ToString
                curAudit = audInfo.AudOg
            Case GetType(BO.PB.LO).ToString
                curAudit = audInfo.AudLo
            Case GetType(BO.EAM.LOC).ToString
                curAudit = audInfo.AudLoc
            Case GetType(BO.PB.IR).ToString
                curAudit = audInfo.AudIr
            Case GetType(BO.RE.ARLQ).ToString
                curAudit = audInfo.AudARLQ
            Case GetType(BO.RE.PRO).ToString
                curAudit = audInfo.AudPro
            Case GetType(BO.RE.CTR).ToString
                curAudit = audInfo.AudCtr
            ' BO.RE.PRE reads AudARLQ, the same flag as BO.RE.ARLQ, so both types follow one
            ' setting.
            Case GetType(BO.RE.PRE).ToString
                curAudit = audInfo.AudARLQ
            Case GetType(BO.PI.IA).ToString
                curAudit = audInfo.AudIa
            Case GetType(BO.PI.MLine).ToString
                curAudit = audInfo.AudMline
            Case GetType(BO.PI.MILine).ToString
                curAudit = audInfo.AudMILine
            Case GetType(BO.PCM.WBI).ToString
                curAudit = audInfo.AudWBI
            Case GetType(BO.PCM.BIV).ToString
                curAudit = audInfo.AudBIV
            Case GetType(BO.PCM.FCV).ToString
                curAudit = audInfo.AudFCV
            Case GetType(BO.PCM.FCA).ToString
                curAudit = audInfo.AudFCA
            Case GetType(BO.HR.EPR).ToString
                curAudit = audInfo.AudEPR
            Case GetType(BO.HR.EMP).ToString
                curAudit = audInfo.AudEMP
            Case GetType(BO.HR.CER).ToString
                curAudit = audInfo.AudCER
            Case GetType(BO.HR.EAS).ToString
                curAudit = audInfo.AudEAS
            Case GetType(BO.HR.ECV).ToString
                curAudit = audInfo.AudECV
            Case GetType(BO.HR.EEV).ToString
                curAudit = audInfo.AudEEV
            Case GetType(BO.HR.EHR).ToString
                curAudit = audInfo.AudEHR
            Case GetType(BO.HR.ELC).ToString
                curAudit = audInfo.AudELC
            Case GetType(BO.HR.ESN).ToString
                curAudit = audInfo.AudESN
            Case GetType(BO.HR.TSH).ToString
                curAudit = audInfo.AudTSH
            Case GetType(BO.HR.WLO).ToString
                curAudit = audInfo.AudWLO
            Case GetType(BO.LA.LTN).ToString
                curAudit = audInfo.AudLTN
            Case GetType(BO.HR.EAH).ToString
                curAudit = audInfo.AudEAH
            Case GetType(BO.HR.EAD).ToString
                curAudit = audInfo.AudEAD
            Case GetType(BO.CSM.WO).ToString
                curAudit = audInfo.AudWO
            Case GetType(BO.CSM.WOP).ToString
                curAudit = audInfo.AudWOP
            Case GetType(BO.CSM.WOE).ToString
                curAudit = audInfo.AudWOE
            Case GetType(BO.CSM.WOL).ToString
                curAudit = audInfo.AudWOL
        End Select
        ' curAudit stays False both for unmatched types and for matched types whose flag is off,
        ' and either case falls back to the per-schema AuditList check. Only a True flag skips
        ' that lookup.
        If Not curAudit Then
            Return BO.PS.AuditList.Audit(obj.GetType.ToClassSchemaName)
        Else
            Return True
        End If
    End Function
End Class
