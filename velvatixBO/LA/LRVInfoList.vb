' Loads revaluation lines for a ledger query, attaches a currency converter to each line, and
' turns selected lines into a balancing journal. DecorateQD first narrows and reshapes the
' caller's query descriptor. GetByQD then runs it through the CSLA data portal into this read-only
' list, reaching DataPortal_Fetch via FilterCriteria, while GetMyReportDataset extracts it
' straight into summary and detail tables. After fetching, GetByQD takes the end period from the
' query's period filter and looks up one converter per account and conversion code pair.
' GenerateLedgerRevaluationJournal consumes LRVInfo items and those converters to build journal
' lines.
Option Strict Off

Imports Csla

Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BEInfoList
Imports velvatix.BO.DataAccess

Namespace LA

    <Serializable>
    Public Class LRVInfoList : Inherits ReadOnlyListBase(Of LRVInfoList, LRVInfo)
        Implements BO.IQueryWorkSheet

        Private _DTB As String = String.Empty

#Region "business rules, methods, constructors"

#Region "Constructors"

        ''' <summary>
        ''' Private, so instances come only from the shared factories or the data portal; the
        ''' current business entity code is captured into _DTB at construction.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

#End Region

#Region "get by QD for report fields"

        Public Shared Function EmptyLRVInfoList() As LRVInfoList
            Return New LRVInfoList
        End Function

        ''' <summary>
        ''' Changes the query in place and returns the same object, so a caller passing its own
        ''' query sees it altered. Both filters are forced to AND with the caller's filters. The
        ''' output ends up as account, conversion code, some analysis columns, and the sums of
        ''' AMOUNT and OTHER_AMT.
        ''' </summary>
        Private Shared Function DecorateQD(pQD As SQLBuilder.QD) As SQLBuilder.QD
            pQD.AddFilter(New SQLBuilder.Field(String.Empty, "LA\CONV_CODE", "", "", False) With {._forcedAND = True, .FilterFrom = "<>!"})
            pQD.AddFilter(New SQLBuilder.Field(String.Empty, "LA\ALLOCATION", "", "", False) With {._forcedAND = True, .FilterFrom = "NOT IN (A,P,C)"})

            ' Clearing first discards the caller's selection, so the result's columns depend only
            ' on this method.
            pQD.Selected.Clear()

            pQD.AddSelectedField("LA\ACCNT_CODE")

            pQD.AddSelectedField("LA\CONV_CODE")

            ' Each analysis column is selected only when NDInfoList has its code and that code is
            ' not the JCA account holder. Example: with T0 and T3 defined and holder T3, only
            ' LA\ANAL_T0 of the two is added.
            If NDInfoList.ContainsCode("T0") AndAlso JCA.GetJCA.AccountHolder <> "T0" Then pQD.AddSelectedField("LA\ANAL_T0")
            If NDInfoList.ContainsCode("T1") AndAlso JCA.GetJCA.AccountHolder <> "T1" Then pQD.AddSelectedField("LA\ANAL_T1")
            If NDInfoList.ContainsCode("T2") AndAlso JCA.GetJCA.AccountHolder <> "T2" Then pQD.AddSelectedField("LA\ANAL_T2")
            If NDInfoList.ContainsCode("T3") AndAlso JCA.GetJCA.AccountHolder <> "T3" Then pQD.AddSelectedField("LA\ANAL_T3")
            If NDInfoList.ContainsCode("T4") AndAlso JCA.GetJCA.AccountHolder <> "T4" Then pQD.AddSelectedField("LA\ANAL_T4")
            If NDInfoList.ContainsCode("T5") AndAlso JCA.GetJCA.AccountHolder <> "T5" Then pQD.AddSelectedField("LA\ANAL_T5")
            If NDInfoList.ContainsCode("T6") AndAlso JCA.GetJCA.AccountHolder <> "T6" Then pQD.AddSelectedField("LA\ANAL_T6")
            If NDInfoList.ContainsCode("T7") AndAlso JCA.GetJCA.AccountHolder <> "T7" Then pQD.AddSelectedField("LA\ANAL_T7")
            If NDInfoList.ContainsCode("T8") AndAlso JCA.GetJCA.AccountHolder <> "T8" Then pQD.AddSelectedField("LA\ANAL_T8")
            If NDInfoList.ContainsCode("T9") AndAlso JCA.GetJCA.AccountHolder <> "T9" Then pQD.AddSelectedField("LA\ANAL_T9")

            pQD.AddSelectedField(New SQLBuilder.Field("SUM", "LA\AMOUNT", "", "N", False))
            pQD.AddSelectedField(New SQLBuilder.Field("SUM", "LA\OTHER_AMT", "", "N", False))

            Return pQD
        End Function

        ''' <summary>
        ''' Fetches the decorated query into a new list, then sets its end period and assigns
        ''' converters. The caller's query is modified by DecorateQD along the way.
        ''' </summary>
        Public Shared Function GetByQD(pQD As SQLBuilder.QD) As LRVInfoList

            Dim result As New LRVInfoList
            pQD = DecorateQD(pQD)

            Dim sqlText As String = pQD.BuildSQL("", "")

            ' Replaces the empty list created above; the SQL text reaches DataPortal_Fetch inside
            ' FilterCriteria.
            result = Csla.DataPortal.Fetch(Of LRVInfoList)(New FilterCriteria(sqlText))

            ' The first LA\PERIOD filter with a non-empty upper bound sets the end period used for
            ' converter lookups. Without one, the list keeps its default SmartPeriod("C").
            For Each f In pQD.Filters
                If f.Code = "LA\PERIOD" AndAlso Not String.IsNullOrEmpty(f.FilterTo) Then
                    result._endPeriod = New SmartPeriod(f.FilterTo)
                    Exit For
                End If
            Next

            Dim grouped = From itm In result
                          Group By itm.AccntCode, itm.ConvCode
                          Into gr = Group

            ' One GetConverter call per distinct pair. Example: lines for account 4000 with codes
            ' USD and EUR give keys "4000:USD" and "4000:EUR", so only two lookups run however
            ' many lines share them.
            Dim convDict As New Dictionary(Of String, CVInfo)
            For Each it In grouped
                Dim keycv = String.Format("{0}:{1}", it.AccntCode, it.ConvCode)
                If Not convDict.ContainsKey(keycv) Then
                    Dim cv As CVInfo = CVInfoList.GetConverter(it.ConvCode, result._endPeriod, it.AccntCode)
                    convDict.Add(keycv, cv)
                End If
            Next

            ' Every line with the same account and conversion code shares one converter object
            ' from the dictionary.
            For Each le In result
                Dim key = String.Format("{0}:{1}", le.AccntCode, le.ConvCode)
                If convDict.ContainsKey(key) Then
                    le._converter = convDict(key)
                End If
            Next

            Return result

        End Function

        ''' <summary>
        ''' Returns an empty list for a null query. Otherwise it returns two tables in fixed order:
        ''' index 0 is the summary "LRV" and index 1 is the detail "LRVD".
        ''' </summary>
        Public Shared Function GetMyReportDataset(pQD As SQLBuilder.QD) As List(Of DataTable)
            Dim detailQD As SQLBuilder.QD
            Dim tables As New List(Of DataTable)
            If pQD Is Nothing Then
                Return tables
            Else
                ' Each table starts from its own Clone of the caller's query, and each clone is
                ' decorated separately.
                Dim summaryQD As SQLBuilder.QD = pQD.Clone
                summaryQD = DecorateQD(summaryQD)
                Dim detailTable As DataTable
                Dim summaryTable As DataTable = summaryQD.Extract("", "")
                summaryTable.TableName = "LRV"
                tables.Add(summaryTable)

                detailQD = pQD.Clone
                detailQD = DecorateQD(detailQD)
                ' These per-line columns are added after DecorateQD cleared the selection, so only
                ' the detail table carries them.
                detailQD.AddSelectedField("LA\PERIOD")
                detailQD.AddSelectedField("LA\TRANS_DATE")
                detailQD.AddSelectedField("LA\TREFERENCE")
                detailQD.AddSelectedField("LA\DESCRIPTN")
                detailQD.AddSelectedField("LA\EXT_DESC0")
                detailQD.AddSelectedField("LA\JRNAL_NO")
                detailQD.AddSelectedField("LA\JRNAL_LINE")
                detailQD.AddSelectedField(New SQLBuilder.Field("", "LA\CONV_RATE", "", "N1", False))
                detailTable = detailQD.Extract("", "")
                detailTable.TableName = "LRVD"
                tables.Add(detailTable)
                Return tables
            End If
        End Function

#End Region 'get by QD for report fields

#End Region

#Region "Data Access Portal side"

#Region "Criteria"

        ''' <summary>
        ''' Serializable so it can be passed through the CSLA data portal to DataPortal_Fetch.
        ''' </summary>
        <Serializable>
        Private Class FilterCriteria

            Sub New(pSqlText As String)
                _sqlText = pSqlText
            End Sub

            Friend _sqlText As String = String.Empty
        End Class
#End Region

#Region "fetch"

        ''' <summary>
        ''' Runs the prebuilt SQL text and turns each row into an LRVInfo, numbering the rows in
        ''' read order.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As FilterCriteria)

            RaiseListChangedEvents = False
            ' A CSLA read-only list rejects Add while IsReadOnly is True, and list change events
            ' stay off during the fill. Both are restored after the loop.
            IsReadOnly = False

            Using connection As New SqlClient.SqlConnection(Database.LanletecConnection)
                connection.Open()
                Using command = connection.CreateSQLCommand
                    command.CommandText = criteria._sqlText
                    Using dr As New Csla.Data.SafeDataReader(command.ExecuteReader)
                        Dim k = 1
                        While dr.Read
                            Dim bi As LRVInfo = LRVInfo.GetLRVInfo(dr)
                            ' Eight-digit zero-padded sequence starting at 1: the first row gets
                            ' "00000001" and the twelfth "00000012".
                            bi._lineNo = String.Format("{0:00000000}", k)
                            bi._endPeriod = _endPeriod
                            k += 1
                            Me.Add(bi)
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

#Region "Implements IQueryWorkSheet"

        ''' <summary>
        ''' Starts as SmartPeriod("C") and is replaced in GetByQD when the query has a period upper
        ''' bound. GetPeriod exposes its text.
        ''' </summary>
        Private _endPeriod As New SmartPeriod("C")

        Public Function GetPeriod() As String
            Return _endPeriod.Text
        End Function

        Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return velvatix.Helper.Action.CommandOf(shortcut)
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "LRV"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "LedgerRevaluation"
        End Function

        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return New String() {"Preview", "Post", "PostRough"}
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return GetType(LRVInfo).ToClassSchemaName
        End Function

        ''' <summary>
        ''' Posts nothing and always returns 0.
        ''' </summary>
        Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Return 0
        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        End Sub

        ''' <summary>
        ''' Builds one system-generated journal for the current user. Items with an empty ConvCode
        ''' are skipped. Each other item yields a pair of lines: one on the item's own account, and
        ''' its reversed clone on a gain or loss account from the item's converter. Rules are
        ''' checked once all lines are in.
        ''' </summary>
        Public Shared Function GenerateLedgerRevaluationJournal(theList As List(Of LRVInfo), thePeriod As String) As JI

            Dim result = JI.NewSystemGeneratedJI(velvatixContext.CurrentUserCode)
            Dim line1, line2 As JILine

            For Each itm In theList
                If Not String.IsNullOrEmpty(itm.ConvCode) Then
                    ' creation ligne a partir de itm
                    line1 = JILine.NewJILine("SYSTM", True)
                    With line1
                        .Period = thePeriod
                        .TransDate = "T"
                        .Descriptn = String.Format(ResStr("{0} revaluation at {1}"), itm.ConvCode, .Period)
                        .ConvCode = itm.ConvCode
                        .OtherAmt = 0
                        .ConvRate = 0
                        .ReportAmt = 0
                        Dim amount1 As Decimal
                        ' The journal amount is the negated difference. Example: a Difference of
                        ' 150 sets Amount to -150 before Normalize_DC runs.
                        amount1 = itm.Difference * -1
                        .Amount = amount1
                        .Normalize_DC()
                        .AccntCode = itm.AccntCode
                        .AnalT0 = itm.AnalT0
                        .AnalT1 = itm.AnalT1
                        .AnalT2 = itm.AnalT2
                        .AnalT3 = itm.AnalT3
                        .AnalT4 = itm.AnalT4
                        .AnalT5 = itm.AnalT5
                        .AnalT6 = itm.AnalT6
                        .AnalT7 = itm.AnalT7
                        .AnalT8 = itm.AnalT8
                        .AnalT9 = itm.AnalT9
                        ._isImportReportAmt = True
                        ._isImportBaseAmount = True
                    End With

                    ' When SAmount is zero, neither line is added, so the item leaves no trace in
                    ' the journal.
                    If line1.SAmount <> 0 Then

                        ' We add Line 1
                        result.AddLine(line1)

                        ' We clone line 1 to line 2
                        line2 = line1.CloneLine()
                        ' After ReverseMe, line2 sits on the opposite side to line1. That side,
                        ' read from D_C, picks the account below.
                        line2.ReverseMe()

                        ' We change the account in LINE 2, selecting the correct Gain or loss account
                        If line2.D_C = "C" Then
                            ' A credit on line2 goes to the converter's GainAcctNonReal and a
                            ' debit to its LossAcctNonReal.
                            line2.AccntCode = itm.GetConverter.GainAcctNonReal
                        Else
                            line2.AccntCode = itm.GetConverter.LossAcctNonReal
                        End If

                        result.AddLine(line2)

                    End If

                End If
            Next

            ' Runs after every line is added, so the rules see the complete journal.
            result.CheckRules()
            Return result

        End Function

#End Region

    End Class

End Namespace
