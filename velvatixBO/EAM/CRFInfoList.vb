Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace EAM

''' <summary>
''' Crafts (labour rows of type C) of the current business entity, cached until invalidated or
''' the entity changes.
''' </summary>
<Serializable()> _
Public Class CRFInfoList
    Inherits ReadOnlyListBase(Of CRFInfoList, CRFInfo)

    Private Shared _list As CRFInfoList
    ''' <summary>
    ''' This is the entity code that the shared _list was loaded for.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    Private Sub New()
    End Sub

    Public Shared Function GetCRFInfoList() As CRFInfoList
        ' The list is reloaded on first use or when the entity changes. _DTB is set before the
        ' fetch because the query binds it.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of CRFInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>Never Nothing: an unknown code gives the placeholder carrying only the code.</summary>
    Public Shared Function GetCRFInfo(ByVal pLaborCode As String) As CRFInfo
        Dim info As CRFInfo = Nothing
        ' ContainsCode always assigns info, either the found row or EmptyCRFInfo(pLaborCode), so
        ' its Boolean result is not needed here.
        ContainsCode(pLaborCode, info)
        Return info
    End Function

    Public Shared Function GetDescription(ByVal pLaborCode As String) As String
        ' This goes through GetCRFInfo, so an unknown code reads the placeholder's Description
        ' instead of dereferencing Nothing.
        Return GetCRFInfo(pLaborCode).Description
    End Function

    Public Shared Function ContainsCode(ByVal pLaborCode As String, Optional ByRef RetInfo As CRFInfo = Nothing) As Boolean
        For Each info As CRFInfo In GetCRFInfoList()
            If info.CompareTo(pLaborCode) = 0 Then
                RetInfo = info
                Return True
            End If
        Next
        ' On a miss RetInfo is the placeholder built from pLaborCode.
        RetInfo = CRFInfo.EmptyCRFInfo(pLaborCode)
        Return False
    End Function

    ''' <summary>Validation rule: an empty value passes, any other must be a known craft.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The property is read by name through late binding, so the rule fits any target class
        ' that has a property with that name.
        Dim value As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        ' Empty or Nothing values pass. Any other value is searched in the cached crafts by the
        ' overload above.
        If String.IsNullOrEmpty(value) OrElse ContainsCode(value) Then Return True
        ' The message fills the NOSUCHITEM resource text with the localized name for CRF and the
        ' value that was not found.
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CRF"), value)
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
            Using cm = cn.CreateSQLCommand()
                ' Only rows of record type C for this entity are loaded, so labour rows of other
                ' types never pass ContainsCode.
                cm.CommandText = "SELECT * FROM velvatix_EAM_LABOR WHERE DTB=@DTB AND REC_TYPE='C'"
                cm.Parameters.AddWithValue("@DTB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(CRFInfo.GetCRFInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
