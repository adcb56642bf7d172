' Fills a WinForms TreeView with the fields that QDLocalizer returns for a root code. The shared
' doLoad creates a loader, and loadtreeview walks each field's child chain through the recursive
' insert. Nodes are first built under a detached holder node, then moved into the tree.
Imports VELSARIA.SQLBuilder
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper
''' <summary>
''' 装载treeview
''' </summary>
Public Class TreeViewLoader
    Private WithEvents _tree As TreeView = Nothing
    Private _rootCode As String = String.Empty

    Private Sub New(ByRef atree As TreeView, ByVal RootCode As String)
        _tree = atree
        _rootCode = RootCode
    End Sub

    ''' <summary>
    ''' Clears the tree before loading, so an empty field list leaves the tree empty.
    ''' </summary>
    Private Sub loadtreeview()
        Try
            _tree.Nodes.Clear()
        Catch ex As Exception
        End Try
        Dim dltH1 As List(Of Field) = QDLocalizer.GetDecorateTableByCode(_rootCode)
        If (dltH1.Count = 0) Then
            Exit Sub
        End If
        ' This holder is never added itself, and only its children reach the tree.
        Dim rootnode As New TreeNode
        rootnode.Text = "ROOT"
        rootnode.Name = "ROOT"
        For Each dlt As Field In dltH1
            Dim singleNode As New TreeNode
            singleNode.Name = dlt.MyCode
            singleNode.Text = dlt.Description
            singleNode.Tag = dlt
            insert(dlt.MyChild, rootnode)
        Next
        For Each tn As TreeNode In rootnode.Nodes
            _tree.Nodes.Add(tn)
        Next
    End Sub
    ''' <summary>
    ''' A field with a child becomes a branch named by its TreeCode.Root and reuses an existing
    ''' branch of that name, so chains sharing a root merge; a childless field becomes a leaf named
    ''' by MyCode.
    ''' </summary>
    Private Sub insert(ByVal _field As Field, ByVal _treeNode As TreeNode)
        If _field.HasChild Then
            If _treeNode.Nodes.ContainsKey(_field.TreeCode.Root) Then
                Me.insert(_field.MyChild, _treeNode.Nodes(_field.TreeCode.Root))
            Else
                Dim tnNt As New TreeNode
                tnNt.Name = _field.TreeCode.Root
                tnNt.Text = _field.Description
                tnNt.Tag = _field
                _treeNode.Nodes.Add(tnNt)
                Me.insert(_field.MyChild, tnNt)
            End If
        Else
            Dim tnn As New TreeNode
            tnn.Name = _field.MyCode
            tnn.Text = _field.Description
            tnn.Tag = _field
            _treeNode.Nodes.Add(tnn)
        End If
    End Sub
    ''' <summary>
    ''' A Nothing tree is ignored. Otherwise Tag keeps rootCode even when no fields were found.
    ''' </summary>
    Public Shared Sub doLoad(ByRef tree As TreeView, ByVal rootCode As String)
        If tree Is Nothing Then Exit Sub
        Dim ib As New TreeViewLoader(tree, rootCode)
        ib.loadtreeview()
        tree.Tag = rootCode
    End Sub
End Class
