Imports Csla, Csla.Data
Imports System.Data.SqlClient
Imports Csla.Validation

Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports velvatix.ControlHelper
Imports velvatix.ControlHelper.InputBox

Imports velvatix.BO.BS, velvatix.BO.LG

Namespace PO
<Serializable()>
Public Class POBD
    Inherits BusinessBase(Of POBD)
    Implements Helper.IGenPartObject

#Region "Const Table and Ctx Names:"

  Public Const TBL As String = "LDG" ' SUN Table

#End Region

#Region "Fields"

    Private _DTB As String = String.Empty
    Private SUNTB As String = TBL
    Private _dateInPeriod As String = String.Empty
    Private _currentPeriod As New SmartPeriod
    Private _maxPeriod As String = String.Empty
    Private _fromPeriod As String = String.Empty
    Private _toPeriod As String = String.Empty
    Private _fromDate As String = String.Empty
    Private _toDate As String = String.Empty
    Private _convCode As String = String.Empty
    Private _integerQty As String = String.Empty
    Private _nextPO As Integer = 0
    Private _allOrderAsCommitment As String = String.Empty
    Private _omitPO As String = String.Empty
    Private _valueBalancing As String = String.Empty
    Private _qtyBalancing As String = String.Empty
    Private _overExpCheck As String = String.Empty
    Private _data As String = String.Empty

#End Region

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property DTBName() As String
        Get
            Dim v As PS.DB
            v = PS.DB.GetDB(_DTB)
            Return _DTB & " - " & v.Description
        End Get
    End Property
    Public Property DateInPeriod() As Boolean
        Get
            Return _dateInPeriod.Equals("Y")
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("DateInPeriod", True)
            If Not DateInPeriod.Equals(value) Then
                _dateInPeriod = If(value, "Y", "N")
                PropertyHasChanged("DateInPeriod")
            End If
        End Set
    End Property


    Public Property CurrentPeriod() As String
        Get
            Return _currentPeriod.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CurrentPeriod", True)
            If value Is Nothing Then value = String.Empty
            If Not _currentPeriod.Equals(value) Then
                _currentPeriod.Text = value
                PropertyHasChanged("CurrentPeriod")
            End If
        End Set
    End Property
    ReadOnly Property MaxPeriod() As String
        Get
            Return _maxPeriod
        End Get
    End Property
    Public Property FromPeriod() As String
        Get
            Return _fromPeriod
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FromPeriod", True)
            If value Is Nothing Then value = String.Empty
            If Not _fromPeriod.Equals(value) Then
                _fromPeriod = value
                PropertyHasChanged("FromPeriod")
            End If
        End Set
    End Property
    Public Property ToPeriod() As String
        Get
            CanReadProperty("ToPeriod", True)
            Return _toPeriod
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ToPeriod", True)
            If value Is Nothing Then value = String.Empty
            If Not _toPeriod.Equals(value) Then
                _toPeriod = value
                PropertyHasChanged("ToPeriod")
            End If
        End Set
    End Property
    Public Property FromDate() As String
        Get
            CanReadProperty("FromDate", True)
            Return _fromDate
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FromDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _fromDate.Equals(value) Then
                _fromDate = value
                PropertyHasChanged("FromDate")
            End If
        End Set
    End Property
    Public Property ToDate() As String
        Get
            CanReadProperty("ToDate", True)
            Return _toDate
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ToDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _toDate.Equals(value) Then
                _toDate = value
                PropertyHasChanged("ToDate")
            End If
        End Set
    End Property
    Public Property ConvCode() As String
        Get
            CanReadProperty("ConvCode", True)
            Return _convCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ConvCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property
    Public Property IntegerQty() As Boolean
        Get
            Return _integerQty.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("IntegerQty", True)
            If Not IntegerQty.Equals(value) Then
                If value Then _integerQty = "Y" Else _integerQty = String.Empty
                PropertyHasChanged("IntegerQty")
            End If
        End Set
    End Property
    Public Property NextPO() As String
        Get
            Return String.Format("{0:000000}", _nextPO)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextPO", True)
            If value Is Nothing Then value = 0
            If Not _nextPO.Equals(CInt(value)) Then
                _nextPO = value
                PropertyHasChanged("NextPO")
            End If
        End Set
    End Property
    Public Property AllOrderAsCommitment() As Boolean
        Get
            CanReadProperty("AllOrderAsCommitment", True)
            Return _allOrderAsCommitment.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("AllOrderAsCommitment", True)
            If _allOrderAsCommitment.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase) <> value Then
                If value Then _allOrderAsCommitment = "Y" Else _allOrderAsCommitment = String.Empty
                PropertyHasChanged("AllOrderAsCommitment")
            End If
        End Set
    End Property
    Public Property OmitPO() As Boolean
        Get
            Return _omitPO = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("OmitPO", True)
            If _omitPO = "Y" <> value Then
                If value Then _omitPO = "Y" Else _omitPO = String.Empty
                PropertyHasChanged("OmitPO")
            End If
        End Set
    End Property
    Public Property ValueBalancing() As Boolean
        Get
            Return _valueBalancing = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("ValueBalancing", True)
            If _valueBalancing = "Y" <> value Then
                If value Then _valueBalancing = "Y" Else _valueBalancing = String.Empty
                PropertyHasChanged("ValueBalancing")
            End If
        End Set
    End Property
    Public Property QtyBalancing() As Boolean
        Get
            Return _qtyBalancing = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("QtyBalancing", True)
            If _qtyBalancing = "Y" <> value Then
                If value Then _qtyBalancing = "Y" Else _qtyBalancing = String.Empty
                PropertyHasChanged("QtyBalancing")
            End If
        End Set
    End Property
    Public Property OverExpCheck() As Boolean
        Get
            Return _overExpCheck = "Y"
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("OverExpCheck", True)
            If _overExpCheck = "Y" <> value Then
                If value Then _overExpCheck = "Y" Else _overExpCheck = String.Empty
                PropertyHasChanged("OverExpCheck")
            End If
        End Set
    End Property


    Protected Overrides Function GetIdValue() As Object
        Return String.Format("BD-{0}", _DTB)
    End Function


    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
            New CommonRules.RegExRuleArgs("CurrentPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[0-9]{7}$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
            New CommonRules.RegExRuleArgs("FromPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
            New CommonRules.RegExRuleArgs("ToPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
            New CommonRules.RegExRuleArgs("FromDate", "^[0-9]{1,2}[\-,\/,\.][0-9]{1,2}[\-,\/,\.][0-9]{2,4}$|^[\+,-][0-9]+$|^T$|^\s*$"))
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
            New CommonRules.RegExRuleArgs("ToDate", "^[0-9]{1,2}[\-,\/,\.][0-9]{1,2}[\-,\/,\.][0-9]{2,4}$|^[\+,-][0-9]+$|^T$|^\s*$"))

        For Each f As ClassField In ClassSchema(Of POBD)._fieldList
            If f.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, f.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(f.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)
            End If
        Next

    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

#Region "Criteria"

    <Serializable()> _
    Private Class Criteria
    End Class

#End Region

#Region "Constructors"

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

#End Region

#Region "Create"

    Public Shared Function BlankBD() As POBD
        Return New POBD
    End Function

    Public Shared Function NewBD() As POBD
        Dim v As POBD
        v = DataPortal.Create(Of POBD)(New Criteria())
        If LA.LD.Exists Then
            Dim b As LA.LD = LA.LD.GetLD
            v._maxPeriod = b.MaxPeriod
            v._currentPeriod.Text = b.CurrentPeriod
            v._fromPeriod = b.FromPeriod
            v._toPeriod = b.ToPeriod
            v._fromDate = b.FromDate
            v._toDate = b.ToDate
        End If

        Return v
    End Function
    Public Shared Function NewBO() As POBD
        Return NewBD()
    End Function
#End Region

#Region "Retrieve"


    Public Shared Function GetBD() As POBD
        Dim v As POBD
        v = DataPortal.Fetch(Of POBD)(New Criteria())
        If LA.LD.Exists Then
            Dim b As LA.LD = LA.LD.GetLD
            v._maxPeriod = b.MaxPeriod
            v._currentPeriod.Text = b.CurrentPeriod
            v._fromPeriod = b.FromPeriod
            v._toPeriod = b.ToPeriod
            v._fromDate = b.FromDate
            v._toDate = b.ToDate
        End If
        Return v
    End Function
    Public Shared Function GetBO() As POBD
        Return GetBD()
    End Function


#End Region

#Region "Delete"

    Public Shared Sub DeleteBD()
    End Sub


#End Region

#Region "Save"

    Public Overrides Function Save() As POBD
        If Not IsDirty Then Throw (New ValidationException(ResStr("NOTDIRTY")))
        If Not IsSavable Then Throw (New ValidationException(String.Format(ResStr("INVALID"), ResStr("POBD"))))

        POBDInfo.InvalidateCache()

        LA.LDInfo.InvalidateCache()


        PI.BDInfo.InvalidateCache()
        Dim ledgerSettings As LA.LD
        If LA.LD.Exists Then
            ledgerSettings = LA.LD.GetLD
        Else
            ledgerSettings = LA.LD.NewLD
        End If

        ledgerSettings.MaxPeriod = MaxPeriod
        ledgerSettings.CurrentPeriod = _currentPeriod.DBValue
        ledgerSettings.FromPeriod = _fromPeriod
        ledgerSettings.ToPeriod = _toPeriod
        ledgerSettings.FromDate = _fromDate
        ledgerSettings.ToDate = _toDate
        ApplicationContext.ClientContext.Item("CP") = _currentPeriod.DBValue
        If ledgerSettings.IsDirty Then
            ledgerSettings.Save()
        End If

        ApplyEdit()
        Return MyBase.Save()

    End Function
    Public Shared Sub NewPeriod(ByVal newPeriod As String)
        If String.IsNullOrEmpty(newPeriod) Then Exit Sub
        If Not LA.LD.CanChangePeriod Then Throw (New System.Security.SecurityException(ResStr(STR_ChangePeriodNotAllowed)))
        Try
            Dim bd As POBD = GetBD()
            bd.CurrentPeriod = newPeriod
            bd.Save()
        Catch ex As Exception
            Throw New System.Security.SecurityException(ResStr(STR_CannotChangePeriod), ex)
        End Try

    End Sub

    Private Const STR_TOLERANCEOVER100 As String = "TOLERANCEOVER100"
    Private Const STR_BDPI As String = "BDPI"
    Private Const STR_ChangePeriodNotAllowed As String = "ChangePeriodNotAllowed"
    Private Const STR_CannotChangePeriod As String = "CannotChangePeriod"

#End Region

#Region "DataAccess"
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim q As System.Linq.IQueryable(Of velvatix_RFMSC) = From _row As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs Where _row.VELVATIX_DB = _DTB And _row.KEY_FIELDS = _DTB And _row.VELVATIX_TB = TBL

            For Each _row In q
                _data = _row.PSM_DATA.TrimEnd()
                _dateInPeriod = ClassSchema(Of POBD).GetSubData("_dateInPeriod", _data).Trim
                _currentPeriod.Text = ClassSchema(Of POBD).GetSubData("_currentPeriod", _data).Trim
                _maxPeriod = ClassSchema(Of POBD).GetSubData("_maxPeriod", _data).Trim
                _fromPeriod = ClassSchema(Of POBD).GetSubData("_fromPeriod", _data).Trim
                _toPeriod = ClassSchema(Of POBD).GetSubData("_toPeriod", _data).Trim
                _fromDate = ClassSchema(Of POBD).GetSubData("_fromDate", _data).Trim
                _toDate = ClassSchema(Of POBD).GetSubData("_toDate", _data).Trim
                _convCode = ClassSchema(Of POBD).GetSubData("_convCode", _data).Trim
                _integerQty = ClassSchema(Of POBD).GetSubData("_integerQty", _data).Trim
                Dim sdp As String = ClassSchema(Of POBD).GetSubData("_nextPO", _data).Trim
                _nextPO = Nz(sdp, 0)
                _allOrderAsCommitment = ClassSchema(Of POBD).GetSubData("_allOrderAsCommitment", _data).Trim
                _omitPO = ClassSchema(Of POBD).GetSubData("_omitPO", _data).Trim
                _valueBalancing = ClassSchema(Of POBD).GetSubData("_valueBalancing", _data).Trim
                _qtyBalancing = ClassSchema(Of POBD).GetSubData("_qtyBalancing", _data).Trim
                _overExpCheck = ClassSchema(Of POBD).GetSubData("_overExpCheck", _data).Trim
                Exit For
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            ClassSchema(Of POBD).SetSubData("_dateInPeriod", _dateInPeriod, _data)
            ClassSchema(Of POBD).SetSubData("_currentPeriod", _currentPeriod.Text.PadLeft(8, " "c), _data)
            ClassSchema(Of POBD).SetSubData("_maxPeriod", _maxPeriod, _data)
            ClassSchema(Of POBD).SetSubData("_fromPeriod", _fromPeriod, _data)
            ClassSchema(Of POBD).SetSubData("_toPeriod", _toPeriod, _data)
            ClassSchema(Of POBD).SetSubData("_fromDate", _fromDate, _data)
            ClassSchema(Of POBD).SetSubData("_toDate", _toDate, _data)
            ClassSchema(Of POBD).SetSubData("_convCode", _convCode, _data)
            ClassSchema(Of POBD).SetSubData("_integerQty", _integerQty, _data)
            ClassSchema(Of POBD).SetSubData("_nextPO", _nextPO, _data)
            ClassSchema(Of POBD).SetSubData("_allOrderAsCommitment", _allOrderAsCommitment, _data)
            ClassSchema(Of POBD).SetSubData("_omitPO", _omitPO, _data)
            ClassSchema(Of POBD).SetSubData("_valueBalancing", _valueBalancing, _data)
            ClassSchema(Of POBD).SetSubData("_qtyBalancing", _qtyBalancing, _data)
            ClassSchema(Of POBD).SetSubData("_overExpCheck", _overExpCheck, _data)
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, POBD.TBL, _DTB, String.Empty, Now.ToSunDate, _data)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    Public Shared Function Exists() As Boolean
        Dim criteria As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand())
        Return criteria.Exists
    End Function


    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public CurrentPeriod As String

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property
        Private mExists As Boolean

        Private _DTB As String = String.Empty
        Public Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub
        Protected Overrides Sub DataPortal_Execute()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim cnt As Integer = (From _row As velvatix_RFMSC In ctx.DataContext.velvatix_RFMSCs Where _row.VELVATIX_DB = _DTB And _row.KEY_FIELDS = _DTB And _row.VELVATIX_TB = TBL).Count
                mExists = cnt > 0
            End Using
        End Sub
    End Class


#End Region

#Region "IGenPartObject"
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return Me
    End Function

    Public Function GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return GetBD()
    End Function

    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Dim v(0) As String
        v(0) = "Amend"
        Return v
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return Me.GetType.ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return Nothing
    End Function

#End Region

End Class
End Namespace
