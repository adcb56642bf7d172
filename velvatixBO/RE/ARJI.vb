' Holds a batch of receivable journal lines and takes it from import through to posting. Lines
' come from an XML file, an Excel mapping or a DataTable, and each import then runs
' Apply_Multi_Currency and the line rule checks. The batch can be held as XML in a repository
' under the next key. It can also be posted: the target and validity checks run, "_#Auto#_" or "?"
' references get real numbers, and Save fills sequence codes. DataPortal_Update then takes a
' journal number and writes every line on one connection under a shared lock. The database code,
' ledger and journal source come from the current context when the batch is built.
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.BO.Lanletec
Imports velvatix.BO.DataAccess
Imports velvatix.BO.LA
Imports PDFInvoices
Imports System.Xml.XPath
Imports GenericParsing

Namespace RE
<Serializable()> _
Public Class ARJI
    Inherits Csla.BusinessListBase(Of ARJI, ARJILine)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' Database code taken at construction. Posting is refused when it differs from the current
    ''' database, and it is also used in table names and SQL filters.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Ledger code used to find sequence definitions in SNInfoList.
    ''' </summary>
    Private _LDG As String = String.Empty
    ''' <summary>
    ''' Copied onto each line when it is added, so changing it later does not touch lines already
    ''' added. TakeSequence also reads it for SYSTM journals.
    ''' </summary>
    Friend _JrnalSource As String = String.Empty
    ''' <summary>
    ''' Hold accepts only Hold or NewJ. PostRough sets PostRough before saving.
    ''' </summary>
    Friend _status As ARJStatus
    ''' <summary>
    ''' Set inside DataPortal_Update. Post and PostRough read it from the object returned by Save.
    ''' </summary>
    Friend JrnalNo As Integer


    Private _locObj As New Object()

#Region "Properties : Count, This()"
    Public Function LDG() As String
        Return _LDG
    End Function
    Public Function DTB() As String
        Return _DTB
    End Function

    ''' <summary>
    ''' Returns the distinct Period values across all lines, or an empty list when the batch has no
    ''' lines.
    ''' </summary>
    Public Function Periods() As List(Of String)

        Dim ss = (From line In Me Select line.Period).Distinct()
        Periods = ss.ToList()

    End Function
#End Region

#Region "Adding & Removing Items"
    ''' <summary>
    ''' A Nothing line is ignored. Lines are numbered from 1 by their position when added, and
    ''' removing a line does not renumber the others.
    ''' </summary>
    Public Sub AddLine(ByVal line As ARJILine)
        If line Is Nothing Then Exit Sub
        line._jrnalLine = Me.Count + 1
        line.JrnalSrce = _JrnalSource
        MyBase.Items.Add(line)
    End Sub
    ''' <summary>
    ''' Numbering counts only the lines kept. For example, adding three lines to an empty batch
    ''' where the second is zero gives line numbers 1 and 2.
    ''' </summary>
    Public Sub AddLines(lines As IEnumerable(Of ARJILine), Optional ByVal ignoreZerolines As Boolean = True)
        Dim lastIdx As Integer = lines.Count - 1
        For li = 0 To lastIdx
            Dim line As ARJILine = lines.ElementAtOrDefault(li)
            If ignoreZerolines AndAlso line.IsZero Then Continue For
            line._jrnalLine = MyBase.Items.Count + 1
            line.JrnalSrce = _JrnalSource
            MyBase.Items.Add(line)
        Next
    End Sub
#End Region

#Region "ImportFromXML"
    ''' <summary>
    ''' Every "row" element at any depth becomes a line. Unlike the DataTable import, zero lines are
    ''' kept here, and currency filling runs before rule checks so the rules see the computed
    ''' amounts.
    ''' </summary>
    Public Shared Function Import(ByVal IFile As String) As ARJI
        If String.IsNullOrEmpty(IFile) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("IfileNameIsEmpty"))
        Import = New ARJI()
        Dim xdoc As XDocument = XDocument.Load(IFile)
        For Each ele As XElement In xdoc.Descendants(XName.Get("row"))
            Dim line As ARJILine = ARJILine.GetJILine(ele)
            Import.AddLine(line)
        Next
        Import.Apply_Multi_Currency()
        Import.CheckRules()
        Return Import
    End Function
#End Region

#Region "ImportFromExcelFiles"
    ''' <summary>
    ''' The mapped range is read and imported only when the reader reports at least one mapped
    ''' field. Otherwise the empty batch assigned above is returned.
    ''' </summary>
    Public Shared Function ImportFromExcelFile(ByVal IFile As String) As ARJI
        If String.IsNullOrEmpty(IFile) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("IfileNameIsEmpty"))
        ImportFromExcelFile = New ARJI()
        Dim srdr As ExcelReader = New ExcelReader(IFile)
        If srdr.GetMapFields("").Count > 0 Then

            Dim dt As DataTable = srdr.ReadMappingRanges("")
            Return Import(dt)
        End If
    End Function
#End Region

#Region "ImportFromDataTable"
    ''' <summary>
    ''' Zero lines are dropped. The batch is returned through the implicit function variable once
    ''' the currency and rule passes are done.
    ''' </summary>
    Public Shared Function Import(dt As DataTable) As ARJI
        If (dt Is Nothing) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Datatable is empty"))
        Import = New ARJI()
        For Each dr As ARJILine In dt.Build_ARJILines(False)
            If Not dr.IsZero Then Import.AddLine(dr)
        Next
        Import.Apply_Multi_Currency()
        Import.CheckRules()
    End Function
#End Region

#Region "Export To XML"
    ''' <summary>
    ''' Produces an empty ARJ element for an empty batch. Otherwise it holds one child per line from
    ''' ToXMLRow, and Hold stores the string of this element.
    ''' </summary>
    Public Function ToXML() As XElement
        ToXML = <ARJ></ARJ>

        If Me Is Nothing OrElse Me.Count = 0 Then
            Exit Function
        End If
        ToXML = <ARJ><%= From ol In Me Select ol.ToXMLRow() %></ARJ>
    End Function
#End Region

#Region "Mutlicurrency"
    Sub Apply_Multi_Currency()
        '' Invalidate Currency/Converession type/Deposit Convesion
        CNInfoList.InvalidateCache()
        CVInfoList.InvalidateCache()
        DCInfoList.InvalidateCache()

        ' Lines that have a ConvCode fall into three separate groups: base amount zero and other
        ' amount non-zero, the reverse, or both non-zero. Lines with no ConvCode, or with both
        ' amounts zero, are left as they are.
        Dim cuConvLines = (From line In Me Where line.SAmount = 0D _
                           AndAlso line.SOtherAmt <> 0D _
                           AndAlso Not String.IsNullOrEmpty(line.ConvCode) Order By line.ConvCode)

        Dim llinesBSold As List(Of ARJILine) = cuConvLines.ToList
        ' ligne avec devise locale
        Dim cuConvLines2 = (From line In Me Where line.SOtherAmt = 0D _
                                                AndAlso line.SAmount <> 0D _
                                                 AndAlso Not String.IsNullOrEmpty(line.ConvCode) Order By line.ConvCode)

        Dim lines As List(Of ARJILine) = cuConvLines2.ToList
        ' Lignes toutes 'Non devisse'
        Dim cuConvLinesA = (From line In Me Where line.SOtherAmt <> 0D _
                                                 AndAlso line.SAmount <> 0D _
                                                 AndAlso Not String.IsNullOrEmpty(line.ConvCode) Order By line.ConvCode)
        Dim linesA As List(Of ARJILine) = cuConvLinesA.ToList
        Dim daRate As Decimal = 0D

        '' Calcul du montant de la somme des lignes
        For Each li As ARJILine In llinesBSold
            If li._isImportBaseAmount Then
                Continue For
            End If
            Dim cvt As ICurrencyConverter = CNInfoList.GetConverter(li.ConvCode, li)
            If li.ConvRate <> 0D Then
                daRate = li.ConvRate
            Else
                daRate = cvt.DefaultRate()
                li.ConvRate = daRate
            End If
            li.Amount = cvt.Convert2BaseAmount(li.SOtherAmt, daRate)
        Next

        '' Calcul de la somme de la contre partie
        For Each li As ARJILine In lines
            Dim cvt As ICurrencyConverter = CNInfoList.GetConverter(li.ConvCode, li)
            If li.ConvRate <> 0D Then
                daRate = li.ConvRate
            Else
                daRate = cvt.DefaultRate()
                li.ConvRate = daRate
            End If
            li.OtherAmt = cvt.Convert2OtherAmount(li.SAmount, daRate)
        Next
        '' Calcul du spot rate de la ligne
        For Each li As ARJILine In linesA
            Dim cvt As ICurrencyConverter = CNInfoList.GetConverter(li.ConvCode, li)
            Dim spot = cvt.SpotRate(li.SAmount, li.SOtherAmt)
            li.ConvRate = spot
        Next
    End Sub
#End Region

#Region "CHECK Rules"
    ''' <summary>
    ''' Throws with the per-line broken rules text, so the caller sees which lines are invalid.
    ''' </summary>
    Private Sub CheckValidBeforeHolding()
        If Not IsValid Then Throw New Csla.Validation.ValidationException(BrokenRulesMsg())
    End Sub

    ''' <summary>
    ''' Re-runs each line's rules. The list's IsValid reflects its children, so this feeds the
    ''' checks made before holding and posting.
    ''' </summary>
    Sub CheckRules()
        For Each line As ARJILine In Me
            line.CheckRules()
        Next
    End Sub
#End Region

#Region "HOLD Implementation"
    ''' <summary>
    ''' Status is set to Hold before the key is computed, so it stays Hold even if saving to the
    ''' repository fails. The key is the highest stored key for this database under table ARJ plus
    ''' one, and single quotes in the database code are doubled to keep it inside the SQL literal.
    ''' </summary>
    Public Function Hold() As Integer
        ' debut de verrouillage 
        CheckValidBeforeHolding()
        If Not (_status = ARJStatus.Hold OrElse _status = ARJStatus.NewJ) Then Throw New Exception(SatResourceProxy.ResStr("NOTHOLDABLE"))
        _status = ARJStatus.Hold
        Dim LastJournalNum As Integer

        With New RFMSCRepository("ARJ")
            LastJournalNum = SQLCommander.GetScalarInteger((<Script>SELECT MAX(KEY_FIELDS) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= Replace(_DTB, "'", "''") %>' AND VELVATIX_TB='ARJ'</Script>).Value, "")
            LastJournalNum += 1

            .SaveToRepository(LastJournalNum, Me.ToXML().ToString, False)
        End With
        Return LastJournalNum
    End Function
#End Region

#Region "POSTING"
    ''' <summary>
    ''' Posting into a database other than the one the batch was created for is stopped before the
    ''' validity check.
    ''' </summary>
    Private Sub CheckTargetBeforePosting()
        If Not _DTB = Context.velvatixContext.CurrentBECode Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Journal create for Database {0}. You can not post it to current Database {1}"), _DTB, Context.velvatixContext.CurrentBECode)
        End If
        If Not IsValid Then Throw New Csla.Validation.ValidationException(BrokenRulesMsg())
    End Sub
    ''' <summary>
    ''' Steps run in order: target check, balance check, reference filling, then Save. The journal
    ''' number is read from the object Save returns, because CSLA's Save hands back the saved
    ''' instance where DataPortal_Update set JrnalNo.
    ''' </summary>
    Function Post(Optional overrideTarget As Boolean = False, Optional ByVal overrideBalance As Boolean = False) As Integer

        '' controle du data base 
        If Not overrideTarget Then
            Me.CheckTargetBeforePosting()
        End If
        '' controle du balance
        If Not overrideBalance Then
            Me.CheckBalance()
        End If
        '' Pre posting task
        Me.PrePostingTask()

        '' Sauvegarde de la journal
        Dim saved = Me.Save
        Post = saved.JrnalNo
        Me.AfterPostingTask()

    End Function
    ''' <summary>
    ''' Posts with the balance check skipped but the target check kept.
    ''' </summary>
    Function zPost() As Integer

        Return Me.Post(overrideBalance:=True)

    End Function

    ''' <summary>
    ''' Same sequence as Post. The status is set to PostRough after reference filling and before
    ''' Save, so the saved batch carries it.
    ''' </summary>
    Public Function PostRough(Optional overrideTarget As Boolean = False, Optional ByVal overrideBalance As Boolean = False) As Integer

        '' controle du data base 
        If Not overrideTarget Then
            Me.CheckTargetBeforePosting()
        End If
        '' controle du balance
        If Not overrideBalance Then
            Me.CheckBalance()
        End If
        '' Pre posting task
        Me.PrePostingTask()
        ' set status
        Me._status = ARJStatus.PostRough
        ' prepare saving
        Dim saved = Me.Save
        PostRough = saved.JrnalNo
        Me.AfterPostingTask()
    End Function

    Private Sub CheckBalance()
    End Sub
    ''' <summary>
    ''' An empty batch throws NOTHINGTOPOST. For each journal type that has lines referenced
    ''' "_#Auto#_" or "?", one reference number is taken and shared by all such lines of that type.
    ''' </summary>
    Private Sub PrePostingTask()
        If Me.Count = 0 Then Throw New Exception(SatResourceProxy.ResStr("NOTHINGTOPOST"))
        Try
            Dim llstype = (From line In Me _
                           Where line._treference = "_#Auto#_" _
                           Or line._treference = "?" _
                           Select line.JrnalType).Distinct.ToList
            For Each jty As String In llstype
                Dim treference = Me.TakeTreference(jty, True)
                If String.IsNullOrEmpty(treference) Then Continue For

                '' _#Auto#_ i.e Sequence automatic
                For Each line In Me
                    ' The pattern matches "_#Auto#_" anywhere in the reference or a lone "?". So
                    ' once a type is selected, a longer reference that contains the marker is
                    ' replaced too.
                    If line.JrnalType = jty AndAlso line._treference.MatchesRegExp("_#Auto#_|^\?$", True) Then
                        line._treference = treference
                    End If
                Next
            Next
        Catch ex As Exception
            TextLogger.Log(ex)
            TextLogger.Flush()
            '' Attention il a un risque pour que Treference soit egale a NULL
        End Try

    End Sub
    Private Sub AfterPostingTask()
    End Sub
#End Region

#Region "Handling Reference fields"

    ''' <summary>
    ''' Runs on every Save. Each distinct journal type takes one sequence number, and that number
    ''' plus the digit count go to every line of the type through Fill_TCode. Types with no sequence
    ''' are skipped, and errors are only logged.
    ''' </summary>
    Private Sub FillSequenceNumber()
        Dim main As String
        Try


            ''    number of shown digit
            main = LDInfo.GetLDInfo().SequenceND

            ''' get distinc JrnalType
            Dim llstype = (From line In Me _
                           Select line.JrnalType).Distinct.ToList


            For Each jty As String In llstype

                ' Take the current treference (sequence number )
                Dim treference = Me.TakeSequence(jty, True)
                ' Running throw line of same journal type And fill corresponding fields
                If Not String.IsNullOrEmpty(treference) Then
                    For Each line In Me
                        If line.JrnalType = jty Then
                            line.Fill_TCode(main, treference)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SYSTM journals use the ledger-level sequence chosen by journal source: PAYMT uses one, DEBIT
    ''' the other, and any other source gets none. Other types use their journal definition's
    ''' SequenceCode. Any failure yields an empty string rather than an exception.
    ''' </summary>
    Private Function TakeSequence(ByVal JType As String, ByVal Optional DoUpdate As Boolean = True) As String
        Try


            If String.IsNullOrEmpty(JType) Then Return String.Empty

            ' supply treference automatically if blank
            Dim seqCode As String = String.Empty

            If JType.Equals("SYSTM") Then '' Payment reconciliation
                If _JrnalSource.Equals("PAYMT") Then
                    seqCode = LDInfo.GetLDInfo().GpSequence
                ElseIf _JrnalSource.Equals("DEBIT") Then
                    seqCode = LDInfo.GetLDInfo().GdSequence
                End If
            Else
                Dim jdi As JDInfo = JDInfoList.GetJDInfo(JType)
                seqCode = jdi.SequenceCode
            End If
            If String.IsNullOrEmpty(seqCode) Then Return String.Empty

            Dim tsn As SNInfo = Nothing
            If SNInfoList.ContainsCode(seqCode, _LDG, tsn) Then
                Return tsn.TakeNumber(DoUpdate)
            End If

            Return String.Empty
        Catch ex As Exception
            TextLogger.Log(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Uses the journal definition's TrefSequence, and SYSTM never gets a reference. Unlike
    ''' TakeSequence, exceptions are not caught here; PrePostingTask catches them.
    ''' </summary>
    Function TakeTreference(ByVal JType As String, ByVal Optional DoUpdate As Boolean = True) As String
        Dim Treference As String = String.Empty
        If String.IsNullOrEmpty(JType) Then Return String.Empty
        '' supply treference automatically if blank
        If Not JType.Equals("SYSTM") Then
            Dim jdi As JDInfo = JDInfoList.GetJDInfo(JType)
            Treference = jdi.TrefSequence
        End If
        If String.IsNullOrEmpty(Treference) Then Return String.Empty

        Dim tsn As SNInfo = Nothing
        If SNInfoList.ContainsCode(Treference, _LDG, tsn) Then
            Return tsn.TakeNumber(DoUpdate)
        End If
        Return String.Empty
    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private so that batches are only built through the factories, which capture the context
    ''' codes.
    ''' </summary>
    Private Sub New()
        ''' Require use of factory methods
        _DTB = Context.velvatixContext.CurrentBECode
        _LDG = Context.velvatixContext.CurrentLDG
        _JrnalSource = Context.velvatixContext.CurrentUserCode
    End Sub
    ''' <summary>
    ''' The source is replaced before any lines are added, so every line later gets this source
    ''' instead of the user code.
    ''' </summary>
    Public Shared Function NewSystemGeneratedJI(ByVal JrnalSource As String) As ARJI
        NewSystemGeneratedJI = ARJI.NewJI
        NewSystemGeneratedJI._JrnalSource = JrnalSource
        Return NewSystemGeneratedJI
    End Function

    Public Shared Function NewJI() As ARJI
        Return New ARJI()
    End Function

    ''' <summary>
    ''' Also returns a fresh empty batch; nothing is fetched.
    ''' </summary>
    Public Shared Function GetJI() As ARJI
        Return New ARJI()
    End Function

#End Region

#Region "Saving"
    ''' <summary>
    ''' Sequence numbers are filled before the base Save so DataPortal_Update writes them. The
    ''' journal info cache is cleared afterwards so readers see the new journal.
    ''' </summary>
    Public Overloads Overrides Function Save() As ARJI
        Me.FillSequenceNumber()

        ApplyEdit()
        Save = MyBase.Save()
        ARJInfoTable.InvalidateCache()

    End Function


#End Region

#Region "BROKEN RULES MESSSAGE"
    ''' <summary>
    ''' Returns an empty string when valid. Otherwise each invalid line adds a localized header with
    ''' its JrnalLine number, then a "----" line listing its broken rules.
    ''' </summary>
    Public Function BrokenRulesMsg() As String
        If IsValid Then Return String.Empty
        Dim sbResult As New Text.StringBuilder
        For Each line As ARJILine In Me
            If Not line.IsValid Then
                sbResult.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), line.JrnalLine)
                sbResult.AppendLine()
                sbResult.AppendFormat("---- {0}", line.BrokenRulesCollection.ToString)
                sbResult.AppendLine()
            End If
        Next
        Return sbResult.ToString
    End Function


#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria

    End Class


    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' List change events are suppressed while the lines are written and turned back on
        ' afterwards.
        RaiseListChangedEvents = False
        ' loop through each new or changed object and call its Update() method
        ' The journal numbering lock is held until the lines are written (see ARJ).
        SyncLock ARJ._jrnalNoLock
            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                ' The number is computed and then stored as the new high mark before any line is
                ' inserted, and all of it runs on the same connection.
                Me.GetJournalNumber(cn)
                Me.UpdateLastJournalNum(cn)
                ARJLines.StartInsertUpdate(cn, _DTB)
                For Each dr As ARJILine In Me
                    dr.ExecuteInsert(cn, Me)
                    dr.ExecuteInsert_Ext(cn, Me)
                Next
                ARJLines.CommitInsertUpdate(cn, _DTB)
            End Using
        End SyncLock
        RaiseListChangedEvents = True

    End Sub
    ''' <summary>
    ''' The next number is one more than the larger of the stored high mark for this database and
    ''' the highest JRNAL_NO in its ledger table, with a missing value counted as 0. For example, a
    ''' high mark of 41 and a ledger maximum of 40 give 42, and with both missing the result is 1.
    ''' </summary>
    Private Sub GetJournalNumber(ByVal cn As SqlConnection)

        Dim strCmdSelect As String = (<Script>SELECT [HIGH_JRNAL] <%= _
                        " FROM [SALFMSC] WHERE ([D_BASE] = @DTB)AND([A_B]= 'Z')" %></Script>).Value
        ' Closing brackets in the database code are doubled so the table name stays inside the
        ' bracketed identifier.
        Dim strCmdSelect2 As String = (<Script>SELECT MAX(JRNAL_NO)<%= " FROM [velvatix_ARLDG" & Replace(_DTB, "]", "]]") & "]" %></Script>).Value

        Using cmd As SqlCommand = cn.CreateSQLCommand

            cmd.CommandType = CommandType.Text
            cmd.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
            cmd.CommandText = strCmdSelect.Trim
            Dim High_Jrnal As Object = cmd.ExecuteScalar()

            cmd.CommandText = strCmdSelect2.Trim
            Dim maxJrnal As Object = cmd.ExecuteScalar()
            Me.JrnalNo = Math.Max(CInt(DNz(High_Jrnal, 0)), CInt(DNz(maxJrnal, 0))) + 1

        End Using
    End Sub
    Private Sub UpdateLastJournalNum(ByVal cn As SqlConnection)
        ' Updates the high mark row for this database, or inserts it if absent. The number is
        ' zero-padded to seven digits, so 42 is stored as "0000042".
        Dim strCmdSelect As String = (<Script>
IF EXISTS (SELECT [D_BASE] FROM [SALFMSC] WHERE ([D_BASE] = @DTB) AND ([A_B] = 'Z'))
	BEGIN
		UPDATE    SALFMSC
		SET              HIGH_JRNAL = '<%= String.Format("{0:0000000}", Me.JrnalNo) %>'
		WHERE     ([D_BASE] =  @DTB) AND ([A_B] = 'Z') 
	END
ELSE
	BEGIN
		INSERT INTO [SALFMSC] 
		([D_BASE], [A_B], [HIGH_JRNAL], [HIGH_CLRDN], [VERSION], [LANG_CODE], [FIRST_ROUGH_JNL])
		VALUES
		(@DTB,'Z',  '<%= String.Format("{0:0000000}", Me.JrnalNo) %>', '00000', '420', '01', '')
	END
</Script>).Value
        Using cmd As SqlCommand = cn.CreateSQLCommand
            cmd.CommandType = CommandType.Text
            cmd.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
            cmd.CommandText = strCmdSelect.Trim
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "IQueryWorkSheet ; IWorkSheet"
    Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Helper.Action.CommandOf(shortcut)
    End Function
    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return ""
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "JIUI"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "ARJournalImport"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        ' Command names offered by the worksheet, in display order.
        Return {"Import", "ShowMarked", "|", "Hold", "PostRough", "Post"}
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return Me.GetType().ToString
    End Function

    ''' <summary>
    ''' Returns 0 whatever the option.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

    End Sub

#End Region

End Class


End Namespace
