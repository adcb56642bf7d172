' Holds an editable list of full Hierarchy business objects, loaded by a QD-built SQL query and
' saved one item at a time. GetHierarchyListByType builds the query from a type and extra filters,
' GetByQD turns any QD into SQL, and DataPortal_Fetch opens a connection and hands it to
' ExecuteFetch, which adds one Hierarchy per row. EmptyLQList gives an empty list without touching
' the database.
Imports System
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.SatResourceProxy
Imports velvatix.Helper.FilterOptions
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper.Bases
Imports velvatix.Helper.Enumerations
Imports velvatix.BO.DataAccess


<Serializable()> _
Public Class HierarchyList
    Inherits EditableRootListBase(Of Hierarchy)
    Dim DTB As String = String.Empty

    ''' <summary>
    ''' Reached only through the data portal or EmptyLQList; editing and removal of items are both
    ''' enabled.
    ''' </summary>
    Private Sub New()
        DTB = Context.velvatixContext.CurrentBECode
        ' allow all edit
        AllowEdit = True
        ' allow remove
        AllowRemove = True
    End Sub
    Public Shared Function EmptyLQList() As HierarchyList
        Return New HierarchyList()
    End Function

    Public Shared Function GetHierarchyListByType(ByVal hDef As String, ByVal dic As Dictionary(Of String, String)) As HierarchyList
        Dim _QD As QD = QD.NewQD("SYS_HIE001")
        QDFactory.Hierarchy.MakeUp_Query(_QD)
        _QD.AddFilterDictionary(dic)

        ' The type filter is added after the dictionary filters; hDef goes through Nz with "!" as
        ' the alternative value.
        _QD.AddFilter("HIERARCHY\H_TYPE", "", Nz(hDef, "!"), "")

        Return GetByQD(_QD)
    End Function

    Public Shared Function GetByQD(ByVal _QD As QD) As HierarchyList

        Dim pScript As String = _QD.BuildSQL("", "")

        ' Each call queries the database; nothing is cached.
        Return (DataPortal.Fetch(Of HierarchyList)(New FilterCriteria(pScript)))
    End Function

    ''' <summary>
    ''' Only dirty items are saved. Any exception is logged and rethrown, so the caller is told
    ''' that a save failed.
    ''' </summary>
    Public Overrides Sub SaveItem(ByVal index As Integer)

        Try
            ' An index out of range and a failed save both end up in the Catch block, where they
            ' are logged and rethrown.
            Dim itm As Hierarchy = Me.Item(index)
            If itm.IsDirty Then
                MyBase.SaveItem(index)
            End If

        Catch ex As Exception
            TextLogger.Log(ex)
            Throw
        End Try
    End Sub
#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
        Public _sqlText As String = String.Empty

        Public Sub New(ByVal sqlText As String)
            _sqlText = sqlText
        End Sub

    End Class

    Private Sub Fetch(ByVal dr As SafeDataReader)
        RaiseListChangedEvents = False
        Dim NoChild As Boolean = True
        While dr.Read()
            ' Passes True as the second argument, while ExecuteFetch passes False.
            Dim element As Hierarchy = Hierarchy.GetHierarchy(dr, NoChild)
            Me.Add(element)
        End While
        RaiseListChangedEvents = True
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List events stay off for the whole load, so adding rows raises no per-item
        ' notifications.
        RaiseListChangedEvents = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using
        RaiseListChangedEvents = True
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As FilterCriteria)
        ' create, execute, fill in a loop and dispose of the command object
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()

            ' The SQL comes unchanged from the QD built by the caller.
            cm.CommandText = criteria._sqlText
            Using dr As New SafeDataReader(cm.ExecuteReader())
                While dr.Read()
                    Dim element As Hierarchy = Hierarchy.GetHierarchy(dr, False)
                    Me.Add(element)
                End While
            End Using
        End Using
    End Sub
#End Region

End Class
