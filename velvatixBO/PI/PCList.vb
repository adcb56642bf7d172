' Holds the editable detail lines (PC) of one physical count, identified by _pcNo, along with the
' header values they need. NewPCList builds lines from a PCH header's data table, and GetPCList
' loads saved lines from SMPCDET. Both copy the count code, posting period and posting date from
' the header. AddNewLine numbers each line and stamps the list's site and database code on it.
' PostRevision saves dirty lines. Approve posts an MI for the variances, saves the lines and then
' sets every detail row to status 8 through Close.
Imports Csla
Imports Csla.Data
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.SM
Imports velvatix.BO.IQueryWorkSheetExtensions


Namespace PI
<Serializable()> Partial Public Class PCList
  Inherits EditableRootListBase(Of PC)
  Implements IQueryWorkSheet

#Region "Member Variables"
  ''' <summary>
  ''' Captured in the constructor, then copied onto every line before it is saved so the lines are
  ''' written to this list's database and site.
  ''' </summary>
  Private _DTB As String = String.Empty
  Private _SITE As String = String.Empty
  Private _pcNo As Integer
  Private _pcCode As String = String.Empty
  ''' <summary>
  ''' Default posting date and period; NewPCList and GetPCList overwrite both from the header.
  ''' </summary>
  Public _postingDate As String = "T"
  Public _postingPeriod As String = "C"

  Public Function GetPcCode() As PCDInfo
    Return PCDInfoList.GetPCDInfo(_pcCode)
  End Function

#End Region

#Region "Created / Loaded / Status"
  Public ReadOnly Property PcNo As Integer
    Get
      Return _pcNo
    End Get
  End Property

  ''' <summary>
  ''' Rows added through data binding come here and get the same numbering and stamping as imported
  ''' lines.
  ''' </summary>
  Protected Overrides Function AddNewCore() As Object
    Dim _line As velvatix.BO.PI.PC = velvatix.BO.PI.PC.newPC(_pcNo)
    Addnewline(_line)
    Return _line
  End Function
  ''' <summary>
  ''' The next line number is one more than the largest numeric LineNo prefix, formatted to four
  ''' digits: lines "0001" and "0003" give "0004", and an empty list gives "0001". The line also
  ''' takes the list's count number, count code, site and database code.
  ''' </summary>
  Friend Sub AddNewLine(ByVal _line As velvatix.BO.PI.PC)
    If _line Is Nothing Then Return
    Dim _maxLineNo As Integer = 1
    if Count>0 then 
      Dim LST As List(OF Integer) = (
        From li As pc in Me
        Select CInt(Nz(Text.RegularExpressions.Regex.Match(li.LineNo, "[0-9]*").Value, 0))
      ).ToList
      _MaxLineNo = LST.Max+1
    End if
    _line._LineNo = String.Format("{0:0000}", _maxLineNo)
    _line._PcNo = _pcNo
    _line._pcCode = _pcCode
    _line._SITE = _SITE
    _line._DTB = _DTB
    Add(_line)
  End Sub
  
  
  ''' <summary>
  ''' Stops when the header has no count number or detail lines already exist for it.
  ''' Dataportal_create runs locally and only records the number. When the count code's
  ''' IgnoreZeroQty is set, lines whose original quantity is 0 are skipped.
  ''' </summary>
  Public Shared Function NewPCList(ByVal Source As velvatix.BO.PI.PCH) As velvatix.BO.PI.PCList
    If Source.PcNo = 0 Then ExceptionThower.BusinessRuleStop("Physical Count Header is not defined")
    If Exists(Source.PcNo) Then ExceptionThower.BusinessRuleStop("The count list exists for Physical Count# {0}", Source.PcNo)
    velvatix.BO.PI.PCDInfoList.InvalidateCache()
    Dim LST As velvatix.BO.PI.PCList = DataPortal.Create(Of velvatix.BO.PI.PCList)(New Criteria(Source.PcNo))
    LST._pcCode = Source.PcCode
    LST._PostingPeriod = Source.PeriodExtracted
    LST._postingDate = Source.PcDate
    dim Pcs as list(of PC) = PCTablesExtensions.Build_PCs(Source.GetDataTable())
    Dim ingoreZeroQty As Boolean = Source.pcCodeInfo.IgnoreZeroQty
    For Each li As PC in pcs
      If ingoreZeroQty AndAlso li._originalQty = 0 Then
        continue for 
      End If
      LST.AddNewLine(li)
    Next
    Return LST
  End Function
  Public Shared Shadows Function EmptyPCList() As velvatix.BO.PI.PCList
    Return New velvatix.BO.PI.PCList
  End Function
  ''' <summary>
  ''' The header is loaded first so the list carries the header's count number, code, period and
  ''' date alongside the fetched lines.
  ''' </summary>
  Public Shared Function GetPCList(ByVal pPcNo As Integer) As velvatix.BO.PI.PCList
    Dim _PCH As PCH = PCH.GetPCH(pPcNo)
    Dim LST As velvatix.BO.PI.PCList = DataPortal.Fetch(Of velvatix.BO.PI.PCList)(New Criteria(pPcNo))
    LST._pcNo = _PCH.PcNo
    LST._pcCode = _PCH.PcCode
    LST._PostingPeriod = _PCH.PeriodExtracted
    LST._postingDate = _PCH.PcDate
    Return LST
  End Function
  Private sub new()
    _DTB = velvatixContext.CurrentBECode
    _SITE = velvatixContext.MySite
  End Sub

  ''' <summary>
  ''' True when at least one detail row exists for this count number at the current site and
  ''' business entity.
  ''' </summary>
  Public shared Function Exists(ByVal pPcNo As string) As boolean
    dim SQLS as String = <Script>SELECT count(*) FROM SMPCDET<%= velvatixContext.CurrentBECode %> WHERE SITE='<%= velvatixContext.MySite %>' AND PC_NO=<%= pPcNo.ToInteger %></Script>.Value.Trim()
    Return SQLCommander.GetScalarInteger(SQLS, "") > 0
  End Function

  ''' <summary>
  ''' Count numbers that have detail rows at the current site, each listed once.
  ''' </summary>
  Public Shared Function GetPcNoDetList() As List(of Integer)
    dim SQLS as String = <Script>SELECT DISTINCT PC_NO FROM SMPCDET<%= velvatixContext.CurrentBECode %> WHERE SITE='<%= velvatixContext.MySite %>'</Script>.Value.Trim()
    Dim Lda As System.Data.DataTable = SQLCommander.Extract(SQLS, "", 0) 
    Dim LST As New List(of Integer)()
    For each lRow As System.Data.DataRow in lda.Rows
      LST.Add(lRow(0))
    next
    return LST
  End function


#End Region

#Region "Approval"
  ''' <summary>
  ''' Runs only when no line has Closed status; otherwise the function ends without a Return and
  ''' gives Nothing. Lines with a nonzero variance add a line to the MI. Every line is stamped with
  ''' the posting period and the approving user. The MI is posted before the lines are saved, and
  ''' Close runs last.
  ''' </summary>
  Public Function Approve() As MI
    Dim Info As MI = MI.EmptyMI()
    Dim VarianceCount As Integer = (
      From _pc As velvatix.BO.PI.PC In Me
      Where _pc.Status = velvatix.BO.PI.PCStatus.Closed
    ).Count
    If VarianceCount = 0 Then
      For Each _pc As velvatix.BO.PI.PC In Me
        If _pc.VarianceQty <> 0 Then Info.Add(_pc.BuildMILine(_postingPeriod, _PostingDate))
        _pc.PeriodPosted = _postingPeriod
        _pc.OperatorApproved = velvatixContext.CurrentUserCode
      Next
      Dim RetValue As Object = Info.PostRevision(True)
      PostRevision(True)
      close()
      Return RetValue
    End If
  End Function
#End Region

#Region "Transactions"
  ''' <summary>
  ''' Sets STATUS '8' on every stored detail row of this count at this site; the lines held in
  ''' memory keep their old values.
  ''' </summary>
  Public Sub Close()
    Dim SQLS As String = <Script>
                              UPDATE SMPCDET<%= _DTB %> SET STATUS = '8'
                              WHERE [SITE]='<%= _SITE %>' AND [PC_NO]=<%= _PcNo %></Script>.Value
    SqlCommander.runinsertupdate(SQLS, "", 0)
  End Sub

#End Region

#Region "Data Access"

  <Serializable()> Private Class Criteria
    Public _pcNo As Integer
    Public Sub New(ByVal pPcNo As Integer)
      _pcNo = pPcNo
    End Sub
  End Class
  ''' <summary>
  ''' Runs on the client and touches no database; NewPCList adds the lines afterwards.
  ''' </summary>
  <RunLocal()> Private Overloads Sub dataportal_create(ByVal criteria As Criteria)
    _pcNo = criteria._pcNo
  End Sub

#If Not SILVERLIGHT Then

  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
    Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
      cn.Open()
      Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
        ' Ordered by LINE_NO so the list keeps the line order that AddNewLine assigns.
        cm.CommandText = <Script>SELECT * FROM SMPCDET<%= _DTB %> WHERE [SITE]=@SITE AND [PC_NO]=<%= criteria._pcNo %> ORDER BY LINE_NO</Script>.Value.Trim()
        cm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
        Using dr As New SafeDataReader(cm.ExecuteReader())
          Fetch(dr)
        End Using
      End Using
    End Using
  End Sub

  Private Overloads Sub Fetch(ByVal dr As SafeDataReader)
    Me.RaiseListChangedEvents = False
    Dim HasHeader As Boolean = True
    While dr.Read()
      ' HasHeader is passed as True for every row.
      Dim item As velvatix.BO.PI.PC = velvatix.BO.PI.PC.GetPC(dr, HasHeader)
      Me.Add(item)
    End While
    Me.RaiseListChangedEvents = True
  End Sub

#End If

  ''' <summary>
  ''' Stamps the site and database code before the base save, the same way PostRevision does.
  ''' </summary>
  Public Overrides Sub saveitem(ByVal Index As Integer)
    Me(index)._SITE = _SITE
    Me(index)._DTB = _DTB
    MyBase.saveitem(Index)
  End Sub
#End Region

#Region "IQueryWorkSheet Interface"

  Public Function CommandOf(ByVal shortcut As String) As String Implements velvatix.BO.IQueryWorkSheet.CommandOf
    Return action.CommandOf(shortcut)
  End Function

  Public Function ExtendedDescriptn() As String Implements velvatix.BO.IQueryWorkSheet.ExtendedDescriptn
    Return String.Format(SatResourceProxy.ResStr("Physical Count #{0}"), _pcNo)
  End Function

  Public Function IconName() As String Implements velvatix.BO.IQueryWorkSheet.IconName
    Return "PC"
  End Function

  Public Function IsolatedFileName() As String Implements velvatix.BO.IQueryWorkSheet.IsolatedFileName
    Return "PCInquiry"
  End Function

  Public Function myCommands() As String() Implements velvatix.BO.IQueryWorkSheet.myCommands
    Dim Myactions() As String = {"Create", "Import", "Amend", "AmendDetails", "Approve", "CloseTrans", "|", _
                                 "Report", "Document"}
    Return Myactions
  End Function

  Public Function myFullName() As String Implements velvatix.BO.IQueryWorkSheet.myFullName
    Return Me.Gettype.tostring
  End Function

  ''' <summary>
  ''' Refuses to save a list loaded under a different business entity. The dirty lines are first
  ''' gathered into a separate list, and each is then saved and put back at its original index,
  ''' because Save returns a new instance. Returns how many lines were saved, or 0 when nothing
  ''' changed.
  ''' </summary>
  Public Function PostRevision(optional ByVal zPostOption As Boolean = false) As Object Implements velvatix.BO.IQueryWorkSheet.PostRevision
    If _DTB <> velvatixContext.CurrentBECode Then ExceptionThower.BusinessRuleStop("Transaction from database {0} can not be posted to databse {1}",_DTB,velvatixContext.CurrentBECode )
    Dim ALS As New PCList
    For Each _info As PC In Me
      If _info.IsDirty Then ALS.Add(_info)
    Next
    If ALS.Count = 0 Then Return 0
    For Each _info As PC In ALS
      _info._SITE = _SITE
      _info._DTB = _DTB
      Dim _idx As Integer = IndexOf(_info)
      Me(_idx) = _info.Save()
    Next
    Return ALS.Count
  End Function

  Public Sub UnlockAll() Implements velvatix.BO.IQueryWorkSheet.UnlockAll
  End Sub

  ''' <summary>
  ''' Names ending in .xls or .xlsx are read from the Excel range named "data"; any other file is
  ''' read as delimited text with a header row and trimmed values. Both paths hand the resulting
  ''' table to ReadDataTable.
  ''' </summary>
  Public Sub ReadDataFile(filename As String)
    If filename.MatchesRegExp(".xls$|.xlsx$", True) Then
      ReadDataFile_excel(filename)
    Else
      ReadDataFile_csv(filename)
    End If
  End Sub
  Private Sub ReadDataFile_csv(filename As String)
  	Using igp As New GenericParsing.GenericParserAdapter(filename)
      igp.FirstRowHasHeader = True
      igp.TrimResults = True
      Dim dt As System.Data.DataTable = igp.GetDataTable
      Me.ReadDataTable(dt)
    End Using
  End Sub
  Private Sub ReadDataFile_excel(filename As String)
    Dim er As ExcelReader = New ExcelReader(filename)
    Dim dt As DataTable = er.ReadExcelRange("data")
    Me.ReadDataTable(dt)
  End Sub
#End Region
End Class
End Namespace
