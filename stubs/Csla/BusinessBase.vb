' Stand-in for CSLA .NET 3.x (not served here): editable and read-only business objects, commands.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Csla

    Friend Module ObjectCloner
        ''' <summary>Deep copy through binary serialization (runs the OnDeserialized hooks).</summary>
        Friend Function DeepCopy(Of T)(obj As T) As T
            Using ms As New MemoryStream
                Dim bf As New BinaryFormatter
                bf.Serialize(ms, obj)
                ms.Position = 0
                Return DirectCast(bf.Deserialize(ms), T)
            End Using
        End Function
    End Module

    <Serializable>
    Public MustInherit Class BusinessBase(Of T As BusinessBase(Of T))
        Inherits Core.BusinessBase
        Implements Core.ISavable, ICloneable

        Protected Sub New()
        End Sub

        ''' <summary>Inserts, updates or deletes through the data portal; returns this same, updated object.</summary>
        Public Overridable Function Save() As T
            If IsChild Then Throw New NotSupportedException("A child object can not be saved directly")
            If EditLevel > 0 Then Throw New Validation.ValidationException("The object is still being edited and can not be saved")
            If Not IsValid AndAlso Not IsDeleted Then Throw New Validation.ValidationException("The object is not valid and can not be saved")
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

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj IsNot T Then Return False
            Dim id As Object = IdValue()
            If id Is Nothing Then Return MyBase.Equals(obj)
            Return id.Equals(DirectCast(obj, T).IdValue())
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim id As Object = IdValue()
            Return If(id Is Nothing, MyBase.GetHashCode(), id.GetHashCode())
        End Function

        Public Overrides Function ToString() As String
            Dim id As Object = IdValue()
            Return If(id Is Nothing, MyBase.ToString(), id.ToString())
        End Function

    End Class

    ''' <summary>
    ''' Unlike CSLA, where ReadOnlyBase also implements ICloneable, this class implements no
    ''' interface, so only the typed Clone makes a copy.
    ''' </summary>
    <Serializable>
    Public MustInherit Class ReadOnlyBase(Of T As ReadOnlyBase(Of T))

        Protected Sub New()
        End Sub

        Protected MustOverride Function GetIdValue() As Object

        ''' <summary>A deep copy (binary serialization).</summary>
        Public Overridable Function Clone() As T
            Return DeepCopy(DirectCast(Me, T))
        End Function

        ''' <summary>No authorization rules are defined, so every property may be read.</summary>
        Public Function CanReadProperty(propertyName As String, throwOnFalse As Boolean) As Boolean
            ' throwOnFalse is ignored because every read is allowed here; CSLA checks the
            ' authorization rules and throws a SecurityException when reading is denied and
            ' throwOnFalse is True.
            Return True
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj IsNot T Then Return False
            Dim id As Object = GetIdValue()
            If id Is Nothing Then Return MyBase.Equals(obj)
            Return id.Equals(DirectCast(obj, T).GetIdValue())
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim id As Object = GetIdValue()
            Return If(id Is Nothing, MyBase.GetHashCode(), id.GetHashCode())
        End Function

        Public Overrides Function ToString() As String
            Dim id As Object = GetIdValue()
            Return If(id Is Nothing, MyBase.ToString(), id.ToString())
        End Function

    End Class

    <Serializable>
    Public MustInherit Class CommandBase

        Protected Sub New()
        End Sub

        Protected Overridable Sub DataPortal_Execute()
            Throw New NotSupportedException("DataPortal_Execute is not implemented by " & Me.GetType().Name)
        End Sub

        Friend Sub PortalExecute()
            DataPortal_Execute()
        End Sub

    End Class

End Namespace
