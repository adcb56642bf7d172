' Models one editable norm record in velvatix_EAM_NORM, identified by an integer line number
' within a DTB partition. Setters pass through CSLA write-permission checks and change tracking.
' AddBusinessRules attaches required, pattern and lookup rules to each field listed in a shared
' schema. Factories route through the data portal: create checks the rules locally, fetch loads
' one row and marks it old, and Save dispatches to insert, update or delete. Inserts take the next
' line number from MAX(LINE_NO) under a shared lock and write through the same stored procedure as
' updates, which also stamps the current date and user.
Imports velvatix.Helper
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess

Namespace EAM
<Serializable()> _
Partial Public Class NORM
    Inherits BusinessBase(Of NORM)
    Implements IGenPartObject
    Implements IComparable

    Private _DTB As String
    Private _lineNo As Integer
    ''' <summary>
    ''' Smart fields accept and return text; their DBValue is what reaches the database on save.
    ''' </summary>
    Private _period As SmartPeriod
    Private _equNo As String
    Private _location As String
    Private _itemCode As String
    Private _norm1 As SmartFloat
    Private _norm2 As SmartFloat
    Private _norm3 As SmartFloat
    Private _maxValue As SmartFloat
    Private _minValue As SmartFloat
    Private _suspend As String
    Private _notes As String
    Private _updated As SmartDate
    Private _updatedBy As String
#Region " Properties "

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property

    ''' <summary>
    ''' Every setter in this region follows the same steps: check write permission, treat Nothing as
    ''' an empty string, and store and mark dirty only when the value actually differs.
    ''' </summary>
    Public Property Period() As String
        Get
            Return _period.Text
        End Get
        Set(ByVal Value As String)
            ' Passing True makes CanWriteProperty throw when the current user may not write the
            ' property, instead of returning False.
            CanWriteProperty("Period", True)
            If Value Is Nothing Then Value = String.Empty
            ' Comparing before assigning keeps an unchanged value from marking the object dirty or
            ' raising a change notification.
            If Not _period.Equals(Value) Then
                _period.Text = Value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    Public Property EquNo() As String
        Get
            Return _equNo
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("EquNo", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _equNo.Equals(Value) Then
                _equNo = Value
                PropertyHasChanged("EquNo")
            End If
        End Set
    End Property

    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Location", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _location.Equals(Value) Then
                _location = Value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property

    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ItemCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _itemCode.Equals(Value) Then
                _itemCode = Value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three norm values are set as text and kept as SmartFloat, so what is saved is the parsed
    ''' number sent through DBValue.
    ''' </summary>
    Public Property [Norm1]() As String
        Get
            Return _norm1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Norm1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _norm1.Equals(Value) Then
                _norm1.Text = Value
                PropertyHasChanged("Norm1")
            End If
        End Set
    End Property

    Public Property [Norm2]() As String
        Get
            Return _norm2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Norm2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _norm2.Equals(Value) Then
                _norm2.Text = Value
                PropertyHasChanged("Norm2")
            End If
        End Set
    End Property

    Public Property [Norm3]() As String
        Get
            Return _norm3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Norm3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _norm3.Equals(Value) Then
                _norm3.Text = Value
                PropertyHasChanged("Norm3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' MaxValue and MinValue use the same text-in, SmartFloat-stored pattern and are saved
    ''' independently of each other.
    ''' </summary>
    Public Property [MaxValue]() As String
        Get
            Return _maxValue.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MaxValue", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _maxValue.Equals(Value) Then
                _maxValue.Text = Value
                PropertyHasChanged("MaxValue")
            End If
        End Set
    End Property

    Public Property [MinValue]() As String
        Get
            Return _minValue.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("MinValue", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _minValue.Equals(Value) Then
                _minValue.Text = Value
                PropertyHasChanged("MinValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Suspend is a free string; no rule in this class restricts its values, and it is trimmed
    ''' before saving.
    ''' </summary>
    Public Property [Suspend]() As String
        Get
            Return _suspend
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Suspend", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _suspend.Equals(Value) Then
                _suspend = Value
                PropertyHasChanged("Suspend")
            End If
        End Set
    End Property

    Public Property [Notes]() As String
        Get
            Return _notes
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Notes", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _notes.Equals(Value) Then
                _notes = Value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any value set here is replaced on save, because AddInsertParameters sends today's date and
    ''' the current user code instead of Updated and UpdatedBy.
    ''' </summary>
    Public Property [Updated]() As String
        Get
            Return _updated.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Updated", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _updated.Equals(Value) Then
                _updated.Text = Value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    Public Property [UpdatedBy]() As String
        Get
            Return _updatedBy
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("UpdatedBy", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _updatedBy.Equals(Value) Then
                _updatedBy = Value
                PropertyHasChanged("UpdatedBy")
            End If
        End Set
    End Property

#End Region
#Region "Implementation"

    ''' <summary>
    ''' CSLA uses the line number as the object's identity for equality.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _lineNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim targetStr As String = IDObject.ToString
        Dim target As Integer = targetStr.Trim.ToInteger
        If _lineNo < target Then
            Return -1
        ElseIf _lineNo > target Then
            Return 1
        End If
        Return 0
    End Function

#End Region
#Region "Validation Rules"
    Private Sub AddSharedCommonRules()
    End Sub
    ''' <summary>
    ''' Builds rules from the schema's field list: required fields get StringRequired at priority 0,
    ''' fields with a regex pattern get RegExMatch at priority 1, and then at most one lookup rule
    ''' is added.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each fld As velvatix.BO.BusinessRules.ClassField In velvatix.BO.BusinessRules.ClassSchema(Of NORM)._fieldList
            With ValidationRules
                If fld.Required Then
                    .AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                    .AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
                End If
                Dim catMap As CATMAPInfo = Nothing
                ' The checks are exclusive: a field found in the catalog map gets only the
                ' live-code lookup at priority 2, so an EquNo or ItemCode mapped there skips its
                ' equipment or item check.
                If CATMAPInfoList.ContainsCode(fld.FieldName, catMap) Then
                    .AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
                ElseIf fld.FieldName = "EquNo" Then
                    .AddRule(AddressOf EQUInfoList.ContainsCode, fld.FieldName)
                ElseIf fld.FieldName = "ItemCode" Then
                    .AddRule(AddressOf velvatix.BO.PB.IRInfoList.ContainsCode, fld.FieldName)
                End If

            End With
        Next
        MyBase.AddBusinessRules()

    End Sub

#End Region
#Region "Factory Methods"
    ''' <summary>
    ''' Constructs directly without the data portal, so DataPortal_Create does not run and no rules
    ''' are checked on creation.
    ''' </summary>
    Public Shared Function BlankNORM() As NORM
        Return New NORM()
    End Function

    ''' <summary>
    ''' Creates through the data portal with line number 0; the real number is assigned later by
    ''' DataPortal_Insert.
    ''' </summary>
    Public Shared Function NewNORM() As NORM
        Return DataPortal.Create(Of NORM)(New Criteria(0))
    End Function

    ''' <summary>
    ''' The ID argument is ignored; every new object starts with line number 0.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As NORM
        Return NewNORM()
    End Function

    Public Shared Function GetNORM(ByVal pLineNo As Integer) As NORM
        Return DataPortal.Fetch(Of NORM)(New Criteria(pLineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As NORM
        Dim keyId As Integer = ID.Trim
        Return GetNORM(keyId)
    End Function

    ''' <summary>
    ''' Deletes directly by line number through DataPortal_Delete without loading the object first.
    ''' </summary>
    Public Shared Sub DeleteNORM(ByVal pLineNo As Integer)
        DataPortal.Delete(New Criteria(pLineNo))
    End Sub

    ''' <summary>
    ''' Refuses to save an unchanged object or one whose rules are broken, throwing a
    ''' ValidationException with a localized message in either case.
    ''' </summary>
    Public Overloads Overrides Function Save() As NORM
        If Not Me.IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("NORM")))
        ' Commits any edit level opened by BeginEdit before the base Save, which dispatches to
        ' insert, update or delete from the object's state.
        ApplyEdit()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies every field, then resets the line number and marks the copy new so saving it inserts
    ''' a fresh row with its own line number.
    ''' </summary>
    Public Function CloneNORM() As NORM
        Dim cloned As NORM = Me.Clone
        cloned._lineNo = 0
        cloned.MarkNew()
        cloned.ApplyEdit()
        Return cloned
    End Function

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneNORM()
    End Function

#End Region
#Region "Data Access"

    <Serializable()> _
    Private Class Criteria
        Public _lineNo As Integer

        Public Sub New(ByVal pLineNo As Integer)
            _lineNo = pLineNo
        End Sub

    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client; it only sets the line number and runs all rules so a
    ''' new object starts with its broken-rule list filled.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Loads the row matching this object's DTB and the criteria's line number; with no match the
    ''' fields keep their defaults and the object stays new.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            With cn
                Using cm As SqlCommand = .Connection.CreateSQLCommand
                    cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_NORM WHERE DTB='<%= _DTB %>' AND LINE_NO=<%= criteria._lineNo %></SqlText>.Value.Trim

                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        If dr.Read Then
                            FetchObject(dr)
                            ' MarkOld makes the next Save an update instead of an insert.
                            MarkOld()
                        End If
                    End Using
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies one reader row into the fields; string columns are stripped of trailing spaces, and
    ''' the integer PERIOD and UPDATED columns and the decimal norm columns are assigned to Text
    ''' through implicit conversion.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _lineNo = dr.GetInt32("LINE_NO")
        _period.Text = dr.GetInt32("PERIOD")
        _equNo = dr.GetString("EQU_NO").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd
        _norm1.Text = dr.GetDecimal("NORM1")
        _norm2.Text = dr.GetDecimal("NORM2")
        _norm3.Text = dr.GetDecimal("NORM3")
        _maxValue.Text = dr.GetDecimal("MAX_VALUE")
        _minValue.Text = dr.GetDecimal("MIN_VALUE")
        _suspend = dr.GetString("SUSPEND").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
    End Sub

    ''' <summary>
    ''' Shared by insert and update so that computing the next line number and writing the row are
    ''' not interleaved between two saves in this process.
    ''' </summary>
    Private Shared _lockObj As New Object()

    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cn As ConnectionManager = ConnectionManager.GetManager
                ' Cap nhat so phieu
                Dim zlineNo As String

                Using cm As SqlCommand = cn.Connection.CreateSQLCommand()
                    With cm
                        .CommandType = CommandType.Text
                        ' Takes the highest line number in this DTB partition and DNz applies 0 as
                        ' the fallback for the result.
                        .CommandText = <SqlText>SELECT MAX(LINE_NO) FROM velvatix_EAM_NORM WHERE DTB='<%= _DTB %>'</SqlText>.Value.Trim

                        zlineNo = DNz(.ExecuteScalar(), 0)
                        ' The new line is one past the maximum: a highest existing line of 17
                        ' gives 18, and a fallback of 0 gives 1.
                        _lineNo = zlineNo + 1
                    End With
                End Using

                ' Inserts run the same stored procedure as updates and send the same parameters.
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand()
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "velvatix_EAM_NORM_InsertUpdate"
                        AddInsertParameters(cm)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fills every parameter of velvatix_EAM_NORM_InsertUpdate: strings are trimmed, Smart fields
    ''' are sent through DBValue, and the update date and user always come from today and the
    ''' context.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        With cm
            .Parameters.AddWithValue("@DTB", _DTB)
            .Parameters.AddWithValue("@LINE_NO", _lineNo)
            .Parameters.AddWithValue("@PERIOD", _period.DBValue)
            .Parameters.AddWithValue("@EQU_NO", _equNo.Trim)
            .Parameters.AddWithValue("@LOCATION", _location.Trim)
            .Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
            .Parameters.AddWithValue("@NORM1", _norm1.DBValue)
            .Parameters.AddWithValue("@NORM2", _norm2.DBValue)
            .Parameters.AddWithValue("@NORM3", _norm3.DBValue)
            .Parameters.AddWithValue("@MAX_VALUE", _maxValue.DBValue)
            .Parameters.AddWithValue("@MIN_VALUE", _minValue.DBValue)
            .Parameters.AddWithValue("@SUSPEND", _suspend.Trim)
            .Parameters.AddWithValue("@NOTES", _notes.Trim)
            .Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
            .Parameters.AddWithValue("@UPDATED_BY", Context.velvatixContext.CurrentUserCode)
        End With
    End Sub

    ''' <summary>
    ''' Keeps the existing line number and runs the shared procedure under the same lock as inserts.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        SyncLock _lockObj
            Using cn As ConnectionManager = ConnectionManager.GetManager()

                Using cm As SqlCommand = cn.Connection.CreateSQLCommand()
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "velvatix_EAM_NORM_InsertUpdate"
                        AddInsertParameters(cm)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Deleting a loaded object reuses the criteria delete with its own line number.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub

    ''' <summary>
    ''' Removes the row whose DTB equals this object's _DTB and whose LINE_NO matches the criteria.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            With cn

                Using cm As SqlCommand = .Connection.CreateSQLCommand
                    cm.CommandText = <SqlText>DELETE velvatix_EAM_NORM WHERE DTB='<%= _DTB %>' AND LINE_NO = <%= criteria._lineNo %></SqlText>.Value.Trim
                    cm.ExecuteNonQuery()
                End Using

            End With
        End Using
    End Sub

    ' Checks for an existent record
    Public Shared Function Exists(pLineNo As String) As Boolean
        ' The text key is converted with ToInteger before the count query runs.
        Return KeyDuplicated(pLineNo.ToInteger)
    End Function
    ''' <summary>
    ''' Counts rows with this line number in the partition named by the context's current entity
    ''' code, not by an instance's _DTB; any count above zero means the key is taken.
    ''' </summary>
    Public Shared Function KeyDuplicated(pLineNo As Integer) As Boolean
        Dim sql As String
        sql = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_NORM WHERE DTB='<%= Context.velvatixContext.CurrentBECode %>' AND LINE_NO = <%= pLineNo %></SqlText>.Value.Trim
        Return SQLCommander.GetScalarInteger(sql, String.Empty) > 0
    End Function

#End Region
#Region " IGenPartObject Members"

    ''' <summary>
    ''' Forwards the IGenPartObject request to the shared GetBO, which fetches by line number.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Offers the standard reference command set shared through Action.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(NORM).ToString
    End Function

    ''' <summary>
    ''' Returns the last segment of the full type name as produced by Leaf.
    ''' </summary>
    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(NORM).ToString.Leaf
    End Function

    ''' <summary>
    ''' Queries through NORMInfoList, which returns NORMInfo rows rather than editable NORM objects.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return NORMInfoList.GetNORMInfoList()
    End Function

#End Region


End Class
End Namespace
