' Holds one hierarchy definition as an editable CSLA object and moves it between memory and the
' velvatix_RFMSC table. The factory methods start every path: NewHierarchyDef first checks the
' database for the key and then runs DataPortal_Create locally, while GetHierarchyDef runs
' DataPortal_Fetch, which decompresses PSM_DATA and parses it back into the private fields. Save
' sends the object to DataPortal_Insert or DataPortal_Update, which both pack the fields into one
' XML element, compress it and call the same stored procedure. The business entity code is
' captured once, when the object is constructed, and every read, write and delete is scoped by it.
' The HierarchyDefInfoList cache is cleared on the client in Save and on the server when a data
' portal call completes, so cached lists pick up the change.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports System.Security
Imports System.Windows.Forms
Imports velvatix.BO.s3s
Imports System.ComponentModel ' Needed for the DataObjectMethod Attribute
Imports velvatix.BO.BusinessRules

''' <summary>
''' A hierarchy definition is stored as one row of the shared velvatix_RFMSC table, keyed by
''' business entity code, the HIE tag and the definition key. All other fields travel as attributes
''' of one compressed XML element in PSM_DATA.
''' </summary>
<Serializable()> _
Public Class HierarchyDef
    Inherits BusinessBase(Of HierarchyDef)
    Implements velvatix.Helper.IGenPartObject, IComparable, IDocLink

#Region " Business Methods "

    ' the fields below are defined in the csla template, modifie in the Criteria region as well
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' This tag tells hierarchy definitions apart from other records in velvatix_RFMSC. Changing it
    ''' hides every stored definition.
    ''' </summary>
    Public Const STR_HIE As String = "HIE"
    'table fields
    Private _hierarchyDef As String = String.Empty
    ''' <summary>
    ''' Every text field starts as String.Empty, and each setter turns Nothing into String.Empty, so
    ''' the Trim and TrimEnd calls in FetchObject and AddInsertParameters never meet a null field.
    ''' </summary>
    Private _name As String = String.Empty
    Private _nodeSource As String = String.Empty
    Private _code As String = String.Empty
    Private _desc As String = String.Empty
    ''' <summary>
    ''' HNc0 to HNc9 and their captions are ten parallel slots with no logic of their own. Adding a
    ''' slot means a new field, a property, a line in FetchObject and an attribute in
    ''' AddInsertParameters, with the attribute name spelled exactly the same in both places.
    ''' </summary>
    Private _hNc0 As String = String.Empty
    Private _hNc1 As String = String.Empty
    Private _hNc2 As String = String.Empty
    Private _hNc3 As String = String.Empty
    Private _hNc4 As String = String.Empty
    Private _hNc5 As String = String.Empty
    Private _hNc6 As String = String.Empty
    Private _hNc7 As String = String.Empty
    Private _hNc8 As String = String.Empty
    Private _hNc9 As String = String.Empty
    ''' <summary>
    ''' Value1 to Value5 and their captions follow the same pattern as the HNc slots and are stored
    ''' as plain text attributes.
    ''' </summary>
    Private _value1 As String = String.Empty
    Private _value2 As String = String.Empty
    Private _value3 As String = String.Empty
    Private _value4 As String = String.Empty
    Private _value5 As String = String.Empty
    Private _hNc0Caption As String = String.Empty
    Private _hNc1Caption As String = String.Empty
    Private _hNc2Caption As String = String.Empty
    Private _hNc3Caption As String = String.Empty
    Private _hNc4Caption As String = String.Empty
    Private _hNc5Caption As String = String.Empty
    Private _hNc6Caption As String = String.Empty
    Private _hNc7Caption As String = String.Empty
    Private _hNc8Caption As String = String.Empty
    Private _hNc9Caption As String = String.Empty
    Private _value1Caption As String = String.Empty
    Private _value2Caption As String = String.Empty
    Private _value3Caption As String = String.Empty
    Private _value4Caption As String = String.Empty
    Private _value5Caption As String = String.Empty
    ''' <summary>
    ''' Kept as text rather than Boolean because it is stored as an XML attribute; the
    ''' ShowCheckBoxes property converts it in both directions.
    ''' </summary>
    Private _showCheckBoxes As String = String.Empty
    ''' <summary>
    ''' Marks cym as the primary key for data binding, not an identity column. It is read-only, so
    ''' the key can only be set through Criteria, CloneHierarchyDef or FetchObject.
    ''' </summary>
    <ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property cym() As String
      Get
        Return _hierarchyDef
      End Get
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty is called with True, so a caller without write permission gets an
            ' exception before any value is changed.
            CanWriteProperty("Name", True)
            ' Nothing is stored as String.Empty. Assigning Nothing to a property that is already
            ' empty therefore changes nothing and does not mark the object dirty.
            If value Is Nothing Then value = String.Empty
            ' The equality check keeps an assignment of the same text from marking the object
            ' dirty or re-running the property's validation rules. PropertyHasChanged does both,
            ' and every property below follows this same pattern.
            If Not _name.Equals(value) Then
                _name = value
                PropertyHasChanged("Name")
            End If
        End Set
    End Property

    Public Property NodeSource() As String
        Get
            Return _nodeSource
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NodeSource", True)
            If value Is Nothing Then value = String.Empty
            If Not _nodeSource.Equals(value) Then
                _nodeSource = value
                PropertyHasChanged("NodeSource")
            End If
        End Set
    End Property

    Public Property Code() As String
        Get
            Return _code
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Code", True)
            If value Is Nothing Then value = String.Empty
            If Not _code.Equals(value) Then
                _code = value
                PropertyHasChanged("Code")
            End If
        End Set
    End Property

    Public Property Desc() As String
        Get
            Return _desc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Desc", True)
            If value Is Nothing Then value = String.Empty
            If Not _desc.Equals(value) Then
                _desc = value
                PropertyHasChanged("Desc")
            End If
        End Set
    End Property

    Public Property HNc0() As String
        Get
            Return _hNc0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc0", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc0.Equals(value) Then
                _hNc0 = value
                PropertyHasChanged("HNc0")
            End If
        End Set
    End Property

    Public Property HNc1() As String
        Get
            Return _hNc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc1.Equals(value) Then
                _hNc1 = value
                PropertyHasChanged("HNc1")
            End If
        End Set
    End Property

    Public Property HNc2() As String
        Get
            Return _hNc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc2.Equals(value) Then
                _hNc2 = value
                PropertyHasChanged("HNc2")
            End If
        End Set
    End Property

    Public Property HNc3() As String
        Get
            Return _hNc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc3.Equals(value) Then
                _hNc3 = value
                PropertyHasChanged("HNc3")
            End If
        End Set
    End Property

    Public Property HNc4() As String
        Get
            Return _hNc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc4.Equals(value) Then
                _hNc4 = value
                PropertyHasChanged("HNc4")
            End If
        End Set
    End Property

    Public Property HNc5() As String
        Get
            Return _hNc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc5.Equals(value) Then
                _hNc5 = value
                PropertyHasChanged("HNc5")
            End If
        End Set
    End Property

    Public Property HNc6() As String
        Get
            Return _hNc6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc6", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc6.Equals(value) Then
                _hNc6 = value
                PropertyHasChanged("HNc6")
            End If
        End Set
    End Property

    Public Property HNc7() As String
        Get
            Return _hNc7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc7", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc7.Equals(value) Then
                _hNc7 = value
                PropertyHasChanged("HNc7")
            End If
        End Set
    End Property

    Public Property HNc8() As String
        Get
            Return _hNc8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc8", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc8.Equals(value) Then
                _hNc8 = value
                PropertyHasChanged("HNc8")
            End If
        End Set
    End Property

    Public Property HNc9() As String
        Get
            Return _hNc9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc9", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc9.Equals(value) Then
                _hNc9 = value
                PropertyHasChanged("HNc9")
            End If
        End Set
    End Property

    Public Property Value1() As String
        Get
            Return _value1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value1", True)
            If value Is Nothing Then value = String.Empty
            If Not _value1.Equals(value) Then
                _value1 = value
                PropertyHasChanged("Value1")
            End If
        End Set
    End Property

    Public Property Value2() As String
        Get
            Return _value2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value2", True)
            If value Is Nothing Then value = String.Empty
            If Not _value2.Equals(value) Then
                _value2 = value
                PropertyHasChanged("Value2")
            End If
        End Set
    End Property

    Public Property Value3() As String
        Get
            Return _value3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value3", True)
            If value Is Nothing Then value = String.Empty
            If Not _value3.Equals(value) Then
                _value3 = value
                PropertyHasChanged("Value3")
            End If
        End Set
    End Property

    Public Property Value4() As String
        Get
            Return _value4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value4", True)
            If value Is Nothing Then value = String.Empty
            If Not _value4.Equals(value) Then
                _value4 = value
                PropertyHasChanged("Value4")
            End If
        End Set
    End Property

    Public Property Value5() As String
        Get
            Return _value5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value5", True)
            If value Is Nothing Then value = String.Empty
            If Not _value5.Equals(value) Then
                _value5 = value
                PropertyHasChanged("Value5")
            End If
        End Set
    End Property

    Public Property HNc0Caption() As String
        Get
            Return _hNc0Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc0Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc0Caption.Equals(value) Then
                _hNc0Caption = value
                PropertyHasChanged("HNc0Caption")
            End If
        End Set
    End Property

    Public Property HNc1Caption() As String
        Get
            Return _hNc1Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc1Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc1Caption.Equals(value) Then
                _hNc1Caption = value
                PropertyHasChanged("HNc1Caption")
            End If
        End Set
    End Property

    Public Property HNc2Caption() As String
        Get
            Return _hNc2Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc2Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc2Caption.Equals(value) Then
                _hNc2Caption = value
                PropertyHasChanged("HNc2Caption")
            End If
        End Set
    End Property

    Public Property HNc3Caption() As String
        Get
            Return _hNc3Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc3Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc3Caption.Equals(value) Then
                _hNc3Caption = value
                PropertyHasChanged("HNc3Caption")
            End If
        End Set
    End Property

    Public Property HNc4Caption() As String
        Get
            Return _hNc4Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc4Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc4Caption.Equals(value) Then
                _hNc4Caption = value
                PropertyHasChanged("HNc4Caption")
            End If
        End Set
    End Property

    Public Property HNc5Caption() As String
        Get
            Return _hNc5Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc5Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc5Caption.Equals(value) Then
                _hNc5Caption = value
                PropertyHasChanged("HNc5Caption")
            End If
        End Set
    End Property

    Public Property HNc6Caption() As String
        Get
            Return _hNc6Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc6Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc6Caption.Equals(value) Then
                _hNc6Caption = value
                PropertyHasChanged("HNc6Caption")
            End If
        End Set
    End Property

    Public Property HNc7Caption() As String
        Get
            Return _hNc7Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc7Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc7Caption.Equals(value) Then
                _hNc7Caption = value
                PropertyHasChanged("HNc7Caption")
            End If
        End Set
    End Property

    Public Property HNc8Caption() As String
        Get
            Return _hNc8Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc8Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc8Caption.Equals(value) Then
                _hNc8Caption = value
                PropertyHasChanged("HNc8Caption")
            End If
        End Set
    End Property

    Public Property HNc9Caption() As String
        Get
            Return _hNc9Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("HNc9Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _hNc9Caption.Equals(value) Then
                _hNc9Caption = value
                PropertyHasChanged("HNc9Caption")
            End If
        End Set
    End Property

    Public Property Value1Caption() As String
        Get
            Return _value1Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value1Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _value1Caption.Equals(value) Then
                _value1Caption = value
                PropertyHasChanged("Value1Caption")
            End If
        End Set
    End Property

    Public Property Value2Caption() As String
        Get
            Return _value2Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value2Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _value2Caption.Equals(value) Then
                _value2Caption = value
                PropertyHasChanged("Value2Caption")
            End If
        End Set
    End Property

    Public Property Value3Caption() As String
        Get
            Return _value3Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value3Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _value3Caption.Equals(value) Then
                _value3Caption = value
                PropertyHasChanged("Value3Caption")
            End If
        End Set
    End Property

    Public Property Value4Caption() As String
        Get
            Return _value4Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value4Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _value4Caption.Equals(value) Then
                _value4Caption = value
                PropertyHasChanged("Value4Caption")
            End If
        End Set
    End Property

    Public Property Value5Caption() As String
        Get
            Return _value5Caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value5Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _value5Caption.Equals(value) Then
                _value5Caption = value
                PropertyHasChanged("Value5Caption")
            End If
        End Set
    End Property

    Public Property ShowCheckBoxes() As Boolean
        Get
            ' Any stored value that begins with Y or 1 reads as True, so "Y", "Yes" and "1" are
            ' all True, while an empty value is False.
            Return _showCheckBoxes.MatchesRegExp("^Y|^1", True)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("ShowCheckBoxes", True)
            ' Compares the parsed Boolean rather than the raw text. Setting True on a record that
            ' holds "1" is therefore a no-op, and the "1" stays as it is.
            If Not ShowCheckBoxes.Equals(value) Then
                ' The setter only ever writes "Y" or String.Empty. A True value saved by this
                ' class therefore always round-trips as "Y".
                _showCheckBoxes = If(value, "Y", String.Empty)
                PropertyHasChanged("ShowCheckBoxes")
            End If
        End Set
    End Property

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two instances with the same key count as
    ''' the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _hierarchyDef
    End Function

    ''' <summary>
    ''' Orders by key after trimming both sides, using VB string comparison. For example, key "  A01
    ''' " compared with "A01" returns 0, and "A01" compared with "B" returns -1. A Nothing argument
    ''' throws on ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim t As String = IDObject.ToString
        Dim c As String = t.Trim
        If _hierarchyDef.Trim < c Then Return -1
        If _hierarchyDef.Trim > c Then Return 1
        Return 0
    End Function

    Private Sub AddSharedCommonRules()
        ' Use this method to add shared rules that apply to both create and edit.
        ' you call AddSharedCommonRules inside both AddBusinessRules and AddSharedCreateRules
    End Sub

    ''' <summary>
    ''' Builds the validation rules from the field schema of ClassSchema(Of HierarchyDef), so the
    ''' rules come from that schema list rather than from code in this class.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        ' add business rules valid for both create and edit.

        ' BusinessRules from DB/Schema
        For Each dbField As ClassField In velvatix.BO.BusinessRules.ClassSchema(Of HierarchyDef)._fieldList
            ' Required fields get the CSLA StringRequired rule at priority 0, so emptiness is
            ' checked before format or lookup.
            If dbField.Required Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, dbField.FieldName, 0)
            End If
            ' A field with a regex pattern in the schema gets a RegExMatch rule at priority 1;
            ' fields without a pattern are left alone.
            If Not String.IsNullOrEmpty(dbField.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                    New Csla.Validation.CommonRules.RegExRuleArgs(dbField.FieldName, dbField.RegexPattern), 1)
            End If
            Dim catMap As CATMAPInfo = Nothing
            ' Only fields that CATMAPInfoList reports as mapped get the lookup rule at priority 2,
            ' and that rule checks the value through LKUInfoList.ContainsLiveCode.
            If CATMAPInfoList.ContainsCode(dbField.FieldName, catMap) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, dbField.FieldName, 2)
            End If
        Next

        ' The base rules are added after the schema rules, so the schema rules are registered
        ' first.
        MyBase.AddBusinessRules()

    End Sub
#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' The business entity code is read here, once per instance, and every later query and write
    ''' uses it. An instance created under one entity code keeps reading and writing that entity's
    ''' rows even if the current context changes.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Skips the data portal and the duplicate check. The result has an empty key and its rules
    ''' have not been checked yet.
    ''' </summary>
    Public Shared Function BlankHierarchyDef() As HierarchyDef
        Return New HierarchyDef()
    End Function

    ''' <summary>
    ''' Refuses a key that already exists in the database for the current entity code, then creates
    ''' the object through the data portal with that key.
    ''' </summary>
    Public Shared Function NewHierarchyDef(ByVal pHierarchyDef As [String]) As HierarchyDef
        ' A duplicate key is reported as a SecurityException whose message is built from the
        ' NOACCESS and HierarchyDef resource strings, not as a validation error.
        If HierarchyDef.KeyDuplicated(pHierarchyDef) Then _
            Throw New Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("HierarchyDef")))
        Return DataPortal.Create(Of HierarchyDef)(New Criteria(pHierarchyDef))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As HierarchyDef
        ' Trims the ID before creating the object, so " X " and "X" name the same key. A Nothing
        ' ID throws here.
        Dim id1 = ID.Trim
        Return HierarchyDef.NewHierarchyDef(id1)
    End Function

    ''' <summary>
    ''' The key is passed as given, with no trimming; GetBO is the trimming entry point.
    ''' </summary>
    Public Shared Function GetHierarchyDef(ByVal pHierarchyDef As [String]) As HierarchyDef
        Return DataPortal.Fetch(Of HierarchyDef)(New Criteria(pHierarchyDef))
    End Function

    ''' <summary>
    ''' Trims the ID and then delegates to GetHierarchyDef. It is also what getBO1 calls for the
    ''' IGenPartObject interface.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As HierarchyDef
        Dim id1 = ID.Trim
        Return HierarchyDef.GetHierarchyDef(id1)
    End Function

    ''' <summary>
    ''' Deletes by key through the data portal without loading the object first. Deleting a key that
    ''' has no row raises no error.
    ''' </summary>
    Public Shared Sub DeleteHierarchyDef(ByVal pHierarchyDef As [String])
        DataPortal.Delete(New Criteria(pHierarchyDef))
    End Sub

    Public Overrides Function Save() As HierarchyDef
        ' Saving an unchanged object throws rather than silently doing nothing.
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        ' IsSavable also requires the object to be valid, so any broken rule from AddBusinessRules
        ' stops the save here.
        If Not Me.IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("HierarchyDef")))

        ' Commits any pending edit level so the saved state matches the state that was just
        ' validated.
        Me.ApplyEdit()
        ' Clears the list cache on the caller's side. DataPortal_OnDataPortalInvokeComplete clears
        ' it again on the server.
        HierarchyDefInfoList.InvalidateCache()
        ' The data portal returns a new instance. Callers must continue with the returned object,
        ' not with this one.
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies every field, gives the copy the new key and marks it new, so saving it writes a row
    ''' under the new key. Unlike NewHierarchyDef, no KeyDuplicated check runs here.
    ''' </summary>
    Public Function CloneHierarchyDef(ByVal pHierarchyDef As [String]) As HierarchyDef
        Dim obj = MyBase.Clone
        obj._hierarchyDef = pHierarchyDef
        ' MarkNew also makes the copy dirty, so it can be saved straight away without first
        ' changing any field.
        obj.MarkNew()
        obj.ApplyEdit()
        Return obj
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client, so no server round trip is made just to set the key.
    ''' </summary>
    <RunLocal()> _
    Private Shadows Sub DataPortal_Create(ByVal criteria As Criteria)
        _hierarchyDef = criteria._hierarchyDef
        ' Runs all rules at once so that a new object shows its broken rules, such as empty
        ' required fields, before the user edits anything.
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using mgr = ConnectionManager.GetManager
            Using cm = mgr.Connection.CreateSQLCommand
                cm.CommandText = "SELECT * FROM velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                ' _DTB was set in the constructor of the instance the data portal built, so the
                ' fetch reads rows of the entity code current at that point.
                cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                cm.Parameters.AddWithValue("@VELVATIX_TB", STR_HIE)
                ' Criteria can carry Nothing when a Nothing key was passed, and this turns it into
                ' an empty string before it reaches SQL.
                cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._hierarchyDef, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' At most one row is read. If no row matches, FetchObject is never called and
                    ' every field, including the key, keeps its empty default.
                    If dr.Read() Then
                        FetchObject(dr)
                        Me.MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the fields from one row: the key comes from KEY_FIELDS and everything else from the
    ''' attributes of the decompressed PSM_DATA XML.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        Dim keys = dr.GetString("KEY_FIELDS").TrimEnd
        ' Decompression is outside the Try, so corrupt compressed data throws out of the fetch
        ' instead of being logged.
        Dim Data = Compressor.Decompress(dr.GetString("PSM_DATA").TrimEnd)
        Try
            ' The key is assigned before the XML is parsed, so the object keeps its identity even
            ' when the data part cannot be parsed.
            _hierarchyDef = keys
            ' Fields are assigned one by one after the parse. If parsing throws, the exception is
            ' logged, all data fields stay empty and the fetch still succeeds.
            Dim xData = XElement.Parse(Data)

            ' The attribute axis yields Nothing for a missing attribute, and DNz with String.Empty
            ' covers that case. Records written before an attribute existed therefore load with
            ' that field empty.
            _name = xData.@_name.DNz(String.Empty).TrimEnd
            _nodeSource = xData.@_nodeSource.DNz(String.Empty).TrimEnd
            _code = xData.@_code.DNz(String.Empty).TrimEnd
            _desc = xData.@_desc.DNz(String.Empty).TrimEnd
            _hNc0 = xData.@_hNc0.DNz(String.Empty).TrimEnd
            _hNc1 = xData.@_hNc1.DNz(String.Empty).TrimEnd
            _hNc2 = xData.@_hNc2.DNz(String.Empty).TrimEnd
            _hNc3 = xData.@_hNc3.DNz(String.Empty).TrimEnd
            _hNc4 = xData.@_hNc4.DNz(String.Empty).TrimEnd
            _hNc5 = xData.@_hNc5.DNz(String.Empty).TrimEnd
            _hNc6 = xData.@_hNc6.DNz(String.Empty).TrimEnd
            _hNc7 = xData.@_hNc7.DNz(String.Empty).TrimEnd
            _hNc8 = xData.@_hNc8.DNz(String.Empty).TrimEnd
            _hNc9 = xData.@_hNc9.DNz(String.Empty).TrimEnd
            _value1 = xData.@_value1.DNz(String.Empty).TrimEnd
            _value2 = xData.@_value2.DNz(String.Empty).TrimEnd
            _value3 = xData.@_value3.DNz(String.Empty).TrimEnd
            _value4 = xData.@_value4.DNz(String.Empty).TrimEnd
            _value5 = xData.@_value5.DNz(String.Empty).TrimEnd
            _hNc0Caption = xData.@_hNc0Caption.DNz(String.Empty).TrimEnd
            _hNc1Caption = xData.@_hNc1Caption.DNz(String.Empty).TrimEnd
            _hNc2Caption = xData.@_hNc2Caption.DNz(String.Empty).TrimEnd
            _hNc3Caption = xData.@_hNc3Caption.DNz(String.Empty).TrimEnd
            _hNc4Caption = xData.@_hNc4Caption.DNz(String.Empty).TrimEnd
            _hNc5Caption = xData.@_hNc5Caption.DNz(String.Empty).TrimEnd
            _hNc6Caption = xData.@_hNc6Caption.DNz(String.Empty).TrimEnd
            _hNc7Caption = xData.@_hNc7Caption.DNz(String.Empty).TrimEnd
            _hNc8Caption = xData.@_hNc8Caption.DNz(String.Empty).TrimEnd
            _hNc9Caption = xData.@_hNc9Caption.DNz(String.Empty).TrimEnd
            _value1Caption = xData.@_value1Caption.DNz(String.Empty).TrimEnd
            _value2Caption = xData.@_value2Caption.DNz(String.Empty).TrimEnd
            _value3Caption = xData.@_value3Caption.DNz(String.Empty).TrimEnd
            _value4Caption = xData.@_value4Caption.DNz(String.Empty).TrimEnd
            _value5Caption = xData.@_value5Caption.DNz(String.Empty).TrimEnd
            _showCheckBoxes = xData.@_showCheckBoxes.DNz(String.Empty).TrimEnd
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller receives a partly filled
            ' object with no error.
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by all instances, so within one process only one insert or update runs at a time.
    ''' </summary>
    Private Shared _lockObj As New Object

    ''' <summary>
    ''' Inserts and updates both run through this method. The velvatix_RFMSC_InsertUpdate procedure
    ''' receives the same parameters in both cases.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        SyncLock _lockObj
            Using mgr = ConnectionManager.GetManager()
                Using cm = mgr.Connection.CreateSQLCommand()
                    ' The command runs as a stored procedure, so the parameter names set in
                    ' AddInsertParameters must match that procedure's parameters.
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_RFMSC_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Serializes all non-key fields into one XML element and fills in the six procedure
    ''' parameters. The attribute names here must match those FetchObject reads.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

        Dim cym1 = _hierarchyDef

        ' Values are trimmed on both ends on the way out, while FetchObject trims only the end on
        ' the way in. A value with leading spaces therefore loses them after one save and reload.
        Dim data = <dt
                       _name=<%= _name.Trim %>
                       _nodeSource=<%= _nodeSource.Trim %>
                       _code=<%= _code.Trim %>
                       _desc=<%= _desc.Trim %>
                       _hNc0=<%= _hNc0.Trim %>
                       _hNc1=<%= _hNc1.Trim %>
                       _hNc2=<%= _hNc2.Trim %>
                       _hNc3=<%= _hNc3.Trim %>
                       _hNc4=<%= _hNc4.Trim %>
                       _hNc5=<%= _hNc5.Trim %>
                       _hNc6=<%= _hNc6.Trim %>
                       _hNc7=<%= _hNc7.Trim %>
                       _hNc8=<%= _hNc8.Trim %>
                       _hNc9=<%= _hNc9.Trim %>
                       _value1=<%= _value1.Trim %>
                       _value2=<%= _value2.Trim %>
                       _value3=<%= _value3.Trim %>
                       _value4=<%= _value4.Trim %>
                       _value5=<%= _value5.Trim %>
                       _hNc0Caption=<%= _hNc0Caption.Trim %>
                       _hNc1Caption=<%= _hNc1Caption.Trim %>
                       _hNc2Caption=<%= _hNc2Caption.Trim %>
                       _hNc3Caption=<%= _hNc3Caption.Trim %>
                       _hNc4Caption=<%= _hNc4Caption.Trim %>
                       _hNc5Caption=<%= _hNc5Caption.Trim %>
                       _hNc6Caption=<%= _hNc6Caption.Trim %>
                       _hNc7Caption=<%= _hNc7Caption.Trim %>
                       _hNc8Caption=<%= _hNc8Caption.Trim %>
                       _hNc9Caption=<%= _hNc9Caption.Trim %>
                       _value1Caption=<%= _value1Caption.Trim %>
                       _value2Caption=<%= _value2Caption.Trim %>
                       _value3Caption=<%= _value3Caption.Trim %>
                       _value4Caption=<%= _value4Caption.Trim %>
                       _value5Caption=<%= _value5Caption.Trim %>
                       _showCheckBoxes=<%= _showCheckBoxes.Trim %>/>

        ' The whole element, attributes included, is compressed into the one PSM_DATA text value,
        ' so the individual fields cannot be queried in SQL.
        Dim ebData As String = Compressor.Compress(data.ToString) ' we use a simple compression to make data content less readible
        cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
        cm.Parameters.AddWithValue("@VELVATIX_TB", STR_HIE)
        ' The key is trimmed before it is stored, so " A01 " is written as "A01". Loading it again
        ' needs the trimmed key, which GetBO supplies.
        cm.Parameters.AddWithValue("@KEY_FIELDS", cym1.Trim)
        ' NodeSource is also passed untrimmed in its own LOOKUP column, alongside the trimmed copy
        ' inside the XML.
        cm.Parameters.AddWithValue("@LOOKUP", _nodeSource)
        cm.Parameters.AddWithValue("@UPDATED", Date.Today.ToSunDate)
        cm.Parameters.AddWithValue("@PSM_DATA", ebData)
    End Sub

    ''' <summary>
    ''' Updates reuse the insert path, so both go through the same stored procedure and the same
    ''' lock.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes using the object's current key, through the same method that DeleteHierarchyDef
    ''' reaches through Criteria.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_hierarchyDef))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using mgr = ConnectionManager.GetManager
            Using cm = mgr.Connection.CreateSQLCommand

                cm.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
                cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
                cm.Parameters.AddWithValue("@VELVATIX_TB", STR_HIE)
                ' A Nothing key is turned into an empty string, as in DataPortal_Fetch, so the
                ' delete always sends a string parameter.
                cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._hierarchyDef, String.Empty))
                ' The affected row count is ignored, so deleting a key that is not there completes
                ' without error.
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs after every data portal call on this type, including fetches.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Only the server side clears the cache here; the client side is covered by Save.
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then _
            HierarchyDefInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Answers from HierarchyDefInfoList rather than the database, so the result can differ from
    ''' KeyDuplicated, which queries the table.
    ''' </summary>
    Public Shared Function Exists(ByVal pHierarchyDef As String) As Boolean
        Dim cym As String = pHierarchyDef
        Dim bo As HierarchyDefInfo = Nothing
        ' The matched info object returned through bo is discarded; only the Boolean is used.
        Return HierarchyDefInfoList.ContainsCode(cym, bo)
    End Function

    ''' <summary>
    ''' Counts matching rows directly in the database, using the entity code current at call time
    ''' rather than an instance's _DTB.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pHierarchyDef As String) As Boolean
        ' The key is placed into the SQL text with each single quote doubled, so a key like O'Neil
        ' becomes 'O''Neil'. A Nothing key becomes an empty string.
        Dim sql = ("SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='" & Context.velvatixContext.CurrentBECode & _
                   "' AND VELVATIX_TB='" & STR_HIE & "' AND KEY_FIELDS='" & If(pHierarchyDef, String.Empty).Replace("'", "''") & "'").Trim
        ' Any count above zero is treated as a duplicate; a count of 1 returns True.
        Return SQLCommander.GetScalarInteger(sql, "") > 0
    End Function

    ''' <summary>
    ''' IGenPartObject entry for loading by ID. It goes through GetBO, so the ID is trimmed first.
    ''' </summary>
    Public Function getBO1(id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return HierarchyDef.GetBO(id)
    End Function

    ''' <summary>
    ''' Returns velvatix.Helper.Action.StandardReferenceCommands unchanged as this object's command
    ''' list.
    ''' </summary>
    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands
    End Function

    ''' <summary>
    ''' The full type name, including its namespace, as returned by GetType(...).ToString.
    ''' </summary>
    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(HierarchyDef).ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(HierarchyDef).ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the cached info list rather than a database query.
    ''' </summary>
    Public Function myQueryList() As IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return HierarchyDefInfoList.GetHierarchyDefInfoList()
    End Function

    ''' <summary>
    ''' Builds a document link as the transaction type, a # and then the key. With key REGION the
    ''' result is the Get_TransType text followed by #REGION.
    ''' </summary>
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        Return String.Format("{0}#{1}", Get_TransType(), _hierarchyDef)
    End Function

    ''' <summary>
    ''' Uses the runtime type, so a derived class would report its own name here, while myName
    ''' always reports HierarchyDef.
    ''' </summary>
    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return String.Format(Me.GetType.ToString.Leaf)

    End Function

#End Region

    ''' <summary>
    ''' IGenPartObject copy entry. The copy has the new key, is marked new and runs no duplicate
    ''' check.
    ''' </summary>
    Public Function CloneBO(newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return Me.CloneHierarchyDef(newId)
    End Function

    ''' <summary>
    ''' Serializable because the criteria object is passed through the data portal for create, fetch
    ''' and delete.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        ' Used when creating new instance from Criteria
        Public _hierarchyDef As String = String.Empty

        ''' <summary>
        ''' The key is stored exactly as passed, even if it is Nothing, which is why Fetch and
        ''' Delete fall back to String.Empty.
        ''' </summary>
        Public Sub New(ByVal pHierarchyDef As [String])
            _hierarchyDef = pHierarchyDef

        End Sub

    End Class

End Class
