Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace HR

''' <summary>
''' Payroll lines imported from a table and posted together as one new journal of
''' velvatix_HR_PAYROLL{DB}.
''' </summary>
<Serializable()> _
Public Class EPRList
    Inherits BusinessListBase(Of EPRList, EPR)

    Private Shared _lockObj As New Object
    ''' <summary>The business entity of the lines; the table name carries it.</summary>
    Friend _DTB As String

    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' One line per row: the columns are read by the names ImportEPR expects (Treference,
    ''' TransDate, Period, AccntCode, Value01...). Lines whose amounts are all zero are dropped.
    ''' </summary>
    Public Shared Function Import(ByVal dt As DataTable) As EPRList
        If dt Is Nothing Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Datatable is empty"))
        Dim result As New EPRList
        For Each row As DataRow In dt.Rows
            Dim xele As New XElement("row")
            For Each col As DataColumn In dt.Columns
                If Not Convert.IsDBNull(row(col)) Then xele.SetAttributeValue(System.Xml.XmlConvert.EncodeName(col.ColumnName), row(col))
            Next
            Dim line As EPR = EPR.ImportEPR(xele)
            If Not line.IsZero Then result.Add(line)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Saves the valid lines as one new journal (next JRNAL_NO, lines numbered from 1) and returns
    ''' how many were saved. Invalid lines are logged and left out.
    ''' </summary>
    Public Function PostRevision() As Integer
        Dim saved As Integer
        SyncLock _lockObj
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Dim jrnalNo As Integer
                Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                    cm.CommandText = String.Format("SELECT MAX(JRNAL_NO) FROM velvatix_HR_PAYROLL{0}", _DTB)
                    jrnalNo = CInt(DNz(cm.ExecuteScalar, 0)) + 1
                End Using
                For Each line As EPR In Me
                    If line.IsValid Then
                        saved += 1
                        line._jrnalNo = jrnalNo
                        line._jrnalLine = saved
                        line.Insert(cn, Me)
                    Else
                        TextLogger.Log(line.BrokenRulesCollection.ToString)
                    End If
                Next
            End Using
        End SyncLock
        EPRInfoList.InvalidateCache()
        Return saved
    End Function

End Class

End Namespace
