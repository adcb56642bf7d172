' Represents one editable job-labor row of velvatix_EAM_JOBLABOR, identified by the three-part key
' JpNum, JpTask and LaborCode. The factory methods parse or accept that key and route through the
' CSLA DataPortal into the DataPortal_* handlers, which read with an inline SELECT, write through
' one insert-or-update stored procedure, and delete with an inline DELETE. Validation rules are
' built from ClassSchema metadata rather than coded per property. Every string ID accepted here
' uses the "JpNum:JpTask:LaborCode" form that GetIdValue produces. Saves clear the JPLInfoList
' cache, and so does every server-side DataPortal call, so read-only lists reload after changes.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess


Namespace EAM
<Serializable()> _
Partial Public Class JPL
    Inherits BusinessBase(Of JPL)
    Implements IGenPartObject, IComparable

#Region " Business Methods "

    Private _DTB As String
    ''' <summary>
    ''' The three key fields have no setters; only DataPortal_Create, FetchObject and CloneJPL
    ''' assign them.
    ''' </summary>
    Private _jpNum As String
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JpNum() As String
        Get
            Return _jpNum
        End Get
    End Property

    Private _jpTask As String
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JpTask() As String
        Get
            Return _jpTask
        End Get
    End Property

    Private _laborCode As String
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LaborCode() As String
        Get
            Return _laborCode
        End Get
    End Property

    ''' <summary>
    ''' Numeric fields are held in Smart types and exposed as strings, so bound input is stored as
    ''' typed text and converted through DBValue when saved.
    ''' </summary>
    Private _craftQty As SmartInt32
    Public Property CraftQty() As String
        Get
            Return _craftQty.Text
        End Get
        Set(ByVal Value As String)
            ' Passing True makes CanWriteProperty throw when the user may not write this property;
            ' the same guard, null-to-empty step and change check repeat in every setter below.
            CanWriteProperty("CraftQty", True)
            If Value Is Nothing Then Value = String.Empty
            ' PropertyHasChanged runs only on a real change, so setting the same text again leaves
            ' IsDirty untouched and does not re-run this property's rules.
            If Not _craftQty.Equals(Value) Then
                _craftQty.Text = Value
                PropertyHasChanged("CraftQty")
            End If
        End Set
    End Property

    Private _laborHrs As SmartFloat
    Public Property LaborHrs() As String
        Get
            Return _laborHrs.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LaborHrs", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _laborHrs.Equals(Value) Then
                _laborHrs.Text = Value
                PropertyHasChanged("LaborHrs")
            End If
        End Set
    End Property

    Private _vendor As String
    Public Property Vendor() As String
        Get
            Return _vendor
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Vendor", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _vendor.Equals(Value) Then
                _vendor = Value
                PropertyHasChanged("Vendor")
            End If
        End Set
    End Property

    Private _jlDesc1 As String
    Public Property JlDesc1() As String
        Get
            Return _jlDesc1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JlDesc1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _jlDesc1.Equals(Value) Then
                _jlDesc1 = Value
                PropertyHasChanged("JlDesc1")
            End If
        End Set
    End Property

    Private _jlDesc2 As String
    Public Property JlDesc2() As String
        Get
            Return _jlDesc2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JlDesc2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _jlDesc2.Equals(Value) Then
                _jlDesc2 = Value
                PropertyHasChanged("JlDesc2")
            End If
        End Set
    End Property

    Private _jlDesc3 As String
    Public Property JlDesc3() As String
        Get
            Return _jlDesc3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JlDesc3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _jlDesc3.Equals(Value) Then
                _jlDesc3 = Value
                PropertyHasChanged("JlDesc3")
            End If
        End Set
    End Property

    Private _jlValue1 As SmartFloat
    Public Property JlValue1() As String
        Get
            Return _jlValue1.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JlValue1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _jlValue1.Equals(Value) Then
                _jlValue1.Text = Value
                PropertyHasChanged("JlValue1")
            End If
        End Set
    End Property

    Private _jlValue2 As SmartFloat
    Public Property JlValue2() As String
        Get
            Return _jlValue2.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JlValue2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _jlValue2.Equals(Value) Then
                _jlValue2.Text = Value
                PropertyHasChanged("JlValue2")
            End If
        End Set
    End Property

    Private _jlValue3 As SmartFloat
    Public Property JlValue3() As String
        Get
            Return _jlValue3.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JlValue3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _jlValue3.Equals(Value) Then
                _jlValue3.Text = Value
                PropertyHasChanged("JlValue3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the ID value.
    ''' </summary>
    Protected Overloads Overrides Function GetIdValue() As Object

        ' Trimmed key parts joined by colons, e.g. "100:10:MECH"; CompareTo, NewBO, GetBO and
        ' CloneJPL all parse this same form.
        Return String.Format("{0}:{1}:{2}", _jpNum.Trim, _jpTask.Trim, _laborCode.Trim)

    End Function
    ''' <summary>
    ''' Compare to an object of same type, used for sorting.
    ''' </summary>
    ''' <param name="IDObject">As "JpNum:JpTask:LaborCode" string.</param>
    ''' <remarks></remarks>

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim IDString As String = IDObject.ToString
        ' The pattern matches the text before the first colon and each run after a colon, so "100:
        ' 10 :MECH" yields "100", " 10 ", "MECH" and "A::C" yields an empty middle part; an ID
        ' with fewer than three parts makes Item(2) throw.
        Dim MatchItems As MatchCollection = Regex.Matches(IDString, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _JPL_jpNum As String = MatchItems.Item(0).Value.Trim
        Dim _JPL_jpTask As String = MatchItems.Item(1).Value.Trim
        Dim _JPL_LaborCode As String = MatchItems.Item(2).Value.Trim

        ' Orders by JpNum, then JpTask, then LaborCode, comparing this object's trimmed values
        ' with the trimmed parsed parts.
        If _jpNum.Trim < _JPL_jpNum Then Return -1
        If _jpNum.Trim > _JPL_jpNum Then Return 1

        If _jpTask.Trim < _JPL_jpTask Then Return -1
        If _jpTask.Trim > _JPL_jpTask Then Return 1

        If _laborCode.Trim < _JPL_LaborCode Then Return -1
        If _laborCode.Trim > _JPL_LaborCode Then Return 1

        Return 0 ' identical = same object  
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Empty hook, called first so that shared rules would be registered before the schema-driven
    ''' ones.
    ''' </summary>
    Private Sub AddSharedCommonRules()
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        'get metadata from ClassSchema

        Dim fp As IEnumerator(Of ClassField)
        Dim fi As CATMAPInfo
        Try
            ' One pass over the schema fields adds up to three rules per field, at priorities 0
            ' (required), 1 (regex) and 2 (live lookup code), so cheaper checks run first.
            fp = ClassSchema(Of JPL)._fieldList.GetEnumerator
            While fp.MoveNext
                With fp.Current
                    If .Required Then
                        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, .FieldName, 0)
                    End If
                    If Not String.IsNullOrEmpty(.RegexPattern) Then
                        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(.FieldName, .RegexPattern), 1)
                    End If
                    ' fi is reset before each lookup because ContainsCode fills it by reference;
                    ' only the Boolean result decides whether the rule is added.
                    fi = Nothing
                    If CATMAPInfoList.ContainsCode(.FieldName, fi) Then
                        ' need to use FieldName for the code
                        ' so that it matches what the LKUInfoList.ContainsLiveCode is looking for.
                        ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, .FieldName, 2)
                    End If
                End With
            End While
        Finally
            ' The enumerator is disposed in Finally so it is released even if adding a rule
            ' throws.
            If fp IsNot Nothing Then
                fp.Dispose()
            End If
        End Try


        ' The base call comes after the schema rules so any rules it adds are registered last.
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Builds an object directly without the DataPortal, so no key is assigned and no rules are
    ''' checked.
    ''' </summary>
    Public Shared Function BlankJPL() As JPL

        Return New JPL()

    End Function


    Public Shared Function NewJPL(ByVal pJpNum As String, _
                                  ByVal pJpTask As String, _
                                  ByVal pLaborCode As String) As JPL

        ' A key that already exists in the current context's DTB makes creation fail with a
        ' SecurityException carrying the NOACCESS message.
        If KeyDuplicated(pJpNum, pJpTask, pLaborCode) Then
            Throw New Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("JPL")))
        End If

        ' Create runs DataPortal_Create, which is marked RunLocal and so stays on the client.
        Return DataPortal.Create(Of JPL)(New Criteria(pJpNum, pJpTask, pLaborCode))
    End Function

    Public Shared Function NewBO(ID As String) As JPL
        ' Splits an ID such as "100:10:MECH" into its three parts before delegating; the same
        ' parsing is repeated in GetBO, CloneJPL and CloneBO.
        Dim MatchItems As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim jpNum As String = MatchItems.Item(0).Value.Trim
        Dim jpTask As String = MatchItems.Item(1).Value.Trim
        Dim laborCode As String = MatchItems.Item(2).Value.Trim
        Return NewJPL(jpNum, jpTask, laborCode)
    End Function


    Public Shared Function GetJPL(ByVal pJpNum As String, _
                                  ByVal pJpTask As String, _
                                  ByVal pLaborCode As String) As JPL


        ' Fetch reaches DataPortal_Fetch, which loads the matching row and marks the object old.
        Return DataPortal.Fetch(Of JPL)(New Criteria(pJpNum, pJpTask, pLaborCode))

    End Function
    Public Shared Function GetBO(ID As String) As JPL
        Dim MatchItems As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim jpNum As String = MatchItems.Item(0).Value.Trim
        Dim jpTask As String = MatchItems.Item(1).Value.Trim
        Dim laborCode As String = MatchItems.Item(2).Value.Trim
        Return GetJPL(jpNum, jpTask, laborCode)
    End Function


    Public Shared Sub DeleteJPL(ByVal pJpNum As String, _
                                ByVal pJpTask As String, _
                                 ByVal pLaborCode As String)
        ' Deletes by key without loading the object first.
        DataPortal.Delete(New Criteria(pJpNum, pJpTask, pLaborCode))
    End Sub

    ''' <summary>
    ''' Override the base Save operator to invalidate list cache if successfully saved
    ''' and check for dirty and valid properties before save.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Save() As JPL

        ' An unchanged object is rejected before anything else, and an invalid one next, so a
        ' clean but invalid object reports NOTDIRTY.
        If Not Me.IsDirty Then Throw New ValidationException(ResStr("NOTDIRTY"))
        If Not Me.IsSavable Then Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("JPL")))
        ' ApplyEdit commits any open edit level, and the cache is cleared before the base Save
        ' runs the insert or update.
        ApplyEdit()
        JPLInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Public Function CloneJPL(ByVal ID As String) As JPL
        Dim MatchItems As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _JPL_jpNum As String = MatchItems.Item(0).Value.Trim
        Dim _JPL_jpTask As String = MatchItems.Item(1).Value.Trim
        Dim _JPL_LaborCode As String = MatchItems.Item(2).Value.Trim
        Return CloneJPL(_JPL_jpNum, _JPL_jpTask, _JPL_LaborCode)
    End Function

    Public Function CloneJPL(ByVal pJpNum As String, _
                          ByVal pJpTask As String, _
                          ByVal pLaborCode As String) As JPL

        ' The base Clone returns a full copy of the current field values, which are then re-keyed.
        Dim cloned As JPL = MyBase.Clone()

        cloned._jpNum = pJpNum
        cloned._jpTask = pJpTask
        cloned._laborCode = pLaborCode

        ' MarkNew makes a later Save run DataPortal_Insert instead of DataPortal_Update.
        cloned.MarkNew()
        ' Rules are re-run because the new key values bypassed the property setters.
        cloned.ValidationRules.CheckRules()
        cloned.ApplyEdit()

        Return cloned
    End Function

#End Region

#Region " Data Access "

    '' <summary>
    '' Criteria for saving in order to find a business object
    '' </summary>
    <Serializable()> _
    Private Class Criteria
        ''' <summary>
        ''' Serializable so the key can cross the DataPortal boundary; the fields start empty in
        ''' case they are read before the constructor assigns them.
        ''' </summary>
        Public _jpNum As String = String.Empty
        Public _jpTask As String = String.Empty
        Public _laborCode As String = String.Empty
        Public Sub New(ByVal pJpNum As String, _
                                  ByVal pJpTask As String, _
                                  ByVal pLaborCode As String)

            _jpNum = pJpNum
            _jpTask = pJpTask
            _laborCode = pLaborCode
        End Sub

    End Class


    ''' <summary>
    ''' Creates a new object in the database.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

        ' Only the key is set here; the other fields keep their constructed defaults.
        _jpNum = criteria._jpNum
        _jpTask = criteria._jpTask
        _laborCode = criteria._laborCode

        ' Runs all rules at once so broken rules, such as required fields, show before any edit.
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Called by the server-side DataPortal's Fetch method to populate the object.
    ''' </summary>
    ''' <param name="criteria">The Criteria.</param>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using Cn = ConnectionManager.GetManager()
            Using cm = Cn.Connection.CreateSQLCommand

                ' Filters on DTB plus the full three-part key, so at most the first matching row
                ' is read.
                cm.CommandText = "SELECT * FROM velvatix_EAM_JOBLABOR" & _
                    " WHERE DTB=@DTB" & _
                    " AND JP_NUM =@JP_NUM" & _
                    " AND JP_TASK =@JP_TASK" & _
                    " AND LABOR_CODE =@LABOR_CODE"
                ' Nothing values become empty strings so each parameter always has a value.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@JP_NUM", If(criteria._jpNum, String.Empty))
                cm.Parameters.AddWithValue("@JP_TASK", If(criteria._jpTask, String.Empty))
                cm.Parameters.AddWithValue("@LABOR_CODE", If(criteria._laborCode, String.Empty))

                Using dr As SafeDataReader = New SafeDataReader(cm.ExecuteReader())

                    ' When no row matches, FetchObject and MarkOld are skipped and the object
                    ' keeps its constructed state.
                    If dr.Read() Then

                        FetchObject(dr)
                        MarkOld()
                    End If

                End Using
            End Using
        End Using

    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)

        ' TrimEnd strips trailing padding from the stored text columns.
        _jpNum = dr.GetString("JP_NUM").TrimEnd
        _jpTask = dr.GetString("JP_TASK").TrimEnd
        _laborCode = dr.GetString("LABOR_CODE").TrimEnd
        ' Integer and decimal columns are turned into text so the Smart fields hold them the same
        ' way the setters do.
        _craftQty.Text = CStr(dr.GetInt32("CRAFT_QTY"))
        _laborHrs.Text = CStr(dr.GetDecimal("LABOR_HRS"))
        _vendor = dr.GetString("VENDOR").TrimEnd
        _jlDesc1 = dr.GetString("JL_DESC1").TrimEnd
        _jlDesc2 = dr.GetString("JL_DESC2").TrimEnd
        _jlDesc3 = dr.GetString("JL_DESC3").TrimEnd
        _jlValue1.Text = CStr(dr.GetDecimal("JL_VALUE1"))
        _jlValue2.Text = CStr(dr.GetDecimal("JL_VALUE2"))
        _jlValue3.Text = CStr(dr.GetDecimal("JL_VALUE3"))


    End Sub

    ''' <summary>
    ''' Insert a new object in the database.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        ' The shared _lockObj serializes inserts and updates from all JPL instances in this
        ' process.
        SyncLock _lockObj
            Using CN As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlCommand = CN.Connection.CreateSQLCommand
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        ' One stored procedure both inserts and updates, so DataPortal_Update
                        ' reuses this method.
                        .CommandText = "velvatix_EAM_JPL_InsertUpdate"
                        AddInsertParameters(cm)
                        .ExecuteNonQuery()

                    End With
                End Using
            End Using
        End SyncLock
    End Sub
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        ' Unlike fetch and delete, _DTB is passed here without substituting an empty string; key
        ' and text values are trimmed first.
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@JP_NUM", _jpNum.Trim)

        cm.Parameters.AddWithValue("@JP_TASK", _jpTask.Trim)

        cm.Parameters.AddWithValue("@LABOR_CODE", _laborCode.Trim)
        ' DBValue supplies the database form of each Smart field rather than its display text.
        cm.Parameters.AddWithValue("@CRAFT_QTY", _craftQty.DBValue)
        cm.Parameters.AddWithValue("@LABOR_HRS", _laborHrs.DBValue)
        cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)

        cm.Parameters.AddWithValue("@JL_DESC1", _jlDesc1.Trim)
        cm.Parameters.AddWithValue("@JL_DESC2", _jlDesc2.Trim)
        cm.Parameters.AddWithValue("@JL_DESC3", _jlDesc3.Trim)
        cm.Parameters.AddWithValue("@JL_VALUE1", _jlValue1.DBValue)
        cm.Parameters.AddWithValue("@JL_VALUE2", _jlValue2.DBValue)
        cm.Parameters.AddWithValue("@JL_VALUE3", _jlValue3.DBValue)

    End Sub
    ''' <summary>
    ''' Called when an existing object is updated in the database;
    ''' the insert procedure also performs the update.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        ' Relies on the insert procedure also performing updates.
        DataPortal_Insert()

    End Sub

    ''' <summary>
    ''' Self deletion.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Builds criteria from this object's current key and reuses the criteria-based delete.
        DataPortal_Delete(New Criteria(_jpNum, _jpTask, _laborCode))
    End Sub


    ''' <summary>
    ''' Called by the server-side DataPortal to delete an object from the database.
    ''' </summary>
    ''' <param name="criteria">The objects Criteria.</param>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using Cn = ConnectionManager.GetManager()
            Using cm = Cn.Connection.CreateSQLCommand

                ' Removes rows matching DTB and the full key; a key with no rows deletes nothing
                ' and raises no error here.
                cm.CommandText = "DELETE velvatix_EAM_JOBLABOR" & _
                     " WHERE DTB=@DTB" & _
                     " AND JP_NUM =@JP_NUM" & _
                     " AND JP_TASK =@JP_TASK" & _
                     " AND LABOR_CODE =@LABOR_CODE"
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@JP_NUM", If(criteria._jpNum, String.Empty))
                cm.Parameters.AddWithValue("@JP_TASK", If(criteria._jpTask, String.Empty))
                cm.Parameters.AddWithValue("@LABOR_CODE", If(criteria._laborCode, String.Empty))

                cm.ExecuteNonQuery()

            End Using
        End Using


    End Sub


    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Clears the cached info list only when running server-side, after every DataPortal
        ' operation on this type.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            JPLInfoList.InvalidateCache()
        End If
    End Sub
    Public Shared Function Exists(ByVal ID As String) As Boolean

        'cannot use Either ReadOnly List 
        'or Editable Root List caches, 
        ' because their contents are not fully hydrated

        Dim test As JPLInfo = Nothing
        ' Looks the ID up in JPLInfoList; test receives the matching info item by reference but
        ' only the Boolean is returned.
        Return JPLInfoList.ContainsID(ID, test)

    End Function

    Public Shared Function KeyDuplicated(ByVal pJpNum As String, _
                                  ByVal pJpTask As String, _
                                  ByVal pLaborCode As String) As Boolean
        ' The SQL is assembled as text inside an XElement and read back through Value; single
        ' quotes in each value are doubled, and DTB comes from the current context's BE code.
        With New System.Xml.Linq.XElement("SqlText")
            .Add("SELECT COUNT(*) FROM velvatix_EAM_JOBLABOR" & _
                    " WHERE DTB='" & Replace(Context.velvatixContext.CurrentBECode, "'", "''") & _
                    "' AND JP_NUM ='" & Replace(pJpNum, "'", "''") & _
                    "' AND JP_TASK ='" & Replace(pJpTask, "'", "''") & _
                     "' AND LABOR_CODE ='" & Replace(pLaborCode, "'", "''") & _
                    "' ")

            ' A count above zero means the key is already taken.
            Return SQLCommander.GetScalarInteger(.Value.Trim, "") > 0

        End With

    End Function


#End Region

#Region "IGenPartObjects"

    ''' <summary>
    ''' Shared by all instances, so the SyncLock in DataPortal_Insert covers the whole type.
    ''' </summary>
    Private Shared _lockObj As New Object

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        ' newId must hold all three colon-separated parts, as in "100:10:MECH".
        Dim MatchItems As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim jpNum As String = MatchItems.Item(0).Value.Trim
        Dim jpTask As String = MatchItems.Item(1).Value.Trim
        Dim laborCode As String = MatchItems.Item(2).Value.Trim
        Return CloneJPL(jpNum, jpTask, laborCode)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        ' Delegates to the shared GetBO, which parses the ID and fetches from the database.
        Return GetBO(id)

    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return StandardReferenceCommands()

    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        ' Returns the namespace-qualified type name.
        Return GetType(JPL).ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        ' Passes the full type name through the Leaf extension.
        Return GetType(JPL).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        ' Supplies the read-only info list as this object's query list.
        Return JPLInfoList.GetJPLInfoList
    End Function

#End Region

End Class
End Namespace
