Imports System.Data.Linq

''' <summary>
''' One LINQ to SQL DataContext per connection string and context type, kept in the CSLA local
''' context and reference-counted like ConnectionManager: every GetDataContext pairs with one
''' Dispose, and the context is disposed with the last reference.
''' </summary>
Public Class ContextManager(Of T As DataContext)
    Implements IDisposable

    Private Shared ReadOnly _lock As New Object
    Private ReadOnly _context As T
    Private ReadOnly _key As String
    Private _refCount As Integer

    Private Sub New(ByVal connectionString As String, ByVal key As String)
        _key = key
        _context = CType(Activator.CreateInstance(GetType(T), connectionString), T)
    End Sub

    Public Shared Function GetDataContext() As ContextManager(Of T)
        Return GetDataContext(velvatix.Helper.Database.LanletecConnection)
    End Function

    Public Shared Function GetDataContext(ByVal connectionString As String) As ContextManager(Of T)
        Dim key As String = "__ctx:" & GetType(T).FullName & ":" & connectionString
        SyncLock _lock
            Dim result = TryCast(Csla.ApplicationContext.LocalContext(key), ContextManager(Of T))
            If result Is Nothing Then
                result = New ContextManager(Of T)(connectionString, key)
                Csla.ApplicationContext.LocalContext(key) = result
            End If
            result._refCount += 1
            Return result
        End SyncLock
    End Function

    Public ReadOnly Property DataContext As T
        Get
            Return _context
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _lock
            _refCount -= 1
            If _refCount = 0 Then
                _context.Dispose()
                Csla.ApplicationContext.LocalContext.Remove(_key)
            End If
        End SyncLock
    End Sub

End Class
