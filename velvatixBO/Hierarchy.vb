' Defines Hierarchy, a CSLA editable business object for one hierarchy row. The row holds a parent
' id, a code, a description, a data type and id, a filter rule, ten HNc text slots, five decimals,
' and an update stamp and user. Each writable property checks write rights, turns Nothing into an
' empty string and raises PropertyHasChanged only on a real change, which is what makes IsDirty
' true for Save. BuildHierarchy can wrap any other object as a Hierarchy node; that object is kept
' in _dataItem and then drives DataType, DataId and GetDictionary. The shared factory methods send
' Criteria through the DataPortal to the create, fetch and delete methods of the data-access part
' of the class.
Imports System.Data.SqlClient

Imports Csla

Imports velvatix.Helper

<Serializable()> _
  Partial Public Class Hierarchy
  Inherits BusinessBase(Of Hierarchy)
  Implements velvatix.Helper.IGenPartObject
  Implements IComparable
  Implements IDocLink

#Region " Criteria "
      ''' <summary>
      ''' Carries only the id through the data portal. It must be serializable because the portal
      ''' may send it to a server.
      ''' </summary>
      <Serializable()> _
     Private Class Criteria
          Public _hId As String = String.Empty

          Public Sub New(ByVal pHId As String)
              _hId = pHId
          End Sub
      End Class
#End Region

#Region " Business Properties "

      ''' <summary>
      ''' Business-entity code taken from the context at construction and appended to every table
      ''' and procedure name.
      ''' </summary>
      Private _DTB As String = String.Empty
      Private _hId As String = String.Empty
      Private _parentId As String = String.Empty
      Private _hCode As String = String.Empty
      Private _descriptn As String = String.Empty
      Private _dataType As String = String.Empty
      Private _dataId As String = String.Empty
      Private _filterRule As String = String.Empty
      Private _hType As String = String.Empty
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
      Private _value1 As Decimal
      Private _value2 As Decimal
      Private _value3 As Decimal
      Private _value4 As Decimal
      Private _value5 As Decimal
      Private _updated As Integer
      Private _updatedBy As String = String.Empty
      ''' <summary>
      ''' Object wrapped by BuildHierarchy; when set, it overrides the stored data type and id.
      ''' FetchObject never assigns it, so objects loaded from the table keep it Nothing.
      ''' </summary>
      Private _dataItem As Object = Nothing

  ''' <summary>
  ''' Marked as primary key and identity for data-bound controls. It is read-only because the id is
  ''' set only by the data-access code, as on insert.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, True)> _
  Public ReadOnly Property HId() As String
    Get
      Return _hId
    End Get
  End Property

      ''' <summary>
      ''' All the text setters follow this pattern. CanWriteProperty with True throws when writing
      ''' is not allowed. Nothing is stored as an empty string so later Equals and Trim calls have a
      ''' value. PropertyHasChanged marks the object dirty and reruns that property's rules, and it
      ''' is called only when the value differs.
      ''' </summary>
      Public Property ParentId() As String
          Get
              Return _parentId
          End Get
      Set(ByVal value As String)
          CanWriteProperty("ParentId", True)
          If value Is Nothing Then value = String.Empty
          If Not _parentId.Equals(value) Then
              _parentId = value
              PropertyHasChanged("ParentId")
          End If
      End Set
      End Property

      Public Property HCode() As String
          Get
              Return _hCode
          End Get
      Set(ByVal value As String)
          CanWriteProperty("HCode", True)
          If value Is Nothing Then value = String.Empty
          If Not _hCode.Equals(value) Then
              _hCode = value
              PropertyHasChanged("HCode")
          End If
      End Set
      End Property

      Public Property Descriptn() As String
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

      ''' <summary>
      ''' Reports the schema name of the wrapped object's type when one is attached, else the stored
      ''' DATA_TYPE; this is the value that gets saved.
      ''' </summary>
      Public ReadOnly Property DataType() As String
          Get
              If _dataItem Is Nothing Then
                  Return _dataType
              Else
                  Return _dataItem.GetType.ToClassSchemaName
              End If
          End Get
      End Property

      ''' <summary>
      ''' Reports the wrapped object's ToString when one is attached, else the stored DATA_ID; this
      ''' is the value that gets saved.
      ''' </summary>
      Public ReadOnly Property DataId() As String
          Get
              If _dataItem Is Nothing Then
                  Return _dataId
              Else
                  Return _dataItem.ToString
              End If
          End Get
      End Property

      Public Property FilterRule() As String
          Get
              Return _filterRule
          End Get
      Set(ByVal value As String)
          CanWriteProperty("FilterRule", True)
          If value Is Nothing Then value = String.Empty
          If Not _filterRule.Equals(value) Then
              _filterRule = value
              PropertyHasChanged("FilterRule")
          End If
      End Set
      End Property

      Public Property HType() As String
          Get
              Return _hType
          End Get
      Set(ByVal value As String)
          CanWriteProperty("HType", True)
          If value Is Nothing Then value = String.Empty
          If Not _hType.Equals(value) Then
              _hType = value
              PropertyHasChanged("HType")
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

      ''' <summary>
      ''' Value1 and Formula both read and write _value1, but each raises its change under its own
      ''' name.
      ''' </summary>
      Public Property Value1() As Decimal
          Get
              Return _value1
          End Get
      Set(ByVal value As Decimal)
          CanWriteProperty("Value1", True)
          If Not _value1.Equals(value) Then
              _value1 = value
              PropertyHasChanged("Value1")
          End If
      End Set
      End Property

      Public Property Formula() As Decimal
          Get
              Return _value1
          End Get
          Set(ByVal value As Decimal)
              CanWriteProperty("Formula", True)
              If Not _value1.Equals(value) Then
                  _value1 = value
                  PropertyHasChanged("Formula")
              End If
          End Set
      End Property

      Public Property Value2() As Decimal
          Get
              Return _value2
          End Get
      Set(ByVal value As Decimal)
          CanWriteProperty("Value2", True)
          If Not _value2.Equals(value) Then
              _value2 = value
              PropertyHasChanged("Value2")
          End If
      End Set
      End Property

      Public Property Value3() As Decimal
          Get
              Return _value3
          End Get
      Set(ByVal value As Decimal)
          CanWriteProperty("Value3", True)
          If Not _value3.Equals(value) Then
              _value3 = value
              PropertyHasChanged("Value3")
          End If
      End Set
      End Property

      Public Property Value4() As Decimal
          Get
              Return _value4
          End Get
      Set(ByVal value As Decimal)
          CanWriteProperty("Value4", True)
          If Not _value4.Equals(value) Then
              _value4 = value
              PropertyHasChanged("Value4")
          End If
      End Set
      End Property

      Public Property Value5() As Decimal
          Get
              Return _value5
          End Get
      Set(ByVal value As Decimal)
          CanWriteProperty("Value5", True)
          If Not _value5.Equals(value) Then
              _value5 = value
              PropertyHasChanged("Value5")
          End If
      End Set
      End Property

      ''' <summary>
      ''' Turns the integer UPDATED stamp into display text through SmartDate, which is built from
      ''' the number's string form.
      ''' </summary>
      Public ReadOnly Property Updated() As String
          Get
              Dim sd As New velvatix.Helper.SmartDate(_updated.ToString)
              Return sd.Text
          End Get
      End Property

      Public ReadOnly Property UpdatedBy() As String
          Get
              Return _updatedBy
          End Get
      End Property

#End Region

  ''' <summary>
  ''' CSLA uses this id for the object's equality and identity.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object

    Return _hId

  End Function

      ''' <summary>
      ''' Compares the trimmed id with the trimmed text of the other object as strings, so ids order
      ''' as text: "10" against "9" returns -1 because "1" sorts before "9".
      ''' </summary>
      Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
          Dim compObj As String = IDObject.ToString
          Dim ctrlProp As String = compObj.Trim
          If _hId.Trim < ctrlProp Then
              Return -1
          ElseIf _hId.Trim > ctrlProp Then
              Return 1
          End If
          Return 0
      End Function

      ''' <summary>
      ''' Builds the dictionary from the wrapped object when one is present, so callers see its
      ''' fields rather than the node's.
      ''' </summary>
      Public Function GetDictionary() As Generic.Dictionary(Of String, String)
          If _dataItem IsNot Nothing Then Return BOFactory.Obj2Dictionary(_dataItem)
    Return BOFactory.Obj2Dictionary(Me)
  End Function

#Region " Validation "

  Private Sub AddSharedCommonRules()

  End Sub

  ''' <summary>
  ''' Rules come from the class schema's field list. Required fields get StringRequired at priority
  ''' 0, and fields with a pattern get RegExMatch at priority 1. Fields whose name is a code in
  ''' CATMAPInfoList get LKUInfoList.ContainsLiveCode at priority 2. Lower priorities run first.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()

    AddSharedCommonRules()

    For Each vField As BusinessRules.ClassField In BusinessRules.ClassSchema(Of Hierarchy)._fieldList
      If vField.Required Then
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, vField.FieldName, 0)
      End If
      If Not String.IsNullOrEmpty(vField.RegexPattern) Then
        ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(vField.FieldName, vField.RegexPattern), 1)
      End If
      If CATMAPInfoList.ContainsCode(vField.FieldName) Then
        ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, vField.FieldName, 2)
      End If
    Next

    MyBase.AddBusinessRules()

  End Sub

      ''' <summary>
      ''' Returns Data unchanged, without applying the definition, when it already is a Hierarchy.
      ''' Otherwise it creates a new node that wraps Data and puts parentIdx into ParentId. Code and
      ''' description come from an IInfo; failing that, ToString becomes the description unless Data
      ''' is a DataRowView. Finally the named HierarchyDefInfo maps Data onto the node.
      ''' </summary>
      Public Shared Function BuildHierarchy(ByVal pHierarchyDef As String, ByVal Data As Object, ByVal parentIdx As Integer) As Hierarchy
          'Build from HierarchyDef
          Dim bo As Hierarchy = TryCast(Data, Hierarchy)
          If bo Is Nothing Then
              bo = New Hierarchy
              bo._dataItem = Data
              ' The integer index becomes its text, so 3 gives "3", and it goes through the
              ' setter, which records the change.
              bo.ParentId = parentIdx
              Dim iBO As velvatix.Helper.IInfo = TryCast(Data, velvatix.Helper.IInfo)
              If iBO IsNot Nothing Then
                  bo.HCode = iBO.Code
                  bo.Descriptn = iBO.Description
              ElseIf Not (TypeOf (Data) Is DataRowView) Then
                  bo.Descriptn = Data.ToString
              End If
              Dim hd As velvatix.BO.HierarchyDefInfo = HierarchyDefInfoList.GetHierarchyDefInfo(pHierarchyDef)
              hd.MapObjectToHierachy(Data, bo)
              Return bo
          End If
          Return bo
      End Function
#End Region

#Region " Constructor "

      ''' <summary>
      ''' Private, so instances come only from the factory methods, the data portal or
      ''' BuildHierarchy. It captures the current business-entity code first.
      ''' </summary>
      Private Sub New()
          _DTB = Context.velvatixContext.CurrentBECode
      End Sub

#End Region

#Region " Factory Methods "

#Region "New"
      ''' <summary>
      ''' Returns an object straight from the constructor, skipping the portal's create step, so no
      ''' rules have been checked yet.
      ''' </summary>
      Public Shared Function BlankHierarchy() As Hierarchy
          Return New Hierarchy
      End Function

  ''' <summary>
  ''' Creates through the portal with id 0, which runs DataPortal_Create locally; the real id is
  ''' assigned on insert.
  ''' </summary>
  Public Shared Function NewHierarchy(ByVal pHId As String) As Hierarchy

      Return DataPortal.Create(Of Hierarchy)(New Criteria(0))

  End Function

      Public Shared Function NewBO(ByVal ID As String) As Hierarchy
          Return NewHierarchy(0)
      End Function
#End Region

#Region "Fetch"
  Public Shared Overloads Function GetHierarchy(ByVal pHId As String) As Hierarchy

    Return DataPortal.Fetch(Of Hierarchy)(New Criteria(pHId))

  End Function

      ''' <summary>
      ''' Trims the id before fetching.
      ''' </summary>
      Public Shared Function GetBO(ByVal ID As String) As Hierarchy
          Dim ctrlProp As String = ID.Trim
          Return GetHierarchy(ctrlProp)
      End Function
#End Region

#Region "Delete"
  ''' <summary>
  ''' Deletes by id through the portal, which reaches DataPortal_Delete without loading the object
  ''' first.
  ''' </summary>
  Public Shared Sub DeleteHierarchy(ByVal pHId As String)

    DataPortal.Delete(New Criteria(pHId))

  End Sub

#End Region

#End Region

End Class
