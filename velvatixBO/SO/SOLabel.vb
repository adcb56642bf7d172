' Keeps one set of label texts per business-entity code (twenty values, three display values and a
' total) and exposes them as editable CSLA properties. The texts are stored as attributes of a
' single XML string in a shared reference table. Fetch finds the row keyed by the current entity
' code and table code ZSL and parses that XML into the fields. Insert and update rebuild the XML
' from the fields and write it through one insert-update routine. The entity code is captured in
' the constructor and is the only key, so the criteria carry nothing. Creation is refused once a
' row exists, and Save clears the SOLabelInfo cache before persisting.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.SatResourceProxy

Namespace SO
<Serializable()> _
  Public Class SOLabel
    Inherits BusinessBase(Of SOLabel)
    Implements IGenPartObject, IComparable

#Region " Local Variables and Constants "

    ''' <summary>
    ''' Business-entity code read from the ambient context when the object is constructed. It fills
    ''' both the database column and the key-fields column of the stored row, so it alone decides
    ''' which record this object reads and writes.
    ''' </summary>
    Private _DTB As String = String.Empty
#End Region

    ''' <summary>
    ''' Public Constants
    ''' </summary>

    Public Const STR_ZSL As String = "ZSL"

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Backing fields start as empty strings and the setters turn Nothing into empty, so they are
    ''' never null; Insert calls Trim on each of them without a null check.
    ''' </summary>
    Private _value1 As String = String.Empty

    Public Property Value1() As String
      Get
        Return _value1
      End Get
      Set(ByVal value As String)
        ' With the second argument True, CSLA throws instead of returning False when the current
        ' user may not write this property, so the assignment below is skipped.
        CanWriteProperty("Value1", True)
        ' Turning null into empty keeps the field non-null and lets Equals below run without a
        ' null receiver.
        If value Is Nothing Then
          value = String.Empty
        End If
        ' The change is recorded only when the text really differs, so assigning the same value
        ' leaves the object clean. That matters because Save throws when nothing is dirty.
        If Not _value1.Equals(value) Then
          _value1 = value
          ' Marks the object dirty and re-runs any rules for this property. The same pattern
          ' repeats for every property below; only the name string differs, and it must match the
          ' property name exactly.
          PropertyHasChanged("Value1")
        End If

      End Set
    End Property
    Private _value2 As String = String.Empty

    Public Property Value2() As String
      Get
        Return _value2
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value2", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value2.Equals(value) Then
          _value2 = value
          PropertyHasChanged("Value2")
        End If

      End Set
    End Property
    Private _value3 As String = String.Empty

    Public Property Value3() As String
      Get
        Return _value3
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value3", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value3.Equals(value) Then
          _value3 = value
          PropertyHasChanged("Value3")
        End If

      End Set
    End Property
    Private _value4 As String = String.Empty

    Public Property Value4() As String
      Get
        Return _value4
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value4", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value4.Equals(value) Then
          _value4 = value
          PropertyHasChanged("Value4")
        End If

      End Set
    End Property
    Private _value5 As String = String.Empty

    Public Property Value5() As String
      Get
        Return _value5
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value5", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value5.Equals(value) Then
          _value5 = value
          PropertyHasChanged("Value5")
        End If

      End Set
    End Property
    Private _value6 As String = String.Empty

    Public Property Value6() As String
      Get
        Return _value6
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value6", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value6.Equals(value) Then
          _value6 = value
          PropertyHasChanged("Value6")
        End If

      End Set
    End Property
    Private _value7 As String = String.Empty

    Public Property Value7() As String
      Get
        Return _value7
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value7", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value7.Equals(value) Then
          _value7 = value
          PropertyHasChanged("Value7")
        End If

      End Set
    End Property
    Private _value8 As String = String.Empty

    Public Property Value8() As String
      Get
        Return _value8
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value8", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value8.Equals(value) Then
          _value8 = value
          PropertyHasChanged("Value8")
        End If

      End Set
    End Property
    Private _value9 As String = String.Empty

    Public Property Value9() As String
      Get
        Return _value9
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value9", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value9.Equals(value) Then
          _value9 = value
          PropertyHasChanged("Value9")
        End If

      End Set
    End Property
    Private _value10 As String = String.Empty

    Public Property Value10() As String
      Get
        Return _value10
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value10", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value10.Equals(value) Then
          _value10 = value
          PropertyHasChanged("Value10")
        End If

      End Set
    End Property

    Private _value11 As String = String.Empty

    Public Property Value11() As String
      Get
        Return _value11
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value11", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value11.Equals(value) Then
          _value11 = value
          PropertyHasChanged("Value11")
        End If

      End Set
    End Property
    Private _value12 As String = String.Empty

    Public Property Value12() As String
      Get
        Return _value12
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value12", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value12.Equals(value) Then
          _value12 = value
          PropertyHasChanged("Value12")
        End If

      End Set
    End Property
    Private _value13 As String = String.Empty

    Public Property Value13() As String
      Get
        Return _value13
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value13", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value13.Equals(value) Then
          _value13 = value
          PropertyHasChanged("Value13")
        End If

      End Set
    End Property
    Private _value14 As String = String.Empty

    Public Property Value14() As String
      Get
        Return _value14
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value14", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value14.Equals(value) Then
          _value14 = value
          PropertyHasChanged("Value14")
        End If

      End Set
    End Property
    Private _value15 As String = String.Empty

    Public Property Value15() As String
      Get
        Return _value15
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value15", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value15.Equals(value) Then
          _value15 = value
          PropertyHasChanged("Value15")
        End If

      End Set
    End Property
    Private _value16 As String = String.Empty

    Public Property Value16() As String
      Get
        Return _value16
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value16", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value16.Equals(value) Then
          _value16 = value
          PropertyHasChanged("Value16")
        End If

      End Set
    End Property
    Private _value17 As String = String.Empty

    Public Property Value17() As String
      Get
        Return _value17
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value17", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value17.Equals(value) Then
          _value17 = value
          PropertyHasChanged("Value17")
        End If

      End Set
    End Property
    Private _value18 As String = String.Empty

    Public Property Value18() As String
      Get
        Return _value18
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value18", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value18.Equals(value) Then
          _value18 = value
          PropertyHasChanged("Value18")
        End If

      End Set
    End Property
    Private _value19 As String = String.Empty

    Public Property Value19() As String
      Get
        Return _value19
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value19", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value19.Equals(value) Then
          _value19 = value
          PropertyHasChanged("Value19")
        End If

      End Set
    End Property
    Private _value20 As String = String.Empty

    Public Property Value20() As String
      Get
        Return _value20
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Value20", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _value20.Equals(value) Then
          _value20 = value
          PropertyHasChanged("Value20")
        End If

      End Set
    End Property

    ''' <summary>
    ''' The three display values follow the same null-to-empty and change-detection pattern and are
    ''' stored as the _dispVal1 to _dispVal3 attributes.
    ''' </summary>
    Private _dispVal1 As String = String.Empty

    Public Property DispVal1() As String
      Get
        Return _dispVal1
      End Get
      Set(ByVal value As String)
        CanWriteProperty("DispVal1", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _dispVal1.Equals(value) Then
          _dispVal1 = value
          PropertyHasChanged("DispVal1")
        End If

      End Set
    End Property
    Private _dispVal2 As String = String.Empty

    Public Property DispVal2() As String
      Get
        Return _dispVal2
      End Get
      Set(ByVal value As String)
        CanWriteProperty("DispVal2", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _dispVal2.Equals(value) Then
          _dispVal2 = value
          PropertyHasChanged("DispVal2")
        End If

      End Set
    End Property
    Private _dispVal3 As String = String.Empty

    Public Property DispVal3() As String
      Get
        Return _dispVal3
      End Get
      Set(ByVal value As String)
        CanWriteProperty("DispVal3", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _dispVal3.Equals(value) Then
          _dispVal3 = value
          PropertyHasChanged("DispVal3")
        End If

      End Set
    End Property

    ''' <summary>
    ''' Stored as the _totalVal attribute. It is held as text like the other labels and is not
    ''' computed from them here.
    ''' </summary>
    Private _totalVal As String = String.Empty

    Public Property TotalVal() As String
      Get
        Return _totalVal
      End Get
      Set(ByVal value As String)
        CanWriteProperty("TotalVal", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _totalVal.Equals(value) Then
          _totalVal = value
          PropertyHasChanged("TotalVal")
        End If

      End Set
    End Property

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Returns the same constant for every instance, so CSLA sees all SOLabel objects as having one
    ''' identity. That matches the single stored record per entity code.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
      ' Hack for doing String ID values!
      Return String.Format("POLAB")

    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

      Dim obj As String = IDObject.ToString

      Return 0

    End Function

#End Region

#Region " Validation Rules "


#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Private so that callers go through the factory methods. The data portal also builds
    ''' instances with this constructor, so _DTB comes from the context of whichever side creates
    ''' the object.
    ''' </summary>
    Private Sub New()
      _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
    End Sub

    

    ''' <summary>
    ''' Factory method. Creates a new <see cref="SOLabel" /> object.
    ''' </summary>
    ''' <returns>A reference to the created <see cref="SOLabel" /> object.</returns>
    Public Shared Function NewSOLabels() As SOLabel
      ' A row for this entity already exists, so a new object is refused with the access-denied
      ' resource message rather than allowed to overwrite it. Callers should use GetSOLabel in
      ' that case.
      If SOLabel.KeyDuplicated Then
        Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("SOLabels")))
      End If
      ' DataPortal_Create runs locally (see RunLocal below), so only the existence check above
      ' needs a portal round trip.
      Return DataPortal.Create(Of SOLabel)(New Criteria())

    End Function

    ''' <summary>
    ''' Builds an instance directly with the private constructor. This skips the data portal, the
    ''' existence check and the rule check done on creation.
    ''' </summary>
    Public Shared Function BlankSOLabel() As SOLabel
      Dim newSOLabel As New SOLabel

      Return newSOLabel

    End Function

    ''' <summary>
    ''' Factory method. Creates a new <see cref="SOLabel" /> object.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As SOLabel
      ' The ID argument is not used; the record is always chosen by the current entity code.
      Return NewSOLabels()
    End Function

    ''' <summary>
    ''' Factory method. Loads the <see cref="SOLabel" /> object.
    ''' </summary>
    Public Shared Function GetSOLabel() As SOLabel
      ' Fetch takes an empty Criteria because the key is the _DTB captured when the portal
      ' constructs the object.
      Return DataPortal.Fetch(Of SOLabel)(New Criteria)
    End Function
    
    Public Shared Function GetBO(ByVal ID As String) As SOLabel
      ' ID is ignored here as well; this overload exists to fit the string-ID calling convention.
      Return GetSOLabel()
    End Function

    Public Shared Sub DeleteSOLabels()
      ' Goes through the criteria-based delete, which is also where DataPortal_DeleteSelf routes.
      DataPortal.Delete(New Criteria)
    End Sub

    Public Overrides Function Save() As SOLabel
      ' A clean object is rejected with the NOTDIRTY message instead of being sent to the portal.
      If Not Me.IsDirty Then

        Throw New Validation.ValidationException(ResStr("NOTDIRTY"))

      End If
      ' IsSavable also covers broken validation rules and a busy object, so an invalid object
      ' fails here with the INVALID message.
      If Not Me.IsSavable Then

        Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("POLabels")))

      End If
      ' The cache is cleared before the base save runs, so readers of SOLabelInfo reload even if
      ' the save below then fails.
      SOLabelInfo.InvalidateCache()
      ' Commits any open edit levels so the saved state includes edits made under BeginEdit.
      Me.ApplyEdit()
      Return MyBase.Save()

    End Function

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Has no fields because the key is taken from the context; it exists only to select the
    ''' matching DataPortal overloads.
    ''' </summary>
    <Serializable()> _
     Private Class Criteria

      Public Sub New()


      End Sub

    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client, and since no rules are added, CheckRules leaves the
    ''' new object valid with all fields empty.
    ''' </summary>
    <Csla.RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
      ValidationRules.CheckRules()
    End Sub
    ''' <summary>
    ''' Holds the raw XML text between steps: Fetch reads it from the row and Insert builds it
    ''' before writing. It is a class-level field, so it travels with the serialized object.
    ''' </summary>
    Dim _data As Object = String.Empty

    ''' <summary>
    ''' Loads properties from a the database.
    ''' </summary>
    ''' <param name="criteria">A <see cref="Criteria" /> containing load criteria.</param>
    ''' <remarks></remarks>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

      ' The data context is obtained through ContextManager and released at the end of the Using
      ' block.
      Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

        ' Matches the row by entity code, by table code ZSL, and by key fields equal to the same
        ' entity code. Take 1 means at most one row is read even if several match.
        Dim r = From _SOLabels In ctx.DataContext.velvatix_RFMSCs _
                Where _SOLabels.VELVATIX_DB = _DTB AndAlso _SOLabels.VELVATIX_TB = STR_ZSL AndAlso _SOLabels.KEY_FIELDS = _DTB _
                Take 1

        ' With no matching row the loop body never runs, and every field keeps the empty string
        ' set at construction.
        For Each row In r
          ' Trailing padding from the stored column is removed before parsing.
          _data = row.PSM_DATA.TrimEnd()
          Try
            ' If the text is not valid XML, Parse throws before any field is assigned, so all
            ' fields stay empty and the error goes only to the log.
            Dim doclement As XElement = XElement.Parse(_data)
            ' Each attribute name is the backing-field name, exactly as written by
            ' DataPortal_Insert; renaming a field on only one side leaves that value empty after a
            ' reload.
            _value1 = Nz(doclement.@_value1, String.Empty).Trim
            _value2 = Nz(doclement.@_value2, String.Empty).Trim
            _value3 = Nz(doclement.@_value3, String.Empty).Trim
            _value4 = Nz(doclement.@_value4, String.Empty).Trim
            _value5 = Nz(doclement.@_value5, String.Empty).Trim
            _value6 = Nz(doclement.@_value6, String.Empty).Trim
            _value7 = Nz(doclement.@_value7, String.Empty).Trim
            _value8 = Nz(doclement.@_value8, String.Empty).Trim
            _value9 = Nz(doclement.@_value9, String.Empty).Trim
            _value10 = Nz(doclement.@_value10, String.Empty).Trim
            _value11 = Nz(doclement.@_value11, String.Empty).Trim
            _value12 = Nz(doclement.@_value12, String.Empty).Trim
            _value13 = Nz(doclement.@_value13, String.Empty).Trim
            _value14 = Nz(doclement.@_value14, String.Empty).Trim
            _value15 = Nz(doclement.@_value15, String.Empty).Trim
            _value16 = Nz(doclement.@_value16, String.Empty).Trim
            _value17 = Nz(doclement.@_value17, String.Empty).Trim
            _value18 = Nz(doclement.@_value18, String.Empty).Trim
            _value19 = Nz(doclement.@_value19, String.Empty).Trim
            _value20 = Nz(doclement.@_value20, String.Empty).Trim

            ' The display and total values use the same attribute-per-field layout as the twenty
            ' values above.
            _dispVal1 = Nz(doclement.@_dispVal1, String.Empty).Trim
            _dispVal2 = Nz(doclement.@_dispVal2, String.Empty).Trim
            _dispVal3 = Nz(doclement.@_dispVal3, String.Empty).Trim
            _totalVal = Nz(doclement.@_totalVal, String.Empty).Trim

          Catch ex As Exception
            ' The exception is logged and not rethrown, so Fetch still returns an object, with
            ' whatever values were set before the failure.
            TextLogger.Log(ex)

          End Try

        Next

      End Using

    End Sub


    ''' <summary>
    ''' Inserts a new <see cref="SOLabel" /> object in the database.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
      Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
        ' The key-fields column gets the entity code itself, which is what the Where clause in
        ' Fetch expects.
        Dim pKEY_FIELDS As String = _DTB

        ' Builds a single dt element whose 24 attributes carry the trimmed field values. ToString
        ' gives the text that Fetch later parses back.
        _data = <dt>
                  <%= New XAttribute("_value1", _value1.Trim) %>
                <%= New XAttribute("_value2", _value2.Trim) %>
                <%= New XAttribute("_value3", _value3.Trim) %>
                <%= New XAttribute("_value4", _value4.Trim) %>
                <%= New XAttribute("_value5", _value5.Trim) %>
                <%= New XAttribute("_value6", _value6.Trim) %>
                <%= New XAttribute("_value7", _value7.Trim) %>
                <%= New XAttribute("_value8", _value8.Trim) %>
                <%= New XAttribute("_value9", _value9.Trim) %>
                <%= New XAttribute("_value10", _value10.Trim) %>
                <%= New XAttribute("_value11", _value11.Trim) %>
                <%= New XAttribute("_value12", _value12.Trim) %>
                <%= New XAttribute("_value13", _value13.Trim) %>
                <%= New XAttribute("_value14", _value14.Trim) %>
                <%= New XAttribute("_value15", _value15.Trim) %>
                <%= New XAttribute("_value16", _value16.Trim) %>
                <%= New XAttribute("_value17", _value17.Trim) %>
                <%= New XAttribute("_value18", _value18.Trim) %>
                <%= New XAttribute("_value19", _value19.Trim) %>
                <%= New XAttribute("_value20", _value20.Trim) %>
                <%= New XAttribute("_dispVal1", _dispVal1.Trim) %>
                <%= New XAttribute("_dispVal2", _dispVal2.Trim) %>
                <%= New XAttribute("_dispVal3", _dispVal3.Trim) %>
                <%= New XAttribute("_totalVal", _totalVal.Trim) %>
                </dt>.ToString


        ' Passes the entity code, the ZSL table code, the key, an empty string, today's date
        ' converted by ToSunDate and the XML text. Both insert and update reach the database only
        ' through this call.
        ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, STR_ZSL, pKEY_FIELDS, String.Empty, Today.ToSunDate, CStr(_data))


      End Using
    End Sub




    ''' <summary>
    ''' Updates in the database all changes made to the <see cref="SOLabel" /> object.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
      ' Update reuses Insert, so one insert-update call handles both new and existing records.
      DataPortal_Insert()
    End Sub


    ''' <summary>
    ''' Self deletes the <see cref="SOLabel" /> object from database.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
      ' Self-delete passes a fresh empty Criteria, since the key is the entity code rather than
      ' anything held in the criteria.
      DataPortal_Delete(New Criteria)
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
    End Sub

    Public Shared Function Exists() As Boolean
      ' Only delegates, so the answer reflects the same entity-wide check used to block creation.
      Return KeyDuplicated()
    End Function

    Public Shared Function KeyDuplicated() As Boolean

      Dim cmd As ExistsCommand
      ' The command is sent through the data portal; its entity code is set when it is
      ' constructed, before it is sent.
      cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand)
      Return cmd.Exists

    End Function


    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO

      ' Returns this same instance instead of a copy, and newId is not used.
      Return Me

    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
      ' Calls the shared GetBO, which ignores id and fetches a new object for the current entity
      ' code; the instance this is called on is not changed.
      Return Me.GetBO(id)
    End Function

    Function myCommands() As String() Implements IGenPartObject.myCommands
      ' In VB the array bound is the upper index, so aCommands(0) has length 1, giving a single
      ' entry of Amend.
      Dim aCommands(0) As String
      aCommands(0) = "Amend"
      Return aCommands
    End Function

    Function myFullName() As String Implements IGenPartObject.myFullName
      Return GetType(SOLabel).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
      Return Leaf(GetType(SOLabel).ToString)
    End Function

    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
      Return Nothing
    End Function

    <Serializable()> _
       Private Class ExistsCommand
      Inherits CommandBase

      ''' <summary>
      ''' Public so the value is serialized with the command and is available inside
      ''' DataPortal_Execute on the portal side.
      ''' </summary>
      Public _DTB As String = String.Empty

      Private mExists As Boolean

      Public ReadOnly Property Exists() As Boolean
        Get
          Return mExists
        End Get
      End Property

      Public Sub New()
        ' Captured in the constructor, so the entity code is the one in effect where the command
        ' is created.
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()

      End Sub

      Protected Overrides Sub DataPortal_Execute()

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
          ' Filters only on entity code and table code, without the key-fields condition that
          ' Fetch uses, so any ZSL row for this entity counts.
          Dim r = From _row In ctx.DataContext.velvatix_RFMSCs _
                 Where _row.VELVATIX_DB = _DTB AndAlso _row.VELVATIX_TB = STR_ZSL
          ' Count runs as a query on the database, and any count above zero sets mExists; for
          ' example, two stale rows and one current row still give True.
          mExists = r.Count > 0

        End Using
      End Sub

    End Class

#End Region

  End Class




End Namespace
