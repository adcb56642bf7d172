' Builds the navigator's list of workflow folders: three fixed folders followed by one folder for
' each entry in the WF_TAGS lookup category. Each folder is a WorkflowFolder that exposes its
' fields through the INavigatorItem properties, and all folders share the group WF, named
' Workflow.
Imports Csla
Imports Csla.Data
Imports velvatix.BO.BO_Helper
Namespace WF

  Public Class WorkflowFolder
    Implements INavigatorItem
    ''' <summary>
    ''' These fields are public so that the object initializers in GetWorkflowFolders can set them,
    ''' while the matching properties stay read-only.
    ''' </summary>
    Public _code As String = String.Empty
    ''' <summary>
    ''' Nothing here assigns this field, so DAG is empty for every folder this class builds.
    ''' </summary>
    Public _dag As String = String.Empty
    Public _description As String = String.Empty
    Public _group As String = String.Empty
    Public _groupName As String = String.Empty

    Public ReadOnly Property Code As String Implements INavigatorItem.Code
      Get
        Code = _code
      End Get
    End Property

    Public ReadOnly Property DAG As String Implements INavigatorItem.DAG
      Get
        DAG = _dag
      End Get
    End Property

    Public ReadOnly Property Description As String Implements INavigatorItem.Description
      Get
        Description = _description
      End Get
    End Property

    Public ReadOnly Property Group As String Implements INavigatorItem.Group
      Get
        Group = _group
      End Get
    End Property

    Public ReadOnly Property GroupName As String Implements INavigatorItem.GroupName
      Get
        GroupName = _groupName
      End Get
    End Property

    ''' <summary>
    ''' URLCommand is the only settable property; it carries a command string derived from the
    ''' folder code.
    ''' </summary>
    Public Property URLCommand As String Implements INavigatorItem.URLCommand

    Public Shared Function GetWorkflowFolders() As List(Of INavigatorItem)
      ' The fixed folders are added first, so they always come before any tag folders in the
      ' returned list.
      Dim list As List(Of INavigatorItem) = New List(Of INavigatorItem)
      With list
        .Add(New WorkflowFolder With {._group = "WF",
                     ._groupName = "Workflow",
                     ._code = "WFPENDING",
                     ._description = "Pending",
                     .URLCommand = String.Format("lanletec://WFPENDING")})
        .Add(New WorkflowFolder With {._group = "WF",
                          ._groupName = "Workflow",
                          ._code = "WFDONE",
                          ._description = "Done",
                          .URLCommand = String.Format("lanletec://WFDONE")})
        .Add(New WorkflowFolder With {._group = "WF",
                        ._groupName = "Workflow",
                        ._code = "WFALL",
                        ._description = "Alls",
                        .URLCommand = String.Format("lanletec://WFALL")})
      End With

      Dim tags As LOOKUPInfoList = LOOKUPInfoList.GetLOOKUPInfoList_ByCategory("WF_TAGS", False)
      ' The loop appends tag folders in the order the lookup list yields them. If the category is
      ' empty, only the three fixed folders are returned.
      For Each ta As LOOKUPInfo In tags
        list.Add(New WorkflowFolder With {._group = "WF",
                        ._groupName = "Workflow",
                        ._code = ta.Code,
                        ._description = ta.Description,
                        .URLCommand = String.Format("lanletec://WF{0}", ta.Code)})
      Next
      Return list
    End Function
  End Class
End Namespace
