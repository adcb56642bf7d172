Imports velvatix.Helper

Namespace SMS
    ''' <summary>
    ''' SMS body templates (velvatix_RFMSC rows "SMT") of the current business entity that the
    ''' user's data access groups allow, cached until InvalidateCache or a change of business entity.
    ''' </summary>
    <Serializable()> Public Class SMTInfoList
        Inherits Csla.ReadOnlyListBase(Of SMTInfoList, SMTInfo)

        Private Shared _list As SMTInfoList
        ''' <summary>
        ''' Business entity the cached list was fetched for; it is compared with the current one on
        ''' every read.
        ''' </summary>
        Private Shared _DTB As String = String.Empty

        Private Sub New()
        End Sub

        Public Shared Function GetSMTInfoList() As SMTInfoList
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode Then
                ' Assigned before the fetch because DataPortal_Fetch reads this shared _DTB rather
                ' than taking the entity in its criteria.
                _DTB = Context.velvatixContext.CurrentBECode
                _list = Csla.DataPortal.Fetch(Of SMTInfoList)(New FilterCriteria())
            End If
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            ' _DTB is kept; the Nothing list alone makes the next GetSMTInfoList call fetch again.
            _list = Nothing
        End Sub

        ''' <summary>Never Nothing: an unknown code gives an empty template (empty body).</summary>
        Public Shared Function GetSMTInfo(ByVal pTemplateCode As String) As SMTInfo
            Dim info As SMTInfo = Nothing
            ContainsCode(pTemplateCode, info)
            Return info
        End Function

        ''' <summary>
        ''' Matches through SMTInfo.CompareTo, which trims both sides, so "A1 " finds "A1"; on a
        ''' miss RetInfo still receives an object holding the code.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pTemplateCode As String, Optional ByRef RetInfo As SMTInfo = Nothing) As Boolean
            For Each info As SMTInfo In GetSMTInfoList()
                If info.CompareTo(pTemplateCode) = 0 Then
                    RetInfo = info
                    Return True
                End If
            Next
            RetInfo = SMTInfo.EmptySMTInfo(pTemplateCode)
            Return False
        End Function

        <Serializable()> Private Class FilterCriteria
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' Change events are muted and the read-only lock lifted so Add can run; both are
            ' restored once loading ends.
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                For Each row As velvatix_RFMSC In From r In ctx.DataContext.velvatix_RFMSCs Where r.VELVATIX_DB = _DTB AndAlso r.VELVATIX_TB = SMT.STR_SMT
                    Dim info As SMTInfo = SMTInfo.GetSMTInfo(row)
                    ' Rows the user's access groups exclude never enter the shared cache, so
                    ' ContainsCode and Exists report them as absent until the cache is rebuilt.
                    If velvatix.UsrMan.DAG.CanAccess(info.Dag) Then Add(info)
                Next
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
    End Class
End Namespace
