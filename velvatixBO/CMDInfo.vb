' Holds one read-only command definition loaded from a database row, and drives that command's
' parameter prompts, mail output, logging and audit trail. The constructor takes the id and
' sequence from the row's key fields and the access group from its LOOKUP column. It then
' decompresses PSM_DATA and parses it as one XML element, copying each attribute into a trimmed
' string field. Properties expose those strings raw or turn them into flags: status, report
' saving, multi-value parameters and refresh. AskParameterList, the SendMail methods and
' ParseAndMergeParams share one rule: values come from the part of the command text after "?",
' combined with a caller dictionary. Log writes compressed rows to velvatix_CMD_LOG, and
' GetAuditTrail reads them back.
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports FlexCel.XlsAdapter
Imports velvatix.BO.Mail
Imports velvatix.UsrMan

''' <summary>
''' Business information of one command row from the DB.
''' Readonly type, do not change properties of this class.
''' Recreate properties is require to make a change. 
''' 
''' Properties come from the script xml in velvatix_RFMSC.{PSM_DATA}
''' 
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class CMDInfo
  Inherits Csla.ReadOnlyBase(Of CMDInfo)
  Implements IComparable, IInfo

  ''' <summary>
  ''' Every field starts as an empty string. Objects made by the parameterless constructor, or whose
  ''' XML fails to parse, therefore expose empty strings rather than Nothing, and the String.Equals
  ''' calls in the flag properties cannot fail on a missing value.
  ''' </summary>
  Private _cmdId As String = String.Empty
  Private _cmdSequence As String = String.Empty
  Private _descriptn As String = String.Empty
  ''' <summary>
  ''' Comes from the row's LOOKUP column rather than from the XML, and is the value CanExecute
  ''' passes to the DAG access check.
  ''' </summary>
  Private _dag As String = String.Empty
  ''' <summary>
  ''' Raw status letter, read in two different ways: IsSuspended matches only "S", while Status also
  ''' turns "C" into 1.
  ''' </summary>
  Private _suspend As String = String.Empty
  Private _cmdGroup As String = String.Empty
  Private _cmdContext As String = String.Empty
  Private _callingPoint As String = String.Empty
  Private _notes As String = String.Empty
  Private _template As String = String.Empty
  Private _nameRange As String = String.Empty
  ''' <summary>
  ''' Any non-blank value makes SaveReport true. Its trimmed text is also ReportOutput, and
  ''' SendMail_DataTable writes a report file only when that text is exactly "Y".
  ''' </summary>
  Private _saveReport As String = String.Empty
  Private _confirmation As String = String.Empty
  Private _completeAck As String = String.Empty
  Private _errorAck As String = String.Empty
  Private _cmdText As String = String.Empty
  ''' <summary>
  ''' Parameter slots 1 to 10 each have prompt text, a lookup code and a regex pattern. An empty
  ''' prompt means the slot is not asked at all, in both NeedToAskUser and AskParameterList.
  ''' </summary>
  Private _p1 As String = String.Empty
  Private _lookupP1 As String = String.Empty
  Private _regexP1 As String = String.Empty
  Private _p2 As String = String.Empty
  Private _lookupP2 As String = String.Empty
  Private _regexP2 As String = String.Empty
  Private _p3 As String = String.Empty
  Private _lookupP3 As String = String.Empty
  Private _regexP3 As String = String.Empty
  Private _p4 As String = String.Empty
  Private _lookupP4 As String = String.Empty
  Private _regexP4 As String = String.Empty
  Private _p5 As String = String.Empty
  Private _lookupP5 As String = String.Empty
  Private _regexP5 As String = String.Empty
  Private _p6 As String = String.Empty
  Private _lookupP6 As String = String.Empty
  Private _regexP6 As String = String.Empty
  Private _p7 As String = String.Empty
  Private _lookupP7 As String = String.Empty
  Private _regexP7 As String = String.Empty
  Private _p8 As String = String.Empty
  Private _lookupP8 As String = String.Empty
  Private _regexP8 As String = String.Empty
  Private _p9 As String = String.Empty
  Private _lookupP9 As String = String.Empty
  Private _regexP9 As String = String.Empty
  Private _p10 As String = String.Empty
  Private _lookupP10 As String = String.Empty
  Private _regexP10 As String = String.Empty
  ''' <summary>
  ''' Multi-value markers, read as true only when the text equals "Y" in any case.
  ''' </summary>
  Private _p1MultiValue As String = String.Empty
  Private _p2MultiValue As String = String.Empty
  Private _p3MultiValue As String = String.Empty
  Private _p4MultiValue As String = String.Empty
  Private _p5MultiValue As String = String.Empty
  Private _p6MultiValue As String = String.Empty
  Private _p7MultiValue As String = String.Empty
  Private _p8MultiValue As String = String.Empty
  Private _p9MultiValue As String = String.Empty
  Private _p10MultiValue As String = String.Empty
  Private _dbConnection As String = String.Empty
  Private _refreshAfterRunning As String = String.Empty
  Private _mailProfile As String = String.Empty
  Private _buttonName As String = String.Empty
  ''' <summary>
  ''' Read by IconName, which falls back on the button name through Nz.
  ''' </summary>
  Private _iconName As String = String.Empty

#Region "Properties"

  Public ReadOnly Property CmdId As String
    Get
      Return _cmdId
    End Get
  End Property

  Public ReadOnly Property CmdSequence As String
    Get
      Return _cmdSequence
    End Get
  End Property

  Public ReadOnly Property Descriptn As String
    Get
      Return _descriptn
    End Get
  End Property

  Public ReadOnly Property Dag As String
    Get
      Return _dag
    End Get
  End Property

  ''' <summary>
  ''' Status of script, "S" = Suspended, "C" = Check later, other = Enable
  ''' </summary>
  ''' <remarks></remarks>
  Public ReadOnly Property Suspend As String
    Get
      Return _suspend
    End Get
  End Property

  Public ReadOnly Property CmdGroup As String
    Get
      Return _cmdGroup
    End Get
  End Property

  ''' <summary>
  ''' Condition to engine execute this script.
  ''' </summary>
  ''' <remarks></remarks>
  Public ReadOnly Property CmdContext As String
    Get
      Return _cmdContext
    End Get
  End Property

  Public ReadOnly Property CallingPoint As String
    Get
      Return _callingPoint
    End Get
  End Property

  Public ReadOnly Property IsSuspended As Boolean
    Get
      ' No trim is applied here, but the constructor already trims XML values, so " s " stored in
      ' the XML still counts as suspended.
      Return _suspend.Equals("S", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property Status As Byte
    Get
      ' Trim and upper-case before matching, so "s", " S" and "S" all give 2 and "c" gives 1. Any
      ' other text, including empty, gives 0. CanExecute compares this number with
      ' DBStatus.Active.
      Select Case _suspend.Trim.ToUpper
        Case "S"
          Return 2
        Case "C"
          Return 1
        Case Else
          Return 0
      End Select
    End Get
  End Property

  Public ReadOnly Property Notes As String
    Get
      Return _notes
    End Get
  End Property

  ''' <summary>
  ''' Template name without "CMD_" prefix 
  ''' </summary>
  ''' <remarks></remarks>
  Public ReadOnly Property Template As String
    Get
      Return _template
    End Get
  End Property

  Public ReadOnly Property NameRange As String
    Get
      Return _nameRange
    End Get
  End Property

  Public ReadOnly Property SaveReport As Boolean
    Get
      ' Any non-blank text counts as true, so a value of "N" also returns true here.
      Return _saveReport.Trim <> String.Empty
    End Get
  End Property

  Public ReadOnly Property ReportOutput As String
    Get
      Return _saveReport.Trim
    End Get
  End Property

  Public Function GetTemplateName() As String
    ' With no template, the localized message and the command Code go to
    ' ExceptionThower.BusinessRuleStop. Otherwise the stored name gets its prefix, so a template
    ' "SALES" gives "CMD_SALES".
    If String.IsNullOrEmpty(_template) Then
      ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Template is not defined for command {0}"), Code)
    End If
    Return String.Format("CMD_{0}", _template)
  End Function

  Public ReadOnly Property Confirmation As String
    Get
      Return _confirmation
    End Get
  End Property

  Public ReadOnly Property CompleteAck As String
    Get
      Return _completeAck
    End Get
  End Property

  Public ReadOnly Property ErrorAck As String
    Get
      Return _errorAck
    End Get
  End Property

  Public ReadOnly Property CmdText As String
    Get
      Return _cmdText
    End Get
  End Property

  Public Function NeedToAskUser() As Boolean
    ' Runs the same per-slot empty test that AskParameterList uses to add a prompt. It therefore
    ' returns true exactly when that list would have at least one entry.
    Return ((Not String.IsNullOrEmpty(_p1)) OrElse (Not String.IsNullOrEmpty(_p2)) OrElse (Not String.IsNullOrEmpty(_p3)) OrElse (Not String.IsNullOrEmpty(_p4)) OrElse (Not String.IsNullOrEmpty(_p5)) OrElse
      (Not String.IsNullOrEmpty(_p6)) OrElse (Not String.IsNullOrEmpty(_p7)) OrElse (Not String.IsNullOrEmpty(_p8)) OrElse (Not String.IsNullOrEmpty(_p9)) OrElse (Not String.IsNullOrEmpty(_p10)))
  End Function

  Public ReadOnly Property P1 As String
    Get
      Return _p1
    End Get
  End Property

  Public ReadOnly Property LookupP1 As String
    Get
      Return _lookupP1
    End Get
  End Property

  Public ReadOnly Property RegexP1 As String
    Get
      Return _regexP1
    End Get
  End Property

  Public ReadOnly Property P2 As String
    Get
      Return _p2
    End Get
  End Property

  Public ReadOnly Property LookupP2 As String
    Get
      Return _lookupP2
    End Get
  End Property

  Public ReadOnly Property RegexP2 As String
    Get
      Return _regexP2
    End Get
  End Property

  Public ReadOnly Property P3 As String
    Get
      Return _p3
    End Get
  End Property

  Public ReadOnly Property LookupP3 As String
    Get
      Return _lookupP3
    End Get
  End Property

  Public ReadOnly Property RegexP3 As String
    Get
      Return _regexP3
    End Get
  End Property

  Public ReadOnly Property P4 As String
    Get
      Return _p4
    End Get
  End Property

  Public ReadOnly Property LookupP4 As String
    Get
      Return _lookupP4
    End Get
  End Property

  Public ReadOnly Property RegexP4 As String
    Get
      Return _regexP4
    End Get
  End Property

  Public ReadOnly Property P5 As String
    Get
      Return _p5
    End Get
  End Property

  Public ReadOnly Property LookupP5 As String
    Get
      Return _lookupP5
    End Get
  End Property

  Public ReadOnly Property RegexP5 As String
    Get
      Return _regexP5
    End Get
  End Property

  Public ReadOnly Property P6 As String
    Get
      Return _p6
    End Get
  End Property

  Public ReadOnly Property LookupP6 As String
    Get
      Return _lookupP6
    End Get
  End Property

  Public ReadOnly Property RegexP6 As String
    Get
      Return _regexP6
    End Get
  End Property

  Public ReadOnly Property P7 As String
    Get
      Return _p7
    End Get
  End Property

  Public ReadOnly Property LookupP7 As String
    Get
      Return _lookupP7
    End Get
  End Property

  Public ReadOnly Property RegexP7 As String
    Get
      Return _regexP7
    End Get
  End Property

  Public ReadOnly Property P8 As String
    Get
      Return _p8
    End Get
  End Property

  Public ReadOnly Property LookupP8 As String
    Get
      Return _lookupP8
    End Get
  End Property

  Public ReadOnly Property RegexP8 As String
    Get
      Return _regexP8
    End Get
  End Property

  Public ReadOnly Property P9 As String
    Get
      Return _p9
    End Get
  End Property

  Public ReadOnly Property LookupP9 As String
    Get
      Return _lookupP9
    End Get
  End Property

  Public ReadOnly Property RegexP9 As String
    Get
      Return _regexP9
    End Get
  End Property

  Public ReadOnly Property P10 As String
    Get
      Return _p10
    End Get
  End Property

  Public ReadOnly Property LookupP10 As String
    Get
      Return _lookupP10
    End Get
  End Property

  Public ReadOnly Property RegexP10 As String
    Get
      Return _regexP10
    End Get
  End Property

  Public ReadOnly Property P1MultiValue As Boolean
    Get
      Return _p1MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P2MultiValue As Boolean
    Get
      Return _p2MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P3MultiValue As Boolean
    Get
      Return _p3MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P4MultiValue As Boolean
    Get
      Return _p4MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P5MultiValue As Boolean
    Get
      Return _p5MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P6MultiValue As Boolean
    Get
      Return _p6MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P7MultiValue As Boolean
    Get
      Return _p7MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P8MultiValue As Boolean
    Get
      Return _p8MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P9MultiValue As Boolean
    Get
      Return _p9MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property P10MultiValue As Boolean
    Get
      Return _p10MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property DbConnection As String
    Get
      Return _dbConnection
    End Get
  End Property

  ''' <summary>
  ''' If true, it will run scr again to refresh old parameters with another value in case start with "params" in the context, e.g : params($P1)-eq("1")
  ''' </summary>
  ''' <remarks></remarks>
  Public ReadOnly Property RefreshAfterRunning As Boolean
    Get
      ' A context that matches "^params" forces true whatever the stored flag says. An example is
      ' params($P1)-eq("1").
      If Me.CmdContext.MatchesRegExp("^params", True) Then Return True
      Return _refreshAfterRunning.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  Public ReadOnly Property MailProfile As String
    Get
      Return _mailProfile
    End Get
  End Property
#End Region

#Region "Friend sharing methods"

  ''' <summary>
  ''' The only route to the row-based private constructor.
  ''' </summary>
  Friend Shared Function GetCMDInfo(ByVal dr As velvatix_RFMSC) As CMDInfo
    Return New CMDInfo(dr)
  End Function

  ''' <summary>
  ''' A placeholder that carries only id and sequence. With every other field empty, it has Status
  ''' 0, no prompts, and no template or mail profile.
  ''' </summary>
  Friend Shared Function EmptyCMDInfo(Optional ByVal pCmdId As String = "", Optional ByVal pCmdSequence As String = "") As CMDInfo
    Dim _Creditor As New CMDInfo
    With _Creditor
      ._cmdId = pCmdId
      ._cmdSequence = pCmdSequence
    End With
    Return _Creditor
  End Function

  ''' <summary>
  ''' Marks the command text as "SQL", so MyCommand returns "SQL" for this object.
  ''' </summary>
  Public Shared Function GetSQLCMDInfo(ByVal pCmdId As String) As CMDInfo
    Dim _Creditor As New CMDInfo
    With _Creditor
      ._cmdId = pCmdId
      ._cmdText = "SQL"
    End With
    Return _Creditor
  End Function

  ''' <summary>
  ''' Used for dashboard commands: the dashboard code becomes the command id, and the caller's text
  ''' is kept as-is, with no XML behind it.
  ''' </summary>
  Public Shared Function GetDashboardCMDInfo(ByVal pDDB As String, ByVal pCmdText As String) As CMDInfo
    Dim _Creditor As New CMDInfo
    With _Creditor
      ._cmdId = pDDB
      ._cmdText = pCmdText
    End With
    Return _Creditor
  End Function

  Private Sub New(ByVal _row As velvatix_RFMSC)
    Dim _data As String
    ' Id and sequence are split out of KEY_FIELDS using the CMD class schema, not read from the
    ' XML. GetIdValue and CompareTo rely on these two values.
    Dim _key As String = _row.KEY_FIELDS.Trim
    _cmdId = ClassSchema(Of CMD).GetSubData("_cmdId", _key).Trim
    _cmdSequence = ClassSchema(Of CMD).GetSubData("_cmdSequence", _key).Trim
    _dag = _row.LOOKUP.Trim
    ' If decompression returns an empty string, parsing is skipped and every XML-backed field
    ' stays empty.
    _data = Compressor.Decompress(_row.PSM_DATA.Trim)
    If Not String.IsNullOrEmpty(_data) Then
      Try
        ' A missing attribute yields Nothing, and DNz replaces it with empty before the trim.
        ' Every attribute is trimmed here, which is why the comparisons with "Y" and "S" in the
        ' properties do not trim again.
        Dim xml As XElement = XElement.Parse(_data)
        _descriptn = DNz(xml.@_descriptn, String.Empty).Trim
        _suspend = DNz(xml.@_suspend, String.Empty).Trim
        _cmdContext = DNz(xml.@_cmdContext, String.Empty).Trim
        _confirmation = DNz(xml.@_confirmation, String.Empty).Trim
        _completeAck = DNz(xml.@_completeAck, String.Empty).Trim
        _errorAck = DNz(xml.@_errorAck, String.Empty).Trim
        _cmdText = DNz(xml.@_cmdText, String.Empty).Trim
        _template = DNz(xml.@_template, String.Empty).Trim
        _saveReport = DNz(xml.@_saveReport, String.Empty).Trim
        _nameRange = DNz(xml.@_nameRange, String.Empty).Trim
        _p1 = DNz(xml.@_p1, String.Empty).Trim
        _lookupP1 = DNz(xml.@_lookupP1, String.Empty).Trim
        _regexP1 = DNz(xml.@_regexP1, String.Empty).Trim
        _p2 = DNz(xml.@_p2, String.Empty).Trim
        _lookupP2 = DNz(xml.@_lookupP2, String.Empty).Trim
        _regexP2 = DNz(xml.@_regexP2, String.Empty).Trim
        _p3 = DNz(xml.@_p3, String.Empty).Trim
        _lookupP3 = DNz(xml.@_lookupP3, String.Empty).Trim
        _regexP3 = DNz(xml.@_regexP3, String.Empty).Trim
        _p4 = DNz(xml.@_p4, String.Empty).Trim
        _lookupP4 = DNz(xml.@_lookupP4, String.Empty).Trim
        _regexP4 = DNz(xml.@_regexP4, String.Empty).Trim
        _p5 = DNz(xml.@_p5, String.Empty).Trim
        _lookupP5 = DNz(xml.@_lookupP5, String.Empty).Trim
        _regexP5 = DNz(xml.@_regexP5, String.Empty).Trim
        _p6 = DNz(xml.@_p6, String.Empty).Trim
        _lookupP6 = DNz(xml.@_lookupP6, String.Empty).Trim
        _regexP6 = DNz(xml.@_regexP6, String.Empty).Trim
        _p7 = DNz(xml.@_p7, String.Empty).Trim
        _lookupP7 = DNz(xml.@_lookupP7, String.Empty).Trim
        _regexP7 = DNz(xml.@_regexP7, String.Empty).Trim
        _p8 = DNz(xml.@_p8, String.Empty).Trim
        _lookupP8 = DNz(xml.@_lookupP8, String.Empty).Trim
        _regexP8 = DNz(xml.@_regexP8, String.Empty).Trim
        _p9 = DNz(xml.@_p9, String.Empty).Trim
        _lookupP9 = DNz(xml.@_lookupP9, String.Empty).Trim
        _regexP9 = DNz(xml.@_regexP9, String.Empty).Trim
        _p10 = DNz(xml.@_p10, String.Empty).Trim
        _lookupP10 = DNz(xml.@_lookupP10, String.Empty).Trim
        _regexP10 = DNz(xml.@_regexP10, String.Empty).Trim
        _p1MultiValue = DNz(xml.@_p1MultiValue, String.Empty).Trim
        _p2MultiValue = DNz(xml.@_p2MultiValue, String.Empty).Trim
        _p3MultiValue = DNz(xml.@_p3MultiValue, String.Empty).Trim
        _p4MultiValue = DNz(xml.@_p4MultiValue, String.Empty).Trim
        _p5MultiValue = DNz(xml.@_p5MultiValue, String.Empty).Trim
        _p6MultiValue = DNz(xml.@_p6MultiValue, String.Empty).Trim
        _p7MultiValue = DNz(xml.@_p7MultiValue, String.Empty).Trim
        _p8MultiValue = DNz(xml.@_p8MultiValue, String.Empty).Trim
        _p9MultiValue = DNz(xml.@_p9MultiValue, String.Empty).Trim
        _p10MultiValue = DNz(xml.@_p10MultiValue, String.Empty).Trim
        _refreshAfterRunning = DNz(xml.@_refreshAfterRunning, String.Empty).Trim
        _dbConnection = DNz(xml.@_dbConnection, String.Empty).Trim
        _callingPoint = DNz(xml.@_callingPoint, String.Empty).Trim
        _notes = DNz(xml.@_notes, String.Empty).Trim
        _cmdGroup = DNz(xml.@_cmdGroup, String.Empty).Trim
        _mailProfile = DNz(xml.@_mailProfile, String.Empty).Trim
        _buttonName = DNz(xml.@_buttonName, String.Empty).Trim
        _iconName = DNz(xml.@_iconName, String.Empty).Trim
      Catch ex As Exception
        TextLogger.Log("Cannot parse script from DB")
        TextLogger.Log(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Used by the shared factory methods, which fill only the fields they need.
  ''' </summary>
  Private Sub New()
  End Sub

#End Region

  Protected Overrides Function GetIdValue() As Object
    ' Identity in the form "id:sequence", for example "C01:2". CompareTo parses the same format
    ' back.
    Return String.Format("{0}:{1}", _cmdId.Trim, _cmdSequence.Trim)
  End Function

  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
    ' The regex takes the text before the first colon plus each piece after a colon. For "C01:2"
    ' it yields "C01" and "2", and only the first two matches are used.
    Dim lookup = Regex.Matches(IDObject.ToString, "(?<=[\:])[^\:]*|^[^\:]*")
    Dim _cmd = lookup(0).Value.Trim
    Dim _seq = lookup(1).Value.Trim
    ' Compares id first, then sequence, with VB string operators on the text. A sequence of "10"
    ' therefore sorts before "9".
    If _cmdId.Trim < _cmd Then Return -1
    If _cmdId.Trim > _cmd Then Return 1
    If _cmdSequence.Trim < _seq Then Return -1
    If _cmdSequence.Trim > _seq Then Return 1
    Return 0
  End Function

  ''' <summary>
  ''' Code maps to the command id and LookUp to the sequence for the IInfo interface.
  ''' GetTemplateName puts Code into its error message.
  ''' </summary>
  Public ReadOnly Property Code As String Implements IInfo.Code
    Get
      Return _cmdId
    End Get
  End Property

  Public ReadOnly Property LookUp As String Implements IInfo.LookUp
    Get
      Return _cmdSequence
    End Get
  End Property

  Public ReadOnly Property Description As String Implements IInfo.Description
    Get
      Return _descriptn
    End Get
  End Property

  Public Sub InvalidateCache()
    ' Delegates to CMDInfoList's shared InvalidateCache; no state of this instance is touched.
    CMDInfoList.InvalidateCache()
  End Sub

#Region "Rules & Methods"
  Public ReadOnly Property ButtonName As String
    Get
      Return _buttonName
    End Get
  End Property

  Public ReadOnly Property IconName As String
    Get
      Return Nz(_iconName, _buttonName)
    End Get
  End Property


  ''' <summary>
  ''' Check if visible in DashBoard/CMD execution Menu or not
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CanExecute() As Boolean
    ' Hidden when the status is not DBStatus.Active, or when the current user cannot access the
    ' access group read from the row's LOOKUP column.
    If Me.Status <> DBStatus.Active OrElse Not velvatix.UsrMan.DAG.CanAccess(Me.Dag) Then Return False
    Return True
  End Function

  Public Function MyCommand() As String
    Dim Result = Regex.Match(_cmdText, "[^\?]+").Value
    Return Result.Replace("lanletec://", String.Empty)
  End Function

  Public Shared Function CanRunScript() As Boolean
    ' A single permission shared by all commands, named from the CMD type's full name plus
    ' ".RunScript". It does not depend on any instance.
    Return Permission.isPermited(String.Format("{0}.{1}", GetType(CMD), "RunScript"))
  End Function

#End Region

  Private Shared Function SqlText(ByVal value As String) As String
    ' Doubles single quotes so that values fit inside the quoted SQL literals built in Log and
    ' GetAuditTrail. Nothing becomes an empty string.
    If value Is Nothing Then Return String.Empty
    Return value.Replace("'", "''")
  End Function

  Public Sub Log(ByVal logdata As String)
    Try
      ' The payload is stored compressed, and GetAuditTrail decompresses it only in debug mode.
      logdata = Compressor.Compress(logdata)
      ' The XML literal's Value gives the SQL text with the embedded expressions filled in. Id,
      ' description and connection go through FitRight with widths 10, 50 and 50. The local time
      ' is written as text in yyyy-MM-dd HH:mm:ss form, and the N prefixes mark Unicode literals.
      Dim _sql = <script>
        INSERT INTO velvatix_CMD_LOG (DTB, OPERATOR, TIME_STAMP, WORK_STATION, CMD_ID, CMD_NAME, CMD_CONTEXT, CMD_CONNECTION, CMD_TEXT, CMD_DATA)
                                 VALUES
                                 ('<%= SqlText(CurrentBECode()) %>', N'<%= SqlText(CurrentUserCode()) %>', '<%= String.Format("{0:yyyy-MM-dd HH:mm:ss}", Now) %>', N'<%= SqlText(My.Computer.Name) %>', '<%= SqlText(_cmdId.FitRight(10, " "c)) %>', N'<%= SqlText(_descriptn.FitRight(50, " "c)) %>', '<%= SqlText(_cmdContext) %>', '<%= SqlText(_dbConnection.FitRight(50, " "c)) %>', N'<%= SqlText(_cmdText) %>', '<%= SqlText(logdata) %>')
                     </script>.Value.Trim
      SQLCommander.RunInsertUpdate(_sql, "", 0)
    Catch ex As Exception
      TextLogger.Log(ex)
    End Try
  End Sub


  ''' <summary>
  ''' Builds one prompt for each non-empty slot, always in order P1 to P10. Presets come from the
  ''' merged parameters, and an upper-case key wins over a lower-case one. For example, with P1 and
  ''' P2 prompts and CmdText "run?P2=5", two prompts come back and only P2 has the preset "5".
  ''' </summary>
  Public Function AskParameterList(ByVal pdic As Dictionary(Of String, String)) As List(Of LookupEditInfo)
    Dim pvs As Dictionary(Of String, String) = ParseAndMergeParams(pdic)

    Dim result As New List(Of LookupEditInfo)
    If Not String.IsNullOrEmpty(Me.P1) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P1" : .Description = Me.P1 : .LookupCode = Me.LookupP1 : .IsMultivalue = Me.P1MultiValue : .RegexPattern = Me.RegexP1
        ' Only the exact "P1" and "p1" spellings are looked up. With neither key present,
        ' PresetValue keeps whatever LookupEditInfo starts with.
        If pvs.ContainsKey("P1") Then
          .PresetValue = pvs("P1")
        ElseIf pvs.ContainsKey("p1") Then
          .PresetValue = pvs("p1")
        End If
      End With
      result.Add(ptr)
    End If
    If Not String.IsNullOrEmpty(Me.P2) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P2" : .Description = Me.P2 : .LookupCode = Me.LookupP2 : .IsMultivalue = Me.P2MultiValue : .RegexPattern = Me.RegexP2
        If pvs.ContainsKey("P2") Then
          .PresetValue = pvs("P2")
        ElseIf pvs.ContainsKey("p2") Then
          .PresetValue = pvs("p2")
        End If
      End With
      result.Add(ptr)
    End If
    If Not String.IsNullOrEmpty(Me.P3) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P3" : .Description = Me.P3 : .LookupCode = Me.LookupP3 : .IsMultivalue = Me.P3MultiValue : .RegexPattern = Me.RegexP3
        If pvs.ContainsKey("P3") Then
          .PresetValue = pvs("P3")
        ElseIf pvs.ContainsKey("p3") Then
          .PresetValue = pvs("p3")
        End If
      End With
      result.Add(ptr)
    End If
    If Not String.IsNullOrEmpty(Me.P4) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P4" : .Description = Me.P4 : .LookupCode = Me.LookupP4 : .IsMultivalue = Me.P4MultiValue : .RegexPattern = Me.RegexP4
        If pvs.ContainsKey("P4") Then
          .PresetValue = pvs("P4")
        ElseIf pvs.ContainsKey("p4") Then
          .PresetValue = pvs("p4")
        End If
      End With
      result.Add(ptr)
    End If
    If Not String.IsNullOrEmpty(Me.P5) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P5" : .Description = Me.P5 : .LookupCode = Me.LookupP5 : .IsMultivalue = Me.P5MultiValue : .RegexPattern = Me.RegexP5
        If pvs.ContainsKey("P5") Then
          .PresetValue = pvs("P5")
        ElseIf pvs.ContainsKey("p5") Then
          .PresetValue = pvs("p5")
        End If
      End With
      result.Add(ptr)
    End If
    If Not String.IsNullOrEmpty(Me.P6) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P6" : .Description = Me.P6 : .LookupCode = Me.LookupP6 : .IsMultivalue = Me.P6MultiValue : .RegexPattern = Me.RegexP6
        If pvs.ContainsKey("P6") Then
          .PresetValue = pvs("P6")
        ElseIf pvs.ContainsKey("p6") Then
          .PresetValue = pvs("p6")
        End If
      End With
      result.Add(ptr)
    End If
    If Not String.IsNullOrEmpty(Me.P7) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P7" : .Description = Me.P7 : .LookupCode = Me.LookupP7 : .IsMultivalue = Me.P7MultiValue : .RegexPattern = Me.RegexP7
        If pvs.ContainsKey("P7") Then
          .PresetValue = pvs("P7")
        ElseIf pvs.ContainsKey("p7") Then
          .PresetValue = pvs("p7")
        End If
      End With
      result.Add(ptr)
    End If
    If Not String.IsNullOrEmpty(Me.P8) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P8" : .Description = Me.P8 : .LookupCode = Me.LookupP8 : .IsMultivalue = Me.P8MultiValue : .RegexPattern = Me.RegexP8
        If pvs.ContainsKey("P8") Then
          .PresetValue = pvs("P8")
        ElseIf pvs.ContainsKey("p8") Then
          .PresetValue = pvs("p8")
        End If
      End With
      result.Add(ptr)
    End If
    If Not String.IsNullOrEmpty(Me.P9) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P9" : .Description = Me.P9 : .LookupCode = Me.LookupP9 : .IsMultivalue = Me.P9MultiValue : .RegexPattern = Me.RegexP9
        If pvs.ContainsKey("P9") Then
          .PresetValue = pvs("P9")
        ElseIf pvs.ContainsKey("p9") Then
          .PresetValue = pvs("p9")
        End If
      End With
      result.Add(ptr)
    End If
    ' The two-digit slot uses the keys "P10" and "p10", following the same preference as the other
    ' slots.
    If Not String.IsNullOrEmpty(Me.P10) Then
      Dim ptr As New LookupEditInfo
      With ptr
        .Id = "P10" : .Description = Me.P10 : .LookupCode = Me.LookupP10 : .IsMultivalue = Me.P10MultiValue : .RegexPattern = Me.RegexP10
        If pvs.ContainsKey("P10") Then
          .PresetValue = pvs("P10")
        ElseIf pvs.ContainsKey("p10") Then
          .PresetValue = pvs("p10")
        End If
      End With
      result.Add(ptr)
    End If
    Return result
  End Function

  ' Replace key with data from pdic then extract name - value pairs from the right of the ?
  Public Function ParseAndMergeParams(Optional ByVal DecorateByDic As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, String)
    ' Placeholders in the command text are filled from the dictionary first. The regex then keeps
    ' everything after the first "?": "cmd?P1=a&P2=b" becomes "P1=a&P2=b". With no "?", nothing is
    ' split, and the result comes only from merging in the caller dictionary.
    Dim result = Me.CmdText.DecorateWithDictionary(DecorateByDic, False, "")
    result = Regex.Match(result, "(?<=\?).+$").Value
    Return result.SplitToParaDic(True).Merge(DecorateByDic, False)
  End Function

  ' no processing or merge
  Public Function ParseParams(Optional ByVal DecorateByDic As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, String)
    ' Unlike ParseAndMergeParams, the text before "?" is split as well, and the caller dictionary
    ' is not merged in.
    Dim result = Me.CmdText.DecorateWithDictionary(DecorateByDic, False, "")
    Return result.SplitToParaDic(True)
  End Function

  Public Sub SendMail(ByVal userEntries As Dictionary(Of String, String), ByVal data As Object)
    Try
      ' Sends nothing unless a mail profile is set and found in MCDInfoList. Any exception is
      ' logged, not thrown.
      If Not String.IsNullOrEmpty(MailProfile) Then
        Dim mcd As MCDInfo = Nothing
        If MCDInfoList.ContainsCode(MailProfile, mcd) Then
          ' merge data with userEntries
          Dim datadic = BOFactory.Obj2Dictionary(data)
          ' User entries are added only for keys the data object lacks, so the object's own values
          ' win when a key appears in both.
          For Each kv In userEntries
            If Not datadic.ContainsKey(kv.Key) Then datadic.Add(kv.Key, kv.Value)
          Next
          mcd.Run(datadic, False)
        End If
      End If
    Catch ex As Exception
      TextLogger.Log(ex)
    End Try

  End Sub

  Public Sub SendMail_List(ByVal userEntries As Dictionary(Of String, String), ByVal pList As List(Of Object))
    ' Gated like SendMail_DataTable: the command text starts with "Mail" or a mail profile is set.
    ' The table's schema name comes from the type of the first list item. A null or empty list
    ' gives an empty table.
    If CmdText.StartsWith("Mail", StringComparison.OrdinalIgnoreCase) OrElse Not String.IsNullOrEmpty(MailProfile) Then
      Dim dtable As DataTable = Nothing
      If pList IsNot Nothing AndAlso pList.Count > 0 Then
        Dim clsName As String = pList(0).GetType.ToClassSchemaName.Leaf
        dtable = List2Table.CreateTable(pList, clsName)
      Else
        dtable = New DataTable()
      End If
      SendMail_DataTable(userEntries, dtable)
    End If

  End Sub

  Public Sub SendMail_DataTable(ByVal userEntries As Dictionary(Of String, String), ByVal data As DataTable)
    If CmdText.StartsWith("Mail", StringComparison.OrdinalIgnoreCase) OrElse Not String.IsNullOrEmpty(MailProfile) Then
      ' Mail data starts as the command-text parameters merged with the user entries. A missing
      ' table is replaced by an empty one named "dummy", so the report and mail steps always get a
      ' table.
      Dim MailData As Dictionary(Of String, String) = ParseAndMergeParams(userEntries)
      If data Is Nothing Then data = New DataTable("dummy")
      '************************************************************  Add Report file and name range to mail attachment
      If Not String.IsNullOrEmpty(Me.Template) Then
        Dim xf As XlsFile = Nothing
        Dim datalist As New List(Of DataTable)
        datalist.Add(data)
        FlexelReporter.CreateReportInMemory(xf, datalist, GetTemplateName, userEntries)
        If ReportOutput = "Y" Then
          xf.AllowOverwritingFiles = True
          xf.Save(FlexcelRepository.GetReportFileName(Me.GetTemplateName, False))
        End If
        ' Add report name range into mail data 
        Dim PSADict = xf.GetSingleNameRange2Dic
        ' When the configured range exists in the workbook, its contents replace the input table
        ' as the data sent with the mail.
        If Not String.IsNullOrEmpty(Me.NameRange) AndAlso xf.GetNames.Contains(Me.NameRange) Then
          Dim xlsReader = New ExcelReader(xf)
          data = xlsReader.ReadExcelRange(Me.NameRange)
        End If
        ' merge with name range to mail data (dictionary)
        For Each kv As KeyValuePair(Of String, String) In PSADict
          ' keep original mail data in case key name dupplicate
          If Not MailData.ContainsKey(kv.Key) Then MailData.Add(kv.Key, kv.Value)
        Next
      End If
      '************************************************************  End Add Report file and name range to mail attachment
      Dim mcd As MCDInfo = Nothing
      ' The mail profile is tried first. Failing that, a "type" entry in the mail data is taken as
      ' a profile code. If neither is found, nothing is sent and no error is raised.
      If MCDInfoList.ContainsCode(MailProfile, mcd) Then
        mcd.Run(MailData, data)
      ElseIf MailData.ContainsKey("type") Then
        If MCDInfoList.ContainsCode(MailData("type"), mcd) Then mcd.Run(MailData, data)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns every log row for this command id under the current BE code, in a table named
  ''' "CmdAuditTrail".
  ''' </summary>
  Public Function GetAuditTrail() As DataTable
    ' velvatix_CMD_LOG
    Dim _sql = <script>
                         SELECT * FROM velvatix_CMD_LOG WHERE DTB='<%= SqlText(CurrentBECode()) %>' AND CMD_ID='<%= SqlText(_cmdId) %>'
                     </script>.Value.Trim
    Dim _result = SQLCommander.Extract(_sql, "", 0)
    ' CMD_DATA is decompressed in place only in debug mode, and only for values the Compressor
    ' recognizes as compressed. In normal mode the column stays compressed.
    If velvatix.Helper.Context.velvatixContext.DebugMode Then
      For Each r As DataRow In _result.Rows
        Dim _content As String = r("CMD_DATA").ToString
        If Compressor.IsCompressedString(_content) Then r("CMD_DATA") = Compressor.Decompress(_content)
      Next
    End If
    _result.TableName = "CmdAuditTrail"
    Return _result
  End Function

End Class
