''' <summary>
''' Wrapper of SQLCommander that reads PIS authorization from storage during execution and performs 
''' </summary>
''' <remarks></remarks>
Public Class SecureSQLCommander

    ''' <summary>
    ''' Read table, faking decument variable
    ''' </summary>
    ''' <param name="SQLString">Query(SELECt...from) in CALRITRA syntax</param>
    ''' <param name="ClassName">Name of class that Extract that Document table for PIS authorization</param>
    ''' <param name="ConStr"></param>
    ''' <returns></returns>
    ''' <remarks>Creation date: Monday, March 26, 2012. PIS authorization post reading is used.</remarks>
    Public Shared Function Extract(ByVal SQLString As String, ByVal ClassName As String, Optional ByVal ConStr As String = "") As DataTable

        ''' Read the table posting PIS .CanRead information on thoise fields where .CanRead=False
        Dim dt As DataTable = SQLCommander.Extract(SQLString, ConStr, 0)  ''CommandCode 0 -> SELECT
        ' Read permissions for ClassName are applied to the table only after the query has run;
        ' the SQL text is sent unchanged and is not narrowed by them.
        velvatix.BO.PS.FieldAuthorizatorInfo.ApplyToDataTableAfterReading(dt, ClassName, False)
        Return dt

    End Function
End Class
