' Stand-in for CSLA .NET 3.x (not served here): read-only, editable and editable-root lists.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Csla

    <Serializable>
    Public MustInherit Class ReadOnlyListBase(Of T As ReadOnlyListBase(Of T, C), C)
        Inherits Core.ReadOnlyBindingList(Of C)

        Protected Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' An editable list of child objects: removed children go to DeletedList (marked deleted),
    ''' each child's Parent is the list, and Save runs the list's DataPortal_Update.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BusinessListBase(Of T As BusinessListBase(Of T, C), C As Core.IEditableBusinessObject)
        Inherits BindingList(Of C)
        Implements Core.ISavable, Core.IUndoable, ICloneable

        Private ReadOnly _deletedList As New List(Of C)
        Private _isChild As Boolean

        Protected Sub New()
        End Sub

        Protected ReadOnly Property DeletedList As List(Of C)
            Get
                Return _deletedList
            End Get
        End Property

        Protected Sub MarkAsChild()
            _isChild = True
        End Sub

        Private Shared Function Bo(item As C) As Core.BusinessBase
            Return TryCast(item, Core.BusinessBase)
        End Function

        Public Overridable ReadOnly Property IsDirty As Boolean
            Get
                Return _deletedList.Count > 0 OrElse Items.Any(Function(i) Bo(i) IsNot Nothing AndAlso Bo(i).IsDirty)
            End Get
        End Property

        Public Overridable ReadOnly Property IsValid As Boolean
            Get
                Return Items.All(Function(i) Bo(i) Is Nothing OrElse Bo(i).IsValid)
            End Get
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As C)
            If Bo(item) IsNot Nothing Then Bo(item).SetParent(Me)
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item As C = Me(index)
            MyBase.RemoveItem(index)
            DeleteChild(item)
        End Sub

        Protected Overrides Sub ClearItems()
            Dim old As New List(Of C)(Items)
            MyBase.ClearItems()
            For Each item As C In old
                DeleteChild(item)
            Next
        End Sub

        Private Sub DeleteChild(item As C)
            If Bo(item) IsNot Nothing Then Bo(item).DeleteChild()
            _deletedList.Add(item)
        End Sub

        ''' <summary>Commits the children's open edit levels.</summary>
        Public Sub ApplyEdit()
            CType(Me, Core.IUndoable).UndoApply()
        End Sub

        Private Sub UndoBegin() Implements Core.IUndoable.UndoBegin
            For Each i As Core.IUndoable In Items.OfType(Of Core.IUndoable)()
                i.UndoBegin()
            Next
        End Sub
        Private Sub UndoApply() Implements Core.IUndoable.UndoApply
            For Each i As Core.IUndoable In Items.OfType(Of Core.IUndoable)()
                i.UndoApply()
            Next
        End Sub
        ''' <summary>
        ''' Only items still in the list are cancelled; removed children stay in DeletedList. CSLA's
        ''' list also restores children removed at the cancelled edit level and drops children added
        ''' at it.
        ''' </summary>
        Private Sub UndoCancel() Implements Core.IUndoable.UndoCancel
            For Each i As Core.IUndoable In Items.OfType(Of Core.IUndoable)()
                i.UndoCancel()
            Next
        End Sub

        Public Overridable Function Save() As T
            If _isChild Then Throw New NotSupportedException("A child list can not be saved directly")
            If Not IsValid Then Throw New Validation.ValidationException("The list is not valid and can not be saved")
            If IsDirty Then Return DirectCast(DataPortal.Update(Me), T)
            Return DirectCast(Me, T)
        End Function

        Private Function ISavable_Save() As Object Implements Core.ISavable.Save
            Return Save()
        End Function

        Public Overridable Function Clone() As T
            Return DeepCopy(DirectCast(Me, T))
        End Function

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        Protected Overridable Sub DataPortal_Update()
            Throw New NotSupportedException("DataPortal_Update is not implemented by " & Me.GetType().Name)
        End Sub

        <OnDeserialized>
        Private Sub OnDeserializedHandler(context As StreamingContext)
            For Each item As C In Items.Concat(_deletedList)
                If Bo(item) IsNot Nothing Then Bo(item).SetParent(Me)
            Next
        End Sub

    End Class

    ''' <summary>A list of root objects, each saved on its own (SaveItem) and deleted as soon as it is removed.</summary>
    <Serializable>
    Public Class EditableRootListBase(Of T As {Core.IEditableBusinessObject, Core.ISavable})
        Inherits BindingList(Of T)

        Public Overridable Sub SaveItem(index As Integer)
            Dim item As T = Me(index)
            Dim u As Core.IUndoable = TryCast(item, Core.IUndoable)
            If u IsNot Nothing Then u.UndoApply()
            Dim saved As T = DirectCast(item.Save(), T)
            If Not ReferenceEquals(saved, item) Then Me(index) = saved
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item As T = Me(index)
            Dim bo As Core.BusinessBase = TryCast(item, Core.BusinessBase)
            If bo IsNot Nothing Then
                bo.ApplyEdit()
                bo.DeleteChild()
            End If
            item.Save()
            MyBase.RemoveItem(index)
        End Sub

    End Class

    ''' <summary>A filtered view over a list: enumerates the items whose property text contains the filter text.</summary>
    Public Class FilteredBindingList(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _source As IList(Of T)
        Private _property As PropertyDescriptor
        Private _filter As Object

        ''' <summary>
        ''' This stub is only an enumerable view with no count, indexer or list-change events,
        ''' unlike CSLA's FilteredBindingList, which is itself a bindable list over its source.
        ''' </summary>
        Public Sub New(list As IList(Of T))
            _source = list
        End Sub

        Public Sub ApplyFilter(propertyName As String, filter As Object)
            _property = TypeDescriptor.GetProperties(GetType(T)).Find(propertyName, False)
            _filter = filter
        End Sub

        Private Function Matches(item As T) As Boolean
            If _property Is Nothing OrElse _filter Is Nothing Then Return True
            Dim value As Object = _property.GetValue(item)
            Return value IsNot Nothing AndAlso value.ToString().Contains(_filter.ToString())
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _source.Where(AddressOf Matches).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
