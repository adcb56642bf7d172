''' <summary>Checks shared by the add-in's commands.</summary>
Public Module PublicProcedures
    ''' <summary>An SMS profile may run when it is neither closed nor suspended and its data access group is open to the user.</summary>
    Public Function CheckRunPermission(ByVal profile As velvatix.BO.SMS.SMDInfo) As Boolean
        Return profile.Status = velvatix.BO.SMS.SMSLogActions.enuAfterSMSStatus.Default AndAlso velvatix.UsrMan.DAG.CanAccess(profile.DataAccessGroup)
    End Function

    ''' <summary>A mail profile may run when it is neither closed nor suspended and its data access group is open to the user.</summary>
    Public Function CheckRunPermission(ByVal profile As velvatix.BO.Mail.MCDInfo) As Boolean
        Return profile.Status = 0 AndAlso velvatix.UsrMan.DAG.CanAccess(profile.DataAccessGroup)
    End Function
End Module
