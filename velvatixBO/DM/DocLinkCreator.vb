' Builds a document-link reference from any object by reflecting over its public String
' properties. It keeps only properties whose names map to a CATMAP lookup category or to an
' analysis code known to NDInfoList. Get_DOL_RefList gathers "key#value" entries, and
' Get_DOL_Reference joins them with "|".
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports velvatix.Helper.StrUtilities
Imports velvatix.BO.LA

Namespace DM
    Public Class DocLinkCreator
        Public Shared Function Get_DOL_Reference(ByVal obj As Object) As String
            Dim dol_ref As String = String.Empty
            Dim dolList = Get_DOL_RefList(obj)
            ' With no matching properties the result stays String.Empty.
            If dolList.Count > 0 Then
                dol_ref = String.Join("|", dolList.ToArray)
            End If
            Return dol_ref
        End Function

        Public Shared Function Get_DOL_RefList(ByVal obj As Object) As List(Of String)
            Dim dolL As New List(Of String)

            If obj Is Nothing Then Return dolL

            Dim data As IDocLink
            ' Keyed by category or analysis code, so the first non-empty value for a key wins and
            ' later properties mapping to the same key are ignored.
            Dim dok As New Dictionary(Of String, String)
            data = TryCast(obj, IDocLink)

            Dim props As PropertyInfo() = obj.GetType().GetProperties

            For i As Integer = 0 To props.Length - 1

                Dim pi As PropertyInfo = props(i)

                If pi.PropertyType Is GetType(String) Then

                    Dim catmap As CATMAPInfo = CATMAPInfo.EmptyCATMAPInfo("")
                    ' Names found in CATMAPInfoList are keyed by catmap.LookupCategory; all other
                    ' String properties fall through to the analysis-code pattern below.
                    If CATMAPInfoList.ContainsCode(pi.Name, catmap) Then
                        Dim pv As String = DNz(pi.GetValue(obj, Nothing), String.Empty)
                        If Not String.IsNullOrEmpty(pv) AndAlso Not dok.ContainsKey(catmap.LookupCategory) Then
                            dok.Add(catmap.LookupCategory, pv)
                        End If
                    Else
                        ' Extracts a letter-digit code, e.g. "ANAL_T1" gives "T1", or takes the
                        ' whole name when it starts with Nc or NC and ends in a digit.
                        Dim analT As String = Regex.Match(pi.Name, "(?<=ANAL_)[A-Z][0-9]$|(?<=ANAL)[A-Z][0-9]$|(?<=Anal)[A-Z][0-9]$|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]$").ToString

                        If Not String.IsNullOrEmpty(analT) AndAlso NDInfoList.ContainsCode(analT) Then
                            Dim pv As String = DNz(pi.GetValue(obj, Nothing), String.Empty)
                            If Not String.IsNullOrEmpty(pv) AndAlso Not dok.ContainsKey(analT) Then
                                dok.Add(analT, pv)
                            End If
                        End If
                    End If
                End If
            Next

            For Each dp As KeyValuePair(Of String, String) In dok
                ' For example, key "T1" with value "X" becomes "T1#X".
                dolL.Add(String.Format("{0}#{1}", dp.Key, dp.Value))
            Next

            Return dolL
        End Function
    End Class
End Namespace
