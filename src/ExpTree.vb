''' <summary>
''' A tree of the folders of the shell namespace, from the Desktop down. A node's folders are
''' read when it is first expanded.
''' </summary>
Public Class ExpTree
    Inherits TreeView

    Public Enum StartDir
        Desktop = &H0
        Programs = &H2
        Personal = &H5
        Favorites = &H6
        MyMusic = &HD
        DesktopDirectory = &H10
        MyComputer = &H11
        MyPictures = &H27
    End Enum

    Public Event ExpTreeNodeSelected(ByVal SelPath As String, ByVal Item As CShItem)

    Public Sub New()
        MyBase.New()
        HideSelection = False
        ImageList = SystemImageListManager.SmallImageList
        RefreshTree(CShItem.GetDeskTop())
    End Sub

    Public ReadOnly Property SelectedItem() As CShItem
        Get
            If SelectedNode Is Nothing Then
                Return Nothing
            End If
            Return DirectCast(SelectedNode.Tag, CShItem)
        End Get
    End Property

    ''' <summary>
    ''' Expands the selected node and selects its child node of the given item.
    ''' </summary>
    Public Function ExpandANode(ByVal item As CShItem) As Boolean
        If SelectedNode Is Nothing Then
            Return False
        End If
        SelectedNode.Expand()
        For Each node As TreeNode In SelectedNode.Nodes
            If DirectCast(node.Tag, CShItem).Path = item.Path Then
                SelectedNode = node
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reloads the tree from rootItem (Nothing keeps the current root) and selects the selected
    ''' folder again, or the nearest of its parents that still exists.
    ''' </summary>
    Public Sub RefreshTree(ByVal rootItem As CShItem)
        Dim chain As New ArrayList
        Dim node As TreeNode = SelectedNode
        Do Until node Is Nothing
            chain.Insert(0, DirectCast(node.Tag, CShItem).Path)
            node = node.Parent
        Loop
        If rootItem Is Nothing Then
            rootItem = DirectCast(Nodes(0).Tag, CShItem)
        End If
        BeginUpdate()
        Nodes.Clear()
        node = MakeNode(rootItem)
        Nodes.Add(node)
        For i As Integer = 1 To chain.Count - 1
            node.Expand()
            Dim found As TreeNode = Nothing
            For Each child As TreeNode In node.Nodes
                If DirectCast(child.Tag, CShItem).Path = chain(i) Then
                    found = child
                End If
            Next
            If found Is Nothing Then
                Exit For
            End If
            node = found
        Next
        Nodes(0).Expand()
        EndUpdate()
        SelectedNode = node
    End Sub

    Private Shared Function MakeNode(ByVal item As CShItem) As TreeNode
        Dim node As New TreeNode(item.DisplayName)
        node.Tag = item
        node.ImageIndex = SystemImageListManager.GetIconIndex(item, False, False)
        node.SelectedImageIndex = node.ImageIndex
        ' A node without Tag stands for folders not read yet.
        node.Nodes.Add(New TreeNode())
        Return node
    End Function

    Protected Overrides Sub OnBeforeExpand(ByVal e As TreeViewCancelEventArgs)
        If e.Node.Nodes.Count = 1 AndAlso e.Node.Nodes(0).Tag Is Nothing Then
            e.Node.Nodes.Clear()
            Dim folders As ArrayList = DirectCast(e.Node.Tag, CShItem).GetDirectories(False)
            folders.Sort()
            For Each folder As CShItem In folders
                e.Node.Nodes.Add(MakeNode(folder))
            Next
        End If
        MyBase.OnBeforeExpand(e)
    End Sub

    Protected Overrides Sub OnAfterSelect(ByVal e As TreeViewEventArgs)
        MyBase.OnAfterSelect(e)
        Dim item As CShItem = DirectCast(e.Node.Tag, CShItem)
        RaiseEvent ExpTreeNodeSelected(item.Path, item)
    End Sub
End Class
