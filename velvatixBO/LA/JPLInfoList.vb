' Keeps a shared, cached read-only list of journal preset entries for the current business entity
' code and answers lookups against it by journal type and line number. GetJPLInfoList refetches
' through the CSLA data portal when the cache is empty or was built for a different entity code.
' DataPortal_Fetch reads the shared _DTB value that is set just before the fetch. TransferOut and
' Report select entries in a range, load each full JP object into a table, drop state columns, and
' write plain XML or an XSLT result. InvalidateCache makes the next call refetch.
Imports System.Text.RegularExpressions

Namespace LA
<Serializable()> Public Class JPLInfoList
    Inherits Csla.ReadOnlyListBase(Of JPLInfoList, JPLInfo)


    ''' <summary>
    ''' _list is the shared cache. _DTB passes the entity code into the fetch. _beCode records, per
    ''' instance, which code the list was built for.
    ''' </summary>
    Private Shared _list As JPLInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As New Object
    Private _beCode As String = String.Empty

    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        ' get all journal presets in the code range
        Dim dt As New DataTable(GetType(JP).ToString)
        Dim oa As New Csla.Data.ObjectAdapter
        For Each pinfo As JPLInfo In JPLInfoList.GetJPLInfoList
            ' Inclusive string comparison on ToString, so the range is lexical: "A10" falls
            ' between "A1" and "A2".
            Dim found As Boolean = (pinfo.ToString >= Code_From And pinfo.ToString <= Code_To)
            If found Then
                oa.Fill(dt, JP.GetBO(pinfo.ToString))
            End If
        Next
        ' then remove properties not needed

        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try
        ' then export to the file name passed
        For Each col As DataColumn In dt.Columns
            ' Attribute mapping writes each property as an attribute of the row element instead of
            ' as a child element.
            col.ColumnMapping = MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        ' Returns the number of exported rows, or 0 when nothing was in range.
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Unlike TransferOut, this filters on JrnalType rather than ToString. A bad stylesheet is
    ''' reported with a localized message instead of the load error.
    ''' </summary>
    Public Shared Sub Report(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String, ByVal XslFileName As String)
        Dim xslt As New System.Xml.Xsl.XslCompiledTransform()
        Try
            xslt.Load(XslFileName)
        Catch ex As Exception
            Throw New Exception(Helper.SatResourceProxy.ResStr("InvalidXSL"))
        End Try

        Dim ds As New DataSet("DocumentElement")
        Dim TXList As JPLInfoList = GetJPLInfoList()
        Dim oa As New Csla.Data.ObjectAdapter
        For Each pinfo As JPLInfo In GetJPLInfoList()
            Dim found As Boolean = (pinfo.JrnalType >= Code_From And pinfo.JrnalType <= Code_To)
            If found Then
                oa.Fill(ds, GetType(JP).ToString, JP.GetBO(pinfo.ToString))
            End If
        Next
        Try
            ds.Tables(0).Columns.Remove("IsNew")
            ds.Tables(0).Columns.Remove("IsValid")
            ds.Tables(0).Columns.Remove("IsSavable")
            ds.Tables(0).Columns.Remove("IsDeleted")
            ds.Tables(0).Columns.Remove("IsDirty")

            ds.Tables(0).Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' The XmlDataDocument exposes the DataSet as XML so the compiled transform can read it.
        Dim xmldoc As New System.Xml.XmlDataDocument(ds)

        'out file
        Using writer As System.IO.StreamWriter = System.IO.File.CreateText(FileName)
            xslt.Transform(xmldoc, Nothing, writer)
        End Using
    End Sub

#Region " BO Properties "
    ''' <summary>
    ''' Copies the current code into both fields, and GetJPLInfoList later compares _beCode against
    ''' the context.
    ''' </summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
        _beCode = _DTB
    End Sub

    Public Shared Function GetJPLInfoList() As JPLInfoList

        Dim cached As JPLInfoList = _list
        If cached Is Nothing OrElse cached._beCode <> Helper.Context.velvatixContext.CurrentBECode Then
            ' The lock keeps setting _DTB and fetching together, because the fetch filters on the
            ' shared _DTB. The staleness check is not repeated inside the lock.
            SyncLock _lockObj
                _DTB = Helper.Context.velvatixContext.CurrentBECode
                cached = Csla.DataPortal.Fetch(Of JPLInfoList)(New FilterCriteria)
                _list = cached
            End SyncLock
        End If
        Return cached
    End Function

    Public Shared Function GetJPInfoListByJrnalType(ByVal pJrnalType As String) As List(Of JPLInfo)
        ' Nothing becomes empty and is trimmed. The match is case-sensitive.
        pJrnalType = Helper.StrUtilities.Nz(pJrnalType, String.Empty).Trim()
        Dim tmpList As List(Of JPLInfo) = _
            (From info As JPLInfo In GetJPLInfoList() _
            Where info.JrnalType.Equals(pJrnalType)).ToList()
        Return tmpList
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function GetJPLInfo(ByVal jrnalType As String, ByVal LineNo As Integer) As JPLInfo
        Dim ret As JPLInfo = JPLInfo.EmptyJPInfo(jrnalType)
        Dim filteredDocs = (From info As JPLInfo In JPLInfoList.GetJPLInfoList _
            Where info.JrnalType.Equals(jrnalType, StringComparison.OrdinalIgnoreCase) _
            Order By info.LineNo
        )

        Dim Count_LineNo As Integer = filteredDocs.Count
        If Count_LineNo = 0 Then
            Return ret
        ElseIf Count_LineNo = 1 Then
            Return filteredDocs(0)
        ElseIf Count_LineNo > 1 Then
            ret = filteredDocs.First
        End If
        ' Wraps the requested line number onto the entries: with 3 entries, LineNo 5 gives (4 Mod
        ' 3)+1 = 2. LineNo 0 gives 0, which matches nothing, so the first entry is kept.
        Dim realLineNo As Integer = (LineNo - 1) Mod Count_LineNo + 1
        Dim tmpList As IEnumerable(Of JPLInfo) = (From doc In filteredDocs Where doc.LineNo.Equals(realLineNo)).Take(1)
        If tmpList.Count > 0 Then
            ret = tmpList(0)
        End If
        Return ret
    End Function
    ''' <summary>
    ''' ContainsCode overwrites ret only on a match, so an unknown code yields the EmptyJPInfo
    ''' placeholder.
    ''' </summary>
    Public Shared Function GetJPLInfo(ByVal JPCode As String) As JPLInfo
        Dim ret As JPLInfo = JPLInfo.EmptyJPInfo(JPCode)
        ContainsCode(JPCode, ret)
        Return ret
    End Function


    Public Shared Function GetDescription(ByVal JPCode As String) As String
        Return IIf(JPLInfoList.GetJPLInfo(JPCode) Is Nothing, String.Empty, JPLInfoList.GetJPLInfo(JPCode).Description)
    End Function

    Public Shared Function ContainsCode(ByVal ID As String, Optional ByRef RetInfo As JPLInfo = Nothing) As Boolean
        ' The first match is the text before any colon and NextMatch is the text after one, so
        ' "AJ:3" splits into "AJ" and "3". Without a colon, LineNo is empty.
        Dim JrnalType As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim LineNo As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch().ToString
        Return ContainsCode(JrnalType, LineNo, RetInfo)
    End Function

    Public Shared Function ContainsCode(ByVal jrnalType As String, ByVal lineNo As String, Optional ByRef RetInfo As JPLInfo = Nothing) As Boolean
        Dim ret As Boolean = False

        ' Any line number that is not all digits is reduced to empty before conversion.
        lineNo = Regex.Match(lineNo, "^[0-9]*$").Value
        Dim intLineNo As Integer = Helper.StrUtilities.Nz(lineNo, 0)
        ' Both sides are trimmed but compared case-sensitively, unlike GetJPLInfo(jrnalType,
        ' LineNo), which ignores case.
        Dim tmpList As IEnumerable(Of JPLInfo) = _
            (From info As JPLInfo In JPLInfoList.GetJPLInfoList _
            Where info.JrnalType.Trim.Equals(jrnalType.Trim) _
            AndAlso info.LineNo.Equals(intLineNo)).Take(1)

        If tmpList.Count > 0 Then
            RetInfo = tmpList.First
            ret = True
        Else

        End If
        Return ret
    End Function

    Public Shared Function ContainsCode(ByVal jrnalType As String, ByVal lineNo As Integer, Optional ByRef RetInfo As JPLInfo = Nothing) As Boolean
        Return ContainsCode(jrnalType, CStr(lineNo), RetInfo)
    End Function

    ''' <summary>
    ''' Carries no data, since the filter comes from the shared _DTB.
    ''' </summary>
    <Serializable()> Private Class FilterCriteria
    End Class
#End Region

#Region " Server-Side Code "

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' Notifications and read-only mode are switched off while adding and restored at the end.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using ctx As ContextManager(Of REF_DATADataContext) = _
              ContextManager(Of REF_DATADataContext).GetDataContext
            ' SUN_TB "AJP" selects only journal preset rows for the entity code.
            Dim result As IQueryable(Of SSRFMSC) = _
                    From _JPL In ctx.DataContext.SSRFMSCs _
                    Where _JPL.SUN_DB = JPLInfoList._DTB _
                    AndAlso _JPL.SUN_TB = "AJP"

            For Each r As SSRFMSC In result
                Dim info As JPLInfo = JPLInfo.GetJPLInfo(r)
                Me.Add(info)
            Next
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region
End Class
End Namespace
