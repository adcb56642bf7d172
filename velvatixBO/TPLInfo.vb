' Describes one ID template row from the velvatix_RFMSC table and uses it to issue IDs and to
' build business objects from a stored sample. The constructor splits KEY_FIELDS into type and id
' and takes the running counter from LOOKUP. It reads the description, up to three key patterns,
' their descriptive names and a Base64 sample object from the PSM_DATA XML. GetNextID refreshes
' the counter from the table, expands each key pattern and joins the results, and CreateBO uses
' that ID to check for an existing object and build a new one from the sample. UpdateCurrentNo
' writes the cached counter plus one back to the table, and only a caller that invokes it advances
' the stored counter.
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.Context

<Serializable()> _
Public Class TPLInfo
    Inherits Csla.ReadOnlyBase(Of TPLInfo)
    Implements IComparable
    Implements IInfo

#Region " Business Methods "
    ''' <summary>
    ''' Template type; with _tplId it forms both the row key used in SQL and the GetIdValue text.
    ''' </summary>
    Private _tplType As String = String.Empty
    Private _tplId As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _key1 As String = String.Empty
    Private _key2 As String = String.Empty
    Private _key3 As String = String.Empty
    Private _descKey1 As String = String.Empty
    Private _descKey2 As String = String.Empty
    Private _descKey3 As String = String.Empty
    ''' <summary>
    ''' Counter kept as text, set from LOOKUP at construction and replaced by the table value on
    ''' each GetNextID; CurrentNo parses it.
    ''' </summary>
    Private _currentNo As String = String.Empty
    ''' <summary>
    ''' Base64 text of a serialized sample object, decoded again on every TheSample call.
    ''' </summary>
    Private _sampleData As String = String.Empty
    Public ReadOnly Property TplType() As String
        Get
            Return _tplType
        End Get
    End Property

    Public ReadOnly Property TplId() As String
        Get
            Return _tplId
        End Get
    End Property


    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property Key1() As String
        Get
            Return _key1
        End Get
    End Property

    Public ReadOnly Property Key2() As String
        Get
            Return _key2
        End Get
    End Property

    Public ReadOnly Property Key3() As String
        Get
            Return _key3
        End Get
    End Property

    Public ReadOnly Property DescKey1() As String
        Get
            Return _descKey1
        End Get
    End Property

    Public ReadOnly Property DescKey2() As String
        Get
            Return _descKey2
        End Get
    End Property

    Public ReadOnly Property DescKey3() As String
        Get
            Return _descKey3
        End Get
    End Property

    Public ReadOnly Property CurrentNo() As Integer
        Get
            Return _currentNo.ToInteger
        End Get
    End Property
    ''' <summary>
    ''' Deserializes the stored sample, so each call returns a new instance that CreateBO can build
    ''' from; empty data or a failed decode gives Nothing, and the failure is logged rather than
    ''' thrown.
    ''' </summary>
    Public Function TheSample() As Object
        If (Not String.IsNullOrEmpty(_sampleData)) Then
            Try
                Return _sampleData.Base64DeSerializer()
            Catch ex As Exception
                TextLogger.Log("Can not deserialize the sample object")
                TextLogger.Log(ex)
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, e.g. a'b becomes a''b;
    ''' Nothing is passed through unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reads the live counter for this template in the current business entity; the key is the type
    ''' fitted to 15 characters by FitRight followed by the id, the same form UpdateCurrentNo uses.
    ''' </summary>
    Public Function GetCurrentNo() As Integer
        Dim _scriptCurrentNo As String
        _scriptCurrentNo = <Script>SELECT LOOKUP FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= SqlText(velvatixContext.CurrentBECode()) %>' AND VELVATIX_TB='TPL' AND KEY_FIELDS = '<%= SqlText(Helper.StrUtilities.FitRight(_tplType, 15, " "c) + _tplId) %>'</Script>.Value
        Return SQLCommander.GetScalarInteger(_scriptCurrentNo, "")
    End Function

    ''' <summary>
    ''' The new value is the cached counter plus one, not a fresh read, so after GetNextID saw 41
    ''' this writes 42, the number that ID used.
    ''' </summary>
    Public Sub UpdateCurrentNo()

        Dim newcurrentNo As Integer = CurrentNo + 1

        Dim _scriptUpdateCurrentNo As String
        _scriptUpdateCurrentNo = <Script>UPDATE velvatix_RFMSC SET LOOKUP='<%= newcurrentNo %>' WHERE VELVATIX_DB='<%= SqlText(velvatixContext.CurrentBECode()) %>' AND VELVATIX_TB='TPL' AND KEY_FIELDS = '<%= SqlText(Helper.StrUtilities.FitRight(_tplType, 15, " "c) + _tplId) %>'</Script>.Value
        SQLCommander.RunInsertUpdate(_scriptUpdateCurrentNo, "", 0)
    End Sub

    ''' <summary>
    ''' Each key pattern takes part only when its descriptive name is set. Example: counter 41,
    ''' _key1 "{CP}-{0:0000}" with period 3, _key2 "X" and no third name gives "03-0042:X".
    ''' </summary>
    Public Function GetNextID() As String
        ' Refreshing first makes the CurrentNo + 1 below follow the table rather than the value
        ' loaded with the row.
        _currentNo = CStr(GetCurrentNo())
        Dim _keys As New List(Of String)
        If (Not String.IsNullOrEmpty(_descKey1)) Then
            ' The substituted text goes into a local copy, so the cached _key1 keeps its
            ' placeholders for later calls.
            Dim _key1 As String = ReplacePresetPattern(Me._key1)

            ''replace the preset pattern with real value
            If (_key1.MatchesRegExp("\{0\:[0]+\}", True)) Then
                ''check whether formatting support '0' 
                _keys.Add(String.Format(_key1, CurrentNo + 1))
            Else
                _keys.Add(_key1)
            End If
        End If
        If (Not String.IsNullOrEmpty(_descKey2)) Then
            ''replace the preset pattern with real value
            Dim _key2 As String = ReplacePresetPattern(Me._key2)
            ' Only a pattern holding a zero-padded placeholder such as {0:000} goes through
            ' String.Format; any other pattern is added as is, so that key stays the same on every
            ' call.
            If (_key2.MatchesRegExp("\{0\:[0]+\}", True)) Then
                ''check whether formatting support '0' 
                _keys.Add(String.Format(_key2, CurrentNo + 1))
            Else
                _keys.Add(_key2)
            End If
        End If


        If (Not String.IsNullOrEmpty(_descKey3)) Then
            Dim _key3 As String = ReplacePresetPattern(Me._key3)
            ''replace the preset pattern with real value
            If (_key3.MatchesRegExp("\{0\:[0]+\}", True)) Then
                ''check whether formatting support '0' 
                _keys.Add(String.Format(_key3, CurrentNo + 1))
            Else
                _keys.Add(_key3)
            End If
        End If
        ' Parts are joined with colons; with no descriptive names set the result is an empty
        ' string.
        Return String.Join(":", _keys.ToArray)
    End Function

    ''' <summary>
    ''' Replaces tokens with current values: {CP} the two-digit period, {M} and {MM} the two-digit
    ''' month, {MMM} the current culture's month abbreviation, {CY} the last two digits of the
    ''' period year, {Y} the last digit and {YY} the last two digits of today's year, for four-digit
    ''' years.
    ''' </summary>
    Private Function ReplacePresetPattern(ByVal _format As String) As String
        Dim _result = _format.Replace("{CP}", String.Format("{0:00}", SmartPeriod.CurrentPeriod.Period))
        If (_result.Contains("{M}")) Then
            _result = _result.Replace("{M}", String.Format("{0:00}", Today.Month))
        End If

        If (_result.Contains("{MM}")) Then
            _result = _result.Replace("{MM}", String.Format("{0:00}", Today.Month))
        End If
        If (_result.Contains("{MMM}")) Then
            _result = _result.Replace("{MMM}", String.Format("{0:MMM}", Today))
        End If
        _result = _result.Replace("{CY}", SmartPeriod.CurrentPeriod.Year.ToString.Substring(2, 2))
        _result = _result.Replace("{Y}", Today.Year.ToString.Substring(3, 1))
        _result = _result.Replace("{YY}", String.Format("{0:00}", Today.Year.ToString.Substring(2, 2)))
        Return _result
    End Function

    ''' <summary>
    ''' Returns the descriptive key names that are set, in order 1 to 3; CreateBO passes them to
    ''' DataMapper.Map as names to skip, so the sample does not overwrite the key values of the new
    ''' object.
    ''' </summary>
    Public Function Keys() As String()
        Dim _keys As New List(Of String)
        If (Not String.IsNullOrEmpty(_descKey1)) Then
            _keys.Add(_descKey1)
        End If
        If (Not String.IsNullOrEmpty(_descKey2)) Then
            _keys.Add(_descKey2)
        End If
        If (Not String.IsNullOrEmpty(_descKey3)) Then
            _keys.Add(_descKey3)
        End If
        Return _keys.ToArray
    End Function

    ''' <summary>
    ''' Calls Exists on the sample with the generated ID; a match raises a business rule stop naming
    ''' the ID. Otherwise an ICloneNew sample clones itself under the new ID, and any other sample
    ''' gets a NewBO call whose result receives the sample's remaining property values.
    ''' </summary>
    Public Function CreateBO() As Object
        Dim _newID As String = GetNextID()
        Dim _obj = TheSample()
        If Not velvatixMethodCaller.CallMethod(_obj, "Exists", New Object() {_newID}) Then
            If TypeOf (_obj) Is ICloneNew Then
                Dim _sam = CType(_obj, ICloneNew)
                Return _sam.CloneByID(_newID)
            Else
                Dim _newObj = velvatixMethodCaller.CallMethod(_obj, "NewBO", New Object() {_newID})
                Csla.Data.DataMapper.Map(_obj, _newObj, True, Keys)
                Return _newObj
            End If
        Else
            ExceptionThower.BusinessRuleStop(String.Format(SatResourceProxy.ResStr("CreateAlreadyExists"), _newID))
            ' Reached only if BusinessRuleStop returns instead of throwing.
            Return Nothing
        End If


    End Function



#Region " Overrides "

    ''' <summary>
    ''' Identity text is the trimmed type and id joined by a colon, e.g. "5:ABC", the form CompareTo
    ''' parses.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return String.Format("{0}:{1}", _tplType.Trim, _tplId.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim _code As Integer
        Dim _idPart As String

        Dim _idStr As String = IDObject.ToString
        ' The pattern matches the text before the first colon and each run after a colon, so
        ' "5:ABC" gives "5" then "ABC"; only the first two matches are used.
        Dim _matches As MatchCollection = Regex.Matches(_idStr, "(?<=[\:])[^\:]*|^[^\:]*")
        _code = CInt(Helper.StrUtilities.Nz(_matches(0).Value.Trim, CStr(0)))
        _idPart = _matches(1).Value.Trim()


        ' Types compare as integers, so "10" sorts after "9"; equal types fall back to a string
        ' comparison of the trimmed ids.
        If CInt(Helper.StrUtilities.Nz(_tplType.Trim, CStr(0))) < _code Then
            Return -1
        ElseIf CInt(Helper.StrUtilities.Nz(_tplType.Trim, CStr(0))) > _code Then
            Return 1
        Else
            If _tplId.Trim < _idPart Then
                Return -1
            ElseIf _tplId.Trim > _idPart Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

#End Region


    ''' <summary>
    ''' IInfo exposes the template id as Code, the first descriptive key name as LookUp and the
    ''' description as Description.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _tplId
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _descKey1
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property
#End Region
#Region " Factory Methods "
    ''' <summary>
    ''' Clears the shared cache held by TPLInfoList, not any state of this instance.
    ''' </summary>
    Public Sub InvalidateCache()
        TPLInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetTPLInfo(ByVal dr As velvatix_RFMSC) As TPLInfo
        Return New TPLInfo(dr)
    End Function

    ''' <summary>
    ''' Builds a placeholder with only type and id set; every other field stays empty, so Keys is
    ''' empty and GetNextID returns an empty string.
    ''' </summary>
    Friend Shared Function EmptyTPLInfo(Optional ByVal pTplType As String = "", Optional ByVal pTplId As String = "") As TPLInfo
        Dim _result As New TPLInfo()
        With _result
            ._tplType = pTplType
            ._tplId = pTplId
        End With
        Return _result
    End Function
#End Region

#Region " Constructors "

    Private Sub New(ByVal _row As velvatix_RFMSC)

        ' GetSubData cuts the named field out of KEY_FIELDS using the TPL class schema; both parts
        ' are trimmed here, and GetIdValue trims them again.
        _tplType = BusinessRules.ClassSchema(Of TPL).GetSubData("_tplType", _row.KEY_FIELDS).Trim
        _tplId = BusinessRules.ClassSchema(Of TPL).GetSubData("_tplId", _row.KEY_FIELDS).Trim
        _currentNo = _row.LOOKUP.Trim
        Dim _psmdata As String = _row.PSM_DATA.Trim
        ' A PSM_DATA parse failure is logged, not thrown, which leaves every key empty, so Keys is empty
        ' and GetNextID returns "".
        Try
            ' Each value comes from the first element of that name at any depth in the XML; a
            ' missing element gives Nothing before DNz applies its empty-string default.
            Dim _psmXMl As XElement = XElement.Parse(_psmdata)
            _descriptn = Helper.StrUtilities.DNz(_psmXMl...<_descriptn>.Value, String.Empty).Trim
            _key1 = Helper.StrUtilities.DNz(_psmXMl...<_key1>.Value, String.Empty).Trim
            _key2 = Helper.StrUtilities.DNz(_psmXMl...<_key2>.Value, String.Empty).Trim
            _key3 = Helper.StrUtilities.DNz(_psmXMl...<_key3>.Value, String.Empty).Trim
            _descKey1 = Helper.StrUtilities.DNz(_psmXMl...<_descKey1>.Value, String.Empty).Trim
            _descKey2 = Helper.StrUtilities.DNz(_psmXMl...<_descKey2>.Value, String.Empty).Trim
            _descKey3 = Helper.StrUtilities.DNz(_psmXMl...<_descKey3>.Value, String.Empty).Trim
            _sampleData = Helper.StrUtilities.DNz(_psmXMl...<_sampleData>.Value, String.Empty).Trim
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try

    End Sub

    Private Sub New()
        ' require use of factory methods
    End Sub
#End Region

End Class
