' Loads read-only lists of MInfo rows by sending complete SQL text through the Csla data portal.
' Each factory builds a grouped SELECT against a table whose name ends with the current business
' entity code, wraps the SQL in FilterCriteria, and calls DataPortal.Fetch. DataPortal_Fetch then
' opens a connection, unlocks the list, and lets ExecuteFetch add one MInfo per reader row before
' relocking. Callers may then run Add_M_Code_Descriptions to fill the rows' description fields
' from lookup dictionaries. The IQueryWorkSheet members give a worksheet host fixed names, an icon
' and a command set.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace PI
<Serializable()> Public Class MInfoList

    Inherits ReadOnlyListBase(Of MInfoList, MInfo)
    Implements IQueryWorkSheet

#Region " Variables "
    ''' <summary>
    ''' Shared, so every new list overwrites this value for all instances.
    ''' </summary>
    Shared _DTB As String = String.Empty
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so lists come from the factories or from the data portal.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Takes every row of the held-movement table for the current business entity, with no filter,
    ''' grouped and ordered by batch.
    ''' </summary>
    Public Shared Function GetHeldMovements() As MInfoList
        Dim s As String

        ' The XML literal only carries the multi-line SQL. The .Value call below returns its text
        ' content as a plain string.
        Dim str = <scripts>
                      <%=
                          "
SELECT [BATCH_NO],[MVMNT_REF],[MVMNT_DATE],[RI_IND], [ID_ENTERED], sum([QUANTITY]) as QUANTITY,sum([STD_VALUE]) AS STD_VALUE,
	sum([LAT_VALUE]) AS LAT_VALUE, sum([AVE_VALUE]) AS AVE_VALUE, [PERIOD], [MVMNT_TYPE], MAX(ANAL_M0) AS ANAL_M0, MAX(ANAL_M1) AS ANAL_M1, MAX(ANAL_M2) AS ANAL_M2,
MAX(ANAL_M3) AS ANAL_M3, MAX(ANAL_M4) AS ANAL_M4, MAX(ANAL_M5) AS ANAL_M5, MAX(ANAL_M6) AS ANAL_M6, MAX(ANAL_M7) AS ANAL_M7, MAX(ANAL_M8) AS ANAL_M8, MAX(ANAL_M9) AS ANAL_M9
FROM
	dbo.SMMFMOH" &
                          Context.velvatixContext.CurrentBECode &
"
GROUP BY
	[MVMNT_REF], [MVMNT_DATE], [RI_IND], [BATCH_NO], [PERIOD], [MVMNT_TYPE], [ID_ENTERED]
ORDER BY [BATCH_NO]
"
                      %>
                  </scripts>

        s = str.Value
        ' The whole SQL statement travels as the criteria, and DataPortal_Fetch receives it.
        Return DataPortal.Fetch(Of MInfoList)(New FilterCriteria(s))

    End Function

    ''' <summary>
    ''' gets a blank list of MInfos
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBlankList() As MInfoList
        ' Builds the list without touching the database, so it stays empty.
        Return New MInfoList
    End Function

    ''' <summary>
    ''' Collects the ledger interface codes for the current ledger, then the movement types whose
    ''' GlInterface is among those codes. Each type is quoted with its single quotes doubled, so O'X
    ''' becomes 'O''X'.
    ''' </summary>
    Public Shared Function GetInterfaceableMovements() As MInfoList
        Dim gls As List(Of String) = (From info In LA.LIInfoList.GetLIInfoList
                                        Where info.Ledger.Equals(Context.velvatixContext.CurrentLDG)
                                        Select info.LiCode).ToList

        Dim calls() As String = (From info In MDInfoList.GetMDInfoList()
                                        Where gls.Contains(info.GlInterface)
                                        Select $"'{info.MovementType.Replace("'", "''")}'").ToArray

        ' With no types, the query would end in an empty IN list, so an empty list is returned
        ' without querying.
        If calls.Count = 0 Then Return New MInfoList
        ' For types A and B, this produces 'A','B' for the IN clause.
        Dim s As String = String.Join(",", calls)

        ' The inner query keeps batches that contain at least one row of a listed type and whose
        ' largest LINKED_TEXT is empty. The outer query then returns every row of those batches,
        ' including rows of other types.
        Dim str = <scripts>
                      <%=
                          "
SELECT [BATCH_NO],[MVMNT_REF],[MVMNT_DATE],[RI_IND], [ID_ENTERED], sum([QUANTITY]) as QUANTITY,sum([STD_VALUE]) AS STD_VALUE,
	sum([LAT_VALUE]) AS LAT_VALUE, sum([AVE_VALUE]) AS AVE_VALUE, [PERIOD], [MVMNT_TYPE], MAX(ANAL_M0) AS ANAL_M0, MAX(ANAL_M1) AS ANAL_M1, MAX(ANAL_M2) AS ANAL_M2,
MAX(ANAL_M3) AS ANAL_M3, MAX(ANAL_M4) AS ANAL_M4, MAX(ANAL_M5) AS ANAL_M5, MAX(ANAL_M6) AS ANAL_M6, MAX(ANAL_M7) AS ANAL_M7, MAX(ANAL_M8) AS ANAL_M8, MAX(ANAL_M9) AS ANAL_M9
FROM dbo.SMMFMOV" &
                          Context.velvatixContext.CurrentBECode &
"
WHERE [BATCH_NO] IN (
SELECT BATCH_NO FROM SMMFMOV" & Context.velvatixContext.CurrentBECode & " WHERE [MVMNT_TYPE] IN (" & s & ") GROUP BY BATCH_NO HAVING (MAX(LINKED_TEXT) = '')
)
GROUP BY [MVMNT_REF], [MVMNT_DATE], [RI_IND], [BATCH_NO], [PERIOD], [MVMNT_TYPE], [ID_ENTERED]
ORDER BY [BATCH_NO]
"
                      %>
                  </scripts>

        Dim ss As String = str.Value
        ' Writes the final SQL to the debug log before running it.
        TextLogger.Debug(ss)
        Return DataPortal.Fetch(Of MInfoList)(New FilterCriteria(ss))
    End Function

    ''' <summary>
    ''' process the ainfolist to add local information thta may not be alerady present. for MovementInfoList this is the 
    ''' descriptions of analyhsis codes. MovementInfoList tends to be filtered therefore is not yet added to the list of enumerables that can
    '''  Automatically add descriptions
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Add_M_Code_Descriptions() As MInfoList
        ' Leaves the list unchanged when the size limit is zero or negative, or when the list is
        ' longer than the limit. For example, with a limit of 500, a list of 600 rows comes back
        ' as it is.
        If velvatix.Helper.spcExtensions.InfoListSize <= 0 OrElse Count > spcExtensions.InfoListSize Then Return Me
        ' Looks up each dictionary once, before the loop, instead of once per row.
        Dim m0 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM0")
        Dim m1 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM1")
        Dim m2 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM2")
        Dim m3 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM3")
        Dim m4 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM4")
        Dim m5 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM5")
        Dim m6 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM6")
        Dim m7 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM7")
        Dim m8 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM8")
        Dim m9 As Dictionary(Of String, String) = LinkSources.DetectInfoDictionaryBySourceCode("AnalM9")
        ' Items are changed in place through their Friend fields, so no list change events fire. A
        ' code with no key keeps its current description.
        For Each Info As MInfo In Me
            If m0.ContainsKey(Info.AnalM0) Then Info._analDescM0 = m0(Info.AnalM0)
            If m1.ContainsKey(Info.AnalM1) Then Info._analDescM1 = m1(Info.AnalM1)
            If m2.ContainsKey(Info.AnalM2) Then Info._analDescM2 = m2(Info.AnalM2)
            If m3.ContainsKey(Info.AnalM3) Then Info._analDescM3 = m3(Info.AnalM3)
            If m4.ContainsKey(Info.AnalM4) Then Info._analDescM4 = m4(Info.AnalM4)
            If m5.ContainsKey(Info.AnalM5) Then Info._analDescM5 = m5(Info.AnalM5)
            If m6.ContainsKey(Info.AnalM6) Then Info._analDescM6 = m6(Info.AnalM6)
            If m7.ContainsKey(Info.AnalM7) Then Info._analDescM7 = m7(Info.AnalM7)
            If m8.ContainsKey(Info.AnalM8) Then Info._analDescM8 = m8(Info.AnalM8)
            If m9.ContainsKey(Info.AnalM9) Then Info._analDescM9 = m9(Info.AnalM9)
        Next
        ' Returns the same list so callers can chain it after a factory.
        Return Me
    End Function

#End Region

#Region " Data Access - Fetch "

    Public Shadows Sub InvalidateCache()

    End Sub

    ''' <summary>
    ''' The data portal calls this with the FilterCriteria. The list must be writable for Add to
    ''' work, and events are silenced until loading ends.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        RaiseListChangedEvents = False
        IsReadOnly = False

        ' The Using block closes the connection even if the fetch throws.
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

    Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As FilterCriteria)

        Using command = cn.CreateSQLCommand
            ' Runs the criteria text as is, with no parameters.
            command.CommandText = criteria._sqltext

            Using dr As New SafeDataReader(command.ExecuteReader)
                ' Rows are added in the order the query returns them, which is sorted by batch
                ' number.
                While dr.Read
                    Dim info As MInfo = MInfo.GetMInfo(dr)

                    Me.Add(info)
                End While
            End Using
        End Using
    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Holds only the SQL text. It is serializable so it can pass through the data portal.
    ''' </summary>
    <Serializable()> Private Class FilterCriteria
#Region " Variables"
        Friend _sqltext As String = String.Empty
#End Region

        Public Sub New(ByVal sqlText As String)
            _sqltext = sqlText
        End Sub

    End Class

#End Region

#Region "IWorksheetInterface Support"

    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        ' Hands the shortcut on to Action.CommandOf unchanged.
        Return Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "ME"
    End Function

    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "MHUI"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        ' These four command names are what the worksheet host offers for this list.
        Return {"Amend", "Scan", "Delete", "Report"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        ' Returns the full namespace-qualified type name.
        Return Me.GetType.ToString
    End Function

    Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return Nothing
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

    End Sub

#End Region

End Class
End Namespace
