' Keeps one set of string settings for the current velvatixContext.CurrentBECode, stored as
' attributes of a single XML element in one row of velvatix_RFMSCs. The row is found by the
' three-part key of _DTB, ZPL and thekey. CSLA data portal factories create, fetch or delete the
' object. DataPortal_Fetch parses the stored XML into the private fields, and the property setters
' track edits and rerun validation. Save checks the object first, then insert and update both
' write the fields back as XML through velvatix_RFMSC_InsertUpdate. ExistsCommand counts rows with
' the same key, so callers can tell whether settings were ever saved.
Imports System.Collections.Generic
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.spcExtensions
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.LINQ_common
Imports velvatix.BO.My.Resources
Imports System.Xml.Linq

Namespace PCM

    <Serializable()> _
    Public Class CMBD
        Inherits BusinessBase(Of CMBD)
        Implements IGenPartObject, IComparable

        ''' <summary>
        ''' Filled in the constructor from velvatixContext.CurrentBECode and used as the VELVATIX_DB
        ''' key in every query and write. Because the class is serializable, the value captured
        ''' where the object was built travels with it through the data portal.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Together with _DTB, ZPL and thekey form the key of the one stored row. Fetch, Insert and
        ''' ExistsCommand all use them, so changing either value points every path at a different
        ''' row.
        ''' </summary>
        Public Const ZPL As String = "BDF"
        Public Const thekey As String = "BusDefPCM"

        ''' <summary>
        ''' Each field below is saved as an XML attribute with exactly the field's name. These names
        ''' are the stored format: DataPortal_Fetch reads them and DataPortal_Insert writes them, so
        ''' renaming a field means changing both places or existing rows stop loading.
        ''' </summary>
        Private _budgetQD As String = String.Empty
        Private _budgetSum As String = String.Empty
        Private _efcQD As String = String.Empty
        Private _efcSum As String = String.Empty
        Private _forecastQD As String = String.Empty
        Private _forecastSum As String = String.Empty
        Private _commitmentQD As String = String.Empty
        Private _commitmentSum As String = String.Empty
        Private _vowdQD As String = String.Empty
        Private _vowdSum As String = String.Empty
        Private _orderRef As String = String.Empty
        Private _paymentQD As String = String.Empty
        Private _paymentSum As String = String.Empty
        Private _paidQD As String = String.Empty
        Private _paidSum As String = String.Empty
        Private _parameter As String = String.Empty
        Private _bILevel As String = String.Empty
        ''' <summary>
        ''' Holds the raw XML text last read from PSM_DATA or last built for saving. It is typed
        ''' Object, but this class only assigns strings to it.
        ''' </summary>
        Private _data As Object = String.Empty

        ''' <summary>
        ''' Every setter in this class follows the same pattern. Nothing becomes an empty string, so
        ''' fields never hold null and the later Trim calls always have a string. PropertyHasChanged
        ''' runs only when the value really differs; it marks the object dirty and rechecks that
        ''' property's rules. Assigning an equal value leaves IsDirty as it was, which matters
        ''' because Save throws on a clean object.
        ''' </summary>
        Public Property BudgetQD() As String
            Get
                Return _budgetQD
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _budgetQD.Equals(value)) Then
                    _budgetQD = value
                    PropertyHasChanged("BudgetQD")
                End If
            End Set
        End Property

        Public Property BudgetSum() As String
            Get
                Return _budgetSum
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _budgetSum.Equals(value)) Then
                    _budgetSum = value
                    PropertyHasChanged("BudgetSum")
                End If
            End Set
        End Property

        Public Property EfcQD() As String
            Get
                Return _efcQD
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _efcQD.Equals(value)) Then
                    _efcQD = value
                    PropertyHasChanged("EfcQD")
                End If
            End Set
        End Property

        Public Property EfcSum() As String
            Get
                Return _efcSum
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _efcSum.Equals(value)) Then
                    _efcSum = value
                    PropertyHasChanged("EfcSum")
                End If
            End Set
        End Property

        Public Property ForecastQD() As String
            Get
                Return _forecastQD
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _forecastQD.Equals(value)) Then
                    _forecastQD = value
                    PropertyHasChanged("ForecastQD")
                End If
            End Set
        End Property

        Public Property ForecastSum() As String
            Get
                Return _forecastSum
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _forecastSum.Equals(value)) Then
                    _forecastSum = value
                    PropertyHasChanged("ForecastSum")
                End If
            End Set
        End Property

        Public Property CommitmentQD() As String
            Get
                Return _commitmentQD
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _commitmentQD.Equals(value)) Then
                    _commitmentQD = value
                    PropertyHasChanged("CommitmentQD")
                End If
            End Set
        End Property

        Public Property CommitmentSum() As String
            Get
                Return _commitmentSum
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _commitmentSum.Equals(value)) Then
                    _commitmentSum = value
                    PropertyHasChanged("CommitmentSum")
                End If
            End Set
        End Property

        Public Property VowdQD() As String
            Get
                Return _vowdQD
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _vowdQD.Equals(value)) Then
                    _vowdQD = value
                    PropertyHasChanged("VowdQD")
                End If
            End Set
        End Property

        Public Property VowdSum() As String
            Get
                Return _vowdSum
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _vowdSum.Equals(value)) Then
                    _vowdSum = value
                    PropertyHasChanged("VowdSum")
                End If
            End Set
        End Property

        Public Property OrderRef() As String
            Get
                Return _orderRef
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _orderRef.Equals(value)) Then
                    _orderRef = value
                    PropertyHasChanged("OrderRef")
                End If
            End Set
        End Property

        Public Property PaymentQD() As String
            Get
                Return _paymentQD
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _paymentQD.Equals(value)) Then
                    _paymentQD = value
                    PropertyHasChanged("PaymentQD")
                End If
            End Set
        End Property

        Public Property PaymentSum() As String
            Get
                Return _paymentSum
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _paymentSum.Equals(value)) Then
                    _paymentSum = value
                    PropertyHasChanged("PaymentSum")
                End If
            End Set
        End Property

        Public Property PaidQD() As String
            Get
                Return _paidQD
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _paidQD.Equals(value)) Then
                    _paidQD = value
                    PropertyHasChanged("PaidQD")
                End If
            End Set
        End Property

        Public Property PaidSum() As String
            Get
                Return _paidSum
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _paidSum.Equals(value)) Then
                    _paidSum = value
                    PropertyHasChanged("PaidSum")
                End If
            End Set
        End Property

        Public Property Parameter() As String
            Get
                Return _parameter
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _parameter.Equals(value)) Then
                    _parameter = value
                    PropertyHasChanged("Parameter")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Checked by the regular expression rule in AddBusinessRules, which limits it to one or
        ''' two digits or blank.
        ''' </summary>
        Public Property BILevel() As String
            Get
                Return _bILevel
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If (Not _bILevel.Equals(value)) Then
                    _bILevel = value
                    PropertyHasChanged("BILevel")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns a constant, so every instance reports the same id value, which matches the
        ''' single stored row per code.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("CMBD")
        End Function
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim o As String = IDObject.ToString
            Return 0
        End Function
        ''' <summary>
        ''' Rules run when a property changes and when DataPortal_Create calls CheckRules. Save
        ''' refuses to proceed while any rule is broken, because IsSavable is then false.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' Priority 0 orders these required checks ahead of the priority 1
            ' QDInfoList.ContainsCode checks on the same property names.
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "BudgetQD", 0)
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "CommitmentQD", 0)
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ExpenditureQD", 0)
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ForecastQD", 0)

            ' Second stage: after the required checks, each code is looked up through
            ' QDInfoList.ContainsCode.
            ValidationRules.AddRule(AddressOf QDInfoList.ContainsCode, "BudgetQD", 1)
            ValidationRules.AddRule(AddressOf QDInfoList.ContainsCode, "CommitmentQD", 1)
            ValidationRules.AddRule(AddressOf QDInfoList.ContainsCode, "ExpenditureQD", 1)
            ValidationRules.AddRule(AddressOf QDInfoList.ContainsCode, "ForecastQD", 1)

            ' EfcQD, EfcSum, VowdQD, VowdSum, OrderRef, PaymentQD, PaymentSum, PaidQD and PaidSum
            ' get no rules here, so they may be saved empty.
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "BudgetSum")
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "CommitmentSum")
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ExpenditureSum")
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "ForecastSum")
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Parameter")

            ' The pattern accepts one or two digits or a string of only whitespace. For example,
            ' "7", "12", "" and "  " pass, while "123" and "a1" fail.
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
            New CommonRules.RegExRuleArgs("BILevel", "^[0-9]{1,2}$|^[\s]*$"))

            MyBase.AddBusinessRules()
        End Sub

#Region " Factory Methods "

        ''' <summary>
        ''' Being private, the constructor forces callers through the shared factories. Every
        ''' construction path, including deserialization targets built by the data portal, picks up
        ''' the current code here.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Builds the object directly, bypassing the data portal. DataPortal_Create does not run,
        ''' so no rule is checked until a property changes.
        ''' </summary>
        Public Shared Function BlankCMBD() As CMBD
            Return New CMBD()
        End Function

        ''' <summary>
        ''' Goes through DataPortal_Create, which runs locally and checks every rule. A new object
        ''' therefore starts with its required fields reported as broken.
        ''' </summary>
        Public Shared Function NewCMBD() As CMBD
            Return DataPortal.Create(Of CMBD)(New Criteria)
        End Function

        ''' <summary>
        ''' The ID argument is ignored, because there is only one record per code.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As CMBD
            Return NewCMBD()
        End Function

        ''' <summary>
        ''' Loads the row for the current code. If no row exists, the returned object keeps all
        ''' fields as empty strings.
        ''' </summary>
        Public Shared Function GetCMBD() As CMBD
            Return DataPortal.Fetch(Of CMBD)(New Criteria)
        End Function

        Public Shared Function GetBO(ByVal ID As String) As CMBD
            Return GetCMBD()
        End Function

        ''' <summary>
        ''' Routed by the data portal to DataPortal_Delete(Criteria).
        ''' </summary>
        Public Shared Sub DeleteCMBD()
            DataPortal.Delete(New Criteria)
        End Sub

        ''' <summary>
        ''' The checks run before anything else. A clean object throws NOTDIRTY, and an object with
        ''' broken rules throws INVALID, formatted with the PCMQuery text. ApplyEdit then commits
        ''' any open BeginEdit levels before the base Save picks insert or update from IsNew.
        ''' </summary>
        Public Overrides Function Save() As CMBD
            If Not Me.IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
            If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("PCMQuery")))
            ApplyEdit()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Reads at most one row for the key and fills the fields straight from the XML, bypassing
        ''' the setters. The object is therefore not marked dirty, and rules are not rerun by the
        ''' load.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim res = From _PCMQRY In ctx.DataContext.velvatix_RFMSCs _
                          Where _
                          _PCMQRY.VELVATIX_DB = _DTB AndAlso _
                          _PCMQRY.VELVATIX_TB = ZPL AndAlso _
                          _PCMQRY.KEY_FIELDS = thekey _
                Take 1
                For Each _PCMQRY In res
                    ' Trailing spaces are removed from the stored text before it is parsed.
                    _data = _PCMQRY.PSM_DATA.TrimEnd
                    ' A parse failure is logged and swallowed. Fields assigned before the failure
                    ' keep their new values and the rest stay empty, so the fetch returns a partly
                    ' or fully blank object instead of failing.
                    Try
                        Dim xe As XElement = XElement.Parse(CStr(_data))
                        ' A missing attribute gives Nothing from the attribute axis. DNz receives
                        ' String.Empty as the fallback before the value is trimmed.
                        _budgetQD = DNz(xe.@_budgetQD, String.Empty).Trim
                        _budgetSum = DNz(xe.@_budgetSum, String.Empty).Trim
                        _efcQD = DNz(xe.@_efcQD, String.Empty).Trim
                        _efcSum = DNz(xe.@_efcSum, String.Empty).Trim
                        _forecastQD = DNz(xe.@_forecastQD, String.Empty).Trim
                        _forecastSum = DNz(xe.@_forecastSum, String.Empty).Trim
                        _commitmentQD = DNz(xe.@_commitmentQD, String.Empty).Trim
                        _commitmentSum = DNz(xe.@_commitmentSum, String.Empty).Trim
                        _vowdQD = DNz(xe.@_vowdQD, String.Empty).Trim
                        _vowdSum = DNz(xe.@_vowdSum, String.Empty).Trim
                        _orderRef = DNz(xe.@_orderRef, String.Empty).Trim
                        _paymentQD = DNz(xe.@_paymentQD, String.Empty).Trim
                        _paymentSum = DNz(xe.@_paymentSum, String.Empty).Trim
                        _paidQD = DNz(xe.@_paidQD, String.Empty).Trim
                        _paidSum = DNz(xe.@_paidSum, String.Empty).Trim
                        _parameter = DNz(xe.@_parameter, String.Empty).Trim
                        _bILevel = DNz(xe.@_bILevel, String.Empty).Trim
                    Catch Ex As Exception
                        TextLogger.Log(Ex)
                    End Try
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Builds one &lt;dt&gt; element whose attributes mirror the names read in
        ''' DataPortal_Fetch. It stores the element's text in _data and passes it with the three key
        ''' values to velvatix_RFMSC_InsertUpdate.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                With Me
                    ' Values are trimmed on the way out as well as on the way in, so leading or
                    ' trailing spaces typed into a property are not kept.
                    Dim xe As XElement = <dt
                                              _budgetQD=<%= _budgetQD.Trim %>
                                              _budgetSum=<%= _budgetSum.Trim %>
                                              _efcQD=<%= _efcQD.Trim %>
                                              _efcSum=<%= _efcSum.Trim %>
                                              _forecastQD=<%= _forecastQD.Trim %>
                                              _forecastSum=<%= _forecastSum.Trim %>
                                              _commitmentQD=<%= _commitmentQD.Trim %>
                                              _commitmentSum=<%= _commitmentSum.Trim %>
                                              _vowdQD=<%= _vowdQD.Trim %>
                                              _vowdSum=<%= _vowdSum.Trim %>
                                              _orderRef=<%= _orderRef.Trim %>
                                              _paymentQD=<%= _paymentQD.Trim %>
                                              _paymentSum=<%= _paymentSum.Trim %>
                                              _paidQD=<%= _paidQD.Trim %>
                                              _paidSum=<%= _paidSum.Trim %>
                                              _parameter=<%= _parameter.Trim %>
                                              _bILevel=<%= _bILevel.Trim %>/>
                    ._data = xe.ToString
                    ' The fourth argument is String.Empty, and the fifth is today's date converted
                    ' by ToSunDate.
                    ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, ZPL, thekey, String.Empty, Today.ToSunDate, CStr(_data))
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Existing objects are written through the same stored procedure call as new ones.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' Routes a deferred delete to the same handler that DeleteCMBD reaches.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria)
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        End Sub

        ''' <summary>
        ''' Carries no data, because the row key comes from _DTB and the two constants rather than
        ''' from the criteria.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public Sub New()
            End Sub
        End Class

#End Region
#Region "Exists method"
        ''' <summary>
        ''' Same result as KeyDuplicated.
        ''' </summary>
        Public Shared Function Exists() As Boolean
            Return KeyDuplicated()
        End Function

        Public Shared Function KeyDuplicated() As Boolean
            ' Runs ExistsCommand through the data portal and reads back its Exists flag.
            Dim id As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand)
            Return id.Exists
        End Function

        ''' <summary>
        ''' RunLocal keeps creation on the client. CheckRules marks each empty required field and
        ''' any invalid BILevel as broken from the start.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            With criteria
                ValidationRules.CheckRules()
            End With
        End Sub

        ''' <summary>
        ''' A command that reports whether any row matches the same key that Fetch and Insert use.
        ''' </summary>
        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase
            Public _DTB As String = String.Empty
            Private mExists As Boolean

            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Public Sub New()
                ' The code is captured where the command is built and serialized with it to
                ' wherever DataPortal_Execute runs.
                _DTB = velvatixContext.CurrentBECode
            End Sub
            Protected Overrides Sub DataPortal_Execute()
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                    Dim res = From _row In ctx.DataContext.velvatix_RFMSCs _
                              Where _
                              _row.VELVATIX_DB = _DTB AndAlso _
                              _row.VELVATIX_TB = ZPL AndAlso _
                              _row.KEY_FIELDS = thekey
                    ' Any number of matching rows counts as existing, while DataPortal_Fetch reads
                    ' only the first.
                    mExists = res.Count > 0

                End Using
            End Sub
        End Class
#End Region
#Region "Interface Implementation"
        ''' <summary>
        ''' Returns this same instance; newId is not used.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return Me
        End Function
        ''' <summary>
        ''' Loads a fresh object for the current code through GetBO; the id is passed but has no
        ''' effect.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return CMBD.GetBO(id)
        End Function
        ''' <summary>
        ''' Offers a single command, "Amend".
        ''' </summary>
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            Dim s(0) As String
            s(0) = "Amend"
            Return s
        End Function
        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(CMBD).ToString
        End Function
        ''' <summary>
        ''' The short name is the Leaf extension applied to the full type name returned by
        ''' myFullName.
        ''' </summary>
        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(CMBD).ToString.Leaf
        End Function
        Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            Return Nothing
        End Function

#End Region
    End Class


End Namespace
