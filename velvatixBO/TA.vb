Imports velvatix.Helper

''' <summary>Tax (VAT) queries.</summary>
Public Module TA
    ''' <summary>
    ''' The SQL text of the input ("I") or output ("O") VAT lines that the VAT query schemas
    ''' (VATIN, VATOUT) read from. It is the entity's setting VAT, key i or o
    ''' (lanletec://setting?id=VAT&amp;i=SELECT ...).
    ''' </summary>
    Public Function getVATSQL(ByVal direction As String) As String
        Dim key As String = If(direction, String.Empty).Trim.ToLower
        Dim sql As String = Apps.Setting.GetCurrentSettingOf("VAT").GetValueByKey(key, String.Empty)
        If String.IsNullOrEmpty(sql) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The VAT query '{0}' is not set up: lanletec://setting?id=VAT&{0}=<query>"), key)
        Return sql
    End Function
End Module
