' Builds the code, lookup and description lists (SimpleInfo) that the application offers as
' choices, from several sources: a repository under the LKU target, hard-coded defaults, enum
' types, the current SmartPeriod, and an embedded XML resource. Repository-backed lists follow one
' pattern: GetLookUp is tried first, and when it yields nothing a default list is built and
' written back with SaveLookUp. Hard-coded and repository-backed lists are cached in shared fields
' on first call, and the same list instance is returned afterwards. Several of them pass through
' Localize on every call, which rewrites the shared entries' descriptions in place.
Imports System.Xml.Linq
Imports System.Collections
Imports System.Collections.Generic
Imports velvatix.Helper
Public Class SimpleInfoLists

#Region "Targets used for Lookup"
    ''' <summary>
    ''' Every RFMSCRepository built in this class uses this target, so each lookup ID is a key
    ''' within it.
    ''' </summary>
    Const STR_LKU = "LKU" 'Repository Target for SimpleInfoLists
#End Region

#Region "Static Methods for creating commonly used lookupslist"
    ''' <summary>
    ''' Returns an empty list when nothing is stored under the ID. Callers such as AM and EquStatus
    ''' treat an empty result as "not seeded yet". On a parse error, the entries already added
    ''' before the failure are still returned.
    ''' </summary>
    Public Shared Function GetLookUp(ByVal SimpleLookUpID As String) As List(Of SimpleInfo)
        'Get SimpleInfoLists from repository
        Dim result As New List(Of SimpleInfo)
        Dim repos As New RFMSCRepository(STR_LKU)
        ' The False argument is passed unchanged to the repository, and SaveLookUp passes the same
        ' value when writing.
        Dim _resultStr As String = repos.LoadFromRepository(SimpleLookUpID, False)
        If Not String.IsNullOrEmpty(_resultStr) Then
            Try
                Dim xele As XElement = XElement.Parse(_resultStr)
                ' Descendants walks every nested element at any depth, not only direct children,
                ' so each element below the root becomes one SimpleInfo.
                For Each child As XElement In xele.Descendants
                    Dim zinfo As SimpleInfo
                    zinfo = New SimpleInfo
                    ' An absent attribute gives Nothing through the VB XML attribute axis. Here
                    ' the description comes from "Desc", whereas BuildFromXML reads "Description".
                    zinfo._Code = child.@Code
                    zinfo._LookUp = child.@LookUp
                    ' The stored description is used as the ResStr key, so translation happens at
                    ' load time.
                    zinfo._Description = ResStr(child.@Desc)
                    result.Add(zinfo)
                Next
            Catch ex As Exception
                TextLogger.Log("Error getting lookup : {0}", SimpleLookUpID)
                TextLogger.Log(ex)
            End Try
        End If
        Return result
    End Function
    ''' <summary>
    ''' Overwrites whatever is stored under LookUpID. The root element is "lu", and each entry's own
    ''' ToXML supplies one child element. GetLookUp can read this back because it reads every
    ''' descendant regardless of the root name.
    ''' </summary>
    Public Shared Sub SaveLookUp(ByVal LookUpID As String, ByVal infoList As IEnumerable(Of SimpleInfo))
        'Saves a Lookup in the repository
        Dim List As New XElement("lu")
        ' The query is evaluated when added to the element, so infoList is enumerated once here.
        List.Add(From info As SimpleInfo In infoList Select info.ToXML)
        Dim xele As XElement = List
        Dim repos As New RFMSCRepository(STR_LKU)
        ' The XML is stored as trimmed text, which is what GetLookUp parses back with
        ' XElement.Parse.
        repos.SaveToRepository(LookUpID, xele.ToString.Trim, False)
    End Sub
#End Region

#Region "Converting Enumerations to SimpleInfo List"

    ''' <summary>
    ''' Turns an enum into one SimpleInfo per name. GetValues and GetNames return matching orders,
    ''' so index i pairs each value with its name.
    ''' </summary>
    Public Shared Function Enum2InfoList(Of T)() As List(Of SimpleInfo)
        Dim objType As Type
        objType = GetType(T)
        ' Only types whose direct base is System.Enum pass. For example, T = Integer throws here
        ' before any list is built.
        If objType.BaseType IsNot GetType([Enum]) Then Throw New ArgumentException("T must be of type System.Enum")
        Dim _ar As Array
        Dim _names() As String
        _ar = [Enum].GetValues(objType)
        _names = [Enum].GetNames(objType)
        Dim _result As New List(Of SimpleInfo)
        For i As Integer = 0 To _ar.Length - 1
            Dim yy As New SimpleInfo
            ' The value is zero-padded to at least two digits: 3 gives "03", 12 gives "12", 123
            ' gives "123".
            yy._Code = String.Format("{0:00}", CInt(_ar(i)))
            yy._LookUp = _names(i)
            ' The enum member name is the resource key, so the description is the translated name.
            yy._Description = ResStr(_names(i))
            _result.Add(yy)
        Next
        Return _result
    End Function

    ''' <summary>
    ''' Maps each enum value to its member name, with the same enum check as Enum2InfoList.
    ''' </summary>
    Public Shared Function Enum2Dic(Of T)() As Dictionary(Of Integer, String)
        Dim objType As Type
        objType = GetType(T)
        If objType.BaseType IsNot GetType([Enum]) Then Throw New ArgumentException("T must be of type System.Enum")
        Dim _ar As Array
        Dim _names() As String
        _ar = [Enum].GetValues(objType)
        _names = [Enum].GetNames(objType)
        Dim _result As New Dictionary(Of Integer, String)
        For i As Integer = 0 To _ar.Length - 1
            ' Dictionary.Add throws ArgumentException when two enum names share one value, because
            ' the second name repeats the key.
            _result.Add(CInt(_ar(i)), _names(i))
        Next
        Return _result
    End Function
    ''' <summary>
    ''' Reads SimpleInfo entries from an in-memory element, with no repository involved. Nothing
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function BuildFromXML(ByVal xele As XElement) As List(Of SimpleInfo)
        Dim list As New List(Of SimpleInfo)
        If xele Is Nothing Then Return list
        Try
            ' Each descendant element at any depth becomes one entry. DNz is given String.Empty
            ' with each attribute, and the description comes from the "Description" attribute.
            Dim data = From node As XElement In xele.Descendants _
                       Select New SimpleInfo With {._Code = DNz(node.@Code, String.Empty), _
                                                ._LookUp = DNz(node.@LookUp, String.Empty), _
                                                ._Description = DNz(node.@Description, String.Empty)}
            ' The list variable is replaced only after ToList completes. A failure while
            ' enumerating therefore leaves the empty list, never a partial one, and the exception
            ' is swallowed.
            list = data.ToList
        Catch ex As Exception

        End Try

        Return list
    End Function


#End Region

#Region "Classes And Encapsulating Classes for Lookups"

#Region "Report List For Selection"
    ''' <summary>
    ''' Holds the report layout codes as constants, next to the cached selection list that groups
    ''' them by module name in LookUp.
    ''' </summary>
    Public Class ReportLayoutsType
        Public Const STR_EB = "eBanking"
        Public Const STR_JL = "JL"
        Public Const STR_JLRE = "JLRE"
        Public Const STR_AL = "AL"
        Public Const STR_ARQ = "ARQ"
        Public Const STR_CLS = "CLS"
        Public Const STR_ALVAS = "ALVAS"
        Public Const STR_LQ = "LQ"
        Public Const STR_ML = "ML"
        Public Const STR_IL = "IL"
        Public Const STR_NQ = "NQ"
        Public Const STR_ASL = "ASL"
        Public Const STR_SI = "SI"
        Public Const STR_PI = "PI"
        Public Const STR_PO = "PO"
        Public Const STR_GRN = "GRN"
        Public Const STR_CONTRACT = "CTR"
        Public Const STR_CONTR_LIST = "CTRLST"
        Public Const STR_PRLST = "PRLST"
        Public Const STR_CLSTM = "CLSTM"
        Public Const STR_BIV = "BIV"
        Public Const STR_CMM = "CMM"
        Public Const STR_FCV = "FCV"
        Public Const STR_WBS = "WBS"
        Public Const STR_ICPC = "ICPC"
        Public Const STR_TLST = "TLST"
        Public Const STR_TSH = "TSH"
        Public Const STR_EPR = "EPR"
        Public Const STR_EEV = "EEV"
        Public Const STR_EAD = "EAD"
        Public Const STR_TSM = "TSM"
        Public Const STR_TSMFORM = "TSMFORM"
        Public Const STR_TSA = "TSA"
        Public Const STR_WO = "WO"
        Public Const STR_WOFORM = "WOFORM"
        Public Const STR_SL = "SL"
        Public Const STR_PKL = "PKL"
        Public Const STR_PEV = "PEV"
        Public Const STR_ADV = "ADV"

        ''' <summary>
        ''' Built once per process and shared by all callers. The entries' descriptions are
        ''' rewritten by Localize on every GetTypeList call.
        ''' </summary>
        Private Shared _reportLayouts As List(Of SimpleInfo)
        ''' <summary>
        ''' Codes defined above but not added here, such as STR_EB's neighbours, still appear only
        ''' if listed below. Currently every constant from STR_EB to STR_ADV is added exactly once.
        ''' </summary>
        Public Shared Function GetTypeList() As List(Of SimpleInfo)
            If _reportLayouts Is Nothing Then
                _reportLayouts = New List(Of SimpleInfo)
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_EB, ._LookUp = "Ledger", ._Description = "eBanking layout (cvs)"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_JL, ._LookUp = "Ledger", ._Description = "Journal Listing"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_AL, ._LookUp = "Ledger", ._Description = "Account Listing"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_CLS, ._LookUp = "Ledger", ._Description = "Debtor/Creditor Statement"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_ALVAS, ._LookUp = "Ledger", ._Description = "Account Listing - Short"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_LQ, ._LookUp = "Ledger", ._Description = "Ledger Inquiry Report"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_ML, ._LookUp = "Inventory", ._Description = "Movement Listing"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_IL, ._LookUp = "Inventory", ._Description = "Item Listing"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_NQ, ._LookUp = "Inventory", ._Description = "Inventory Inquiry Report"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_ICPC, ._LookUp = "Inventory", ._Description = "Inventory Physical Count"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_ASL, ._LookUp = "FixedAsset", ._Description = "Asset Listing"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_SI, ._LookUp = "Sales", ._Description = "Sales Invoice"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_PI, ._LookUp = "Purchase", ._Description = "Purchase Invoice"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_PO, ._LookUp = "Purchase", ._Description = "Purchase Order"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_GRN, ._LookUp = "Purchase", ._Description = "Good Receipt Note"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_CONTRACT, ._LookUp = "Contract", ._Description = "Contract Template"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_CONTR_LIST, ._LookUp = "Contract", ._Description = "Contract List"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_PRLST, ._LookUp = "RE", ._Description = "Property Listing"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_ARQ, ._LookUp = "RE", ._Description = "Account Receivable"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_CLSTM, ._LookUp = "RE", ._Description = "Client Statement"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_JLRE, ._LookUp = "RE", ._Description = "Journal Listing (RE)"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_BIV, ._LookUp = "CostManagement", ._Description = "Budget Item/Forecast Trans"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_CMM, ._LookUp = "CostManagement", ._Description = "Commitment Ledger"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_FCV, ._LookUp = "CostManagement", ._Description = "VOWD Phasing"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_WBS, ._LookUp = "CostManagement", ._Description = "Work Breakdown Structure"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_TLST, ._LookUp = "Task", ._Description = "Task List"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_TSH, ._LookUp = "HR", ._Description = "Time Sheet"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_TSM, ._LookUp = "HR", ._Description = "Time Sheet Page (TSM)"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_TSMFORM, ._LookUp = "HR", ._Description = "Time Sheet Form-Monthly (TSM)"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_TSA, ._LookUp = "HR", ._Description = "TimeSheets Approval Form"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_EPR, ._LookUp = "HR", ._Description = "Payroll"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_EEV, ._LookUp = "HR", ._Description = "Event"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_EAD, ._LookUp = "HR", ._Description = "Employee's Advance"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_WO, ._LookUp = "CSM", ._Description = "Work Order"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_WOFORM, ._LookUp = "CSM", ._Description = "Work Order Form"})

                _reportLayouts.Add(New SimpleInfo With {._Code = STR_SL, ._LookUp = "SO", ._Description = "Sales Listing"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_PKL, ._LookUp = "SO", ._Description = "Picking List"})
                ' PEV and ADV are appended after the SO entries, but the sort that follows moves
                ' them into the RE and HR groups.
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_PEV, ._LookUp = "RE", ._Description = "Mainternance Event"})
                _reportLayouts.Add(New SimpleInfo With {._Code = STR_ADV, ._LookUp = "HR", ._Description = "Advance Form"})

                ' Sorting by LookUp then Code groups layouts by module whatever the insertion
                ' order. The result replaces the cached list with a new sorted instance.
                _reportLayouts = (From l In _reportLayouts Order By l.LookUp, l.Code).ToList
            End If
            ' Runs on each call, even when the cached list is returned, and mutates the same
            ' SimpleInfo objects that earlier callers received.
            Localize(_reportLayouts)
            Return _reportLayouts
        End Function
        ''' <summary>
        ''' Linear search over the sorted cached list, which it builds on first use.
        ''' </summary>
        Public Shared Function GetRDInfo(ByVal pCode As String) As SimpleInfo
            For Each m In GetTypeList()
                ' The first entry whose CompareTo against the code returns 0 is returned. That
                ' entry is the shared cached instance, not a copy.
                If m.CompareTo(pCode) = 0 Then Return m
            Next
            ' Unknown codes still produce a result: a new entry carrying only the code, which is
            ' not added to the cached list.
            Return New SimpleInfo With {._Code = pCode}
        End Function
    End Class

#End Region

    ''' <summary>
    ''' Node type codes for workflows, with the same cache-then-localize pattern as the report
    ''' layouts.
    ''' </summary>
    Public Class WorkflowNode
        Public Const START As String = "START"
        Public Const CONDITION As String = "CONDITION"
        Public Const DATAENTRY As String = "DATAENTRY"
        Public Const APPROVAL As String = "APPROVAL"
        ''' <summary>
        ''' The constant name and its stored value differ, so stored data holds "END" for this node
        ''' type.
        ''' </summary>
        Public Const FINISH As String = "END"
        Private Shared _wfNodeType As List(Of SimpleInfo)
        Public Shared Function WfNodeType() As List(Of SimpleInfo)
            If _wfNodeType Is Nothing Then
                _wfNodeType = New List(Of SimpleInfo)
                _wfNodeType.Add(New SimpleInfo With {._Code = START, ._Description = "Workflow Starting Node"})
                _wfNodeType.Add(New SimpleInfo With {._Code = CONDITION, ._Description = "Workflow Condition Node"})
                _wfNodeType.Add(New SimpleInfo With {._Code = DATAENTRY, ._Description = "Data Entry Node"})
                _wfNodeType.Add(New SimpleInfo With {._Code = APPROVAL, ._Description = "User Approval Node"})
                _wfNodeType.Add(New SimpleInfo With {._Code = FINISH, ._Description = "Workflow Ending Node"})
            End If
            Localize(_wfNodeType)
            Return _wfNodeType
        End Function
    End Class

    ''' <summary>
    ''' Character set names used as codes. The list is cached on first call and localized on every
    ''' call.
    ''' </summary>
    Public Class CharacterSets
        Private Shared _charSets As List(Of SimpleInfo)
        Public Shared Function GetCharacterSets() As List(Of SimpleInfo)
            If _charSets Is Nothing Then
                _charSets = New List(Of SimpleInfo)
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-1", ._Description = "Default ISO-8859-1"})
                _charSets.Add(New SimpleInfo With {._Code = "UTF - 8", ._Description = "UTF-8"})
                _charSets.Add(New SimpleInfo With {._Code = "SHIFT-JIS", ._Description = "SHIFT-JIS"})
                _charSets.Add(New SimpleInfo With {._Code = "CP437", ._Description = "CP437"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-2", ._Description = "ISO-8859-2"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-3", ._Description = "ISO-8859-3"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-4", ._Description = "ISO-8859-4"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-5", ._Description = "ISO-8859-5"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-6", ._Description = "ISO-8859-6"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-7", ._Description = "ISO-8859-7"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-8", ._Description = "ISO-8859-8"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-9", ._Description = "ISO-8859-9"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-10", ._Description = "ISO-8859-10"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-11", ._Description = "ISO-8859-11"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-12", ._Description = "ISO-8859-12"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-13", ._Description = "ISO-8859-13"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-14", ._Description = "ISO-8859-14"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-15", ._Description = "ISO-8859-15"})
                _charSets.Add(New SimpleInfo With {._Code = "ISO-8859-16", ._Description = "ISO-8859-16"})
            End If
            Localize(_charSets)
            Return _charSets
        End Function
    End Class

    ''' <summary>
    ''' Column type codes, plus a CSLA rule method that checks a property value against them.
    ''' </summary>
    Public Class ColumnTypes
        Public Const Lookup_Type As String = "Lookup"
        Public Const Description_Type As String = "Description"
        Public Const String_Type As String = "String"
        Public Const Text_Type As String = "Text"
        Public Const Decimal_Type As String = "Decimal"
        Public Const Integer_Type As String = "Integer"
        Public Const SD_Type As String = "SDate"
        Public Const ST_Type As String = "STime"
        Public Const SP_Type As String = "SPeriod"


        Private Shared _columnTypes As List(Of SimpleInfo)
        Public Shared Function GetColumnTypes() As List(Of SimpleInfo)
            If _columnTypes Is Nothing Then
                _columnTypes = New List(Of SimpleInfo)
                ' The empty code stands for the default string type, so an empty property value
                ' passes ContainCode.
                _columnTypes.Add(New SimpleInfo With {._Code = String.Empty, ._Description = "Default - String"})
                _columnTypes.Add(New SimpleInfo With {._Code = Lookup_Type, ._Description = "Lanletec lookup (15 charaters)"})
                _columnTypes.Add(New SimpleInfo With {._Code = Description_Type, ._Description = "Lanletec Descrription (50 characters)"})
                _columnTypes.Add(New SimpleInfo With {._Code = String_Type, ._Description = String_Type})
                _columnTypes.Add(New SimpleInfo With {._Code = Text_Type, ._Description = Text_Type})
                _columnTypes.Add(New SimpleInfo With {._Code = Integer_Type, ._Description = Integer_Type})
                _columnTypes.Add(New SimpleInfo With {._Code = Decimal_Type, ._Description = Decimal_Type})
                _columnTypes.Add(New SimpleInfo With {._Code = SD_Type, ._Description = "Smart Date"})
                _columnTypes.Add(New SimpleInfo With {._Code = ST_Type, ._Description = "Smart Time"})
                _columnTypes.Add(New SimpleInfo With {._Code = SP_Type, ._Description = "Smart Period"})
            End If
            Localize(_columnTypes)
            Return _columnTypes
        End Function
        ''' <summary>
        ''' CSLA rule handler: it returns True when the property named in e.PropertyName holds one
        ''' of the codes below, and otherwise sets e.Description and returns False.
        ''' </summary>
        Public Shared Function ContainCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' The property is read late-bound by name, so the rule works on any target type that
            ' exposes that property.
            Dim s As String = CallByName(Target, e.PropertyName, CallType.Get).ToString
            For Each info As SimpleInfo In GetColumnTypes()
                ' Comparison is exact and case-sensitive on the string value. "Date" fails because
                ' only "SDate" exists, and "decimal" fails against "Decimal".
                If info.Code = s Then Return True
            Next
            ' The format text is translated before the value is inserted, so the message reads
            ' "Column type Date is not supported" in the user's language.
            e.Description = String.Format(SatResourceProxy.ResStr("Column type {0} is not supported"), s)
            Return False
        End Function
    End Class

#End Region

#Region "Functions Returning Lookups"
    'Different Encapsulation to encourage reusability
    Public Shared Function GetModules() As List(Of SimpleInfo)
        ' Cached on first call. Unlike most lists here, it is neither stored in the repository nor
        ' passed through Localize.
        If _modules Is Nothing Then
            _modules = New List(Of SimpleInfo)
            _modules.Add(New SimpleInfo With {._Code = "LA", ._LookUp = "Ledger", ._Description = "Ledger Transactions"})
            _modules.Add(New SimpleInfo With {._Code = "_ME", ._LookUp = "Inventory", ._Description = "Inventory Movements"})
            _modules.Add(New SimpleInfo With {._Code = "GRN", ._LookUp = "Purchase", ._Description = "Good Receipt Note"})
            _modules.Add(New SimpleInfo With {._Code = "POD", ._LookUp = "Purchase", ._Description = "Purchase Order Processing"})
            _modules.Add(New SimpleInfo With {._Code = "AINV", ._LookUp = "Purch.Inv", ._Description = "Approved Purchase Invoice"})
            _modules.Add(New SimpleInfo With {._Code = "SOD", ._LookUp = "Sales", ._Description = "Sales Order"})
            _modules.Add(New SimpleInfo With {._Code = "SID", ._LookUp = "Sales.Inv", ._Description = "Sales Invoice"})
            _modules.Add(New SimpleInfo With {._Code = "RESID", ._LookUp = "RE Sales.Inv", ._Description = "Real Estate Sales Invoice"})
            _modules.Add(New SimpleInfo With {._Code = "ARJ", ._LookUp = "CashJournal", ._Description = "Cash Receipt Journal"})
        End If
        Return _modules
    End Function
    ''' <summary>
    ''' Lists periods around the current one, with offsets read from filters under "from" and "to".
    ''' When those keys are absent, -36 and 24 are passed as defaults.
    ''' </summary>
    Public Shared Function GetPeriods(Optional ByVal filters As Dictionary(Of String, String) = Nothing) As List(Of SimpleInfo)
        Dim curP = SmartPeriod.CurrentPeriod
        Dim r As New List(Of SimpleInfo)
        ' filters may be Nothing, because GetValueByKey is called as an extension method rather
        ' than on the dictionary instance.
        Dim fromp As Integer = filters.GetValueByKey("from", -36).ToInteger
        Dim top As Integer = filters.GetValueByKey("to", 24).ToInteger
        Dim prd As SmartPeriod
        ' Both ends are inclusive: the defaults give 61 periods, from 36 before the current period
        ' to 24 after it. A "from" greater than "to" gives an empty list.
        For i As Integer = fromp To top
            prd = (curP + i)
            ' The code is the period in toSunPeriod form, and the lookup holds the period's year.
            r.Add(New SimpleInfo With {._LookUp = prd.Year, ._Code = prd.toSunPeriod, ._Description = prd.Text})
        Next
        Return r
    End Function
    ''' <summary>
    ''' Same range and defaults as GetPeriods; the two differ only in how the code is formatted.
    ''' </summary>
    Public Shared Function GetMonths(Optional ByVal filters As Dictionary(Of String, String) = Nothing) As List(Of SimpleInfo)
        Dim curP = SmartPeriod.CurrentPeriod
        Dim r As New List(Of SimpleInfo)
        Dim fromp As Integer = filters.GetValueByKey("from", -36).ToInteger
        Dim top As Integer = filters.GetValueByKey("to", 24).ToInteger
        Dim prd As SmartPeriod
        Dim info As SimpleInfo
        For i As Integer = fromp To top
            prd = (curP + i)
            info = New SimpleInfo
            info._LookUp = prd.Year
            ' The code is the period formatted with the "yyyy-PPP" pattern of
            ' SmartPeriod.ToString.
            info._Code = prd.ToString("yyyy-PPP")
            info._Description = prd.Text
            r.Add(info)
        Next
        Return r
    End Function
    ''' <summary>
    ''' Lists years around the current period's year. The default offsets are -20 and 20, which
    ''' gives 41 entries inclusive.
    ''' </summary>
    Public Shared Function GetYears(Optional ByVal filters As Dictionary(Of String, String) = Nothing) As List(Of SimpleInfo)
        Dim curY = SmartPeriod.CurrentPeriod.Year
        Dim r As New List(Of SimpleInfo)
        Dim fromY As Integer = filters.GetValueByKey("from", -20).ToInteger
        Dim toY As Integer = filters.GetValueByKey("to", 20).ToInteger
        Dim y As Integer
        For i As Integer = fromY To toY
            y = curY + i
            ' The integer year is stored as the code text. For example, with a current year of Y
            ' and i = -1, the code is Y-1 and the description is the translated "Year {0}" with
            ' that number.
            r.Add(New SimpleInfo With {._Code = y, ._Description = String.Format(ResStr("Year {0}"), y)})
        Next
        Return r
    End Function

    ''' <summary>
    ''' Backing cache for GetModules, filled on its first call.
    ''' </summary>
    Private Shared _modules As List(Of SimpleInfo)

    Private Shared _AM As List(Of SimpleInfo)

    ''' <summary>
    ''' Repository-backed marker codes: the stored "_AM" lookup is loaded first, and the 15 defaults
    ''' below are used and saved when nothing is stored.
    ''' </summary>
    Public Shared Function AM() As List(Of SimpleInfo)
        If _AM Is Nothing Then
            _AM = GetLookUp("_AM")
            ' An empty result also follows a parse failure in GetLookUp, so a broken stored value
            ' is overwritten by the defaults.
            If _AM.Count = 0 Then
                _AM = New List(Of SimpleInfo)
                _AM.Add(New SimpleInfo With {._Code = "", ._LookUp = "", ._Description = "Clear Allocation Marker"})
                _AM.Add(New SimpleInfo With {._Code = "Y", ._LookUp = "", ._Description = "Select for allocation"})
                _AM.Add(New SimpleInfo With {._Code = "C", ._LookUp = "", ._Description = "Correction Marker"})
                _AM.Add(New SimpleInfo With {._Code = "W", ._LookUp = "", ._Description = "WithHold"})
                _AM.Add(New SimpleInfo With {._Code = "F", ._LookUp = "", ._Description = "Mark for Force Payment"})
                _AM.Add(New SimpleInfo With {._Code = "0", ._LookUp = "", ._Description = "Marker 0"})
                _AM.Add(New SimpleInfo With {._Code = "1", ._LookUp = "", ._Description = "Marker 1"})
                _AM.Add(New SimpleInfo With {._Code = "2", ._LookUp = "", ._Description = "Marker 2"})
                _AM.Add(New SimpleInfo With {._Code = "3", ._LookUp = "", ._Description = "Marker 3"})
                _AM.Add(New SimpleInfo With {._Code = "4", ._LookUp = "", ._Description = "Marker 4"})
                _AM.Add(New SimpleInfo With {._Code = "5", ._LookUp = "", ._Description = "Marker 5"})
                _AM.Add(New SimpleInfo With {._Code = "6", ._LookUp = "", ._Description = "Marker 6"})
                _AM.Add(New SimpleInfo With {._Code = "7", ._LookUp = "", ._Description = "Marker 7"})
                _AM.Add(New SimpleInfo With {._Code = "8", ._LookUp = "", ._Description = "Marker 8"})
                _AM.Add(New SimpleInfo With {._Code = "9", ._LookUp = "", ._Description = "Marker 9"})
                ' Saving makes the defaults the stored lookup, so later loads, including after a
                ' restart, read them from the repository.
                SaveLookUp("_AM", _AM)
            End If
        End If
        ' Runs on each call and rewrites the cached entries' descriptions through ResStr.
        Localize(_AM)
        Return _AM
    End Function

    Private Shared _PaymentTerms As List(Of SimpleInfo)
    ''' <summary>
    ''' Hard-coded and cached. Descriptions are translated once, when first built, and this method
    ''' does not call Localize.
    ''' </summary>
    Public Shared Function PaymentTerms() As List(Of SimpleInfo)
        If _PaymentTerms Is Nothing Then
            _PaymentTerms = New List(Of SimpleInfo)
            _PaymentTerms.Add(New SimpleInfo With {._Code = "", ._LookUp = "", ._Description = "N/A"})
            _PaymentTerms.Add(New SimpleInfo With {._Code = "M", ._LookUp = "Monthly", ._Description = ResStr("The day number in the transaction date is replaced by the last day of the month, and the payment terms days are added to this month end date.")})
            _PaymentTerms.Add(New SimpleInfo With {._Code = "N", ._LookUp = "NetMonthly", ._Description = ResStr("the due date is calculated as today’s date plus N months")})
        End If
        Return _PaymentTerms
    End Function
#Region "Repositoryless Lookups"
    Private Shared _refStatus As List(Of SimpleInfo)
    ''' <summary>
    ''' Record status codes, where the empty code means active. The list is translated once at first
    ''' build and never stored in the repository.
    ''' </summary>
    Public Shared Function RefStatus() As List(Of SimpleInfo)
        If _refStatus Is Nothing Then
            _refStatus = New List(Of SimpleInfo)
            _refStatus.Add(New SimpleInfo With {._Code = "", ._LookUp = "", ._Description = ResStr("Active")}) 'Ref Status
            _refStatus.Add(New SimpleInfo With {._Code = "S", ._LookUp = "", ._Description = ResStr("Suspended record")}) 'Ref Status
            _refStatus.Add(New SimpleInfo With {._Code = "C", ._LookUp = "", ._Description = ResStr("Closed record")}) 'Ref Status
        End If
        Return _refStatus
    End Function
#End Region

    Private Shared _equStatus As List(Of SimpleInfo)
    ''' <summary>
    ''' Same repository-then-seed pattern as AM. Here the descriptions are translated before saving,
    ''' so the seeded lookup is stored in the language active at that moment.
    ''' </summary>
    Public Shared Function EquStatus() As List(Of SimpleInfo)
        If _equStatus Is Nothing Then
            _equStatus = GetLookUp("EQU_STATUS")
            If _equStatus.Count = 0 Then
                _equStatus = New List(Of SimpleInfo)
                _equStatus.Add(New SimpleInfo With {._Code = "", ._LookUp = "", ._Description = ResStr("Active")})
                _equStatus.Add(New SimpleInfo With {._Code = "I", ._LookUp = "", ._Description = ResStr("In Active")})
                _equStatus.Add(New SimpleInfo With {._Code = "D", ._LookUp = "", ._Description = ResStr("Disposed")})
                _equStatus.Add(New SimpleInfo With {._Code = "L", ._LookUp = "", ._Description = ResStr("Lost")})
                _equStatus.Add(New SimpleInfo With {._Code = "S", ._LookUp = "", ._Description = ResStr("In Storage")})
                ' After this, GetLookUp("EQU_STATUS") returns the saved entries, and the defaults
                ' are no longer used.
                SaveLookUp("EQU_STATUS", _equStatus)
            End If
        End If
        Return _equStatus
    End Function

    Private Shared _AT As List(Of SimpleInfo) = Nothing
    ''' <summary>
    ''' Account type codes with the same repository-then-seed pattern. Seeded descriptions pass
    ''' through ResStr when built and again through Localize on return.
    ''' </summary>
    Public Shared Function GetAccountTypes() As List(Of SimpleInfo)
        If _AT Is Nothing Then
            _AT = GetLookUp("_AT")
            If _AT.Count = 0 Then
                _AT = New List(Of SimpleInfo)
                _AT.Add(New SimpleInfo With {._Code = "B", ._LookUp = "", ._Description = ResStr("Balance Sheet Account")})
                _AT.Add(New SimpleInfo With {._Code = "C", ._LookUp = "", ._Description = ResStr("Creditor")})
                _AT.Add(New SimpleInfo With {._Code = "D", ._LookUp = "", ._Description = ResStr("Debtor")})
                _AT.Add(New SimpleInfo With {._Code = "T", ._LookUp = "", ._Description = ResStr("T-Client")})
                _AT.Add(New SimpleInfo With {._Code = "P", ._LookUp = "", ._Description = ResStr("Profit and Lost Account")})
                _AT.Add(New SimpleInfo With {._Code = "M", ._LookUp = "", ._Description = ResStr("Memo Account")})
                SaveLookUp("_AT", _AT)
            End If
        End If
        ' Unlike EquStatus, this list is localized on every call.
        Localize(_AT)
        Return _AT
    End Function
    ''' <summary>
    ''' Uses each current description as the ResStr key and writes the result back into the same
    ''' objects. Every holder of these instances sees the change.
    ''' </summary>
    Private Shared Sub Localize(ByVal thelist As IEnumerable(Of SimpleInfo))
        'Ensures translation in proper language
        For Each info In thelist
            info._Description = ResStr(info._Description) 'Safe
        Next
    End Sub
    ''' <summary>
    ''' Not cached: the embedded Lookupables resource is parsed again on every call, and a new list
    ''' is returned.
    ''' </summary>
    Public Shared Function LookupAbleCodes() As List(Of SimpleInfo)
        Dim _rv As New List(Of SimpleInfo)
        Dim _ele As XElement = XElement.Parse(My.Resources.Lookupables)
        ' Only elements named "row", at any depth, are read. Other elements in the resource are
        ' ignored.
        For Each xl In _ele.Descendants("row")
            Dim _ccode = xl.@Code
            ' Rows without a Code attribute are skipped, and for duplicate codes the first row
            ' wins. Rows with codes "A", "B", "A" give two entries.
            If _ccode Is Nothing OrElse _rv.Where(Function(info) info.Code.Equals(_ccode)).Count <> 0 Then Continue For
            _rv.Add(New SimpleInfo With {._Code = _ccode,
                                         ._LookUp = xl.@LookUp,
                                         ._Description = xl.@Description
                    }
            )
        Next
        ' The descriptions read from the resource attribute serve as ResStr keys for translation.
        Localize(_rv)
        Return _rv
    End Function
#End Region

End Class
