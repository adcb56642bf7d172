Imports System.Runtime.CompilerServices

Public Module DictionaryExtensions

    ''' <summary>The named parameters of a command (the filters); the unnamed one is left out.</summary>
    <Extension()>
    Public Function ExtractFiltersFromDictionary(ByVal dic As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If dic Is Nothing Then Return res
        For Each kv In dic
            If Not String.IsNullOrEmpty(kv.Key) Then res(kv.Key) = kv.Value
        Next
        Return res
    End Function
End Module
