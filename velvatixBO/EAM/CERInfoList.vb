Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>Summary of one equipment certificate.</summary>
<Serializable()> _
Public Class CERInfo
    Inherits ReadOnlyBase(Of CERInfo)
    Implements IComparable, IInfo

    ''' <summary>
    ''' Fields start empty, so a placeholder returns empty strings for the fields it does not set.
    ''' </summary>
    Private _cerNo As String = String.Empty
    Private _cerType As String = String.Empty
    Private _equCode As String = String.Empty

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _cerNo
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            ' LookUp gives the equipment that the certificate belongs to, and Description gives
            ' the certificate type.
            Return _equCode
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _cerType
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _cerNo
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Both sides are trimmed before comparing, so "C1 " matches " C1". A Nothing argument
        ' throws on ToString.
        Return _cerNo.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>Same columns and trimming as CER.FetchObject.</summary>
    Friend Shared Function GetCERInfo(ByVal dr As SafeDataReader) As CERInfo
        Dim info As New CERInfo
        ' Columns are read by name from the SELECT * result. SafeDataReader returns an empty
        ' string for a null column, so TrimEnd never runs on Nothing.
        info._cerNo = dr.GetString("CER_NO").TrimEnd
        info._cerType = dr.GetString("CER_TYPE").TrimEnd
        info._equCode = dr.GetString("EQU_CODE").TrimEnd
        Return info
    End Function

    Friend Shared Function EmptyCERInfo(Optional ByVal pCode As String = "") As CERInfo
        ' The placeholder carries only the searched certificate number.
        Return New CERInfo With {._cerNo = pCode}
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Equipment certificates of the current business entity, cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class CERInfoList
    Inherits ReadOnlyListBase(Of CERInfoList, CERInfo)

    Private Shared _list As CERInfoList
    ''' <summary>
    ''' This is the entity code that the shared _list was loaded for, and it is compared on every
    ''' GetCERInfoList call.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetCERInfoList() As CERInfoList
        ' The list is reloaded when it is empty or the entity has changed. _DTB is assigned first
        ' because the fetch query binds it as its parameter.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of CERInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Only the list is dropped, and the next GetCERInfoList call reloads it from the database.
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As CERInfo = Nothing) As Boolean
        For Each info As CERInfo In GetCERInfoList()
            If info.CompareTo(pCode) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        ' On a miss RetInfo gets a placeholder holding pCode instead of Nothing.
        RetInfo = CERInfo.EmptyCERInfo(pCode)
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        ' A new connection is opened for each fetch, and it reads every certificate row whose DTB
        ' equals the shared _DTB, passed as a parameter.
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_EAM_EQU_CERTIFICATE WHERE DTB=@DTB"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(CERInfo.GetCERInfo(dr))
                    End While
                End Using
            End Using
        End Using
        ' The lock and events are restored only after every row has been added.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
