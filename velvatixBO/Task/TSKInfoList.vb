Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess

Namespace Task

    ''' <summary>Read-only task (velvatix_TASK) for lists. Identity and Code are the task id.</summary>
    <Serializable()> _
    Public Class TSKInfo
        Inherits ReadOnlyBase(Of TSKInfo)
        Implements IComparable, IInfo

        Private _taskId As Integer
        Private _done As String = String.Empty
        Private _notes As String = String.Empty
        Private _createdBy As String = String.Empty
        ''' <summary>
        ''' With CSLA's default SmartDate an empty task date counts as the earliest possible date,
        ''' so TaskDate reads as an empty string until a value is loaded.
        ''' </summary>
        Private _taskDate As New SmartDate
        Private _executeBy As String = String.Empty
        ''' <summary>
        ''' Passing False makes an empty due date count as the latest possible date rather than the
        ''' earliest, which affects comparisons but still shows as empty text.
        ''' </summary>
        Private _dueDate As New SmartDate(False)

        Public ReadOnly Property TaskId() As Integer
            Get
                Return _taskId
            End Get
        End Property
        Public ReadOnly Property Done() As String
            Get
                Return _done
            End Get
        End Property
        Public ReadOnly Property Notes() As String
            Get
                Return _notes
            End Get
        End Property
        Public ReadOnly Property CreatedBy() As String
            Get
                Return _createdBy
            End Get
        End Property
        Public ReadOnly Property TaskDate() As String
            Get
                Return _taskDate.Text
            End Get
        End Property
        Public ReadOnly Property ExecuteBy() As String
            Get
                Return _executeBy
            End Get
        End Property
        Public ReadOnly Property DueDate() As String
            Get
                Return _dueDate.Text
            End Get
        End Property

        ''' <summary>
        ''' CSLA uses this id for equality, so two infos with the same task id are treated as the
        ''' same object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _taskId
        End Function

        ''' <summary>
        ''' Compares against a plain id rather than another info: the argument is turned to text,
        ''' trimmed and converted, so " 42 " is compared as 42.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Return _taskId.CompareTo(IDObject.ToString.Trim.ToInteger)
        End Function

        Public ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _taskId.ToString
            End Get
        End Property
        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _executeBy
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _notes
            End Get
        End Property

        Friend Shared Function GetTSKInfo(ByVal dr As SafeDataReader) As TSKInfo
            Return New TSKInfo(dr)
        End Function

        ''' <summary>
        ''' Every other field keeps its empty default, so ContainsCode can hand back a placeholder
        ''' that still carries the requested id (0 when omitted).
        ''' </summary>
        Friend Shared Function EmptyTSKInfo(Optional ByVal pTaskId As Integer = 0) As TSKInfo
            Return New TSKInfo With {._taskId = pTaskId}
        End Function

        ''' <summary>
        ''' Private, so instances come only from the reader or from EmptyTSKInfo.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Same columns and trimming as TSK.Fetch.</summary>
        Private Sub New(ByVal dr As SafeDataReader)
            ' TrimEnd strips trailing padding so lookups and display see the bare text.
            _taskId = dr.GetInt32("TASK_ID")
            _done = dr.GetString("DONE").TrimEnd
            _notes = dr.GetString("NOTES").TrimEnd
            _createdBy = dr.GetString("CREATED_BY").TrimEnd
            ' True here and False for DUE_DATE decide whether a missing date counts as the
            ' earliest or the latest value, matching the field defaults.
            _taskDate = dr.GetSmartDate("TASK_DATE", True)
            _executeBy = dr.GetString("EXECUTE_BY").TrimEnd
            _dueDate = dr.GetSmartDate("DUE_DATE", False)
        End Sub

    End Class

    ''' <summary>
    ''' Cached read-only list of the tasks (velvatix_TASK) of the current business entity, reloaded
    ''' when the entity changes.
    ''' </summary>
    <Serializable()> _
    Public Class TSKInfoList
        Inherits ReadOnlyListBase(Of TSKInfoList, TSKInfo)

        ''' <summary>
        ''' One list is shared by all callers and belongs to the business entity code held in _DTB.
        ''' </summary>
        Private Shared _list As TSKInfoList
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As New Object

        Private Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        Public Shared Function GetTSKInfoList() As TSKInfoList
            ' The unlocked check lets cached reads skip the lock; a reload happens only with no
            ' list yet or after the current entity changes.
            If _list Is Nothing OrElse _DTB <> velvatixContext.CurrentBECode Then
                SyncLock _lockObj
                    ' _DTB must be set before the fetch because DataPortal_Fetch filters rows by
                    ' it.
                    _DTB = velvatixContext.CurrentBECode
                    _list = DataPortal.Fetch(Of TSKInfoList)(New FilterCriteria)
                End SyncLock
            End If
            Return _list
        End Function

        ''' <summary>
        ''' Forces the next GetTSKInfoList call to reload even when the entity has not changed.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _list = Nothing
        End Sub

        ''' <summary>RetInfo is the cached task, or an empty one holding the id when none matches.</summary>
        Public Shared Function ContainsCode(ByVal pTaskId As Integer, Optional ByRef RetInfo As TSKInfo = Nothing) As Boolean
            ' A linear scan of the cached list; for example, asking for id 7 when no task 7 exists
            ' returns False and sets RetInfo to a blank info with TaskId 7.
            For Each info As TSKInfo In GetTSKInfoList()
                If info.TaskId = pTaskId Then
                    RetInfo = info
                    Return True
                End If
            Next
            RetInfo = TSKInfo.EmptyTSKInfo(pTaskId)
            Return False
        End Function

        ''' <summary>
        ''' Carries no data; it exists so the data portal routes the fetch to DataPortal_Fetch.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
        End Class

        Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            ' Events are muted and the read-only flag lifted so Add can fill the list; both are
            ' restored at the end.
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                    ' The ORDER BY leaves the list sorted by ascending task id.
                    cm.CommandText = "SELECT * FROM velvatix_TASK WHERE DTB=@DTB ORDER BY TASK_ID"
                    cm.Parameters.AddWithValue("@DTB", _DTB)
                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Add(TSKInfo.GetTSKInfo(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
