' Keeps a shared, read-only list of IDInfo items built from SSRFMSC rows with table "ITD" for the
' current BE code, and uses it for lookups, a validation rule, XML export and XSL reports.
' GetIDInfoList caches the list in shared fields and fetches it again when the cache was cleared
' or the current BE code has changed. TransferOut and Report filter the cached items by an
' inclusive code range, load each full ID object into a table, drop the status columns, and then
' write XML either directly or through a stylesheet.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper


Namespace PB
<Serializable()> _
Public Class IDInfoList
    Inherits ReadOnlyListBase(Of IDInfoList, IDInfo)

#Region " Business Methods "

    Private Shared _list As IDInfoList
    ''' <summary>
    ''' BE code the cached _list was loaded for; DataPortal_Fetch filters on it, so it must be set
    ''' before fetching.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
#End Region

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim Info As IDInfo
        Dim c As Type = GetType(ID)
        Dim dt As DataTable = New DataTable(c.ToString)
        Dim adapter1 As ObjectAdapter = New ObjectAdapter
        For Each Info In GetIDInfoList()
            ' Inclusive string range: with "A" to "C", "B5" is included but "C1" is not, because
            ' "C1" sorts after "C".
            If Info.ToString >= Code_From And Info.ToString <= Code_To Then
                adapter1.Fill(dt, ID.GetBO(Info.ToString()))
            End If
        Next
        ' Remove throws on a missing column, and the empty Catch then skips the remaining
        ' removals, for example when no rows were filled.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        For Each c1 As DataColumn In dt.Columns
            ' Attribute mapping writes each field as an attribute of its row element rather than
            ' as a child element.
            c1.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

    Public Shared Sub Report(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String, ByVal XslFileName As String)
        Dim XslLoader As New System.Xml.Xsl.XslCompiledTransform
        Try
            XslLoader.Load(XslFileName)
        Catch ex As Exception
            ' A load failure is replaced by a localized message, and the original exception is
            ' discarded.
            Throw New Exception(SatResourceProxy.ResStr("ERRORFORMAT"))
        End Try

        Dim ds As New System.Data.DataSet("DocumentElement")
        Dim l As IDInfoList = GetIDInfoList()
        Dim adapter1 As ObjectAdapter = New ObjectAdapter

        For Each Info As IDInfo In l
            If Info.Code >= Code_From And Info.Code <= Code_To Then
                ' The first Fill creates a table named after the ID type, which the column
                ' removals below then target as Tables(0).
                adapter1.Fill(ds, GetType(ID).ToString, ID.GetBO(Info.Code))
            End If
        Next

        ' If no code is in range, no table exists and the report is empty.
        If ds.Tables.Count > 0 Then
            ds.Tables(0).Columns.Remove("IsNew")
            ds.Tables(0).Columns.Remove("IsValid")
            ds.Tables(0).Columns.Remove("IsSavable")
            ds.Tables(0).Columns.Remove("IsDeleted")
            ds.Tables(0).Columns.Remove("IsDirty")
            ds.Tables(0).Columns.Remove("BrokenRulesCollection")
        End If
        ' Wrapping the DataSet lets the stylesheet see the rows under a "DocumentElement" root.
        Dim dxml As New System.Xml.XmlDataDocument(ds)
        Using xw As IO.StreamWriter = IO.File.CreateText(FileName)
            XslLoader.Transform(dxml, Nothing, xw)
        End Using
    End Sub

    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode()
    End Sub

    Public Shared Function GetIDInfoList() As IDInfoList
        ' A change of BE code forces a refetch, so one cache never mixes data from different
        ' codes.
        If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
            _DTB = Context.velvatixContext.CurrentBECode()
            _list = DataPortal.Fetch(Of IDInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' _DTB is left as is; the Nothing check alone triggers the next fetch.
        _list = Nothing
    End Sub

    Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As IDInfo = Nothing) As Boolean
        ' Keeps the text before the first colon, or the whole string if there is none; "ABC:01"
        ' gives "ABC".
        Dim _ID As String = Text.RegularExpressions.Regex.Match(StrUtilities.Nz(ID, String.Empty), "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim r = From info In GetIDInfoList() Where info.ItemCode.Equals(_ID.Trim)
        For Each fi As IDInfo In r
            If fi.ToString = ID Then
                RetInfo = fi
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Function ContainsCode(ByVal Code As String, Optional ByRef RetInfo As IDInfo = Nothing) As Boolean
        ' Only the first case-insensitive match is taken, and its Code must then equal the
        ' argument exactly, including case.
        Dim r = From info In GetIDInfoList() Where info.ItemCode.Equals(Code.Trim, StringComparison.OrdinalIgnoreCase) Take 1
        For Each fi As IDInfo In r
            If fi.Code = Code Then
                RetInfo = fi
                Return True
            End If
        Next
        Return False
    End Function
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        ' Reads the validated property through late binding, so the rule works on any target
        ' object.
        Dim code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If ContainsCode(code, Nothing) Then Return True

        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("ItemDescription"), code)
        Return False
    End Function

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
    End Class
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Events are suppressed and the list is unlocked only while it is filled, then restored.
        RaiseListChangedEvents = False
        IsReadOnly = False

        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim r As IQueryable(Of SSRFMSC) = From info In ctx.DataContext.SSRFMSCs _
                                    Where info.SUN_TB = "ITD" _
                                      AndAlso info.SUN_DB = _DTB

            For Each f As SSRFMSC In r
                Dim e As IDInfo = IDInfo.GetIDInfo(f)
                Me.Add(e)
            Next
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
