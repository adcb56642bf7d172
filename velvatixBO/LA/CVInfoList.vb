' Keeps one shared, lazily fetched list of conversion rows for the current business entity code,
' and offers lookups, XML export and XSLT reports over it. GetCVInfoList fetches through the data
' portal into DataPortal_Fetch and ExecuteFetch, which load the SSRFCNV rows whose SUN_DB equals
' the cached entity code. The list is fetched again after InvalidateCache clears it, or when the
' context's entity code differs from the cached one. GetConverter searches the list in four steps
' of decreasing specificity. TransferOut and Report load the full CV object for each row in a code
' range.
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace LA

<Serializable()> _
Public Class CVInfoList
    Inherits ReadOnlyListBase(Of CVInfoList, CVInfo)

#Region " Business Methods "
    ''' <summary>
    ''' These fields are shared by all callers: _DTB records the entity code that _list was fetched
    ''' for, and _lockObj serialises the check-and-fetch in GetCVInfoList.
    ''' </summary>
    Private Shared _list As CVInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _lockObj As Object = New Object

#Region "Properties and Methods"

    ''' <summary>
    ''' The code bounds are inclusive string comparisons. Each matching row's key text goes to
    ''' CV.GetBO, and ObjectAdapter.Fill adds the loaded object to the table. Returns the number of
    ''' rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim CV_dset As New DataTable(GetType(CV).ToString)
        Dim CV_ado As New Data.ObjectAdapter
        For Each CVinf As CVInfo In GetCVInfoList()
            If _
            CVinf.Code >= Code_From And _
            CVinf.Code <= Code_To Then
                CV_ado.Fill(CV_dset, CV.GetBO(CVinf.ToString))
            End If
        Next

        Try
            ' Removes the object-state columns so that only business data is exported. If a column
            ' is missing, the exception is swallowed and the removals after it are skipped.
            CV_dset.Columns.Remove("IsNew")
            CV_dset.Columns.Remove("IsValid")
            CV_dset.Columns.Remove("IsSavable")
            CV_dset.Columns.Remove("IsDeleted")
            CV_dset.Columns.Remove("IsDirty")
            CV_dset.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' Attribute mapping makes WriteXml put each row's values in attributes rather than child
        ' elements.
        For Each xColumn As System.Data.DataColumn In CV_dset.Columns
            xColumn.ColumnMapping = System.Data.MappingType.Attribute
        Next

        CV_dset.WriteXml(FileName)
        Return CV_dset.Rows.Count
    End Function

    Public Shared Sub Report(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String, ByVal XslFileName As String)
        Dim myXslt As New Xml.Xsl.XslCompiledTransform

        ' Loads the stylesheet before any data work, so a bad XSL file fails early with the
        ' localised ERRORFORMAT message.
        Try
            myXslt.Load(XslFileName)
        Catch ex As Exception
            Throw New Exception(SatResourceProxy.ResStr("ERRORFORMAT"))
        End Try

        Dim BL_dset As New DataSet("DocumentElement")
        Dim xBL As CVInfoList = GetCVInfoList()
        Dim BL_ado As New Data.ObjectAdapter

        For Each blinf As CVInfo In xBL
            If _
            blinf.Code >= Code_From And _
            blinf.Code <= Code_To Then
                BL_ado.Fill(BL_dset, GetType(CV).ToString, CV.GetBO(blinf.ToString))
            End If
        Next

        ' A table exists only when at least one row was filled, so the state columns are removed
        ' only then.
        If BL_dset.Tables.Count > 0 Then
        BL_dset.Tables(0).Columns.Remove("IsNew")
        BL_dset.Tables(0).Columns.Remove("IsValid")
        BL_dset.Tables(0).Columns.Remove("IsSavable")
        BL_dset.Tables(0).Columns.Remove("IsDeleted")
        BL_dset.Tables(0).Columns.Remove("IsDirty")
        BL_dset.Tables(0).Columns.Remove("BrokenRulesCollection")
        End If

        Dim xmlDoc As New System.Xml.XmlDataDocument(BL_dset)
        Dim xmlWriter As IO.StreamWriter = IO.File.CreateText(FileName)

        Using xmlWriter

            myXslt.Transform(xmlDoc, Nothing, xmlWriter)

        End Using

    End Sub


#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetCVInfoList() As CVInfoList

        SyncLock _lockObj
            ' For example, if the list was fetched for entity A and the context now reports entity
            ' B, the list is fetched again and then serves B to every caller.
            If (_list Is Nothing) OrElse (Not _DTB = velvatixContext.CurrentBECode) Then
                _DTB = velvatixContext.CurrentBECode
                _list = DataPortal.Fetch(Of CVInfoList)(New FilterCriteria())
            End If

            Return _list
        End SyncLock

    End Function

    ''' <summary>
    ''' Leaves _DTB unchanged, so the next GetCVInfoList call fetches again for the current entity
    ''' code.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal ID As String, _
                                       Optional ByRef RetInfo As CVInfo = Nothing) As Boolean

        ' The query and the loop below both match the trimmed ID. RetInfo is only set on success.
        Dim q = From info As CVInfo In GetCVInfoList
                Where info.ToString = ID.Trim

        For Each info As CVInfo In q
            If info.ToString = ID.Trim Then
                RetInfo = info
                Return True
            End If
        Next
        Return False

    End Function

    Public Shared Function GetConverter(ByVal code As String, _
                                        ByVal Period As SmartPeriod, _
                                        ByVal Acct As String) As CVInfo

        ' Only the code is trimmed and upper-cased; Acct is compared as given against the trimmed
        ' account fields.
        code = code.Trim.ToUpper

        ' 1st
        Dim q1 = From info As CVInfo In GetCVInfoList _
                    Where info.Code = code _
                        AndAlso info.Period.Equals(Period) _
                        AndAlso (info.FromAcct = Acct OrElse (info.FromAcct <= Acct AndAlso info.ToAcct >= Acct))

        ' The search order is: code, period and account; then code and period; then code and
        ' account in any period; then code with an empty period text. Accounts are compared as
        ' strings, so the range 1000 to 1999 also matches account 15. First takes the earliest row
        ' in reader order.
        If q1.Count > 0 Then
            Return q1.First
        End If

        ' 2nd
        Dim q2 = From info As CVInfo In GetCVInfoList _
                    Where info.Code = code _
                        AndAlso info.Period.Equals(Period)

        If q2.Count > 0 Then
            Return q2.First
        End If

        'q3
        Dim q3 = From info As CVInfo In GetCVInfoList _
                    Where info.Code = code _
                        AndAlso (info.FromAcct = Acct OrElse (info.FromAcct <= Acct AndAlso info.ToAcct >= Acct))


        If q3.Count > 0 Then
            Return q3.First
        End If


        'q4
        Dim q4 = From info As CVInfo In GetCVInfoList _
                    Where info.Code = code _
                        AndAlso info.Period.Text = ""

        If q4.Count > 0 Then
            Return q4.First
        Else
            ' When no step matches, BusinessRuleStop receives the code, and the empty instance is
            ' returned only if that call comes back.
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Period rate for conversion code {0} is not found"), code)
            Return CVInfo.EmptyCVInfo()
        End If


    End Function

#End Region

    ''' <summary>
    ''' IsReadOnly is lifted so that Add is allowed, and list-change events are muted while rows
    ''' load; both are restored afterwards.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

    Private Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As FilterCriteria)
        Using cm As SqlClient.SqlCommand = BO.DataAccess.DataPortalExtensions.CreateSQLCommand(cn)

            cm.CommandText = ( _
                     <Script>SELECT * FROM [SSRFCNV] WHERE SUN_DB=@SUN_DB</Script>).Value.Trim
            cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))

            ' Rows are added in reader order, which is the order GetConverter's First picks from.
            Using dr As New SafeDataReader(cm.ExecuteReader)
                While dr.Read
                    Dim ucd As CVInfo = CVInfo.GetCVInfo(dr)
                    Me.Add(ucd)
                End While
            End Using

        End Using
    End Sub
#End Region

End Class

End Namespace
