' Loads, caches and filters collections of SINVInfo sales invoice headers from the SIMFHDR table,
' whose name is suffixed with the current business entity code. GetSINVInfoList keeps one shared
' cached list per business entity, and single-item lookups, descriptions and validation all go
' through ContainsCode against that cache. The Interfaceable methods and GetSINVInfoListByQD
' instead build their own SQL, pass it inside FilterCriteria and fetch fresh, uncached lists.
' DataPortal_Fetch runs that SQL, or a default site query when none is given, and turns each row
' into a SINVInfo.
Imports System.Xml.Linq
Imports System.Data.Linq
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.DataAccess

Namespace RE

<Serializable()> _
Public Class SINVInfoList
    Inherits Csla.ReadOnlyListBase(Of SINVInfoList, SINVInfo)
    Implements IQueryWorkSheet

#Region " Business Method "

    ''' <summary>
    ''' Shared cache of the full list; InvalidateCache clears it and GetSINVInfoList rebuilds it on
    ''' demand.
    ''' </summary>
    Private Shared _list As SINVInfoList
    Private Const _SUNTB As String = ""
    ''' <summary>
    ''' Business entity and site used by the default fetch query; the constructor refreshes both
    ''' from the context whenever a list is built.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Business entity code the cached list was loaded for; a mismatch with the current code forces
    ''' a reload.
    ''' </summary>
    Private Shared _listDTB As String = String.Empty
    Private Shared _SITE As String = String.Empty

#End Region
#Region " Export & Import "
    ''' <summary>
    ''' Exports every cached invoice whose Code lies in the inclusive range Code_From to Code_To.
    ''' Each one is loaded as a full SINV object, flattened into a DataTable and written to an XML
    ''' file; the function returns the number of rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String _
                                , ByVal Code_To As String _
                                , ByVal FileName As String) As Integer
        Dim _dt As New DataTable(GetType(SINV).ToString)
        Dim adp As New Csla.Data.ObjectAdapter

        For Each item As SINVInfo In GetSINVInfoList()
            If item.Code >= Code_From AndAlso item.Code <= Code_To Then
                adp.Fill(_dt, SINV.GetBO(item.ToString))
            End If
        Next

        ' Drops the CSLA state columns from the export. All removals share one Try, so the first
        ' missing column stops the rest, and the exception is swallowed so the export continues.
        Try
            _dt.Columns.Remove("IsNew")
            _dt.Columns.Remove("IsValid")
            _dt.Columns.Remove("IsSavable")
            _dt.Columns.Remove("IsDeleted")
            _dt.Columns.Remove("IsDirty")
            _dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        ' With every column mapped as an attribute, WriteXml writes each row as one element that
        ' carries its values as attributes.
        For Each dc As DataColumn In _dt.Columns
            dc.ColumnMapping = MappingType.Attribute
        Next

        _dt.WriteXml(FileName)

        Return _dt.Rows.Count

    End Function
#End Region

#Region " Export Dataset For FAST Reports"
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clears the cache first, so the report reflects the current database rather than a stale
        ' list.
        InvalidateCache()
        Dim _list As List(Of SINVInfo) = GetSINVInfoList.ToList
        Dim adp As New ObjectShredder(Of SINVInfo)
        Dim _ds As New List(Of DataTable)
        _ds.Add(adp.Shred(_list, Nothing, LoadOption.OverwriteChanges))
        Return _ds
    End Function
#End Region

    ''' <summary>
    ''' Runs on every fetch, because the data portal creates a new list, and refreshes the shared
    ''' entity and site used by the default query.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _SITE = Context.velvatixContext.MySite
    End Sub

#Region " Factory Methods "

    '''<summary> Return an SINVInfo given its proformaNo </summary>
    ''' <param name="pProformaNo">Bussiness Object Code to return</param>
    Public Shared Function GetSINVInfo(ByVal pProformaNo As String) As SINVInfo

        ' Starts from a placeholder, so the result is never Nothing; when the code is not in the
        ' cached list, the caller gets an object with only ProformaNo set and an empty
        ' Description.
        Dim ret As SINVInfo = SINVInfo.EmptySINVInfo(pProformaNo)
        SINVInfoList.ContainsCode(pProformaNo, ret)
        Return ret

    End Function

    Public Shared Function GetDescription(ByVal pProformaNo As String) As String

        Return SINVInfoList.GetSINVInfo(pProformaNo).Description

    End Function

    '''<summary> Return a list of Interfaceable (unflag1) proforma invoices </summary>
    Public Shared Function GetInterfaceableByProformaNo(ByVal pProformaNo As String) As SINVInfoList

        ' The proforma interface journal code comes from REDInfo; when there is none, an empty
        ' list is returned.
        Dim _profInterface As String = REDInfo.GetREDInfo.ProformaInterface
        If String.IsNullOrEmpty(_profInterface) Then Return New SINVInfoList

        Dim _accJournal As LA.LIInfo = LA.LIInfoList.GetLIInfo(_profInterface)
        ' The query runs only when that journal belongs to the current ledger; otherwise the
        ' result is an empty list.
        If _accJournal.Ledger.Equals(Context.velvatixContext.CurrentLDG) Then
            Dim _sqlscript As String
            ' Selects the given proforma number only while FLAG_1 is blank or null and the status
            ' is Proforma or Issued. Single quotes are doubled and Nothing becomes an empty
            ' string. Unlike the default query, it does not filter by SITE, and the result
            ' bypasses the cache.
            _sqlscript = <Script> SELECT * FROM SIMFHDR<%= Context.velvatixContext.CurrentBECode %> 
                              WHERE [PROFORMA_NO] = '<%= If(pProformaNo, String.Empty).Replace("'", "''") %>' AND ([FLAG_1] = '' OR [FLAG_1] IS NULL) 
                              AND (STATUS = '<%= SaleInvStatus.Proforma.ToString %>' OR STATUS = '<%= SaleInvStatus.Issued.ToString %>')</Script>.Value
            Dim fc As New FilterCriteria
            fc._sqlText = _sqlscript
            Return DataPortal.Fetch(Of SINVInfoList)(fc)
        Else
            Return New SINVInfoList
        End If

    End Function

    Public Shared Function GetInterfaceablePROF() As SINVInfoList

        Dim _profInterface As String = REDInfo.GetREDInfo.ProformaInterface
        If String.IsNullOrEmpty(_profInterface) Then Return New SINVInfoList

        Dim _accJournal As LA.LIInfo = LA.LIInfoList.GetLIInfo(_profInterface)
        If _accJournal.Ledger.Equals(Context.velvatixContext.CurrentLDG) Then
            Dim _sqlscript As String
            ' Same filter as GetInterfaceableByProformaNo without the number condition, ordered by
            ' proforma number.
            _sqlscript = <Script> SELECT * FROM SIMFHDR<%= Context.velvatixContext.CurrentBECode %> 
                                   WHERE (STATUS = '<%= SaleInvStatus.Proforma.ToString %>' OR STATUS = '<%= SaleInvStatus.Issued.ToString %>')
                                   AND ([FLAG_1] = '' OR [FLAG_1] IS NULL)
                                   ORDER BY [PROFORMA_NO]</Script>.Value
            Dim fc As New FilterCriteria
            fc._sqlText = _sqlscript
            Return DataPortal.Fetch(Of SINVInfoList)(fc)
        Else
            Return New SINVInfoList
        End If
    End Function

    '''<summary> Return a list of Interfaceable (unflag2) Issued Sales Invoices </summary>
    Public Shared Function GetInterfaceableByREI(ByVal pProformaNo As String) As SINVInfoList

        ' Issued-invoice interfacing uses the sale invoice journal instead of the proforma one and
        ' keys on FLAG_2.
        Dim _profInterface As String = REDInfo.GetREDInfo.SaleInvInterface
        If String.IsNullOrEmpty(_profInterface) Then Return New SINVInfoList

        Dim _accJournal As LA.LIInfo = LA.LIInfoList.GetLIInfo(_profInterface)
        If _accJournal.Ledger.Equals(Context.velvatixContext.CurrentLDG) Then
            Dim _sqlscript As String
            ' Only Issued rows qualify here, so a Proforma row with the same number is excluded.
            _sqlscript = <Script> SELECT * FROM SIMFHDR<%= Context.velvatixContext.CurrentBECode %> 
                              WHERE [PROFORMA_NO] = '<%= If(pProformaNo, String.Empty).Replace("'", "''") %>' AND ([FLAG_2] = '' OR [FLAG_2] IS NULL) 
                              AND STATUS = '<%= SaleInvStatus.Issued.ToString %>'</Script>.Value
            Dim fc As New FilterCriteria
            fc._sqlText = _sqlscript
            Return DataPortal.Fetch(Of SINVInfoList)(fc)
        Else
            Return New SINVInfoList
        End If

    End Function

    Public Shared Function GetInterfaceableREI() As SINVInfoList

        Dim _profInterface As String = REDInfo.GetREDInfo.SaleInvInterface
        If String.IsNullOrEmpty(_profInterface) Then Return New SINVInfoList

        Dim _accJournal As LA.LIInfo = LA.LIInfoList.GetLIInfo(_profInterface)
        If _accJournal.Ledger.Equals(Context.velvatixContext.CurrentLDG) Then
            Dim _sqlscript As String
            ' Ordered by invoice prefix and then number, the two parts that LookUp joins.
            _sqlscript = <Script> SELECT * FROM SIMFHDR<%= Context.velvatixContext.CurrentBECode %> 
                              WHERE STATUS = '<%= SaleInvStatus.Issued.ToString %>' AND ([FLAG_2] = '' OR [FLAG_2] IS NULL)
                              ORDER BY [INV_PREFIX],[INV_NO]</Script>.Value
            Dim fc As New FilterCriteria
            fc._sqlText = _sqlscript
            Return DataPortal.Fetch(Of SINVInfoList)(fc)
        Else
            Return New SINVInfoList
        End If
    End Function

    '''<summary> Return an empty SINVInfoList  </summary>
    '''<remarks> used when out of range, or no records selected </remarks>
    Public Shared Function EmptySINVList() As SINVInfoList

        Return New SINVInfoList

    End Function

    '''<summary> Return the entire list </summary>
    Public Shared Function GetSINVInfoList() As SINVInfoList

        ' Reloads when nothing is cached or when the current business entity has changed since the
        ' last load, so switching entity discards the other entity's list.
        If _list Is Nothing OrElse _listDTB <> Context.velvatixContext.CurrentBECode Then
            ' Both fields are set before the fetch, so DataPortal_Fetch builds its default query
            ' for the new entity.
            _DTB = Context.velvatixContext.CurrentBECode
            _listDTB = _DTB
            _list = DataPortal.Fetch(Of SINVInfoList)(New FilterCriteria())
        End If

        Return _list

    End Function

    Public Shared Function GetSINVInfoListByQD(ByVal pQD As QD) As SINVInfoList

        ' The SQL comes wholly from the QD object and runs as given; its rows must carry every
        ' column that SINVInfo reads.
        Dim _sqlscript As String = pQD.BuildSQL("", "")
        Dim fc As FilterCriteria = New FilterCriteria()
        fc._sqlText = _sqlscript
        Return DataPortal.Fetch(Of SINVInfoList)(fc)

    End Function

    '''<summary> Invalidate the cache. </summary>
    Public Shared Sub InvalidateCache()

        _list = Nothing

    End Sub

    '''<summary> Determines whether the list contains the specified pProformaNo </summary>
    Public Shared Function ContainsCode(ByVal pProformaNo As String, _
    Optional ByRef RetInfo As SINVInfo = Nothing) As Boolean
        ' Placeholder returned through RetInfo when there is no match, so callers always get an
        ' object carrying the requested code.
        Dim _tempInfo As SINVInfo = SINVInfo.EmptySINVInfo(pProformaNo)
        Dim query = (From info In GetSINVInfoList() _
                    Where info.CompareTo(pProformaNo) = 0).GetEnumerator
        ' Only the first match is used, since the loop returns True at once; if the loop ends
        ' without a match, the function returns its default value, False.
        While query.MoveNext
            RetInfo = query.Current
            Return True
        End While
        RetInfo = _tempInfo
    End Function

    '''<summary>Determines whether the list contains the code held by the validated property.</summary>
    Public Shared Function ContainsCode(ByVal Target As Object, _
                                         ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' Reads the validated property by name through late binding and treats its value as a
        ' proforma number.
        Dim pCode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))

        ' An empty code passes; a code not found sets a message, formatted from resources, that
        ' names the item type and the code.
        If String.IsNullOrEmpty(pCode) Then
            Return True
        ElseIf ContainsCode(pCode) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("SINV"), pCode)
            Return False
        End If

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries raw SQL to the data portal; an empty _sqlText selects the default site query.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Friend _sqlText As String
        Public Sub New()
            _sqlText = String.Empty
        End Sub
    End Class

    '''<summary>
    '''Load the read-only collection using the criteria's SQL text, 
    '''or all invoices of the current site when no SQL text is given.
    '''</summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' List change events are muted and the read-only lock lifted only while loading, then both
        ' are restored once all rows are added.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        Dim ti As SINVInfo

        Using mng As ConnectionManager = ConnectionManager.GetManager()
            Using cmd As System.Data.SqlClient.SqlCommand = mng.Connection.CreateSQLCommand

                cmd.CommandType = CommandType.Text
                If String.IsNullOrEmpty(criteria._sqlText) Then
                    ' Default query: all headers in the entity table for the current site, using
                    ' the shared values set in the constructor.
                    cmd.CommandText = <Script>SELECT * FROM SIMFHDR<%= _DTB %> WHERE SITE='<%= _SITE %>'</Script>.Value
                Else
                    cmd.CommandText = criteria._sqlText
                End If

                Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader())
                    While dr.Read
                        ti = SINVInfo.GetSINVInfo(dr)
                        Me.Add(ti)
                    End While
                End Using

            End Using
        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

#Region " IQueryWorkSheet "
    ''' <summary>
    ''' Shortcuts resolve through Helper.Action; the worksheet offers Amend, Delete and Exit, while
    ''' PostRevision returns Nothing and UnlockAll does nothing.
    ''' </summary>
    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return Helper.Action.CommandOf(shortcut)
    End Function
    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "INV"
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return Me.GetType.ToString
    End Function
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return New String() {"Amend", "Delete", "Exit"}
    End Function
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return Nothing
    End Function
    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "PROF2LA"
    End Function
#End Region

End Class

End Namespace
