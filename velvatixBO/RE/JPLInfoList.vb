' Provides a cached, read-only list of JPLInfo entries for the current business entity, plus
' lookups, an XML export and an XSL report over it. GetJPLInfoList is the single entry point. It
' reloads the shared list through DataPortal_Fetch whenever the cache is empty or
' velvatixContext.CurrentBECode has changed, and it records that code in _DTB, which the fetch
' uses as its filter. The lookups all query this cached list. TransferOut and Report walk the list
' and load the matching JP business objects into tables.
Imports Csla
Imports Csla.Data
Imports System.Xml
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports System.Linq.Expressions
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace RE

    <Serializable()> _
    Public Class JPLInfoList
        Inherits ReadOnlyListBase(Of JPLInfoList, JPLInfo)

#Region "Business Methods"

        ''' <summary>
        ''' Shared cache, so every caller in the process sees the same list until InvalidateCache
        ''' clears it or the business entity code changes.
        ''' </summary>
        Private Shared _list As JPLInfoList

        ''' <summary>
        ''' Business entity code the cached list was loaded for; DataPortal_Fetch filters rows by
        ''' it.
        ''' </summary>
        Private Shared _DTB As String = String.Empty

        Private Shared _lockObj As New Object

#Region "Transfer Methods"

        Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dt As New DataTable(GetType(JP).ToString)
            Dim O As New ObjectAdapter

            Dim RefInfoList = JPLInfoList.GetJPLInfoList

            For Each refInfo As JPLInfo In RefInfoList
                ' The range test is an inclusive string comparison on each entry's ToString, and
                ' that same value is the key passed to JP.GetBO.
                If refInfo.ToString >= Code_From And refInfo.ToString <= Code_To Then
                    O.Fill(dt, JP.GetBO(refInfo.ToString))
                End If
            Next

            ' Columns.Remove throws if a column is absent, so one missing column skips the
            ' removals after it, and the exception is swallowed.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try

            For Each x As DataColumn In dt.Columns
                ' Attribute mapping makes WriteXml put each row out as a single element with its
                ' values as attributes.
                x.ColumnMapping = MappingType.Attribute
            Next

            dt.WriteXml(FileName)
            ' Gives the number of JP objects written, which is 0 when no entry falls in the range.
            Return dt.Rows.Count
        End Function

#End Region

#Region "Report Methods"

        Shared Sub Report(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String, ByVal XslFileName As String)
            Dim trans As New System.Xml.Xsl.XslCompiledTransform
            Try
                trans.Load(XslFileName)
            Catch ex As Exception
                ' Any load failure is replaced by a localized message, so the original error
                ' detail is not passed on.
                Throw New Exception(SatResourceProxy.ResStr("InvalidXSL"))
            End Try

            ' The dataset name becomes the XML root element that the stylesheet sees.
            Dim dtDS As New DataSet("DocumentElement")

            Dim RefInfoList = JPLInfoList.GetJPLInfoList
            Dim O As New ObjectAdapter

            For Each refInfo As JPLInfo In JPLInfoList.GetJPLInfoList
                ' Unlike TransferOut, the range here is tested on JrnalType, so every line of a
                ' matching journal type is included.
                If refInfo.JrnalType >= Code_From And refInfo.JrnalType <= Code_To Then
                    O.Fill(dtDS, GetType(JP).ToString, JP.GetBO(refInfo.ToString))
                End If
            Next

            Try
                dtDS.Tables(0).Columns.Remove("IsNew")
                dtDS.Tables(0).Columns.Remove("IsValid")
                dtDS.Tables(0).Columns.Remove("IsSavable")
                dtDS.Tables(0).Columns.Remove("IsDeleted")
                dtDS.Tables(0).Columns.Remove("IsDirty")
                dtDS.Tables(0).Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try

            ' XmlDataDocument lets the XSL transform read the dataset as XML.
            Dim DataXML As New XmlDataDocument(dtDS)
            'Create output textstream.
            Using sw As IO.StreamWriter = IO.File.CreateText(FileName)
                ' Execute the transform and output the results to a writer.
                trans.Transform(DataXML, Nothing, sw)
            End Using
        End Sub

#End Region

        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

#End Region

        Public Overloads Shared Function GetJPLInfoList() As JPLInfoList
            ' The list is reloaded when it was never loaded, was invalidated, or was loaded for a
            ' different business entity code.
            If (_list Is Nothing) OrElse (_DTB <> velvatixContext.CurrentBECode) Then
                SyncLock _lockObj
                    _DTB = velvatixContext.CurrentBECode
                    _list = DataPortal.Fetch(Of JPLInfoList)(New FilterCriteria)
                End SyncLock
            End If

            Return _list
        End Function

        ''' <summary>
        ''' Carries no data; it only routes DataPortal.Fetch to DataPortal_Fetch.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
        End Class

        Public Shared Function GetJPInfoListByJrnalType(ByVal pJrnalType As String) As List(Of JPLInfo)
            ' A null type is treated as empty. The match is exact and case-sensitive against the
            ' stored JrnalType.
            pJrnalType = StrUtilities.Nz(pJrnalType, "").Trim
            Return (From info In GetJPLInfoList() Where info.JrnalType.Equals(pJrnalType)).ToList
        End Function

        Public Shared Sub InvalidateCache()
            _list = Nothing
        End Sub

        Public Shared Function GetJPLInfo(ByVal jrnalType As String, ByVal LineNo As Integer) As JPLInfo
            Dim rInfos As IEnumerable(Of JPLInfo)
            Dim rInfosCount As Integer

            Dim resInfo As JPLInfo = JPLInfo.EmptyJPInfo(jrnalType)

            ' The type match ignores case, and results are sorted by LineNo.
            Dim q = (From info In GetJPLInfoList() Where info.JrnalType.Equals(jrnalType, StringComparison.OrdinalIgnoreCase) Order By info.LineNo)

            rInfosCount = q.Count

            If rInfosCount = 0 Then
                Return resInfo
            ElseIf rInfosCount = 1 Then
                ' With a single entry, that entry is returned whatever LineNo is asked for.
                Return q(0)
            ElseIf rInfosCount > 1 Then
                resInfo = q.First
            End If

            ' Line numbers wrap around the count. With 3 entries and LineNo 5, seq is ((5-1) Mod
            ' 3)+1 = 2. With LineNo 0, VB Mod keeps the sign, so seq = (-1 Mod 3)+1 = 0.
            Dim seq As Integer = ((LineNo - 1) Mod (rInfosCount)) + 1
            rInfos = q.Where(Function(info) info.LineNo.Equals(seq)).Take(1)

            ' When no entry has LineNo seq, the lowest-numbered entry set above is kept.
            If rInfos.Count > 0 Then
                resInfo = rInfos(0)
            End If

            Return resInfo

        End Function

        Public Shared Function GetJPLInfo(ByVal JPCode As String) As JPLInfo
            ' Returns an empty info for the code unless ContainsCode finds a match and overwrites
            ' it through ByRef.
            Dim rdInfo As JPLInfo = JPLInfo.EmptyJPInfo(JPCode)
            ContainsCode(JPCode, rdInfo)
            Return rdInfo
        End Function

        Public Shared Function GetDescription(ByVal JPCode As String) As String
            Return IIf(GetJPLInfo(JPCode) Is Nothing, "", GetJPLInfo(JPCode).Description)
        End Function

        Shared Function ContainsCode(ByVal ID As String, Optional ByRef RetInfo As JPLInfo = Nothing) As Boolean
            ' For "GJ:3", the first match is the text before the colon ("GJ") and the next match
            ' is the text after it ("3"). With no colon, the second value is empty.
            Dim id1_ As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString ' jrnalType
            Dim id2_ As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString 'LineNo
            Return ContainsCode(id1_, id2_, RetInfo)
        End Function

        Shared Function ContainsCode(ByVal jrnalType As String, ByVal lineNo As String, Optional ByRef RetInfo As JPLInfo = Nothing) As Boolean
            ' The line number is kept only if it is all digits, so "3a" becomes an empty string.
            lineNo = Regex.Match(lineNo, "^[0-9]*$").Value
            Dim _lineNo As Integer = StrUtilities.Nz(lineNo, 0)
            Dim rInfos = (From info In GetJPLInfoList() _
                            Where info.JrnalType.Trim.Equals(jrnalType.Trim) _
                            AndAlso _
                            info.LineNo.Equals(_lineNo)).Take(1)

            If rInfos.Count > 0 Then
                RetInfo = rInfos.First
                Return True
            End If

            Return False
        End Function

        Shared Function ContainsCode(ByVal jrnalType As String, ByVal lineNo As Integer, Optional ByRef RetInfo As JPLInfo = Nothing) As Boolean
            Return ContainsCode(jrnalType, CStr(lineNo), RetInfo)
        End Function

#Region "Data Access"

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' Turn off RaiseListChangedEvents so the 
            ' change is not escalated like an add
            Me.RaiseListChangedEvents = False
            ' Remove the read-only restriction to the collection
            IsReadOnly = False

            ' The data context is disposed when the Using block ends.
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Only rows of table "RJP" for the business entity in _DTB are loaded.
                Dim data = (From _JPL In ctx.DataContext.velvatix_RFMSCs _
                                Where _JPL.VELVATIX_DB = _DTB _
                                      AndAlso _JPL.VELVATIX_TB = "RJP")

                For Each item As velvatix_RFMSC In data
                    Dim child = JPLInfo.GetJPLInfo(item)
                    Me.Add(child)
                Next

            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub


#End Region

    End Class

End Namespace
