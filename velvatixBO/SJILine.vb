' Collapses a list of journal lines into fewer lines by summing their amount columns over rows
' that share every other column, with the grouping done in SQL Server. SJI.ShrinkMe or
' ShrinkAndMergeImportKey wraps the list in a ShrinkCommand and runs it through the CSLA data
' portal. DataPortal_Execute creates the session temp table #SJI_temp, calls an insert stored
' procedure once per line, runs a GROUP BY select, builds new SJILine objects from the rows and
' drops the table. These steps must share one open connection, because a # table is visible only
' to the session that created it.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports velvatix.BO.DataAccess

''' <summary>
''' A plain List of SJILine, so callers add, remove and enumerate lines directly. Both shrink
''' methods return a new list and leave this one's membership unchanged.
''' </summary>
Public Class SJI
    Inherits List(Of SJILine)

    ''' <summary>
    ''' Keeps the import key and debit/credit code as grouping columns, so lines are summed only
    ''' when those also match. The two flags are set on the returned lines only when True. With
    ''' False the lines keep False, because each one is newly built from a reader row.
    ''' </summary>
    Public Function ShrinkMe(ByVal importAmount As Boolean, ByVal importReportAmount As Boolean) As SJI
        Dim cmd As ShrinkCommand = DataPortal.Execute(Of ShrinkCommand)(New ShrinkCommand(Me, False))
        If importAmount Then
            For Each line As SJILine In cmd._ret
                line._isImportBaseAmount = importAmount
            Next
        End If
        If importReportAmount Then
            For Each line As SJILine In cmd._ret
                line._isImportReportAmount = importReportAmount
            Next
        End If


        ' The result holds new SJILine objects. An empty source gives an empty list, because a
        ' GROUP BY over an empty table returns no rows.
        Return cmd._ret
    End Function

    ''' <summary>
    ''' Drops the import key and D_C from the grouping, so lines that differ only in those fold
    ''' together. The returned lines have a blank import key and blank _dc, so Debit and Credit both
    ''' return zero until Normalize_DC is called. No import flags are set.
    ''' </summary>
    Public Function ShrinkAndMergeImportKey() As SJI
        Dim cmd As ShrinkCommand = DataPortal.Execute(Of ShrinkCommand)(New ShrinkCommand(Me, True))
        Return cmd._ret
    End Function

    ''' <summary>
    ''' CSLA command object. The data portal calls DataPortal_Execute and may serialize the object
    ''' to do so, so the source list and the result travel as fields and must stay serializable.
    ''' </summary>
    <Serializable()> _
     Public Class ShrinkCommand
        Inherits CommandBase

        ''' <summary>
        ''' Lines to be grouped; they are only read here.
        ''' </summary>
        Private _src As SJI
        ''' <summary>
        ''' True selects the query that leaves IMPORTKEY and D_C out of the grouping.
        ''' </summary>
        Private _mergedKey As Boolean = False

        ''' <summary>
        ''' Nothing until DataPortal_Execute has run. Callers read it from the command instance that
        ''' DataPortal.Execute returns.
        ''' </summary>
        Public _ret As SJI


        Public Sub New(ByVal pSourceData As SJI, ByVal pMergeKey As Boolean)
            _src = pSourceData
            _mergedKey = pMergeKey
        End Sub

        ''' <summary>
        ''' Exposes the same list as the public _ret field.
        ''' </summary>
        Public ReadOnly Property ShrinkedSJI() As SJI
            Get
                Return _ret
            End Get
        End Property

        Protected Overrides Sub DataPortal_Execute()
            ' Every step below uses this one connection, so #SJI_temp stays visible from its
            ' creation until it is dropped.
            Using cn As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
                cn.Open()

                ' Must come before the inserts, because the table does not exist on a fresh
                ' session. Running it twice on one session fails because the name is already
                ' taken.
                CreateTemporaryTable(cn)
                ' One command object is reused for every insert and then for the select.
                Using cm As SqlCommand = cn.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_SJIEXT_Insert"

                    ' One stored procedure call per line, so the number of round trips grows with
                    ' the length of the list.
                    For Each line As SJILine In _src
                        ' The parameters are added again on each pass. Without clearing, the
                        ' second line would carry two sets of parameters with the same names.
                        cm.Parameters.Clear()
                        With line
                            ' Each parameter matches a temp table column. A new column needs a
                            ' parameter here, a column in CreateTemporaryTable, entries in both
                            ' selects and a read in SJILine's reader constructor.
                            cm.Parameters.AddWithValue("@IMPORTKEY", ._importkey)
                            cm.Parameters.AddWithValue("@RATIO_FILTER", ._ratioFilter)
                            cm.Parameters.AddWithValue("@ACCNT_CODE", ._accntCode)
                            cm.Parameters.AddWithValue("@PERIOD", ._period)
                            cm.Parameters.AddWithValue("@TRANS_DATE", ._transDate)
                            cm.Parameters.AddWithValue("@AMOUNT", .Amount)
                            cm.Parameters.AddWithValue("@D_C", ._dc)
                            cm.Parameters.AddWithValue("@JRNAL_TYPE", ._jrnalType)
                            cm.Parameters.AddWithValue("@TREFERENCE", ._treference)
                            cm.Parameters.AddWithValue("@DESCRIPTN", ._descriptn)
                            cm.Parameters.AddWithValue("@DUE_DATE", ._dueDate)
                            cm.Parameters.AddWithValue("@ASSET_IND", ._assetInd)
                            cm.Parameters.AddWithValue("@ASSET_CODE", ._assetCode)
                            cm.Parameters.AddWithValue("@ASSET_SUB", ._assetSub)
                            cm.Parameters.AddWithValue("@CONV_CODE", ._convCode)
                            cm.Parameters.AddWithValue("@OTHER_AMT", .OtherAmt)
                            cm.Parameters.AddWithValue("@ANAL_T0", ._analT0)
                            cm.Parameters.AddWithValue("@ANAL_T1", ._analT1)
                            cm.Parameters.AddWithValue("@ANAL_T2", ._analT2)
                            cm.Parameters.AddWithValue("@ANAL_T3", ._analT3)
                            cm.Parameters.AddWithValue("@ANAL_T4", ._analT4)
                            cm.Parameters.AddWithValue("@ANAL_T5", ._analT5)
                            cm.Parameters.AddWithValue("@ANAL_T6", ._analT6)
                            cm.Parameters.AddWithValue("@ANAL_T7", ._analT7)
                            cm.Parameters.AddWithValue("@ANAL_T8", ._analT8)
                            cm.Parameters.AddWithValue("@ANAL_T9", ._analT9)
                            cm.Parameters.AddWithValue("@REPORT_AMT", .ReportAmt)
                            cm.Parameters.AddWithValue("@MEMO_AMT", .MemoAmt)
                            cm.Parameters.AddWithValue("@CV4_AMT", .Cv4Amt)
                            cm.Parameters.AddWithValue("@CV5_AMT", .Cv5Amt)
                            cm.Parameters.AddWithValue("@EXT_DATE_0", ._extDate0)
                            cm.Parameters.AddWithValue("@EXT_DATE_1", ._extDate1)
                            cm.Parameters.AddWithValue("@EXT_DATE_2", ._extDate2)
                            cm.Parameters.AddWithValue("@EXT_DATE_3", ._extDate3)
                            cm.Parameters.AddWithValue("@EXT_DATE_4", ._extDate4)
                            cm.Parameters.AddWithValue("@EXT_DESC_0", ._extDesc0)
                            cm.Parameters.AddWithValue("@EXT_DESC_1", ._extDesc1)
                            cm.Parameters.AddWithValue("@EXT_DESC_2", ._extDesc2)
                            cm.Parameters.AddWithValue("@EXT_DESC_3", ._extDesc3)
                            cm.Parameters.AddWithValue("@EXT_DESC_4", ._extDesc4)
                        End With

                        cm.ExecuteNonQuery()
                    Next

                    ' The same command now runs an ad-hoc select, so the procedure parameters are
                    ' removed and the type becomes text.
                    cm.Parameters.Clear()
                    cm.CommandType = CommandType.Text
                    If _mergedKey Then

                        ' IMPORTKEY and D_C come out as blank constants and are left out of GROUP
                        ' BY. Rows that match on every grouped column are therefore summed
                        ' whatever their key or side. Example: two otherwise equal rows, AMOUNT
                        ' 100 with 'D' and -40 with 'C', give one row with AMOUNT 60. The SQL sits
                        ' in an XML literal, so it cannot contain a raw < or &.
                        cm.CommandText = <Script>
SELECT
	'' [IMPORTKEY],
    [RATIO_FILTER],
	[ACCNT_CODE],
	[PERIOD],
	[TRANS_DATE],
	SUM([AMOUNT]) [AMOUNT],
	'' [D_C],
	[JRNAL_TYPE],
	[TREFERENCE],
	[DESCRIPTN],
	[DUE_DATE],
	[ASSET_IND],
	[ASSET_CODE],
	[ASSET_SUB],
	[CONV_CODE],
	SUM([OTHER_AMT]) [OTHER_AMT],
	[ANAL_T0],
	[ANAL_T1],
	[ANAL_T2],
	[ANAL_T3],
	[ANAL_T4],
	[ANAL_T5],
	[ANAL_T6],
	[ANAL_T7],
	[ANAL_T8],
	[ANAL_T9],
 	SUM([REPORT_AMT]) [REPORT_AMT],
  	SUM([MEMO_AMT]) [MEMO_AMT],
  	SUM([CV4_AMT]) [CV4_AMT],
  	SUM([CV5_AMT]) [CV5_AMT],
	[EXT_DATE_0] ,
	[EXT_DATE_1],
	[EXT_DATE_2] ,
    [EXT_DATE_3] ,
    [EXT_DATE_4],
    [EXT_DESC_0] ,
    [EXT_DESC_1],
    [EXT_DESC_2] ,
    [EXT_DESC_3] ,
    [EXT_DESC_4]
FROM
	[dbo].[#SJI_temp]
GROUP BY
  	[RATIO_FILTER],
	[ACCNT_CODE],
	[PERIOD],
	[TRANS_DATE],
	--[D_C],
	[JRNAL_TYPE],
	[TREFERENCE],
	[DESCRIPTN],
	[DUE_DATE],
	[ASSET_IND],
	[ASSET_CODE],
	[ASSET_SUB],
	[CONV_CODE],
	[ANAL_T0],
	[ANAL_T1],
	[ANAL_T2],
	[ANAL_T3],
	[ANAL_T4],
	[ANAL_T5],
	[ANAL_T6],
	[ANAL_T7],
	[ANAL_T8],
	[ANAL_T9],
    [EXT_DATE_0] ,
	[EXT_DATE_1],
	[EXT_DATE_2] ,
    [EXT_DATE_3] ,
    [EXT_DATE_4],
    [EXT_DESC_0] ,
    [EXT_DESC_1],
    [EXT_DESC_2] ,
    [EXT_DESC_3] ,
    [EXT_DESC_4]
</Script>.Value.Trim
                    Else

                        ' Every non-summed column is grouped, including IMPORTKEY and D_C.
                        ' Example: three identical rows with AMOUNT 10, 20 and 30 become one row
                        ' of 60, while a row that differs only in ANAL_T3 stays separate. Any
                        ' column added to the SELECT outside a SUM must also be added to GROUP BY,
                        ' or SQL Server rejects the query.
                        cm.CommandText = <Script>
SELECT
	[IMPORTKEY],
    [RATIO_FILTER],
	[ACCNT_CODE],
	[PERIOD],
	[TRANS_DATE],
	SUM([AMOUNT]) [AMOUNT],
	[D_C],
	[JRNAL_TYPE],
	[TREFERENCE],
	[DESCRIPTN],
	[DUE_DATE],
	[ASSET_IND],
	[ASSET_CODE],
	[ASSET_SUB],
	[CONV_CODE],
	SUM([OTHER_AMT]) [OTHER_AMT],
	[ANAL_T0],
	[ANAL_T1],
	[ANAL_T2],
	[ANAL_T3],
	[ANAL_T4],
	[ANAL_T5],
	[ANAL_T6],
	[ANAL_T7],
	[ANAL_T8],
	[ANAL_T9],
  	SUM([REPORT_AMT]) [REPORT_AMT],
  	SUM([MEMO_AMT]) [MEMO_AMT],
  	SUM([CV4_AMT]) [CV4_AMT],
  	SUM([CV5_AMT]) [CV5_AMT],
	[EXT_DATE_0] ,
	[EXT_DATE_1],
	[EXT_DATE_2] ,
    [EXT_DATE_3] ,
    [EXT_DATE_4],
    [EXT_DESC_0] ,
    [EXT_DESC_1],
    [EXT_DESC_2] ,
    [EXT_DESC_3] ,
    [EXT_DESC_4]
FROM
	[dbo].[#SJI_temp]
GROUP BY
    [IMPORTKEY],
	[RATIO_FILTER],
	[ACCNT_CODE],
	[PERIOD],
	[TRANS_DATE],
	[D_C],
	[JRNAL_TYPE],
	[TREFERENCE],
	[DESCRIPTN],
	[DUE_DATE],
	[ASSET_IND],
	[ASSET_CODE],
	[ASSET_SUB],
	[CONV_CODE],
	[ANAL_T0],
	[ANAL_T1],
	[ANAL_T2],
	[ANAL_T3],
	[ANAL_T4],
	[ANAL_T5],
	[ANAL_T6],
	[ANAL_T7],
	[ANAL_T8],
	[ANAL_T9],
  	[EXT_DATE_0] ,
	[EXT_DATE_1],
	[EXT_DATE_2] ,
    [EXT_DATE_3] ,
    [EXT_DATE_4],
    [EXT_DESC_0] ,
    [EXT_DESC_1],
    [EXT_DESC_2] ,
    [EXT_DESC_3] ,
    [EXT_DESC_4]
</Script>.Value.Trim
                    End If
                    ' A fresh list, so none of the source line objects appear in the result.
                    _ret = New SJI
                    ' SafeDataReader turns NULLs into defaults. A group whose REPORT_AMT values
                    ' are all NULL sums to NULL and is read as zero, and a NULL EXT_* column is
                    ' read as String.Empty.
                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            _ret.Add(New SJILine(dr))
                        End While
                    End Using
                End Using

                ' Runs after the reader and command are disposed. An open reader would block
                ' another command on this connection.
                DropTemporaryTable(cn)
            End Using
        End Sub


        ''' <summary>
        ''' JRNAL_LINE is an identity key that keeps each inserted row distinct. It is not selected
        ''' back, so result lines keep _jrnalLine at zero. Amount columns are numeric(18,3), so
        ''' stored values carry three decimals. Only the four extra amounts and the EXT_* columns
        ''' accept NULL.
        ''' </summary>
        Private Sub CreateTemporaryTable(ByVal cn As SqlConnection)
            Using cmd As SqlCommand = cn.CreateSQLCommand
                With cmd
                    .CommandText = <Script>
CREATE TABLE [#SJI_temp] (
	[JRNAL_LINE] [int] IDENTITY (1, 1) NOT NULL ,
	[IMPORTKEY] [nvarchar] (50) NOT NULL ,
	[RATIO_FILTER] [nvarchar] (50) NOT NULL ,
	[ACCNT_CODE] [nchar] (15) NOT NULL ,
	[PERIOD] [varchar] (15) NOT NULL ,
	[TRANS_DATE] [varchar] (15) NOT NULL ,
	[AMOUNT] [numeric](18, 3) NOT NULL ,
	[D_C] [char] (1) NOT NULL ,
	[JRNAL_TYPE] [nchar] (5) NOT NULL ,
	[TREFERENCE] [nchar] (15) NOT NULL ,
	[DESCRIPTN] [nchar] (100) NOT NULL ,
	[DUE_DATE] [char] (15) NOT NULL ,
	[ASSET_IND] [char] (1) NOT NULL ,
	[ASSET_CODE] [nchar] (15) NOT NULL ,
	[ASSET_SUB] [char] (5) NOT NULL ,
	[CONV_CODE] [char] (5) NOT NULL ,
	[OTHER_AMT] [numeric](18, 3) NOT NULL ,
	[ANAL_T0] [nchar] (15) NOT NULL ,
	[ANAL_T1] [nchar] (15) NOT NULL ,
	[ANAL_T2] [nchar] (15) NOT NULL ,
	[ANAL_T3] [nchar] (15) NOT NULL ,
	[ANAL_T4] [nchar] (15) NOT NULL ,
	[ANAL_T5] [nchar] (15) NOT NULL ,
	[ANAL_T6] [nchar] (15) NOT NULL ,
	[ANAL_T7] [nchar] (15) NOT NULL ,
	[ANAL_T8] [nchar] (15) NOT NULL ,
    [ANAL_T9] [nchar] (15) NOT NULL ,
	[REPORT_AMT] [numeric] (18, 3)  NULL ,
    [MEMO_AMT] [numeric] (18, 3)  NULL ,
    [CV4_AMT] [numeric] (18, 3)  NULL ,
    [CV5_AMT] [numeric] (18, 3)  NULL ,
	[EXT_DATE_0] [char] (10)  NULL ,
	[EXT_DATE_1] [char] (10)  NULL ,
	[EXT_DATE_2] [char] (10)  NULL ,
    [EXT_DATE_3] [char] (10)  NULL ,
    [EXT_DATE_4] [char] (10)  NULL ,
    [EXT_DESC_0] [nvarchar] (100)  NULL ,
    [EXT_DESC_1] [nvarchar] (100)  NULL ,
    [EXT_DESC_2] [nvarchar] (100)  NULL ,
    [EXT_DESC_3] [nvarchar] (100)  NULL ,
    [EXT_DESC_4] [nvarchar] (100)  NULL 
	PRIMARY KEY  CLUSTERED 
	(
		[JRNAL_LINE]
	)  ON [PRIMARY] 
) ON [PRIMARY]
                                 </Script>.Value.Trim
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub


        ''' <summary>
        ''' Must use the connection that CreateTemporaryTable used. Afterwards the name is free for
        ''' the next create on that session.
        ''' </summary>
        Private Sub DropTemporaryTable(ByVal cn As SqlConnection)
            Using cmd As SqlCommand = cn.CreateSQLCommand
                With cmd
                    .CommandText = <Script>DROP table #SJI_temp</Script>.Value
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
    End Class
End Class

''' <summary>
''' One journal line held as flat fields. Most fields are Friend, so code in this assembly such as
''' ShrinkMe sets them directly. Amount and OtherAmt are Private and change only through their
''' rounding setters or the reader constructor.
''' </summary>
<Serializable()> _
Public Class SJILine

    Friend _importkey As String = String.Empty
    ''' <summary>
    ''' Set to True only by ShrinkMe, on the lines it returns.
    ''' </summary>
    Friend _isImportReportAmount As Boolean
    Friend _isImportBaseAmount As Boolean
    Friend _ratioFilter As String = String.Empty
    ''' <summary>
    ''' The reader constructor does not fill _RatioValue, _SourceAmount, the relative period and
    ''' date fields, _jrnalLine or the document number fields, so shrink results carry their
    ''' defaults.
    ''' </summary>
    Friend _RatioValue As Decimal
    Friend _SourceAmount As Decimal
    Friend _jrnalType As String = String.Empty
    Friend _jrnalLine As Integer
    Friend _relativePeriod As String = String.Empty
    Friend _period As String = String.Empty
    Friend _relativeTransDate As String = String.Empty
    Friend _transDate As String = String.Empty
    Friend _dueDate As String = String.Empty
    Friend _treference As String = String.Empty
    Friend _descriptn As String = String.Empty
    Friend _accntCode As String = String.Empty
    Friend _convCode As String = String.Empty
    Private _otherAmt As Decimal
    Private _amount As Decimal
    Friend _dc As String = String.Empty
    Friend _assetInd As String = String.Empty
    Friend _assetCode As String = String.Empty
    Friend _assetSub As String = String.Empty
    Friend _analT0 As String = String.Empty
    Friend _analT1 As String = String.Empty
    Friend _analT2 As String = String.Empty
    Friend _analT3 As String = String.Empty
    Friend _analT4 As String = String.Empty
    Friend _analT5 As String = String.Empty
    Friend _analT6 As String = String.Empty
    Friend _analT7 As String = String.Empty
    Friend _analT8 As String = String.Empty
    Friend _analT9 As String = String.Empty
    Friend _extDate0 As String = String.Empty
    Friend _extDate1 As String = String.Empty
    Friend _extDate2 As String = String.Empty
    Friend _extDate3 As String = String.Empty
    Friend _extDate4 As String = String.Empty
    Friend _extDesc0 As String = String.Empty
    Friend _extDesc1 As String = String.Empty
    Friend _extDesc2 As String = String.Empty
    Friend _extDesc3 As String = String.Empty
    Friend _extDesc4 As String = String.Empty
    'Lanletec 2011 table ERP Document numbers
    Friend _docNumPref1 As String = String.Empty
    Friend _docNumber1 As Integer
    Friend _docNumPref2 As String = String.Empty
    Friend _docNumber2 As Integer
    Friend _docNumPref3 As String = String.Empty
    Friend _docNumber3 As Integer
    Friend _docNumPref4 As String = String.Empty
    Friend _docNumber4 As Integer

    ''' <summary>
    ''' Converts the stored text with CInt. Non-numeric text throws InvalidCastException, and '2.5'
    ''' rounds half to even, giving 2.
    ''' </summary>
    Public ReadOnly Property RatioFilter() As Integer
        Get
            Return CInt(_ratioFilter)
        End Get
    End Property

    ''' <summary>
    ''' CInt rounds half to even: 2.5 gives 2, 3.5 gives 4 and 2.6 gives 3. Values outside the
    ''' Integer range throw OverflowException.
    ''' </summary>
    Public ReadOnly Property RatioValue() As Integer
        Get
            Return CInt(_RatioValue)
        End Get
    End Property

    ''' <summary>
    ''' Uses the same rounding as RatioValue, so any fraction of the source amount is lost.
    ''' </summary>
    Public ReadOnly Property SourceAmount() As Integer
        Get
            Return CInt(_SourceAmount)
        End Get
    End Property

    Public ReadOnly Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
    End Property



    Public ReadOnly Property Period() As String
        Get
            Return _period
        End Get
    End Property

    Public ReadOnly Property TransDate() As String
        Get
            Return _transDate
        End Get
    End Property

    Public ReadOnly Property DueDate() As String
        Get
            Return _dueDate
        End Get
    End Property

    Public ReadOnly Property Treference() As String
        Get
            Return _treference
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property

    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property

    Public Property OtherAmt() As Decimal
        Get
            Return _otherAmt
        End Get
        Set(ByVal value As Decimal)
            ' RoundOA uses the line's current _convCode, so set _convCode before assigning, or the
            ' rounding uses whatever code the line holds at that moment.
            _otherAmt = value.RoundOA(_convCode)
        End Set
    End Property


    Public Property Amount() As Decimal
        Get
            Return _amount
        End Get
        Set(ByVal value As Decimal)
            ' Every assignment, including the sign changes in ReverseMe and Normalize_DC, passes
            ' through RoundBA.
            _amount = value.RoundBA
        End Set
    End Property

    ''' <summary>
    ''' Returns Amount unchanged, so its sign follows Amount. When _dc is neither 'D' nor 'C', both
    ''' Debit and Credit are zero.
    ''' </summary>
    Public ReadOnly Property Debit() As Decimal
        Get
            Return If(_dc = "D", Me.Amount, Decimal.Zero)
        End Get
    End Property

    ''' <summary>
    ''' After Normalize_DC a credit line holds a negative Amount, so Credit returns a negative
    ''' number. Example: Amount -40 with _dc 'C' gives Credit -40 and Debit 0.
    ''' </summary>
    Public ReadOnly Property Credit() As Decimal
        Get
            Return If(_dc = "C", Me.Amount, Decimal.Zero)
        End Get
    End Property

    Public ReadOnly Property Dc() As String
        Get
            Return _dc
        End Get
    End Property

    Public ReadOnly Property AssetInd() As String
        Get
            Return _assetInd
        End Get
    End Property

    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    Public ReadOnly Property AssetSub() As String
        Get
            Return _assetSub
        End Get
    End Property

    Public ReadOnly Property AnalT0() As String
        Get
            Return _analT0
        End Get
    End Property

    Public ReadOnly Property AnalT1() As String
        Get
            Return _analT1
        End Get
    End Property

    Public ReadOnly Property AnalT2() As String
        Get
            Return _analT2
        End Get
    End Property

    Public ReadOnly Property AnalT3() As String
        Get
            Return _analT3
        End Get
    End Property

    Public ReadOnly Property AnalT4() As String
        Get
            Return _analT4
        End Get
    End Property

    Public ReadOnly Property AnalT5() As String
        Get
            Return _analT5
        End Get
    End Property

    Public ReadOnly Property AnalT6() As String
        Get
            Return _analT6
        End Get
    End Property

    Public ReadOnly Property AnalT7() As String
        Get
            Return _analT7
        End Get
    End Property

    Public ReadOnly Property AnalT8() As String
        Get
            Return _analT8
        End Get
    End Property

    Public ReadOnly Property AnalT9() As String
        Get
            Return _analT9
        End Get
    End Property


    Public ReadOnly Property ExtDate0() As String
        Get
            Return _extDate0
        End Get
    End Property

    Public ReadOnly Property ExtDate1() As String
        Get
            Return _extDate1
        End Get
    End Property

    Public ReadOnly Property ExtDate2() As String
        Get
            Return _extDate2
        End Get
    End Property

    Public ReadOnly Property ExtDate3() As String
        Get
            Return _extDate3
        End Get
    End Property

    Public ReadOnly Property ExtDate4() As String
        Get
            Return _extDate4
        End Get
    End Property

    Public ReadOnly Property ExtDesc0() As String
        Get
            Return _extDesc0
        End Get
    End Property

    Public ReadOnly Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
    End Property

    Public ReadOnly Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
    End Property

    Public ReadOnly Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
    End Property

    Public ReadOnly Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
    End Property

    'Lanletec 2011 document numbers
    Public ReadOnly Property DocNumPref1() As String
        Get
            Return _docNumPref1
        End Get
    End Property

    Public ReadOnly Property DocNumber1() As Integer
        Get
            Return _docNumber1
        End Get
    End Property

    Public ReadOnly Property DocNumPref2() As String
        Get
            Return _docNumPref2
        End Get
    End Property

    Public ReadOnly Property DocNumber2() As Integer
        Get
            Return _docNumber2
        End Get
    End Property

    Public ReadOnly Property DocNumPref3() As String
        Get
            Return _docNumPref3
        End Get
    End Property

    Public ReadOnly Property DocNumber3() As Integer
        Get
            Return _docNumber3
        End Get
    End Property

    Public ReadOnly Property DocNumPref4() As String
        Get
            Return _docNumPref4
        End Get
    End Property

    Public ReadOnly Property DocNumber4() As Integer
        Get
            Return _docNumber4
        End Get
    End Property

    ''' <summary>
    ''' The reader constructor sets these four fields directly, bypassing their setters.
    ''' </summary>
    Private _reportAmt As Decimal
    Private _memoAmt As Decimal
    Private _cv4Amt As Decimal
    Private _cv5Amt As Decimal

    Public Property ReportAmt() As Decimal
        Get
            Return _reportAmt
        End Get
        Set(ByVal value As Decimal)
            ' Only ReportAmt is rounded among these four; MemoAmt, Cv4Amt and Cv5Amt keep exactly
            ' what they are given.
            _reportAmt = value.RoundRA
        End Set
    End Property

    Public Property MemoAmt() As Decimal
        Get
            Return _memoAmt
        End Get
        Set(ByVal value As Decimal)
            _memoAmt = value
        End Set
    End Property

    Public Property Cv4Amt() As Decimal
        Get
            Return _cv4Amt
        End Get
        Set(ByVal value As Decimal)
            _cv4Amt = value
        End Set
    End Property

    Public Property Cv5Amt() As Decimal
        Get
            Return _cv5Amt
        End Get
        Set(ByVal value As Decimal)
            _cv5Amt = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a line from one row of the shrink select; a column missing from the row makes the
    ''' read throw. Strings are trimmed because char and nchar columns come back padded; an
    ''' ACCNT_CODE of 'A100' in nchar(15) arrives with eleven trailing spaces. Amounts go straight
    ''' into fields, so database values skip the rounding setters.
    ''' </summary>
    Friend Sub New(ByVal dr As SafeDataReader)
        With Me
            ._importkey = dr.GetString("IMPORTKEY").Trim
            ._ratioFilter = dr.GetString("RATIO_FILTER").Trim
            ._accntCode = dr.GetString("ACCNT_CODE").Trim
            ._period = dr.GetString("PERIOD").Trim
            ._transDate = dr.GetString("TRANS_DATE").Trim

            ._amount = dr.GetDecimal("AMOUNT")

            ._dc = dr.GetString("D_C").Trim
            ._jrnalType = dr.GetString("JRNAL_TYPE").Trim
            ._treference = dr.GetString("TREFERENCE").Trim
            ._descriptn = dr.GetString("DESCRIPTN").Trim
            ._dueDate = dr.GetString("DUE_DATE").Trim

            ._assetInd = dr.GetString("ASSET_IND").Trim
            ._assetCode = dr.GetString("ASSET_CODE").Trim
            ._assetSub = dr.GetString("ASSET_SUB").Trim
            ._convCode = dr.GetString("CONV_CODE").Trim

            ._otherAmt = dr.GetDecimal("OTHER_AMT")

            ._analT0 = dr.GetString("ANAL_T0").Trim
            ._analT1 = dr.GetString("ANAL_T1").Trim
            ._analT2 = dr.GetString("ANAL_T2").Trim
            ._analT3 = dr.GetString("ANAL_T3").Trim
            ._analT4 = dr.GetString("ANAL_T4").Trim
            ._analT5 = dr.GetString("ANAL_T5").Trim
            ._analT6 = dr.GetString("ANAL_T6").Trim
            ._analT7 = dr.GetString("ANAL_T7").Trim
            ._analT8 = dr.GetString("ANAL_T8").Trim
            ._analT9 = dr.GetString("ANAL_T9").Trim

            ._reportAmt = dr.GetDecimal("REPORT_AMT")

            ._memoAmt = dr.GetDecimal("MEMO_AMT")
            ._cv4Amt = dr.GetDecimal("CV4_AMT")
            ._cv5Amt = dr.GetDecimal("CV5_AMT")

            ._extDate0 = dr.GetString("EXT_DATE_0").Trim
            ._extDate1 = dr.GetString("EXT_DATE_1").Trim
            ._extDate2 = dr.GetString("EXT_DATE_2").Trim
            ._extDate3 = dr.GetString("EXT_DATE_3").Trim
            ._extDate4 = dr.GetString("EXT_DATE_4").Trim

            ._extDesc0 = dr.GetString("EXT_DESC_0").Trim
            ._extDesc1 = dr.GetString("EXT_DESC_1").Trim
            ._extDesc2 = dr.GetString("EXT_DESC_2").Trim
            ._extDesc3 = dr.GetString("EXT_DESC_3").Trim
            ._extDesc4 = dr.GetString("EXT_DESC_4").Trim

        End With
    End Sub

    ''' <summary>
    ''' Leaves strings at String.Empty and numbers at zero. With _dc blank, Debit and Credit are
    ''' zero until the side is set.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Negates all six amounts through their setters, which re-rounds Amount, OtherAmt and
    ''' ReportAmt, then recomputes _dc from the new signs. Example: Amount 100, OtherAmt 80 and 'D'
    ''' become Amount -100, OtherAmt -80 and 'C'.
    ''' </summary>
    Public Sub ReverseMe()
        Me.OtherAmt *= -1
        Me.Amount *= -1
        Me.ReportAmt *= -1
        Me.MemoAmt *= -1
        Me.Cv4Amt *= -1
        Me.Cv5Amt *= -1
        Me.Normalize_DC()
    End Sub

    ''' <summary>
    ''' A nonzero OtherAmt decides the side, and Amount is forced to its sign. Only when OtherAmt is
    ''' zero does Amount's own sign decide, with zero counted as debit. Example: OtherAmt -5 and
    ''' Amount 12 give Amount -12 and 'C'; OtherAmt 0 and Amount -3 give 'C' with Amount unchanged.
    ''' </summary>
    Public Sub Normalize_DC()
        If Me.OtherAmt > 0 Then
            Me.Amount = Math.Abs(Me.Amount)
            Me._dc = "D"
        ElseIf Me.OtherAmt < 0 Then
            Me.Amount = -Math.Abs(Me.Amount)
            Me._dc = "C"
        Else
            If Me.Amount >= 0 Then
                Me._dc = "D"
            Else
                Me._dc = "C"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delegates copying to the CloneObject helper and returns its result as an SJILine.
    ''' </summary>
    Public Function Clone() As SJILine

        Return velvatix.Helper.spcExtensions.CloneObject(Me)
    End Function
End Class
