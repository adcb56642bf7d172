' Holds the HR business-definition settings for the current business entity as a read-only CSLA
' object, and supplies validation rules that check periods and dates against the configured open
' window. GetHRBDInfo keeps one shared instance under a lock and re-fetches it whenever the cache
' has been cleared or velvatixContext.CurrentBECode differs from the code it was loaded for. The
' fetch reads that entity's compressed "BusDefHRM" record, decompresses it and parses it as XML,
' then copies root-element attributes into trimmed string fields. Most properties expose those
' strings directly or turn them into flags, periods, dates or lists. The period and date rules,
' the static ContainsValidPeriod and ContainsValidDate overloads, call GetHRBDInfo, so they always
' compare against the cached settings of the current entity.
Imports System.Data.Linq
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Linq.Dynamic
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.Reporting
Imports velvatix.UsrMan

Namespace HR

    ''' <summary>
    ''' set up at <c>Housekeeping Data - HR - Business Definition(what are modules included, etc.)</c>
    ''' <see cref="velvatix.BO.Dictionary.DBSetting">Database Properties</see>
    ''' </summary>
    ''' <remarks>TimeSheetNumber and EPR can set up whether they have to be unique among Employees</remarks>
    <Serializable()> _
    Public Class HRBDInfo
        Inherits ReadOnlyBase(Of HRBDInfo)
        Implements IComparable, IInfo

#Region " Business Methods "

        ''' <summary>
        ''' The three timesheet group levels hold raw attribute text; IsInGroupLevels compares them
        ''' as the string "0" for index 0 and through ToInteger for every other index.
        ''' </summary>
        Private _tsLevel1 As String
        Private _tsLevel2 As String
        Private _tsLevel3 As String
        ''' <summary>
        ''' Only the text "Y" in any letter case turns AbbrOnly on; any other value, or no value,
        ''' leaves it off.
        ''' </summary>
        Private _abbrOnly As String
        ''' <summary>
        ''' Kept as text and turned into a number only when TsStartDate is read.
        ''' </summary>
        Private _tsStartDate As String
        ' used by __Childs referencing TS Group defined within Abbreviated Code Dictionary
        Public ReadOnly Property TsLevel1() As String
            Get
                Return _tsLevel1
            End Get
        End Property

        Public ReadOnly Property TsLevel2() As String
            Get
                Return _tsLevel2
            End Get
        End Property

        Public ReadOnly Property TsLevel3() As String
            Get
                Return _tsLevel3
            End Get
        End Property
        ' <OBSELETE> IF TRUE TsGroup will be Concatenated into Single String Field
        Public ReadOnly Property AbbrOnly() As Boolean
            Get
                ' The shared String.Equals returns False rather than throwing when the field is
                ' still Nothing.
                Return String.Equals(_abbrOnly, "Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' return combined Fields such as "[TS0]+[TS1]+[TS5]"
        ''' </summary>
        ''' <remarks>_tsLevel1, _tsLevel2, _tsLevel3, idx==0</remarks>
        Public Function Get_TsGroup_CombinedFields() As String
            ' Scans indexes 0 to 9. For example, levels "0", "2" and "5" give "[TS0]+[TS2]+[TS5]",
            ' with the indexes always in ascending order whatever order the levels are stored in.
            Dim result As New List(Of String)
            For i As Integer = 0 To 9
                If IsInGroupLevels(i) Then
                    ' The "0" format prints each index 0 to 9 as a single digit, so index 3
                    ' becomes "[TS3]".
                    result.Add(String.Format("[TS{0:0}]", i))
                End If
            Next i
            ' Returns an empty string rather than a bracket expression when no index matches.
            If result.Count = 0 Then Return String.Empty
            Return String.Join("+", result.ToArray())
        End Function

        ''' <remarks>_tsLevel1= _tsLevel2= _tsLevel3= "0"(Default, not defined)</remarks>
        Public Function IsInGroupLevels(ByVal idx As Integer) As Boolean
            ' Index 0 is a member when all three levels are empty or when any level is exactly
            ' "0", so an unconfigured definition still groups on TS0.
            If idx = 0 Then
                If String.IsNullOrEmpty(_tsLevel1) AndAlso String.IsNullOrEmpty(_tsLevel2) AndAlso String.IsNullOrEmpty(_tsLevel3) Then
                    Return True
                Else
                    Return _tsLevel1 = "0" OrElse _tsLevel2 = "0" OrElse _tsLevel3 = "0"
                End If
            Else
                ' Index 1 to 9 matches when any level converts to that number; a level of "4"
                ' matches only idx 4.
                Return _tsLevel1.ToInteger() = idx OrElse _tsLevel2.ToInteger() = idx OrElse _tsLevel3.ToInteger() = idx
            End If
        End Function
        ''' <remarks>
        ''' Controls Position marked out after which t/s entry is INVALID
        ''' <example>Current P2 51; HRBDInfo._tsStartDate = 56 </example>
        ''' then t/s can be entered for P1,P251,P152,P253, P2 to P4, But create new P250 is INVALID
        ''' </remarks>
        Public ReadOnly Property TsStartDate() As Integer
            Get
                ' The raw text goes through Nz with "1" as the fallback and then through
                ' ToInteger, so the numeric position comes from the stored value or from 1.
                Return StrUtilities.Nz(_tsStartDate, "1").ToInteger()
            End Get
        End Property
        ''' <example> "&lt;&lt;HR.Admin," </example>
        Private _HRAdmin As String
        ''' <summary>
        ''' Raw admin list, for example "&lt;&lt;HR.Admin,"; ImHRAdmin removes the "&lt;&lt;" and
        ''' splits the rest into user or role codes.
        ''' </summary>
        Public ReadOnly Property HRAdmin() As String
            Get
                Return _HRAdmin
            End Get
        End Property
        ''' <summary>
        ''' Each of the 21 parameters comes from the attribute of the same name (from "_parameter0"
        ''' to "_parameter20"), is trimmed, and goes through DNz with an empty-string default.
        ''' </summary>
        Private _parameter0 As String
        Private _parameter1 As String
        Private _parameter2 As String
        Private _parameter3 As String
        Private _parameter4 As String
        Private _parameter5 As String
        Private _parameter6 As String
        Private _parameter7 As String
        Private _parameter8 As String
        Private _parameter9 As String
        Private _parameter10 As String
        Private _parameter11 As String
        Private _parameter12 As String
        Private _parameter13 As String
        Private _parameter14 As String
        Private _parameter15 As String
        Private _parameter16 As String
        Private _parameter17 As String
        Private _parameter18 As String
        Private _parameter19 As String
        Private _parameter20 As String
        ''' <summary>
        ''' The parameter properties return the stored text unchanged; all interpretation belongs to
        ''' their callers.
        ''' </summary>
        Public ReadOnly Property Parameter0() As String
            Get
                Return _parameter0
            End Get
        End Property
        Public ReadOnly Property Parameter1() As String
            Get
                Return _parameter1
            End Get
        End Property
        Public ReadOnly Property Parameter2() As String
            Get
                Return _parameter2
            End Get
        End Property
        Public ReadOnly Property Parameter3() As String
            Get
                Return _parameter3
            End Get
        End Property
        Public ReadOnly Property Parameter4() As String
            Get
                Return _parameter4
            End Get
        End Property
        Public ReadOnly Property Parameter5() As String
            Get
                Return _parameter5
            End Get
        End Property
        Public ReadOnly Property Parameter6() As String
            Get
                Return _parameter6
            End Get
        End Property
        Public ReadOnly Property Parameter7() As String
            Get
                Return _parameter7
            End Get
        End Property
        Public ReadOnly Property Parameter8() As String
            Get
                Return _parameter8
            End Get
        End Property
        Public ReadOnly Property Parameter9() As String
            Get
                Return _parameter9
            End Get
        End Property
        Public ReadOnly Property Parameter10() As String
            Get
                Return _parameter10
            End Get
        End Property
        Public ReadOnly Property Parameter11() As String
            Get
                Return _parameter11
            End Get
        End Property
        Public ReadOnly Property Parameter12() As String
            Get
                Return _parameter12
            End Get
        End Property
        Public ReadOnly Property Parameter13() As String
            Get
                Return _parameter13
            End Get
        End Property
        Public ReadOnly Property Parameter14() As String
            Get
                Return _parameter14
            End Get
        End Property
        Public ReadOnly Property Parameter15() As String
            Get
                Return _parameter15
            End Get
        End Property
        Public ReadOnly Property Parameter16() As String
            Get
                Return _parameter16
            End Get
        End Property
        Public ReadOnly Property Parameter17() As String
            Get
                Return _parameter17
            End Get
        End Property
        Public ReadOnly Property Parameter18() As String
            Get
                Return _parameter18
            End Get
        End Property
        Public ReadOnly Property Parameter19() As String
            Get
                Return _parameter19
            End Get
        End Property
        Public ReadOnly Property Parameter20() As String
            Get
                Return _parameter20
            End Get
        End Property
        '<EmployeeHistory Module="True" />
        Private _eventTypesRequiredRefChecking As String
        ''' <summary>
        ''' Splits on ",", "|" and ";" and then trims each piece. For example, "A, B;;C" gives
        ''' {"A","B","C"}. Empty pieces are dropped before trimming, so in "A, ,B" the middle piece
        ''' survives as an empty string.
        ''' </summary>
        Public ReadOnly Property EventTypesRequiredRefChecking() As String()
            Get
                Return If(_eventTypesRequiredRefChecking, String.Empty).Split(New String() {",", "|", ";"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(str) str.Trim()).ToArray()
            End Get
        End Property
        '<TimeSheet AllowDuplicationOfTimeSheetNo="Y" /> 
        Private _allowDuplicationOfTimeSheetNo As String
        Public ReadOnly Property AllowDuplicationOfTimeSheetNo() As Boolean
            Get
                ' Only "Y" in any letter case allows duplicate timesheet numbers; this comparison
                ' also works when the field is Nothing.
                Return String.Equals(_allowDuplicationOfTimeSheetNo, "Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Set from the "_allowDuplicationOfEPR" attribute through DNz with an empty-string
        ''' default.
        ''' </summary>
        Private _allowDuplicationOfEPR As String
        Public ReadOnly Property AllowDuplicationOfEPR() As Boolean
            Get
                ' Calls Equals on the field instance, so it relies on DataPortal_Fetch having
                ' assigned the field first.
                Return _allowDuplicationOfEPR.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Private _ignorePayrollCondition As String
        ''' <summary>
        ''' Returned as stored; this class does not interpret it.
        ''' </summary>
        Public ReadOnly Property IgnorePayrollCondition() As String
            Get
                Return _ignorePayrollCondition
            End Get
        End Property

        ''' <summary>
        ''' Returned as stored; the format of the name combination is up to its consumers.
        ''' </summary>
        Private _nameCombination As String
        Public ReadOnly Property NameCombination() As String
            Get
                Return _nameCombination
            End Get
        End Property

        Private _wloDiscoverHierarchyByCode As String
        Public ReadOnly Property WloDiscoverHierarchyByCode() As Boolean
            Get
                ' The fetch stores the text "True" when the attribute is absent, so this is True
                ' unless the stored value is "N" in any letter case; "No" still gives True.
                Return Not _wloDiscoverHierarchyByCode.Equals("N", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        ' IF Payroll Frequency != month then this Property might not be accurate
        ' Currently all Payroll Frequencies are month 

        Private _fromPeriod As String
        ''' <summary>
        ''' Each read builds a new SmartPeriod from the stored text, so the comparisons in
        ''' ContainsValidPeriod work on fresh objects every time.
        ''' </summary>
        Public ReadOnly Property FromPeriod() As SmartPeriod
            Get
                Return New SmartPeriod(_fromPeriod)
            End Get
        End Property

        '<control validation="ValidPeriod" Path="//StartPeriod" RegExp="" ErrorMsg="INVALID PERIOD" />
        '<control validation="ValidDate"   Path="//StartDate" RegExp="" ErrorMsg="INVALID DATE FORMAT ON START DATE" Mandatory="false" ValDateFmtFrom="dd/MM/yy" ValDateFmtTo="" />
        Private _fromDate As SmartDate
        ''' <summary>
        ''' Not used, use DIMData.Cascade()
        ''' </summary>
        Public ReadOnly Property FromDate() As DateTime
            Get
                ' Gives the Date of the SmartDate filled from the "_fromDate" attribute text.
                Return _fromDate.Date
            End Get
        End Property

        '<control validation="ValidPeriod" Path="//EndPeriod" RegExp="" ErrorMsg="INVALID PERIOD" Mandatory="false"  />
        '<control validation="ValidDate"   Path="//EndDate"   RegExp="" ErrorMsg="INVALID DATE FORMAT ON END/CLOSE DATE" Mandatory="false" ValDateFmtFrom="dd/MM/yy" ValDateFmtTo="" />
        Private _toPeriod As String
        Public ReadOnly Property ToPeriod() As SmartPeriod
            Get
                ' Uses SmartPeriod.StringToPeriod, whereas FromPeriod uses the SmartPeriod
                ' constructor.
                Return SmartPeriod.StringToPeriod(_toPeriod)
            End Get
        End Property

        Private _toDate As SmartDate
        ''' <summary>NOT USed, use DIMData.Cascade()</summary>
        Public ReadOnly Property ToDate() As DateTime
            Get
                ' Gives the Date of the SmartDate filled from the "_toDate" attribute text.
                Return _toDate.Date
            End Get
        End Property

        ''' <summary>
        ''' Every instance reports the same identity, which matches the single cached definition
        ''' held by GetHRBDInfo.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return "HRBDInfo"
        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim compareId As String = IDObject.ToString()
            ' Always returns 0, so any sort treats all instances as equal.
            Return 0
        End Function

        ''' <summary>
        ''' The IInfo members Code, LookUp and Description all return empty strings; this object has
        ''' no code or description of its own.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The single cached definition; it belongs to the business entity named in _DTB.
        ''' </summary>
        Private Shared _info As HRBDInfo
        ''' <summary>
        ''' The entity code the cache was loaded for; DataPortal_Fetch also reads it as its query
        ''' filter.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Serialises cache checks and reloads so that _DTB and _info change together.
        ''' </summary>
        Private Shared _lockObj As New Object()
        Public Shared Sub InvalidateCache()
            ' Clears only the instance; _DTB is kept, and the next GetHRBDInfo call reloads
            ' because _info is Nothing.
            _info = Nothing
        End Sub
        Public Sub InvalidateCache1()
            ' Instance-level route to the shared cache reset, for callers that hold an object
            ' rather than the type.
            InvalidateCache()
        End Sub
        ''' <summary>
        ''' <li>Invoked within Control Property : control validation="ValidPeriod" 
        ''' </li><example><control validation="ValidPeriod" Path="//StartPeriod" RegExp="" ErrorMsg="INVALID PERIOD" /></example>
        ''' </summary>
        Public Shared Function PeriodValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Reads the target property by name through CallByName and parses its text into a
            ' SmartPeriod; any failure to read or parse ends in the generic message below.
            Try
                Dim aPeriod As New SmartPeriod()
                aPeriod.Text = CStr(CallByName(Target, e.PropertyName, CallType.Get))
                ' A period of 0 counts as "no period entered" and passes, so this rule never makes
                ' the field mandatory.
                If (aPeriod.Period = 0) Then
                    Return True
                End If
                ' If MaxNumberOfPeriods returned 12, a period of 13 would fail with the
                ' PERIOD_TOO_BIG resource text.
                If (aPeriod.Period > velvatixContext.MaxNumberOfPeriods()) Then
                    e.Description = SatResourceProxy.ResStr("PERIOD_TOO_BIG")
                    Return False
                End If
                Return True

            Catch ex As System.Exception
                e.Description = "Period is not valid"
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Checks a period against the optional FromPeriod and ToPeriod bounds, both inclusive; a
        ''' missing bound leaves that side open.
        ''' </summary>
        Friend Shared Function ContainsValidPeriod(ByVal SPeriod As SmartPeriod) As Boolean
            Dim bdInfo As HRBDInfo = GetHRBDInfo()
            If (SPeriod.Period > velvatixContext.MaxNumberOfPeriods()) Then
                ' An oversized period throws rather than returning False; the rule overload below
                ' turns this message into the rule description.
                Throw New Exception(SatResourceProxy.ResStr("PERIOD_TOO_BIG"))
            End If
            ' With no FromPeriod, the window is either unbounded (no ToPeriod either) or capped
            ' only by ToPeriod.
            If (String.IsNullOrEmpty(bdInfo.FromPeriod.Text)) Then
                If (String.IsNullOrEmpty(bdInfo.ToPeriod.Text)) Then
                    Return True
                End If
                Return (SPeriod <= bdInfo.ToPeriod)

            End If
            If (String.IsNullOrEmpty(bdInfo.ToPeriod.Text)) Then
                Return (SPeriod >= bdInfo.FromPeriod)

            End If
            ' When both bounds are set, for example with From equal to To, only that exact period
            ' passes.
            Return ((SPeriod >= bdInfo.FromPeriod) And (SPeriod <= bdInfo.ToPeriod))
        End Function

        ''' <summary>DBSetting</summary>
        Public Shared Function ContainsValidPeriod(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Rule wrapper: it reads the property text by name, then reports PERIODNOTOPEN
            ' formatted with that text when the period lies outside the window.
            Dim SPeriod As New SmartPeriod()
            SPeriod.Text = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            Try
                If (ContainsValidPeriod(SPeriod)) Then Return True
                e.Description = String.Format(SatResourceProxy.ResStr("PERIODNOTOPEN"), SPeriod.Text)
                Return False
            Catch ex As System.Exception
                ' Passes on the message from the static overload, such as PERIOD_TOO_BIG, as the
                ' rule description.
                e.Description = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' HRBucket is NOT treated as individual database
        ''' </summary>
        ''' <remarks>DBSetting</remarks>
        Friend Shared Function ContainsValidDate(ByVal SDate As SmartDate) As Boolean
            ' Same open-ended inclusive window logic as ContainsValidPeriod, but applied to the
            ' SmartDate bounds; an empty bound means no limit on that side.
            Try
                Dim info As HRBDInfo = GetHRBDInfo()
                With info
                    If (._fromDate.IsEmpty) Then
                        If (._toDate.IsEmpty) Then
                            Return True
                        Else
                            Return (SDate <= ._toDate)
                        End If
                    Else
                        If (._toDate.IsEmpty) Then
                            Return (SDate >= ._fromDate)
                        Else
                            Return ((SDate >= ._fromDate) AndAlso (SDate <= ._toDate))
                        End If
                    End If
                End With
            Catch ex As Exception
                ' Any failure, including a failed load of the definition, is reported as "not
                ' open" rather than thrown.
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Rule wrapper for date properties; it reads the property text by name through CallByName.
        ''' </summary>
        Public Shared Function ContainsValidDate(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim SDate As New SmartDate
            SDate.Text = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            If (ContainsValidDate(SDate) = True) Then
                Return True
            End If
            ' The DATENOTOPEN text is used without arguments, so unlike the period rule it does
            ' not name the rejected value.
            e.Description = String.Format(SatResourceProxy.ResStr("DATENOTOPEN"))
            Return False
        End Function
        ''' <summary>
        ''' <seealso cref="velvatix.BO.LA.LDInfo.CurrentPeriod()"></seealso>
        ''' </summary>
        Public Shared Function CurrentPeriod() As SmartPeriod
            ' Delegates to LDInfo; the current period is not held in the HR definition.
            Return velvatix.BO.LA.LDInfo.CurrentPeriod
        End Function
        ''' <summary>
        ''' QDB
        ''' <seealso cref="velvatix.BO.LA.LDInfo.CurrentPeriod(String)"></seealso>
        ''' </summary>
        ''' <remarks>QDB</remarks>
        Public Shared Function CurrentPeriod(ByVal DBCode As String) As SmartPeriod
            Return velvatix.BO.LA.LDInfo.CurrentPeriod(DBCode)
        End Function
        ''' <summary>
        ''' Also delegates to LDInfo, so the limit here can differ from the
        ''' velvatixContext.MaxNumberOfPeriods value that the validators use.
        ''' </summary>
        Public Shared Function MaxNumOfPeriod() As Integer
            Return velvatix.BO.LA.LDInfo.MaxNumOfPeriod()
        End Function

        ''' <summary>
        ''' Returns the cached definition for the current business entity and loads it once per
        ''' entity switch. For example, switching from entity A to B and back to A reloads twice,
        ''' because only one entity is cached at a time.
        ''' </summary>
        Public Shared Function GetHRBDInfo() As HRBDInfo
            SyncLock _lockObj
                ' A Nothing CurrentBECode never equals _DTB, so each call then triggers a reload.
                If ((_info Is Nothing) OrElse (_DTB.Equals(velvatixContext.CurrentBECode) = False)) Then
                    ' _DTB must be set before the fetch, because DataPortal_Fetch filters on it;
                    ' the empty Criteria passes no entity code.
                    _DTB = velvatixContext.CurrentBECode.DNz(String.Empty)
                    _info = DataPortal.Fetch(Of HRBDInfo)(New Criteria())
                End If
                Return _info
            End SyncLock
        End Function

        ''' <summary>
        ''' Fills the fields from one reference row. If no row matches or the XML fails to parse,
        ''' the fields keep their defaults, and the instance is cached all the same.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Dim XMLstr As String
            Dim xDoc As XElement

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Returns the HR business definition parameters specified for this database
                Dim hrmRecords = From _DEF In ctx.DataContext.velvatix_RFMSCs _
                         Where _DEF.VELVATIX_DB = _DTB AndAlso _DEF.VELVATIX_TB = "BDF" AndAlso _DEF.KEY_FIELDS = "BusDefHRM" _
                         Select _DEF Take 1
                For Each dbRecord As velvatix_RFMSC In hrmRecords
                    ' The stored text is trimmed at the end before decompression, and the result
                    ' is expected to be an XML document.
                    XMLstr = Compressor.Decompress(dbRecord.PSM_DATA.TrimEnd())
                    Try
                        xDoc = XElement.Parse(XMLstr)
                        ' HRBDInfo relevant ONLY
                        _ignorePayrollCondition = xDoc.@_ignorePayrollCondition.DNz(String.Empty).Trim()
                        _parameter0 = xDoc.@_parameter0.DNz(String.Empty).Trim()
                        _parameter1 = xDoc.@_parameter1.DNz(String.Empty).Trim()
                        _parameter2 = xDoc.@_parameter2.DNz(String.Empty).Trim()
                        _parameter3 = xDoc.@_parameter3.DNz(String.Empty).Trim()
                        _parameter4 = xDoc.@_parameter4.DNz(String.Empty).Trim()
                        _parameter5 = xDoc.@_parameter5.DNz(String.Empty).Trim()
                        _parameter6 = xDoc.@_parameter6.DNz(String.Empty).Trim()
                        _parameter7 = xDoc.@_parameter7.DNz(String.Empty).Trim()
                        _parameter8 = xDoc.@_parameter8.DNz(String.Empty).Trim()
                        _parameter9 = xDoc.@_parameter9.DNz(String.Empty).Trim()
                        _parameter10 = xDoc.@_parameter10.DNz(String.Empty).Trim()
                        _parameter11 = xDoc.@_parameter11.DNz(String.Empty).Trim()
                        _parameter12 = xDoc.@_parameter12.DNz(String.Empty).Trim()
                        _parameter13 = xDoc.@_parameter13.DNz(String.Empty).Trim()
                        _parameter14 = xDoc.@_parameter14.DNz(String.Empty).Trim()
                        _parameter15 = xDoc.@_parameter15.DNz(String.Empty).Trim()
                        _parameter16 = xDoc.@_parameter16.DNz(String.Empty).Trim()
                        _parameter17 = xDoc.@_parameter17.DNz(String.Empty).Trim()
                        _parameter18 = xDoc.@_parameter18.DNz(String.Empty).Trim()
                        _parameter19 = xDoc.@_parameter19.DNz(String.Empty).Trim()
                        _parameter20 = xDoc.@_parameter20.DNz(String.Empty).Trim()

                        _tsLevel1 = xDoc.@_tsLevel1.DNz(String.Empty).Trim()
                        _tsLevel2 = xDoc.@_tsLevel2.DNz(String.Empty).Trim()
                        _tsLevel3 = xDoc.@_tsLevel3.DNz(String.Empty).Trim()
                        _tsStartDate = xDoc.@_tsStartDate.DNz(String.Empty).Trim()
                        _HRAdmin = xDoc.@_HRAdmin.DNz(String.Empty).Trim()
                        _abbrOnly = xDoc.@_abbrOnly.DNz(String.Empty).Trim()
                        _nameCombination = xDoc.@_nameCombination.DNz(String.Empty).Trim()

                        _fromPeriod = xDoc.@_fromPeriod.DNz(String.Empty).Trim()
                        _toPeriod = xDoc.@_toPeriod.DNz(String.Empty).Trim()
                        _fromDate.Text = xDoc.@_fromDate.DNz(String.Empty).Trim()
                        _toDate.Text = xDoc.@_toDate.DNz(String.Empty).Trim()

                        ' A missing attribute becomes the text "True", which
                        ' WloDiscoverHierarchyByCode reads as enabled.
                        _wloDiscoverHierarchyByCode = xDoc.@_wloDiscoverHierarchyByCode.DNz(CStr(True)).Trim()
                        _eventTypesRequiredRefChecking = xDoc.@_eventTypesRequiredRefChecking.DNz(String.Empty).Trim()
                        _allowDuplicationOfTimeSheetNo = xDoc.@_allowDuplicationOfTimeSheetNo.DNz(String.Empty).Trim()
                        _allowDuplicationOfEPR = xDoc.@_allowDuplicationOfEPR.DNz(String.Empty).Trim()
                    Catch ex As System.Exception
                        ' Parse or read errors are logged and swallowed, so any field assigned
                        ' before the failure keeps its value and the rest stay unset.
                        TextLogger.Log(ex)
                    End Try
                Next
            End Using

        End Sub

        ''' <summary>
        ''' True when the current user code, or failing that the user's role id, appears in the
        ''' HRAdmin list. For example, "&lt;&lt;HR.Admin," yields the entries "HR.Admin" and "", and
        ''' the match is case-sensitive.
        ''' </summary>
        Public Function ImHRAdmin() As Boolean
            Dim str As String = HRAdmin.Replace("<<", String.Empty)
            Dim strArr() As String = str.Split(New Char() {","c, "|"c, ";"c})
            Dim hrAdmins = strArr.Select(Function(str1) str1.Trim()).ToList()
            Dim currentUser As String = velvatixContext.CurrentUserCode
            If hrAdmins.Contains(currentUser) = True Then Return True
            ' The role is checked only when the user code itself is not listed, and an empty role
            ' id never matches.
            Dim roleCode As String = ODInfoList.GetODInfo(currentUser).RoleId
            If (String.IsNullOrEmpty(roleCode) = False) Then
                Return hrAdmins.Contains(roleCode)
            End If
            Return False
        End Function

#End Region

#Region " Criteria "
        ''' <summary>
        ''' Carries no data; CSLA's DataPortal only needs a serializable criteria type to route
        ''' Fetch to DataPortal_Fetch.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
        End Class
#End Region

    End Class
End Namespace
