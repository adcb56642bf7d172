' Keeps a read-only, cached list of barcode definitions for the current business entity code,
' loaded through the CSLA data portal from reference rows tagged "BAR". GetBARInfoList fills the
' shared _list when it is empty or when velvatixContext.CurrentBECode no longer equals _DTB, and
' GetBARDic builds a code-keyed dictionary from that list for ContainsCode and GetBARInfo. The
' filtered getters copy matching entries from the cached list into a new locked list, while
' TransferOut and GetMyReportDataset turn entries into DataTables for XML export or reporting.
' InvalidateCache clears both shared caches so the next call reloads.
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla.Validation
Imports System.Linq.Expressions

Namespace BarCode
<Serializable()> _
Public Class BARInfoList
    Inherits ReadOnlyListBase(Of BARInfoList, BARInfo)
#Region " Business Methods "
    ''' <summary>
    ''' Codes are compared as strings, not numbers, so "10" falls between "1" and "2". Each code in
    ''' range is loaded as a full BAR and appended as a row, and the row count written is returned.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        Dim lBAR As New System.Data.DataTable(GetType(BAR).ToString)
        Dim oa As New Csla.Data.ObjectAdapter
        For Each bc As BARInfo In BARInfoList.GetBARInfoList
            If bc.Code >= Code_From AndAlso bc.Code <= Code_To Then
                oa.Fill(lBAR, BAR.GetBO(bc.ToString))
            End If
        Next

        'clean up data
        Try
            lBAR.Columns.Remove("IsNew")
            lBAR.Columns.Remove("IsValid")
            lBAR.Columns.Remove("IsSavable")
            lBAR.Columns.Remove("IsDeleted")
            lBAR.Columns.Remove("IsDirty")
            lBAR.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception

        End Try

        ' Mapping every column to an attribute makes WriteXml write each row as one element whose
        ' values are attributes.
        For Each c As DataColumn In lBAR.Columns
            c.ColumnMapping = MappingType.Attribute
        Next

        'save data to xml file
        lBAR.WriteXml(FileName)
        Return lBAR.Rows.Count

    End Function

    ''' <summary>
    ''' Clears the cache first so the report is built from freshly fetched data, then shreds the
    ''' BARInfo properties into the single table returned.
    ''' </summary>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        InvalidateCache()
        Dim mylist As List(Of BARInfo) = GetBARInfoList.ToList

        Dim shredder As New ObjectShredder(Of BARInfo)
        ' Shred the members of the List(Of BARInfo) into a DataTable.
        Dim result As New List(Of DataTable)
        result.Add(shredder.Shred(mylist, Nothing, LoadOption.OverwriteChanges))
        Return result
    End Function

    ''' <summary>
    ''' Records the current entity code in shared _DTB, which the fetch query filters on.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub
    ''' <summary>
    ''' Returns the cached entry for the code, or the EmptyBARInfo placeholder when the code is
    ''' unknown.
    ''' </summary>
    Public Shared Function GetBARInfo(ByVal pBcId As String) As BARInfo
        Dim EmptyBarInfo As BARInfo = BARInfo.EmptyBARInfo(pBcId)
        ContainsCode(pBcId, EmptyBarInfo)
        Return EmptyBarInfo
    End Function
    Public Shared Function GetDescription(ByVal pBcId As String) As String
        Return (GetBARInfo(pBcId)).Description
    End Function

    ''' <summary>
    ''' Keeps entries whose BcType is exactly "1" or empty or whitespace only; "12" is rejected.
    ''' Items are added while the list is unlocked, and then it is locked read-only.
    ''' </summary>
    Public Shared Function GetBARInfoList_OneDimension() As BARInfoList
        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim t As New BARInfoList With {.RaiseListChangedEvents = False, .IsReadOnly = False}
        For Each a As BARInfo In BARInfoList.GetBARInfoList
            If a.BcType.MatchesRegExp("^1$|^[\s]*$", True) Then
                t.Add(a)
            End If
        Next
        t.RaiseListChangedEvents = True
        t.IsReadOnly = True
        Return t
    End Function
    Public Shared Function GetBARInfoList_QRCode() As BARInfoList
        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim t As New BARInfoList With {.RaiseListChangedEvents = False, .IsReadOnly = False}
        For Each a As BARInfo In BARInfoList.GetBARInfoList
            ' Unanchored pattern: any BcType containing "QRCode" is kept.
            If a.BcType.MatchesRegExp("QRCode", True) Then
                t.Add(a)
            End If
        Next
        t.RaiseListChangedEvents = True
        t.IsReadOnly = True
        Return t
    End Function

    Public Shared Function GetBARInfoList_DataMatrix() As BARInfoList
        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim t As New BARInfoList With {.RaiseListChangedEvents = False, .IsReadOnly = False}
        For Each a As BARInfo In BARInfoList.GetBARInfoList
            If a.BcType.MatchesRegExp("DataMatrix", True) Then
                t.Add(a)
            End If
        Next
        t.RaiseListChangedEvents = True
        t.IsReadOnly = True
        Return t
    End Function


    Public Shared Function GetBARInfoList_PDF417() As BARInfoList
        If _DTB <> velvatixContext.CurrentBECode Then
            InvalidateCache()
        End If
        Dim t As New BARInfoList With {.RaiseListChangedEvents = False, .IsReadOnly = False}
        For Each a As BARInfo In BARInfoList.GetBARInfoList
            If a.BcType.MatchesRegExp("PDF417", True) Then
                t.Add(a)
            End If
        Next
        t.RaiseListChangedEvents = True
        t.IsReadOnly = True
        Return t
    End Function

    Public Shared Function GetBARInfoList() As BARInfoList
        ' After a reload, any code whose integer value is a key in the dictionary from
        ' SimpleInfoLists.Enum2Dic gets that entry's name as its format name.
        If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            ' Clears the dictionary so GetBARDic rebuilds it from the new list.
            _BARDic = Nothing
            _list = Csla.DataPortal.Fetch(Of BARInfoList)(New BARInfoList.FilterCriteria())

            '' force Bcformat
            Dim cDic As Dictionary(Of Integer, String) = SimpleInfoLists.Enum2Dic(Of MessagingToolkit.Barcode.BarcodeFormat)()
            For Each bc As BARInfo In _list
                If cDic.ContainsKey(bc.Code.ToInteger) Then
                    bc._bcFormatName = cDic(bc.Code.ToInteger)
                End If
            Next
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
        _BARDic = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pBcId As String, Optional ByRef RetInfo As BARInfo = Nothing) As Boolean
        ' Set to the placeholder first, so on a miss the caller still receives a non-lookup value.
        RetInfo = BARInfo.EmptyBARInfo(pBcId)
        If GetBARDic.ContainsKey(pBcId) Then
            RetInfo = GetBARDic.Item(pBcId)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Rule-method overload: reads the property named by e.PropertyName through late binding. An
    ''' empty value passes, an unknown code fails with the localized NOSUCHITEM message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim pBcId As String = CType(CallByName(Target, e.PropertyName, CallType.Get), String)
        If String.IsNullOrEmpty(pBcId) Then Return True
        If ContainsCode(pBcId) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("BAR"), pBcId)
        Return False
    End Function
#End Region

#Region " Data Access "
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' The lock serialises fetches, and the list is unlocked only while rows are added.
        SyncLock _lockObj
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Using dbc = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Only reference rows for the current entity code and table "BAR" are loaded.
                Dim qrybc = From _BAR In dbc.DataContext.velvatix_RFMSCs Where _BAR.VELVATIX_DB = _DTB AndAlso _BAR.VELVATIX_TB = "BAR"
                Dim bcInfo As BARInfo
                For Each bc As velvatix_RFMSC In qrybc
                    bcInfo = BARInfo.GetBARInfo(bc)
                    Me.Add(bcInfo)
                Next
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End SyncLock
    End Sub
#End Region
#Region "Declaration"
    Private Shared _DTB As String = String.Empty
    Private Shared _list As BARInfoList
    Private Shared _BARDic As Dictionary(Of String, BARInfo)
    <NonSerialized()> Private Shared _lockObj As New Object
    Private Shared Function GetBARDic() As Dictionary(Of String, BARInfo)

        ' Rebuilt when the entity code changes; Dictionary.Add throws ArgumentException if two
        ' entries share a code.
        If _BARDic Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
            Dim d As New Dictionary(Of String, BARInfo)
            For Each item As BARInfo In GetBARInfoList()
                d.Add(item.Code, item)
            Next
            _BARDic = d
        End If
        Return _BARDic
    End Function

    <Serializable()> _
            Private Class FilterCriteria

    End Class
#End Region
End Class
End Namespace
