' Stand-in for CSLA .NET 3.x (not served here): the non-generic business base and core interfaces.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports Csla.Validation

Namespace Csla.Core

    Public Interface ISavable
        Function Save() As Object
    End Interface

    ''' <summary>Marks a business object that can live in an editable list.</summary>
    Public Interface IEditableBusinessObject
    End Interface

    ''' <summary>One-level undo, cascaded from a parent into its child objects and lists.</summary>
    Friend Interface IUndoable
        Sub UndoBegin()
        Sub UndoApply()
        Sub UndoCancel()
    End Interface

    Public Class RemovingItemEventArgs
        Inherits EventArgs
        Public Sub New(removingItem As Object)
            Me.RemovingItem = removingItem
        End Sub
        Public ReadOnly Property RemovingItem As Object
    End Class

    ''' <summary>A binding list that refuses changes while IsReadOnly is True (the default).</summary>
    <Serializable>
    Public MustInherit Class ReadOnlyBindingList(Of C)
        Inherits BindingList(Of C)

        Private _isReadOnly As Boolean = True

        Protected Sub New()
            IsReadOnly = True
        End Sub

        Public Property IsReadOnly As Boolean
            Get
                Return _isReadOnly
            End Get
            Protected Set(value As Boolean)
                _isReadOnly = value
                AllowEdit = Not value
                AllowNew = Not value
                AllowRemove = Not value
            End Set
        End Property

        Private Sub CheckWritable()
            If _isReadOnly Then Throw New NotSupportedException("The list is read-only")
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As C)
            CheckWritable()
            MyBase.InsertItem(index, item)
        End Sub
        ''' <summary>
        ''' No RemovingItem event is raised before an item goes; in CSLA this list derives from
        ''' ExtendedBindingList, whose RemoveItem raises RemovingItem with a RemovingItemEventArgs
        ''' first.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            CheckWritable()
            MyBase.RemoveItem(index)
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As C)
            CheckWritable()
            MyBase.SetItem(index, item)
        End Sub
        Protected Overrides Sub ClearItems()
            CheckWritable()
            MyBase.ClearItems()
        End Sub
    End Class

    ''' <summary>
    ''' State (new, dirty, deleted, child), validation, one-level undo and property-change
    ''' notification of an editable business object. Its public properties are exactly the six
    ''' state columns that object exports drop.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BusinessBase
        Implements INotifyPropertyChanged, IEditableObject, IEditableBusinessObject, IUndoable

        Private _isNew As Boolean = True
        Private _isDirty As Boolean = True
        Private _isDeleted As Boolean
        Private _isChild As Boolean
        Private _editLevel As Integer
        Private _snapshot As Dictionary(Of String, Object)
        Private _validationRules As ValidationRules
        <NonSerialized> Private _parent As Object
        <NonSerialized> Private _propertyChanged As PropertyChangedEventHandler

        Protected Sub New()
            InitRules()
        End Sub

        Private Sub InitRules()
            If _validationRules Is Nothing Then _validationRules = New ValidationRules
            _validationRules.SetTarget(Me, Sub()
                                               AddBusinessRules()
                                           End Sub)
            AddInstanceBusinessRules()
            AddAuthorizationRules()
        End Sub

#Region " State "

        Public ReadOnly Property IsNew As Boolean
            Get
                Return _isNew
            End Get
        End Property

        Public ReadOnly Property IsDeleted As Boolean
            Get
                Return _isDeleted
            End Get
        End Property

        Public Overridable ReadOnly Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
        End Property

        Public Overridable ReadOnly Property IsValid As Boolean
            Get
                Return _validationRules.IsValid
            End Get
        End Property

        Public Overridable ReadOnly Property IsSavable As Boolean
            Get
                Return IsDirty AndAlso IsValid
            End Get
        End Property

        Public Overridable ReadOnly Property BrokenRulesCollection As BrokenRulesCollection
            Get
                Return _validationRules.BrokenRules
            End Get
        End Property

        Friend ReadOnly Property IsChild As Boolean
            Get
                Return _isChild
            End Get
        End Property

        Friend ReadOnly Property EditLevel As Integer
            Get
                Return _editLevel
            End Get
        End Property

        ''' <summary>The list that holds this object, if any.</summary>
        Protected ReadOnly Property Parent As Object
            Get
                Return _parent
            End Get
        End Property

        Friend Sub SetParent(parent As Object)
            _parent = parent
        End Sub

        Protected Overridable Sub MarkNew()
            _isNew = True
            _isDeleted = False
            MarkDirty()
        End Sub

        Protected Overridable Sub MarkOld()
            _isNew = False
            MarkClean()
        End Sub

        Protected Sub MarkDeleted()
            _isDeleted = True
            MarkDirty()
        End Sub

        Protected Sub MarkDirty()
            MarkDirty(False)
        End Sub

        Protected Sub MarkDirty(suppressEvent As Boolean)
            _isDirty = True
            If Not suppressEvent Then OnPropertyChanged(String.Empty)
        End Sub

        Protected Sub MarkClean()
            _isDirty = False
        End Sub

        Protected Sub MarkAsChild()
            _isChild = True
        End Sub

        Friend Sub PortalMarkNew()
            MarkNew()
        End Sub
        Friend Sub PortalMarkOld()
            MarkOld()
        End Sub
        Friend Sub DeleteChild()
            MarkDeleted()
        End Sub

#End Region

#Region " Properties and rules "

        Protected ReadOnly Property ValidationRules As ValidationRules
            Get
                Return _validationRules
            End Get
        End Property

        Protected Overridable Sub AddBusinessRules()
        End Sub
        Protected Overridable Sub AddInstanceBusinessRules()
        End Sub
        Protected Overridable Sub AddAuthorizationRules()
        End Sub

        ''' <summary>Checks the property's rules, marks the object dirty and raises PropertyChanged.</summary>
        Protected Overridable Sub PropertyHasChanged(propertyName As String)
            _validationRules.CheckRules(propertyName)
            MarkDirty(True)
            OnPropertyChanged(propertyName)
        End Sub

        ''' <summary>As above, for the property whose accessor calls it.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Protected Overridable Sub PropertyHasChanged()
            PropertyHasChanged(CallingPropertyName())
        End Sub

        ''' <summary>No authorization rules are defined, so every property may be read and written.</summary>
        Public Overridable Function CanReadProperty(propertyName As String) As Boolean
            ' CSLA's version checks the object's authorization rules, so a read can be denied
            ' there, but never here unless a subclass overrides this.
            Return True
        End Function
        Public Function CanReadProperty(propertyName As String, throwOnFalse As Boolean) As Boolean
            Dim ok As Boolean = CanReadProperty(propertyName)
            If Not ok AndAlso throwOnFalse Then Throw New Security.SecurityException("Property get not allowed: " & propertyName)
            Return ok
        End Function
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Function CanReadProperty(throwOnFalse As Boolean) As Boolean
            Return CanReadProperty(CallingPropertyName(), throwOnFalse)
        End Function

        Public Overridable Function CanWriteProperty(propertyName As String) As Boolean
            ' As with reads, CSLA would check the authorization rules; here every write passes
            ' unless a subclass overrides this.
            Return True
        End Function
        Public Function CanWriteProperty(propertyName As String, throwOnFalse As Boolean) As Boolean
            Dim ok As Boolean = CanWriteProperty(propertyName)
            If Not ok AndAlso throwOnFalse Then Throw New Security.SecurityException("Property set not allowed: " & propertyName)
            Return ok
        End Function
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Function CanWriteProperty(throwOnFalse As Boolean) As Boolean
            Return CanWriteProperty(CallingPropertyName(), throwOnFalse)
        End Function

        ''' <summary>The property whose get_X/set_X accessor is on the stack above this class.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Friend Shared Function CallingPropertyName() As String
            Dim st As New StackTrace(2, False)
            For i As Integer = 0 To st.FrameCount - 1
                Dim m As MethodBase = st.GetFrame(i).GetMethod()
                If m IsNot Nothing AndAlso (m.Name.StartsWith("set_") OrElse m.Name.StartsWith("get_")) Then Return m.Name.Substring(4)
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' All handlers are held in one non-serialized field, so a clone or deserialized copy
        ''' starts with none; CSLA keeps handlers whose targets are serializable in a separate
        ''' serialized field so they survive cloning.
        ''' </summary>
        Public Custom Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
            AddHandler(value As PropertyChangedEventHandler)
                _propertyChanged = DirectCast([Delegate].Combine(_propertyChanged, value), PropertyChangedEventHandler)
            End AddHandler
            RemoveHandler(value As PropertyChangedEventHandler)
                _propertyChanged = DirectCast([Delegate].Remove(_propertyChanged, value), PropertyChangedEventHandler)
            End RemoveHandler
            RaiseEvent(sender As Object, e As PropertyChangedEventArgs)
                If _propertyChanged IsNot Nothing Then _propertyChanged(sender, e)
            End RaiseEvent
        End Event

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region " Identity "

        Protected MustOverride Function GetIdValue() As Object

        Friend Function IdValue() As Object
            Return GetIdValue()
        End Function

#End Region

#Region " Undo (one level) "

        Private Function UndoFields() As IEnumerable(Of FieldInfo)
            Dim result As New List(Of FieldInfo)
            Dim t As Type = Me.GetType()
            While t IsNot GetType(BusinessBase)
                For Each f As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    ' Only non-serialized and delegate-typed fields are left out of the snapshot;
                    ' CSLA also leaves out fields marked with its NotUndoable attribute.
                    If Not f.IsNotSerialized AndAlso Not GetType([Delegate]).IsAssignableFrom(f.FieldType) Then result.Add(f)
                Next
                t = t.BaseType
            End While
            Return result
        End Function

        Private Sub Cascade(action As Action(Of IUndoable))
            For Each f As FieldInfo In UndoFields()
                Dim child As IUndoable = TryCast(f.GetValue(Me), IUndoable)
                If child IsNot Nothing Then action(child)
            Next
        End Sub

        Private Sub UndoBegin() Implements IUndoable.UndoBegin
            ' A second call while a level is open does nothing, so undo is one level deep; CSLA's
            ' BeginEdit pushes a new snapshot and raises EditLevel on each call, and each
            ' CancelEdit or ApplyEdit pops one.
            If _editLevel > 0 Then Return
            _editLevel = 1
            _snapshot = New Dictionary(Of String, Object) From {{"isNew", _isNew}, {"isDirty", _isDirty}, {"isDeleted", _isDeleted}}
            For Each f As FieldInfo In UndoFields()
                _snapshot(f.DeclaringType.FullName & "." & f.Name) = f.GetValue(Me)
            Next
            Cascade(Sub(c) c.UndoBegin())
        End Sub

        Private Sub UndoApply() Implements IUndoable.UndoApply
            If _editLevel = 0 Then Return
            _editLevel = 0
            _snapshot = Nothing
            Cascade(Sub(c) c.UndoApply())
        End Sub

        Private Sub UndoCancel() Implements IUndoable.UndoCancel
            If _editLevel = 0 Then Return
            Dim snap As Dictionary(Of String, Object) = _snapshot
            _editLevel = 0
            _snapshot = Nothing
            For Each f As FieldInfo In UndoFields()
                Dim value As Object = Nothing
                If snap.TryGetValue(f.DeclaringType.FullName & "." & f.Name, value) Then f.SetValue(Me, value)
            Next
            _isNew = CBool(snap("isNew"))
            _isDirty = CBool(snap("isDirty"))
            _isDeleted = CBool(snap("isDeleted"))
            Cascade(Sub(c) c.UndoCancel())
            _validationRules.CheckRules()
            OnPropertyChanged(String.Empty)
        End Sub

        ''' <summary>
        ''' An edit level can be opened here only through IEditableObject, as there is no public
        ''' BeginEdit; CSLA offers a public BeginEdit as well.
        ''' </summary>
        Private Sub IEditableObject_BeginEdit() Implements IEditableObject.BeginEdit
            UndoBegin()
        End Sub
        Private Sub IEditableObject_EndEdit() Implements IEditableObject.EndEdit
            ApplyEdit()
        End Sub
        Private Sub IEditableObject_CancelEdit() Implements IEditableObject.CancelEdit
            CancelEdit()
        End Sub

        ''' <summary>Commits an open edit level (no-op when none is open).</summary>
        Public Overridable Sub ApplyEdit()
            UndoApply()
        End Sub

        ''' <summary>Restores the values held when the edit level was opened (no-op when none is open).</summary>
        Public Overridable Sub CancelEdit()
            UndoCancel()
        End Sub

#End Region

#Region " Data portal hooks "

        Protected Overridable Sub DataPortal_Fetch(criteria As Object)
            Throw New NotSupportedException("DataPortal_Fetch is not implemented by " & Me.GetType().Name)
        End Sub
        Protected Overridable Sub DataPortal_Insert()
            Throw New NotSupportedException("DataPortal_Insert is not implemented by " & Me.GetType().Name)
        End Sub
        Protected Overridable Sub DataPortal_Update()
            Throw New NotSupportedException("DataPortal_Update is not implemented by " & Me.GetType().Name)
        End Sub
        Protected Overridable Sub DataPortal_DeleteSelf()
            Throw New NotSupportedException("DataPortal_DeleteSelf is not implemented by " & Me.GetType().Name)
        End Sub
        Protected Overridable Sub DataPortal_OnDataPortalInvokeComplete(e As DataPortalEventArgs)
        End Sub

        ''' <summary>The update step of Save: delete, insert or update, then the new state.</summary>
        Friend Sub PortalUpdate()
            If _isDeleted Then
                If Not _isNew Then DataPortal_DeleteSelf()
                MarkNew()
            Else
                If _isNew Then DataPortal_Insert() Else DataPortal_Update()
                MarkOld()
            End If
        End Sub

#End Region

#Region " Serialization "

        <OnDeserialized>
        Private Sub OnDeserializedHandler(context As StreamingContext)
            InitRules()
            OnDeserialized(context)
        End Sub

        Protected Overridable Sub OnDeserialized(context As StreamingContext)
        End Sub

#End Region

    End Class

End Namespace
