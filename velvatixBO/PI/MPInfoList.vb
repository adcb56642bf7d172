Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace PI

''' <summary>
''' Cached read-only list of the movement presets (SSRFMSC table PMP, one per movement type) of the
''' current business entity.
''' </summary>
<Serializable()> _
Public Class MPInfoList
    Inherits ReadOnlyListBase(Of MPInfoList, MPInfo)

    ''' <summary>
    ''' One cached list is shared by every caller in the process, whatever instance is used.
    ''' </summary>
    Private Shared _list As MPInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetMPInfoList() As MPInfoList
        ' Reloads when nothing is cached or the entity has changed; for example, a list loaded for
        ' entity A is fetched again once the current entity is B.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            ' Set before the fetch because DataPortal_Fetch reads _DTB for its parameter.
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of MPInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' The next GetMPInfoList call reads the table again.
        _list = Nothing
    End Sub

    ''' <summary>The preset of the movement type, or a blank preset (which changes nothing) when none.</summary>
    Public Shared Function GetMPInfo(ByVal pMvmntType As String) As MPInfo
        Dim x As MPInfo = Nothing
        ContainsCode(pMvmntType, x)
        Return x
    End Function

    Public Shared Function ContainsCode(ByVal pMvmntType As String, Optional ByRef RetInfo As MPInfo = Nothing) As Boolean
        ' A type of Nothing is treated as empty and the key is trimmed, so " IN " matches the code
        ' "IN".
        Dim key As String = If(pMvmntType, String.Empty).Trim
        ' Searches in KEY_FIELDS order, and the first matching code wins.
        For Each info As MPInfo In GetMPInfoList()
            If info.Code = key Then
                RetInfo = info
                Return True
            End If
        Next
        ' On no match, RetInfo is still set, to BlankMPInfo, so a caller of GetMPInfo gets that
        ' value and not Nothing.
        RetInfo = MPInfo.BlankMPInfo()
        Return False
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                cm.CommandText = "SELECT * FROM SSRFMSC WHERE SUN_DB=@SUN_DB AND SUN_TB=@SUN_TB ORDER BY KEY_FIELDS"
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@SUN_TB", "PMP")
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(MPInfo.GetMPInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
