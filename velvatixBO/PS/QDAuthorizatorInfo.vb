' Maps each QD source to a field-authorization class name for the current user's role and business
' entity, then applies that class to extracted data tables. GetMapping keeps the map in CSLA
' ClientContext under "__QDMapping__", together with the shared _DTB and _og values it was built
' for. It rebuilds the map whenever any of the three no longer matches.
' ApplyAuthorizationAfterExtract reads the map and hands the matching class name to
' FieldAuthorizatorInfo. InvalidateCache and the OG setter clear the cached map.
Namespace PS
    Public Class QDAuthorizatorInfo
        'Dont load the BO, load usually the repository
        Private Shared _DTB As String = String.Empty

        Private Shared _og As String = String.Empty
        Public Shared Property OG As String
            Get
                Return _og
            End Get
            Set(value As String)
                value = Helper.StrUtilities.Nz(value, String.Empty)
                If Not _og.Equals(value) Then
                    _og = value
                    InvalidateCache()
                End If
            End Set
        End Property

        Public Shared Function AuthorizationRequired() As Boolean
            'at this time just checking if the cachedDic would yield values.
            Return GetMapping.Count > 0
        End Function

        Public Shared Function GetMapping() As Dictionary(Of String, String)
            Dim OGrole As String = velvatix.UsrMan.ODInfoList.GetODInfo(velvatix.Helper.Context.velvatixContext.CurrentUserCode).RoleId
            Dim CachedDic As Dictionary(Of String, String) = DirectCast(Csla.ApplicationContext.ClientContext("__QDMapping__"), Dictionary(Of String, String))
            If CachedDic Is Nothing OrElse Not _DTB.Equals(velvatix.Helper.Context.velvatixContext.CurrentBECode) OrElse Not _og.Equals(OGrole) Then 'cache invalidated: return lst from magic string

                _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
                _og = OGrole
                CachedDic = New Dictionary(Of String, String)
                Dim rp As New RFMSCRepository
                ' OG here already returns the role id stored just above, so the repository key is
                ' built from the current role.
                Dim rawData As String = rp.LoadFromRepository(Helper.StrUtilities.FitRight(OG, 5, " "c) & "_QD2Class", False)
                If Not String.IsNullOrEmpty(rawData) Then fillDic(Helper.Compressor.Decompress(rawData), CachedDic)
                ' The dictionary is cached even when empty or only partly filled. A failed load is
                ' therefore not retried until the BE code or role changes or the cache is
                ' invalidated.
                Csla.ApplicationContext.ClientContext("__QDMapping__") = CachedDic
            End If

            Return CachedDic
        End Function

        Private Shared Sub fillDic(ByVal rawData As String, ByVal pDic As Dictionary(Of String, String))
            Try
                Dim recs As XElement = XElement.Parse(rawData)
                Dim QD, Fa As String
                For Each ele As XElement In recs.Descendants(XName.Get("fa", ""))
                    QD = Helper.StrUtilities.DNz(ele.@k, String.Empty).Trim
                    Fa = Helper.StrUtilities.DNz(ele.@v, String.Empty).Trim
                    ' Elements with an empty k are skipped, and repeated keys keep their first
                    ' value. An empty v is still stored, and ApplyAuthorizationAfterExtract then
                    ' ignores that entry.
                    If Not String.IsNullOrEmpty(QD) AndAlso Not pDic.ContainsKey(QD) Then
                        pDic.Add(QD, Fa)
                    End If
                Next
            Catch ex As Exception
                Helper.TextLogger.Log("Error when parsing field CanRead data.")
                Helper.TextLogger.Log(ex.Message)
                Helper.TextLogger.Log(rawData)

            End Try
        End Sub

        Public Shared Sub InvalidateCache()
            Csla.ApplicationContext.ClientContext("__QDMapping__") = Nothing
            _og = String.Empty
        End Sub

        Public Shared Sub ApplyAuthorizationAfterExtract(ByVal Source As String, ByVal dt As DataTable)
            Try
                Dim mapDic As Dictionary(Of String, String) = GetMapping()
                ' An empty map means no authorization applies. Any exception below is logged and
                ' swallowed rather than passed to the caller.
                If mapDic.Count = 0 Then Exit Sub
                If (mapDic.ContainsKey(Source) AndAlso Not String.IsNullOrEmpty(mapDic(Source))) Then
                    FieldAuthorizatorInfo.ApplyToDataTableAfterReading(dt, mapDic(Source), False)
                End If
            Catch ex As Exception
                Helper.TextLogger.Log(ex)
            End Try
        End Sub
    End Class


End Namespace
