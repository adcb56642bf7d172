' Stand-in for CSLA .NET 3.x (not served here): application context of the local data portal.
Imports System.Security.Principal
Imports System.Threading

Namespace Csla

    Public NotInheritable Class ApplicationContext

        Public Enum ExecutionLocations
            Client
            Server
        End Enum

        ' The add-in and its worksheet functions share one host process, so these two are process-wide.
        Private Shared ReadOnly _client As Hashtable = Hashtable.Synchronized(New Hashtable)
        Private Shared ReadOnly _global As Hashtable = Hashtable.Synchronized(New Hashtable)
        <ThreadStatic> Private Shared _local As Hashtable

        Private Sub New()
        End Sub

        ''' <summary>Everything runs in this process, so the portal is always on the client side.</summary>
        Public Shared ReadOnly Property ExecutionLocation As ExecutionLocations
            Get
                Return ExecutionLocations.Client
            End Get
        End Property

        ''' <summary>Process-wide values; a missing key reads as Nothing.</summary>
        Public Shared ReadOnly Property ClientContext As Hashtable
            Get
                Return _client
            End Get
        End Property

        Public Shared ReadOnly Property GlobalContext As Hashtable
            Get
                Return _global
            End Get
        End Property

        ''' <summary>Values private to the calling thread (e.g. ref-counted connections).</summary>
        Public Shared ReadOnly Property LocalContext As Hashtable
            Get
                If _local Is Nothing Then _local = New Hashtable
                Return _local
            End Get
        End Property

        ' One user per host process, like the contexts above: a later change of the thread principal
        ' (e.g. My.Application's first use sets the OS account) does not log the user out.
        Private Shared _user As IPrincipal

        Public Shared Property User As IPrincipal
            Get
                Return If(_user, Thread.CurrentPrincipal)
            End Get
            Set(value As IPrincipal)
                _user = value
                Thread.CurrentPrincipal = value
            End Set
        End Property

    End Class

End Namespace
