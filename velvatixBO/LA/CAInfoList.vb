' Keeps a cached, read-only list of CAInfo records loaded from SSRFACC through the CSLA data
' portal, plus a dictionary keyed on AccntCode built from that list. Both caches belong to the
' code returned by velvatixContext.CurrentBECode and are rebuilt when that code differs from the
' stored _DTB. All cache access takes _lockObj. Lookups and validation rules go through the
' dictionary and then check DAG.CanAccess, while list getters copy the cached list into new
' filtered read-only lists. Other helpers export a code range to XML, drop table rows with
' rejected codes, and build code lists for SQL text.
Imports System.Xml.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.UsrMan
Imports Csla
Imports System.Data.SqlClient
Imports velvatix.BO.DataAccess

Namespace LA
<Serializable()> _
Public Class CAInfoList
    Inherits ReadOnlyListBase(Of CAInfoList, CAInfo)

    Private Shared _lockObj As New Object()

    ''' <summary>
    ''' Exports every accessible account whose code lies in the inclusive range Code_From to Code_To
    ''' and returns the number of rows written. Codes compare as strings, so with the range "100" to
    ''' "200" the code "1500" is included.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(CA).ToString())
        Dim oa As New Csla.Data.ObjectAdapter

        For Each ci As CAInfo In GetCAInfoList()
            If ci.Code >= Code_From AndAlso ci.Code <= Code_To Then
                ' ObjectAdapter creates columns from the business object's properties on the first
                ' fill and then adds one row per object.
                oa.Fill(dt, CA.GetBO(ci.ToString))
            End If
        Next

        ' Drops the columns produced by CSLA status properties. If no account matched, the table
        ' has no columns, the first Remove throws, and the empty Catch swallows it.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        For Each dc As DataColumn In dt.Columns
            ' Mapping as attributes writes each row as one element with its values as attributes.
            dc.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

    ''' <summary>
    ''' Removes rows whose trimmed ACCNT_CODE fails ContainsCode and returns the count. An empty
    ''' table, a missing column or an exception (which is logged) all return 0. Rows with a blank or
    ''' DBNull code are kept, because DBNull.ToString gives an empty string.
    ''' </summary>
    Public Shared Function ApplyAccountDAG(ByVal dt As DataTable) As Integer
        Try
            If dt.Rows.Count = 0 OrElse Not dt.Columns.Contains("ACCNT_CODE") Then Exit Try

            ' Rows are collected first and removed afterwards because removing from dt.Rows while
            ' enumerating it would break the enumeration.
            Dim rowsToRemove As New List(Of DataRow)
            For Each dr In dt.Rows
                Dim accntCode = dr("ACCNT_CODE")
                If accntCode Is Nothing OrElse String.IsNullOrEmpty(accntCode.ToString.Trim) Then
                    Continue For
                End If

                ' Codes unknown to the current company, or outside the user's data-access group,
                ' are removed.
                If Not CAInfoList.ContainsCode(accntCode.ToString.Trim) Then
                    rowsToRemove.Add(dr)
                End If
            Next
            ' HiddenRows is set only once per table. A later call on the same table that hides
            ' more rows leaves the first count in place.
            If rowsToRemove.Count > 0 AndAlso Not dt.ExtendedProperties.ContainsKey("HiddenRows") Then
                dt.ExtendedProperties.Add("HiddenRows", rowsToRemove.Count)
            End If

            For Each dr In rowsToRemove
                dt.Rows.Remove(dr)
            Next

            Return rowsToRemove.Count
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Function

    Public Shared Function GetMemoAccounts() As String
        ' Clears the cache so every call reloads from the database. The result looks like
        ' 'A1','A2', or a pair of quotes when no account has type "M".
        InvalidateCache()
        Dim memoAccnts = (From info In GetCAInfoList()
                  Where info.AccntType.Equals("M")
                  Select String.Format("'{0}'", info.AccntCode)).ToList

        If memoAccnts.Count = 0 Then Return "''"

        Return String.Join(",", memoAccnts.ToArray)
    End Function

    ''' <summary>
    ''' _DTB holds the context code the caches were loaded for. _list is the full unfiltered list,
    ''' and _caDic maps AccntCode to entries of _list.
    ''' </summary>
    Private Shared _DTB As String
    Private Shared _list As CAInfoList
    Private Shared _caDic As Dictionary(Of String, CAInfo)

    ''' <summary>
    ''' Every instance, including the filtered copies, stamps _DTB with the current context code.
    ''' </summary>
    Private Sub New()
        SyncLock _lockObj
            _DTB = velvatixContext.CurrentBECode()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the cached entry even when DAG denies access, because the Boolean from ContainsCode
    ''' is ignored. Unknown codes give EmptyCAInfo.
    ''' </summary>
    Public Shared Function GetCAInfo(ByVal CACode As String) As CAInfo
        Dim retInfo As CAInfo = CAInfo.EmptyCAInfo(CACode)
        ContainsCode(CACode, retInfo)
        Return retInfo
    End Function

    Public Shared Function GetDescription(ByVal CACode As String) As String
        Return GetCAInfo(CACode).Description
    End Function

    ''' <summary>
    ''' Returns the accessible accounts that have at least one row in the transaction table of the
    ''' current ledger and context.
    ''' </summary>
    Public Shared Function GetCAWithTrans() As CAInfoList
        ' This runs before the SQL is built because _DTB becomes part of the table name. The call
        ' below is what reloads the list and refreshes _DTB.
        If _DTB <> velvatixContext.CurrentBECode Then InvalidateCache()

        Dim f = GetCAInfoList_Full()

        ' XElement.Value joins the text parts with no separator. A ledger of "A" becomes "L",
        ' giving "FROM SALFLDG" followed by _DTB.
        Dim xScript As New XElement(XName.Get("Script", ""))
        xScript.Add("SELECT DISTINCT ACCNT_CODE FROM SA")
        xScript.Add(velvatixContext.CurrentLDG.Replace("A", "L"))
        xScript.Add("FLDG")
        xScript.Add(_DTB)
        xScript.Add(" ORDER BY ACCNT_CODE")
        Dim strSql As String = xScript.Value
        Dim dt As DataTable = SQLCommander.Extract(strSql, "", 0)

        ' Used only as a set of codes from the query; the Integer values are ignored.
        Dim CADic As New Dictionary(Of String, Integer)
        For Each r As DataRow In dt.Rows
            CADic.Add(r(0).ToString.Trim, 0)
        Next

        Dim list = New CAInfoList
        list.RaiseListChangedEvents = False
        list.IsReadOnly = False
        For Each info As CAInfo In f
            If CADic.ContainsKey(info.AccntCode) Then
                If DAG.CanAccess(info.DataAccessGroup) Then
                    list.Add(info)
                End If
            End If
        Next
        list.IsReadOnly = True
        list.RaiseListChangedEvents = True

        Return list
    End Function

    ''' <summary>
    ''' Returns a new copy filtered by DAG.CanAccess on each call, so callers never receive the
    ''' cached list itself, although the CAInfo items are shared.
    ''' </summary>
    Public Shared Function GetCAInfoList() As CAInfoList
        Dim f = GetCAInfoList_Full()

        Dim list = New CAInfoList
        list.RaiseListChangedEvents = False
        list.IsReadOnly = False
        For Each info As CAInfo In f
            If DAG.CanAccess(info.DataAccessGroup) Then
                list.Add(info)
            End If
        Next
        list.RaiseListChangedEvents = True
        list.IsReadOnly = True
        Return list
    End Function

    Private Shared Function GetCAInfoList_Full() As CAInfoList
        SyncLock _lockObj
            ' Reloads when nothing is cached or the context code has changed. Clearing _caDic
            ' makes GetCADic rebuild from the new list.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                _DTB = velvatixContext.CurrentBECode
                _caDic = Nothing
                _list = DataPortal.Fetch(Of CAInfoList)(New FilterCriteria())
            End If

            Return _list
        End SyncLock
    End Function

    Public Shared Sub InvalidateCache()
        SyncLock _lockObj
            _caDic = Nothing
            _list = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns True only when the trimmed code exists and DAG allows its group. RetInfo is always
    ''' assigned: the cached entry, even when access is denied, or EmptyCAInfo for an unknown code.
    ''' Code must not be Nothing.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Code As String, _
                                   Optional ByRef RetInfo As CAInfo = Nothing) As Boolean
        Code = Code.Trim()
        If GetCADic.ContainsKey(Code) Then
            RetInfo = GetCADic()(Code)
            Return DAG.CanAccess(RetInfo.DataAccessGroup)
        Else
            RetInfo = CAInfo.EmptyCAInfo(Code)
            Return False
        End If
    End Function

    ''' <summary>
    ''' CSLA rule that reads the property named by e.PropertyName through late binding. An empty
    ''' value passes. Closed accounts fail, and suspended accounts fail unless the user has the
    ''' OverrideSuspended permission for CA. Unknown or inaccessible codes fail with NOSUCHITEM.
    ''' </summary>
    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim val As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(val) Then Return True

        Dim RetInfo As CAInfo = Nothing
        If ContainsCode(val, RetInfo) Then
            Select Case RetInfo.Status
                Case ItemStatus.Closed
                    e.Description = String.Format(SatResourceProxy.ResStr("CLOSED"), _
                                                SatResourceProxy.ResStr("CA"), _
                                                RetInfo.AccntCode)
                    Return False
                Case ItemStatus.Suspended
                    If Permission.isPermited(String.Format("{0}.{1}", _
                                                    GetType(CA).ToString(), _
                                                    "OverrideSuspended")) Then
                        Return True
                    Else
                        e.Description = String.Format(SatResourceProxy.ResStr("SUSPENDED"), _
                                                    SatResourceProxy.ResStr("CA"), _
                                                    RetInfo.AccntCode)
                        Return False
                    End If
                Case Else
                    Return True
            End Select
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), _
                                    SatResourceProxy.ResStr("CA"), _
                                    val)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same lookup as ContainsLiveCode but without the status checks.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim val As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(val) Then Return True

        Dim RetInfo As CAInfo = Nothing
        If ContainsCode(val, RetInfo) Then
            Return True
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), _
                                        SatResourceProxy.ResStr("CA"), _
                                        val)
            Return False
        End If
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    ''' <summary>
    ''' Loads every SSRFACC row for SUN_DB equal to _DTB, which the constructor or
    ''' GetCAInfoList_Full has already set. A Nothing _DTB is sent as an empty string.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using db = New SqlConnection(Database.LanletecConnection)
            db.Open()
            Using command = db.CreateSQLCommand()
                command.CommandText = New XElement("Script", "SELECT * FROM SSRFACC WHERE SUN_DB=@SUN_DB").Value.Trim
                command.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                ' SafeDataReader returns default values instead of DBNull for CAInfo.GetCAInfo.
                Using data = New Csla.Data.SafeDataReader(command.ExecuteReader)
                    Dim ci As CAInfo
                    While data.Read
                        ci = CAInfo.GetCAInfo(data)
                        Add(ci)
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Builds the code dictionary from the full, unfiltered list. Dictionary.Add throws if two rows
    ''' share an AccntCode. SyncLock is re-entrant, so calling GetCAInfoList_Full while holding the
    ''' lock does not deadlock.
    ''' </summary>
    Private Shared Function GetCADic() As Dictionary(Of String, CAInfo)
        SyncLock _lockObj
            If _caDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                Dim f = GetCAInfoList_Full()

                _caDic = New Dictionary(Of String, CAInfo)
                For Each info In f
                    _caDic.Add(info.AccntCode, info)
                Next
            End If
            Return _caDic
        End SyncLock
    End Function
End Class
End Namespace
