' Decides, for each role and business entity, whether a business-object field may be read or
' written, using deny lists stored in the repository as compressed XML. CanRead and CanWrite build
' a CLASS.Property key and look it up in dictionaries from GetCanReadDic and GetCanWriteDic. Those
' two reload from the repository only when the cached dictionary in Csla's ClientContext is gone,
' or when the shared _DTB and _og no longer match the current entity and role. A field with no
' entry is allowed. The two ApplyToDataTable methods run these checks on each column of a
' DataTable and drop or mask the denied ones.
Imports System.Collections.Generic
Imports System.Xml.Linq
Imports velvatix.Helper

Namespace PS
Public Class FieldAuthorizatorInfo

    ''' <summary>
    ''' The entity code and role that the cached dictionaries were loaded for; every caller of this
    ''' class shares them, and each reload overwrites them.
    ''' </summary>
    Private Shared _DTB As String = String.Empty, _og As String = String.Empty

    Public Shared Property OG() As String
        Get
            Return _og
        End Get
        Set(ByVal value As String)
            ' Nothing becomes empty, and only a real change clears both cached dictionaries, so
            ' the next check reloads for the new role.
            value = Helper.Nz(value, String.Empty)
            If Not _og.Equals(value) Then
                _og = value
                InvalidateCache()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the current user's role has no read entries and no write entries in
    ''' this entity. Calling GetCanReadDic first also refreshes the write dictionary whenever it
    ''' reloads.
    ''' </summary>
    Public Shared Function NoAuthorizationRequired() As Boolean
        If Not GetCanReadDic("").Count = 0 OrElse Not GetCanWriteDic("").Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Shared Function GetCanReadDic(Optional ByVal Role As String = "") As Dictionary(Of String, String)

        ' An empty role means the current user's role.
        If String.IsNullOrEmpty(Role) Then
            Role = UsrMan.ODInfoList.GetODInfo(Context.CurrentUserCode).RoleId
        End If

        Dim vDic As Dictionary(Of String, String) = CType(Csla.ApplicationContext.ClientContext("__canReadDic_"), Dictionary(Of String, String))
        ' A cache hit needs all three: a dictionary in ClientContext, the same entity code and the
        ' same role. For example, switching the current entity from A to B with the same role
        ' forces a reload.
        If Not vDic Is Nothing AndAlso _DTB.Equals(Context.CurrentBECode) AndAlso _og.Equals(Role) Then
            Return vDic
        End If

        ' Recording the new entity and role before loading makes the next call with the same
        ' values a hit; OG returns _og, so the repository keys below use Role.
        _DTB = Context.CurrentBECode
        _og = Role

        vDic = New Dictionary(Of String, String)
        Dim Repository As New RFMSCRepository
        Dim vRaw As String, result As String

        ' The key is the role passed through Str.FitRight with width 5 and a space filler,
        ' followed by _CanRead; FieldAuthorizators.Save writes under the same key form.
        vRaw = Repository.LoadFromRepository(Str.FitRight(OG, 5, " "c) & "_CanRead", False)
        fillDic(velvatix.Helper.Compressor.Decompress(vRaw), vDic)
        Csla.ApplicationContext.ClientContext("__canReadDic_") = vDic

        ' The write dictionary is reloaded along with the read one, so both caches describe the
        ' same entity and role.
        Dim vDicCanWrite As New Dictionary(Of String, String)
        result = Repository.LoadFromRepository(Str.FitRight(OG, 5, " "c) & "_CanWrite", False)
        fillDic(velvatix.Helper.Compressor.Decompress(result), vDicCanWrite)
        Csla.ApplicationContext.ClientContext("__canWriteDic_") = vDicCanWrite

        Return vDic
    End Function

    Private Shared Function GetCanWriteDic(Optional ByVal Role As String = "") As Dictionary(Of String, String)
        If String.IsNullOrEmpty(Role) Then
            Role = UsrMan.ODInfoList.GetODInfo(Context.CurrentUserCode).RoleId
        End If

        Dim vDic As Dictionary(Of String, String) = CType(Csla.ApplicationContext.ClientContext("__canWriteDic_"), Dictionary(Of String, String))
        If Not vDic Is Nothing AndAlso _DTB.Equals(Context.CurrentBECode) AndAlso _og.Equals(Role) Then
            Return vDic
        End If

        _DTB = Context.CurrentBECode
        _og = Role
        ' Clearing the read cache makes the next GetCanReadDic call reload instead of reusing a
        ' dictionary kept from an earlier role or entity.
        Csla.ApplicationContext.ClientContext("__canReadDic_") = Nothing

        vDic = New Dictionary(Of String, String)
        Dim Repository As New RFMSCRepository
        Dim vRaw As String

        vRaw = Repository.LoadFromRepository(Str.FitRight(OG, 5, " "c) & "_CanWrite", False)
        fillDic(velvatix.Helper.Compressor.Decompress(vRaw), vDic)
        Csla.ApplicationContext.ClientContext("__canWriteDic_") = vDic

        Return vDic
    End Function

    Private Shared Sub fillDic(ByVal rawData As String, ByVal pDic As Dictionary(Of String, String))
        Try
            ' Empty data leaves the dictionary empty, which CanRead and CanWrite treat as allowing
            ' every field.
            If String.IsNullOrEmpty(rawData) Then Return
            Dim root As XElement = XElement.Parse(rawData)
            Dim vKey As String, vValue As String
            ' Takes every descendant fa element at any depth: attribute k is the field key and v
            ' is the setting. Empty keys are skipped, and for a duplicate key the first one wins.
            For Each faElement As XElement In root...<fa>
                vKey = Helper.DNz(faElement.@k, String.Empty)
                vValue = Helper.DNz(faElement.@v, String.Empty)
                If Not String.IsNullOrEmpty(vKey) AndAlso Not pDic.ContainsKey(vKey) Then
                    pDic.Add(vKey, vValue)
                End If
            Next
        Catch ex As Exception
            ' Parse errors are logged with the raw text and swallowed. Entries added before the
            ' failure stay, and the rest are treated as allowed.
            TextLogger.Log("Error when parsing field CanRead data.")
            TextLogger.Log(ex.Message)
            TextLogger.Log(rawData)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the role here, then hands off to the string overload with the type's full name from
    ''' ToString.
    ''' </summary>
    Public Shared Function CanRead(ByVal pClass As Type, ByVal pPropertyName As String, Optional ByVal pOG As String = "") As Boolean
        If String.IsNullOrEmpty(pOG) Then
            pOG = UsrMan.ODInfoList.GetODInfo(Context.CurrentUserCode).RoleId
        End If
        Return CanRead(pClass.ToString, pPropertyName, pOG)
    End Function

    Public Shared Function CanWrite(ByVal pClass As Type, ByVal pPropertyName As String, Optional ByVal pOG As String = "") As Boolean
        If String.IsNullOrEmpty(pOG) Then
            pOG = UsrMan.ODInfoList.GetODInfo(Context.CurrentUserCode).RoleId
        End If
        Return CanWrite(pClass.ToString, pPropertyName, pOG)
    End Function

    Public Shared Function CanRead(ByVal pClassFullName As String, ByVal pPropertyName As String, Optional ByVal pOG As String = "") As Boolean
        ' A trailing "Info" is removed, ignoring case, and the class name is uppercased to form
        ' the key. For example, velvatix.BO.X.CustomerInfo with Name gives
        ' VELVATIX.BO.X.CUSTOMER.Name. The property name keeps its case.
        pClassFullName = System.Text.RegularExpressions.Regex.Replace(pClassFullName, "Info$", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase).ToUpper
        Dim _aFieldName As String = String.Format("{0}.{1}", pClassFullName, pPropertyName)
        If String.IsNullOrEmpty(pOG) Then
            pOG = UsrMan.ODInfoList.GetODInfo(Context.CurrentUserCode).RoleId
        End If
        ' No entry means allowed, and only an entry matching N denies reading. The dictionary is
        ' fetched a second time on the next line, which is normally a cache hit.
        If Not GetCanReadDic(pOG).ContainsKey(_aFieldName) Then Return True
        Return Not GetCanReadDic(pOG).Item(_aFieldName).MatchesRegExp("N", True)
    End Function

    Public Shared Function CanWrite(ByVal pClassFullName As String, ByVal pPropertyName As String, Optional ByVal pOG As String = "") As Boolean
        pClassFullName = System.Text.RegularExpressions.Regex.Replace(pClassFullName, "Info$", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase).ToUpper
        Dim _aFieldName As String = String.Format("{0}.{1}", pClassFullName, pPropertyName)
        If String.IsNullOrEmpty(pOG) Then
            pOG = UsrMan.ODInfoList.GetODInfo(Context.CurrentUserCode).RoleId
        End If
        If Not GetCanWriteDic(pOG).ContainsKey(_aFieldName) Then Return True
        ' Writing is denied by N or R, so a field set to R stays readable but not writable.
        ' Example: v=R gives CanRead True and CanWrite False.
        Return Not GetCanWriteDic(pOG).Item(_aFieldName).MatchesRegExp("N|R", True)
    End Function

    ''' <summary>
    ''' Drops both cached dictionaries, so the next check reloads from the repository even when the
    ''' entity and role are unchanged.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        Csla.ApplicationContext.ClientContext("__canReadDic_") = Nothing
        Csla.ApplicationContext.ClientContext("__canWriteDic_") = Nothing
    End Sub

    Public Shared Sub ApplyToDataTableBeforeWrite(ByVal pDt As DataTable, ByVal pClassName As String)
        Try
            If pDt Is Nothing Then Return
            If String.IsNullOrEmpty(pClassName) Then Return

            Dim _ColsToRemove As New List(Of Integer)
            ' MyColumns maps each column name to its index, and the name serves as the property
            ' name in the authorization key.
            Dim _DicOfCols As Dictionary(Of String, Integer) = pDt.MyColumns
            For Each _pair As KeyValuePair(Of String, Integer) In _DicOfCols
                ' A column is removed when either reading or writing it is denied.
                If Not velvatix.BO.PS.FieldAuthorizatorInfo.CanRead(pClassName, _pair.Key) OrElse Not velvatix.BO.PS.FieldAuthorizatorInfo.CanWrite(pClassName, _pair.Key) Then
                    _ColsToRemove.Add(_pair.Value)
                End If
            Next
            ' Removing from the highest index down keeps the remaining indices valid. Example:
            ' removing 1 and 3 in ascending order would shift the old column 3 to index 2 after
            ' the first removal.
            _ColsToRemove.Sort()
            _ColsToRemove.Reverse()
            For Each _index As Integer In _ColsToRemove
                pDt.Columns.RemoveAt(_index)
            Next
        Catch ex As Exception
            ' Any failure is logged and swallowed, and columns removed before it stay removed.
            TextLogger.Log("Apply authorization to datatable failed")
            TextLogger.Log(ex)
        End Try
    End Sub

    Public Shared Sub ApplyToDataTableAfterReading(ByVal pDt As DataTable, ByVal pClassName As String, Optional ByVal DeleteProhibitedCols As Boolean = False)
        Try
            If pDt Is Nothing Then Return
            If String.IsNullOrEmpty(pClassName) Then Return

            ' Masking text written into denied String columns.
            Dim _HiddenContent As String = velvatix.Helper.SatResourceProxy.ResStr("hidden_content")
            Dim _ColsToRemove As New List(Of Integer)
            Dim _DicOfCols As Dictionary(Of String, Integer) = pDt.MyColumns
            For Each _pair As KeyValuePair(Of String, Integer) In _DicOfCols
                If Not velvatix.BO.PS.FieldAuthorizatorInfo.CanRead(pClassName, _pair.Key) Then
                    _ColsToRemove.Add(_pair.Value)
                End If
            Next
            _ColsToRemove.Sort()
            _ColsToRemove.Reverse()
            For Each _index As Integer In _ColsToRemove
                ' Without deletion, String cells get the masking text and Decimal cells become 0.
                ' Columns of other types keep the values as read.
                If DeleteProhibitedCols Then
                    pDt.Columns.RemoveAt(_index)
                Else
                    If pDt.Columns(_index).DataType Is GetType(String) Then
                        For Each _row As DataRow In pDt.Rows
                            _row(_index) = _HiddenContent
                        Next
                    ElseIf pDt.Columns(_index).DataType Is GetType(Decimal) Then
                        For Each _row As DataRow In pDt.Rows
                            _row(_index) = 0
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            TextLogger.Log("Apply authorization to datatable failed")
            TextLogger.Log(ex)
        End Try
    End Sub

End Class
End Namespace
