''' <summary>
''' Manage SQL connection with reference to scope. This is almost resemble to
''' reference counting of garbage collection
''' </summary>
''' <remarks>
''' From ADO.NET Connection Pooling introduces: <see cref="Http://msdn.microsoft.com/en-us/library/8xx3tyca(v=VS.71).aspx"/>
''' 
''' Connection string is a key for pooling
'''  Pooling attribute in connectionstring could be turned on/off using pooling=true 
'''  (by default) or pooling=false
'''  
'''  . Timeout related attributes: Connection Timeout, Max Pool Size, Min Pool Size . 
'''  Transaction related attribute: Enlist - Tells connection to automatically enlist 
'''  in caller's thread's transaction context. From QA side, I will test Transaction and 
'''  Connection timeout settings as these two set of features may require additional 
'''  stress to the product.
'''  
''' The first potential problem of connection pooling is the connection leak. Developers 
''' can use SqlConnection without closing it (which wasn't properly put inside a using statement). 
''' When goes to Garbage collector, the finalizer can kick in if the connection is opened. The 
''' destructor is the so-called safeguard code in .NET that close unclosed connection. 
''' If you forget to close the connection and the underlying connection object remains active, 
''' the garbage collector does not stumble on it and the database connection remains active too. 
''' If you forget to close database connections and the Garbage Collector's finalizer is invoked 
''' without having the connection object properly disposed, then the database server might run out 
''' of connections due to all those orphaned connections. Bad performance, degradation. Yet 
''' another challenge developers face.
''' 
'''  what a joy, leaking connections does more than giving you performance headaches. 
''' Imagine having a SQL Server with few connections allowed. Leaving the connection 
''' open might lock some pages that can be accessed later on by your stored procedure. 
''' This would trigger a SQL blocking and the performance of the application would 
''' hecatomb.
''' </remarks>
Public Class ConnectionManager
    Implements IDisposable

    ''' <summary>
    ''' One lock shared by all managers guards both the context lookup and the reference count.
    ''' </summary>
    Private Shared _lock As Object = New Object
#Region " Manager"

    Public Shared Function GetManager() As ConnectionManager
        Return GetManager(velvatix.Helper.Database.LanletecConnection)
    End Function ' GetManager

    ''' <summary>
    ''' Keeps one manager per connection string in the CSLA local context, keyed on the exact
    ''' string. Every call adds a reference, so each call must be paired with exactly one Dispose.
    ''' </summary>
    Public Shared Function GetManager(ByVal conn As String) As ConnectionManager
        SyncLock _lock
            Dim result As ConnectionManager
            result = Nothing
            If Csla.ApplicationContext.LocalContext.Contains("__db:" & conn) Then
                result = CType(Csla.ApplicationContext.LocalContext.Item("__db:" & conn), ConnectionManager)

            Else
                result = New ConnectionManager(conn)
                Csla.ApplicationContext.LocalContext.Item("__db:" & conn) = result
            End If
            ' Runs for new and cached managers alike, so a new manager starts with a count of one.
            result.AddRef()
            Return result
        End SyncLock
    End Function ' GetManagaer
#End Region

#Region " Connection"

    Private _connection As SqlClient.SqlConnection
    Private _connectionString As String
    ''' <summary>
    ''' Opens at once. If Open throws, the exception leaves GetManager before anything is stored in
    ''' the context.
    ''' </summary>
    Private Sub New(ByVal connectionString As String)
        Me._connectionString = connectionString
        Me._connection = (New SqlClient.SqlConnection)
        Me._connection.ConnectionString = connectionString
        Me._connection.Open()
    End Sub
    Public ReadOnly Property Connection() As SqlClient.SqlConnection
        Get
            Return Me._connection
        End Get
    End Property
    Private _refCount As Integer
    ''' <summary>
    ''' Takes no lock of its own; it is only called from GetManager while the shared lock is held.
    ''' </summary>
    Private Sub AddRef()
        Me._refCount = (Me._refCount + 1)
    End Sub
    ''' <summary>
    ''' The connection closes and the context entry is removed only when the last reference is
    ''' released. For example, two GetManager calls need two Dispose calls before the connection
    ''' closes.
    ''' </summary>
    Private Sub DeRef()
        SyncLock _lock
            Me._refCount = (Me._refCount - 1)
            If (Me._refCount = 0) Then
                Me._connection.Dispose()
                Csla.ApplicationContext.LocalContext.Remove("__db:" & Me._connectionString)
            End If
        End SyncLock
    End Sub
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.DeRef()
    End Sub

End Class  ' ConectionManager
