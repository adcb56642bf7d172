' Read-only entry for one business class, used when a class is picked for execution. Its id is the
' class's full type name and doubles as Code and as the CSLA identity value. Instances come only
' from the Friend factory methods, because the constructor is private.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports velvatix.Helper

''' <summary>
'''   the ReadOnlyBase of CLS
''' </summary>
''' <remarks>
'''    used for class selection in execution
''' </remarks>
<Serializable()> _
Public Class CLSInfo : Inherits ReadOnlyBase(Of CLSInfo) : Implements IComparable, IInfo

#Region "Properties"
    Private _clsId As String = String.Empty
    Public ReadOnly Property ClsId() As String
        Get
            Return _clsId
        End Get
    End Property

    Private _descriptn As String = String.Empty
    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    ' unique business object identifier
    Protected Overrides Function GetIdValue() As Object
        ' CSLA uses this value for the object's identity, so two entries with the same id count as
        ' equal.
        Return _clsId
    End Function
#End Region

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        ' The argument is turned into text and trimmed, so a string id or another CLSInfo can be
        ' passed.
        Dim IDString As String = IDObject.ToString
        Dim str_IDObject As String = IDString.Trim
        ' Both sides are trimmed and compared as strings: "Sales " against "Sales" returns 0.
        If (_clsId.Trim < str_IDObject) Then
            Return -1
        Else
            If (_clsId.Trim > str_IDObject) Then
                Return 1
            End If
        End If
        Return 0
    End Function

    ' IInfo interfact
    Public ReadOnly Property Code As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _clsId
        End Get
    End Property

    Public ReadOnly Property LookUp As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _clsId.Parent
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

#Region "Static factory methods"
    ''' <summary>
    ''' Does nothing.
    ''' </summary>
    Public Sub InvalidateCache()

    End Sub
    Friend Shared Function GetCLSInfo(ByVal Id As String, ByVal desc As String) As CLSInfo
        Dim Retval As New CLSInfo
        Retval._clsId = Id
        Retval._descriptn = desc
        Return Retval
    End Function

    ''' <summary>
    ''' Gives an entry with only an id and an empty description, used as the "not found" result.
    ''' </summary>
    Friend Shared Function EmptyCLSInfo(Optional pClsId As String = "") As CLSInfo
        Dim Retval As New CLSInfo With { _
            ._clsId = pClsId}
        Return Retval
    End Function
    Private Sub New()
    End Sub
#End Region

End Class
