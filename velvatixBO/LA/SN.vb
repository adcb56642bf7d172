' Defines a CSLA editable business object keyed by a code and a ledger. Its fields are packed into
' and unpacked from a shared SSRFMSC table, where each row is found by a database value, a table
' constant and a composed key string. Factory methods route through DataPortal to the Data Access
' routines, and the string ID forms accepted by NewBO, GetBO and CloneBO split "code:ledger" back
' into the two key parts. Save clears the SNInfoList cache before persisting, and Update reuses
' Insert because the stored procedure both inserts and updates.
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace LA
<Serializable()> _
Partial Public Class SN
    Inherits BusinessBase(Of SN)
    Implements velvatix.Helper.IGenPartObject

	Private _DTB As String
	''' <summary>
	''' Written as SUN_TB in every query, insert and delete, so all rows for this class share this
	''' table tag.
	''' </summary>
	Public Const _SUNTB As String = "SQN"
#Region " Properties & Methods "
    ''' <summary>
    ''' Code and ledger together form the identity and the row key; neither has a public setter, so
    ''' only the data portal routines and CloneSN assign them.
    ''' </summary>
    Private _code As String
    Private _ledger As String
    Private _description As String
    Private _mode As String
    ''' <summary>
    ''' Holds the number as a SmartInt32 so the UI can work with Text while persistence writes the
    ''' Int value.
    ''' </summary>
    Private _nextNumber As Helper.SmartInt32
    Private _format As String
    Private _autoReset As String

    ''' <summary>
    ''' The attribute arguments mark Code as a primary key but not a database identity column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Code() As String
        Get
            ' Passing True makes CSLA throw rather than return False when the current user may not
            ' read the property.
            CanReadProperty("Code", True)
            Return _code
        End Get
    End Property
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Ledger() As String
        Get
            CanReadProperty("Ledger", True)
            Return _ledger
        End Get
    End Property
    Public Property Description() As String
        Get
            CanReadProperty("Description", True)
            Return _description
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Description", True)
            If value Is Nothing Then value = String.Empty
            ' PropertyHasChanged is only raised on a real change, so assigning the same value
            ' leaves IsDirty untouched.
            If Not _description.Equals(value) Then
                _description = value
                PropertyHasChanged("Description")
            End If
        End Set
    End Property
    Public Property Mode() As String
        Get
            CanReadProperty("Mode", True)
            Return _mode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Mode", True)
            If value Is Nothing Then value = String.Empty
            If Not _mode.Equals(value) Then
                _mode = value
                PropertyHasChanged("Mode")
            End If
        End Set
    End Property
    Public Property NextNumber() As String
        Get
            CanReadProperty("NextNumber", True)
            Return _nextNumber.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NextNumber", True)
            If value Is Nothing Then value = String.Empty
            If Not _nextNumber.Equals(value) Then
                _nextNumber.Text = value
                PropertyHasChanged("NextNumber")
            End If
        End Set
    End Property
    Public Property Format() As String
        Get
            Return _format
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Format", True)
            If value Is Nothing Then value = String.Empty
            If Not _format.Equals(value) Then
                _format = value
                PropertyHasChanged("Format")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored as the text "Y" or empty rather than as a flag; the getter ignores case, so a fetched
    ''' "y" also reads as True.
    ''' </summary>
    Public Property AutoReset() As Boolean
        Get
            Return _autoReset.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            If Not Me.AutoReset.Equals(value) Then
                If value Then _autoReset = "Y" Else _autoReset = String.Empty
                PropertyHasChanged("AutoReset")
            End If
        End Set
    End Property
#End Region

#Region " Identity "

    Protected Overrides Function GetIdValue() As Object
        ' Produces "code:ledger", the same form that NewBO, GetBO and CloneBO split apart.
        Return String.Format("{0}:{1}", _code, _ledger)
    End Function

#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()
	End Sub
	''' <summary>
	''' Rules come from the class schema instead of being hard-coded: each required field gets
	''' StringRequired at priority 0, and each field with a pattern gets RegExMatch at priority 1,
	''' so the required check runs before the pattern check.
	''' </summary>
	Protected Overrides Sub AddBusinessRules()
		AddSharedCommonRules()
        For Each f As BusinessRules.ClassField In BusinessRules.ClassSchema(Of SN)._fieldList
            If f.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, f.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(f.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)
            End If
        Next
        MyBase.AddBusinessRules()
	End Sub

#End Region

#Region " Factory Methods "
	''' <summary>
	''' Builds an instance without the data portal and runs the rules at once, so broken rules show
	''' up for the empty object.
	''' </summary>
	Public Shared Function BlankSN() As SN
		Dim bo As New SN()
		bo.ValidationRules.CheckRules()
		Return bo
	End Function

	''' <summary>
	''' RunLocal on DataPortal_Create means this stays on the client and only sets the key.
	''' </summary>
	Public Shared Function NewSN(ByVal code As String, ByVal ledger As String) As SN
        Return DataPortal.Create(Of SN)(New Criteria(code, ledger))
	End Function

    Public Shared Function NewBO(ByVal ID As String) As SN
        ' The second alternative matches the text before the first colon, and the lookbehind
        ' alternative matches each part after a colon. "ACC:L1" gives "ACC" and "L1"; "ACC:" gives
        ' "ACC" and an empty ledger; text with no colon yields a single match, so Item(1) throws.
        Dim g As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim code As String = g.Item(0).Value.Trim
        Dim ledger As String = g.Item(1).Value.Trim
        Return SN.NewSN(code, ledger)
    End Function

    Public Shared Function GetSN(ByVal code As String, ByVal ledger As String) As SN
        Return DataPortal.Fetch(Of SN)(New Criteria(code, ledger))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As SN
        Dim g As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim code As String = g.Item(0).Value.Trim
        Dim ledger As String = g.Item(1).Value.Trim
        Return SN.GetSN(code, ledger)
    End Function

    Public Shared Sub DeleteSN(ByVal code As String, ByVal ledger As String)
        DataPortal.Delete(New Criteria(code, ledger))
    End Sub

	''' <summary>
	''' Throws instead of saving when nothing changed or rules are broken. Callers must keep the
	''' returned object, since CSLA's Save returns a new instance.
	''' </summary>
	Public Overrides Function Save() As SN
		If Not Me.IsDirty Then Throw New ValidationException(Helper.SatResourceProxy.ResStr("NOTDIRTY"))
		If Not Me.IsSavable Then Throw New ValidationException(String.Format(Helper.SatResourceProxy.ResStr("INVALID"), Helper.SatResourceProxy.ResStr("SN")))
        ' Cleared first so the next lookup through Exists or myQueryList reloads from the database
        ' and sees this change.
        SNInfoList.InvalidateCache()
		ApplyEdit()
		Return MyBase.Save
	End Function
    ''' <summary>
    ''' Saves without the dirty check and without clearing the SNInfoList cache, and returns quietly
    ''' if the object cannot be saved.
    ''' </summary>
    Friend Sub SaveLastNumber()
        If Not Me.IsSavable Then Exit Sub
        Me.ApplyEdit()
        MyBase.Save()
    End Sub

    Public Function CloneSN(ByVal code As String, ByVal ledger As String) As SN
        Dim bo As SN
        ' Clone makes a deep copy through serialization. MarkNew then treats it as an unsaved
        ' record under the new key, and the rules are checked again for that key.
        bo = Me.Clone
        bo._code = code
        bo._ledger = ledger
        bo.MarkNew()
        bo.ValidationRules.CheckRules()
        Return bo
    End Function
#End Region

#Region " Criteria "

    <Serializable()> _
    Private Class Criteria
        Public Code As String
        Public Ledger As String
        Public Sub New(ByVal code As String, ByVal ledger As String)
            Me.Code = code
            Me.Ledger = ledger
        End Sub
    End Class

#End Region

#Region " Data Access "
	<RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _code = criteria.Code
        _ledger = criteria.Ledger
        ValidationRules.CheckRules()
    End Sub
    ''' <summary>
    ''' Builds the key string by adding code and then ledger through SetSubData. Insert and Delete
    ''' must add them in the same order, or the composed key will not match the stored row.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim q As IQueryable(Of SSRFMSC)
            Dim keyfields As String
            With ctx.DataContext
                keyfields = String.Empty
                BusinessRules.ClassSchema(Of SN).SetSubData("_code", criteria.Code, keyfields)
                BusinessRules.ClassSchema(Of SN).SetSubData("_ledger", criteria.Ledger, keyfields)
                q = From _SN In .SSRFMSCs Where _SN.SUN_DB = _DTB AndAlso _
                   _SN.SUN_TB = _SUNTB AndAlso _
                   _SN.KEY_FIELDS = keyfields
            End With
            ' Only the first matching row is read. If none match, the fields keep their current
            ' values, and the rules are still checked.
            For Each _SN As SSRFMSC In q
                Dim dt As String = _SN.SUN_DATA.TrimEnd
                _code = BusinessRules.ClassSchema(Of SN).GetSubData("_code", _SN.KEY_FIELDS).TrimEnd
                _ledger = BusinessRules.ClassSchema(Of SN).GetSubData("_ledger", _SN.KEY_FIELDS).TrimEnd
                _description = BusinessRules.ClassSchema(Of SN).GetSubData("_description", dt).TrimEnd
                ' Mode, format and autoReset are fully trimmed, while the other fields only lose
                ' trailing spaces, so any leading spaces in them are kept.
                _mode = BusinessRules.ClassSchema(Of SN).GetSubData("_mode", dt).Trim
                _nextNumber.Text = BusinessRules.ClassSchema(Of SN).GetSubData("_nextNumber", dt).TrimEnd
                _format = BusinessRules.ClassSchema(Of SN).GetSubData("_format", dt).Trim
                _autoReset = BusinessRules.ClassSchema(Of SN).GetSubData("_autoReset", dt).Trim
                Exit For
            Next
            ValidationRules.CheckRules()
        End Using
    End Sub
	Protected Overrides Sub DataPortal_Insert()
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim keyfields As String
            Dim datafields As String
            keyfields = String.Empty
            datafields = String.Empty
            BusinessRules.ClassSchema(Of SN).SetSubData("_code", _code, keyfields)
            BusinessRules.ClassSchema(Of SN).SetSubData("_ledger", _ledger, keyfields)
            BusinessRules.ClassSchema(Of SN).SetSubData("_description", _description, datafields)
            BusinessRules.ClassSchema(Of SN).SetSubData("_mode", _mode, datafields)
            ' Writes the number zero-padded to seven digits, for example 42 as "0000042".
            BusinessRules.ClassSchema(Of SN).SetSubData("_nextNumber", String.Format("{0:0000000}", _nextNumber.Int), datafields)
            BusinessRules.ClassSchema(Of SN).SetSubData("_format", _format, datafields)
            BusinessRules.ClassSchema(Of SN).SetSubData("_autoReset", _autoReset, datafields)
            ' The key string and the packed data string are passed to a single stored procedure
            ' that inserts or replaces the row.
            ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, _SUNTB, keyfields, "", Today.ToSunDate, datafields)
        End Using
	End Sub

	''' <summary>
	''' Shares Insert because the stored procedure used there covers both new and existing rows.
	''' </summary>
	Protected Overrides Sub DataPortal_Update()
		Me.DataPortal_Insert()
	End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_code, _ledger))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Dim keyfields As String
        keyfields = String.Empty
        BusinessRules.ClassSchema(Of SN).SetSubData("_code", criteria.Code, keyfields)
        BusinessRules.ClassSchema(Of SN).SetSubData("_ledger", criteria.Ledger, keyfields)
        Using cm As ConnectionManager = ConnectionManager.GetManager
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand
                cmd.CommandText = <Script>DELETE SSRFMSC WHERE SUN_DB=@SUN_DB AND SUN_TB=@SUN_TB AND KEY_FIELDS=@KEY_FIELDS</Script>.Value.Trim
                ' Parameterised values keep the key text out of the SQL string; null values are
                ' sent as empty strings.
                cmd.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                cmd.Parameters.AddWithValue("@SUN_TB", _SUNTB)
                cmd.Parameters.AddWithValue("@KEY_FIELDS", If(keyfields, String.Empty))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
#End Region

#Region " Query "

    ''' <summary>
    ''' The SNInfo argument is a local whose value the result does not use; only the Boolean from
    ''' the cached SNInfoList matters.
    ''' </summary>
    Public Overloads Shared Function Exists(ByVal aCode As String) As Boolean
        Dim obj As SNInfo = Nothing
        Return SNInfoList.ContainsCode(aCode, obj)
    End Function
    Public Overloads Shared Function Exists(ByVal code As String, ByVal ledger As String) As Boolean
        Dim obj As SNInfo = Nothing
        Return SNInfoList.ContainsCode(code, ledger, obj)
    End Function
    ''' <summary>
    ''' Accepts the same "code:ledger" form as GetBO and returns an unsaved copy under that key.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        Dim g As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim code As String
        code = g.Item(0).Value.Trim
        Dim ledger As String
        ledger = g.Item(1).Value.Trim
        Return Me.CloneSN(code, ledger)
    End Function
#End Region

#Region "IGenPartObject"
    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    ''' <summary>
    ''' Returns a fixed short name rather than the type name that myFullName gives.
    ''' </summary>
    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return "SN"
    End Function

    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return SNInfoList.GetSNInfoList()
    End Function

#End Region
End Class
End Namespace
