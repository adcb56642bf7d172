Partial Public Class DataSetFactory

    ''' <summary>
    ''' The account listing with counterpart accounts (ALVAS): the query's lines, plus, for each
    ''' line without a counterpart account (TKDU), one derived line per counterpart found in its
    ''' journal; then the parameters.
    ''' </summary>
    Public Shared Function GetALVASDataset(ByRef _LA As SQLBuilder.QD, Optional ByVal BandName As String = "data") As List(Of DataTable)
        Dim lines As List(Of LA.ALVAS) = DataTableExtensions.Build_ALVAS_Lines(FlexelReporter.QD2Datatable(_LA))
        Add_TKDU_Line_for_undetermined_trans(lines)
        Dim dt As DataTable = New ObjectShredder(Of LA.ALVAS)().Shred(lines, Nothing, LoadOption.OverwriteChanges)
        dt.TableName = BandName
        Return New List(Of DataTable) From {dt, FlexelReporter.QD2Parameters(_LA)}
    End Function
End Class
