' Stand-in for CSLA .NET 3.x (not served here): the data portal, run locally and synchronously.
Imports System.Reflection

Namespace Csla

    ''' <summary>Marks a DataPortal_XYZ method to run on the client. Everything runs locally here.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class RunLocalAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' These event arguments carry nothing in this stub, unlike CSLA's DataPortalEventArgs, which
    ''' carries the call's DataPortalContext.
    ''' </summary>
    Public Class DataPortalEventArgs
        Inherits EventArgs
        Friend Sub New()
        End Sub
    End Class

    ''' <summary>A data portal call failed; InnerException is the exception the business object threw.</summary>
    <Serializable>
    Public Class DataPortalException
        Inherits Exception
        ''' <summary>
        ''' The unwrapped business exception is kept only as InnerException here. CSLA's
        ''' DataPortalException also exposes it as BusinessException and carries the business
        ''' object.
        ''' </summary>
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    Public NotInheritable Class DataPortal

        Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly

        Private Sub New()
        End Sub

        Public Shared Function Create(Of T)(criteria As Object) As T
            Return DirectCast(Run("Create", GetType(T), criteria), T)
        End Function

        Public Shared Function Fetch(Of T)(criteria As Object) As T
            Return DirectCast(Run("Fetch", GetType(T), criteria), T)
        End Function

        ''' <summary>Fetches the business class in which the criteria class is nested.</summary>
        Public Shared Function Fetch(criteria As Object) As Object
            Return Run("Fetch", ObjectTypeOf(criteria), criteria)
        End Function

        ''' <summary>Deletes through the DataPortal_Delete of the class in which the criteria class is nested.</summary>
        Public Shared Sub Delete(criteria As Object)
            Run("Delete", ObjectTypeOf(criteria), criteria)
        End Sub

        Public Shared Function Execute(Of T As CommandBase)(obj As T) As T
            Try
                obj.PortalExecute()
                InvokeComplete(obj)
            Catch ex As Exception
                Throw Failed("Execute", ex)
            End Try
            Return obj
        End Function

        ''' <summary>The update behind Save: the same instance is returned, updated.</summary>
        Friend Shared Function Update(obj As Object) As Object
            Try
                Dim bo As Core.BusinessBase = TryCast(obj, Core.BusinessBase)
                If bo IsNot Nothing Then
                    bo.PortalUpdate()
                Else
                    Dim m As MethodInfo = FindMethod(obj.GetType(), "DataPortal_Update", Nothing, False)
                    If m Is Nothing Then Throw New NotSupportedException("DataPortal_Update is not implemented by " & obj.GetType().Name)
                    m.Invoke(obj, Nothing)
                End If
                InvokeComplete(obj)
            Catch ex As Exception
                Throw Failed("Update", ex)
            End Try
            Return obj
        End Function

        Private Shared Function ObjectTypeOf(criteria As Object) As Type
            Dim t As Type = If(criteria Is Nothing, Nothing, criteria.GetType().DeclaringType)
            If t Is Nothing Then Throw New ArgumentException("The criteria class must be nested in the business class")
            Return t
        End Function

        Private Shared Function Run(operation As String, objectType As Type, criteria As Object) As Object
            Try
                Dim obj As Object = Activator.CreateInstance(objectType, True)
                Dim m As MethodInfo = FindMethod(objectType, "DataPortal_" & operation, criteria, True)
                If m Is Nothing Then Throw New MissingMethodException(objectType.Name, "DataPortal_" & operation)
                m.Invoke(obj, New Object() {criteria})
                Dim bo As Core.BusinessBase = TryCast(obj, Core.BusinessBase)
                If bo IsNot Nothing Then
                    If operation = "Create" Then bo.PortalMarkNew()
                    If operation = "Fetch" Then bo.PortalMarkOld()
                End If
                ' Only the completion hook is called, and only on success. CSLA also calls
                ' DataPortal_OnDataPortalInvoke before the operation and
                ' DataPortal_OnDataPortalException when it fails, and this stub invokes neither.
                InvokeComplete(obj)
                Return obj
            Catch ex As Exception
                Throw Failed(operation, ex)
            End Try
        End Function

        Private Shared Function Failed(operation As String, ex As Exception) As Exception
            While TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing
                ex = ex.InnerException
            End While
            Return New DataPortalException(String.Format("DataPortal.{0} failed ({1})", operation, ex.Message), ex)
        End Function

        Private Shared Sub InvokeComplete(obj As Object)
            Dim e As New DataPortalEventArgs
            Dim m As MethodInfo = FindMethod(obj.GetType(), "DataPortal_OnDataPortalInvokeComplete", e, True)
            If m IsNot Nothing Then m.Invoke(obj, New Object() {e})
        End Sub

        ''' <summary>
        ''' Finds an instance method by name (any case, any access) along the class chain, either
        ''' without parameters or with one parameter that takes the argument; the most specific
        ''' parameter type wins, then the most derived declaration.
        ''' </summary>
        Private Shared Function FindMethod(t As Type, name As String, arg As Object, withArg As Boolean) As MethodInfo
            Dim best As MethodInfo = Nothing, bestType As Type = Nothing
            While t IsNot Nothing
                For Each m As MethodInfo In t.GetMethods(Flags)
                    If Not String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim ps As ParameterInfo() = m.GetParameters()
                    If Not withArg Then
                        If ps.Length = 0 AndAlso best Is Nothing Then best = m
                        Continue For
                    End If
                    If ps.Length <> 1 Then Continue For
                    Dim pt As Type = ps(0).ParameterType
                    If If(arg Is Nothing, pt.IsValueType, Not pt.IsInstanceOfType(arg)) Then Continue For
                    If best Is Nothing OrElse (pt IsNot bestType AndAlso bestType.IsAssignableFrom(pt)) Then
                        best = m
                        bestType = pt
                    End If
                Next
                t = t.BaseType
            End While
            Return best
        End Function

    End Class

    Public NotInheritable Class Utilities

        Private Sub New()
        End Sub

        ''' <summary>The item type of a list type (array element, IList(Of X)/IEnumerable(Of X), or typed indexer).</summary>
        Public Shared Function GetChildItemType(listType As Type) As Type
            If listType.IsArray Then Return listType.GetElementType()
            For Each i As Type In {listType}.Concat(listType.GetInterfaces())
                If i.IsGenericType AndAlso (i.GetGenericTypeDefinition() Is GetType(IList(Of )) OrElse i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of ))) Then Return i.GetGenericArguments()(0)
            Next
            Dim indexer As PropertyInfo = listType.GetProperties().FirstOrDefault(Function(p) p.Name = "Item" AndAlso p.GetIndexParameters().Length = 1 AndAlso p.GetIndexParameters()(0).ParameterType Is GetType(Integer))
            Return If(indexer Is Nothing OrElse indexer.PropertyType Is GetType(Object), Nothing, indexer.PropertyType)
        End Function

    End Class

End Namespace
