Imports velvatix.BO.SQLBuilder

Namespace SMS
    Partial Public Class SMDInfo
        ''' <summary>
        ''' Queues the messages for one data row (Nothing: the parameters alone). The row's columns
        ''' join the parameters; the recipients come from the profile's mobile number setting, else
        ''' from a "mobileno" column. Returns "SMS:" and the number for each message.
        ''' </summary>
        Public Function Run(ByVal Params As Dictionary(Of String, String), ByVal SMSData As DataRow) As String
            If Status = SMSLogActions.enuAfterSMSStatus.Closed Then ExceptionThower.BusinessRuleStop("SMS Profile {0} has been closed", Me.Code)
            If Status = SMSLogActions.enuAfterSMSStatus.Suspended Then ExceptionThower.BusinessRuleStop("SMS Profile {0} has been suspended", Me.Code)
            Return String.Join(", ", RowSMSOs(Params, SMSData, False).Select(Function(m) "SMS:" & m.Receipient))
        End Function

        ''' <summary>The messages Run would queue for the row, built but not saved.</summary>
        Public Function Preview(ByVal Params As Dictionary(Of String, String), ByVal SMSData As DataRow) As List(Of SMSO)
            Return RowSMSOs(Params, SMSData, True)
        End Function

        Private Function RowSMSOs(ByVal Params As Dictionary(Of String, String), ByVal SMSData As DataRow, ByVal Preview As Boolean) As List(Of SMSO)
            Dim dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            dic.Merge(Params)
            If SMSData IsNot Nothing Then SMSData.DataRow2Dic(dic)
            dic = New Dictionary(Of String, String)(GetDictionary(dic), StringComparer.OrdinalIgnoreCase)
            Dim receipients As String = dic.GetValueByKey("receipient", dic.GetValueByKey("mobileno"))
            If String.IsNullOrEmpty(receipients) Then ExceptionThower.BusinessRuleStop("Receipient's mobile number is empty")
            Return GenerateSMSOs(receipients, dic, Preview)
        End Function

        ''' <summary>The profile's query as a worksheet list.</summary>
        Public Function GetDataSourceTable(ByVal Params As Dictionary(Of String, String)) As SMSList
            Return New SMSList(GetDataTable(Params))
        End Function

        ''' <summary>The rows of the profile's query, its filters filled from Params; Nothing without a query.</summary>
        Public Function GetDataTable(ByVal Params As Dictionary(Of String, String)) As DataTable
            Dim q As QD = LinkedQD()
            If q Is Nothing Then Return Nothing
            q = q.Clone
            q.DecorateFilters(Params)
            Return q.Extract()
        End Function
    End Class
End Namespace
