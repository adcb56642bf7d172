' Holds the lines of an ARJ journal as a CSLA child list, fills each new line with defaults from
' its parent journal header, and numbers lines as they are appended. Lines are read from a data
' reader when the parent is fetched, and they are saved through Update, which the parent calls
' with its open connection. Saving deletes removed lines first. It then writes each remaining line
' between StartInsertUpdate, which creates empty #temp and #tempEXT tables, and
' CommitInsertUpdate, which merges those tables into the ledger and extension tables and then
' drops them. The parent reference set by the constructors supplies the journal type, the journal
' number, the status and the table suffix that these steps use.
Imports Csla
Imports System.Data.SqlClient
Imports Csla.Data
Imports velvatix.BO.DataAccess
Namespace RE
<Serializable()> _
Public Class ARJLines
    Inherits BusinessListBase(Of ARJLines, ARJLine)
#Region "Business Methods"
    ''' <summary>
    ''' Set by the private constructors; AddNewCore copies header defaults from it only when it is
    ''' not Nothing.
    ''' </summary>
    Friend _parent As ARJ=Nothing

    ''' <summary>
    ''' Builds the line that data binding adds. The line is first appended and numbered. Then the
    ''' header's reference, period, date, owner ids, analysis, extension and document fields are
    ''' copied onto it, and rules are checked last.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim _item As ARJLine
        If Not _parent Is Nothing Then

            _item = ARJLine.NewARJLine(_parent.JrnalType)
            AddNewLine(_item)
            'copy properties
            _item.Treference = _parent.Treference
            _item.Period = _parent.Period
            _item.TransDate = _parent.TransDate
            ' An empty header description falls back to the name of the journal type's record.
            If Not String.IsNullOrEmpty(_parent.Descriptn) Then
                _item.Descriptn = _parent.Descriptn
            Else
                _item.Descriptn = _parent.JrnalTypeInfo()._journalName
            End If
            _item.PropertyId = _parent.PropertyId
            _item.ClientId = _parent.ClientId
            _item.ContractId = _parent.ContractId
            _item.AgentId = _parent.AgentId
            
            _item._jrnalType = _parent.JrnalType
            ' The currency code is overwritten only when the header's contract has one; otherwise
            ' the line keeps what NewARJLine gave it.
            If Not String.IsNullOrEmpty(_parent.ContractInfo.ConvCode) Then
                _item.ConvCode = _parent.ContractInfo.ConvCode

            End If

            ' Sets the default side by journal type: ARJ lines start as debit and CRJ or DPS lines
            ' start as credit, while any other type keeps the side NewARJLine set.
            If _item.JrnalType = "ARJ" Then
                _item.D_C = "D"
            ElseIf _item.JrnalType = "CRJ" OrElse _item.JrnalType = "DPS" Then
                _item.D_C = "C"
            End If
            'anal
            _item.AnalR0 = _parent.AnalR0
            _item.AnalR1 = _parent.AnalR1
            _item.AnalR2 = _parent.AnalR2
            _item.AnalR3 = _parent.AnalR3
            _item.AnalR4 = _parent.AnalR4
            _item.AnalR5 = _parent.AnalR5
            _item.AnalR6 = _parent.AnalR6
            _item.AnalR7 = _parent.AnalR7
            _item.AnalR8 = _parent.AnalR8
            _item.AnalR9 = _parent.AnalR9

            'ext
            _item.ExtDate0 = _parent._extDate0.DBValueInt
            _item.ExtDate1 = _parent._extDate1.DBValueInt
            _item.ExtDate2 = _parent._extDate2.DBValueInt
            _item.ExtDate3 = _parent._extDate3.DBValueInt
            _item.ExtDate4 = _parent._extDate4.DBValueInt

            _item.DocNumPref1 = _parent.DocNumPref1
            _item.DocNumPref2 = _parent.DocNumPref2
            _item.DocNumPref3 = _parent.DocNumPref3
            _item.DocNumPref4 = _parent.DocNumPref4

            _item.DocNumber1 = _parent._docNumber1.Int
            _item.DocNumber2 = _parent._docNumber2.Int
            _item.DocNumber3 = _parent._docNumber3.Int
            _item.DocNumber4 = _parent._docNumber4.Int

            _item.ExtDesc0 = _parent.ExtDesc0
            _item.ExtDesc1 = _parent.ExtDesc1
            _item.ExtDesc2 = _parent.ExtDesc2
            _item.ExtDesc3 = _parent.ExtDesc3
            _item.ExtDesc4 = _parent.ExtDesc4

            ' Runs after every copy so validation sees the inherited values rather than the ones
            ' NewARJLine produced.
            _item.CheckRules()
            Return _item
        Else
            ' Without a parent header there is nothing to copy, so CSLA's default creation is
            ' used.
            Return MyBase.AddNewCore()
        End If
       
    End Function

    Friend Sub AddNewLine(ByVal _line As ARJLine)
        If _line Is Nothing Then Exit Sub
        'asign next line number
        Dim _maxLine As Integer = 1
        If MyBase.Count > 0 Then
            ' The maximum is taken before the line is added, so the line's own previous number
            ' cannot affect the result.
            Dim _lines As List(Of Integer) = (From line As ARJLine In Me Where line.JrnalLine <= 50000000 Select line.JrnalLine).ToList
            _maxLine = _lines.Max + 1
        End If
        MyBase.Add(_line)
        ' Set after Add, replacing any number the line already carried.
        _line._jrnalLine = _maxLine

    End Sub

    ''' <summary>
    ''' Uses the same numbering as AddNewLine but is public, so callers can append a line that
    ''' already exists; its JrnalLine is replaced by the computed number.
    ''' </summary>
    Public Sub InsertExistedLine(ByVal _line As ARJLine)
        If _line Is Nothing Then Exit Sub
        'asign next line number
        Dim _maxLine As Integer = 1
        If MyBase.Count > 0 Then
            Dim _lines As List(Of Integer) = (From line As ARJLine In Me Where line.JrnalLine <= 50000000 Select line.JrnalLine).ToList
            _maxLine = _lines.Max + 1
        End If
        MyBase.Add(_line)
        _line._jrnalLine = _maxLine
    End Sub

    ''' <summary>
    ''' With two or more lines this is the one before the last, for example index 3 when five lines
    ''' exist. Otherwise it is a new line of the header's type that is not added to the list.
    ''' </summary>
    Public ReadOnly Property PrevLine() As ARJLine
        Get
            If MyBase.Count > 1 Then
                Return MyBase.Item(MyBase.Count - 2)
            Else
                Return ARJLine.NewARJLine(_parent.JrnalType)
            End If

        End Get
    End Property
#End Region

#Region "Factory Methods"

    Friend Shared Function NewARJLines(ByVal parent As ARJ) As ARJLines
        Return New ARJLines(parent)
    End Function

    Friend Shared Function GetARJLines(ByVal dr As SafeDataReader, ByVal parent As ARJ) As ARJLines
        Return New ARJLines(dr, parent)
    End Function

    ''' <summary>
    ''' MarkAsChild makes this list part of its parent ARJ, so CSLA expects it to be saved through
    ''' the parent's Update rather than on its own.
    ''' </summary>
    Private Sub New(ByVal parent As ARJ)
        Me._parent = parent
        MarkAsChild()
    End Sub
    Private Sub New(ByVal dr As SafeDataReader, ByVal parent As ARJ)
        Me._parent = parent
        MarkAsChild()
        Fetch(dr)
    End Sub
    ''' <summary>
    ''' Loads one ARJLine per reader row with list-change events switched off, so binding does not
    ''' react to each row. Add is used instead of AddNewLine, so the stored line numbers are kept.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        RaiseListChangedEvents = False
        Dim firstLine As Boolean = True
        While dr.Read
            Me.Add(ARJLine.GetARJLine(dr, firstLine))
        End While
        RaiseListChangedEvents = True

    End Sub
#End Region

#Region "Data Access"

    ''' <summary>
    ''' Deletes removed lines before writing the rest, then clears DeletedList so a later save does
    ''' not delete them again.
    ''' </summary>
    Friend Overloads Sub Update(ByVal cn As SqlConnection, ByVal parent As ARJ)

        RaiseListChangedEvents = False
        For Each _del As ARJLine In DeletedList
            _del.DeleteSelf(cn, parent)
        Next
        DeletedList.Clear()

        ' The temp tables live in this connection's session, so every line write and the commit
        ' must use the same cn.
        StartInsertUpdate(cn, _parent._DTB)
        For Each _col As ARJLine In Me
            ' Each line's rough flag follows the header status on every save, so moving the header
            ' into or out of PostRough changes all lines.
            If parent._status = ARJStatus.PostRough Then
                _col.isRough = True
            Else
                _col.isRough = False
            End If
            If _col.IsNew Then
                _col._jrnalNo = parent.JrnalNo 'assign JrnalNo before insert only
                _col.Insert(cn)
            Else
                _col.Update(cn)
            End If
        Next
        ' Merges and drops the temp tables only after every line in the loop has been written.
        CommitInsertUpdate(cn, _parent._DTB)
        
        RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Doubling ] keeps the suffix inside the bracketed table name. SELECT TOP 0 * INTO copies only
    ''' the column layout, which gives empty temp tables whose columns follow the same order as the
    ''' real tables.
    ''' </summary>
    Friend Shared Function StartInsertUpdate(ByVal cn As SqlConnection, ByVal pDTB As String) As Integer
        'create temporary table
        Dim _dtb As String = Replace(pDTB, "]", "]]")
        Using cm As SqlCommand = cn.CreateSQLCommand
            With cm
                .CommandText = <Script>
                                      SELECT TOP 0 * into #temp FROM [velvatix_ARLDG<%= _dtb %>]
                                      SELECT TOP 0 * into #tempEXT FROM [velvatix_ARLDG<%= _dtb %>_EXT]
                                  </Script>.Value
                .ExecuteNonQuery()
            End With
        End Using
    End Function

    ''' <summary>
    ''' Merges #temp into the ledger table and #tempEXT into the extension table, matching rows on
    ''' JRNAL_NO and JRNAL_LINE: matched rows are updated and unmatched ones are inserted.
    ''' </summary>
    Friend Shared Function CommitInsertUpdate(ByVal cn As SqlConnection, ByVal pDTB As String) As Integer
        'update existed rows in ARLDG
        Dim _tableName As String = String.Format("[velvatix_ARLDG{0}]", Replace(pDTB, "]", "]]"))
        Using cm As SqlCommand = cn.CreateSQLCommand
            With cm
                .CommandType = CommandType.Text
                ' UPDATE runs first, so rows the INSERT adds are not rewritten by it. The INSERT's
                ' SELECT IU.* depends on the table's column order matching the listed columns,
                ' because #temp was copied from that table. Dropping #temp lets StartInsertUpdate
                ' create it again on this connection, since SELECT INTO fails when the table
                ' already exists.
                .CommandText = <script>
--UPDATED ROWS
UPDATE <%= _tableName %> 
SET 
    [SITE]=IU.[SITE],
	[CLIENT_ID]=IU.[CLIENT_ID],
	[AGENT_ID]=IU.[AGENT_ID],
	[PROPERTY_ID]=IU.[PROPERTY_ID],
	[CONTRACT_ID]=IU.[CONTRACT_ID],
	[PROF_INV_NO]=IU.[PROF_INV_NO],
	[PROF_INV_DATE]=IU.[PROF_INV_DATE],
	[INVOICE_NO]=IU.[INVOICE_NO],
	[INVOICE_DATE]=IU.[INVOICE_DATE],
	[ACCNT_CODE]=IU.[ACCNT_CODE],
	[PERIOD]=IU.[PERIOD],
	[TRANS_DATE]=IU.[TRANS_DATE],
	[JRNAL_NO]=IU.[JRNAL_NO],
	[JRNAL_LINE]=IU.[JRNAL_LINE],
	[AMOUNT]=IU.[AMOUNT],
	[D_C]=IU.[D_C],
	[ALLOCATION]=IU.[ALLOCATION],
	[JRNAL_TYPE]=IU.[JRNAL_TYPE],
	[JRNAL_SRCE]=IU.[JRNAL_SRCE],
	[TREFERENCE]=IU.[TREFERENCE],
	[DESCRIPTN]=IU.[DESCRIPTN],
	[ENTRY_DATE]=IU.[ENTRY_DATE],
	[ENTRY_PRD]=IU.[ENTRY_PRD],
	[DUE_DATE]=IU.[DUE_DATE],
	[ALLOC_REF]=IU.[ALLOC_REF],
	[ALLOC_DATE]=IU.[ALLOC_DATE],
	[ALLOC_PERIOD]= IU.[ALLOC_PERIOD],
	[ASSET_IND]=IU.[ASSET_IND],
	[ASSET_CODE]=IU.[ASSET_CODE],
	[ASSET_SUB]=IU.[ASSET_SUB],
	[CONV_CODE]=IU.[CONV_CODE],
	[CONV_RATE]=IU.[CONV_RATE],
	[OTHER_AMT]=IU.[OTHER_AMT],
	[OTHER_DP]=IU.[OTHER_DP],
	[CLEARDOWN]=IU.[CLEARDOWN],
	[REVERSAL]=IU.[REVERSAL],
	[LOSS_GAIN]=IU.[LOSS_GAIN],
	[ROUGH_FLAG]=IU.[ROUGH_FLAG],
	[IN_USE_FLAG]=IU.[IN_USE_FLAG],
	[ANAL_R0]=IU.[ANAL_R0],
	[ANAL_R1]=IU.[ANAL_R1],
	[ANAL_R2]=IU.[ANAL_R2],
	[ANAL_R3]=IU.[ANAL_R3],
	[ANAL_R4]=IU.[ANAL_R4],
	[ANAL_R5]=IU.[ANAL_R5],
	[ANAL_R6]=IU.[ANAL_R6],
	[ANAL_R7]=IU.[ANAL_R7],
	[ANAL_R8]=IU.[ANAL_R8],
	[ANAL_R9]=IU.[ANAL_R9],
	[POSTING_DATE]= IU.[POSTING_DATE],
	[ALLOC_IN_PROGRESS]=IU.[ALLOC_IN_PROGRESS],
	[HOLD_REF]=IU.[HOLD_REF],
	[HOLD_OP_ID]=IU.[HOLD_OP_ID]
FROM  #temp IU
	LEFT OUTER JOIN <%= _tableName %> D 
		ON IU.JRNAL_NO= D.JRNAL_NO AND 
		   IU.JRNAL_LINE= D.JRNAL_LINE 
        WHERE(Not D.JRNAL_NO IS NULL)

-- INSERT
INSERT INTO <%= _tableName %> (
    [SITE],
	[CLIENT_ID],
	[AGENT_ID],
	[PROPERTY_ID],
	[CONTRACT_ID],
	[PROF_INV_NO],
	[PROF_INV_DATE],
	[INVOICE_NO],
	[INVOICE_DATE],
	[ACCNT_CODE],
	[PERIOD],
	[TRANS_DATE],
	[JRNAL_NO],
	[JRNAL_LINE],
	[AMOUNT],
	[D_C],
	[ALLOCATION],
	[JRNAL_TYPE],
	[JRNAL_SRCE],
	[TREFERENCE],
	[DESCRIPTN],
	[ENTRY_DATE],
	[ENTRY_PRD],
	[DUE_DATE],
	[ALLOC_REF],
	[ALLOC_DATE],
	[ALLOC_PERIOD],
	[ASSET_IND],
	[ASSET_CODE],
	[ASSET_SUB],
	[CONV_CODE],
	[CONV_RATE],
	[OTHER_AMT],
	[OTHER_DP],
	[CLEARDOWN],
	[REVERSAL],
	[LOSS_GAIN],
	[ROUGH_FLAG],
	[IN_USE_FLAG],
	[ANAL_R0],
	[ANAL_R1],
	[ANAL_R2],
	[ANAL_R3],
	[ANAL_R4],
	[ANAL_R5],
	[ANAL_R6],
	[ANAL_R7],
	[ANAL_R8],
	[ANAL_R9],
	[POSTING_DATE],
	[ALLOC_IN_PROGRESS],
	[HOLD_REF],
	[HOLD_OP_ID])
SELECT IU.*
FROM  #temp IU
	LEFT OUTER JOIN <%= _tableName %> D 
		ON IU.JRNAL_NO= D.JRNAL_NO AND 
		   IU.JRNAL_LINE= D.JRNAL_LINE 
WHERE D.JRNAL_NO IS NULL

--clear temporary table

DROP table #temp</script>.Value
                .ExecuteNonQuery()
            End With
        End Using

        'EXT table
        _tableName = String.Format("[velvatix_ARLDG{0}_EXT]", Replace(pDTB, "]", "]]"))
        Using cmEXT As SqlCommand = cn.CreateSQLCommand
            With cmEXT
                .CommandType = CommandType.Text
                ' Applies the same merge to the extension fields. The UPDATE leaves SITE and the
                ' key columns unchanged, and the INSERT's column list must follow the extension
                ' table's column order.
                .CommandText = <script>
--UPDATED ROWS
UPDATE <%= _tableName %> 
SET 
    [CLIENT_ID] = [IU].[CLIENT_ID],
	[AGENT_ID] = [IU].AGENT_ID,
	[PROPERTY_ID] = [IU].PROPERTY_ID,
	[CONTRACT_ID] = [IU].CONTRACT_ID,
	[PROF_INV_NO] = [IU].PROF_INV_NO,
	[PROF_INV_DATE] = [IU].PROF_INV_DATE,
	[INVOICE_NO] = [IU].INVOICE_NO,
	[INVOICE_DATE] = [IU].INVOICE_DATE,
	[ACCNT_CODE] = [IU].ACCNT_CODE,
	[MEMO_AMT] = [IU].MEMO_AMT,
	[DOC_NUM_PREF_1] = [IU].DOC_NUM_PREF_1,
	[DOC_NUMBER_1] = [IU].DOC_NUMBER_1,
	[DOC_NUM_PREF_2] = [IU].DOC_NUM_PREF_2,
	[DOC_NUMBER_2] = [IU].DOC_NUMBER_2,
	[DOC_NUM_PREF_3] = [IU].DOC_NUM_PREF_3,
	[DOC_NUMBER_3] = [IU].DOC_NUMBER_3,
	[DOC_NUM_PREF_4] = [IU].DOC_NUM_PREF_4,
	[DOC_NUMBER_4] = [IU].DOC_NUMBER_4,
	[EXT_DESC0] = [IU].EXT_DESC0,
	[EXT_DESC1] = [IU].EXT_DESC1,
	[EXT_DESC2] = [IU].EXT_DESC2,
	[EXT_DESC3] = [IU].EXT_DESC3,
	[EXT_DESC4] = [IU].EXT_DESC4,
	[EXT_DATE0] = [IU].EXT_DATE0,
	[EXT_DATE1] = [IU].EXT_DATE1,
	[EXT_DATE2] = [IU].EXT_DATE2,
	[EXT_DATE3] = [IU].EXT_DATE3,
	[EXT_DATE4] = [IU].EXT_DATE4,
	[LAST_CHANGE_DATETIME] = [IU].LAST_CHANGE_DATETIME,
	[ORIGINATED_DATETIME] = [IU].ORIGINATED_DATETIME
FROM  #tempEXT IU
	LEFT OUTER JOIN <%= _tableName %> D 
		ON IU.JRNAL_NO= D.JRNAL_NO AND 
		   IU.JRNAL_LINE= D.JRNAL_LINE 
        WHERE(Not D.JRNAL_NO IS NULL)

-- INSERT
INSERT INTO <%= _tableName %> (
    [SITE],
	[CLIENT_ID],
	[AGENT_ID],
	[PROPERTY_ID],
	[CONTRACT_ID],
	[PROF_INV_NO],
	[PROF_INV_DATE],
	[INVOICE_NO],
	[INVOICE_DATE],
	[ACCNT_CODE],
	[JRNAL_NO],
	[JRNAL_LINE],
	[MEMO_AMT],
	[DOC_NUM_PREF_1],
	[DOC_NUMBER_1],
	[DOC_NUM_PREF_2],
	[DOC_NUMBER_2],
	[DOC_NUM_PREF_3],
	[DOC_NUMBER_3],
	[DOC_NUM_PREF_4],
	[DOC_NUMBER_4],
	[EXT_DESC0],
	[EXT_DESC1],
	[EXT_DESC2],
	[EXT_DESC3],
	[EXT_DESC4],
	[EXT_DATE0],
	[EXT_DATE1],
	[EXT_DATE2],
	[EXT_DATE3],
	[EXT_DATE4],
	[LAST_CHANGE_DATETIME],
	[ORIGINATED_DATETIME])
SELECT IU.*
FROM  #tempEXT IU
	LEFT OUTER JOIN <%= _tableName %> D 
		ON IU.JRNAL_NO= D.JRNAL_NO AND 
		   IU.JRNAL_LINE= D.JRNAL_LINE 
WHERE D.JRNAL_NO IS NULL

--clear temporary table

DROP table #tempEXT</script>.Value
                .ExecuteNonQuery()

            End With
        End Using

    End Function

#End Region


End Class
End Namespace
