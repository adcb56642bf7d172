Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports velvatix.BO.DataAccess

Namespace PI

''' <summary>Read-only page of an assembly (SSRFASM): the master item and up to nine component lines.</summary>
<Serializable()> _
Public Class ASTInfo
    Inherits ReadOnlyBase(Of ASTInfo)

    ''' <summary>
    ''' Each tuple holds a component item code, its location and its quantity. The list is filled
    ''' only by GetASTInfo.
    ''' </summary>
    Private ReadOnly _lines As New List(Of Tuple(Of String, String, Decimal))

    Public ReadOnly Property ItemCode As String = String.Empty

    Public ReadOnly Property Page As Byte

    ''' <summary>The page's component lines (item code, location, quantity per master unit).</summary>
    Friend ReadOnly Property Lines() As List(Of Tuple(Of String, String, Decimal))
        Get
            Return _lines
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        ' Key is item code and page joined by a colon, so item "A1" page 2 gives "A1:2" and each
        ' page of one item stays distinct.
        Return _itemCode & ":" & _page
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads the row the reader is currently on, so the caller must have advanced it with Read
    ''' first.
    ''' </summary>
    Friend Shared Function GetASTInfo(ByVal dr As SafeDataReader) As ASTInfo
        Dim x As New ASTInfo
        x._itemCode = dr.GetString("ITEM_CODE").Trim
        ' CByte throws OverflowException for a PAGE outside 0 to 255.
        x._page = CByte(dr.GetInt16("PAGE"))
        For i As Integer = 1 To 9
            Dim code As String = dr.GetString("ITEM_CODE_L" & i).Trim
            ' Slots with a blank trimmed code are skipped. Codes in slots 1 and 3 give two lines
            ' in slot order, and the slot numbers are not kept.
            If code <> String.Empty Then x._lines.Add(Tuple.Create(code, dr.GetString("LOCATION_L" & i).Trim, dr.GetDecimal("QUANTITY_L" & i)))
        Next
        Return x
    End Function

End Class

''' <summary>Cached list of the assembly pages of the current business entity.</summary>
<Serializable()> _
Public Class ASTInfoList
    Inherits ReadOnlyListBase(Of ASTInfoList, ASTInfo)

    ''' <summary>
    ''' Shared by every caller in the process. It is reused until the current business entity
    ''' changes or the cache is invalidated.
    ''' </summary>
    Private Shared _list As ASTInfoList
    Private Shared _DTB As String = String.Empty

    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
    End Sub

    Public Shared Function GetASTInfoList() As ASTInfoList
        ' _DTB is set before the fetch because DataPortal_Fetch reads it as the @SUN_DB query
        ' parameter.
        If _list Is Nothing OrElse _DTB <> Helper.Context.velvatixContext.CurrentBECode Then
            _DTB = Helper.Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of ASTInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Only drops the list. The next GetASTInfoList call reloads it.
        _list = Nothing
    End Sub

    ''' <summary>True when the item has an assembly page with this number.</summary>
    Public Shared Function ContainsCode(ByVal pItemCode As String, ByVal pPage As Byte, ByRef RetInfo As ASTInfo) As Boolean
        ' A null item code is treated as empty. The key is trimmed to match the trimmed ItemCode
        ' stored on load.
        Dim key As String = If(pItemCode, String.Empty).Trim
        RetInfo = GetASTInfoList.FirstOrDefault(Function(i) i.ItemCode = key AndAlso i.Page = pPage)
        Return RetInfo IsNot Nothing
    End Function

    ''' <summary>True when the item is an assembly (has any page); RetInfo is its first page.</summary>
    Public Shared Function ContainsCode(ByVal pItemCode As String, ByRef RetInfo As ASTInfo) As Boolean
        Dim key As String = If(pItemCode, String.Empty).Trim
        ' The list is loaded ordered by ITEM_CODE and then PAGE, so the first match is the item's
        ' lowest-numbered page.
        RetInfo = GetASTInfoList.FirstOrDefault(Function(i) i.ItemCode = key)
        Return RetInfo IsNot Nothing
    End Function

    ''' <summary>The component lines of every page of the master item, in page order.</summary>
    Public Shared Function GetASTChildOfMasterIR(ByVal pItemCode As String) As BindingList(Of ASTComponent)
        Dim key As String = If(pItemCode, String.Empty).Trim
        Dim result As New BindingList(Of ASTComponent)
        For Each info In GetASTInfoList.Where(Function(i) i.ItemCode = key).OrderBy(Function(i) i.Page)
            For Each l In info.Lines
                ' Every component carries the master's trimmed code, with the quantity passed
                ' before the location.
                result.Add(New ASTComponent(l.Item1, l.Item3, key, l.Item2))
            Next
        Next
        Return result
    End Function

    <Serializable()> _
    Private Class FilterCriteria
    End Class

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Adding is enabled and change events are silenced only for the load. Both are restored at
        ' the end, so callers see a read-only list.
        RaiseListChangedEvents = False
        IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
            cn.Open()
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                ' The ORDER BY gives the page order that the single-code ContainsCode relies on.
                cm.CommandText = "SELECT * FROM SSRFASM WHERE SUN_DB=@SUN_DB ORDER BY ITEM_CODE, PAGE"
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Add(ASTInfo.GetASTInfo(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
