Imports velvatix.Helper

Namespace Mail
    ''' <summary>
    ''' Mailing profiles (velvatix_RFMSC rows "MCD") of the current business entity that the user's
    ''' data access groups allow, cached until InvalidateCache or a change of business entity.
    ''' </summary>
    <Serializable()> Public Class MCDInfoList
        Inherits Csla.ReadOnlyListBase(Of MCDInfoList, MCDInfo)

        Private Const _SUNTB As String = "MCD"
        Private Shared _list As MCDInfoList
        Private Shared _DTB As String = String.Empty

        Private Sub New()
        End Sub

        Public Shared Function GetMCDInfoList() As MCDInfoList
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
                _DTB = Context.velvatixContext.CurrentBECode
                _list = Csla.DataPortal.Fetch(Of MCDInfoList)(New FilterCriteria())
            End If
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            _list = Nothing
        End Sub

        ''' <summary>Never Nothing: an unknown code gives an empty profile carrying that code.</summary>
        Public Shared Function GetMCDInfo(ByVal pCode As String) As MCDInfo
            Dim info As MCDInfo = Nothing
            ContainsCode(pCode, info)
            Return info
        End Function

        ''' <summary>Codes are compared trimmed. On a miss RetInfo is an empty profile with the code.</summary>
        Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As MCDInfo = Nothing) As Boolean
            For Each info As MCDInfo In GetMCDInfoList()
                If info.CompareTo(pCode) = 0 Then
                    RetInfo = info
                    Return True
                End If
            Next
            RetInfo = MCDInfo.EmptyMCDInfo(pCode)
            Return False
        End Function

        <Serializable()> Private Class FilterCriteria
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = _SUNTB
                    Dim info As MCDInfo = MCDInfo.GetMCDInfo(row)
                    If velvatix.UsrMan.DAG.CanAccess(info.DataAccessGroup) Then Add(info)
                Next
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
    End Class
End Namespace
