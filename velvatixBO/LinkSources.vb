Imports System.Reflection
Imports System.Text.RegularExpressions
Imports velvatix.Helper

''' <summary>
''' Finds the list of codes behind a link source code: an analysis category ("AnalT0" or "T0":
''' the analysis codes of T0), a lookup category (its LOOKUP items), or a business object ("NA",
''' "LA.CA": the list of its XInfoList class, from its shared GetXInfoList()).
''' </summary>
Public Class LinkSources
    Private Const AnalPattern As String = "^(?:Anal|ANAL_|AnalDesc)?([A-Z][0-9])$"
    Private Shared _types As Dictionary(Of String, Type)

    ''' <summary>The link source codes a user can choose from.</summary>
    Public Class LinkCode
        Public Shared Function GetMyConstInfos() As List(Of SimpleInfo)
            Dim res As New List(Of SimpleInfo)(SimpleInfoLists.LookupAbleCodes)
            For Each cat As CATEGORYInfo In CATEGORYInfoList.GetCATEGORYInfoList
                If Not res.Any(Function(i) i.Code = cat.Code) Then res.Add(New SimpleInfo With {._Code = cat.Code, ._Description = cat.Description})
            Next
            For Each code In InfoListTypes.Keys.OrderBy(Function(k) k)
                If Not res.Any(Function(i) i.Code = code) Then res.Add(New SimpleInfo With {._Code = code, ._Description = ResStr(code)})
            Next
            Return res
        End Function
    End Class

    ''' <summary>XInfoList types of the business-object assemblies by code ("CA" and "LA.CA").</summary>
    Private Shared ReadOnly Property InfoListTypes As Dictionary(Of String, Type)
        Get
            If _types Is Nothing Then
                Dim dic As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                For Each asm In velvatixAssemblies.GetLanletec_BO_Assemblies
                    Dim ts As Type()
                    Try
                        ts = asm.GetTypes
                    Catch ex As ReflectionTypeLoadException
                        ts = ex.Types.Where(Function(t) t IsNot Nothing).ToArray
                    End Try
                    For Each t In ts.Where(Function(x) x.IsPublic AndAlso x.Name.EndsWith("InfoList") AndAlso x.Name.Length > 8)
                        Dim code As String = t.Name.Substring(0, t.Name.Length - 8)
                        Dim ns As String = Regex.Replace(If(t.Namespace, ""), "^velvatix\.BO\.?", "")
                        If ns <> "" Then dic(ns & "." & code) = t
                        If Not dic.ContainsKey(code) OrElse ns = "" Then dic(code) = t
                    Next
                Next
                _types = dic
            End If
            Return _types
        End Get
    End Property

    ''' <summary>The list behind the code, or Nothing when the code names no known source.</summary>
    Public Shared Function DetectInfoListBySourceCode(ByVal code As String) As IEnumerable
        If String.IsNullOrEmpty(code) Then Return Nothing
        code = code.Trim
        Dim m As Match = Regex.Match(code, AnalPattern)
        If m.Success Then Return LA.NCInfoList.GetNCInfoListByCategory(m.Groups(1).Value)
        Dim t As Type = Nothing
        If InfoListTypes.TryGetValue(Regex.Replace(code, "^velvatix\.BO\.", "", RegexOptions.IgnoreCase), t) Then
            Dim f As MethodInfo = t.GetMethod("Get" & t.Name, BindingFlags.Public Or BindingFlags.Static, Nothing, Type.EmptyTypes, Nothing)
            If f IsNot Nothing Then Return TryCast(f.Invoke(Nothing, Nothing), IEnumerable)
        End If
        Return LOOKUPInfoList.GetLOOKUPInfoList_ByCategory(code, True)
    End Function

    ''' <summary>Code to description of the list behind the code (empty when there is none).</summary>
    Public Shared Function DetectInfoDictionaryBySourceCode(ByVal code As String) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        Dim src = DetectInfoListBySourceCode(code)
        If src Is Nothing Then Return res
        For Each o In src
            Dim info = TryCast(o, IInfo)
            If info IsNot Nothing AndAlso info.Code IsNot Nothing AndAlso Not res.ContainsKey(info.Code) Then res.Add(info.Code, info.Description)
        Next
        Return res
    End Function

    ''' <summary>
    ''' objs gets the items of the source whose properties equal the filter values (keys that are
    ''' no property, and the unnamed parameter, are ignored; ignoreCase compares text without case).
    ''' </summary>
    Public Shared Function DetectLinkSource_withFilters(ByVal code As String, ByRef objs As IEnumerable, ByVal ignoreCase As Boolean, ByVal filters As Dictionary(Of String, String)) As Boolean
        Dim src = DetectInfoListBySourceCode(code)
        If src Is Nothing Then objs = Nothing : Return False
        Dim res As New List(Of Object)
        Dim cmp = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        For Each o In src
            Dim ok As Boolean = True
            If filters IsNot Nothing Then
                For Each kv In filters
                    If kv.Key = String.Empty Then Continue For
                    Dim p As PropertyInfo = o.GetType.GetProperty(kv.Key, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If p Is Nothing OrElse p.GetIndexParameters.Length > 0 Then Continue For
                    If Not String.Equals(StrUtilities.DNz(p.GetValue(o, Nothing), String.Empty).Trim, If(kv.Value, "").Trim, cmp) Then ok = False : Exit For
                Next
            End If
            If ok Then res.Add(o)
        Next
        objs = res
        Return True
    End Function

    ''' <summary>
    ''' The source code for a field or column name: a row of the Lookupables list whose LookUp
    ''' pattern matches the name, an analysis field ("AnalT0"), "Period" for period fields, or the
    ''' name itself when it is a source. Empty when none fits.
    ''' </summary>
    Public Shared Function GetSourceCodeByKey(ByVal key As String) As String
        If String.IsNullOrEmpty(key) Then Return String.Empty
        For Each row In SimpleInfoLists.LookupAbleCodes
            If Not String.IsNullOrEmpty(row.LookUp) AndAlso Regex.IsMatch(key, row.LookUp, RegexOptions.IgnoreCase) Then Return row.Code
        Next
        Dim m As Match = Regex.Match(key, "(?<=ANAL_|ANAL|Anal|AnalDesc)[A-Z][0-9]$")
        If m.Success Then Return "Anal" & m.Value
        If key.MatchesRegExp("Period$", True) Then Return "Period"
        If InfoListTypes.ContainsKey(key) Then Return key
        Return String.Empty
    End Function
End Class
