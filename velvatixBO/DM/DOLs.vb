' Editable collection of DOL document links, loaded by SQL text the caller supplies, saved back in
' one pass and exposed as a query worksheet. GetDOLs passes the SQL through FilterCriteria to
' ExecuteFetch, which builds each DOL from the reader, marks it old and keeps it only if the
' access-group check allows. DataPortal_Update deletes removed items first, then inserts new items
' and updates the others on one connection. ClearDuplicatedLink works directly against
' velvatix_DOCLINK to remove repeated document/reference pairs.
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports VELVATIXDocuments
Imports velvatix.UsrMan
Imports velvatix.Documents
Namespace DM

    <Serializable()> Public Class DOLs
        Inherits Csla.BusinessListBase(Of DOLs, DOL)
        Implements IQueryWorkSheet

#Region " Collection Business Methods "

        ''' <summary>
        ''' Called by data binding when a grid adds a row; the DOL from NewDOL(False) is added to
        ''' this list before being returned.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim item As DOL = DOL.NewDOL(False)
            Add(item)
            Return item
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Public Shared Function NewDOLs() As DOLs
            Return New DOLs()
        End Function

        Public Shared Function GetAllDOLs() As DOLs
            Return Csla.DataPortal.Fetch(Of DOLs)(New FilterCriteria)
        End Function

        ''' <summary>
        ''' The count comes from SQL that DMD builds for the given reference, run as a scalar query.
        ''' </summary>
        Public Shared Function GetNumberOfDOLs_ByReference(pReference As String) As Integer
            Dim sql As String = DMD.SQLNumberOfDOLs_ByReference(pReference)
            Dim iCount = SQLCommander.GetScalarInteger(sql, "")
            Return iCount
        End Function
        ''' <summary>
        ''' SQLText is executed exactly as given, so it must select the columns DOL.GetDOL reads.
        ''' </summary>
        Public Shared Function GetDOLs(ByVal SQLText As String) As DOLs
            Return Csla.DataPortal.Fetch(Of DOLs)(New FilterCriteria(SQLText))

        End Function


        ''' <summary>
        ''' Keeps the lowest ID in each group of links sharing DOC_ID and REFERENCE under the
        ''' current CurrentBECode, and deletes the rest. Example: IDs 5, 8 and 12 sharing a pair
        ''' give DOL_ID 5 and DUBS 3, and the DELETE removes 8 and 12. trace is appended to once per
        ''' group, or set to "NoDub" when no group is found.
        ''' </summary>
        Public Shared Sub ClearDuplicatedLink(ByRef trace As String)
            Dim Sql = <Script>
                      SELECT MIN(ID) AS DOL_ID, REFERENCE, Count(DOC_ID) as DUBS, DOC_ID
                      FROM   velvatix_DOCLINK
                      WHERE  (DTB = '<%= Replace(velvatix.Helper.Context.velvatixContext.CurrentBECode, "'", "''") %>')
                      GROUP BY DOC_ID, REFERENCE
                      HAVING      (COUNT(*) > 1)
                      </Script>.Value

            Dim dt As DataTable = SQLCommander.Extract(Sql, "", 0)

            ' The field indexes follow the SELECT column order: DOL_ID, REFERENCE, DUBS, DOC_ID.
            Dim dubs = From row As DataRow In dt.Rows Select New With {.dolId = row.Field(Of Integer)(0), .Ref = row.Field(Of String)(1), .dubs = row.Field(Of Integer)(2), .docId = row.Field(Of Integer)(3)}
            If dubs.Count = 0 Then
                trace = "NoDub"
                Return
            End If
            For Each dol In dubs
                trace &= String.Format("{0} - duplicated : {1},{2}", dol.Ref.Trim, dol.dubs, Environment.NewLine)
                ' Quotes in the code and the reference are doubled before being embedded; &gt; in
                ' the XML literal becomes > in the SQL text.
                Sql = <Script>
                  DELETE FROM velvatix_DOCLINK
                  WHERE  (DTB = '<%= Replace(velvatix.Helper.Context.velvatixContext.CurrentBECode, "'", "''") %>') AND [ID] &gt; <%= dol.dolId %> AND [DOC_ID] = <%= dol.docId %> AND [REFERENCE] = '<%= Replace(dol.Ref, "'", "''") %>' 
                      </Script>.Value
                SQLCommander.RunInsertUpdate(Sql, "", 0)
            Next

        End Sub

        ''' <summary>
        ''' Checks only the loaded items, matching the document id exactly and the reference with
        ''' trailing spaces ignored; Reference must not be Nothing.
        ''' </summary>
        Function ExistsCombination(DocID As Integer, Reference As String) As Boolean
            For Each d As DOL In Me
                If (d._docId = DocID) AndAlso (d.Reference.TrimEnd = Reference.TrimEnd) Then
                    Return True
                End If
            Next
            Return False
        End Function

#Region "Data Access"

        <Serializable()> Private Class FilterCriteria
            ''' <summary>
            ''' Empty by default, so the parameterless criteria carries no SQL text.
            ''' </summary>
            Friend _sqlText As String = String.Empty

            Public Sub New()

            End Sub

            Public Sub New(ByVal SQLText As String)
                _sqlText = SQLText
            End Sub

        End Class

        ''' <summary>
        ''' List-changed events are off while rows are added, so bound controls are not refreshed
        ''' for each row.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

            RaiseListChangedEvents = False
            Using ctx As ConnectionManager = ConnectionManager.GetManager
                Using cn As SqlClient.SqlConnection = ctx.Connection
                    ExecuteFetch(cn, criteria)
                End Using
            End Using
            RaiseListChangedEvents = True

        End Sub

        Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As FilterCriteria)
            Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand

                cmd.CommandText = criteria._sqlText
                Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        Dim aDOL As DOL = DOL.GetDOL(dr)
                        ' Marks fetched items as existing, so DataPortal_Update updates them
                        ' instead of inserting them.
                        aDOL.MarkAsOld()
                        ' When ApplyDAG is on, rows whose DataAccessGroup DAG.CanAccess rejects
                        ' are left out of the list.
                        If DMD.GetDMDInfo().ApplyDAG Then
                            If DAG.CanAccess(aDOL.DataAccessGroup) Then
                                Add(aDOL)
                            End If
                        Else
                            Add(aDOL)
                        End If
                    End While
                End Using
            End Using

        End Sub

        Protected Overrides Sub DataPortal_Update()
            RaiseListChangedEvents = False
            ' The one connection opened here is shared by every DeleteSelf, Insert and Update
            ' call.
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                For Each item As DOL In DeletedList
                    item.DeleteSelf(cn)
                Next
                ' Cleared after the deletes, so a later save does not delete the same items again.
                DeletedList.Clear()
                For Each item As DOL In Me
                    If item.IsNew Then
                        item.Insert(cn)
                    Else
                        item.Update(cn)
                    End If
                Next
            End Using
            RaiseListChangedEvents = True
        End Sub
#End Region
#End Region

#Region "IQueryWorksheet"


        ''' <summary>
        ''' Shortcut mapping is handed to Action.CommandOf.
        ''' </summary>
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return Action.CommandOf(shortcut)
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return ""
        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "DOL"

        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "Document Links"
        End Function

        Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return {"Create", "Amend", "AddKeyWord", "Delete", "PostRevision", "|", "Examine", "Upload", "Document"}
        End Function

        Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return Me.GetType.ToString
        End Function

        Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            ' Counts savable items before saving, because that count is the return value;
            ' ApplyEdit then commits pending edits so Save includes them.
            Dim ChangedCount As Integer = Me.Where(Function(_dol) _dol.IsSavable).Count
            ApplyEdit()
            Save()
            Return ChangedCount
        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        End Sub

#End Region
    End Class
End Namespace
