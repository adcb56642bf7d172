' Loads and caches read-only bar code records, one table per business entity, and also serves
' filtered, uncached queries. GetBRCInfoList fetches through the data portal only when there is no
' cache or the current entity code differs from _DTB; DataPortal_Fetch then reads rows into the
' list. Lookups such as ContainsCode, ContainsID and GetBRCInfo scan that cached list, and
' TransferOut uses it to export a code range to XML. InvalidateCache drops the list. _DTB decides
' which table the default query reads, so it must be set before a fetch.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports System.Linq
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Data

Namespace BarCode
    <Serializable()> _
    Public Class BRCInfoList : Inherits ReadOnlyListBase(Of BRCInfoList, BRCInfo)

#Region "DataPortal Implementation"
        ''----------------------------------------------------------------------------------------
        <Serializable()> _
        Private Class FilterCriteria
            ''' <summary>
            ''' When empty, DataPortal_Fetch builds its default query over the whole table for the
            ''' entity code in _DTB. When set, the caller's SQL is used as is.
            ''' </summary>
            Public _sqlText As String
            ''' <summary>
            ''' Each pair becomes a named SQL parameter, so the keys must match the placeholders in
            ''' _sqlText.
            ''' </summary>
            Public _parameters As New Dictionary(Of String, Object)
            Public Sub New()
                _sqlText = String.Empty
            End Sub
        End Class

        'inherits constructor from base class. private constructor here will avoid other class to create a new one
        Private Shared _list As BRCInfoList
        ''' <summary>
        ''' Entity code that the cached list and the default fetch query belong to; comparing it
        ''' with the current code is how a switch of business entity is detected.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Shared by every fetch, so only one DataPortal_Fetch at a time fills a list.
        ''' </summary>
        Private Shared _lockObj As New Object
        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            SyncLock _lockObj
                ' The list is opened for Add while it loads and closed again at the end, with
                ' change events muted so binders see no per-row events.
                MyBase.RaiseListChangedEvents = False
                MyBase.IsReadOnly = False
                Using connection As New SqlClient.SqlConnection(Database.LanletecConnection)
                    connection.Open()
                    Using command As SqlCommand = connection.CreateSQLCommand()
                        If Not String.IsNullOrEmpty(criteria._sqlText) Then
                            command.CommandText = criteria._sqlText
                        Else
                            ' XElement joins its text children with no separator. For example,
                            ' entity code "01" gives "SELECT * FROM velvatix_BARCODE01".
                            command.CommandText = New XElement("SqlText",
                                                               "SELECT * FROM velvatix_BARCODE",
                                                               _DTB).Value.Trim

                        End If
                        For Each param In criteria._parameters
                            command.Parameters.AddWithValue(param.Key, param.Value)
                        Next
                        ' SafeDataReader hands BRCInfo.GetBRCInfo default values in place of
                        ' DBNull for null columns.
                        Using reader As New Csla.Data.SafeDataReader(command.ExecuteReader)
                            While reader.Read()
                                Dim info As BRCInfo = BRCInfo.GetBRCInfo(reader)
                                Me.Add(info)
                            End While
                        End Using
                    End Using
                End Using
                MyBase.IsReadOnly = True
                MyBase.RaiseListChangedEvents = True
            End SyncLock
        End Sub


#End Region

#Region "Factory Methods"

        Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer
            Dim dt As New DataTable(GetType(BRC).ToString)
            Dim oad As New ObjectAdapter
            ' The range test is a string comparison on Code, not a numeric one: with "A100" to
            ' "A200", "A1500" is inside the range because it sorts before "A200".
            For Each Item As BRCInfo In GetBRCInfoList()
                If Item.Code >= Code_From And Item.Code <= Code_To Then
                    ' Each match is loaded again as a full BRC through its ToString key, and
                    ' ObjectAdapter adds one row holding its public properties.
                    oad.Fill(dt, BRC.GetBO(Item.ToString))
                End If
            Next
            ' The removals share one Try, so the first missing column ends the removals after it
            ' without an error.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try
            ' Every column is written as an XML attribute, giving one element per bar code.
            For Each col As DataColumn In dt.Columns
                col.ColumnMapping = MappingType.Attribute
            Next
            dt.WriteXml(FileName)
            Return dt.Rows.Count()
        End Function

        Public Shared Function GetMyReportDataset() As System.Collections.Generic.List(Of System.Data.DataTable)

            ' Clears the cache so the report reads fresh rows from the database.
            InvalidateCache()
            Dim _List = BRCInfoList.GetBRCInfoList.ToList
            Dim shredder = New ObjectShredder(Of BRCInfo)()


            Dim table0 As DataTable = shredder.Shred((_List), Nothing, Nothing)

            Dim _myDatasource As New System.Collections.Generic.List(Of System.Data.DataTable)
            _myDatasource.Add(table0)
            Return _myDatasource

        End Function

        ''' <summary>
        ''' When the entity code has changed since the last build, the cache is dropped before _DTB
        ''' is moved to the current code.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
            If _DTB <> Context.velvatixContext.CurrentBECode() Then InvalidateCache()
            _DTB = Context.velvatixContext.CurrentBECode()
        End Sub

        Public Shared Function GetBRCInfo(ByVal pProfile As String, ByVal pBarCode As String) As BRCInfo
            Dim RetVal As BRCInfo = BRCInfo.EmptyBRCInfo(pProfile, pBarCode)
            Dim Id = RetVal.ToString
            Dim Found As BRCInfo = Nothing
            ' ContainsID matches on the ToString key of the placeholder; when nothing matches, the
            ' placeholder built from the two keys is returned.
            If ContainsID(Id, Found) Then RetVal = Found
            Return RetVal
        End Function

        Public Shared Function EmptyBRCInfoList() As BRCInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode() Then
                InvalidateCache()
            End If
            ' Both this check and the constructor compare against _DTB; the constructor is the one
            ' that records the new code.
            Return New BRCInfoList
        End Function

        Public Shared Function GetBRCInfoList() As BRCInfoList
            ' _DTB is updated before the fetch because the default query takes its table name from
            ' it.
            If _list Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
                _DTB = Context.velvatixContext.CurrentBECode()
                _list = DataPortal.Fetch(Of BRCInfoList)(New FilterCriteria())
            End If
            Return _list
        End Function
        Public Shared Function GetBarCodeDic() As Dictionary(Of String, String)
            Dim dic As New Dictionary(Of String, String)
            Dim Sql As String =
                            New XElement("SqlText",
                                        "SELECT BAR_CODE, MASTER_ITEM FROM velvatix_BARCODE",
                                        Context.velvatixContext.CurrentBECode(),
                                        " WHERE NOT STATUS='Closed' ORDER BY BAR_CODE ASC").Value.Trim
            ' Unlike the other queries this goes straight to the database and never touches the
            ' cache.
            Dim dt As DataTable = SQLCommander.Extract(Sql, "", 0)

            For Each row As DataRow In dt.Rows
                Dim myCode As String = DNz(row(0), String.Empty).Trim
                Dim myRefer As String = DNz(row(1), String.Empty).Trim
                ' Keys are trimmed first, so two bar codes that differ only by spaces collapse to
                ' one entry, and the first in BAR_CODE order keeps its master item.
                If Not dic.ContainsKey(myCode) Then
                    dic.Add(myCode, myRefer)
                End If
            Next
            Return dic
        End Function
        ''' <summary>
        ''' The table name uses the current business entity. Filtered results are not
        ''' cached. A null profile matches only empty PROFILE values.
        ''' </summary>
        Public Shared Function GetBRCInfoListByProfileCode(ByVal pProfile As String) As BRCInfoList
            Dim Sql As String =
                                New XElement("SqlText",
                                            "SELECT * FROM velvatix_BARCODE", Context.velvatixContext.CurrentBECode(), " WHERE PROFILE=@Profile").Value.Trim
            Dim crit As New FilterCriteria
            crit._sqlText = Sql
            crit._parameters.Add("@Profile", If(pProfile, String.Empty))
            ' Every call runs a new query and returns a new list; _list is left unchanged.
            Return DataPortal.Fetch(Of BRCInfoList)(crit)
        End Function

        Public Shared Function GetBRCInfoListByProfileCodeAndMasterItem(ByVal pProfile As String, ByVal masterItem As String) As BRCInfoList
            Dim Sql As String =
                                New XElement("SqlText",
                                            "SELECT * FROM velvatix_BARCODE", Context.velvatixContext.CurrentBECode(), " WHERE PROFILE=@Profile AND MASTER_ITEM=@MasterItem").Value.Trim
            Dim crit As New FilterCriteria
            crit._sqlText = Sql
            crit._parameters.Add("@Profile", If(pProfile, String.Empty))
            ' Both filters must match; a null argument filters on an empty string.
            crit._parameters.Add("@MasterItem", If(masterItem, String.Empty))
            Return DataPortal.Fetch(Of BRCInfoList)(crit)
        End Function
        ''' <summary>
        ''' Only the list is cleared; _DTB keeps its value.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            ' ReadOnly collections cannot be invalidated by object status
            _list = Nothing
        End Sub

#End Region
#Region "Not IsEdit"

        Public Shared Function ContainsCode(ByVal pProfile As String, ByVal pBarCode As String, Optional ByRef RetInfo As BRCInfo = Nothing) As Boolean
            Dim RetVal As BRCInfo = BRCInfo.EmptyBRCInfo(pProfile, pBarCode)
            ' Linear scan of the cached list using BRCInfo.CompareTo; only the first match is
            ' returned.
            For Each info As BRCInfo In (From item In GetBRCInfoList() Where item.CompareTo(RetVal) = 0)
                RetInfo = info
                Return True
            Next

            ' On a miss RetInfo still gets the placeholder holding the requested profile and bar
            ' code.
            RetInfo = RetVal
            Return False
        End Function

        Public Shared Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As BRCInfo = Nothing) As Boolean
            Dim RetVal As BRCInfo = BRCInfo.EmptyBRCInfo("", "")
            For Each info As BRCInfo In (From item In GetBRCInfoList() Where item.CompareTo(ID) = 0)
                RetInfo = info
                Return True
            Next

            ' On a miss RetInfo gets a placeholder with an empty profile and bar code rather than
            ' the searched ID.
            RetInfo = RetVal
            Return False
        End Function
#End Region


    End Class

End Namespace
