' Defines an editable currency-conversion record (DC) and a read-only counterpart (DCInfo). Both
' are identified by four key parts, code, conversion date, from-account and to-account, joined
' with colons as in "code:date:from:to". DC moves through the CSLA data portal: its factory
' methods build a Criteria, and the DataPortal_ methods call the velvatix_DC_Select,
' velvatix_DC_InsertUpdate and velvatix_DC_Delete stored procedures. Save clears the DCInfoList
' cache before saving. DCInfo is built from one data reader row and uses its stored operator to
' convert between other, base and reporting amounts. One colon-splitting regex turns composite ID
' strings back into their four parts wherever they are parsed.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports System.Text.RegularExpressions

Namespace LA

    <Serializable()> _
    Partial Public Class DC
        Inherits Csla.BusinessBase(Of DC)
        Implements IGenPartObject
#Region " Business Methods "

        Private _DTB As String
        ''' <summary>
        ''' Database name
        ''' </summary>

#Region " Properties "

        '****** Main Parameters ******
        Private _code As String
        ''' <summary>
        ''' Together with _code, these key fields have no public setters. Only DataPortal_Create,
        ''' FetchObject and CloneDC assign them, and GetIdValue joins them into the object's
        ''' identity.
        ''' </summary>
        Private _convDate As SmartDate
        Private _fromAcct As String
        Private _toAcct As String

        '****** Properties ******
        Private _lookup As String = String.Empty
        ''' <summary>
        ''' Loaded from the UPDATED column but never sent on save. AddInsertParameters writes a
        ''' value derived from Today instead.
        ''' </summary>
        Private _updated As SmartDate
        Private _name As String = String.Empty
        Private _operator As String = String.Empty
        Private _rate As Decimal
        Private _decPlaces As String = String.Empty
        Private _netAcctReal As String = String.Empty
        Private _lossAcctReal As String = String.Empty
        Private _gainAcctReal As String = String.Empty
        Private _euroRate As Decimal

        ''' <summary>
        ''' The key properties are read-only and marked as primary-key, non-identity data fields for
        ''' data binding. Giving a record a different key goes through CloneDC, not through these
        ''' properties.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property Code() As String
            Get
                Code = _code
            End Get
        End Property

        ''' <summary>
        ''' Exposed as the SmartDate text, the same text that GetIdValue puts into the composite
        ''' key.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ConvDate() As String
            Get
                'in fact the string  yyyymmdd = 4+2+2 = 8
                Return _convDate.Text
            End Get
        End Property

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property FromAcct() As String
            Get
                FromAcct = _fromAcct
            End Get
        End Property

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ToAcct() As String
            Get
                ToAcct = _toAcct
            End Get
        End Property

        Public Property Lookup() As String
            Get
                Lookup = _lookup
            End Get
            Set(ByVal Value As String)
                ' Nothing becomes an empty string, so the field never holds Nothing and the Equals
                ' call cannot fail. PropertyHasChanged runs only on a real change, which marks the
                ' object dirty and rechecks the rules for this property. The other string setters
                ' follow the same pattern.
                If Value Is Nothing Then Value = String.Empty
                If Not _lookup.Equals(Value) Then
                    _lookup = Value
                    PropertyHasChanged("Lookup")
                End If
            End Set
        End Property
        Public Property Updated() As String
            Get
                Return _updated.Text
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                ' The comparison and the assignment both go through the SmartDate Text, so the
                ' string is parsed into the date rather than stored as typed.
                If Not _updated.Text.Equals(Value) Then
                    _updated.Text = Value
                    PropertyHasChanged("Updated")
                End If
            End Set
        End Property
        Public Property Name() As String
            Get
                Name = _name
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                If Not _name.Equals(Value) Then
                    _name = Value
                    PropertyHasChanged("Name")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Bracketed because Operator is a VB keyword. The shared rule accepts only a single "*" or
        ''' "/", and DCInfo uses this value to choose between multiplying and dividing.
        ''' </summary>
        Public Property [Operator]() As String
            Get
                [Operator] = _operator
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                If Not _operator.Equals(Value) Then
                    _operator = Value
                    PropertyHasChanged("Operator")
                End If
            End Set
        End Property

        Public Property Rate() As Decimal
            Get
                Return _rate
            End Get
            Set(ByVal Value As Decimal)
                ' Decimal.Equals compares values, so setting 1.00 over 1.0 is not a change and
                ' does not mark the object dirty.
                If Not _rate.Equals(Value) Then
                    _rate = Value
                    PropertyHasChanged("Rate")
                End If
            End Set
        End Property

        Public Property DecPlaces() As String
            Get
                DecPlaces = _decPlaces
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                If Not _decPlaces.Equals(Value) Then
                    _decPlaces = Value
                    PropertyHasChanged("DecPlaces")
                End If
            End Set
        End Property

        Public Property NetAcctReal() As String
            Get
                NetAcctReal = _netAcctReal
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                If Not _netAcctReal.Equals(Value) Then
                    _netAcctReal = Value
                    PropertyHasChanged("NetAcctReal")
                End If
            End Set
        End Property

        Public Property LossAcctReal() As String
            Get
                LossAcctReal = _lossAcctReal
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                If Not _lossAcctReal.Equals(Value) Then
                    _lossAcctReal = Value
                    PropertyHasChanged("LossAcctReal")
                End If
            End Set
        End Property

        Public Property GainAcctReal() As String
            Get
                GainAcctReal = _gainAcctReal
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                If Not _gainAcctReal.Equals(Value) Then
                    _gainAcctReal = Value
                    PropertyHasChanged("GainAcctReal")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Saved and loaded by this class, but DCInfo does not read the EURO_RATE column.
        ''' </summary>
        Public Property EuroRate() As Decimal
            Get
                Return _euroRate
            End Get
            Set(ByVal Value As Decimal)
                If Not _euroRate.Equals(Value) Then
                    _euroRate = Value
                    PropertyHasChanged("EuroRate")
                End If
            End Set
        End Property
#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Joins the key with colons. For example, code EUR, date text D and accounts A1 and B2
        ''' give "EUR:D:A1:B2". NewBO, GetBO, CloneBO and DCInfo.CompareTo split strings of this
        ''' shape back into four parts, so a colon inside any part shifts every part after it.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}:{2}:{3}", _code, _convDate.Text, _fromAcct, _toAcct)
        End Function


        ''' <summary>
        ''' Registered per instance rather than shared by the type. The check on Code is delegated
        ''' to CNInfoList.ContainsCode.
        ''' </summary>
        Private Sub AddCustomRules()
            'Code must not exist in CNInfoList use the specialized function to check.
            ValidationRules.AddInstanceRule(AddressOf CNInfoList.ContainsCode, "Code")
        End Sub


        ''' <summary>
        ''' CSLA calls this once per object. It adds the custom Code rule first, then calls the base
        ''' AddBusinessRules.
        ''' </summary>
        Protected Overrides Sub AddInstanceBusinessRules()
            AddCustomRules()
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' Code is required and at most five characters. Operator is required, and its regex
        ''' accepts exactly one character, "*" or "/", so "**" or "/ " with a trailing space are
        ''' broken.
        ''' </summary>
        Private Sub AddSharedCommonRules()

            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Code")
            ValidationRules.AddRule(AddressOf CommonRules.StringMaxLength, New CommonRules.MaxLengthRuleArgs("Code", 5))
            ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "Operator")
            ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("Operator", "^[\*\/]$"))
        End Sub

        ''' <summary>
        ''' Adds the shared common rules before handing on to the base class.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            AddSharedCommonRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Uses the default constructor directly, bypassing the data portal. DataPortal_Create does
        ''' not run, the key fields stay unset and no rules are checked here.
        ''' </summary>
        Public Shared Function BlankDC() As DC
            Return New DC()
        End Function

        ''' <summary>
        ''' DataPortal.Create routes to DataPortal_Create below. Because that method is RunLocal, it
        ''' runs in the caller's process and touches no database.
        ''' </summary>
        Public Shared Function NewDC( _
            ByVal code As String, ByVal convDate As String, _
            ByVal fromAcct As String, ByVal toAcct As String) As DC

            Return DataPortal.Create(Of DC)(New Criteria(code, _
                convDate, fromAcct, toAcct))
        End Function

        ''' <summary>
        ''' Splits an ID in GetIdValue form. The regex matches from the start of the string up to
        ''' the first colon, then each run that follows a colon. "EUR:D:A1:B2" gives EUR, D, A1 and
        ''' B2, and "EUR::A1:B2" gives an empty date. A missing trailing part comes back as an empty
        ''' string, since NextMatch past the last match yields an empty match. Text after a fourth
        ''' colon is ignored, and parts are not trimmed, unlike CloneBO.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As DC
            '7.11.11
            Dim code As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
            Dim convDate As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
            Dim fromAcct As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.ToString
            Dim toAcct As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.NextMatch.ToString
            Return NewDC(code, convDate, fromAcct, toAcct)
        End Function

        ''' <summary>
        ''' DataPortal.Fetch ends in DataPortal_Fetch, which reads the row through
        ''' velvatix_DC_Select.
        ''' </summary>
        Public Shared Function GetDC( _
            ByVal code As String, ByVal convDate As String, _
            ByVal fromAcct As String, ByVal toAcct As String) As DC

            Return DataPortal.Fetch(Of DC)(New Criteria(code, _
                convDate, fromAcct, toAcct))
        End Function

        ''' <summary>
        ''' Uses the same splitting as NewBO, but loads the existing record instead of creating a
        ''' new one.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As DC
            '7.11.11
            Dim code As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
            Dim convDate As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
            Dim fromAcct As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.ToString
            Dim toAcct As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.NextMatch.ToString
            Return GetDC(code, convDate, fromAcct, toAcct)
        End Function

        ''' <summary>
        ''' Deletes by key without loading the object. DataPortal.Delete routes to
        ''' DataPortal_Delete.
        ''' </summary>
        Public Shared Sub DeleteDC(ByVal code As String, ByVal convDate As String, _
            ByVal fromAcct As String, ByVal toAcct As String)

            DataPortal.Delete(New Criteria(code, convDate, fromAcct, toAcct))
        End Sub

        Public Overloads Overrides Function Save() As DC
            ' Callers get a ValidationException, with a message from ResStr, both for an unchanged
            ' object and for one that IsSavable rejects. They must check IsDirty and validity
            ' first or catch the exception.
            If Not IsDirty() Then
                Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
            End If
            If Not IsSavable Then
                Throw New Csla.Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("DC")))
            End If

            ' The shared list cache is cleared before the base save, so the next DCInfoList read
            ' reloads from the database. The cache is cleared even if the save that follows
            ' throws.
            DCInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Clones the current <see cref="DC"/>, sets the new key values
        ''' and marks the clone as new, in prep for immediate
        ''' insert into the database.
        ''' </summary>
        ''' <returns>
        ''' The newly cloned <see cref="DC"/> ready to be inserted as new object.
        ''' </returns>
        Public Function CloneDC( _
            ByVal Code As String, ByVal ConvDate As String, _
            ByVal frAC As String, ByVal toAc As String) As DC
            ' The base Clone copies every field, so only the four key fields need setting. MarkNew
            ' makes the next Save insert instead of update, and CheckRules validates the new Code
            ' against the instance rule right away.
            Dim cln As DC = MyBase.Clone()
            cln._code = Code
            cln._convDate.Text = ConvDate
            cln._fromAcct = frAC
            cln._toAcct = toAc

            'mark new
            cln.MarkNew()

            'do business rules now
            cln.ValidationRules.CheckRules()

            Return cln
        End Function


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Serializable so it can cross the data portal. The date string is parsed into a SmartDate
        ''' in the constructor, so the stored procedures receive its DBValue rather than raw text.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public Code As String
            Public ConvDate As SmartDate = New SmartDate
            Public FromAcct As String
            Public ToAcct As String
            Public Sub New( _
                ByVal code As String, ByVal convDate As String, _
                ByVal fromAcct As String, ByVal toAcct As String)
                Me.Code = code
                Me.ConvDate.Text = convDate
                Me.FromAcct = fromAcct
                Me.ToAcct = toAcct
            End Sub
        End Class

        ''' <summary>
        ''' Copies only the key from the criteria, then checks every rule once. A brand-new object
        ''' therefore already reports an empty Operator as broken before any input.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)

            _code = criteria.Code
            _convDate = criteria.ConvDate
            _fromAcct = criteria.FromAcct
            _toAcct = criteria.ToAcct


            ValidationRules.CheckRules()

        End Sub
        ''' <summary>
        ''' Opens its own connection from LanletecConnection. The Using block closes it even if the
        ''' read throws.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using cn As New SqlConnection(LanletecConnection)
                cn.Open()
                ExecuteFetch(cn, criteria)
            End Using

        End Sub
        Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
            Dim dr As SafeDataReader
            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_DC_Select"
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@CODE", criteria.Code)
                cm.Parameters.AddWithValue("@CONV_DATE", criteria.ConvDate.DBValue)
                cm.Parameters.AddWithValue("@FROM_ACCT", criteria.FromAcct)
                cm.Parameters.AddWithValue("@TO_ACCT", criteria.ToAcct)
                ' Wrapping the reader in SafeDataReader makes NULL columns come back as default
                ' values instead of DBNull.
                dr = New SafeDataReader(cm.ExecuteReader)
                Try
                    FetchObject(dr)
                    'load validation rules (and other metastate) after 
                    'all object fields are initialized
                    ValidationRules.CheckRules()

                    FetchChildren(dr)
                Finally
                    If Not dr Is Nothing Then dr.Dispose()
                End Try
            End Using

        End Sub
        ''' <summary>
        ''' Advances to the first result row and reads only that row.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            dr.Read()
            _code = dr.GetString("CODE").Trim
            ' CONV_DATE is an integer column. It is converted to a string and parsed through
            ' SmartDate.Text.
            _convDate.Text = dr.GetInt32("CONV_DATE")
            _fromAcct = dr.GetString("FROM_ACCT").Trim
            _toAcct = dr.GetString("TO_ACCT").Trim

            ' Every string column except UPDATED is trimmed. LOOKUP, UPDATED, DEC_PLACES and
            ' EURO_RATE are loaded only here, because DCInfo.FetchObject skips them.
            _lookup = dr.GetString("LOOKUP").Trim
            _updated.Text = dr.GetString("UPDATED")
            _name = dr.GetString("NAME").Trim
            _operator = dr.GetString("OPERATOR").Trim
            _rate = dr.GetDecimal("RATE")
            _decPlaces = dr.GetString("DEC_PLACES").Trim
            _netAcctReal = dr.GetString("NET_ACCT_REAL").Trim
            _lossAcctReal = dr.GetString("LOSS_ACCT_REAL").Trim
            _gainAcctReal = dr.GetString("GAIN_ACCT_REAL").Trim
            _euroRate = dr.GetDecimal("EURO_RATE")
        End Sub
        ''' <summary>
        ''' Called after rules are checked, and does nothing because the record has no children.
        ''' </summary>
        Private Sub FetchChildren(ByVal dr As SafeDataReader)
            'as this is a simple object, there are not child objects to Fetch
        End Sub

        ''' <summary>
        ''' Insert and update call the same velvatix_DC_InsertUpdate procedure with the same
        ''' parameters. Only the connection handling differs: insert opens a new SqlConnection,
        ''' update goes through ConnectionManager.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using cn As New SqlConnection(LanletecConnection)
                cn.Open()
                ExecuteInsert(cn)
            End Using
        End Sub
        Private Sub ExecuteInsert(ByVal cn As SqlConnection)
            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_DC_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlCommand)
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@CODE", _code)
            cm.Parameters.AddWithValue("@CONV_DATE", _convDate.DBValue)
            cm.Parameters.AddWithValue("@FROM_ACCT", _fromAcct)
            cm.Parameters.AddWithValue("@TO_ACCT", _toAcct)

            cm.Parameters.AddWithValue("@LOOKUP", _lookup)
            ' @UPDATED comes from Today through ToSunDate, not from the Updated property, so a
            ' value set through Updated is not written.
            cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            cm.Parameters.AddWithValue("@NAME", _name)
            cm.Parameters.AddWithValue("@OPERATOR", _operator)
            cm.Parameters.AddWithValue("@RATE", _rate)
            cm.Parameters.AddWithValue("@DEC_PLACES", _decPlaces)
            cm.Parameters.AddWithValue("@NET_ACCT_REAL", _netAcctReal)
            cm.Parameters.AddWithValue("@LOSS_ACCT_REAL", _lossAcctReal)
            cm.Parameters.AddWithValue("@GAIN_ACCT_REAL", _gainAcctReal)
            cm.Parameters.AddWithValue("@EURO_RATE", _euroRate)
        End Sub

        ''' <summary>
        ''' Gets its connection from ConnectionManager.GetManager and calls the procedure only when
        ''' the object is dirty. Save has already refused objects that are not dirty.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()

            Using cm As ConnectionManager = ConnectionManager.GetManager
                With cm
                    Using cn = .Connection
                        If MyBase.IsDirty Then
                            ExecuteUpdate(cn)
                        End If
                    End Using
                End With
            End Using

        End Sub

        Private Sub ExecuteUpdate(ByVal cn As SqlConnection)

            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_DC_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Rebuilds a Criteria from the current key, passing the date back through its text.
        ''' Self-delete and DeleteDC therefore end in the same DataPortal_Delete.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_code, _convDate.Text, _
                _fromAcct, _toAcct))
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cm As ConnectionManager = ConnectionManager.GetManager
                With cm
                    Using cn = .Connection
                        ExecuteDelete(cn, criteria)
                    End Using
                End With
            End Using
        End Sub
        Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)
            Using cm As SqlCommand = cn.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_DC_Delete"
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@CODE", criteria.Code)
                cm.Parameters.AddWithValue("@CONV_DATE", criteria.ConvDate.DBValue)
                cm.Parameters.AddWithValue("@FROM_ACCT", criteria.FromAcct)
                cm.Parameters.AddWithValue("@TO_ACCT", criteria.ToAcct)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        'check if specific object exists
        Public Shared Function Exists(ByVal code As String, ByVal convDate As String, _
            ByVal fromAcct As String, ByVal toAcct As String) As Boolean
            ' Joins the four parts in GetIdValue form and checks the result through the ID
            ' overload. The date string is used exactly as passed, without going through
            ' SmartDate.
            Return Exists(String.Format("{0}:{1}:{2}:{3}", code, convDate, fromAcct, toAcct))
        End Function


#End Region

#End Region

#Region " Common "

        ''' <summary>
        ''' Overloaded to facilitate the Parts functionality
        ''' </summary>
        ''' <param name ="newId">The new id</param>

        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' Uses Regex.Matches and indexes the first four matches, trimming each one. An ID with
            ' fewer than four colon-separated parts makes matches(3) throw
            ' ArgumentOutOfRangeException, whereas NewBO and GetBO get empty strings in that case.
            Dim matches As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim _code As String = matches(0).Value.Trim
            Dim _convDate As String = matches(1).Value.Trim
            Dim _frAc As String = matches(2).Value.Trim
            Dim _toAc As String = matches(3).Value.Trim
            ' The clone keeps all non-key fields of this object and is marked new, ready to be
            ' inserted under newId.
            Return CloneDC(_code, _convDate, _frAc, _toAc)
        End Function

        'check if current object exists
        Public Shared Function Exists(ByVal ID As String) As Boolean
            ' Only the Boolean from DCInfoList.ContainsCode is returned; the local dc is not used
            ' afterwards.
            Dim dc As DCInfo = Nothing
            Return DCInfoList.ContainsCode(ID, dc)
        End Function


        '++++++++++  IGenPartObject Implementation  +++++++++++++++++++
        '++++++++++  DO NOT DELETE OR MODIFY ANY CODE BELOW THIS LINE +++++++++
        Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            ' Interface entry for loading by composite ID. It delegates to the shared GetBO.
            Return GetBO(id)
        End Function

        Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return velvatix.Helper.Action.StandardReferenceCommands()
        End Function

        Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            ' Returns the namespace-qualified runtime type name.
            Return Me.GetType.ToString
        End Function

        Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return "DC"
        End Function

        ''' <summary>
        ''' Supplies the read-only DCInfo list as the query source for the interface.
        ''' </summary>
        Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return DCInfoList.GetDCInfoList()
        End Function
        '++++++++++  IGenPartObject Implementation  +++++++++++++++++++
        '++++++++++  DO NOT DELETE OR MODIFY ANY CODE ABOVE THIS LINE +++++++++
#End Region

    End Class

    ''' <summary>
    ''' Read-only row used for lookups and currency conversion. Both constructors are private, so
    ''' instances come only from EmptyDCInfo or GetDCInfo.
    ''' </summary>
    <Serializable()> _
    Public Class DCInfo
        Inherits ReadOnlyBase(Of DCInfo)
        Implements ICurrencyConverter
        Implements IInfo
        Implements IComparable

#Region "Properties"

        '****** Main Parameters ******
        Private _code As String = String.Empty
        ''' <summary>
        ''' All fields start as empty strings, an empty SmartDate or zero, so EmptyDCInfo returns
        ''' usable defaults.
        ''' </summary>
        Private _convDate As SmartDate = New SmartDate
        Private _fromAcct As String = String.Empty
        Private _toAcct As String = String.Empty

        '****** Properties ******
        Private _name As String = String.Empty
        Private _operator As String = String.Empty
        Private _rate As Decimal = 0
        Private _euroRate As Decimal = 0
        Private _netAcctReal As String = String.Empty
        Private _lossAcctReal As String = String.Empty
        Private _gainAcctReal As String = String.Empty

        ''' <summary>
        ''' Also serves as IInfo.Code, so lookups through the interface see the currency code part
        ''' of the key.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _code
            End Get
        End Property
        ''' <summary>
        ''' Unlike DC.ConvDate, this returns the SmartDate itself rather than its text.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ConvDate() As SmartDate
            Get
                Return _convDate
            End Get
        End Property

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property FromAcct() As String
            Get
                Return _fromAcct
            End Get
        End Property

        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property ToAcct() As String
            Get
                Return _toAcct
            End Get
        End Property

#End Region

#Region "Properties that implement  IInfo "
        ''' <summary>
        ''' The IInfo lookup text here is the conversion date formatted as a four-digit year, month
        ''' and day joined by hyphens, not a stored lookup column.
        ''' </summary>
        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _convDate.ToString("yyyy-MM-dd")
            End Get
        End Property

        ''' <summary>
        ''' The description shown through IInfo is the stored NAME column.
        ''' </summary>
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _name
            End Get
        End Property
#End Region

#Region "Properties that are used by ICurrencyConverter interface"
        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property [Operator]() As String
            Get
                Return _operator
            End Get
        End Property

        Public ReadOnly Property Rate() As Decimal
            Get
                Return _rate
            End Get
        End Property
        Public ReadOnly Property NetAcctReal() As String
            Get
                Return _netAcctReal
            End Get
        End Property
        Public ReadOnly Property LossAcctReal() As String
            Get
                Return _lossAcctReal
            End Get
        End Property
        Public ReadOnly Property GainAcctReal() As String
            Get
                Return _gainAcctReal
            End Get
        End Property
#End Region

#Region "Methods that implement  IInfo  "
        ''' <summary>
        ''' Uses the same colon-joined form as DC.GetIdValue, so both classes produce identical keys
        ''' for the same row.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0}:{1}:{2}:{3}", _code, _convDate.Text, _fromAcct, _toAcct)
        End Function

        ''' <summary>
        ''' Compares this row with a key string in GetIdValue form. Order is by code, then date,
        ''' then from account, then to account, and the first part that differs decides. For
        ''' example, this row EUR:D:A1:B2 against "EUR:D:A1:C3" ties on code, date and from account,
        ''' and B2 &lt; C3 gives -1. Strings are compared with VB operators, which follow the Option
        ''' Compare setting. The date part is given to SmartDate.CompareTo as a string, and only a
        ''' result of exactly 1 or -1 decides there.
        ''' </summary>
        Public Function CompareTo(ByVal key As Object) As Integer _
            Implements IComparable.CompareTo
            'key ave form Docmove is of type string composite
            Dim sKey As String = key.ToString
            ' These locals reuse the field names, so the comparisons below need Me. to reach the
            ' fields.
            Dim _code As String = Regex.Match(sKey, "(?<=[\:])[^\:]*|^[^\:]*").ToString
            Dim _convDate As String = Regex.Match(sKey, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
            Dim _fromAcct As String = Regex.Match(sKey, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.ToString
            Dim _toAcct As String = Regex.Match(sKey, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.NextMatch.NextMatch.ToString
            'Proj. Code
            If Me._code < _code Then
                Return -1
            ElseIf Me._code > _code Then
                Return 1
            End If
            ' RowConvDate
            If Me._convDate.CompareTo(_convDate) = 1 Then
                Return 1
            ElseIf Me._convDate.CompareTo(_convDate) = -1 Then
                Return -1
            End If
            ' FromAcct
            If Me._fromAcct < _fromAcct Then
                Return -1
            ElseIf Me._fromAcct > _fromAcct Then
                Return 1
            End If

            'ToAcct
            If Me._toAcct < _toAcct Then
                Return -1
            ElseIf Me._toAcct > _toAcct Then
                Return 1
                'same record
            Else
                Return 0
            End If
        End Function

#End Region

#Region " Methods that implement ICurrencyConverter  interface "
        ''' <summary>
        ''' Returns Operator
        ''' </summary>
        Public Function ConvOperator() As String Implements ICurrencyConverter.ConvOperator
            ' Returns the stored operator unchanged, "*" or "/" for rows that passed DC's rule.
            Return _operator
        End Function
        ''' <summary>
        ''' Converts from other currency to base 
        ''' </summary>
        ''' <param name ="otherAmount">The amount in other currency</param>
        ''' <param name ="spotRate">the rate for the specific date we are converting</param>

        Public Function Convert2BaseAmount(ByVal otherAmount As Decimal, ByVal spotRate As Decimal) _
                                                As Decimal _
                                                Implements ICurrencyConverter.Convert2BaseAmount
            ' With "*" the other amount is multiplied by the spot rate; with "/" it is divided.
            ' For example, 100 at spot 1.5 gives RoundBA(150) under "*", and 100 at spot 2 gives
            ' RoundBA(50) under "/". A zero rate under "/" returns Nothing, which is 0 for
            ' Decimal. Any other operator falls out of the Select, and the function also yields 0.
            Dim operatorField As String = _operator
            'Should also catch possible devision by zero
            Select Case operatorField
                Case "*"
                    Return RoundBA(otherAmount * spotRate)
                Case "/"
                    ' do not make 'zero devision'
                    If spotRate <> 0 Then Return RoundBA(otherAmount / spotRate)
                    'undefined
                    Return Nothing
            End Select

        End Function

        '=========================================================
        '06.05.11
        'new function covert FC: Amount to Conv. Rate

        ''' <summary>
        ''' Converts from other currency to reporting
        ''' </summary>
        ''' <param name ="otherAmount">The amount in other currency</param>
        ''' <param name ="spotRate">the rate for the specific date we are converting</param>

        Public Function Convert2ReportAmount(ByVal otherAmount As Decimal, _
                                                ByVal spotRate As Decimal) As Decimal _
                                                Implements ICurrencyConverter.Convert2ReportAmount

            ' Same operator handling as Convert2BaseAmount, but rounded with RoundRA. A zero rate
            ' under "/" and an unknown operator both give 0.
            Dim operatorField As String = _operator
            Select Case operatorField
                Case "*"
                    Return RoundRA(otherAmount * spotRate)
                Case "/"
                    ' do not make 'zero devision'
                    If spotRate <> 0 Then Return RoundRA(otherAmount / spotRate)
                    'undefined
                    Return Nothing
            End Select

        End Function

        ''Common Method for INewDocs Classes
        Public Function Convert2OtherAmount(ByVal BaseAmount As Decimal, _
                                                    ByVal spotRate As Decimal) As Decimal _
                                                Implements ICurrencyConverter.Convert2OtherAmount

            ' The inverse of Convert2BaseAmount, so the operators swap roles. Under "*" a base of
            ' 150 at spot 1.5 gives RoundOA(100); under "/" a base of 50 at spot 2 gives
            ' RoundOA(100). RoundOA also receives the currency code. A zero rate under "*" and an
            ' unknown operator give 0.
            Dim operatorField As String = _operator
            Select Case operatorField
                Case "/"
                    Return RoundOA(BaseAmount * spotRate, _code)
                Case "*"
                    ' do not make 'zero devision'
                    If spotRate <> 0 Then Return RoundOA(BaseAmount / spotRate, _code)
                    'undefined
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Gets the spot exchange rate for the specific date.
        ''' </summary>
        ''' <param name ="BaseAmount">The amount in base currency</param>
        ''' <param name ="otherAmount">The amount in other currency which correspondes 
        ''' to the base amount</param>

        Public Function SpotRate(ByVal BaseAmount As Decimal, ByVal otherAmount As Decimal) As Decimal _
         Implements ICurrencyConverter.SpotRate
            ' Recovers the rate that Convert2BaseAmount applies. Under "*" it is base/other, so
            ' 150 and 100 give 1.5; under "/" it is other/base, so 50 and 100 give 2. Abs drops
            ' the sign, so -150 and 100 also give 1.5. A zero divisor or an unknown operator
            ' reaches the end without a Return, and the result is 0.
            Dim operatorField As String = _operator
            Select Case operatorField
                Case "*"
                    ' do not make 'zero devision'
                    If otherAmount <> 0 Then
                        Return System.Math.Abs(BaseAmount / otherAmount)
                        'undefined
                    Else
                    End If
                Case "/"
                    ' do not make 'zero devision'
                    If BaseAmount <> 0 Then
                        Return System.Math.Abs(otherAmount / BaseAmount)
                        'undefined
                    Else
                    End If
                Case Else
            End Select

        End Function

        ''' <summary>
        ''' DefaultRate and ReportingRate both return the same stored RATE value.
        ''' </summary>
        Public Function DefaultRate() As Decimal Implements ICurrencyConverter.DefaultRate
            Return _rate
        End Function
        Public Function ReportingRate() As Decimal Implements ICurrencyConverter.ReportingRate
            Return _rate
        End Function
        ''' <summary>
        ''' The currency code is the Code part of the key.
        ''' </summary>
        Public Function CurrencyCode() As String Implements ICurrencyConverter.CurrencyCode
            Return _code
        End Function
        ''' <summary>
        ''' Clears the shared list cache, so calling it on any one instance affects every user of
        ''' DCInfoList.
        ''' </summary>
        Public Sub InvalidateCache()
            DCInfoList.InvalidateCache()
        End Sub

#End Region

#Region "Factory Methods"


        ''' <summary>
        ''' Returns an object with the default field values: empty strings, an empty date and zero
        ''' rates.
        ''' </summary>
        Friend Shared Function EmptyDCInfo() As DCInfo
            Return New DCInfo()
        End Function

        ''' <summary>
        ''' Expects the reader to be positioned on a row already. Unlike DC.FetchObject, this path
        ''' never calls Read.
        ''' </summary>
        Friend Shared Function GetDCInfo(ByVal dr As SafeDataReader) As DCInfo
            Return New DCInfo(dr)
        End Function

        Private Sub New(ByVal dr As SafeDataReader)
            Fetch(dr)
        End Sub

        Private Sub New()
            ' prevent direct creation
        End Sub


        Private Sub Fetch(ByVal dr As SafeDataReader)
            ' Value properties
            FetchObject(dr)
        End Sub

        ''' <summary>
        ''' Reads only the key, name, operator, rate and account columns, trimming each string.
        ''' CONV_DATE is converted from an integer to text and parsed through SmartDate, as in DC.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As SafeDataReader)
            _code = dr.GetString("CODE").Trim
            _convDate.Text = dr.GetInt32("CONV_DATE")
            _fromAcct = dr.GetString("FROM_ACCT").Trim
            _toAcct = dr.GetString("TO_ACCT").Trim

            _name = dr.GetString("NAME").Trim
            _operator = dr.GetString("OPERATOR").Trim
            _rate = dr.GetDecimal("RATE")
            _netAcctReal = dr.GetString("NET_ACCT_REAL").Trim
            _lossAcctReal = dr.GetString("LOSS_ACCT_REAL").Trim
            _gainAcctReal = dr.GetString("GAIN_ACCT_REAL").Trim
        End Sub

#End Region

    End Class

End Namespace
