Imports System.Text
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace HR
''' <summary>
''' Editable advance header (velvatix_HR_ADVHDR), keyed by DTB and ADV_NO. A new advance without a
''' number gets the next numeric one on insert. Status, approval and verification are set by
''' ADHInfo (Approve, Verify, ResetStatus), not here.
''' </summary>
<Serializable()> _
Public Class ADH
    Inherits TextFieldsBase(Of ADH)
    Implements IComparable

    ''' <summary>
    ''' Filled once by the constructor from the current entity code. No property changes it, and
    ''' every SELECT, INSERT, UPDATE and DELETE filters or writes by it.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _advNo As String = String.Empty
    Private _advDate As New SmartDate
    Private _period As New SmartPeriod
    Private _emplCode As String = String.Empty
    Private _receivedBy As String = String.Empty
    Private _purpose As String = String.Empty
    Private _approvedBy As String = String.Empty
    Private _approvedDate As New SmartDate
    Private _submitBy As String = String.Empty
    Private _submitDate As New SmartDate
    Private _verifiedBy As String = String.Empty
    Private _verifiedDate As New SmartDate
    Private _txnAmount As New SmartFloat
    Private _convCode As String = String.Empty
    ''' <summary>
    ''' Six slots, indices 0 to 5, of which only 1 to 5 are used. They map to Value1..Value5 and to
    ''' the VALUE1..VALUE5 columns.
    ''' </summary>
    Private _value(5) As SmartFloat
    Private _extDesc1 As String = String.Empty
    Private _extDesc2 As String = String.Empty
    Private _extDesc3 As String = String.Empty
    ''' <summary>
    ''' Status, approval and verification fields are only loaded here. Insert writes them back as
    ''' loaded, and Update leaves their columns untouched.
    ''' </summary>
    Private _advStatus As String = String.Empty
    Private _flag1 As String = String.Empty
    Private _flag2 As String = String.Empty
    Private _updatedBy As String = String.Empty
    ''' <summary>
    ''' Loaded from the database but never written from this field. Each save stores today's date
    ''' instead.
    ''' </summary>
    Private _updated As New SmartDate

    ''' <summary>Import: the header column that joins header rows to detail rows.</summary>
    Public Const _joinCol As String = "AdvNo"
    ''' <summary>
    ''' Raw text of the AdvNo column of an imported row, kept even when the advance is numbered on
    ''' insert, so detail rows can still be matched to it.
    ''' </summary>
    Friend _join As String = String.Empty

#Region " Properties "

    ''' <summary>
    ''' Checks write permission before touching the field. PropertyHasChanged fires only when the
    ''' value differs, so assigning the same amount leaves the object clean.
    ''' </summary>
    Private Sub SetFloat(ByRef field As SmartFloat, ByVal value As Decimal, ByVal name As String)
        CanWriteProperty(name, True)
        If field.Float <> value Then
            field.Float = value
            PropertyHasChanged(name)
        End If
    End Sub

    ''' <summary>
    ''' Marks AdvNo as the primary key, not an identity column, for data-binding tools.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public Property AdvNo() As String
        Get
            Return _advNo
        End Get
        Set(ByVal value As String)
            SetText(_advNo, value, "AdvNo")
        End Set
    End Property
    ''' <summary>
    ''' Read and written as text; the database column holds the date as an integer.
    ''' </summary>
    Public Property AdvDate() As String
        Get
            Return _advDate.Text
        End Get
        Set(ByVal value As String)
            SetDate(_advDate, value, "AdvDate")
        End Set
    End Property
    ''' <summary>
    ''' Handled here instead of through SetText. Nothing becomes empty before the comparison, so
    ''' clearing an already empty period raises no change.
    ''' </summary>
    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Period", True)
            If value Is Nothing Then value = String.Empty
            If Not _period.Text.Equals(value) Then
                _period.Text = value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property
    Public Property EmplCode() As String
        Get
            Return _emplCode
        End Get
        Set(ByVal value As String)
            SetText(_emplCode, value, "EmplCode")
        End Set
    End Property
    Public Property ReceivedBy() As String
        Get
            Return _receivedBy
        End Get
        Set(ByVal value As String)
            SetText(_receivedBy, value, "ReceivedBy")
        End Set
    End Property
    Public Property Purpose() As String
        Get
            Return _purpose
        End Get
        Set(ByVal value As String)
            SetText(_purpose, value, "Purpose")
        End Set
    End Property
    Public Property SubmitBy() As String
        Get
            Return _submitBy
        End Get
        Set(ByVal value As String)
            SetText(_submitBy, value, "SubmitBy")
        End Set
    End Property
    Public Property SubmitDate() As String
        Get
            Return _submitDate.Text
        End Get
        Set(ByVal value As String)
            SetDate(_submitDate, value, "SubmitDate")
        End Set
    End Property
    Public Property TxnAmount() As Decimal
        Get
            Return _txnAmount.Float
        End Get
        Set(ByVal value As Decimal)
            SetFloat(_txnAmount, value, "TxnAmount")
        End Set
    End Property
    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            SetText(_convCode, value, "ConvCode")
        End Set
    End Property
    Public Property Value1() As Decimal
        Get
            Return _value(1).Float
        End Get
        Set(ByVal value As Decimal)
            SetFloat(_value(1), value, "Value1")
        End Set
    End Property
    Public Property Value2() As Decimal
        Get
            Return _value(2).Float
        End Get
        Set(ByVal value As Decimal)
            SetFloat(_value(2), value, "Value2")
        End Set
    End Property
    Public Property Value3() As Decimal
        Get
            Return _value(3).Float
        End Get
        Set(ByVal value As Decimal)
            SetFloat(_value(3), value, "Value3")
        End Set
    End Property
    Public Property Value4() As Decimal
        Get
            Return _value(4).Float
        End Get
        Set(ByVal value As Decimal)
            SetFloat(_value(4), value, "Value4")
        End Set
    End Property
    Public Property Value5() As Decimal
        Get
            Return _value(5).Float
        End Get
        Set(ByVal value As Decimal)
            SetFloat(_value(5), value, "Value5")
        End Set
    End Property
    Public Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
        Set(ByVal value As String)
            SetText(_extDesc1, value, "ExtDesc1")
        End Set
    End Property
    Public Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal value As String)
            SetText(_extDesc2, value, "ExtDesc2")
        End Set
    End Property
    Public Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal value As String)
            SetText(_extDesc3, value, "ExtDesc3")
        End Set
    End Property
    Public Property Flag1() As String
        Get
            Return _flag1
        End Get
        Set(ByVal value As String)
            SetText(_flag1, value, "Flag1")
        End Set
    End Property
    Public Property Flag2() As String
        Get
            Return _flag2
        End Get
        Set(ByVal value As String)
            SetText(_flag2, value, "Flag2")
        End Set
    End Property
    ''' <summary>
    ''' Read-only: the status can come only from a fetched row.
    ''' </summary>
    Public ReadOnly Property AdvStatus() As String
        Get
            Return _advStatus
        End Get
    End Property
    Public ReadOnly Property ApprovedBy() As String
        Get
            Return _approvedBy
        End Get
    End Property
    Public ReadOnly Property VerifiedBy() As String
        Get
            Return _verifiedBy
        End Get
    End Property
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    ''' <summary>
    ''' Identity is the advance number alone, without the entity code.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _advNo
    End Function

    ''' <summary>
    ''' The argument is compared through its ToString, so a plain number string can be passed.
    ''' Ordinal comparison of text puts "10" before "9".
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Return String.CompareOrdinal(_advNo.Trim, IDObject.ToString.Trim)
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' EmplCode must be a code in EMPInfoList. Each field the ADH schema marks as required, or
    ''' gives a regex pattern, gets a matching rule. Required rules have priority 0 and run before
    ''' the priority-1 lookup and pattern rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ValidationRules.AddRule(AddressOf EMPInfoList.ContainsCode, "EmplCode", 1)
        For Each fld As ClassField In ClassSchema(Of ADH)._fieldList
            If fld.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, fld.FieldName, 0)
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
        Next
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Empty text when every rule passes, otherwise the broken-rule descriptions as one string.
    ''' </summary>
    Public Function BrokenRulesMsg() As String
        If IsValid Then Return String.Empty
        Return BrokenRulesCollection.ToString
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only through the factory methods and the data portal. The entity
    ''' code is captured at construction, not at save time.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' An empty number is allowed; DataPortal_Insert assigns one when the advance is first saved.
    ''' </summary>
    Public Shared Function NewADH(ByVal pAdvNo As String) As ADH
        Return DataPortal.Create(Of ADH)(New Criteria(pAdvNo))
    End Function

    ''' <summary>
    ''' Nothing becomes an empty number before trimming. GetBO below calls Trim directly, so its ID
    ''' must not be Nothing.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As ADH
        Return NewADH(If(ID, String.Empty).Trim)
    End Function

    Public Shared Function GetADH(ByVal pAdvNo As String) As ADH
        Return DataPortal.Fetch(Of ADH)(New Criteria(pAdvNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As ADH
        Return GetADH(ID.Trim)
    End Function

    ''' <summary>
    ''' Saving an unchanged object throws instead of returning it. The list cache is invalidated
    ''' before MyBase.Save runs, so it is cleared even when the save then fails.
    ''' </summary>
    Public Overrides Function Save() As ADH
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("ADH")))
        ApplyEdit()
        ADHInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' One advance per header row; the columns are read by property name (AdvNo, AdvDate,
    ''' EmplCode, Purpose, TxnAmount...). Advances have no lines, so the detail table is not read.
    ''' </summary>
    Public Shared Function ImportFromDataTable(ByVal header As DataTable, ByVal detail As DataTable) As ADHList
        ' Only a table without columns is rejected. A table with columns but no rows returns an
        ' empty list.
        If header Is Nothing OrElse header.Columns.Count = 0 Then ExceptionThower.BusinessRuleStop("Source data table is empty")
        TextLogger.Debug("Importing to Advance table:")
        TextLogger.Debug(header)
        Dim coll As New ADHList
        For Each row As DataRow In header.Rows
            ' Each row starts as a new advance with an empty number. TableImport.MapRow then fills
            ' whatever properties match the columns.
            Dim item As ADH = NewADH(String.Empty)
            TableImport.MapRow(row, item)
            ' DNz turns a DBNull or missing value into empty text.
            If header.Columns.Contains(_joinCol) Then item._join = StrUtilities.DNz(row(_joinCol), String.Empty)
            ' Rules are checked again because mapping changed properties after the create-time
            ' check. Invalid items are still added, and nothing is saved here.
            item.ValidationRules.CheckRules()
            coll.Add(item)
        Next
        TextLogger.Debug("Creating {0} Advance", coll.Count)
        Return coll
    End Function

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class Criteria
        ''' <summary>
        ''' Nothing becomes an empty number, so the fetch and create paths always get a string.
        ''' </summary>
        Public _advNo As String
        Public Sub New(ByVal pAdvNo As String)
            _advNo = If(pAdvNo, String.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the calling side. It only sets the number and runs the rules,
    ''' with no database access.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _advNo = criteria._advNo
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                ' The row is found by entity and number. When no row matches, every field keeps
                ' its default and MarkOld is not called.
                cm.CommandText = "SELECT * FROM velvatix_HR_ADVHDR WHERE DTB=@DTB AND ADV_NO=@ADV_NO"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@ADV_NO", criteria._advNo)
                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                    If dr.Read Then
                        _advNo = dr.GetString("ADV_NO").TrimEnd
                        ' Dates and the period are stored as integers and assigned through the
                        ' Text property of their Smart types.
                        _advDate.Text = dr.GetInt32("ADV_DATE")
                        _period.Text = dr.GetInt32("PERIOD")
                        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
                        _receivedBy = dr.GetString("RECEIVED_BY").TrimEnd
                        _purpose = dr.GetString("PURPOSE").TrimEnd
                        _approvedBy = dr.GetString("APPROVED_BY").TrimEnd
                        _approvedDate.Text = dr.GetInt32("APPROVED_DATE")
                        _submitBy = dr.GetString("SUBMIT_BY").TrimEnd
                        _submitDate.Text = dr.GetInt32("SUBMIT_DATE")
                        _verifiedBy = dr.GetString("VERIFIED_BY").TrimEnd
                        _verifiedDate.Text = dr.GetInt32("VERIFIED_DATE")
                        _txnAmount.Float = dr.GetDecimal("TXN_AMOUNT")
                        _convCode = dr.GetString("CONV_CODE").TrimEnd
                        For i As Integer = 1 To 5
                            _value(i).Float = dr.GetDecimal("VALUE" & i)
                        Next
                        _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd
                        _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd
                        _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd
                        _advStatus = dr.GetString("ADV_STATUS").TrimEnd
                        _flag1 = dr.GetString("FLAG1").TrimEnd
                        _flag2 = dr.GetString("FLAG2").TrimEnd
                        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
                        _updated.Text = dr.GetInt32("UPDATED")
                        ' Called only when a row was read, so an update or delete after a
                        ' successful fetch targets the existing row.
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>An advance without a number takes one above the highest numeric number of the entity.</summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            ' Reads every ADV_NO of the entity and keeps the largest that parses as an integer.
            ' Non-numeric numbers are skipped. Example: "7", "12" and "A5" give 13, and no rows
            ' gives 1.
            If String.IsNullOrEmpty(_advNo.Trim) Then
                Dim maxNo As Integer
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandText = "SELECT ADV_NO FROM velvatix_HR_ADVHDR WHERE DTB=@DTB"
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    Using dr As SqlClient.SqlDataReader = cm.ExecuteReader
                        While dr.Read
                            Dim n As Integer
                            If Integer.TryParse(dr.GetString(0).Trim, n) AndAlso n > maxNo Then maxNo = n
                        End While
                    End Using
                End Using
                ' The new number is kept in the object, so AdvNo shows it after the save.
                _advNo = (maxNo + 1).ToString
            End If
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "INSERT INTO velvatix_HR_ADVHDR (DTB, ADV_NO, ADV_DATE, PERIOD, EMPL_CODE, RECEIVED_BY, PURPOSE, APPROVED_BY, APPROVED_DATE, SUBMIT_BY, SUBMIT_DATE, VERIFIED_BY, VERIFIED_DATE, TXN_AMOUNT, CONV_CODE, VALUE1, VALUE2, VALUE3, VALUE4, VALUE5, EXT_DESC1, EXT_DESC2, EXT_DESC3, ADV_STATUS, FLAG1, FLAG2, UPDATED_BY, UPDATED) " & _
                    "VALUES (@DTB, @ADV_NO, @ADV_DATE, @PERIOD, @EMPL_CODE, @RECEIVED_BY, @PURPOSE, @APPROVED_BY, @APPROVED_DATE, @SUBMIT_BY, @SUBMIT_DATE, @VERIFIED_BY, @VERIFIED_DATE, @TXN_AMOUNT, @CONV_CODE, @VALUE1, @VALUE2, @VALUE3, @VALUE4, @VALUE5, @EXT_DESC1, @EXT_DESC2, @EXT_DESC3, @ADV_STATUS, @FLAG1, @FLAG2, @UPDATED_BY, @UPDATED)"
                ' The same parameter set serves insert and update, so a column added to either
                ' statement needs its parameter in AddParameters.
                AddParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                ' The statement leaves out ADV_STATUS, APPROVED_BY/DATE and VERIFIED_BY/DATE.
                ' Their parameters are added but unused, so update never changes those columns.
                cm.CommandText = "UPDATE velvatix_HR_ADVHDR SET ADV_DATE=@ADV_DATE, PERIOD=@PERIOD, EMPL_CODE=@EMPL_CODE, RECEIVED_BY=@RECEIVED_BY, PURPOSE=@PURPOSE, " & _
                    "SUBMIT_BY=@SUBMIT_BY, SUBMIT_DATE=@SUBMIT_DATE, TXN_AMOUNT=@TXN_AMOUNT, CONV_CODE=@CONV_CODE, VALUE1=@VALUE1, VALUE2=@VALUE2, VALUE3=@VALUE3, VALUE4=@VALUE4, VALUE5=@VALUE5, " & _
                    "EXT_DESC1=@EXT_DESC1, EXT_DESC2=@EXT_DESC2, EXT_DESC3=@EXT_DESC3, FLAG1=@FLAG1, FLAG2=@FLAG2, UPDATED_BY=@UPDATED_BY, UPDATED=@UPDATED WHERE DTB=@DTB AND ADV_NO=@ADV_NO"
                AddParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub AddParameters(ByVal cm As SqlClient.SqlCommand)
        With cm.Parameters
            .AddWithValue("@DTB", _DTB)
            ' Text values are trimmed on write. Fetch trims only trailing spaces, so leading
            ' spaces typed into a field do not survive a save.
            .AddWithValue("@ADV_NO", _advNo.Trim)
            .AddWithValue("@ADV_DATE", _advDate.DBValue)
            .AddWithValue("@PERIOD", _period.DBValue)
            .AddWithValue("@EMPL_CODE", _emplCode.Trim)
            .AddWithValue("@RECEIVED_BY", _receivedBy.Trim)
            .AddWithValue("@PURPOSE", _purpose.Trim)
            .AddWithValue("@APPROVED_BY", _approvedBy.Trim)
            .AddWithValue("@APPROVED_DATE", _approvedDate.DBValue)
            .AddWithValue("@SUBMIT_BY", _submitBy.Trim)
            .AddWithValue("@SUBMIT_DATE", _submitDate.DBValue)
            .AddWithValue("@VERIFIED_BY", _verifiedBy.Trim)
            .AddWithValue("@VERIFIED_DATE", _verifiedDate.DBValue)
            .AddWithValue("@TXN_AMOUNT", _txnAmount.Float)
            .AddWithValue("@CONV_CODE", _convCode.Trim)
            For i As Integer = 1 To 5
                .AddWithValue("@VALUE" & i, _value(i).Float)
            Next
            .AddWithValue("@EXT_DESC1", _extDesc1.Trim)
            .AddWithValue("@EXT_DESC2", _extDesc2.Trim)
            .AddWithValue("@EXT_DESC3", _extDesc3.Trim)
            .AddWithValue("@ADV_STATUS", _advStatus.Trim)
            .AddWithValue("@FLAG1", _flag1.Trim)
            .AddWithValue("@FLAG2", _flag2.Trim)
            ' Every insert and update stamps the current user and today's date, ignoring the
            ' loaded _updatedBy and _updated.
            .AddWithValue("@UPDATED_BY", Context.velvatixContext.CurrentUserCode)
            .AddWithValue("@UPDATED", Today.ToSunDate)
        End With
    End Sub

    ''' <summary>
    ''' Deletes only the header row matching this entity and the trimmed number.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "DELETE FROM velvatix_HR_ADVHDR WHERE DTB=@DTB AND ADV_NO=@ADV_NO"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                cm.Parameters.AddWithValue("@ADV_NO", _advNo.Trim)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
