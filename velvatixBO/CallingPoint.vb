' Lists the named points in an object's life cycle, such as creating, editing, deleting and
' posting, at which actions can be tied to roles. The constants give the codes, and
' GetCallingPoints builds the shared list once under a lock, taking each description from the
' resource text for the code.
Imports velvatix.Helper

''' <summary>
''' to give generalized name for using Action with roles
''' </summary>
Public Class CallingPoint
    ''' <summary>
    ''' These strings serve both as the stored code and as the resource key for its description.
    ''' </summary>
    Public Const Str_Creating = "Creating"
    Public Const Str_Created = "Created"
    Public Const Str_Edit = "Edit"
    Public Const Str_Complete = "Complete"
    Public Const Str_Deleting = "Deleting"
    Public Const Str_Deleted = "Deleted"
    Public Const Str_StartEdit = "StartEdit"
    Public Const Str_List = "List"
    Public Const Str_BeforePosting = "BeforePosting"
    Public Const Str_AfterPosting = "AfterPosting"

    ''' <summary>
    ''' Built on the first call and shared by every caller afterwards.
    ''' </summary>
    Private Shared _list As List(Of SimpleInfo) = Nothing
    Private Shared ReadOnly _listLock As New Object()

    Public Shared Function GetCallingPoints() As List(Of SimpleInfo)
        ' The lock keeps two first calls from building the list twice.
        SyncLock _listLock
        If _list Is Nothing Then
            ' The list gets nine entries, each with an empty LookUp.
            _list = New List(Of SimpleInfo)
            _list.Add(New SimpleInfo With
                     {._Code = Str_Creating,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_Creating)})
            _list.Add(New SimpleInfo With
                     {._Code = Str_Created,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_Created)})
            _list.Add(New SimpleInfo With
                     {._Code = Str_Edit,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_Edit)})
            _list.Add(New SimpleInfo With
                     {._Code = Str_Complete,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_Complete)})
            _list.Add(New SimpleInfo With
                     {._Code = Str_Deleting,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_Deleting)})
            _list.Add(New SimpleInfo With
                     {._Code = Str_Deleted,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_Deleted)})

            _list.Add(New SimpleInfo With
                     {._Code = Str_List,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_List)})
            _list.Add(New SimpleInfo With
                     {._Code = Str_BeforePosting,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_BeforePosting)})
            _list.Add(New SimpleInfo With
                     {._Code = Str_AfterPosting,
                      ._LookUp = "",
                      ._Description = SatResourceProxy.ResStr(Str_AfterPosting)})
        End If
        End SyncLock
        ' Every caller gets the same list instance, so a change made by one caller is seen by all.
        Return _list
    End Function
End Class
