' PRD is one purchase requisition detail row, a CSLA editable object that reads and writes its own
' table row through the data portal. The property setters check write permission, turn null into
' an empty string and raise PropertyChanged only on a real change. Prd_PropertyChanged listens to
' those events and keeps quantity, unit price, transaction amount, base amount and rate in step
' through the converter that myConverter picks by ConvCode. Create checks rules locally, Fetch
' loads one row by LINE_NO, Insert assigns the next LINE_NO under a lock, and Insert and Update
' share one stored procedure. Save and each server-side portal call clear the PRDInfoList cache so
' list views reload.
Imports System.Xml.Linq
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Security.Permissions
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Imports System.ComponentModel

Namespace PO

''' <summary>
''' A purchase requisition line stored as one row of velvatix_PR_DET, keyed by LINE_NO. Amounts are
''' kept as SmartFloat and exposed as text. Currency conversion comes through ICurrencyConvertable.
''' </summary>
<Serializable> Partial Public Class PRD
    Inherits BusinessBase(Of PRD)
    Implements IGenPartObject, IComparable, ICurrencyConvertable

    Friend _join As String
    ''' <summary>
    ''' Appended to the table name in every SQL text here and to the stored procedure name. With
    ''' "01" the fetch reads velvatix_PR_DET01 and saves go to velvatix_PRD01_InsertUpdate.
    ''' KeyDuplicated builds its suffix from CurrentBECode instead, so this field does not affect
    ''' it.
    ''' </summary>
    Private _DTB As String


#Region " Business Properties and Methods "

#Region " Properties "

    ''' <summary>
    ''' Key of the row. It is set only by DataPortal_Create, FetchObject, DataPortal_Insert (which
    ''' replaces it with MAX+1) and ClonePRD, since the property has no setter.
    ''' </summary>
    Private _lineNo As Integer
    ''' <summary>
    ''' DataObjectField(True, False) tells data-binding designers this is the primary key and not an
    ''' identity column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property

    Private _prNo As String
    Public Property PrNo() As String
        Get
            Return _prNo
        End Get
        Set(ByVal value As String)
            ' Every string property follows this pattern. CanWriteProperty with True throws when
            ' the current user may not write the property. Null is turned into an empty string.
            ' Equals is then called on the stored field, so that field must already hold a string
            ' before the first set. FetchObject fills it from the reader, which gives no nulls.
            CanWriteProperty("PrNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _prNo.Equals(value) Then
                _prNo = value
                PropertyHasChanged("PrNo")
            End If
        End Set
    End Property

    Private _itemNo As String
    Public Property ItemNo() As String
        Get
            Return _itemNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemNo.Equals(value) Then
                _itemNo = value
                PropertyHasChanged("ItemNo")
            End If
        End Set
    End Property

    Private _itemCode As String
    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property

    Private _partNo As String
    Public Property PartNo() As String
        Get
            Return _partNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _partNo.Equals(value) Then
                _partNo = value
                PropertyHasChanged("PartNo")
            End If
        End Set
    End Property

    Private _itemDesc As String
    Public Property ItemDesc() As String
        Get
            Return _itemDesc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemDesc", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemDesc.Equals(value) Then
                _itemDesc = value
                PropertyHasChanged("ItemDesc")
            End If
        End Set
    End Property

    Private _itemNotes As String
    Public Property ItemNotes() As String
        Get
            Return _itemNotes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemNotes", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemNotes.Equals(value) Then
                _itemNotes = value
                PropertyHasChanged("ItemNotes")
            End If
        End Set
    End Property

    Private _quantity As SmartFloat
    ''' <summary>
    ''' Setting this raises PropertyChanged("Quantity"), and Prd_PropertyChanged then recomputes
    ''' TxnAmount and Amount from it and UnitPrice.
    ''' </summary>
    Public Property Quantity() As String
        Get
            Return _quantity.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Quantity", True)
            If value Is Nothing Then value = String.Empty
            If Not _quantity.Equals(value) Then
                _quantity.Text = value
                PropertyHasChanged("Quantity")
            End If
        End Set
    End Property

    Private _prUnit As String
    ''' <summary>
    ''' Also filled automatically from the item record when ItemCode changes, through the setter, so
    ''' that change also marks the object dirty.
    ''' </summary>
    Public Property PrUnit() As String
        Get
            Return _prUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PrUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _prUnit.Equals(value) Then
                _prUnit = value
                PropertyHasChanged("PrUnit")
            End If
        End Set
    End Property

    Private _unitPrice As SmartFloat
    ''' <summary>
    ''' A change recomputes TxnAmount and Amount. Writing TxnAmount directly overwrites this value
    ''' whenever Quantity is not zero.
    ''' </summary>
    Public Property UnitPrice() As String
        Get
            Return _unitPrice.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UnitPrice", True)
            If value Is Nothing Then value = String.Empty
            If Not _unitPrice.Equals(value) Then
                _unitPrice.Text = value
                PropertyHasChanged("UnitPrice")
            End If
        End Set
    End Property

    Private _txnAmount As SmartFloat
    ''' <summary>
    ''' Setting this back-calculates UnitPrice as TxnAmount / Quantity, skipped when Quantity is 0,
    ''' and then recomputes Amount. For example, 10 over a quantity of 4 gives a unit price of 2.5.
    ''' </summary>
    Public Property TxnAmount() As String
        Get
            Return _txnAmount.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TxnAmount", True)
            If value Is Nothing Then value = String.Empty
            If Not _txnAmount.Equals(value) Then
                _txnAmount.Text = value
                PropertyHasChanged("TxnAmount")
            End If
        End Set
    End Property

    Private _convCode As String
    ''' <summary>
    ''' Selects the converter that myConverter returns. A change resets ConvRate to that converter's
    ''' default rate and recomputes Amount.
    ''' </summary>
    Public Property ConvCode() As String
        Get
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

    Private _convRate As Decimal
    ''' <summary>
    ''' A Decimal value type, so there is no null step. A change recomputes Amount from TxnAmount
    ''' with the new rate.
    ''' </summary>
    Public Property ConvRate() As Decimal
        Get
            Return _convRate
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("ConvRate", True)
            If Not _convRate.Equals(value) Then
                _convRate = value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    Private _amount As SmartFloat
    ''' <summary>
    ''' Base-currency amount. Setting it directly does not change TxnAmount. It derives ConvRate
    ''' from Amount and TxnAmount through the converter's SpotRate.
    ''' </summary>
    Public Property Amount() As String
        Get
            Return _amount.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Amount", True)
            If value Is Nothing Then value = String.Empty
            If Not _amount.Equals(value) Then
                _amount.Text = value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    Private _val0 As SmartFloat
    ''' <summary>
    ''' Val0 to Val9 are ten numeric slots mapped to VAL0 to VAL9. No recalculation is attached to
    ''' them.
    ''' </summary>
    Public Property Val0() As String
        Get
            Return _val0.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val0", True)
            If value Is Nothing Then value = String.Empty
            If Not _val0.Equals(value) Then
                _val0.Text = value
                PropertyHasChanged("Val0")
            End If
        End Set
    End Property

    Private _val1 As SmartFloat
    Public Property Val1() As String
        Get
            Return _val1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val1", True)
            If value Is Nothing Then value = String.Empty
            If Not _val1.Equals(value) Then
                _val1.Text = value
                PropertyHasChanged("Val1")
            End If
        End Set
    End Property

    Private _val2 As SmartFloat
    Public Property Val2() As String
        Get
            Return _val2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val2", True)
            If value Is Nothing Then value = String.Empty
            If Not _val2.Equals(value) Then
                _val2.Text = value
                PropertyHasChanged("Val2")
            End If
        End Set
    End Property

    Private _val3 As SmartFloat
    Public Property Val3() As String
        Get
            Return _val3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val3", True)
            If value Is Nothing Then value = String.Empty
            If Not _val3.Equals(value) Then
                _val3.Text = value
                PropertyHasChanged("Val3")
            End If
        End Set
    End Property

    Private _val4 As SmartFloat
    Public Property Val4() As String
        Get
            Return _val4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val4", True)
            If value Is Nothing Then value = String.Empty
            If Not _val4.Equals(value) Then
                _val4.Text = value
                PropertyHasChanged("Val4")
            End If
        End Set
    End Property

    Private _val5 As SmartFloat
    Public Property Val5() As String
        Get
            Return _val5.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val5", True)
            If value Is Nothing Then value = String.Empty
            If Not _val5.Equals(value) Then
                _val5.Text = value
                PropertyHasChanged("Val5")
            End If
        End Set
    End Property

    Private _val6 As SmartFloat
    Public Property Val6() As String
        Get
            Return _val6.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val6", True)
            If value Is Nothing Then value = String.Empty
            If Not _val6.Equals(value) Then
                _val6.Text = value
                PropertyHasChanged("Val6")
            End If
        End Set
    End Property

    Private _val7 As SmartFloat
    Public Property Val7() As String
        Get
            Return _val7.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val7", True)
            If value Is Nothing Then value = String.Empty
            If Not _val7.Equals(value) Then
                _val7.Text = value
                PropertyHasChanged("Val7")
            End If
        End Set
    End Property

    Private _val8 As SmartFloat
    Public Property Val8() As String
        Get
            Return _val8.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val8", True)
            If value Is Nothing Then value = String.Empty
            If Not _val8.Equals(value) Then
                _val8.Text = value
                PropertyHasChanged("Val8")
            End If
        End Set
    End Property

    Private _val9 As SmartFloat
    Public Property Val9() As String
        Get
            Return _val9.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Val9", True)
            If value Is Nothing Then value = String.Empty
            If Not _val9.Equals(value) Then
                _val9.Text = value
                PropertyHasChanged("Val9")
            End If
        End Set
    End Property

    Private _ncPr0 As String
    ''' <summary>
    ''' NcPr0 to NcPr9 are ten text slots mapped to NC_PR0 to NC_PR9, with the same setter rules as
    ''' the other strings.
    ''' </summary>
    Public Property NcPr0() As String
        Get
            Return _ncPr0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr0", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr0.Equals(value) Then
                _ncPr0 = value
                PropertyHasChanged("NcPr0")
            End If
        End Set
    End Property

    Private _ncPr1 As String
    Public Property NcPr1() As String
        Get
            Return _ncPr1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr1", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr1.Equals(value) Then
                _ncPr1 = value
                PropertyHasChanged("NcPr1")
            End If
        End Set
    End Property

    Private _ncPr2 As String
    Public Property NcPr2() As String
        Get
            Return _ncPr2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr2", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr2.Equals(value) Then
                _ncPr2 = value
                PropertyHasChanged("NcPr2")
            End If
        End Set
    End Property

    Private _ncPr3 As String
    Public Property NcPr3() As String
        Get
            Return _ncPr3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr3", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr3.Equals(value) Then
                _ncPr3 = value
                PropertyHasChanged("NcPr3")
            End If
        End Set
    End Property

    Private _ncPr4 As String
    Public Property NcPr4() As String
        Get
            Return _ncPr4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr4", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr4.Equals(value) Then
                _ncPr4 = value
                PropertyHasChanged("NcPr4")
            End If
        End Set
    End Property

    Private _ncPr5 As String
    Public Property NcPr5() As String
        Get
            Return _ncPr5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr5", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr5.Equals(value) Then
                _ncPr5 = value
                PropertyHasChanged("NcPr5")
            End If
        End Set
    End Property

    Private _ncPr6 As String
    Public Property NcPr6() As String
        Get
            Return _ncPr6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr6", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr6.Equals(value) Then
                _ncPr6 = value
                PropertyHasChanged("NcPr6")
            End If
        End Set
    End Property

    Private _ncPr7 As String
    Public Property NcPr7() As String
        Get
            Return _ncPr7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr7", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr7.Equals(value) Then
                _ncPr7 = value
                PropertyHasChanged("NcPr7")
            End If
        End Set
    End Property

    Private _ncPr8 As String
    Public Property NcPr8() As String
        Get
            Return _ncPr8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr8", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr8.Equals(value) Then
                _ncPr8 = value
                PropertyHasChanged("NcPr8")
            End If
        End Set
    End Property

    Private _ncPr9 As String
    Public Property NcPr9() As String
        Get
            Return _ncPr9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcPr9", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncPr9.Equals(value) Then
                _ncPr9 = value
                PropertyHasChanged("NcPr9")
            End If
        End Set
    End Property

    Private _updated As SmartDate
    ''' <summary>
    ''' Shown as yyyy-MM-dd. It is loaded from the integer UPDATED column. Saves write Now.ToSunDate
    ''' rather than this field.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.ToString("yyyy-MM-dd")
        End Get
    End Property

    Private _updatedBy As String
    ''' <summary>
    ''' A value set here is not persisted. AddInsertParameters always sends the current user code
    ''' for UPDATED_BY.
    ''' </summary>
    Public Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UpdatedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _updatedBy.Equals(value) Then
                _updatedBy = value
                PropertyHasChanged("UpdatedBy")
            End If
        End Set
    End Property


#End Region

    ''' <summary>
    ''' CSLA uses this id for object identity, so two PRD objects with the same line number count as
    ''' the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    ' Below for comparison with other objects of the same type.
    Public Function CompareTo(ByVal IDObject As Object) As Integer _
        Implements System.IComparable.CompareTo
        ' Compares against whatever IDObject.ToString yields, so a number or a numeric string
        ' works. With _lineNo 5, "7" gives -1, 5 gives 0 and "3" gives 1. A Nothing argument fails
        ' on ToString.
        Dim custidfromobj As String = IDObject.ToString()
        Dim custid As Integer = custidfromobj.ToInteger()
        If _lineNo < custid Then
            Return -1
        ElseIf _lineNo > custid Then
            Return 1
        Else
            Return 0
        End If
    End Function


#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Adds no rules. AddBusinessRules calls it before the schema-driven rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' Builds rules from the class schema instead of per-property code. Each field can get up to
    ''' three rules: StringRequired at priority 0, a regex match at priority 1, and a live lookup
    ''' check at priority 2 when CATMAPInfoList knows the field name. For example, a required field
    ''' with a pattern gets two rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        For Each aField As ClassField In ClassSchema(Of PRD)._fieldList
            If aField.Required Then ValidationRules.AddRule(AddressOf CommonRules.StringRequired, aField.FieldName, 0)
            If Not String.IsNullOrEmpty(aField.RegexPattern) Then ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(aField.FieldName, aField.RegexPattern), 1)
            If CATMAPInfoList.ContainsCode(aField.FieldName) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, aField.FieldName, 2)
        Next
        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Calls the constructor directly, bypassing DataPortal_Create. No line number is assigned and
    ''' no rules are checked until something triggers them.
    ''' </summary>
    Public Shared Function BlankPRD() As PRD
        Return New PRD()
    End Function

    ''' <summary>
    ''' Creates a new PRD object.
    ''' </summary>
    Public Shared Function NewPRD(ByVal pLineNo As Integer) As PRD
        ' Checks the database, not the cached list. An existing row with this LINE_NO raises a
        ' SecurityException with the NOACCESS message. The number only lasts until insert, which
        ' assigns MAX+1.
        If KeyDuplicated(pLineNo) Then Throw New Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PRD")))
        ' Reaches DataPortal_Create, which runs locally because of RunLocal.
        Return DataPortal.Create(Of PRD)(New Criteria(pLineNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As PRD
        ' Converts the generic string id to the integer key used by NewPRD.
        Dim id0 As Integer = ID.ToInteger
        Return PRD.NewPRD(id0)
    End Function


    ''' <summary>
    ''' Retrieves an existing PRD object.
    ''' </summary>
    Public Shared Function GetPRD(ByVal pLineNo As Integer) As PRD
        ' Reaches DataPortal_Fetch. When no row matches, the object keeps its default field
        ' values.
        Return DataPortal.Fetch(Of PRD)(New Criteria(pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As PRD
        ' String-id entry point used by getBO1. It converts the id with ToInteger.
        Dim id0 As Integer = ID.ToInteger
        Return PRD.GetPRD(id0)
    End Function


    ''' <summary>
    ''' Deletes a PRD object
    ''' </summary>
    Public Shared Sub DeletePRD(ByVal pLineNo As Integer)
        ' Reaches DataPortal_Delete without loading the object first.
        DataPortal.Delete(New Criteria(pLineNo))
    End Sub

#End Region

#Region " Clone "

    Public Overrides Function Save() As PRD
        ' Checked separately from IsSavable, which also requires a dirty object, so an unchanged
        ' object gets its own NOTDIRTY message rather than INVALID.
        If Not Me.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PRD")))
        ' Commits any pending n-level undo edit so the saved copy is not left mid-edit.
        Call ApplyEdit()
        ' Cleared before the save so the next list read reloads. OnDataPortalInvokeComplete clears
        ' it again on the server afterward.
        PRDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function


    ''' <summary>
    ''' Copies through CSLA serialization, so OnDeserialized attaches the recalculation handler on
    ''' the copy. CInt on the trimmed id throws for non-numeric text, while " 12 " gives 12. MarkNew
    ''' makes the next Save an insert, which then replaces this number with MAX+1.
    ''' </summary>
    Public Function ClonePRD(ByVal ID As String) As PRD
        Dim cloned As PRD = Me.Clone
        Dim newCode As Integer = CInt(ID.Trim)
        cloned._lineNo = newCode
        cloned.MarkNew()
        cloned.ApplyEdit()
        Return cloned
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Serializable so it can cross the data portal. It carries only the line number.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _lineNo As Integer
        Public Sub New(ByVal pLineNo As Integer)
            _lineNo = pLineNo
        End Sub
    End Class

#Region " Fetch "

    ''' <summary>
    ''' RunLocal runs this on the client with no server trip. Checking rules at once marks required
    ''' fields as broken, so IsSavable stays false until they are filled.
    ''' </summary>
    <RunLocal()> Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = New XElement("SqlText", "SELECT * FROM velvatix_PR_DET", _DTB, " WHERE LINE_NO =", criteria._lineNo).Value.Trim
                ' SafeDataReader returns empty strings and zeros for database nulls, so the
                ' TrimEnd calls in FetchObject do not meet Nothing.
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' Only the first row is read, and MarkOld runs only when a row exists.
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld() 'mark the object as old.
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes fields directly, not through the properties. Loading therefore raises no
    ''' PropertyChanged, triggers no recalculation, skips permission checks and leaves the object
    ''' clean. TrimEnd removes trailing padding from stored strings.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _lineNo = dr.GetInt32("LINE_NO")
        _prNo = dr.GetString("PR_NO").TrimEnd
        _itemNo = dr.GetString("ITEM_NO").TrimEnd
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd
        _partNo = dr.GetString("PART_NO").TrimEnd
        _itemDesc = dr.GetString("ITEM_DESC").TrimEnd
        _itemNotes = dr.GetString("ITEM_NOTES").TrimEnd
        ' The Decimal from the reader is assigned to SmartFloat.Text as text through implicit
        ' conversion.
        _quantity.Text = dr.GetDecimal("QUANTITY")
        _prUnit = dr.GetString("PR_UNIT").TrimEnd
        _unitPrice.Text = dr.GetDecimal("UNIT_PRICE")
        _txnAmount.Text = dr.GetDecimal("TXN_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").TrimEnd
        _convRate = dr.GetDecimal("CONV_RATE")
        _amount.Text = dr.GetDecimal("AMOUNT")
        _val0.Text = dr.GetDecimal("VAL0")
        _val1.Text = dr.GetDecimal("VAL1")
        _val2.Text = dr.GetDecimal("VAL2")
        _val3.Text = dr.GetDecimal("VAL3")
        _val4.Text = dr.GetDecimal("VAL4")
        _val5.Text = dr.GetDecimal("VAL5")
        _val6.Text = dr.GetDecimal("VAL6")
        _val7.Text = dr.GetDecimal("VAL7")
        _val8.Text = dr.GetDecimal("VAL8")
        _val9.Text = dr.GetDecimal("VAL9")
        _ncPr0 = dr.GetString("NC_PR0").TrimEnd
        _ncPr1 = dr.GetString("NC_PR1").TrimEnd
        _ncPr2 = dr.GetString("NC_PR2").TrimEnd
        _ncPr3 = dr.GetString("NC_PR3").TrimEnd
        _ncPr4 = dr.GetString("NC_PR4").TrimEnd
        _ncPr5 = dr.GetString("NC_PR5").TrimEnd
        _ncPr6 = dr.GetString("NC_PR6").TrimEnd
        _ncPr7 = dr.GetString("NC_PR7").TrimEnd
        _ncPr8 = dr.GetString("NC_PR8").TrimEnd
        _ncPr9 = dr.GetString("NC_PR9").TrimEnd
        ' UPDATED is stored as an integer and handed to SmartDate.Text.
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
    End Sub

#End Region

#Region " Insert "

    ''' <summary>
    ''' Shared by all instances, so inserts in this application domain run one at a time between
    ''' reading MAX(LINE_NO) and writing the new row.
    ''' </summary>
    Private Shared _lockObj As New Object
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cn As ConnectionManager = ConnectionManager.GetManager
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.Text
                    ' MAX returns NULL on an empty table. The "0" fallback passed to DNz covers
                    ' that case, so the first line becomes 1.
                    cm.CommandText = New XElement("SqlText", "SELECT MAX(LINE_NO) FROM velvatix_PR_DET", _DTB).Value.Trim
                    Dim r As String = DNz(cm.ExecuteScalar, CStr(0))
                    ' r is a String, and VB's + with a number adds numerically. "41" gives 42.
                    _lineNo = r + 1
                End Using
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    ' Insert and update both call this one procedure with identical parameters.
                    cm.CommandText = String.Format("velvatix_PRD{0}_InsertUpdate", _DTB)
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shared by insert and update. Strings are trimmed at both ends, while fetch only trims the
    ''' end. Amounts go through SmartFloat.DBValue. UPDATED and UPDATED_BY always come from the
    ''' clock and the current user, not from this object's fields.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
        cm.Parameters.AddWithValue("@PR_NO", _prNo.Trim)
        cm.Parameters.AddWithValue("@ITEM_NO", _itemNo.Trim)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@PART_NO", _partNo.Trim)
        cm.Parameters.AddWithValue("@ITEM_DESC", _itemDesc.Trim)
        cm.Parameters.AddWithValue("@ITEM_NOTES", _itemNotes.Trim)
        cm.Parameters.AddWithValue("@QUANTITY", _quantity.DBValue)
        cm.Parameters.AddWithValue("@PR_UNIT", _prUnit.Trim)
        cm.Parameters.AddWithValue("@UNIT_PRICE", _unitPrice.DBValue)
        cm.Parameters.AddWithValue("@TXN_AMOUNT", _txnAmount.DBValue)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        cm.Parameters.AddWithValue("@VAL0", _val0.DBValue)
        cm.Parameters.AddWithValue("@VAL1", _val1.DBValue)
        cm.Parameters.AddWithValue("@VAL2", _val2.DBValue)
        cm.Parameters.AddWithValue("@VAL3", _val3.DBValue)
        cm.Parameters.AddWithValue("@VAL4", _val4.DBValue)
        cm.Parameters.AddWithValue("@VAL5", _val5.DBValue)
        cm.Parameters.AddWithValue("@VAL6", _val6.DBValue)
        cm.Parameters.AddWithValue("@VAL7", _val7.DBValue)
        cm.Parameters.AddWithValue("@VAL8", _val8.DBValue)
        cm.Parameters.AddWithValue("@VAL9", _val9.DBValue)
        cm.Parameters.AddWithValue("@NC_PR0", _ncPr0.Trim)
        cm.Parameters.AddWithValue("@NC_PR1", _ncPr1.Trim)
        cm.Parameters.AddWithValue("@NC_PR2", _ncPr2.Trim)
        cm.Parameters.AddWithValue("@NC_PR3", _ncPr3.Trim)
        cm.Parameters.AddWithValue("@NC_PR4", _ncPr4.Trim)
        cm.Parameters.AddWithValue("@NC_PR5", _ncPr5.Trim)
        cm.Parameters.AddWithValue("@NC_PR6", _ncPr6.Trim)
        cm.Parameters.AddWithValue("@NC_PR7", _ncPr7.Trim)
        cm.Parameters.AddWithValue("@NC_PR8", _ncPr8.Trim)
        cm.Parameters.AddWithValue("@NC_PR9", _ncPr9.Trim)
        cm.Parameters.AddWithValue("@UPDATED", Now.ToSunDate)
        cm.Parameters.AddWithValue("@UPDATED_BY", Context.velvatixContext.CurrentUserCode)
    End Sub

#End Region

#Region " Update "

    ''' <summary>
    ''' No lock and no key lookup are needed here, since the row already has its LINE_NO. The same
    ''' procedure and parameters as insert are used.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_PRD{0}_InsertUpdate", _DTB)
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region " Self Delete "

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by this object's current line number through the same code as DeletePRD.
        DataPortal_Delete(New Criteria(_lineNo))

    End Sub

#End Region

#Region " DeleteObj "

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = New XElement("SqlText", "DELETE velvatix_PR_DET", _DTB, " WHERE LINE_NO =", criteria._lineNo).Value.Trim
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#End Region

#Region " Mapped from old generated code "
    ''' <summary>
    ''' Runs after every data portal operation. The cache is cleared only when executing on the
    ''' server; client-side saves clear it in Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            PRDInfoList.InvalidateCache()
        End If
    End Sub

    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
        ' Answers from the cached PRDInfoList, not the database. CInt throws for non-numeric
        ' input.
        Return PRDInfoList.ContainsCode(CInt(pLineNo))
    End Function

    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
        ' Counts rows directly in the database, using CurrentBECode as the table suffix.
        Dim statement As String = New XElement("SqlText", "SELECT COUNT(*) FROM velvatix_PR_DET", Context.velvatixContext.CurrentBECode, " WHERE LINE_NO =", pLineNo).Value.Trim
        Return SQLCommander.GetScalarInteger(statement) > 0

    End Function

#End Region

#Region " Implementations of Interface IGenPartObject"


    ''' <summary>
    ''' Generic clone hook. The new id must be numeric, as ClonePRD requires.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return ClonePRD(newId)
    End Function

    ''' <summary>
    ''' Named getBO1 because VB names ignore case, so getBO would clash with the shared GetBO it
    ''' calls.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.getBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(PRD).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(PRD).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return PRDInfoList.GetPRDInfoList
    End Function
#End Region

    ''' <summary>
    ''' Sets the field directly, so no permission check runs, no PropertyChanged is raised, and no
    ''' null-to-empty conversion happens.
    ''' </summary>
    Friend Sub UpdateChildPrNoBeforeImporting(ByVal ref As String)
        _prNo = ref
    End Sub


#Region " Mapped events on PRD "
    ''' <summary>
    ''' The recalculation handler is attached here too, since deserialization does not run the
    ''' constructor. This covers instances such as the copy made by Clone.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The base handling runs first, then the recalculation handler is attached, so every
        ' deserialized copy, including one made by Clone, recalculates on edits.
        MyBase.OnDeserialized(context)
        AddHandler Me.PropertyChanged, AddressOf Prd_PropertyChanged
    End Sub

    ''' <summary>
    ''' Recalculated values are written to fields, not properties, so they raise no further
    ''' PropertyChanged and the cases do not chain. For example, a Quantity change sets _txnAmount
    ''' directly; going through TxnAmount would trigger a back-calculation of UnitPrice.
    ''' </summary>
    Private Sub Prd_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "ItemCode"
                ' Uses the setter, so PrUnit also raises its own change event and marks the object
                ' dirty.
                PrUnit = PB.IRInfoList.GetIRinfo(ItemCode).UnitSale
            Case "Quantity"
                ' For quantity 3 and unit price 2.5, the product 7.5 is passed through RoundBV and
                ' then converted to the base amount with the current rate.
                _txnAmount.Float = AmountExtension.RoundBV(_quantity.Float * _unitPrice.Float)
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "UnitPrice"
                _txnAmount.Float = AmountExtension.RoundBV(_quantity.Float * _unitPrice.Float)
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "TxnAmount"
                ' The division is skipped for a zero quantity, leaving UnitPrice unchanged, while
                ' Amount is still recomputed.
                If _quantity.Float <> 0 Then _unitPrice.Float = _txnAmount.Float / _quantity.Float
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "ConvRate"
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "ConvCode"
                ' myConverter reads ConvCode on each call, so the default rate comes from the
                ' converter for the newly chosen code.
                _convRate = myConverter.DefaultRate
                _amount.Float = myConverter.Convert2BaseAmount(_txnAmount.Float, _convRate)
            Case "Amount"
                ' Only the rate changes here, derived from the two amounts. TxnAmount and
                ' UnitPrice are kept.
                _convRate = myConverter.SpotRate(_amount.Float, _txnAmount.Float)
        End Select
    End Sub

#End Region

#Region " Mapped methods on PRD"
    ''' <summary>
    ''' Always returns an empty string and ignores assignments.
    ''' </summary>
    Public Property AccntCode() As String Implements ICurrencyConvertable.AccntCode
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)
            'do nothing
        End Set
    End Property

    ''' <summary>
    ''' Builds a new SmartDate from "T" on each call rather than returning a date stored on this
    ''' line.
    ''' </summary>
    Public Function SDate() As Helper.SmartDate Implements ICurrencyConvertable.SDate
        Dim id As New SmartDate("T")
        Return id
    End Function

    ''' <summary>
    ''' Builds a new SmartPeriod from "T" on each call rather than returning a period stored on this
    ''' line.
    ''' </summary>
    Public Function SPeriod() As Helper.SmartPeriod Implements ICurrencyConvertable.SPeriod
        Dim sp As New SmartPeriod("T")
        Return sp
    End Function

    ''' <summary>
    ''' Looked up on every call with the current ConvCode. This object is passed in as the
    ''' ICurrencyConvertable, so the converter can read AccntCode, SDate and SPeriod from it.
    ''' </summary>
    Public Function myConverter() As LA.ICurrencyConverter
        Return LA.CNInfoList.GetConverter(ConvCode, Me)
    End Function

#End Region

End Class

End Namespace
