''' <summary>
''' Lazily builds a shared name-to-length table from the repository's "LenDefinitions" XML on the
''' first call. Because _dic is set before loading, every later call returns whatever that first
''' attempt left and never reloads.
''' </summary>
Public Class LenDefinitions
    Private Shared _dic As Dictionary(Of String, Integer)

    Public Shared Function GetDic() As Dictionary(Of String, Integer)
        If _dic Is Nothing Then
            Try
                _dic = New Dictionary(Of String, Integer)
                Dim rp As New RFMSCRepository
                Dim rawData As String = rp.LoadFromRepository("LenDefinitions", False)
                If Not String.IsNullOrEmpty(rawData) Then
                    Dim alles As XElement = XElement.Parse(rawData)
                    Dim lstOfLen As IEnumerable(Of KeyValuePair(Of String, Integer)) = alles.Descendants().Select(Function(ele) New KeyValuePair(Of String, Integer)(ele.@name, CInt(ele.@len)))
                    ' This returns Nothing, but _dic already holds an empty dictionary, so later
                    ' calls receive that empty table.
                    If lstOfLen.Count = 0 Then Return Nothing
                    _dic = New Dictionary(Of String, Integer)
                    For Each i In lstOfLen
                        ' Duplicate names keep the first length found.
                        If Not _dic.ContainsKey(i.Key) Then _dic.Add(i.Key, i.Value)
                    Next
                End If
            Catch ex As Exception
                Helper.TextLogger.Log(ex)
                Return Nothing
            End Try
        End If
        Return _dic
    End Function
End Class
