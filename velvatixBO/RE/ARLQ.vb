' Represents one ledger line, keyed by journal number and line, as a CSLA editable object owned by
' an ARLQList. Rows are read from a SafeDataReader by FetchObject and then FetchObject_Ext, and
' written back by Insert or Update on a connection the list supplies. Between load and save,
' callers change allocation state through the Allocation setter or the MarkAs methods, split a
' line in two, revalue it, or build transfer and forex lines as new clones. Several paths read or
' change the parent list's state (AllocBalance, update mode, next allocation reference and
' period), so those lines must sit in an ARLQList when such a path runs. Locking is kept both in
' the per-BE ledger table and in the in-memory ALLOC_IN_PROGRESS, IN_USE_FLAG and HOLD_OP_ID
' values.
Option Explicit On
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.BO.LA
Imports velvatix.BO.DM
Imports velvatix.BO.DataAccess
Imports System.Linq
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.ComponentModel
Imports velvatix.BO.BusinessRules

Namespace RE


<Serializable()> _
Partial Public Class ARLQ
    Inherits BusinessBase(Of ARLQ)
    Implements velvatix.Helper.IXML, IDocLink, ILockable, IComparable

#Region " Class Level Declare "

    'Code KO được để trong vùng code chuẩn
    Private _memoAmt As velvatix.Helper.SmartFloat
    ''' <summary>
    ''' Four prefix and number pairs, loaded from DOC_NUM_PREF_n and DOC_NUMBER_n by FetchObject_Ext
    ''' and sent to the extension insert procedure. They are also written into the XML row.
    ''' </summary>
    Private _docNumPref1 As String
    Private _docNumber1 As Integer
    Private _docNumPref2 As String
    Private _docNumber2 As Integer
    Private _docNumPref3 As String
    Private _docNumber3 As Integer
    Private _docNumPref4 As String
    Private _docNumber4 As Integer
    ''' <summary>
    ''' Extension descriptions and dates. The dates arrive from the reader as integers assigned to
    ''' SmartDate.Text. They leave as DBValue for the insert procedure and as DBValueInt in the XML
    ''' row.
    ''' </summary>
    Private _extDesc0 As String
    Private _extDesc1 As String
    Private _extDesc2 As String
    Private _extDesc3 As String
    Private _extDesc4 As String
    Private _extDate0 As velvatix.Helper.SmartDate
    Private _extDate1 As velvatix.Helper.SmartDate
    Private _extDate2 As velvatix.Helper.SmartDate
    Private _extDate3 As velvatix.Helper.SmartDate
    Private _extDate4 As velvatix.Helper.SmartDate
    ''' <summary>
    ''' _lastChangeDatetime is set to the current clock on fetch rather than read. The insert
    ''' procedure gets its own Now value, so this field never reaches the database.
    ''' _originatedDatetime is carried from the row and sent back as DBNull when its integer form is
    ''' zero.
    ''' </summary>
    Private _lastChangeDatetime As velvatix.Helper.SmartDate
    Private _originatedDatetime As velvatix.Helper.SmartDate
    Private _DTB As String
    Private _SITE As String
#End Region  'Tạo các private variable

#Region " Extension Code "
    ''' <summary>
    ''' Stores the raw memo amount. Property change is raised only when the new value differs, which
    ''' keeps an unedited line clean so Insert and Update skip it.
    ''' </summary>
    Public Property MemoAmt As Decimal
        Get
            Return _memoAmt.Float
        End Get
        Set(ByVal value As Decimal)
            If Not _memoAmt.Equals(value) Then
                _memoAmt.Float = value
                PropertyHasChanged("MemoAmt")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gives the memo amount a sign taken from D_C. D yields the positive magnitude, C yields the
    ''' negative magnitude, and any other code returns the stored value unchanged. For example, a
    ''' stored -150 on a D line gives 150, and on a C line gives -150. D_C must not be Nothing,
    ''' because ToUpper is called on it.
    ''' </summary>
    Public ReadOnly Property SMemoAmt As Decimal
        Get
            If (Me.D_C.ToUpper.Trim().Equals("D", StringComparison.OrdinalIgnoreCase)) Then
                Return System.Math.Abs(_memoAmt.Float)
            ElseIf (Me.D_C.ToUpper.Trim().Equals("C", StringComparison.OrdinalIgnoreCase)) Then
                Return -System.Math.Abs(_memoAmt.Float)
            Else
                Return _memoAmt.Float
            End If
        End Get
    End Property
    ''' <summary>
    ''' All four prefix setters turn Nothing into an empty string before comparing. The backing
    ''' field must already be non-null, because Equals is called on it. Fetched lines meet this
    ''' through FetchObject_Ext.
    ''' </summary>
    Public Property DocNumPref1 As String
        Get
            Return _docNumPref1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref1.Equals(value) Then
                _docNumPref1 = value
                PropertyHasChanged("DocNumPref1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The number setters, unlike the description and date setters, skip CanWriteProperty, so no
    ''' write-permission check applies to them.
    ''' </summary>
    Public Property DocNumber1 As Integer
        Get
            Return _docNumber1
        End Get
        Set(ByVal value As Integer)
            If Not _docNumber1.Equals(value) Then
                _docNumber1 = value
                PropertyHasChanged("DocNumber1")
            End If
        End Set
    End Property

    Public Property DocNumPref2 As String
        Get
            Return _docNumPref2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref2.Equals(value) Then
                _docNumPref2 = value
                PropertyHasChanged("DocNumPref2")
            End If
        End Set
    End Property

    Public Property DocNumber2 As Integer
        Get
            Return _docNumber2
        End Get
        Set(ByVal value As Integer)
            If Not _docNumber2.Equals(value) Then
                _docNumber2 = value
                PropertyHasChanged("DocNumber2")
            End If
        End Set
    End Property

    Public Property DocNumPref3 As String
        Get
            Return _docNumPref3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref3.Equals(value) Then
                _docNumPref3 = value
                PropertyHasChanged("DocNumPref3")
            End If
        End Set
    End Property

    Public Property DocNumber3 As Integer
        Get
            Return _docNumber3
        End Get
        Set(ByVal value As Integer)
            If Not _docNumber3.Equals(value) Then
                _docNumber3 = value
                PropertyHasChanged("DocNumber3")
            End If
        End Set
    End Property

    Public Property DocNumPref4 As String
        Get
            Return _docNumPref4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref4.Equals(value) Then
                _docNumPref4 = value
                PropertyHasChanged("DocNumPref4")
            End If
        End Set
    End Property

    Public Property DocNumber4 As Integer
        Get
            Return _docNumber4
        End Get
        Set(ByVal value As Integer)
            If Not _docNumber4.Equals(value) Then
                _docNumber4 = value
                PropertyHasChanged("DocNumber4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CanWriteProperty with throwOnFalse True raises a security exception when the current user
    ''' may not write this property. That check happens before any normalisation or comparison.
    ''' </summary>
    Public Property ExtDesc0 As String
        Get
            Return _extDesc0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc0", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc0.Equals(value) Then
                _extDesc0 = value
                PropertyHasChanged("ExtDesc0")
            End If
        End Set
    End Property

    Public Property ExtDesc1 As String
        Get
            Return _extDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc1.Equals(value) Then
                _extDesc1 = value
                PropertyHasChanged("ExtDesc1")
            End If
        End Set
    End Property

    Public Property ExtDesc2 As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc2.Equals(value) Then
                _extDesc2 = value
                PropertyHasChanged("ExtDesc2")
            End If
        End Set
    End Property

    Public Property ExtDesc3 As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc3.Equals(value) Then
                _extDesc3 = value
                PropertyHasChanged("ExtDesc3")
            End If
        End Set
    End Property

    Public Property ExtDesc4 As String
        Get
            Return _extDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc4.Equals(value) Then
                _extDesc4 = value
                PropertyHasChanged("ExtDesc4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The extension dates are exposed as text: the getter returns SmartDate.Text and the setter
    ''' assigns Text. How a given string is parsed is left to SmartDate.
    ''' </summary>
    Public Property ExtDate0 As String
        Get
            Return _extDate0.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate0", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate0.Equals(value) Then
                _extDate0.Text = value
                PropertyHasChanged("ExtDate0")
            End If
        End Set
    End Property

    Public Property ExtDate1 As String
        Get
            Return _extDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate1.Equals(value) Then
                _extDate1.Text = value
                PropertyHasChanged("ExtDate1")
            End If
        End Set
    End Property

    Public Property ExtDate2 As String
        Get
            Return _extDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate2.Equals(value) Then
                _extDate2.Text = value
                PropertyHasChanged("ExtDate2")
            End If
        End Set
    End Property

    Public Property ExtDate3 As String
        Get
            Return _extDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate3.Equals(value) Then
                _extDate3.Text = value
                PropertyHasChanged("ExtDate3")
            End If
        End Set
    End Property

    Public Property ExtDate4 As String
        Get
            Return _extDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate4.Equals(value) Then
                _extDate4.Text = value
                PropertyHasChanged("ExtDate4")
            End If
        End Set
    End Property
#End Region

#Region " Extension Data Access Code "
    ''' <summary>
    ''' Reads the extension columns from the same reader row that FetchObject has just consumed, so
    ''' Fetch must call the two in this order. String columns are TrimEnd'ed to drop column padding.
    ''' Integer date columns are assigned straight to SmartDate.Text.
    ''' </summary>
    Private Sub FetchObject_Ext(ByVal dr As SafeDataReader)
        _memoAmt.Text = dr.GetDecimal("MEMO_AMT")
        _docNumPref1 = dr.GetString("DOC_NUM_PREF_1").TrimEnd
        _docNumber1 = dr.GetInt32("DOC_NUMBER_1")
        _docNumPref2 = dr.GetString("DOC_NUM_PREF_2").TrimEnd
        _docNumber2 = dr.GetInt32("DOC_NUMBER_2")
        _docNumPref3 = dr.GetString("DOC_NUM_PREF_3").TrimEnd
        _docNumber3 = dr.GetInt32("DOC_NUMBER_3")
        _docNumPref4 = dr.GetString("DOC_NUM_PREF_4").TrimEnd
        _docNumber4 = dr.GetInt32("DOC_NUMBER_4")
        _extDesc0 = dr.GetString("EXT_DESC0").TrimEnd
        _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd
        _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd
        _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd
        _extDesc4 = dr.GetString("EXT_DESC4").TrimEnd
        _extDate0.Text = dr.GetInt32("EXT_DATE0")
        _extDate1.Text = dr.GetInt32("EXT_DATE1")
        _extDate2.Text = dr.GetInt32("EXT_DATE2")
        _extDate3.Text = dr.GetInt32("EXT_DATE3")
        _extDate4.Text = dr.GetInt32("EXT_DATE4")
        _lastChangeDatetime.Date = Now
        _originatedDatetime.Text = dr.GetSmartDate("ORIGINATED_DATETIME").Text
    End Sub

    ''' <summary>
    ''' Runs velvatix_ARJLine_EXT_Insert on the caller's connection. Insert and Update both call it
    ''' right after the main insert, so every saved line issues both procedure calls. Any
    ''' transaction around them belongs to the caller.
    ''' </summary>
    Private Sub ExecuteInsert_Ext(ByVal cn As SqlClient.SqlConnection, ByVal parent As ARLQList)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_ARJLine_EXT_Insert"
            AddInsertParameters_Ext(cm, parent)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Repeats the key columns of the main insert, from client through journal line, alongside the
    ''' extension values. PERIOD and TRANS_DATE are not sent here.
    ''' </summary>
    Private Sub AddInsertParameters_Ext(ByVal cm As SqlClient.SqlCommand, ByVal parent As ARLQList)
        cm.Parameters.AddWithValue("@SITE", _SITE)
        cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
        cm.Parameters.AddWithValue("@AGENT_ID", _agentId.Trim)
        cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
        cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
        cm.Parameters.AddWithValue("@PROF_INV_NO", _profInvNo.Trim)
        cm.Parameters.AddWithValue("@PROF_INV_DATE", _profInvDate.DBValue)
        cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
        cm.Parameters.AddWithValue("@INVOICE_DATE", _invoiceDate.DBValue)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
        cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
        ' Sends the negated signed memo. A C line with memo 80 has SMemoAmt -80, so 80 is stored;
        ' a D line with memo 80 stores -80. The XML row, by contrast, writes the raw
        ' _memoAmt.Float.
        cm.Parameters.AddWithValue("@MEMO_AMT", -SMemoAmt)
        cm.Parameters.AddWithValue("@DOC_NUM_PREF_1", _docNumPref1.Trim)
        cm.Parameters.AddWithValue("@DOC_NUMBER_1", _docNumber1)
        cm.Parameters.AddWithValue("@DOC_NUM_PREF_2", _docNumPref2.Trim)
        cm.Parameters.AddWithValue("@DOC_NUMBER_2", _docNumber2)
        cm.Parameters.AddWithValue("@DOC_NUM_PREF_3", _docNumPref3.Trim)
        cm.Parameters.AddWithValue("@DOC_NUMBER_3", _docNumber3)
        cm.Parameters.AddWithValue("@DOC_NUM_PREF_4", _docNumPref4.Trim)
        cm.Parameters.AddWithValue("@DOC_NUMBER_4", _docNumber4)
        cm.Parameters.AddWithValue("@EXT_DESC0", _extDesc0.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
        cm.Parameters.AddWithValue("@EXT_DATE0", _extDate0.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
        ' The change stamp is taken at the moment the parameters are built, not from
        ' _lastChangeDatetime.
        cm.Parameters.AddWithValue("@LAST_CHANGE_DATETIME", Now)
        Dim objOriginatedDatetime As Object = Nothing
        ' A zero integer form of the originated date is sent as DBNull; any other value is sent as
        ' its Date.
        If _originatedDatetime.DBValueInt = 0 Then
            objOriginatedDatetime = System.DBNull.Value
        Else
            objOriginatedDatetime = _originatedDatetime.Date
        End If
        cm.Parameters.AddWithValue("@ORIGINATED_DATETIME", objOriginatedDatetime)
    End Sub
#End Region

#Region " Extension Codes "

    ''' <summary>
    ''' Friend, so other code in the assembly sets the status; this class only reads it.
    ''' </summary>
    Friend _status As SaleInvStatus
    Public ReadOnly Property Status As SaleInvStatus
        Get
            Return _status
        End Get
    End Property
    ''' <summary>
    ''' Debit, Credit, oDebit and oCredit split the base and other amounts by D_C after Trim and
    ''' ToUpper. For example, a D line with amount 200 gives Debit 200 and Credit 0. IIf returns
    ''' Object, and the result is converted to Decimal. Unlike Amount, the raw value is returned
    ''' without RoundBA.
    ''' </summary>
    Public ReadOnly Property Debit As Decimal
        Get
            Return IIf(_dC.Trim.ToUpper = "D", _amount.Float, 0)
        End Get
    End Property
    Public ReadOnly Property Credit As Decimal
        Get
            Return IIf(_dC.Trim.ToUpper = "C", _amount.Float, 0)
        End Get
    End Property
    Public ReadOnly Property oDebit As Decimal
        Get
            Return IIf(_dC.Trim.ToUpper = "D", _otherAmt.Float, 0)
        End Get
    End Property
    Public ReadOnly Property oCredit As Decimal
        Get
            Return IIf(_dC.Trim.ToUpper = "C", _otherAmt.Float, 0)
        End Get
    End Property

    ''' <summary>
    ''' Builds one row element carrying every column as an attribute. Amount and OtherAmt are
    ''' written negated, while MemoAmt is written unchanged. Dates are written as DBValue and the
    ''' extension dates as DBValueInt. In a VB XML literal, an attribute whose embedded value is
    ''' Nothing is left out of the element.
    ''' </summary>
    Friend Function ToXMLRow() As XElement
        Dim row As XElement = <row
                                  ClientId=<%= _clientId %>
                                  AgentId=<%= _agentId %>
                                  PropertyId=<%= _propertyId %>
                                  ContractId=<%= _contractId %>
                                  ProfInvNo=<%= _profInvNo %>
                                  ProfInvDate=<%= _profInvDate.DBValue %>
                                  InvoiceNo=<%= _invoiceNo %>
                                  InvoiceDate=<%= _invoiceDate.DBValue %>
                                  AccntCode=<%= _accntCode %>
                                  Period=<%= _period.DBValue %>
                                  TransDate=<%= _transDate.DBValue %>
                                  JrnalNo=<%= JrnalNo %>
                                  JrnalLine=<%= JrnalLine %>
                                  Amount=<%= _amount.Float * -1 %>
                                  D_C=<%= _dC %>
                                  Allocation=<%= _allocation %>
                                  JrnalType=<%= _jrnalType %>
                                  JrnalSrce=<%= _jrnalSrce %>
                                  Treference=<%= _treference %>
                                  Descriptn=<%= _descriptn %>
                                  EntryDate=<%= _entryDate.DBValue %>
                                  EntryPrd=<%= _entryPrd %>
                                  DueDate=<%= _dueDate.DBValue %>
                                  AssetInd=<%= _assetInd %>
                                  AssetCode=<%= _assetCode %>
                                  AssetSub=<%= _assetSub %>
                                  ConvCode=<%= _convCode %>
                                  ConvRate=<%= ConvRate %>
                                  OtherAmt=<%= _otherAmt.Float * -1 %>
                                  AnalR0=<%= _analR0 %>
                                  AnalR1=<%= _analR1 %>
                                  AnalR2=<%= _analR2 %>
                                  AnalR3=<%= _analR3 %>
                                  AnalR4=<%= _analR4 %>
                                  AnalR5=<%= _analR5 %>
                                  AnalR6=<%= _analR6 %>
                                  AnalR7=<%= _analR7 %>
                                  AnalR8=<%= _analR8 %>
                                  AnalR9=<%= _analR9 %>
                                  MemoAmt=<%= _memoAmt.Float %>
                                  DocNumPref1=<%= _docNumPref1 %>
                                  DocNumber1=<%= _docNumber1 %>
                                  DocNumPref2=<%= _docNumPref2 %>
                                  DocNumber2=<%= _docNumber2 %>
                                  DocNumPref3=<%= _docNumPref3 %>
                                  DocNumber3=<%= _docNumber3 %>
                                  DocNumPref4=<%= _docNumPref4 %>
                                  DocNumber4=<%= _docNumber4 %>
                                  ExtDate0=<%= _extDate0.DBValueInt %>
                                  ExtDate1=<%= _extDate1.DBValueInt %>
                                  ExtDate2=<%= _extDate2.DBValueInt %>
                                  ExtDate3=<%= _extDate3.DBValueInt %>
                                  ExtDate4=<%= _extDate4.DBValueInt %>
                                  ExtDesc0=<%= _extDesc0 %>
                                  ExtDesc1=<%= _extDesc1 %>
                                  ExtDesc2=<%= _extDesc2 %>
                                  ExtDesc3=<%= _extDesc3 %>
                                  ExtDesc4=<%= _extDesc4 %>/>
        Return row
    End Function
    ''' <summary>
    ''' Explicit IXML implementation. It delegates to the Friend ToXMLRow, so interface callers and
    ''' in-assembly callers get the same element.
    ''' </summary>
    Private Function ToXMLRow1() As XElement Implements Helper.IXML.ToXMLRow
        Return Me.ToXMLRow
    End Function


    ''' <summary>
    ''' Allocation changes are checked as old/new pairs. The new value is upper-cased and trimmed,
    ''' and an empty side becomes "_" through Nz, so clearing "A" looks up "A_". The pair's effect
    ''' is stored in _AllocationChangeType before the field changes, and AllocationChanged reads it
    ''' later. The setter calls Equals on _allocation, so the field must already be non-null.
    ''' </summary>
    Private _allocation As String
    Public Property Allocation() As String
        Get
            Return _allocation
        End Get
        Set(value As String)
            CanWriteProperty("Allocation", True)
            If value Is Nothing Then value = String.Empty
            value = value.ToUpper.Trim
            If Not _allocation.Equals(value) Then
                Me._AllocationChangeType = NVL_AM_Combination.AM_ChangeEffect(StrUtilities.Nz(_allocation, "_") & StrUtilities.Nz(value, "_"))
                Select Case _AllocationChangeType
                    Case AMPairEffect.DeniedChange
                        ' A denied pair throws with both sides named. The field keeps its old
                        ' value and no property change is raised.
                        Throw New Exception(String.Format(SatResourceProxy.ResStr("AM_PAIR_IS_NOT_ALLOWED"), StrUtilities.Nz(_allocation, "_"), StrUtilities.Nz(value, "_")))
                    Case AMPairEffect.CreditChange
                        ' A credit or debit change updates the parent's running AllocBalance
                        ' before the new value is stored. This requires Parent to be an ARLQList,
                        ' otherwise DirectCast fails.
                        DirectCast(Parent, ARLQList).AllocBalance.Accumulate(Me)
                    Case AMPairEffect.DebitChange
                        DirectCast(Parent, ARLQList).AllocBalance.Decummulate(Me)
                        ' When a debit change moves the line out of an allocated state, its
                        ' allocation reference, date and period are reset so the old allocation
                        ' does not travel with it.
                        Me._allocRef = 0
                        Me._allocDate = Nothing
                        Me._allocPeriod = New SmartPeriod
                End Select
                _allocation = value
                PropertyHasChanged("Allocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' _oldAllocation is the allocation code as fetched, kept so AllocationChanged can tell an
    ''' untouched line from an edited one.
    ''' </summary>
    Private _oldAllocation As String
    Private _AllocationChangeType As velvatix.BO.LA.AMPairEffect

    ''' <summary>
    ''' The result decides whether a save in allocation mode stamps the parent's next reference onto
    ''' this line. "Y" always counts as changed. A value equal to the fetched one never counts. Any
    ''' other value counts only if the last setter call recorded a credit or debit change. The
    ''' MarkAs methods write the field directly and leave the change type as it was.
    ''' </summary>
    Public Function AllocationChanged() As Boolean
        If _allocation = "Y" Then Return True
        If _oldAllocation = _allocation Then Return False
        Select Case _AllocationChangeType
            Case velvatix.BO.LA.AMPairEffect.CreditChange, velvatix.BO.LA.AMPairEffect.DebitChange
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Splits a clean line so this line keeps splAmount and a new clone takes the rest. Other
    ''' amount is shared in proportion. For example, amount -1000 D with other -40 and split 250
    ''' gives a proportional other amount of 10 and remainder 750/30. With the D sign of -1, the
    ''' clone becomes -750/-30 and this line becomes -250/-10.
    ''' </summary>
    Public Function SplitByBase(ByVal splAmount As Decimal) As ARLQ
        'Khong chia neu dang co sua doi chua xu ly
        If Me.IsDirty Then Throw New System.Security.SecurityException(SatResourceProxy.ResStr("SPLIT_DIRTYLINE_NOT_ALLOWED"))
        ' A zero split or a zero amount returns Nothing before any division, so the ratio below
        ' never divides by zero.
        If splAmount = 0 Or _amount.Float = 0 Then Return Nothing
        splAmount = splAmount.RoundBA
        ' The sign compares D_C exactly, without trimming or case folding, so only "D" gives -1
        ' and anything else gives +1. This matches the convention in Normalize_DC that D amounts
        ' are negative.
        Dim Sign As Integer = IIf(_dC = "D", -1, 1)
        Dim OASplAmount As Decimal = System.Math.Abs(splAmount * _otherAmt.Float / _amount.Float).RoundOA(ConvCode)
        Dim BASplAmount As Decimal = System.Math.Abs(_amount.Float) - System.Math.Abs(splAmount)
        Dim OASplAmount2 As Decimal = System.Math.Abs(_otherAmt.Float) - (OASplAmount)
        ' A split equal to the whole amount leaves nothing to move and returns Nothing. A split
        ' larger than the amount throws.
        Select Case BASplAmount
            Case 0
                Return Nothing
            Case Is < 0
                Throw New Exception(SatResourceProxy.ResStr("LQ_SPLIT_AMOUNT_TOO_BIG"))
            Case Else
                Dim newARLQ As ARLQ = Me.Clone
                newARLQ.MarkNew()
                ' The clone gets the negated line number, for example 3 becomes -3. This gives it
                ' an id distinct from its source within the same journal, because GetIdValue joins
                ' journal and line.
                newARLQ._jrnalLine = -_jrnalLine
                newARLQ._amount.Float = BASplAmount * Sign
                newARLQ._otherAmt.Float = OASplAmount2 * Sign
                Me._amount.Float = System.Math.Abs(splAmount) * Sign
                Me._otherAmt.Float = OASplAmount * Sign
                Me.MarkDirty()
                ' The clone is appended to this line's parent list, so it is saved with the list.
                ' This line is marked dirty so both rows are written.
                DirectCast(Me.Parent, ARLQList).Add(newARLQ)
                Return Me
        End Select
    End Function

    Public Function SplitByOtherAmt(ByVal splOtherAmt As Decimal) As ARLQ
        'Khong chia neu dang co sua doi chua xu ly
        If Me.IsDirty Then Throw New System.Security.SecurityException(SatResourceProxy.ResStr("SPLIT_DIRTYLINE_NOT_ALLOWED"))
        If splOtherAmt = 0 Or _otherAmt.Float = 0 Then Return Nothing
        splOtherAmt = splOtherAmt.RoundOA(ConvCode)
        Dim Sign As Integer = IIf(_dC = "D", -1, 1)
        Dim BASplAmount As Decimal = (splOtherAmt * _amount.Float / _otherAmt.Float).RoundBA
        Dim BASplAmount2 As Decimal = System.Math.Abs(_amount.Float) - (System.Math.Abs(BASplAmount))
        Dim OASplAmount As Decimal = System.Math.Abs(_otherAmt.Float) - System.Math.Abs(splOtherAmt)
        Select Case OASplAmount
            Case 0
                Return Nothing
            Case Is < 0
                Throw New Exception(SatResourceProxy.ResStr("LQ_SPLIT_AMOUNT_TOO_BIG"))
            Case Else
                Dim newARLQ As ARLQ = Me.Clone
                newARLQ.MarkNew()
                newARLQ._jrnalLine = -_jrnalLine
                newARLQ._amount.Float = BASplAmount2 * Sign
                newARLQ._otherAmt.Float = OASplAmount * Sign
                Me._amount.Float = System.Math.Abs(BASplAmount) * Sign
                Me._otherAmt.Float = splOtherAmt * Sign
                Me.MarkDirty()
                DirectCast(Me.Parent, ARLQList).Add(newARLQ)
                Return Me
        End Select
    End Function
#Region "Manual Allocation Rules"
    ''' <summary>
    ''' The three MarkAs methods write the allocation code straight to the field, bypassing the
    ''' Allocation setter. The pair check, the AllocBalance update and the change type are therefore
    ''' all skipped. They stamp today's date, the current period and the given reference.
    ''' MarkDirty(True) flags the line for saving without raising the unknown-property change event.
    ''' </summary>
    Public Sub MarkAsPaid(ByVal Ref As Integer)
        Me._allocation = "P"
        _allocDate.Text = Today.ToSunDate
        _allocPeriod.Text = SmartPeriod.CurrentPeriod.DBValue
        _allocRef = Ref
        MarkDirty(True)
    End Sub

    Public Sub MarkAsAllocated(ByVal Ref As Integer)
        Me._allocation = "A"
        _allocDate.Text = Today.ToSunDate
        _allocPeriod.Text = SmartPeriod.CurrentPeriod.DBValue
        _allocRef = Ref
        MarkDirty(True)
    End Sub

    Public Sub MarkAsCorrected(ByVal Ref As Integer)
        Me._allocation = "C"
        _allocDate.Text = Today.ToSunDate
        _allocPeriod.Text = SmartPeriod.CurrentPeriod.DBValue
        _allocRef = Ref
        MarkDirty(True)
    End Sub

    ''' <summary>
    ''' Skips revaluation when there is no conversion code or the allocation code matches the listed
    ''' pattern. Otherwise it fetches the converter for the code, period and account, and adopts its
    ''' default rate. A zero rate stops the method with _convRate left at zero. The line is marked
    ''' dirty only when the recomputed, rounded base amount differs, although _convRate is replaced
    ''' either way.
    ''' </summary>
    Public Sub Revaluate()
        Dim DoingNVLReval As Integer = If(String.IsNullOrEmpty(_convCode) OrElse _allocation.MatchesRegExp("[A,P,C,W,Y,R]", True), 0, 1)
        If DoingNVLReval Then
            Dim CVI As CVInfo = CVInfoList.GetConverter(_convCode, _period, _
                                                        _accntCode)
            Me._convRate = CVI.DefaultRate
            If _convRate = 0 Then
                Return
            End If
            Dim newAmount As Decimal = CVI.Convert2BaseAmount(OtherAmt, CVI.DefaultRate).RoundBA
            If Not Me.Amount = newAmount Then
                _amount.Float = newAmount
                Me.MarkDirty()
            End If
        End If

    End Sub
    Public Function GenerateForexARLQ(ByVal pAmount As Decimal) As ARLQ
        Dim forexARLQ As ARLQ = Clone()
        forexARLQ.MarkNew()
        forexARLQ._jrnalNo = -1
        forexARLQ._jrnalLine = 1
        forexARLQ._descriptn = "Forex Diff."
        forexARLQ._period.Text = "C"
        forexARLQ._transDate.Text = "T"
        forexARLQ._otherAmt.Float = 0
        forexARLQ._convRate = 0
        forexARLQ._amount.Float = -pAmount
        forexARLQ._dC = If(pAmount > 0, "D", "C")
        forexARLQ.Allocation = "Y"
        Return forexARLQ
    End Function
    ''' <summary>
    ''' Recomputes the base amount from the rounded other amount. For example, other 40 at rate
    ''' 25.125 gives 1005. The line is marked dirty even when nothing changed.
    ''' </summary>
    Public Sub ApplyNewConvRate(ByVal rate As Decimal)
        _amount.Float = (OtherAmt * rate).RoundBA
        _convRate = rate
        Me.MarkDirty()
    End Sub
#End Region

    ''' <summary>
    ''' Joins reference tokens with "|". First comes the value of the LAReference formula, evaluated
    ''' with this object's members registered as environment functions. Then come CTR#, PRO#, and
    ''' R0# to R9# for each non-empty analysis code. For example, a formula result "REF", contract
    ''' C1, property P2 and R3 "X" give "REF|CTR#C1|PRO#P2|R3#X". A formula error goes to
    ''' BusinessRuleStop with the formula and the error message.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Dim ls As New List(Of String)
        Try
            Dim nvlEvaluator As Evaluator = New Evaluator(eParserSyntax.Natural, False)
            nvlEvaluator.AddEnvironmentFunctions(Me)
            ls.Add(nvlEvaluator.Parse(DMD.GetDMDInfo.LAReference).value.ToString)
            nvlEvaluator.RemoveEnvironmentFunctions(Me)
        Catch ex As Exception
            ExceptionThower.BusinessRuleStop("Formular {0} is not correct. Detail error:{1}", DMD.GetDMDInfo.LAReference, ex.Message)
        End Try
        ls.Add(String.Format("CTR#{0}", _contractId))
        ls.Add(String.Format("PRO#{0}", _propertyId))
        If Not String.IsNullOrEmpty(_analR0) Then ls.Add(String.Format("R0#{0}", _analR0))
        If Not String.IsNullOrEmpty(_analR1) Then ls.Add(String.Format("R1#{0}", _analR1))
        If Not String.IsNullOrEmpty(_analR2) Then ls.Add(String.Format("R2#{0}", _analR2))
        If Not String.IsNullOrEmpty(_analR3) Then ls.Add(String.Format("R3#{0}", _analR3))
        If Not String.IsNullOrEmpty(_analR4) Then ls.Add(String.Format("R4#{0}", _analR4))
        If Not String.IsNullOrEmpty(_analR5) Then ls.Add(String.Format("R5#{0}", _analR5))
        If Not String.IsNullOrEmpty(_analR6) Then ls.Add(String.Format("R6#{0}", _analR6))
        If Not String.IsNullOrEmpty(_analR7) Then ls.Add(String.Format("R7#{0}", _analR7))
        If Not String.IsNullOrEmpty(_analR8) Then ls.Add(String.Format("R8#{0}", _analR8))
        If Not String.IsNullOrEmpty(_analR9) Then ls.Add(String.Format("R9#{0}", _analR9))
        ' Blank or null tokens, such as an empty formula result, are dropped before joining.
        Dim filtered = From itm In ls Where (Not itm Is Nothing AndAlso itm.Trim <> "")
        If filtered.Count = 0 Then
            Return String.Empty
        Else
            Return String.Join("|", filtered.ToArray)
        End If
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return "LDG"
    End Function
#End Region

#Region " Locking Codes "

    ''' <summary>
    ''' Decides from in-memory flags only, with no database query. The line counts as unlocked when
    ''' neither flag is "Y" or when the holder is the current user, compared without case. Both flag
    ''' fields must be non-null.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        If Not _allocInProgress.Equals("Y", StringComparison.OrdinalIgnoreCase) AndAlso Not _inUseFlag.Equals("Y", StringComparison.OrdinalIgnoreCase) Then Return False
        If isLockedBy.Equals(Context.velvatixContext.CurrentUserCode, StringComparison.OrdinalIgnoreCase) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Asks the database whether any line of this journal is held by another user, as opposed to
    ''' isLocked, which only checks this line's in-memory flags.
    ''' </summary>
    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return JournalIsLocked(_jrnalNo)
    End Function

    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        Return _holdOpId
    End Function

    ''' <summary>
    ''' The resource key doubles as the format text, with the account code filling its placeholder.
    ''' </summary>
    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return String.Format(SatResourceProxy.ResStr("Account {0} has been locked by Account Allocation function."), _accntCode)
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, for example AB'C
    ''' becomes AB''C. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function

    ''' <summary>
    ''' If the current user already holds this line in memory, it returns True without touching the
    ''' database. Otherwise it counts rows for this journal and line in the current BE's ledger
    ''' table that are flagged and held by someone else. If any are found, it marks the line in use
    ''' with holder "N/A" and returns False, so isLocked then reports True. If none are found, it
    ''' records the user as holder and writes ALLOC_IN_PROGRESS and HOLD_OP_ID to the row.
    ''' </summary>
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        If _holdOpId = Context.velvatixContext.CurrentUserCode AndAlso (_allocInProgress = "Y" OrElse _inUseFlag = "Y") Then Return True

        Dim tbl As String = String.Format("velvatix_ARLDG{0}", Context.velvatixContext.CurrentBECode)
        Dim scripting As String
        Dim alreadyLocked As Boolean
        ' The XElement serves as a text buffer. Each Add appends a text node, integers become
        ' their text form, and Value returns the concatenation.
        With New XElement("Script")
            .Add(vbLf & "SELECT COUNT(*) FROM  ")
            .Add(tbl)
            .Add(" WHERE [JRNAL_NO] = ")
            .Add(_jrnalNo)
            .Add(" AND [JRNAL_LINE] = ")
            .Add(_jrnalLine)
            .Add(" AND ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y') AND [HOLD_OP_ID] <> '")
            .Add(SqlText(Context.velvatixContext.CurrentUserCode))
            .Add("'" & vbLf & "                           ")
            scripting = .Value
        End With

        alreadyLocked = SQLCommander.GetScalarInteger(scripting, "") > 0
        If alreadyLocked Then
            _inUseFlag = "Y"
            _holdOpId = "N/A"
            Return False
        End If
        _allocInProgress = "Y"
        _holdOpId = Context.velvatixContext.CurrentUserCode

        Dim cm As String
        With New XElement("Script")
            .Add(vbLf & "UPDATE  ")
            .Add(tbl)
            .Add(" SET [ALLOC_IN_PROGRESS] = 'Y',  HOLD_OP_ID = '")
            .Add(SqlText(_holdOpId))
            .Add("' WHERE [JRNAL_NO] = ")
            .Add(_jrnalNo)
            .Add(" AND [JRNAL_LINE] = ")
            .Add(_jrnalLine)
            cm = .Value
        End With
        SQLCommander.RunInsertUpdate(cm, "", 0)
        Return True

    End Function

    ''' <summary>
    ''' Locks every line of this journal through LockJournal, and returns False if another user
    ''' already holds any of them.
    ''' </summary>
    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        Return LockJournal(_jrnalNo)
    End Function

    ''' <summary>
    ''' New lines are never locked. For an edited line that is not locked by someone else, it tries
    ''' LockMe. If that fails, CancelEdit rolls the fields back to the last edit snapshot. The line
    ''' is then flagged in progress with holder "N/A", so later isLocked calls report it as locked.
    ''' </summary>
    Private Sub LQ_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If Me.IsNew Then
            Return
        End If
        If Me.IsDirty AndAlso Not isLocked() Then
            If LockMe() Then
                'Khóa thành công, 
            Else
                'Khong khoa duoc, huy bo moi thay doi truoc do.
                Me.CancelEdit()
                _allocInProgress = "Y"
                _holdOpId = "N/A"
            End If
        End If
    End Sub

    Public Shared Function JournalIsLocked(ByVal JournalNumber As Integer) As Boolean
        Dim tbl As String = String.Format("velvatix_ARLDG{0}", Context.velvatixContext.CurrentBECode)
        Dim scripting As String
        Dim holderCode As String = Context.velvatixContext.CurrentUserCode()
        With New XElement("Script")
            .Add(vbLf & "SELECT COUNT(*) FROM  ")
            .Add(tbl)
            .Add(" WHERE [JRNAL_NO] = ")
            .Add(JournalNumber)
            .Add(" AND ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y') AND [HOLD_OP_ID] <> '")
            .Add(SqlText(holderCode))
            .Add("'" & vbLf & "                          ")
            scripting = .Value
        End With

        Return SQLCommander.GetScalarInteger(scripting, "") > 0
    End Function

    ''' <summary>
    ''' Refuses when another user holds any line of the journal. Otherwise it sets IN_USE_FLAG and
    ''' the holder on every row of that journal. The in-memory flags of already loaded lines are not
    ''' updated.
    ''' </summary>
    Public Shared Function LockJournal(ByVal JournalNumber As Integer) As Boolean
        If JournalIsLocked(JournalNumber) Then Return False

        Dim tbl As String = String.Format("velvatix_ARLDG{0}", Context.velvatixContext.CurrentBECode)
        Dim holderCode As String = Context.velvatixContext.CurrentUserCode()
        Dim cm As String
        With New XElement("Script")
            .Add(vbLf & "UPDATE  ")
            .Add(tbl)
            .Add(" SET [IN_USE_FLAG] = 'Y',  HOLD_OP_ID = '")
            .Add(SqlText(holderCode))
            .Add("' WHERE [JRNAL_NO] = ")
            .Add(JournalNumber)
            cm = .Value
        End With
        SQLCommander.RunInsertUpdate(cm, "", 0)
        Return True
    End Function

#End Region

#Region " Transfer "
    ''' <summary>
    ''' Moves a cash receipt or deposit to another contract. It returns a new list holding three
    ''' lines: a clone re-pointed at the target contract, a reversed clone, and this line flagged as
    ''' reversed. A line already reversed, or one whose journal type is neither DPS nor CRJ, goes to
    ''' BusinessRuleStop.
    ''' </summary>
    Public Function TransferTo(ContractInfo As CTRInfo) As ARLQList
        If Me.Reversal.Equals("Y", StringComparison.OrdinalIgnoreCase) Then
            ExceptionThower.BusinessRuleStop("Selected transaction has been reversed once")
        End If
        If Not (Me.JrnalType = "DPS" OrElse Me.JrnalType = "CRJ") Then
            ExceptionThower.BusinessRuleStop("Please selected only cash receipt or deposit transactions.")
        End If
        Dim lst As ARLQList = ARLQList.EmptyARLQList
        Dim ts As ARLQ = Me.Clone()
        Dim t As ARLQ
        ' The clone is added to the list before Allocation is set, so the setter's credit or debit
        ' branch can find an ARLQList as parent.
        lst.Add(ts)
        t = ts
        t.MarkNew()
        t._jrnalType = "SYSTM"
        t.Allocation = "#"
        t.ContractId = ContractInfo.ContractId
        t.ClientId = ContractInfo.ClientId
        t.PropertyId = ContractInfo.PropertyId
        t._cLientName = ContractInfo.ClientName
        t._jrnalLine = 1
        t._jrnalNo = -1

        Dim tr As ARLQ = Me.Clone()
        lst.Add(tr)
        Dim tx As ARLQ
        tx = tr
        tx.MarkNew()
        tx._jrnalType = "SYSTM"
        tx._reversal = "Y"
        tx.Allocation = "#"
        tx.Descriptn = String.Format("Transfer to contract {0}", ts.ContractId)
        tx.ReverseMe()
        tx._jrnalLine = 2
        tx._jrnalNo = -1

        ' The original joins the returned list flagged as reversed and dirty, so saving the list
        ' writes all three rows.
        lst.Add(Me)
        _reversal = "Y"
        Me.MarkDirty()
        Return lst
    End Function

    ''' <summary>
    ''' Negates both amounts, then lets Normalize_DC set D_C and the base amount's sign to match the
    ''' new other amount.
    ''' </summary>
    Private Sub ReverseMe()

        Me._otherAmt.Float = Me._otherAmt.Float * -1

        Me._amount.Float = Me._amount.Float * -1

        Normalize_DC()

    End Sub

    ''' <summary>
    ''' The sign of the other amount decides the side. Positive means C with a positive base amount;
    ''' negative means D with a negative base amount. For example, other -40 with amount 1000
    ''' becomes amount -1000 marked D. With no other amount, the base sign decides, and zero counts
    ''' as C.
    ''' </summary>
    Private Sub Normalize_DC()
        If _otherAmt.Float > 0 Then
            _amount.Float = Math.Abs(_amount.Float)
            _dC = "C"
        ElseIf _otherAmt.Float < 0 Then
            _amount.Float = -Math.Abs(_amount.Float)
            _dC = "D"
        Else
            If _amount.Float >= 0 Then
                _dC = "C"
            Else
                _dC = "D"
            End If
        End If
    End Sub
#End Region


#Region " Business Properties and Methods "

    'Declare business object's properties
    'Neu truong nay khong bao gio cho phep sua doi, KHONG implement PropertyChanged
    Private _clientId As String
    ''' <summary>
    ''' The editable string properties share one pattern. Permission is checked first, Nothing
    ''' becomes an empty string, and a change event fires only on a real change. The backing field
    ''' must be non-null, which FetchObject ensures for fetched lines.
    ''' </summary>
    Public Property ClientId As String
        Get
            Return _clientId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ClientId", True)
            If value Is Nothing Then value = String.Empty
            If Not _clientId.Equals(value) Then
                _clientId = value
                PropertyHasChanged("ClientId")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Friend and not read by FetchObject; TransferTo fills it from the contract information.
    ''' </summary>
    Friend _cLientName As String
    Public ReadOnly Property ClientName As String
        Get
            Return _cLientName
        End Get
    End Property
    Private _agentId As String
    Public Property AgentId As String
        Get
            Return _agentId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AgentId", True)
            If value Is Nothing Then value = String.Empty
            If Not _agentId.Equals(value) Then
                _agentId = value
                PropertyHasChanged("AgentId")
            End If
        End Set
    End Property

    Private _propertyId As String
    Public Property PropertyId As String
        Get
            Return _propertyId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PropertyId", True)
            If value Is Nothing Then value = String.Empty
            If Not _propertyId.Equals(value) Then
                _propertyId = value
                PropertyHasChanged("PropertyId")
            End If
        End Set
    End Property

    Private _contractId As String
    Public Property ContractId As String
        Get
            Return _contractId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ContractId", True)
            If value Is Nothing Then value = String.Empty
            If Not _contractId.Equals(value) Then
                _contractId = value
                PropertyHasChanged("ContractId")
            End If
        End Set
    End Property

    Private _profInvNo As String
    Public Property ProfInvNo As String
        Get
            Return _profInvNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProfInvNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _profInvNo.Equals(value) Then
                _profInvNo = value
                PropertyHasChanged("ProfInvNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty date reads back as an empty string; any other date is formatted yyyy-MM-dd.
    ''' </summary>
    Private _profInvDate As velvatix.Helper.SmartDate
    Public Property ProfInvDate As String
        Get
            If _profInvDate.IsEmpty Then Return String.Empty
            Return _profInvDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ProfInvDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _profInvDate.Equals(value) Then
                _profInvDate.Text = value
                PropertyHasChanged("ProfInvDate")
            End If
        End Set
    End Property

    Private _invoiceNo As String
    Public Property InvoiceNo As String
        Get
            Return _invoiceNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvoiceNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _invoiceNo.Equals(value) Then
                _invoiceNo = value
                PropertyHasChanged("InvoiceNo")
            End If
        End Set
    End Property

    Private _invoiceDate As velvatix.Helper.SmartDate
    Public Property InvoiceDate As String
        Get
            If _invoiceDate.IsEmpty Then Return String.Empty
            Return _invoiceDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvoiceDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _invoiceDate.Equals(value) Then
                _invoiceDate.Text = value
                PropertyHasChanged("InvoiceDate")
            End If
        End Set
    End Property

    Private _accntCode As String
    Public Overloads Property AccntCode As String
        Get
            Return _accntCode
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Formats as a zero-padded four-digit year and three-digit period, so period 7 shows as "007"
    ''' after the year.
    ''' </summary>
    Friend _period As velvatix.Helper.SmartPeriod
    Public ReadOnly Property Period As String
        Get
            Return String.Format("{0:0000}-{1:000}", _period.Year, _period.Period)
        End Get
    End Property

    Private _transDate As velvatix.Helper.SmartDate
    Public ReadOnly Property TransDate As String
        Get
            Return _transDate.ToString("yyyy-MM-dd")
        End Get
    End Property

    ''' <summary>
    ''' Journal number and line form the key used by GetIdValue, CompareTo, the lock queries and the
    ''' allocation update. They are Friend so split, forex and transfer code can set the placeholder
    ''' values -1 and negated lines. DataObjectField(True, False) marks each as part of the primary
    ''' key, not as an identity column.
    ''' </summary>
    Friend _jrnalNo As Integer
    'Link field, no need to validate
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JrnalNo As Integer
        Get
            Return _jrnalNo
        End Get
    End Property

    Friend _jrnalLine As Integer
    'Link field, no need to validate
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JrnalLine As Integer
        Get
            Return _jrnalLine
        End Get
    End Property

    ''' <summary>
    ''' The raw amount can carry extra decimals after ratio splits. Amount rounds with RoundBA,
    ''' which the allocation update uses, while the insert sends the unrounded DBValue.
    ''' </summary>
    Private _amount As velvatix.Helper.SmartFloat
    Public ReadOnly Property Amount As Decimal
        Get
            Return _amount.Float.RoundBA
        End Get
    End Property

    Private _dC As String
    Public ReadOnly Property D_C As String
        Get
            Return _dC
        End Get
    End Property

    Private _jrnalType As String
    Public Overloads ReadOnly Property JrnalType As String
        Get
            Return _jrnalType
        End Get
    End Property

    Private _jrnalSrce As String
    Public ReadOnly Property JrnalSrce As String
        Get
            Return _jrnalSrce
        End Get
    End Property

    Private _treference As String
    Public ReadOnly Property Treference As String
        Get
            Return _treference
        End Get
    End Property

    Private _descriptn As String
    Public Property Descriptn As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Private _entryDate As velvatix.Helper.SmartDate
    Public ReadOnly Property EntryDate As String
        Get
            Return _entryDate.Text
        End Get
    End Property

    Private _entryPrd As Integer
    Public ReadOnly Property EntryPrd As Integer
        Get
            Return _entryPrd
        End Get
    End Property

    Private _dueDate As velvatix.Helper.SmartDate
    Public Property DueDate As String
        Get
            Return _dueDate.ToString("yyyy-MM-dd")
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DueDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _dueDate.Equals(value) Then
                _dueDate.Text = value
                PropertyHasChanged("DueDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Allocation reference, date and period are cleared on a debit change, stamped by the MarkAs
    ''' methods, and replaced by the parent's values when a save runs in allocation mode.
    ''' </summary>
    Private _allocRef As Integer
    Public ReadOnly Property AllocRef As Integer
        Get
            Return _allocRef
        End Get
    End Property

    Private _allocDate As velvatix.Helper.SmartDate
    Public ReadOnly Property AllocDate As String
        Get
            Return _allocDate.Text
        End Get
    End Property

    Friend _allocPeriod As velvatix.Helper.SmartPeriod
    Public ReadOnly Property AllocPeriod As String
        Get
            Return _allocPeriod.Text
        End Get
    End Property

    ''' <summary>
    ''' Loaded by FetchObject and sent back unchanged by AddInsertParameters; no property exposes
    ''' them.
    ''' </summary>
    Private _assetInd As String
    Private _assetCode As String
    Private _assetSub As String

    Private _convCode As String
    Public ReadOnly Property ConvCode As String
        Get
            Return _convCode
        End Get
    End Property

    Private _convRate As Decimal
    Public ReadOnly Property ConvRate As Decimal
        Get
            Return _convRate
        End Get
    End Property

    ''' <summary>
    ''' OtherAmt rounds with RoundOA using this line's conversion code, so the precision follows the
    ''' currency code.
    ''' </summary>
    Private _otherAmt As velvatix.Helper.SmartFloat
    Public ReadOnly Property OtherAmt As Decimal
        Get
            Return _otherAmt.Float.RoundOA(_convCode)
        End Get
    End Property

    ''' <summary>
    ''' Like the asset fields, these flags are round-tripped from fetch to insert without any
    ''' property.
    ''' </summary>
    Private _otherDp As String

    Private _cleardown As String

    Private _reversal As String
    Public ReadOnly Property Reversal As String
        Get
            Return _reversal
        End Get
    End Property

    Private _lossGain As String
    Public ReadOnly Property LossGain As String
        Get
            Return _lossGain
        End Get
    End Property

    Private _roughFlag As String
    Public ReadOnly Property RoughFlag As String
        Get
            Return _roughFlag
        End Get
    End Property

    ''' <summary>
    ''' _inUseFlag, _allocInProgress and _holdOpId mirror the row's lock columns. They are loaded on
    ''' fetch, changed in memory by LockMe and LQ_PropertyChanged, and sent back by the insert.
    ''' </summary>
    Private _inUseFlag As String

    Private _analR0 As String
    Public Property AnalR0 As String
        Get
            Return _analR0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR0.Equals(value) Then
                _analR0 = value
                PropertyHasChanged("AnalR0")
            End If
        End Set
    End Property

    Private _analR1 As String
    Public Property AnalR1 As String
        Get
            Return _analR1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR1.Equals(value) Then
                _analR1 = value
                PropertyHasChanged("AnalR1")
            End If
        End Set
    End Property

    Private _analR2 As String
    Public Property AnalR2 As String
        Get
            Return _analR2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR2.Equals(value) Then
                _analR2 = value
                PropertyHasChanged("AnalR2")
            End If
        End Set
    End Property

    Private _analR3 As String
    Public Property AnalR3 As String
        Get
            Return _analR3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR3.Equals(value) Then
                _analR3 = value
                PropertyHasChanged("AnalR3")
            End If
        End Set
    End Property

    Private _analR4 As String
    Public Property AnalR4 As String
        Get
            Return _analR4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR4.Equals(value) Then
                _analR4 = value
                PropertyHasChanged("AnalR4")
            End If
        End Set
    End Property

    Private _analR5 As String
    Public Property AnalR5 As String
        Get
            Return _analR5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR5.Equals(value) Then
                _analR5 = value
                PropertyHasChanged("AnalR5")
            End If
        End Set
    End Property

    Private _analR6 As String
    Public Property AnalR6 As String
        Get
            Return _analR6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR6.Equals(value) Then
                _analR6 = value
                PropertyHasChanged("AnalR6")
            End If
        End Set
    End Property

    Private _analR7 As String
    Public Property AnalR7 As String
        Get
            Return _analR7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR7.Equals(value) Then
                _analR7 = value
                PropertyHasChanged("AnalR7")
            End If
        End Set
    End Property

    Private _analR8 As String
    Public Property AnalR8 As String
        Get
            Return _analR8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR8.Equals(value) Then
                _analR8 = value
                PropertyHasChanged("AnalR8")
            End If
        End Set
    End Property

    Private _analR9 As String
    Public Property AnalR9 As String
        Get
            Return _analR9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalR9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analR9.Equals(value) Then
                _analR9 = value
                PropertyHasChanged("AnalR9")
            End If
        End Set
    End Property

    Private _postingDate As velvatix.Helper.SmartDate
    Public ReadOnly Property PostingDate As String
        Get
            Return _postingDate.Text
        End Get
    End Property

    Private _allocInProgress As String
    Public ReadOnly Property AllocInProgress As String
        Get
            Return _allocInProgress
        End Get
    End Property

    Private _holdRef As Integer

    Private _holdOpId As String
    Public ReadOnly Property HoldOpId As String
        Get
            Return _holdOpId
        End Get
    End Property

    ''' <summary>
    ''' Gets the unique business object name value.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        ' Produces "journal:line", for example "120:3" or "120:-3" for a split clone. CompareTo
        ' parses this same shape.
        Return String.Format("{0}:{1}", _jrnalNo, _jrnalLine)
    End Function

    Public Function CompareTo(IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim me_ As String = IDObject.ToString
        Dim MC As MatchCollection = Regex.Matches(me_, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim ref As Integer = MC(0).Value.Trim
        Dim line As Integer = MC(1).Value.Trim
        If _jrnalNo.CompareTo(ref) <> 0 Then
            Return _jrnalNo.CompareTo(ref)
        End If
        Return _jrnalLine.CompareTo(line)
    End Function

#End Region

#Region " Validation Rules "
    Private Sub AddSharedCommonRules()


    End Sub
#End Region

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' Adds rules for each schema field: a required-string rule at priority 0, a regex rule at
        ' priority 1 when a pattern exists, and a live-code lookup at priority 2 when the field is
        ' mapped to a category. The base class rules are added last.
        For Each fld As ClassField In ClassSchema(Of ARLQ)._fieldList
            If fld.Required Then
                ValidationRules.AddRule( _
                    AddressOf Csla.Validation.CommonRules.StringRequired, _
                    fld.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule( _
                    AddressOf Csla.Validation.CommonRules.RegExMatch, _
                    New Csla.Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), _
                    1)
            End If
            If CATMAPInfoList.ContainsCode(fld.FieldName, Nothing) Then
                ValidationRules.AddRule( _
                    AddressOf LKUInfoList.ContainsLiveCode, _
                    fld.FieldName, 2)
            End If
        Next
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Factory the list uses for each reader row; the flag is passed to the constructor unchanged.
    ''' </summary>
    Friend Shared Function GetARLQ(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As ARLQ
        Return New ARLQ(dr, SuppressValidation)
    End Function

#Region " Data Access "

#Region " Criteria "

    <Serializable()> _
    Private Class Criteria
        'Chi tieu tim kiem
    End Class

    ''' <summary>
    ''' Reads both column sets from one reader row, main columns first. MarkOld then leaves the line
    ''' neither new nor dirty, so Insert and Update skip it until it is edited.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        'Ta tach thanh 2 function nham muc dich tao phan mo rong. Xem phan sau.
        FetchObject(dr)
        FetchObject_Ext(dr)
        '!Lưu ý không gọi hàm CheckRules, sẽ mất thời gian cho validation mà ta biết chắc chắn là nó đúng.
        MarkOld()
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _clientId = dr.GetString("CLIENT_ID").TrimEnd
        _agentId = dr.GetString("AGENT_ID").TrimEnd
        _propertyId = dr.GetString("PROPERTY_ID").TrimEnd
        _contractId = dr.GetString("CONTRACT_ID").TrimEnd
        _profInvNo = dr.GetString("PROF_INV_NO").TrimEnd
        _profInvDate.Text = dr.GetInt32("PROF_INV_DATE")
        _invoiceNo = dr.GetString("INVOICE_NO").TrimEnd
        _invoiceDate.Text = dr.GetInt32("INVOICE_DATE")
        _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
        _period.Text = dr.GetInt32("PERIOD")
        _transDate.Text = dr.GetInt32("TRANS_DATE")
        _jrnalNo = dr.GetInt32("JRNAL_NO")
        _jrnalLine = dr.GetInt32("JRNAL_LINE")
        _amount.Float = dr.GetDecimal("AMOUNT")
        _dC = dr.GetString("D_C").TrimEnd
        _allocation = dr.GetString("ALLOCATION").TrimEnd
        ' Snapshot of the fetched allocation code, compared later by AllocationChanged.
        _oldAllocation = _allocation
        _jrnalType = dr.GetString("JRNAL_TYPE").TrimEnd
        _jrnalSrce = dr.GetString("JRNAL_SRCE").TrimEnd
        _treference = dr.GetString("TREFERENCE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _entryDate.Text = dr.GetInt32("ENTRY_DATE")
        _entryPrd = dr.GetInt32("ENTRY_PRD")
        _dueDate.Text = dr.GetInt32("DUE_DATE")
        _allocRef = dr.GetInt32("ALLOC_REF")
        _allocDate.Text = dr.GetInt32("ALLOC_DATE")
        _allocPeriod.Text = dr.GetInt32("ALLOC_PERIOD")
        _assetInd = dr.GetString("ASSET_IND").TrimEnd
        _assetCode = dr.GetString("ASSET_CODE").TrimEnd
        _assetSub = dr.GetString("ASSET_SUB").TrimEnd
        _convCode = dr.GetString("CONV_CODE").TrimEnd
        _convRate = dr.GetDecimal("CONV_RATE")
        _otherAmt.Float = dr.GetDecimal("OTHER_AMT")
        _otherDp = dr.GetString("OTHER_DP").TrimEnd
        _cleardown = dr.GetString("CLEARDOWN").TrimEnd
        _reversal = dr.GetString("REVERSAL").TrimEnd
        _lossGain = dr.GetString("LOSS_GAIN").TrimEnd
        _roughFlag = dr.GetString("ROUGH_FLAG").TrimEnd
        _inUseFlag = dr.GetString("IN_USE_FLAG").TrimEnd
        _analR0 = dr.GetString("ANAL_R0").TrimEnd
        _analR1 = dr.GetString("ANAL_R1").TrimEnd
        _analR2 = dr.GetString("ANAL_R2").TrimEnd
        _analR3 = dr.GetString("ANAL_R3").TrimEnd
        _analR4 = dr.GetString("ANAL_R4").TrimEnd
        _analR5 = dr.GetString("ANAL_R5").TrimEnd
        _analR6 = dr.GetString("ANAL_R6").TrimEnd
        _analR7 = dr.GetString("ANAL_R7").TrimEnd
        _analR8 = dr.GetString("ANAL_R8").TrimEnd
        _analR9 = dr.GetString("ANAL_R9").TrimEnd
        _postingDate.Text = dr.GetInt32("POSTING_DATE")
        _allocInProgress = dr.GetString("ALLOC_IN_PROGRESS").TrimEnd
        _holdRef = dr.GetInt32("HOLD_REF")
        _holdOpId = dr.GetString("HOLD_OP_ID").TrimEnd
    End Sub

    ''' <summary>
    ''' Writes new lines through both insert procedures. An unattended "Y" allocation is stored as
    ''' "A" before the parameters are built.
    ''' </summary>
    Friend Overloads Sub Insert(ByVal cn As SqlClient.SqlConnection, ByVal parent As ARLQList)
        '!nếu không thay đổi gì nên thì nhảy qua
        If Not IsDirty Then
            Return
        End If
        If _allocation = "Y" Then _allocation = "A" 'Un-attended allocation
        ExecuteInsert(cn, parent)
        ExecuteInsert_Ext(cn, parent)
    End Sub

    ''' <summary>
    ''' Runs velvatix_ARJLine_Insert on the caller's connection. Update also calls this for edited
    ''' lines outside allocation mode, so the same procedure serves new and existing rows.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection, ByVal parent As ARLQList)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_ARJLine_Insert"
            AddInsertParameters(cm, parent)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddInsertParameters( _
        ByVal cm As SqlClient.SqlCommand, _
        ByVal parent As ARLQList _
            )
        cm.Parameters.AddWithValue("@SITE", _SITE)
        cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
        cm.Parameters.AddWithValue("@AGENT_ID", _agentId.Trim)
        cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
        cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
        cm.Parameters.AddWithValue("@PROF_INV_NO", _profInvNo.Trim)
        cm.Parameters.AddWithValue("@PROF_INV_DATE", _profInvDate.DBValue)
        cm.Parameters.AddWithValue("@INVOICE_NO", _invoiceNo.Trim)
        cm.Parameters.AddWithValue("@INVOICE_DATE", _invoiceDate.DBValue)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
        cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
        cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
        cm.Parameters.AddWithValue("@AMOUNT", _amount.DBValue)
        cm.Parameters.AddWithValue("@D_C", _dC.Trim)
        ' In allocation mode, a line whose allocation changed takes the parent's next reference,
        ' today's date and the parent's allocation period, so all lines saved together share one
        ' reference. Otherwise the line's own values are sent.
        If parent._updateMode = ARLQList.UpdateMode.Allocation AndAlso AllocationChanged() Then
            cm.Parameters.AddWithValue("@ALLOC_REF", parent._nextAllocRef)
            cm.Parameters.AddWithValue("@ALLOC_DATE", Today.ToSunDate)
            cm.Parameters.AddWithValue("@ALLOC_PERIOD", parent._allocPeriod.DBValue)
        Else
            cm.Parameters.AddWithValue("@ALLOC_REF", _allocRef)
            cm.Parameters.AddWithValue("@ALLOC_DATE", _allocDate.DBValue)
            cm.Parameters.AddWithValue("@ALLOC_PERIOD", _allocPeriod.DBValue)
        End If
        cm.Parameters.AddWithValue("@ALLOCATION", _allocation.Trim)
        cm.Parameters.AddWithValue("@JRNAL_TYPE", _jrnalType.Trim)
        cm.Parameters.AddWithValue("@JRNAL_SRCE", _jrnalSrce.Trim)
        cm.Parameters.AddWithValue("@TREFERENCE", _treference.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@ENTRY_DATE", _entryDate.DBValue)
        ' The entry period sent is always the current period, not the fetched _entryPrd.
        cm.Parameters.AddWithValue("@ENTRY_PRD", SmartPeriod.CurrentPeriod.toSunPeriod)
        cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
        cm.Parameters.AddWithValue("@ASSET_IND", _assetInd.Trim)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
        cm.Parameters.AddWithValue("@ASSET_SUB", _assetSub.Trim)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        cm.Parameters.AddWithValue("@CONV_RATE", _convRate)
        cm.Parameters.AddWithValue("@OTHER_AMT", _otherAmt.DBValue)
        cm.Parameters.AddWithValue("@OTHER_DP", _otherDp.Trim)
        cm.Parameters.AddWithValue("@CLEARDOWN", _cleardown.Trim)
        cm.Parameters.AddWithValue("@REVERSAL", _reversal.Trim)
        cm.Parameters.AddWithValue("@LOSS_GAIN", _lossGain.Trim)
        cm.Parameters.AddWithValue("@ROUGH_FLAG", _roughFlag.Trim)
        cm.Parameters.AddWithValue("@IN_USE_FLAG", _inUseFlag.Trim)
        cm.Parameters.AddWithValue("@ANAL_R0", _analR0.Trim)
        cm.Parameters.AddWithValue("@ANAL_R1", _analR1.Trim)
        cm.Parameters.AddWithValue("@ANAL_R2", _analR2.Trim)
        cm.Parameters.AddWithValue("@ANAL_R3", _analR3.Trim)
        cm.Parameters.AddWithValue("@ANAL_R4", _analR4.Trim)
        cm.Parameters.AddWithValue("@ANAL_R5", _analR5.Trim)
        cm.Parameters.AddWithValue("@ANAL_R6", _analR6.Trim)
        cm.Parameters.AddWithValue("@ANAL_R7", _analR7.Trim)
        cm.Parameters.AddWithValue("@ANAL_R8", _analR8.Trim)
        cm.Parameters.AddWithValue("@ANAL_R9", _analR9.Trim)
        cm.Parameters.AddWithValue("@POSTING_DATE", _postingDate.DBValue)
        cm.Parameters.AddWithValue("@ALLOC_IN_PROGRESS", _allocInProgress)
        cm.Parameters.AddWithValue("@HOLD_REF", _holdRef)
        cm.Parameters.AddWithValue("@HOLD_OP_ID", _holdOpId.Trim)
    End Sub

    ''' <summary>
    ''' A dirty "Y" line saved in allocation mode becomes "A" and is updated in place. Any other
    ''' dirty line goes through the two insert procedures, as in Insert.
    ''' </summary>
    Friend Overloads Sub Update(ByVal cn As SqlClient.SqlConnection, ByVal parent As ARLQList)
        '!nếu không thay đổi gì nên thì nhảy qua
        If Not IsDirty Then
            Return
        End If
        If _allocation = "Y" AndAlso parent._updateMode = ARLQList.UpdateMode.Allocation Then
            _allocation = "A" 'Allocated by tool
            ExecuteUpdateAllocation(cn, parent)
        Else
            ExecuteInsert(cn, parent)
            ExecuteInsert_Ext(cn, parent)
        End If
    End Sub

    ''' <summary>
    ''' Builds an UPDATE on the ledger table named with the parent's _DTB suffix. It sets the
    ''' allocation code, the parent's next reference, today's date, the parent's allocation period,
    ''' the rounded Amount and ConvRate for this journal and line. The extension procedure is not
    ''' run on this path.
    ''' </summary>
    Private Sub ExecuteUpdateAllocation(ByVal cn As SqlClient.SqlConnection, ByVal parent As ARLQList)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
            Dim cmd As String
            With New XElement("Script")
                .Add(vbLf & "UPDATE velvatix_ARLDG")
                .Add(parent._DTB)
                .Add(" SET ALLOCATION ='")
                .Add(_allocation)
                .Add("', ALLOC_REF = ")
                .Add(parent._nextAllocRef)
                .Add(", " & vbLf & "                                     ALLOC_DATE = ")
                .Add(Today.ToSunDate)
                .Add(", ALLOC_PERIOD = ")
                ' ALLOC_PERIOD comes from the list's period, as ALLOC_REF comes from the list.
                .Add(parent._allocPeriod.DBValue)
                .Add("," & vbLf & "                                     AMOUNT=")
                .Add(Amount)
                .Add(", CONV_RATE=")
                .Add(ConvRate)
                .Add(vbLf & "                                     WHERE  (JRNAL_NO = ")
                .Add(_jrnalNo)
                .Add(") AND (JRNAL_LINE = ")
                .Add(JrnalLine)
                .Add(")" & vbLf & "                                 ")
                ' Trim removes the leading line feed and trailing spaces from the assembled text
                ' before it runs as the command text.
                cmd = .Value.Trim
            End With
            With cm
                .CommandText = cmd
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region

#End Region

End Class


End Namespace
