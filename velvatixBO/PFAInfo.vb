''' <summary>
''' Holds one action row for a PBF code, built from a SafeDataReader row by GetPFAInfo or as a blank
''' by EmptyPFAInfo, and identified by the PBF code and action code joined with a colon, a form that
''' CompareTo splits apart again. MyCommand, MyArgs and MyParams each take apart the ButtonCmd
''' string on its own. The five flag values drive work on one row of the form data table, whose name
''' is suffixed with the current BE code: CheckIfAlreadyProcessed tests whether any non-empty flag
''' already matches the row, MarkingPFD writes or counts up each flag and may call LockPFD, and
''' CloseAfterProcessing reads the same flags to decide whether processing ends. The confirmation
''' text and the follow-up action code come only from XML in the IMG column, and GetFollowUpAction
''' looks that code up in PFAInfoList under the same PBF code.
''' </summary>
<Serializable()> _
Public Class PFAInfo
  Inherits Csla.ReadOnlyBase(Of PFAInfo)
  Implements System.IComparable, velvatix.Helper.IInfo, velvatix.Helper.IInfoStatus


#Region "  Props and Vars  "

  ''' <summary>
  ''' Used as a regular expression by CloseAfterProcessing: it matches values that start with P, C,
  ''' Y or L, or that contain a plus sign anywhere. For example "P" and "+" match, while "3" and "X"
  ''' do not.
  ''' </summary>
  Public Const _specialFlags As String = "^P|^C|^Y|^L|\+"

  Private _pbfCode As String = String.Empty
  Private _actionCode As String = String.Empty
  Private _descriptn As String = String.Empty
  Private _buttonName As String = String.Empty
  Private _visibleIn As String = String.Empty
  Private _buttonCmd As String = String.Empty
  Private _suspend As String = String.Empty
  Private _permissionId As String = String.Empty
  Private _dag As String = String.Empty 'Implementare DAG
  ''' <summary>
  ''' Each flag value is what MarkingPFD writes into the FLAGn column of the same number and what
  ''' ExistsFlag looks for there. An empty flag means the column is neither checked nor touched, and
  ''' "+" makes the column a counter.
  ''' </summary>
  Private _flag1 As String = String.Empty
  Private _flag2 As String = String.Empty
  Private _flag3 As String = String.Empty
  Private _flag4 As String = String.Empty
  Private _flag5 As String = String.Empty
  ''' <summary>
  ''' This field and _followUpAction are filled only from attributes in the IMG column's XML, so
  ''' they stay empty when that column is blank or fails to parse.
  ''' </summary>
  Private _confirmation As String = String.Empty
  Private _followUpAction As String = String.Empty

  Public ReadOnly Property PbfCode() As String
    Get
      Return _pbfCode
    End Get
  End Property
  Public ReadOnly Property ActionCode() As String
    Get
      Return _actionCode
    End Get
  End Property
  Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
    Get
      Return _descriptn
    End Get
  End Property
  Public ReadOnly Property VisibleIn() As String
    Get
      Return _visibleIn
    End Get
  End Property
  Public ReadOnly Property ButtonCmd() As String
    Get
      Return _buttonCmd
    End Get
  End Property
  Public ReadOnly Property Suspend() As String
    Get
      Return _suspend
    End Get
  End Property
  ''' <summary>
  ''' Maps the suspend code to a numeric status after trimming and upper-casing it, so " s " gives 2
  ''' and "c" gives 1. Any other value, empty included, gives 0.
  ''' </summary>
  Public ReadOnly Property Status() As Byte Implements velvatix.Helper.IInfoStatus.Status
    Get
      Select Case _suspend.Trim().ToUpper
        Case "S" : Return 2
        Case "C" : Return 1
        Case Else : Return 0
      End Select
    End Get
  End Property
  Public ReadOnly Property PermissionId() As String
    Get
      Return _permissionId
    End Get
  End Property
  Public ReadOnly Property Dag() As String
    Get
      Return _dag
    End Get
  End Property
  Public ReadOnly Property Flag1() As String
    Get
      Return _flag1
    End Get
  End Property
  Public ReadOnly Property Flag2() As String
    Get
      Return _flag2
    End Get
  End Property
  Public ReadOnly Property Flag3() As String
    Get
      Return _flag3
    End Get
  End Property
  Public ReadOnly Property Flag4() As String
    Get
      Return _flag4
    End Get
  End Property
  Public ReadOnly Property Flag5() As String
    Get
      Return _flag5
    End Get
  End Property

  ''' <summary>
  ''' Returned trimmed, so a confirmation made only of spaces counts as none in NeedConfirmation.
  ''' </summary>
  Public ReadOnly Property Confirmation() As String
    Get
      Return _confirmation.Trim
    End Get
  End Property

  Public ReadOnly Property NeedConfirmation() As Boolean
    Get
      Return Not String.IsNullOrEmpty(Confirmation)
    End Get
  End Property

  Public ReadOnly Property FollowUpAction() As String
    Get
      Return _followUpAction
    End Get
  End Property
#End Region '  Props and Vars  

#Region " Business Methods "
  ''' <summary>
  ''' Builds the identity as trimmed PBF code, a colon, then trimmed action code: "A1 " and "X" give
  ''' "A1:X". CompareTo expects its argument's ToString in this same form.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return String.Format("{0}:{1}", _pbfCode.Trim(), _actionCode.Trim())
  End Function

  ''' <summary>
  ''' Splits the argument's text with a regex whose first match is the text before the first colon
  ''' and whose later matches are the text after each colon, so "A1:X" gives "A1" and "X". It then
  ''' orders by PBF code and breaks ties by action code, using the VB string comparison operators.
  ''' The text must contain at least one colon, or there is no second match to read.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim recPk As String = IDObject.ToString

    With System.Text.RegularExpressions.Regex.Matches(recPk, "(?<=[\:])[^\:]*|^[^\:]*")

      Dim pkPBF_Code As String = .Item(0).Value.Trim
      Dim pkACTION_Code As String = .Item(1).Value.Trim

      If _pbfCode.Trim < pkPBF_Code Then Return -1
      If _pbfCode.Trim > pkPBF_Code Then Return 1

      If _actionCode.Trim < pkACTION_Code Then Return -1
      If _actionCode.Trim > pkACTION_Code Then Return 1

    End With

    Return 0


  End Function

  ''' <summary>
  ''' Through IInfo, Code carries the action code and LookUp carries the PBF code.
  ''' </summary>
  Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
    Get
      Return _actionCode
    End Get
  End Property
  Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
    Get
      Return _pbfCode
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Although this is an instance method, it only calls the shared PFAInfoList.InvalidateCache.
  ''' </summary>
  Public Sub InvalidateCache()
    PFAInfoList.InvalidateCache()
  End Sub

  ''' <summary>
  ''' Drops everything up to and including the first '?' in ButtonCmd, then splits the rest on
  ''' '&amp;'. Each piece that holds an '=' gives a trimmed key and value. Without a '?', the whole
  ''' command is parsed this way.
  ''' </summary>
  Public Function MyParams() As Dictionary(Of String, String)

    Dim pzParams As New Dictionary(Of String, String)

    Dim parsPurgedActClass As String = Text.RegularExpressions.Regex.Replace(ButtonCmd, "^[^\?]+\?", String.Empty)

    For Each parElement As String In parsPurgedActClass.Split("&"c)

      If Not parElement.Contains("=") Then Continue For

      ' The key is the first run of characters that are not '='. The value runs from just after
      ' the first '=' to the end, so "a=b=c" gives key "a" and value "b=c", and "a=" gives an
      ' empty value.
      Dim key As String = System.Text.RegularExpressions.Regex.Match(parElement, "[^\=]+").Value.Trim
      Dim val As String = System.Text.RegularExpressions.Regex.Match(parElement, "(?<=\=).+").Value.Trim
      ' Keys that trim to empty are skipped, and for a repeated key the first occurrence wins.
      If Not String.IsNullOrEmpty(key) AndAlso Not pzParams.ContainsKey(key) Then pzParams.Add(key, val)

    Next

    If Not pzParams.ContainsKey(String.Empty) AndAlso pzParams.Count > 0 Then pzParams.Add(String.Empty, pzParams.Values(0))

    Return pzParams

  End Function

  Public Function MyCommand() As String
    Dim result As String
    'Return lanletec://XXXXXXXX?
    result = System.Text.RegularExpressions.Regex.Match(ButtonCmd, "(?<=lanletec\:\/\/)[^\?\=\&]+", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Value
    Return result
  End Function

  ''' <summary>
  ''' Returns everything after the first '?' up to the end of the line, or an empty string when
  ''' there is no '?' or nothing follows it.
  ''' </summary>
  Public Function MyArgs() As String
    Dim result As String
    result = System.Text.RegularExpressions.Regex.Match(ButtonCmd, "(?<=\?).+").Value
    Return result
  End Function

#Region " Factory Methods "

  Friend Shared Function GetPFAInfo(ByVal dr As Csla.Data.SafeDataReader) As PFAInfo
    Return New PFAInfo(dr)
  End Function

  ''' <summary>
  ''' All other fields stay empty, so the result has Status 0, no confirmation and no flags, and
  ''' MarkingPFD on it writes nothing.
  ''' </summary>
  Friend Shared Function EmptyPFAInfo(Optional ByVal pPbfCode As String = "", Optional ByVal pActionCode As String = "") As PFAInfo
    Return New PFAInfo With {._pbfCode = pPbfCode, ._actionCode = pActionCode}
  End Function

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Every column is TrimEnd'ed on load. VisibleIn has no column of its own and is derived from
  ''' BUTTON_NAME.
  ''' </summary>
  Private Sub New(ByVal dr As Csla.Data.SafeDataReader)

    _pbfCode = dr.GetString("PBF_CODE").TrimEnd
    _actionCode = dr.GetString("ACTION_CODE").TrimEnd
    _descriptn = dr.GetString("DESCRIPTN").TrimEnd
    _buttonName = dr.GetString("BUTTON_NAME").TrimEnd
    _visibleIn = _buttonName.FitRight(1, " "c).Trim
    _buttonCmd = dr.GetString("BUTTON_CMD").TrimEnd
    _suspend = dr.GetString("SUSPEND").TrimEnd
    _permissionId = dr.GetString("PERMISSION_ID").TrimEnd
    _dag = dr.GetString("DAG").TrimEnd
    _flag1 = dr.GetString("FLAG1").TrimEnd
    _flag2 = dr.GetString("FLAG2").TrimEnd
    _flag3 = dr.GetString("FLAG3").TrimEnd
    _flag4 = dr.GetString("FLAG4").TrimEnd
    _flag5 = dr.GetString("FLAG5").TrimEnd

    ' IMG is parsed as XML only when it is non-empty, and the two values are read as attributes of
    ' the root element. Any parse failure is swallowed, which leaves both fields empty.
    With dr.GetString("IMG").TrimEnd

      If Not String.IsNullOrEmpty(.ToString) Then
        Try
          With XElement.Parse(.ToString)
            _confirmation = velvatix.Helper.StrUtilities.DNz(.@_confirmation, String.Empty)
            _followUpAction = velvatix.Helper.StrUtilities.DNz(.@_followUpAction, String.Empty)
          End With
        Catch ex As Exception
        End Try
      End If

    End With

  End Sub

  Private Sub New()
    ' require use of factory method 
  End Sub

#End Region

  ''' <summary>
  ''' Checks flags 1 to 5 in order, and each non-empty flag whose value is already stored in the row
  ''' calls BusinessRuleStop with the form id and the flag number. A "+" flag is compared literally,
  ''' so it only matches once MarkingPFD has counted that column up to "+".
  ''' </summary>
  Public Sub CheckIfAlreadyProcessed(ByVal dataId As Integer)

    If ExistsFlag(dataId, 1, Flag1) Then
      '=================================================================================================================
      velvatix.Helper.ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("Form {0} has been marked as processed (flag{1})"), dataId, 1)
      '=================================================================================================================
    End If
    If ExistsFlag(dataId, 2, Flag2) Then
      '=================================================================================================================
      velvatix.Helper.ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("Form {0} has been marked as processed (flag{1})"), dataId, 2)
      '=================================================================================================================
    End If
    If ExistsFlag(dataId, 3, Flag3) Then
      '=================================================================================================================
      velvatix.Helper.ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("Form {0} has been marked as processed (flag{1})"), dataId, 3)
      '=================================================================================================================
    End If
    If ExistsFlag(dataId, 4, Flag4) Then
      '=================================================================================================================
      velvatix.Helper.ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("Form {0} has been marked as processed (flag{1})"), dataId, 4)
      '=================================================================================================================
    End If
    If ExistsFlag(dataId, 5, Flag5) Then
      '=================================================================================================================
      velvatix.Helper.ExceptionThower.BusinessRuleStop(velvatix.Helper.SatResourceProxy.ResStr("Form {0} has been marked as processed (flag{1})"), dataId, 5)
      '=================================================================================================================
    End If

  End Sub

  ''' <summary>
  ''' Returns False for an empty flag without querying at all. Otherwise it counts the rows whose
  ''' FORM_DATA_ID and FLAGn equal the given value, with single quotes doubled inside the literal.
  ''' </summary>
  Private Shared Function ExistsFlag(ByVal pPfdId As Integer, ByVal FlagNo As Integer, ByVal FlagValue As String) As Boolean

    If String.IsNullOrEmpty(FlagValue) Then Return False

    Dim xScript As XElement
    Dim Sql As String

    xScript = <script>
                         SELECT COUNT(*) FROM velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> WHERE FORM_DATA_ID=<%= pPfdId %> AND FLAG<%= FlagNo %>='<%= FlagValue.Replace("'", "''") %>'
                      </script>
    ' The text of the XML literal includes the surrounding line breaks and indentation, so it is
    ' trimmed before being used as SQL.
    Sql = xScript.Value.Trim

    Return (SQLCommander.GetScalarInteger(Sql, "") > 0)

  End Function

  ''' <summary>
  ''' Handles the five flags one after another in the same way, then locks the row if any flag is
  ''' exactly "L".
  ''' </summary>
  Public Sub MarkingPFD(ByVal dataId As Integer)

    Dim ReadSql As String
    Dim WriteSql As String

    ' A "+" flag turns the column into a counter: the current value is read and, unless it is
    ' already "+", it is raised by one, with anything above 9 stored as "+". For example "3"
    ' becomes "4", and "9" becomes 10, which is stored as "+" and never changes after that.
    If _flag1 = "+" Then
      Dim tmpRes As String
      Dim resInt As Integer
      Dim xScript As XElement

      xScript = <Script>SELECT FLAG1 FROM velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> WHERE FORM_DATA_ID=<%= dataId %></Script>
      ReadSql = xScript.Value.Trim
      tmpRes = SQLCommander.GetScalarString(ReadSql, "")
      If Not tmpRes = "+" Then
        resInt = tmpRes.ToInteger() + 1

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG1='<%= If(resInt > 9, "+", resInt.ToString) %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        ReadSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(ReadSql, "", 0)

      End If
    Else

      ' Any other non-empty flag is written into the column literally, overwriting the column's
      ' current value.
      If Not String.IsNullOrEmpty(_flag1) Then
        Dim xScript As XElement

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG1='<%= _flag1.Replace("'", "''") %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        WriteSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(WriteSql, "", 0)
      End If

    End If

    ' Flag 2 follows the same counter-or-literal rule as flag 1, against the FLAG2 column.
    If _flag2 = "+" Then
      Dim tmpRes As String
      Dim resInt As Integer
      Dim xScript As XElement

      xScript = <Script>SELECT FLAG2 FROM velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> WHERE FORM_DATA_ID=<%= dataId %></Script>
      ReadSql = xScript.Value.Trim
      tmpRes = SQLCommander.GetScalarString(ReadSql, "")
      If Not tmpRes = "+" Then
        resInt = tmpRes.ToInteger() + 1

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG2='<%= If(resInt > 9, "+", resInt.ToString) %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        ReadSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(ReadSql, "", 0)

      End If
    Else

      If Not String.IsNullOrEmpty(_flag2) Then
        Dim xScript As XElement

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG2='<%= _flag2.Replace("'", "''") %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        WriteSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(WriteSql, "", 0)
      End If

    End If

    ' Flag 3 follows the same rule against FLAG3.
    If _flag3 = "+" Then
      Dim tmpRes As String
      Dim resInt As Integer
      Dim xScript As XElement

      xScript = <Script>SELECT FLAG3 FROM velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> WHERE FORM_DATA_ID=<%= dataId %></Script>
      ReadSql = xScript.Value.Trim
      tmpRes = SQLCommander.GetScalarString(ReadSql, "")
      If Not tmpRes = "+" Then
        resInt = tmpRes.ToInteger() + 1

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG3='<%= If(resInt > 9, "+", resInt.ToString) %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        ReadSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(ReadSql, "", 0)

      End If
    Else

      If Not String.IsNullOrEmpty(_flag3) Then
        Dim xScript As XElement

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG3='<%= _flag3.Replace("'", "''") %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        WriteSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(WriteSql, "", 0)
      End If

    End If

    ' Flag 4 follows the same rule against FLAG4.
    If _flag4 = "+" Then
      Dim tmpRes As String
      Dim resInt As Integer
      Dim xScript As XElement

      xScript = <Script>SELECT FLAG4 FROM velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> WHERE FORM_DATA_ID=<%= dataId %></Script>
      ReadSql = xScript.Value.Trim
      tmpRes = SQLCommander.GetScalarString(ReadSql, "")
      If Not tmpRes = "+" Then
        resInt = tmpRes.ToInteger() + 1

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG4='<%= If(resInt > 9, "+", resInt.ToString) %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        ReadSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(ReadSql, "", 0)

      End If
    Else

      If Not String.IsNullOrEmpty(_flag4) Then
        Dim xScript As XElement

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG4='<%= _flag4.Replace("'", "''") %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        WriteSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(WriteSql, "", 0)
      End If

    End If

    ' Flag 5 follows the same rule against FLAG5.
    If _flag5 = "+" Then
      Dim tmpRes As String
      Dim resInt As Integer
      Dim xScript As XElement

      xScript = <Script>SELECT FLAG5 FROM velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> WHERE FORM_DATA_ID=<%= dataId %></Script>
      ReadSql = xScript.Value.Trim
      tmpRes = SQLCommander.GetScalarString(ReadSql, "")
      If Not tmpRes = "+" Then
        resInt = tmpRes.ToInteger() + 1

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG5='<%= If(resInt > 9, "+", resInt.ToString) %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        ReadSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(ReadSql, "", 0)

      End If
    Else

      If Not String.IsNullOrEmpty(_flag5) Then
        Dim xScript As XElement

        xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET FLAG5='<%= _flag5.Replace("'", "''") %>' WHERE FORM_DATA_ID=<%= dataId %></Script>
        WriteSql = xScript.Value.Trim
        SQLCommander.RunInsertUpdate(WriteSql, "", 0)
      End If

    End If

    ' The match is exact and case-sensitive, so "l" or "LX" is written to its column but does not
    ' lock the row, even though CloseAfterProcessing's pattern would accept "LX".
    If _flag1.Equals("L") OrElse _
      _flag2.Equals("L") OrElse _
      _flag3.Equals("L") OrElse _
      _flag4.Equals("L") OrElse _
      _flag5.Equals("L") OrElse _
      _flag1.Equals("L") Then LockPFD(dataId)


  End Sub


  ''' <summary>
  ''' A non-empty follow-up action always gives False, whatever the flags are. Otherwise the result
  ''' is True when any flag matches _specialFlags: flag1 "2" with the rest empty gives False, while
  ''' flag3 "+" gives True.
  ''' </summary>
  Public Function CloseAfterProcessing() As Boolean

    If Not (String.IsNullOrEmpty(_followUpAction)) Then
      Return False
    End If

    Return _flag1.MatchesRegExp(_specialFlags, True) OrElse _
           _flag2.MatchesRegExp(_specialFlags, True) OrElse _
           _flag3.MatchesRegExp(_specialFlags, True) OrElse _
           _flag4.MatchesRegExp(_specialFlags, True) OrElse _
           _flag5.MatchesRegExp(_specialFlags, True)

  End Function

  ''' <summary>
  ''' Writes an audit log entry before setting LOCKED to 'Y'. Because the method is shared, a row
  ''' can be locked without a PFAInfo instance.
  ''' </summary>
  Public Shared Sub LockPFD(ByVal dataId As Integer)

    ALOG.Log("USER_FORM", CStr(dataId), "Lock user form", "Lock")

    Dim xScript As XElement
    Dim WriteSql As String

    xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET LOCKED='Y' WHERE FORM_DATA_ID=<%= dataId %></Script>
    WriteSql = xScript.Value.Trim

    SQLCommander.RunInsertUpdate(WriteSql, "", 0)

  End Sub

  ''' <summary>
  ''' Mirrors LockPFD, but sets LOCKED to an empty string instead of 'N'.
  ''' </summary>
  Public Shared Sub UnLockPFD(ByVal dataId As Integer)

    ALOG.Log("USER_FORM", CStr(dataId), "Unlock user form", "UnLock")

    Dim xScript As XElement
    Dim WriteSql As String

    xScript = <Script>UPDATE velvatix_FORM_DATA<%= velvatix.Helper.Context.velvatixContext.CurrentBECode() %> SET LOCKED='' WHERE FORM_DATA_ID=<%= dataId %></Script>
    WriteSql = xScript.Value.Trim

    SQLCommander.RunInsertUpdate(WriteSql, "", 0)

  End Sub

  ''' <summary>
  ''' Returns Nothing when there is no follow-up code, or when the code equals this action's own
  ''' code under a case-sensitive match, so an action never returns itself. Otherwise the action is
  ''' looked up under this same PBF code.
  ''' </summary>
  Public Function GetFollowUpAction() As PFAInfo

    If String.IsNullOrEmpty(_followUpAction) Then Return Nothing
    If _followUpAction.Equals(_actionCode) Then Return Nothing

    Dim FollowUpPFAInfo As PFAInfo = Nothing
    ' The found action is read back from the variable passed to ContainsCode, and only when that
    ' call reports a match.
    If PFAInfoList.ContainsCode(_pbfCode, _followUpAction, FollowUpPFAInfo) Then Return FollowUpPFAInfo

    Return Nothing

  End Function

End Class
