Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>Summary of one tool.</summary>
<Serializable()> _
Public Class TOOLInfo
    Inherits ReadOnlyBase(Of TOOLInfo)
    Implements IComparable, IInfo

    Private _toolNo As String = String.Empty
    Private _toolName As String = String.Empty
    Private _toolDescriptn As String = String.Empty
    Private _toolRate As SmartFloat

    Public ReadOnly Property ToolName() As String
        Get
            Return _toolName
        End Get
    End Property

    Public ReadOnly Property ToolRate() As String
        Get
            Return _toolRate.Text
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _toolNo
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _toolName
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _toolDescriptn
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _toolNo
    End Function

    ''' <summary>
    ''' Both sides are trimmed, so " T1 " matches "T1", but case differences still give a non-zero
    ''' result. ContainsCode relies on 0 meaning a match.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Return _toolNo.Trim.CompareTo(IDObject.ToString.Trim)
    End Function

    ''' <summary>Same columns and trimming as TOOL.FetchObject.</summary>
    Friend Shared Function GetTOOLInfo(ByVal dr As SafeDataReader) As TOOLInfo
        Dim info As New TOOLInfo
        ' Only trailing spaces are removed, so leading spaces in the stored code survive and are
        ' dropped only at comparison time.
        info._toolNo = dr.GetString("TOOL_NO").TrimEnd
        info._toolName = dr.GetString("TOOL_NAME").TrimEnd
        info._toolDescriptn = dr.GetString("TOOL_DESCRIPTN").TrimEnd
        info._toolRate.Text = dr.GetDecimal("TOOL_RATE")
        Return info
    End Function

    ''' <summary>
    ''' Builds a placeholder that holds only the code, with empty name and description, for lookups
    ''' that find nothing.
    ''' </summary>
    Friend Shared Function EmptyTOOLInfo(Optional ByVal pCode As String = "") As TOOLInfo
        Return New TOOLInfo With {._toolNo = pCode}
    End Function

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Tools of the current business entity, cached until invalidated or the entity changes.
''' </summary>
<Serializable()> _
Public Class TOOLInfoList
    Inherits ReadOnlyListBase(Of TOOLInfoList, TOOLInfo)

    Private Shared _list As TOOLInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Results are cached in shared fields for the whole process, keyed on the current business
    ''' entity code, and re-fetched when nothing is cached or the code has changed. _DTB must be
    ''' assigned before the fetch, because DataPortal_Fetch reads it as the query parameter.
    ''' </summary>
    Public Shared Function GetTOOLInfoList() As TOOLInfoList
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of TOOLInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    ''' <summary>
    ''' Only the list is cleared and _DTB is kept, so the next GetTOOLInfoList call reloads for the
    ''' current entity.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Walks the cached list in order and stops at the first match. On a miss, RetInfo still
    ''' receives a placeholder carrying pCode, so callers never get Nothing back.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As TOOLInfo = Nothing) As Boolean
        For Each info As TOOLInfo In GetTOOLInfoList()
            If info.CompareTo(pCode) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        RetInfo = TOOLInfo.EmptyTOOLInfo(pCode)
        Return False
    End Function

    ''' <summary>
    ''' This class carries no data. It only selects the fetch overload; the entity filter comes from
    ''' _DTB.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Change notifications are suspended and the list is unlocked so Add can fill it. Both
        ' settings are restored after loading.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm = cn.CreateSQLCommand()
                cm.CommandText = "SELECT * FROM velvatix_EAM_TOOL WHERE DTB=@DTB"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(TOOLInfo.GetTOOLInfo(dr))
                    End While
                End Using
            End Using
        End Using
        ' The list is locked again, so callers cannot change the shared cached list.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
