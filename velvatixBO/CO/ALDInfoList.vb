' Keeps one shared, lazily fetched list of ALD lines for the current business entity and answers
' lookups, validation and exports from it. GetALDInfoList fetches through the CSLA data portal
' whenever nothing is cached or the context's entity code differs from the one remembered in _DTB.
' DataPortal_Fetch then loads the lookup rows tagged with that entity and the ALD table name. The
' lookup and export methods read through GetALDInfoList, so one InvalidateCache call makes the
' next of them refetch.
#Region " Imports "

Imports System
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.BO.BusinessRules
Imports System.ComponentModel
Imports velvatix.Helper
Imports velvatix.Helper.Context

#End Region

#Region " ALDInfoList "

Namespace CO
<Serializable()> _
    Public Class ALDInfoList
        Inherits ReadOnlyListBase(Of ALDInfoList, ALDInfo)
        Private Const _SUNTB As String = "ALD"

#Region " Shared Methods "
        ''' <summary>
        ''' Exports each line whose code falls in the inclusive range by string comparison: From A
        ''' To C includes B and C but not CA. Each match is loaded as a full ALD object by its
        ''' code:sequence ID into one table, which is written as XML with every column as an
        ''' attribute; the row count is returned.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim GetCriteria As Data.DataTable = New Data.DataTable(GetType(ALD).ToString)
            Dim adapter As ObjectAdapter = New ObjectAdapter
            For Each Item As ALDInfo In GetALDInfoList()
                If Item.Code >= Code_From AndAlso Item.Code <= Code_To Then
                    adapter.Fill(GetCriteria, ALD.GetBO(Item.ToString))
                End If
            Next
            ' Drops the CSLA object-state columns so only data is exported; the first removal that
            ' throws ends the sequence without raising an error.
            Try
                GetCriteria.Columns.Remove("IsNew")
                GetCriteria.Columns.Remove("IsValid")
                GetCriteria.Columns.Remove("IsSavable")
                GetCriteria.Columns.Remove("IsDeleted")
                GetCriteria.Columns.Remove("IsDirty")
                GetCriteria.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
                'do nothing
            End Try
            For Each col As DataColumn In GetCriteria.Columns
                col.ColumnMapping = MappingType.Attribute
            Next
            GetCriteria.WriteXml(FileName)
            Return GetCriteria.Rows.Count
        End Function

        Public Shared Function GetMyReportDataset() As List(Of Data.DataTable)
            ' The cache is cleared first so the report always comes from a fresh fetch; the result
            ' is one shredded table inside a list.
            InvalidateCache()
            Dim shredder As ObjectShredder(Of ALDInfo) = New ObjectShredder(Of ALDInfo)()
            Dim GetCriteria As Data.DataTable
            Dim aldList As List(Of ALDInfo) = (From l In CType(GetALDInfoList(), Global.System.Collections.Generic.IEnumerable(Of ALDInfo))).ToList
            Dim Retval As New List(Of Data.DataTable)
            GetCriteria = shredder.Shred(CType(aldList, Global.System.Collections.Generic.IEnumerable(Of ALDInfo)), Nothing, LoadOption.OverwriteChanges)
            Retval.Add(GetCriteria)
            Return Retval
        End Function

        Private Shared _list As ALDInfoList
        Private Shared _DTB As String = String.Empty

        ''' <summary>
        ''' The data portal creates the list through this constructor, so the fetch filters on the
        ''' entity code current at that moment.
        ''' </summary>
        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

#Region "Get Methods"
        Public Shared Function GetALDInfo(ByVal pAldCode As String, ByVal pSequence As String) As ALDInfo
            Dim Retinfo As ALDInfo = ALDInfo.EmptyALDInfo(pAldCode, pSequence)
            ' On a miss, ContainsID replaces Retinfo with a fully blank line, so a fresh one is
            ' built to keep the requested code and sequence. The ToString of the first one
            ' supplies the code:sequence ID.
            If Not ContainsID(Retinfo.ToString, Retinfo) Then Retinfo = ALDInfo.EmptyALDInfo(pAldCode, pSequence)
            Return Retinfo
        End Function

        ''' <summary>
        ''' Expects an ID of the form code:sequence; on a miss the result has an empty code and
        ''' sequence.
        ''' </summary>
        Public Shared Function GetALDInfo(ByVal pAldID As String) As ALDInfo
            Dim Retinfo As ALDInfo = ALDInfo.EmptyALDInfo("", "")
            ContainsID(pAldID, Retinfo)
            Return Retinfo
        End Function

        ''' <summary>
        ''' pCode is treated as a full code:sequence ID, not a bare code.
        ''' </summary>
        Public Shared Function GetDescription(ByVal pCode As String) As String
            Return GetALDInfo(pCode).Description
        End Function

        Public Shared Function GetALDInfoList() As ALDInfoList
            ' Refetches when nothing is cached or the context's entity code has changed since the
            ' last fetch.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode() Then
                _DTB = velvatixContext.CurrentBECode()
                _list = DataPortal.Fetch(Of ALDInfoList)(New FilterCriteria)
            End If
            Return _list
        End Function

#End Region

        Public Shared Function GetALDHeaders() As List(Of ALDHeaderInfo)
            Dim headers As New List(Of ALDHeaderInfo)
            ' Groups lines by code: for a code with three lines, the header look-up reads 3
            ' line(s) and the description holds the three descriptions, each followed by a
            ' newline.
            Dim groupList = From l In GetALDInfoList() Group By AldCode = l.AldCode _
                            Into aldset = Group


            For Each it In groupList
                Dim txt As String = String.Empty

                For Each ss As ALDInfo In it.aldset
                    txt += ss.Descriptn + Environment.NewLine
                Next

                headers.Add(New ALDHeaderInfo With {._ald = it.AldCode, ._lookUp = String.Format("{0} line(s)", it.aldset.Count), ._descriptn = txt})
            Next

            Return headers
        End Function

        Public Shared Function GetALDSequenceByCode(ByVal pCode As String) As List(Of ALDSequenceInfo)
            Dim sequences As New List(Of ALDSequenceInfo)
            ' Matches the code exactly and case-sensitively, trimming only the argument, and
            ' orders the sequences as strings.
            Dim sortedList = From l In GetALDInfoList() Where l.AldCode.Equals(pCode.Trim) Order By l.Sequence


            For Each it In sortedList
                sequences.Add(New ALDSequenceInfo With {._ald = it.AldCode, ._sequence = it.Sequence})
            Next

            Return sequences
        End Function

        Public Shared Sub InvalidateCache()
            ' clear the list cache so it will be re-created
            _list = Nothing
        End Sub

#Region "Contains Methods"
        Public Shared Function ContainsCode(ByVal pAldCode As String, ByVal pSequence As String, _
                    Optional ByRef RetInfo As ALDInfo = Nothing) As Boolean

            Dim matchinfo As ALDInfo = ALDInfo.EmptyALDInfo(pAldCode, pSequence)
            ' The first line that CompareTo finds equal to the key is returned; otherwise RetInfo
            ' gets the blank key, which still carries the requested code and sequence.
            Dim result = From info In GetALDInfoList() Where info.CompareTo(matchinfo) = 0
            For Each Item As ALDInfo In result
                RetInfo = Item
                Return True
            Next

            RetInfo = matchinfo
            Return False
        End Function

        Public Shared Function ContainsID(ByVal ID As String, _
                    Optional ByRef RetInfo As ALDInfo = Nothing) As Boolean

            Dim matchID As String = ID
            Dim matchinfo As ALDInfo = ALDInfo.EmptyALDInfo("", "")
            ' Same search as ContainsCode but with an ID string; a miss yields a line with an
            ' empty code and sequence.
            Dim result = From info In GetALDInfoList() Where info.CompareTo(matchID) = 0
            For Each Item As ALDInfo In result
                RetInfo = Item
                Return True
            Next
            RetInfo = matchinfo
            Return False
        End Function

        ''' <summary>
        ''' Validation rule for a property holding an ALD code. It reads the property by name
        ''' through late binding and treats empty as valid; otherwise it needs a case-insensitive
        ''' match on the code alone, whatever the sequence. On failure the message comes from the
        ''' NOSUCHITEM resource, filled with the table's resource name and the value.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim _Cods As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))

            If String.IsNullOrEmpty(_Cods) Then
                Return True
            Else
                Dim result = From info In GetALDInfoList() Where info.AldCode.Trim.Equals(_Cods.Trim, StringComparison.OrdinalIgnoreCase)
                If result.Count > 0 Then
                    Return True
                End If
            End If
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), _Cods)
            Return False
        End Function

#End Region

#End Region

#Region " Server-Side Code "

        ' used to hold the selection criteria values
        <Serializable()> _
        Private Class FilterCriteria
        End Class


        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' List change events are suspended and the read-only flag is lifted so that Add works
            ' while loading; both are set back afterwards.
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' grab all entries from look up table
                Dim lpT = (From _ALD In ctx.DataContext.velvatix_RFMSCs Where _ALD.VELVATIX_DB = _DTB _
                                                AndAlso _ALD.VELVATIX_TB = _SUNTB Select _ALD)
                For Each _Info As velvatix_RFMSC In lpT
                    Me.Add(ALDInfo.GetALDInfo(_Info))
                Next
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace

#End Region
