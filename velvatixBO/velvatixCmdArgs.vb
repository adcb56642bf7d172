Imports velvatix.Helper

''' <summary>
''' A command as a lanletec:// link: the shortcut (text up to "/" or "?"), its parameters
''' ("a&amp;key=value", the unnamed one under the empty key), the object it works on and what it
''' hands back (output, alert text).
''' </summary>
<Serializable()>
Public Class velvatixCmdArgs
    Private Const PREFIX As String = "lanletec://"
    Public _shortCut As String = String.Empty
    Public _ID As String = String.Empty
    Public _window As String = String.Empty
    Public _bo As Object
    Public _RelatedData As Dictionary(Of String, String)
    Public _cmdInfo As CMDInfo
    Public _AlertText As String = String.Empty
    Public _OriginalText As String = String.Empty
    Public IsUCPart As Boolean
    Public Caption As String = String.Empty
    Private _path As String = String.Empty
    Private _output As Object

    Public Sub New()
    End Sub

    ''' <summary>cmd is the link without its query, e.g. "api/LA.CL(A01)/Description" or "JQ".</summary>
    Public Sub New(ByVal cmd As String)
        cmd = If(cmd, String.Empty)
        If cmd.StartsWith(PREFIX, StringComparison.OrdinalIgnoreCase) Then cmd = cmd.Substring(PREFIX.Length)
        Dim q As Integer = cmd.IndexOf("?"c)
        If q >= 0 Then
            _RelatedData = cmd.Substring(q + 1).SplitToParaDic(True)
            cmd = cmd.Substring(0, q)
        End If
        _path = cmd
        _shortCut = cmd.Split("/"c)(0)
    End Sub

    Public Sub New(ByVal cmd As String, ByVal id As String)
        Me.New(cmd)
        _ID = If(id, String.Empty)
    End Sub

    Public Sub New(ByVal cmd As String, ByVal obj As Object)
        Me.New(cmd)
        _bo = obj
    End Sub

    ''' <summary>arg is the parameter text "a&amp;key=value" of the link.</summary>
    Public Sub New(ByVal cmd As String, ByVal arg As String, ByVal pWindow As String, ByVal obj As Object)
        Me.New(cmd)
        _RelatedData = If(arg, String.Empty).SplitToParaDic(True)
        _ID = GetDefaultParameter()
        _window = If(pWindow, String.Empty)
        _bo = obj
    End Sub

    Public Shared Function NewArgsFromURLLink(ByVal url As String) As velvatixCmdArgs
        Dim res As New velvatixCmdArgs(url)
        res._ID = res.GetDefaultParameter
        Return res
    End Function

    ''' <summary>An alert only: the text is localized, then filled with the arguments.</summary>
    Public Shared Function NewTextAlert(ByVal text As String, ByVal ParamArray args() As Object) As velvatixCmdArgs
        Dim res As New velvatixCmdArgs("Msg")
        res._OriginalText = text
        res._AlertText = String.Format(SatResourceProxy.ResStr(text), args)
        Return res
    End Function

    Public ReadOnly Property ShortCut() As String
        Get
            Return _shortCut
        End Get
    End Property

    Public ReadOnly Property BO() As Object
        Get
            Return _bo
        End Get
    End Property

    Public ReadOnly Property UrlCommand() As String
        Get
            Return ToUrlCommandString(True)
        End Get
    End Property

    Public Function ToUrlCommandString(ByVal withProtocol As Boolean) As String
        Dim res As String = If(String.IsNullOrEmpty(_path), _shortCut, _path)
        Dim dic = GetDictionary()
        If dic.Count > 0 Then
            res &= "?" & String.Join("&", dic.Select(Function(kv) If(kv.Key = String.Empty, kv.Value, kv.Key & "=" & kv.Value)))
        End If
        Return If(withProtocol, PREFIX, String.Empty) & res
    End Function

    ''' <summary>The parameters; the id given apart stands under the empty key when none is there.</summary>
    Public Function GetDictionary() As Dictionary(Of String, String)
        If _RelatedData Is Nothing Then _RelatedData = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If Not String.IsNullOrEmpty(_ID) AndAlso Not _RelatedData.ContainsKey(String.Empty) Then _RelatedData(String.Empty) = _ID
        Return _RelatedData
    End Function

    Public Function GetNonEmptyDictionary() As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each kv In GetDictionary()
            If Not String.IsNullOrEmpty(kv.Value) Then res(kv.Key) = kv.Value
        Next
        Return res
    End Function

    Public Function GetValueByKey(ByVal key As String, Optional ByVal fallback As Object = Nothing) As String
        Return GetDictionary().GetValueByKey(key, fallback)
    End Function

    ''' <summary>The unnamed parameter, else the id, else the first parameter.</summary>
    Public Function GetDefaultParameter() As String
        If _RelatedData IsNot Nothing AndAlso _RelatedData.ContainsKey(String.Empty) Then Return _RelatedData(String.Empty)
        If Not String.IsNullOrEmpty(_ID) Then Return _ID
        Return If(_RelatedData Is Nothing, String.Empty, _RelatedData.DefaultValue)
    End Function

    ''' <summary>The value of the first parameter of the link, named or not.</summary>
    Public Function GetFirstParameter() As String
        Dim dic = GetDictionary()
        Return If(dic.Count = 0, String.Empty, dic.First.Value)
    End Function

    ''' <summary>The database the command is for: parameter db, else the current one.</summary>
    Public Function GetEntityCode() As String
        Return GetValueByKey("db", Context.velvatixContext.CurrentBECode)
    End Function

    Public Function TriggerRefresh() As Boolean
        Return GetValueByKey("refresh", String.Empty).MatchesRegExp("^(Y|1|True)$", True)
    End Function

    ''' <summary>False only when show is N or 0.</summary>
    Public Function ShowUI() As Boolean
        Return Not GetValueByKey("show", String.Empty).MatchesRegExp("^(N|0|False)$", True)
    End Function

    Public Function GetConfirmationText() As String
        Return DecorateText(GetValueByKey("confirmation", String.Empty))
    End Function

    Public Function GetAcknowledmentMsg() As String
        Return DecorateText(GetValueByKey("acknowledgement", GetValueByKey("ack", String.Empty)))
    End Function

    Private Function DecorateText(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return String.Empty
        Return SatResourceProxy.ResStr(text).DecorateWithDictionary(GetDictionary())
    End Function

    Public Sub SetOutput(ByVal value As Object)
        _output = value
    End Sub

    Public Function HavingOutput() As Boolean
        Return _output IsNot Nothing
    End Function

    ''' <summary>The output when it is a T, else Nothing (the default of T).</summary>
    Public Function GetOutputVariable(Of T)() As T
        If TypeOf _output Is T Then Return DirectCast(_output, T)
        Return Nothing
    End Function

    Public Function Dump() As String
        Return String.Format("{0} [window={1}; bo={2}; output={3}]", UrlCommand, _window,
            If(_bo Is Nothing, "-", _bo.GetType.Name), If(_output Is Nothing, "-", _output.ToString))
    End Function

    Public Overrides Function ToString() As String
        Return UrlCommand
    End Function
End Class
