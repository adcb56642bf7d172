Imports velvatix.Helper
Imports velvatix.BO.Apps

Public Class LanletecSettings
    Public Class System
        ''' <summary>
        ''' Every lookup below reads the current setting record with this id, passes its key in
        ''' lower case, and returns the given fallback when the key is absent.
        ''' </summary>
        Private Const settingId As String = "velvatix"

        Public Shared Function CompanyName() As String
            Return Setting.GetCurrentSettingOf(settingId).GetValueByKey("CompanyName".ToLower, String.Empty)
        End Function

        Public Shared Function CompanyAddress() As String
            Return Setting.GetCurrentSettingOf(settingId).GetValueByKey("CompanyAddress".ToLower, String.Empty)
        End Function

        Public Shared Function HelpURL() As String
            ' The key carries the company ID from the serial info, so each company can point to
            ' its own help server; otherwise a fixed default is returned.
            Dim paraName As String = String.Format("HelpServer_{0}", LanletecSerialInfo.FetchSerialInfo().CompanyID)
            Dim rv As String = Setting.GetCurrentSettingOf(settingId).GetValueByKey(paraName.ToLower, "http://help.example")
            TextLogger.Debug("Search help at url {0} ,return {1}. Use lanletec://setting?id=velvatix&{0}=customize_help_url", paraName, rv)
            Return rv
        End Function

        Public Shared Function HelpTopic(TopicId As String) As String
            Dim paraName As String = String.Format("HelpTopic_{0}", TopicId)
            ' Topics without their own key fall back to "KB".
            Dim rv As String = Setting.GetCurrentSettingOf(settingId).GetValueByKey(paraName.ToLower, "KB")
            TextLogger.Debug("Search help at url {0} ,return {1}. Use lanletec://setting?id=velvatix&{0}=customize_help_topic_id", paraName, rv)
            Return rv
        End Function

    End Class

End Class
