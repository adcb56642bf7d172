Imports System.Security.Principal

''' <summary>
''' The current user: Login checks user and password through velvatixIdentity and makes the result
''' the thread principal (Csla.ApplicationContext.User); Logout leaves an unauthenticated one.
''' </summary>
<Serializable()> _
Public Class velvatixPrincipal
    Implements IPrincipal

    Private ReadOnly _identity As velvatixIdentity

    Private Sub New(ByVal identity As velvatixIdentity)
        _identity = identity
    End Sub

    Public ReadOnly Property Identity() As IIdentity Implements IPrincipal.Identity
        Get
            Return _identity
        End Get
    End Property

    Public Function IsInRole(ByVal role As String) As Boolean Implements IPrincipal.IsInRole
        Return _identity.IsInRole(role)
    End Function

    ''' <summary>True when the user is known, the password fits and the account is neither suspended nor closed.</summary>
    Public Shared Function Login(ByVal username As String, ByVal password As String) As Boolean
        Return SetPrincipal(velvatixIdentity.GetIdentity(username, password))
    End Function

    Public Shared Sub Logout()
        SetPrincipal(velvatixIdentity.UnauthenticatedIdentity())
    End Sub

    Private Shared Function SetPrincipal(ByVal identity As velvatixIdentity) As Boolean
        Csla.ApplicationContext.User = New velvatixPrincipal(identity)
        Return identity.IsAuthenticated
    End Function

End Class
