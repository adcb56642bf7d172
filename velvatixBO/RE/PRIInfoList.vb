' Read-only CSLA list of property-image infos for the current business entity code and site, with
' a shared cache, id lookups and two export paths. GetPRIInfoList keeps one shared list and
' refetches it through the data portal when it is empty or the entity code has changed;
' InvalidateCache forces that refetch. The constructor and GetPRIInfoList store the entity code in
' the shared _DTB, which DataPortal_Fetch then filters on. ContainsCode, ContainsID and GetPRIInfo
' search the cached list by image id.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Csla
Imports Csla.Data
Imports velvatix.Helper.Context

Namespace RE
<Serializable()> _
Public Class PRIInfoList
    Inherits ReadOnlyListBase(Of PRIInfoList, PRIInfo)
    Private Const _SUNTB As String = ""
    Private Shared _DTB As String = String.Empty

#Region " X-file : Just Drop "

    Public Shared Sub TransferOut( _
                  ByVal PRICodes As IEnumerable(Of PRIInfo), _
                  ByVal XFileName As String)
        ' Each info is reloaded as a full PRI by image id, and its ToXMLRow element is appended
        ' under the PRIs root before the file is saved.
        Dim FileContent As XDocument = New XDocument(New XDeclaration("1.0", "UTF-8", "yes"))
        FileContent.Add(New XElement(XName.Get("PRIs", _SUNTB)))
        FileContent.Root.Add(_SUNTB)

        Dim XPRI As PRI
        Dim XRow As XElement
        For Each PRIInf As PRIInfo In PRICodes
            XPRI = PRI.GetPRI(PRIInf.ImageId)
            XRow = XPRI.ToXMLRow
            FileContent.Root.Add(XRow)
        Next
        FileContent.Save(XFileName)
    End Sub
#End Region

    Public Shared _
           Function GetMyReportDataset() As List(Of DataTable)
        Dim Lst As New List(Of DataTable)
        Dim TB As DataTable

        Dim Script As String = String.Empty
        ' Fixed SQL sits in CDATA sections and the embedded values have single quotes doubled, so
        ' A'B becomes A''B inside the literal; .Value joins the pieces into one string.
        Script = (<script>
                        <![CDATA[SELECT * FROM velvatix_REM_PROPERTY_IMAGES WHERE DTB = ']]>
                                                   <%= Replace(velvatixContext.CurrentBECode, "'", "''") %>
                                                   <![CDATA[' AND SITE=']]>
                                                   <%= Replace(velvatixContext.MySite, "'", "''") %>
                                                   <![CDATA[' 
                      ]]>
                    </script>).Value.Trim
        TB = SQLCommander.Extract(Script, "", 0)
        TB.TableName = "PRI"
        Lst.Add(TB)
        Return Lst
    End Function

#Region " Factory Methods, Constructor "

    Private Shared _list As PRIInfoList
    Private Shared _listDTB As String = String.Empty
    Public Shared _
      Function GetPRIInfo(ByVal pPropertyId As String, ByVal pImageId As Integer) As PRIInfo
        Dim rPRIInfo As PRIInfo = PRIInfo.EmptyPRIInfo(pPropertyId, pImageId)
        ' CSLA's ToString returns GetIdValue, so TempId is the image id as text and the property
        ' id plays no part in the search.
        Dim TempId As String = rPRIInfo.ToString
        ' rPRIInfo is passed ByRef and is replaced by the cached match, or by a blank with empty
        ' property id and image id 0 when none exists.
        ContainsID(TempId, rPRIInfo)
        Return rPRIInfo
    End Function

    Public Shared _
      Function BlankPRIInfoList() As PRIInfoList
        Return New PRIInfoList()
    End Function

    Public Shared _
      Function GetImagesByProperty(ByVal pPropertycode As String) As PRIInfoList
        Dim Filter As New FilterCriteria
        Filter._propertyId = pPropertycode
        Return DataPortal.Fetch(Of PRIInfoList)(Filter)
    End Function

    ' Retrieve a list of all PRIInfos
    Public Shared Function GetPRIInfoList() As PRIInfoList
        If _list Is Nothing OrElse _listDTB <> velvatixContext.CurrentBECode Then
            _DTB = velvatixContext.CurrentBECode
            _listDTB = _DTB

            Dim Filter As New FilterCriteria
            _list = DataPortal.Fetch(Of PRIInfoList)(Filter)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    Private Sub New()
        ' Runs when the data portal creates the list, so the fetch filters by the entity code
        ' current at that moment.
        _DTB = velvatixContext.CurrentBECode
    End Sub

#End Region

#Region " Contains "

    ' Tests wether a PRIInfo with the supplied Id is present in the List 
    Public Shared _
      Function ContainsCode(ByVal pPropertyId As String, ByVal pImageId As Integer, Optional ByRef RetInfo As PRIInfo = Nothing) As Boolean
        Dim FilterableItem As PRIInfo = PRIInfo.EmptyPRIInfo(pPropertyId, pImageId)

        ' FilterableItem compares through its ToString, so pImageId 7 matches the cached item with
        ' image id 7 whatever its property id; only the first match is returned.
        Dim Res As IEnumerable(Of PRIInfo) = _
          From Info In GetPRIInfoList() _
            Where Info.CompareTo(FilterableItem) = 0 _
            Select Info
        For Each ResInfo As PRIInfo In Res
            RetInfo = ResInfo
            Return True
        Next
        ' On no match the caller still gets a non-null blank carrying the requested ids.
        RetInfo = FilterableItem
        Return False
    End Function

    ' Tests wether a PRIInfo with the supplied Id is present in the List 
    Public Shared _
      Function ContainsID(ByVal ID As String, Optional ByRef RetInfo As PRIInfo = Nothing) As Boolean

        Dim FilterableItem As PRIInfo = PRIInfo.EmptyPRIInfo()

        Dim Res As IEnumerable(Of PRIInfo) = _
          From Info In GetPRIInfoList() _
            Where Info.CompareTo(ID) = 0 _
            Select Info
        For Each ResInfo As PRIInfo In Res
            RetInfo = ResInfo
            Return True
        Next
        RetInfo = FilterableItem
        Return False
    End Function

#End Region

#Region " Data Access Portal "

    <Serializable()> _
    Private Class FilterCriteria
        Public _propertyId As String = String.Empty
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Suppressing events and lifting the read-only flag lets Add run without per-row
        ' notifications; both are restored after the load.
        RaiseListChangedEvents = False
        IsReadOnly = False

        Using ctx As ContextManager(Of REDataContext) = ContextManager(Of REDataContext).GetDataContext

            ' An empty property id loads every image for the entity code and site; otherwise only
            ' that property's images are loaded.
            If String.IsNullOrEmpty(criteria._propertyId) = True Then
                Dim qry As IQueryable(Of velvatix_REM_PROPERTY_IMAGE) = _
                    From _PRI In ctx.DataContext.velvatix_REM_PROPERTY_IMAGEs _
                    Where _PRI.DTB = _DTB And _PRI.SITE = velvatixContext.MySite _
                    Select _PRI

                For Each rdr As velvatix_REM_PROPERTY_IMAGE In qry
                    Dim info As PRIInfo = PRIInfo.GetPRIInfo(rdr)
                    Me.Add(info)
                Next
            Else
                Dim qry As IQueryable(Of velvatix_REM_PROPERTY_IMAGE) = _
                    From _PRI In ctx.DataContext.velvatix_REM_PROPERTY_IMAGEs _
                    Where _PRI.DTB = _DTB And _PRI.SITE = velvatixContext.MySite And _
                    _PRI.PROPERTY_ID = criteria._propertyId _
                    Select _PRI

                For Each rdr As velvatix_REM_PROPERTY_IMAGE In qry
                    Dim info As PRIInfo = PRIInfo.GetPRIInfo(rdr)
                    Me.Add(info)
                Next
            End If
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
