Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Text
Imports Csla
Imports Csla.Data
Imports System.ComponentModel
Imports System.ArgumentException
Imports System.Text.RegularExpressions
Imports velvatix.BO.LA
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace LA

#Region " BK (editable root object) "

    ''' <summary>
    ''' BK (editable root object).<br/>
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class BK
        Inherits Csla.BusinessBase(Of BK)
        Implements Helper.IGenPartObject
#Region " Properties and Methods "

#Region "Properties"

        ''' <summary>
        ''' Database name.
        ''' </summary>
        ''' <remarks></remarks>
        Private _DTB As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _bankCode As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _bankSequence As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _lookup As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _updated As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _bank As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _branch As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _sortCode As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _accName As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _accNum As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _transLimit As Decimal

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _transRef As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _firstPayment As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _comments As String = String.Empty

        ''' <summary>
        ''' No comment supplied in DBMODEL.
        ''' </summary>
        ''' <remarks></remarks>
        Private _addressCode As String = String.Empty

        ''' <summary>
        ''' Part of the primary key for data binding. Together with BankSequence it forms the ID
        ''' "code:sequence".
        ''' </summary>
        <DataObjectField(True, False)> _
        Public ReadOnly Property BankCode() As String
            Get
                ' With True, CanReadProperty throws when the user may not read this property.
                CanReadProperty("BankCode", True)
                Return _bankCode
            End Get
        End Property

        <DataObjectField(True, False)> _
        Public ReadOnly Property BankSequence() As String
            Get
                CanReadProperty("BankSequence", True)
                Return _bankSequence
            End Get
        End Property

        Public Property Lookup() As String
            Get
                CanReadProperty("Lookup", True)
                Return _lookup
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Lookup", True)
                ' Nothing is stored as an empty string, so the fields never hold Nothing and the
                ' Equals and Trim calls on them cannot fail.
                If value Is Nothing Then value = String.Empty
                ' Assigning an equal value leaves the object clean. Only a real change marks it
                ' dirty and rechecks the rules for this property.
                If Not _lookup.Equals(value) Then
                    _lookup = value
                    PropertyHasChanged("Lookup")
                End If
            End Set
        End Property

        Public Property Updated() As String
            Get
                CanReadProperty("Updated", True)
                Return _updated
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Updated", True)
                If value Is Nothing Then value = String.Empty
                If Not _updated.Equals(value) Then
                    _updated = value
                    PropertyHasChanged("Updated")
                End If
            End Set
        End Property

        Public Property Bank() As String
            Get
                CanReadProperty("Bank", True)
                Return _bank
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Bank", True)
                If value Is Nothing Then value = String.Empty
                If Not _bank.Equals(value) Then
                    _bank = value
                    PropertyHasChanged("Bank")
                End If
            End Set
        End Property

        Public Property Branch() As String
            Get
                CanReadProperty("Branch", True)
                Return _branch
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Branch", True)
                If value Is Nothing Then value = String.Empty
                If Not _branch.Equals(value) Then
                    _branch = value
                    PropertyHasChanged("Branch")
                End If
            End Set
        End Property

        Public Property SortCode() As String
            Get
                CanReadProperty("SortCode", True)
                Return _sortCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("SortCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _sortCode.Equals(value) Then
                    _sortCode = value
                    PropertyHasChanged("SortCode")
                End If
            End Set
        End Property

        Public Property AccName() As String
            Get
                CanReadProperty("AccName", True)
                Return _accName
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AccName", True)
                If value Is Nothing Then value = String.Empty
                If Not _accName.Equals(value) Then
                    _accName = value
                    PropertyHasChanged("AccName")
                End If
            End Set
        End Property

        Public Property AccNum() As String
            Get
                CanReadProperty("AccNum", True)
                Return _accNum
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AccNum", True)
                If value Is Nothing Then value = String.Empty
                If Not _accNum.Equals(value) Then
                    _accNum = value
                    PropertyHasChanged("AccNum")
                End If
            End Set
        End Property

        Public Property TransLimit() As Decimal
            Get
                CanReadProperty("TransLimit", True)
                Return _transLimit
            End Get
            Set(ByVal value As Decimal)
                CanWriteProperty("TransLimit", True)
                If Not _transLimit.Equals(value) Then
                    _transLimit = value
                    PropertyHasChanged("TransLimit")
                End If
            End Set
        End Property

        Public Property TransRef() As String
            Get
                CanReadProperty("TransRef", True)
                Return _transRef
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TransRef", True)
                If value Is Nothing Then value = String.Empty
                If Not _transRef.Equals(value) Then
                    _transRef = value
                    PropertyHasChanged("TransRef")
                End If
            End Set
        End Property

        Public Property FirstPayment() As String
            Get
                CanReadProperty("FirstPayment", True)
                Return _firstPayment
            End Get
            Set(ByVal value As String)
                CanWriteProperty("FirstPayment", True)
                If value Is Nothing Then value = String.Empty
                If Not _firstPayment.Equals(value) Then
                    _firstPayment = value
                    PropertyHasChanged("FirstPayment")
                End If
            End Set
        End Property

        Public Property Comments() As String
            Get
                CanReadProperty("Comments", True)
                Return _comments
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Comments", True)
                If value Is Nothing Then value = String.Empty
                If Not _comments.Equals(value) Then
                    _comments = value
                    PropertyHasChanged("Comments")
                End If
            End Set
        End Property

        Public Property AddressCode() As String
            Get
                CanReadProperty("AddressCode", True)
                Return _addressCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AddressCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _addressCode.Equals(value) Then
                    _addressCode = value
                    PropertyHasChanged("AddressCode")
                End If
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Identity is "code:sequence". For example, code "B01" and sequence "2" give "B01:2", the
        ''' same form that NewBO, GetBO and CloneBO split.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}", _bankCode, _bankSequence)
        End Function

        ''' <summary>
        ''' Saving an unchanged object throws instead of doing nothing. An object with broken rules
        ''' throws before the data portal is reached.
        ''' </summary>
        Public Overloads Overrides Function Save() As BK
            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New Validation.ValidationException( _
                   String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("BK")))
            End If
            Return MyBase.Save()
        End Function

   

   
        ''' <summary>
        ''' Copies this object under a new key. MarkNew makes the copy new and dirty, so its Save
        ''' inserts rather than updates. The rules are rechecked against the new key.
        ''' </summary>
        Public Function CloneBK(ByVal bankCode As String, ByVal bankSequence As String) As BK
            ' Clone gives a separate object, so the key changes below leave this instance
            ' untouched.
            Dim Obj = MyBase.Clone

            Obj._bankCode = bankCode
            Obj._bankSequence = bankSequence

            Obj.MarkNew()

            Obj.ValidationRules.CheckRules()

            Return Obj

        End Function

#Region " Validation Rules "
        ''' <summary>
        ''' BankCode has no setter, so its rule can only be met by the key given at create, fetch or
        ''' clone.
        ''' </summary>
        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "BankCode")
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Bank")
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "AccName")
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "AccNum")

        End Sub
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            MyBase.AddBusinessRules()
        End Sub


#End Region


#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
            _DTB = velvatixContext.CurrentBECode()
        End Sub

        ''' <summary>
        ''' Creates an object with no key. Checking the rules at once marks the required fields as
        ''' broken, so it starts unsavable.
        ''' </summary>
        Public Shared Function BlankBK() As BK
            Dim obj As New BK
            obj.ValidationRules.CheckRules()
            Return obj
        End Function

        ''' <summary>
        ''' Factory method. Creates a new <see cref="BK" /> object, as a Criteria.
        ''' </summary>
        ''' <returns>A reference to the created <see cref="BK"/> object.</returns>
        ''' <remarks></remarks>
        Public Shared Function NewBK(ByVal bankCode As String, ByVal bankSequence As String) As BK
            ' DataPortal_Create is RunLocal. Only the key is set; the other fields keep their
            ' empty or zero defaults.
            Return DataPortal.Create(Of BK)(New Criteria(bankCode, bankSequence))
        End Function

        Public Shared Function NewBO(ByVal ID As String) As BK
            ' The pattern matches the text before the first colon, then the text after each colon.
            ' "B01:2" gives "B01" and "2". An ID with no colon gives an empty sequence, and text
            ' after a second colon is ignored. The parts are not trimmed here.
            Return NewBK(Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString, Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch().ToString)
        End Function

        ''' <summary>
        ''' Factory method. Loads a <see cref="BK" /> object, based on given parameters.
        ''' </summary>
        ''' <param name="bankCode">The BANK_CODE parameter of the TypeInfo to fetch.</param>
        ''' <param name="bankSequence">The BANK_SEQUENCE parameter of the TypeInfo to fetch.</param>
        ''' <returns>A reference to the fetched <see cref="BK" /> object.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetBK(ByVal bankCode As String, ByVal bankSequence As String) As BK
            Return (DataPortal.Fetch(Of BK)(New Criteria(bankCode, bankSequence)))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As BK
            ' Splits the ID the same way as NewBO.
            Return GetBK(Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString, Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch().ToString)
        End Function

        ''' <summary>
        ''' Factory method. Deletes a <see cref="BK" /> object, based on given parameters.
        ''' </summary>
        ''' <param name="bankCode">The BANK_CODE of the BK to delete.</param>
        ''' <param name="bankSequence">The BANK_SEQUENCE of the BK to delete.</param>
        ''' <remarks></remarks>
        Public Shared Sub DeleteBK(ByVal bankCode As String, ByVal bankSequence As String)
            ' Deletes by key directly, without loading the object first.
            DataPortal.Delete(New Criteria(bankCode, bankSequence))
        End Sub

#End Region

#Region " Constructor "

#End Region

#Region " Data Access Portal "

        ''' <summary>
        ''' Loads default values for the <see cref="BK" /> object properties/fields.
        ''' </summary>
        ''' <remarks></remarks>
        <RunLocal()> Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _bankCode = criteria.BankCode
            _bankSequence = criteria.BankSequence
            ' Checked after the key is set, so BankCode's rule sees the given value.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Loads a <see cref="BK"/> object from the database, based on given parameters.
        ''' </summary>
        ''' <param name="criteria">The BANK_CODE value of the TypeInfo to fetch.</param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            ' Each operation opens its own connection and closes it when done.
            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                ExecuteFetch(cn, criteria)
            End Using
        End Sub

        ''' <summary>
        ''' Loads a <see cref="BK" /> object from the database, based on given criteria.
        ''' </summary>
        ''' <param name="cn">The open connection.</param>
        ''' <param name="criteria">The BANK_CODE value of the TypeInfo to fetch.</param>
        ''' <remarks></remarks>
        Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)

            Using cm As SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_BK_Select"
                ' @SUN_DB is the entity that was current when this instance was constructed.
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@BANK_CODE", criteria.BankCode)
                cm.Parameters.AddWithValue("@BANK_SEQUENCE", criteria.BankSequence)
                ' SafeDataReader returns empty strings and zero for null columns, so the Trim
                ' calls in FetchObject never meet Nothing.
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    FetchObject(dr)
                End Using
                ' Rechecked after loading so the broken rules reflect the stored values.
                Me.ValidationRules.CheckRules()

            End Using
        End Sub

        ''' <summary>
        ''' Loads a <see cref="BK" /> object from a given DataReader.
        ''' </summary>
        ''' <param name="dr">The DataReader to use.</param>
        ''' <remarks></remarks>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            ' Load Object
            dr.Read()

            ' Only the first row is read; if the procedure returns no row, these reads throw.
            ' Values are trimmed, so the keys match the trimmed keys sent back on save.
            _bankCode = dr.GetString("BANK_CODE").Trim()
            _bankSequence = dr.GetString("BANK_SEQUENCE").Trim()
            _lookup = dr.GetString("LOOKUP").Trim()
            _updated = dr.GetString("UPDATED").Trim()
            _bank = dr.GetString("BANK").Trim()
            _branch = dr.GetString("BRANCH").Trim()
            _sortCode = dr.GetString("SORT_CODE").Trim()
            _accName = dr.GetString("ACC_NAME").Trim()
            _accNum = dr.GetString("ACC_NUM").Trim()
            _transLimit = dr.GetDecimal("TRANS_LIMIT")
            _transRef = dr.GetString("TRANS_REF").Trim()
            _firstPayment = dr.GetString("FIRST_PAYMENT").Trim()
            _comments = dr.GetString("COMMENTS").Trim()
            _addressCode = dr.GetString("ADDRESS_CODE").Trim()


        End Sub

        ''' <summary>
        ''' Inserts a new <see cref="BK" /> object into the database.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DataPortal_Insert()

            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                ExecuteInsert(cn)
            End Using

        End Sub

        ''' <summary>
        ''' Inserts a new <see cref="BK" /> object into the database.
        ''' </summary>
        ''' <param name="cn">The open connection.</param>
        ''' <remarks></remarks>
        Private Sub ExecuteInsert(ByVal cn As SqlConnection)

            Using cm As SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                ' Insert and update call the same procedure with the same parameters.
                cm.CommandText = "velvatix_BK_InsertUpdate"
                AddInsertParameters(cm)
                ' Do the Insert
                cm.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' Helper routine to create the remaining insert parameters.
        ''' </summary>
        ''' <param name="cm">The SqlCommand to use.</param>
        ''' <remarks></remarks>
        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            ' Don't do extra reads to refresh.  INSERTS create only ONE object
            ' Since we are creating the PK, we're expecting it.  
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            ' Only the keys are trimmed, since keys given to NewBK or CloneBK may carry spaces.
            ' The other fields are sent unchanged.
            cm.Parameters.AddWithValue("@BANK_CODE", _bankCode.Trim())
            cm.Parameters.AddWithValue("@BANK_SEQUENCE", _bankSequence.Trim())
            cm.Parameters.AddWithValue("@LOOKUP", _lookup)
            cm.Parameters.AddWithValue("@UPDATED", _updated)
            cm.Parameters.AddWithValue("@BANK", _bank)
            cm.Parameters.AddWithValue("@BRANCH", _branch)
            cm.Parameters.AddWithValue("@SORT_CODE", _sortCode)
            cm.Parameters.AddWithValue("@ACC_NAME", _accName)
            cm.Parameters.AddWithValue("@ACC_NUM", _accNum)
            cm.Parameters.AddWithValue("@TRANS_LIMIT", _transLimit)
            cm.Parameters.AddWithValue("@TRANS_REF", _transRef)
            cm.Parameters.AddWithValue("@FIRST_PAYMENT", _firstPayment)
            cm.Parameters.AddWithValue("@COMMENTS", _comments)
            cm.Parameters.AddWithValue("@ADDRESS_CODE", _addressCode)

        End Sub

        ''' <summary>
        ''' Updates in the database all changes made to the <see cref="BK" /> object.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DataPortal_Update()

            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                ' Save already refuses clean objects. A clean object that reaches here opens a
                ' connection and writes nothing.
                If IsDirty Then
                    ExecuteUpdate(cn)
                End If
            End Using

        End Sub

        ''' <summary>
        ''' Updates in the database all changes made to the <see cref="BK" /> object.
        ''' </summary>
        ''' <param name="cn">The open connection.</param>
        ''' <remarks></remarks>
        Private Sub ExecuteUpdate(ByVal cn As SqlConnection)

            Using cm As SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_BK_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' Self deletes the <see cref="BK" /> object.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' Deletes by the key this object currently holds.
            DataPortal_Delete(New Criteria(_bankCode, _bankSequence))
        End Sub

        ''' <summary>
        ''' Deletes the <see cref="BK" /> object from database.
        ''' </summary>
        ''' <param name="criteria">The delete criteria.</param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)

            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                ExecuteDelete(cn, criteria)
            End Using

        End Sub

        ''' <summary>
        ''' Deletes the <see cref="BK" /> object from database.
        ''' </summary>
        ''' <param name="cn">The open connection.</param>
        ''' <param name="criteria">The delete criteria.</param>
        ''' <remarks></remarks>
        Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)

            Using cm As SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_BK_Delete"
                ' For DeleteBK the data portal builds a fresh instance, so @SUN_DB is the entity
                ' current at that moment.
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@BANK_CODE", criteria.BankCode)
                cm.Parameters.AddWithValue("@BANK_SEQUENCE", criteria.BankSequence)
                cm.ExecuteNonQuery()

            End Using

        End Sub

#Region " Criteria "

        ''' <summary>
        ''' Criteria for <see cref="BK" /> business object.
        ''' </summary>
        ''' <remarks></remarks>
        <Serializable()> _
        Private Class Criteria

            ''' <summary>
            ''' No comment supplied in DBMODEL.
            ''' </summary>
            ''' <remarks></remarks>
            Public BankCode As String

            ''' <summary>
            ''' No comment supplied in DBMODEL.
            ''' </summary>
            ''' <remarks></remarks>
            Public BankSequence As String

            ''' <summary>
            ''' Default constructor.
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub New(ByVal bankCode As String, ByVal bankSequence As String)
                Me.BankCode = bankCode
                Me.BankSequence = bankSequence
            End Sub

        End Class

#End Region

#End Region

#Region " Object To User Interface Methods "


#End Region

#Region " Shared Query Methods "

        Public Shared Function Exists(ByVal bankCode As String, ByVal bankSequence As String) As Boolean
            ' Joins the key in the same "code:sequence" form as GetIdValue.
            Return Exists(String.Format("{0}:{1}", bankCode, bankSequence))
        End Function

        Public Shared Function Exists(ByVal ID As String) As Boolean
            Return (BKInfoList.ContainsCode(ID))
        End Function
#End Region
#Region "IGenPartObject implementation"
        Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
            ' With no colon there is only one match, so Res(1) throws. Unlike NewBO and GetBO, the
            ' parts are trimmed here.
            Dim Res = System.Text.RegularExpressions.Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim bankcode = Res(0).Value.Trim
            Dim banksequence = Res(1).Value.Trim
            Return CloneBK(bankcode, banksequence)
        End Function

        ''' <summary>
        ''' Ignores this instance and loads a fresh object through the shared GetBO.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        Private Function GetBONew1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
            Return getBO1(id)
        End Function
        Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
            Return Helper.Action.StandardReferenceCommands()
        End Function

        Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
            ' Returns the namespace-qualified type name.
            Return Me.GetType.ToString
        End Function

        Public Function myName() As String Implements Helper.IGenPartObject.myName
            Return "BK"
        End Function

        Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
            Return LA.BKInfoList.GetBKInfoList
        End Function

 


#End Region
    End Class

#End Region

End Namespace
