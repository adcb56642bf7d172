' Represents one work breakdown item row of the velvatix_WBI table as a CSLA editable object,
' scoped by the business entity code and site captured when it is constructed. Factory methods go
' through the data portal: creation only stamps the id and runs rules, fetch reads one row by id,
' and Save resolves a placeholder child id, flags budget-level items, persists, then back-fills
' empty parent dates. Validation rules compare the dates with the item's own finish date and with
' its parent's, and keep budget item codes unique through the cached WBIInfoList. Deletion is
' refused for locked items, items with children, or items referenced by BIV, FCV or CMM lists.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace PCM
    <Serializable()> _
    Public Class WBI
        Inherits BusinessBase(Of WBI)
        Implements Helper.IGenPartObject, IComparable
        Implements IDocLink

        ''' <summary>
        ''' Business entity code taken from the current context in the constructor; every select,
        ''' insert and delete filters on it together with _SITE.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _SITE As String = String.Empty
        ''' <summary>
        ''' Placeholder written into a new child id by NewChildWBI; GetAutoId swaps it for the next
        ''' free segment during Save, before the base save writes the row.
        ''' </summary>
        Public Const _AutoId As String = "_#Next#_"
        'Finance Breakdown
        Private _wbsId As String = String.Empty
        ''' <summary>
        ''' Business code, separate from the hierarchical WbsId; WBICodeDuplication keeps it unique
        ''' among budget items, and milestones and document links are keyed on it.
        ''' </summary>
        Private _wbsCode As String = String.Empty
        Private _wbsName As String = String.Empty
        Private _wbsStatus As String = String.Empty
        Private _suspend As String = String.Empty
        Private _respManager As String = String.Empty
        Private _isBdgItem As String = String.Empty
        Private _dag As String = String.Empty
        ''' <summary>
        ''' Dates are held as SmartDate and exposed as text; FetchObject fills them from integer
        ''' columns and AddInsertParameters writes their DBValue.
        ''' </summary>
        Private _startDate As Helper.SmartDate = Nothing
        Private _finishDate As Helper.SmartDate = Nothing
        ''' <summary>
        ''' Integer value of the UPDATED column; the Updated property turns it back into text.
        ''' </summary>
        Private _updated As Integer
        Private _updatedBy As String = String.Empty
        'AnalysisWords
        Private _analW0 As String = String.Empty
        Private _analW1 As String = String.Empty
        Private _analW2 As String = String.Empty
        Private _analW3 As String = String.Empty
        Private _analW4 As String = String.Empty
        Private _analW5 As String = String.Empty
        Private _analW6 As String = String.Empty
        Private _analW7 As String = String.Empty
        Private _analW8 As String = String.Empty
        Private _analW9 As String = String.Empty

        'These 2 variable only used for start/finish date validation with parent item
        Private _setParentStartDate As Boolean = False
        ''' <summary>
        ''' Set as a side effect of Validate_Start_Finish_Date_With_Parent when the parent's date is
        ''' empty; SetDateForMyParent reads them after Save to copy this item's dates up.
        ''' </summary>
        Private _setParentFinishDate As Boolean = False
        '-----------------------------------------------------------------------------

#Region "Properties"

        'Finance Breakdown
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property WbsId() As String
            Get
                Return _wbsId
            End Get
        End Property
        Public Property WbsCode() As String
            Get
                Return _wbsCode
            End Get
            Set(ByVal Value As String)
                ' Setter pattern used by the string properties: Nothing becomes empty, and
                ' PropertyHasChanged (marking the object dirty and rechecking that property's
                ' rules) is raised only when the value really differs.
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _wbsCode.Equals(Value) Then
                    _wbsCode = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property WbsName() As String
            Get
                Return _wbsName
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _wbsName.Equals(Value) Then
                    _wbsName = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property WbsStatus() As String
            Get
                Return _wbsStatus
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _wbsStatus.Equals(Value) Then
                    _wbsStatus = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property Suspend() As String
            Get
                Return _suspend
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _suspend.Equals(Value) Then
                    _suspend = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property RespManager() As String
            Get
                Return _respManager
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _respManager.Equals(Value) Then
                    _respManager = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property IsBdgItem() As Boolean
            Get
                ' Stored as "Y" or empty; the comparison ignores case, so a "y" read from the
                ' database also counts as a budget item.
                Return _isBdgItem.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal Value As Boolean)
                CanWriteProperty(True)
                ' Compares against the current Boolean view, so setting False on a field holding
                ' some other non-Y text leaves that text in place.
                If Not IsBdgItem.Equals(Value) Then
                    If Value = True Then
                        _isBdgItem = "Y"
                    Else
                        _isBdgItem = String.Empty
                    End If
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property Dag() As String
            Get
                Return _dag
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _dag.Equals(Value) Then
                    _dag = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property StartDate() As String
            Get
                Return _startDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _startDate.Equals(Value) Then
                    _startDate.Text = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property FinishDate() As String
            Get
                Return _finishDate.Text
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _finishDate.Equals(Value) Then
                    _finishDate.Text = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public ReadOnly Property Updated() As String
            Get
                ' Converts the stored integer to text and lets SmartDate.Parse render it; the
                ' value comes only from the database, since AddInsertParameters stamps UPDATED
                ' itself.
                Return Helper.SmartDate.Parse(CStr(_updated)).Text
            End Get
        End Property
        Public ReadOnly Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
        End Property
        'AnalysisWords
        Public Property AnalW0() As String
            Get
                Return _analW0
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW0.Equals(Value) Then
                    _analW0 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW1() As String
            Get
                Return _analW1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW1.Equals(Value) Then
                    _analW1 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW2() As String
            Get
                Return _analW2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW2.Equals(Value) Then
                    _analW2 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW3() As String
            Get
                Return _analW3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW3.Equals(Value) Then
                    _analW3 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW4() As String
            Get
                Return _analW4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW4.Equals(Value) Then
                    _analW4 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW5() As String
            Get
                Return _analW5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW5.Equals(Value) Then
                    _analW5 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW6() As String
            Get
                Return _analW6
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW6.Equals(Value) Then
                    _analW6 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW7() As String
            Get
                Return _analW7
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW7.Equals(Value) Then
                    _analW7 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW8() As String
            Get
                Return _analW8
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW8.Equals(Value) Then
                    _analW8 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property
        Public Property AnalW9() As String
            Get
                Return _analW9
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analW9.Equals(Value) Then
                    _analW9 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property



        Public Function Level() As Integer
            ' Depth equals the number of dots in the id, e.g. "01.0002.0003" gives 2 and a
            ' top-level "01" gives 0; Save and WBICodeDuplication compare it with
            ' CMBDInfo.BILevel.
            Return Regex.Matches(_wbsId, "\.").Count
        End Function



#End Region
#Region "System function"
        Protected Overrides Function GetIdValue() As Object
            ' The id is the identity CSLA uses when comparing business objects.
            Return _wbsId
        End Function
        ''' <summary>
        ''' Orders by trimmed id text against the trimmed ToString of the argument, so a plain id
        ''' string works as the argument; a Nothing argument fails on ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim IDString As String = IDObject.ToString
            Dim ID As String = IDString.Trim
            If (_wbsId.Trim < ID) Then
                Return -1
            ElseIf (_wbsId.Trim > ID) Then
                Return 1
            Else
                Return 0
            End If
        End Function
#End Region
#Region "Validation Rules"

        ''' <summary>
        ''' Checks this item's dates against its parent's, using _wbsId.Family as the parent id; an
        ''' item with no parent id, or whose parent is absent from the cached list, passes.
        ''' </summary>
        Private Shared Function Validate_Start_Finish_Date_With_Parent(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim c As WBI = CType(target, WBI)
            Dim parentId As String = c._wbsId.Family
            If String.IsNullOrEmpty(parentId) Then Return True
            If Not Exists(parentId) Then Return True
            ' Each run fetches the parent through the data portal, and that fetch also runs the
            ' parent's own rules.
            Dim parentWBI As WBI = GetWBI(parentId)

            'an empty date of the parent item is taken from this item
            If parentWBI._startDate.IsEmpty Then c._setParentStartDate = True
            If parentWBI._finishDate.IsEmpty Then c._setParentFinishDate = True

            ' When the parent's start is empty the flag short-circuits the test; otherwise a child
            ' whose start comes before the parent's start (compared on ToSunDate values) fails
            ' with the parent's start in the message.
            If (c._setParentStartDate OrElse c._startDate.Date.ToSunDate >= parentWBI._startDate.Date.ToSunDate) = False Then
                e.Description = String.Format(SatResourceProxy.ResStr("Start Date must later than {0}"), parentWBI.StartDate)
                Return False
            End If

            ' Mirror rule for the finish date: a child finishing after its parent fails unless the
            ' parent's finish is empty. Each branch returns at once, so only the first failing
            ' message is reported.
            If (c._setParentFinishDate OrElse c._finishDate.Date.ToSunDate <= parentWBI._finishDate.Date.ToSunDate) = False Then
                e.Description = String.Format(SatResourceProxy.ResStr("Finish Date must erlier than {0}"), parentWBI.FinishDate)
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Rule on the item's own dates: an empty finish date passes, otherwise a start later than
        ''' the finish fails.
        ''' </summary>
        Private Shared Function Validate_Start_Finish_Date(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim c As WBI = CType(target, WBI)
            If c._finishDate.IsEmpty Then Return True
            If c._startDate.Date.ToSunDate > c._finishDate.Date.ToSunDate Then
                e.Description = SatResourceProxy.ResStr("Start date must < finish date")
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Budget code uniqueness applies only to non-empty codes on budget items or items at the
        ''' configured BI level. It fails when the cached code dictionary maps the same code to a
        ''' different id, e.g. code B100 held by 01.0001 while editing 01.0002; the same item
        ''' re-saved with its own code passes.
        ''' </summary>
        Private Shared Function WBICodeDuplication(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
            Dim c As WBI = CType(target, WBI)
            If String.IsNullOrEmpty(c._wbsCode) Then Return True
            If (c.IsBdgItem OrElse c.Level = CMBDInfo.GetCMBDInfo.BILevel) Then

                If WBIInfoList.GetWBICodeDic.ContainsKey(c._wbsCode) AndAlso
                    Not (WBIInfoList.GetWBICodeDic()(c._wbsCode).WbsId = c._wbsId) Then

                    e.Description = String.Format(SatResourceProxy.ResStr("WBS has duplicated budget item {0}"), c._wbsCode)
                    Return False
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Plain date rules run at priority 0 and the parent comparison at priority 1; under CSLA's
        ''' default processing, a property's priority-1 rules are skipped once one of its priority-0
        ''' rules fails, so the parent fetch happens only after the own-date order is valid.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf Validate_Start_Finish_Date, "StartDate")
            ValidationRules.AddRule(AddressOf Validate_Start_Finish_Date, "FinishDate")
            ValidationRules.AddRule(AddressOf Validate_Start_Finish_Date_With_Parent, "StartDate", 1)
            ValidationRules.AddRule(AddressOf Validate_Start_Finish_Date_With_Parent, "FinishDate", 1)
            ' Rechecking FinishDate also rechecks StartDate, so the broken rules of both stay in
            ' step when the finish date changes.
            ValidationRules.AddDependantProperty("FinishDate", "StartDate")

            'Rule: wbi code, can only has one WBI with same code
            ValidationRules.AddRule(AddressOf WBICodeDuplication, "WbsCode", 1)


        End Sub

        ''' <summary>
        ''' Adds schema-driven rules from the ClassSchema(Of WBI) field list: required fields at
        ''' priority 0, regex patterns at 1, and live lookup-code checks at 2 for fields
        ''' CATMAPInfoList knows, so the cheap checks come before the lookup.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each cf As ClassField In ClassSchema(Of WBI)._fieldList
                If cf.Required Then
                    ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, cf.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(cf.RegexPattern) Then
                    ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, _
                        New Validation.CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
                End If
                If CATMAPInfoList.ContainsCode(cf.FieldName) Then
                    ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, cf.FieldName, 2)
                End If
            Next
            MyBase.AddBusinessRules()
        End Sub
        ''' <summary>
        ''' Private, so instances come only from the shared factories or from cloning; the entity
        ''' code and site are captured once, and the object keeps the context it was built in.
        ''' </summary>
        Private Sub New()
            _DTB = Helper.Context.velvatixContext.CurrentBECode
            _SITE = Helper.Context.velvatixContext.MySite
        End Sub
        ''' <summary>
        ''' Returns an instance without the data portal: no id is set and no rules have been
        ''' checked.
        ''' </summary>
        Public Shared Function BlankWBI() As WBI
            Return New WBI()
        End Function
        ''' <summary>
        ''' An id already in the table for the current entity and site is refused with a
        ''' SecurityException built from the NOACCESS resource; otherwise data portal creation only
        ''' assigns the id and runs the rules.
        ''' </summary>
        Public Shared Function NewWBI(ByVal pWbsId As String) As WBI
            If KeyDuplicated(pWbsId) Then
                Throw New Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("WBI")))
            Else
                Return DataPortal.Create(Of WBI)(New Criteria(pWbsId))
            End If
        End Function

        ''' <summary>
        ''' Builds the parent id, a dot and _AutoId, with no duplicate check because the final id is
        ''' chosen in Save; with an empty parent the id starts with a dot that GetAutoId removes.
        ''' </summary>
        Public Shared Function NewChildWBI(ByVal pParentId As String) As WBI
            Dim ParentWbsId As String = String.Format("{0}.{1}", pParentId, _AutoId)
            Return DataPortal.Create(Of WBI)(New Criteria(ParentWbsId))
        End Function

        ''' <summary>
        ''' Trims the id before delegating to NewWBI; GetBO does the same for GetWBI.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As WBI
            Dim IDCode As String = ID.Trim()
            Return WBI.NewWBI(IDCode)
        End Function

#End Region
#Region "Datebase Operation"
        Public Shared Function GetWBI(ByVal pWbsId As String) As WBI
            ' Fetch returns an object even when no row matches; its id then stays empty.
            Return DataPortal.Fetch(Of WBI)(New Criteria(pWbsId))
        End Function
        Public Shared Function GetBO(ByVal ID As String) As WBI
            Dim IDCode As String = ID.Trim()
            Return WBI.GetWBI(IDCode)
        End Function
        ''' <summary>
        ''' Loads the item first so CheckBeforeDelete can stop the delete, then deletes through the
        ''' criteria rather than the loaded object.
        ''' </summary>
        Public Shared Sub DeleteWBI(ByVal pWbsId As String)
            GetWBI(pWbsId).CheckBeforeDelete()
            DataPortal.Delete(New Criteria(pWbsId))
        End Sub

#End Region

        ''' <summary>
        ''' Order matters here: the placeholder id must be resolved before persisting, budget-level
        ''' items get flagged, the cache is invalidated so later lookups reread, and parent dates
        ''' are filled only once this item is stored. The parent update uses this instance's flags
        ''' and dates, not the returned copy.
        ''' </summary>
        Public Overrides Function Save() As WBI
            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WBI")))
            End If
            GetAutoId()
            If Level() = CMBDInfo.GetCMBDInfo().BILevel Then
                IsBdgItem = True
            End If
            Me.ApplyEdit()
            WBIInfoList.InvalidateCache()
            Dim saved As WBI = MyBase.Save()
            SetDateForMyParent()
            Return saved
        End Function

        ''' <summary>
        ''' Resolves _AutoId into the next segment under the parent. Example with Family giving 01
        ''' and children 01.0001 and 01.0002.0001: stripping the prefix gives 0001 and 0002.0001,
        ''' cutting at the first dot, comma, backslash or slash gives 0001 and 0002, and the maximum
        ''' 0002 goes to StrUtilities.GuessNextString. With no children the segment is 0001.
        ''' </summary>
        Private Sub GetAutoId()
            If _wbsId.Contains(_AutoId) Then
                Dim parentWbsId As String = _wbsId.Family
                Dim children As WBIInfoList = WBIInfoList.GetChildrenOfWBI(parentWbsId, True)
                If children.Count = 0 Then
                    _wbsId = _wbsId.Replace(_AutoId, "0001")
                Else
                    ' Children of an empty parent keep their whole id; others lose the parent
                    ' prefix. The parent id is inserted into the pattern as it stands, so a dot in
                    ' it matches any character.
                    Dim childLV As IEnumerable(Of String) = (From info In children _
                                Select If(String.IsNullOrEmpty(parentWbsId), info.WbsId, Regex.Replace(info.WbsId, "^" & parentWbsId & "\.", String.Empty))).Distinct
                    Dim childLV1 As IEnumerable(Of String) = (From cld In childLV _
                                Select Regex.Replace(cld, "[\.,\\,\/].*$", String.Empty)).Distinct
                    ' Max compares strings, so segments are ordered as text; that matches numeric
                    ' order while the segments share a width, such as four digits.
                    Dim maxChild As String = childLV1.Max
                    _wbsId = _wbsId.Replace(_AutoId, StrUtilities.GuessNextString(maxChild))
                End If
            End If
            ' Removes the leading dot left when the parent id was empty, so top-level ids carry no
            ' dot.
            _wbsId = Regex.Replace(_wbsId, "^\.", String.Empty)
        End Sub

        ''' <summary>
        ''' Copies this item's dates into the parent's still-empty dates and saves the parent if it
        ''' is savable. Fetching the parent runs its own rules, so the parent may set its flags and
        ''' fill its own parent when it saves. Errors are logged and not rethrown, so this item's
        ''' save stands even when the parent update fails.
        ''' </summary>
        Private Sub SetDateForMyParent()
            Try
                If _setParentStartDate OrElse _setParentFinishDate Then
                    Dim parentWBi As WBI = WBI.GetWBI(_wbsId.Family)
                    If _setParentStartDate AndAlso parentWBi._startDate.IsEmpty Then parentWBi.StartDate = _startDate.Date.ToSunDate
                    If _setParentFinishDate AndAlso parentWBi._finishDate.IsEmpty Then parentWBi.FinishDate = _finishDate.Date.ToSunDate
                    If parentWBi.IsSavable Then
                        parentWBi.Save()
                    End If
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub

#Region "Clone"

        ''' <summary>
        ''' Copies this item under a new trimmed id with its status cleared, marks it new so that
        ''' saving inserts a row, and rechecks the rules against the new state; ApplyEdit commits
        ''' the edit after the changes.
        ''' </summary>
        Public Function CloneWBI(ByVal ID As String) As WBI
            Dim WBIItem As WBI = MyBase.Clone()
            Dim IDCode As String = ID.Trim()
            WBIItem._wbsId = IDCode
            WBIItem._wbsStatus = String.Empty
            WBIItem.ValidationRules.CheckRules()
            WBIItem.MarkNew()
            WBIItem.ValidationRules.CheckRules()
            WBIItem.ApplyEdit()
            Return WBIItem

        End Function

#End Region
        ''' <summary>
        ''' Checks run in order and only the first failing one is raised through
        ''' ExceptionThower.BusinessRuleStop: locked status, then existing children, then
        ''' transactions.
        ''' </summary>
        Public Sub CheckBeforeDelete()
            If WbsStatus = "Locked" Then
                Helper.ExceptionThower.BusinessRuleStop("Cannot delete a locked item")
            ElseIf HasChildren() Then
                Helper.ExceptionThower.BusinessRuleStop("Please delete the children item first")
            ElseIf HasTransactions() Then
                Helper.ExceptionThower.BusinessRuleStop("Cannot delete a budget item with transaction exists")
            End If


        End Sub

        Private Function HasChildren() As Boolean
            Dim children As WBIInfoList = WBIInfoList.GetChildrenOfWBI(WbsId, True)
            Return children.Count > 0
        End Function

        Private Function HasTransactions() As Boolean
            ' OrElse stops at the first list with entries, so the later lists are not queried.
            Return ((BIVInfoList.GetBIVInfoListByWbsId(WbsId).Count > 0) OrElse _
            (FCVInfoList.GetFCVInfoListByWbsId(WbsId).Count > 0) OrElse _
            (CMMInfoList.GetCMMInfoListByWbsId(WbsId).Count > 0))
        End Function

#Region "Criteria"
        ''' <summary>
        ''' Serializable so it can cross the data portal; it carries only the id, while entity and
        ''' site come from the object's own fields.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _wbsId As String = String.Empty
            Public Sub New(ByVal pWbsId As String)
                _wbsId = pWbsId
            End Sub
        End Class

#End Region
#Region "Database Operation"

        ''' <summary>
        ''' RunLocal keeps creation on the calling side; nothing is read from the database, and
        ''' checking rules here shows required-field errors straight away.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _wbsId = criteria._wbsId
            ValidationRules.CheckRules()
        End Sub
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using Cn As New SqlConnection(Helper.Database.LanletecConnection)
                Cn.Open()
                Using cm As SqlCommand = Cn.CreateSQLCommand

                    cm.CommandType = CommandType.Text
                    ' The XML literal serves as the SQL text; the three parameters restrict the
                    ' read to this entity, site and id.
                    cm.CommandText = <Script>SELECT * FROM velvatix_WBI WHERE DTB=@DTB AND SITE=@SITE AND WBS_ID=@WBS_ID</Script>.Value.Trim
                    cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    cm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                    cm.Parameters.AddWithValue("@WBS_ID", If(criteria._wbsId, String.Empty))
                    Using dr As New SafeDataReader(cm.ExecuteReader)

                        ' With no row the fields keep their defaults and the rules still run, so
                        ' the caller gets an empty, invalid item instead of an error.
                        If dr.Read Then
                            FetchObject(dr)
                        End If
                        ValidationRules.CheckRules()
                    End Using
                End Using
            End Using
        End Sub

        Private Overloads Sub FetchObject(ByVal dr As SafeDataReader)
            _wbsId = dr.GetString("WBS_ID").Trim
            _wbsCode = dr.GetString("WBS_CODE").Trim
            _wbsName = dr.GetString("WBS_NAME").Trim
            ' One WBS_STATUS column packs both status and suspend; ClassSchema splits it here and
            ' AddInsertParameters packs it back with SetSubData.
            Dim RawSubData As String = dr.GetString("WBS_STATUS")
            _wbsStatus = ClassSchema(Of WBI).GetSubData("_wbsStatus", RawSubData).Trim
            _suspend = ClassSchema(Of WBI).GetSubData("_suspend", RawSubData).Trim
            _respManager = dr.GetString("RESP_MANAGER").Trim
            _isBdgItem = dr.GetString("IS_BDG_ITEM").Trim
            _dag = dr.GetString("DAG").Trim
            ' Dates are integer columns, converted to text for the SmartDate fields.
            _startDate.Text = CStr(dr.GetInt32("START_DATE"))
            _finishDate.Text = CStr(dr.GetInt32("FINISH_DATE"))
            _updated = dr.GetInt32("UPDATED")
            _updatedBy = dr.GetString("UPDATED_BY").Trim
            'AnalysisWords
            _analW0 = dr.GetString("ANAL_W0").Trim
            _analW1 = dr.GetString("ANAL_W1").Trim
            _analW2 = dr.GetString("ANAL_W2").Trim
            _analW3 = dr.GetString("ANAL_W3").Trim
            _analW4 = dr.GetString("ANAL_W4").Trim
            _analW5 = dr.GetString("ANAL_W5").Trim
            _analW6 = dr.GetString("ANAL_W6").Trim
            _analW7 = dr.GetString("ANAL_W7").Trim
            _analW8 = dr.GetString("ANAL_W8").Trim
            _analW9 = dr.GetString("ANAL_W9").Trim

        End Sub

        ''' <summary>
        ''' A single stored procedure handles both insert and update, which is why DataPortal_Update
        ''' only calls this method.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using cm As ConnectionManager = ConnectionManager.GetManager
                Using sqlcm As SqlCommand = cm.Connection.CreateSQLCommand
                    sqlcm.CommandType = CommandType.StoredProcedure
                    sqlcm.CommandText = "velvatix_WBI_InsertUpdate"

                    AddInsertParameters(sqlcm)

                    sqlcm.ExecuteNonQuery()
                End Using
            End Using
        End Sub
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            'The data to be updated in SQL database
            'Finance Breakdown
            cm.Parameters.AddWithValue("@DTB", _DTB)
            cm.Parameters.AddWithValue("@SITE", _SITE)
            cm.Parameters.AddWithValue("@WBS_ID", _wbsId.Trim)
            cm.Parameters.AddWithValue("@WBS_CODE", _wbsCode.Trim)
            cm.Parameters.AddWithValue("@WBS_NAME", _wbsName.Trim)
            Dim RawSubData As String = String.Empty
            ClassSchema(Of WBI).SetSubData("_wbsStatus", _wbsStatus, RawSubData)
            ClassSchema(Of WBI).SetSubData("_suspend", _suspend, RawSubData)
            cm.Parameters.AddWithValue("@WBS_STATUS", RawSubData)
            cm.Parameters.AddWithValue("@RESP_MANAGER", _respManager.Trim)
            cm.Parameters.AddWithValue("@IS_BDG_ITEM", _isBdgItem)
            cm.Parameters.AddWithValue("@DAG", _dag.Trim)
            cm.Parameters.AddWithValue("@START_DATE", _startDate.DBValue)
            cm.Parameters.AddWithValue("@FINISH_DATE", _finishDate.DBValue)
            ' UPDATED is stamped from Today on every write; the fetched _updated value is not sent
            ' back.
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)
            'AnalysisWords
            cm.Parameters.AddWithValue("@ANAL_W0", _analW0.Trim)
            cm.Parameters.AddWithValue("@ANAL_W1", _analW1.Trim)
            cm.Parameters.AddWithValue("@ANAL_W2", _analW2.Trim)
            cm.Parameters.AddWithValue("@ANAL_W3", _analW3.Trim)
            cm.Parameters.AddWithValue("@ANAL_W4", _analW4.Trim)
            cm.Parameters.AddWithValue("@ANAL_W5", _analW5.Trim)
            cm.Parameters.AddWithValue("@ANAL_W6", _analW6.Trim)
            cm.Parameters.AddWithValue("@ANAL_W7", _analW7.Trim)
            cm.Parameters.AddWithValue("@ANAL_W8", _analW8.Trim)
            cm.Parameters.AddWithValue("@ANAL_W9", _analW9.Trim)

        End Sub

        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Routes through the criteria delete, keyed by the current id.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_wbsId))
        End Sub
        ''' <summary>
        ''' Deletes by DTB, SITE and id; when no row matches nothing is removed and no error is
        ''' raised.
        ''' </summary>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cm As ConnectionManager = ConnectionManager.GetManager
                Using sqlcm As SqlCommand = cm.Connection.CreateSQLCommand
                    sqlcm.CommandType = CommandType.Text
                    sqlcm.CommandText = <Script>DELETE velvatix_WBI WHERE DTB=@DTB AND SITE=@SITE AND WBS_ID=@WBS_ID</Script>.Value.Trim
                    sqlcm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                    sqlcm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                    sqlcm.Parameters.AddWithValue("@WBS_ID", If(criteria._wbsId, String.Empty))

                    sqlcm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#Region "Clear Cache"

        ''' <summary>
        ''' Clears the shared info-list cache after each server-side data portal call so WBIInfoList
        ''' sees the change; Save also clears it on the calling side.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
                WBIInfoList.InvalidateCache()
            End If
        End Sub

#End Region


#End Region
#Region "Shared function"
        ''' <summary>
        ''' Answers from the cached WBIInfoList, unlike KeyDuplicated, which queries the table
        ''' directly.
        ''' </summary>
        Public Shared Function Exists(ByVal pWbsId As String) As Boolean
            Return WBIInfoList.ContainsCode(pWbsId)
        End Function
        Public Shared Function KeyDuplicated(ByVal pWbsId As String) As Boolean
            ' Builds literal SQL in which every value passes through SqlText so embedded quotes
            ' are doubled; the count covers only the current entity and site.
            Dim sql As String = <Script>SELECT COUNT(*) FROM velvatix_WBI WHERE DTB='<%= SqlText(Helper.Context.velvatixContext.CurrentBECode()) %>' AND SITE='<%= SqlText(Helper.Context.velvatixContext.MySite()) %>' AND WBS_ID='<%= SqlText(pWbsId) %>'</Script>.Value.Trim
            Return SQLCommander.GetScalarInteger(sql, "") > 0
        End Function
        ''' <summary>
        ''' Doubles single quotes, e.g. it's becomes it''s, so the value stays inside its quoted
        ''' literal; Nothing becomes an empty string.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function
#End Region
#Region "Interface Implementation"
        ''' <summary>
        ''' Interface entry points delegate to the typed methods so generic screens can clone, load
        ''' and list WBI items.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
            Return Me.CloneWBI(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
            Return WBI.GetBO(id)
        End Function
        ''' <summary>
        ''' Standard reference commands, followed by UnLock, a "|" entry, and the milestones action.
        ''' </summary>
        Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
            Dim cmds As List(Of String) = Helper.Action.StandardReferenceCommands.ToList
            cmds.Add("UnLock")
            cmds.Add("|")
            cmds.Add(velvatix.BO.PCMAction._Milestones)
            Return cmds.ToArray
        End Function

        Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
            Return GetType(WBI).ToString
        End Function


        Public Function myName() As String Implements Helper.IGenPartObject.myName
            Return GetType(WBI).ToString.Leaf
        End Function

        Public Function myQueryList() As IList Implements Helper.IGenPartObject.myQueryList
            Return WBIInfoList.GetWBIInfoList
        End Function

#End Region

        ''' <summary>
        ''' Only budget items may have milestones; for any other item BusinessRuleStop is raised. An
        ''' existing MSH keyed by the WBS code is returned unchanged, while a new one takes the
        ''' item's name and responsible manager and is saved before it is returned.
        ''' </summary>
        Public Function CreateMyMilestones() As MSH
            If Not IsBdgItem Then
                Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Milestones used for budget item only"))
                Return Nothing
            End If
            If MSH.Exists(_wbsCode) Then
                Return MSH.GetMSH(_wbsCode)
            Else
                Dim m As MSH = MSH.NewMSH(_wbsCode)
                m.Description = _wbsName
                m.LookUp = _respManager
                Return m.Save
            End If
        End Function

        ''' <summary>
        ''' Builds the document-link reference: the code followed by each non-empty analysis word
        ''' tagged with its index, joined by "|". For example code B100 with W0 = NORTH and W3 =
        ''' CIVIL gives B100|W0#NORTH|W3#CIVIL; an empty code is dropped by the filter, and when
        ''' nothing remains the result is empty.
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Dim DLs As New List(Of String)
            DLs.Add(_wbsCode)
            If Not String.IsNullOrEmpty(_analW0) Then DLs.Add(String.Format("W0#{0}", _analW0))
            If Not String.IsNullOrEmpty(_analW1) Then DLs.Add(String.Format("W1#{0}", _analW1))
            If Not String.IsNullOrEmpty(_analW2) Then DLs.Add(String.Format("W2#{0}", _analW2))
            If Not String.IsNullOrEmpty(_analW3) Then DLs.Add(String.Format("W3#{0}", _analW3))
            If Not String.IsNullOrEmpty(_analW4) Then DLs.Add(String.Format("W4#{0}", _analW4))
            If Not String.IsNullOrEmpty(_analW5) Then DLs.Add(String.Format("W5#{0}", _analW5))
            If Not String.IsNullOrEmpty(_analW6) Then DLs.Add(String.Format("W6#{0}", _analW6))
            If Not String.IsNullOrEmpty(_analW7) Then DLs.Add(String.Format("W7#{0}", _analW7))
            If Not String.IsNullOrEmpty(_analW8) Then DLs.Add(String.Format("W8#{0}", _analW8))
            If Not String.IsNullOrEmpty(_analW9) Then DLs.Add(String.Format("W9#{0}", _analW9))
            Dim ActiveDLs As IEnumerable(Of String) = From itm In DLs Where Not itm Is Nothing AndAlso Not itm.Trim = ""
            If ActiveDLs.Count = 0 Then Return String.Empty
            Return String.Join("|", ActiveDLs.ToArray)
        End Function

        ''' <summary>
        ''' Fixed transaction type reported for document links to these items.
        ''' </summary>
        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return "WBS"
        End Function
    End Class
End Namespace
