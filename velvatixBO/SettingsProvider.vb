Imports velvatix.Helper

''' <summary>
''' The settings the business objects read: first the user's start-up store ("StartUpSettings",
''' the one the add-in's settings dialog writes), then the current entity's "SoldeLio" setting
''' (lanletec://setting?id=SoldeLio&amp;xlsx=Y ...), which overrides it.
''' </summary>
Public Class SettingsProvider
    Private Const SettingId As String = "SoldeLio"
    ''' <summary>
    ''' Each field keeps its initial value until a store or entity value replaces it.
    ''' </summary>
    Public Shared _SoldeLioDefaultDTB As String = String.Empty
    Public Shared _Check_Integrity_On_Start As Boolean
    Public Shared _Set_Highest_Post_Number_On_Start As Boolean
    ''' <summary>Separator of the arguments TT_VELSARIA writes into a formula (StartUpSettings Variable_Seperator).</summary>
    Public Shared _Variable_Seperator As String = ","
    ''' <summary>
    ''' True unless a store or entity value says otherwise.
    ''' </summary>
    Private Shared _always_Check_New_Template As Boolean = True
    Private Shared _xlsx As Boolean

    ''' <summary>
    ''' Runs once, on first use of the class. Calling Load_RF_Settings again reloads and reapplies
    ''' both sources.
    ''' </summary>
    Shared Sub New()
        Load_RF_Settings()
    End Sub

    Public Shared ReadOnly Property Always_Check_New_Template() As Boolean
        Get
            Return _always_Check_New_Template
        End Get
    End Property

    Public Shared ReadOnly Property XLSX() As Boolean
        Get
            Return _xlsx
        End Get
    End Property

    Public Shared Sub Load_RF_Settings()
        Try
            Dim text As String = New FileRepository().LoadFromRepository("StartUpSettings", True)
            If Not String.IsNullOrEmpty(text) Then
                Dim xml As XElement = XElement.Parse(text)
                ' Every read passes the field's current value as the fallback, so a missing
                ' element keeps the earlier setting. The first three read direct children of the
                ' root, while the last three take the first matching element at any depth.
                _SoldeLioDefaultDTB = StrUtilities.DNz(xml.Element("SoldeLioDefaultDTB")?.Value, _SoldeLioDefaultDTB)
                _Check_Integrity_On_Start = Flag(xml.Element("Check_Integrity_On_Start")?.Value, _Check_Integrity_On_Start)
                _Set_Highest_Post_Number_On_Start = Flag(xml.Element("Set_Highest_Post_Number_On_Start")?.Value, _Set_Highest_Post_Number_On_Start)
                _always_Check_New_Template = Flag(xml.Descendants("Always_Check_New_Template").FirstOrDefault?.Value, _always_Check_New_Template)
                _xlsx = Flag(xml.Descendants("XLSX").FirstOrDefault?.Value, _xlsx)
                _Variable_Seperator = StrUtilities.DNz(xml.Descendants("Variable_Seperator").FirstOrDefault?.Value, _Variable_Seperator)
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
        ' With no current entity, only the start-up store applies.
        If String.IsNullOrEmpty(Context.velvatixContext.CurrentBECode) Then Exit Sub
        Try
            ' Only these four flags can be overridden per entity. The default database and the
            ' separator come from the start-up store alone.
            Dim dic = Apps.Setting.GetCurrentSettingOf(SettingId)
            _Check_Integrity_On_Start = Flag(dic.GetValueByKey("check_integrity_on_start"), _Check_Integrity_On_Start)
            _Set_Highest_Post_Number_On_Start = Flag(dic.GetValueByKey("set_highest_post_number_on_start"), _Set_Highest_Post_Number_On_Start)
            _always_Check_New_Template = Flag(dic.GetValueByKey("always_check_new_template"), _always_Check_New_Template)
            _xlsx = Flag(dic.GetValueByKey("xlsx"), _xlsx)
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>True for True/Y/1, False for False/N/0, else the fallback.</summary>
    Private Shared Function Flag(ByVal value As String, ByVal fallback As Boolean) As Boolean
        ' " Y " gives True and "0" gives False, while "yes" or "2" returns the fallback.
        If String.IsNullOrEmpty(value) Then Return fallback
        If value.MatchesRegExp("^\s*(True|Y|1)\s*$", True) Then Return True
        If value.MatchesRegExp("^\s*(False|N|0)\s*$", True) Then Return False
        Return fallback
    End Function
End Class
