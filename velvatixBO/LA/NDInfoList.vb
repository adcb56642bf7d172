' Provides a cached, read-only list of ND entries for the current business entity, loaded through
' the CSLA data portal from the SSRFMSCs table rows whose SUN_TB is "AND". GetNDInfoList holds the
' shared list and refetches it when it is empty or when velvatixContext.CurrentBECode differs from
' the stored code in _DTB. GetNDDic builds a Category-keyed dictionary over that list, which the
' ContainsCode lookups and the description, validation and amendability helpers read.
' InvalidateCache clears both caches so that the next call reloads them.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports System.Linq
Imports Csla.Data
Imports System.Data
Imports System.Linq.Expressions
Imports System.Text.RegularExpressions
Imports velvatix.DAL.REFDATA

Namespace LA

<Serializable()> _
Public Class NDInfoList
    Inherits Csla.ReadOnlyListBase(Of NDInfoList, NDInfo)

#Region " Constructors "

    ''' <summary>
    ''' Shared cache of the full list for the business-entity code held in _DTB.
    ''' </summary>
    Private Shared _list As NDInfoList
    ''' <summary>
    ''' Category-to-info index built from _list; it is set to Nothing whenever the list is reloaded.
    ''' </summary>
    Private Shared _ndDic As Dictionary(Of String, NDInfo)
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Exports every ND whose Code falls between Code_From and Code_To (string comparison,
    ''' inclusive) to an XML file and returns the number of exported rows.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(ND).ToString)

        With New Csla.Data.ObjectAdapter
            For Each info As velvatix.BO.LA.NDInfo In GetNDInfoList()
                If info.Code >= Code_From And info.Code <= Code_To Then
                    .Fill(dt, ND.GetND(info.Category, info.SubCategory))
                End If
            Next
        End With

        ' Drops the CSLA state columns so that only data fields are written. A missing column
        ' raises, and the remaining removals in the block are then skipped.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' Mapping each column as an attribute writes each row as a single element with its values
        ' as attributes.
        For Each column As DataColumn In dt.Columns
            column.ColumnMapping = System.Data.MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function

    Private Sub New()
        ' Every new instance, including lists built by GetNDInfoListByCategory, records the
        ' current business-entity code in the shared _DTB.
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetNDInfo(ByVal cat As String) As NDInfo
        ' Starts from an empty info, so an unknown category returns an empty entry rather than
        ' Nothing.
        Dim RetInfo As NDInfo = NDInfo.EmptyNDInfo("")
        ContainsCode(cat, RetInfo)

        Return RetInfo
    End Function

    Private Shared _lockObj As New Object
    Public Shared Function GetNDInfoList() As NDInfoList

        ' Reloads when nothing is cached or when the current business entity differs from the one
        ' the cache was loaded for.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                _DTB = velvatixContext.CurrentBECode
                ' Clearing the dictionary makes GetNDDic rebuild it from the newly fetched list.
                _ndDic = Nothing
                _list = DataPortal.Fetch(Of NDInfoList)(New FilterCriteria)
            End SyncLock
        End If

        Return _list
    End Function

    ''' <summary>
    ''' Matches by substring on the trimmed, upper-cased argument, so "ab" selects categories such
    ''' as "XAB1".
    ''' </summary>
    Public Shared Function GetNDInfoListByCategory(ByVal Category As String) As NDInfoList
        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim subList As New NDInfoList
        ' turn off events while the list is filled
        subList.RaiseListChangedEvents = False
        ' The result is a CSLA read-only list, so it is unlocked while it is filled and locked
        ' again before it is returned.
        subList.IsReadOnly = False

        For Each info As velvatix.BO.LA.NDInfo In (From _nd In GetNDInfoList() Where _nd.Category.Contains(Category.Trim.ToUpper))
            ' populate the new list
            subList.Add(info)
        Next

        ' turn on events again
        subList.RaiseListChangedEvents = True
        subList.IsReadOnly = True
        Return subList
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
        _ndDic = Nothing
    End Sub

#End Region

#Region " Common Methods "
    Public Shared Function ContainsCode(ByVal Code As String) As Boolean
        Return ContainsCode(Code, Nothing)
    End Function

    Public Shared Function ContainsID(ByVal ID As String) As Boolean
        ' The first match is the text before the first colon, and the next match is the text after
        ' it. For "AB:CD", cat is "AB" and subcat is "CD". Unlike ContainsCode, the comparison
        ' ignores case.
        Dim cat As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString.Trim
        Dim subcat As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString.TrimEnd
        Dim query = From info As NDInfo In GetNDInfoList() _
            Where (info.Category.Trim.Equals(cat, System.StringComparison.OrdinalIgnoreCase) AndAlso info.SubCategory.Equals(subcat.TrimEnd, System.StringComparison.OrdinalIgnoreCase))
        Return query.Count > 0
    End Function

    ''' <summary>
    ''' Trims the code, then looks up the exact category key. On a miss, RetInfo is set to an empty
    ''' info and the function returns False.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Code As String, ByRef RetInfo As NDInfo) As Boolean
        Code = Code.Trim
        If GetNDDic.ContainsKey(Code) Then
            RetInfo = GetNDDic.Item(Code)
            Return True
        End If
        RetInfo = NDInfo.EmptyNDInfo("")
        Return False
    End Function

    ''' <summary>
    ''' Validation rule that reads the named property from Target. An empty value passes, and an
    ''' unknown code fails with a localized "no such item" message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim Code As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        If String.IsNullOrEmpty(Code) Then Return True

        If ContainsCode(Code) Then Return True

        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("ND"), Code)
        Return False
    End Function

    ''' <summary>
    ''' Returns True only for a known category whose NonValidated flag is set. In every other case
    ''' it returns the default value, False.
    ''' </summary>
    Public Shared Function NonValidated(ByVal Category As String) As Boolean
        Dim RetInfo As NDInfo = Nothing
        If ContainsCode(Category, RetInfo) Then
            If RetInfo.NonValidated Then _
                Return True
        End If

    End Function

    Public Shared Function GetDescription(ByVal CategoryCode As String) As String
        Dim RetInfo As NDInfo = Nothing
        If ContainsCode(CategoryCode, RetInfo) Then
            Return RetInfo.Description
        End If
        ' For an unknown code, the fallback is the localized "Analysis" text followed by the code
        ' itself.
        Return SatResourceProxy.ResStr("Analysis") & CategoryCode
    End Function

    Public Shared Function Amendable(ByVal TCategory As String) As Boolean
        Dim RetInfo As NDInfo = Nothing
        ' Categories that are not found are treated as amendable.
        If Not ContainsCode(TCategory, RetInfo) Then _
            Return True
        Return RetInfo.Amendable

    End Function
#End Region

#Region " Data Access "

    <Serializable()> _
     Private Class FilterCriteria

        Public _DTB As String = String.Empty

        Public Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

    End Class

    ' called to retrieve all... all... all
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        Using _mgrDC As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()

            Dim _table = _mgrDC.DataContext.SSRFMSCs

            ' Filters on the shared _DTB field, which GetNDInfoList sets just before it calls the
            ' fetch.
            Dim _query = From _nd In _table Where _nd.SUN_DB = _DTB AndAlso _nd.SUN_TB = "AND"
            For Each _Item As SSRFMSC In _query
                Dim _info As NDInfo = NDInfo.GetNDInfo(_Item)
                Me.Add(_info)
            Next
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#Region " Static - DefaultDic "

    Private Shared Function GetNDDic() As Dictionary(Of String, NDInfo)
        If _ndDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode() Then
            Dim ndList As NDInfoList = GetNDInfoList()
            _ndDic = New Dictionary(Of String, NDInfo)
            For Each Item As NDInfo In ndList
                ' When two rows share a Category, the first one is kept.
                If Not _ndDic.ContainsKey(Item.Category) Then
                    _ndDic.Add(Item.Category, Item)
                End If
            Next
        End If
        Return (_ndDic)
    End Function

#End Region
#End Region

End Class
End Namespace
