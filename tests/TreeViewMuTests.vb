''' <summary>
''' Checks TreeViewMu keyed nodes: a child added before its parent waits and is attached when the
''' parent arrives; duplicate keys are ignored; lookup, deletion and clearing are also tested.
''' </summary>
Public Class TreeViewMuTests
    <Fact>
    Public Sub ChildrenAddedBeforeTheirParentsAttachWhenTheParentComes()
        Dim tree As New TreeViewMu
        ' c comes before its parent b, and b before a, so nothing reaches the root yet.
        tree.Add("c", "C", "b")
        tree.Add("b", "B", "a")
        Assert.Equal(0, tree.Nodes.Count)
        ' Adding a attaches the waiting b, and b brings c along with it.
        tree.Add("a", "A")
        tree.Add("d", "D", "a")
        Assert.Equal(1, tree.Nodes.Count)
        ' The waiting child b is placed before d, which was added after a.
        Assert.Equal({"b", "d"}, tree.Nodes("a").Nodes.Cast(Of TreeNode).Select(Function(n) n.Name))
        Assert.Equal("C", tree.Nodes("a").Nodes("b").Nodes("c").Text)
    End Sub

    <Fact>
    Public Sub AKeyAlreadyAddedIsNotAddedAgain()
        Dim tree As New TreeViewMu
        tree.Add("a", "A")
        ' The first text is kept, both at the root and under a parent.
        tree.Add("a", "A again")
        tree.Add("b", "B", "a")
        tree.Add("b", "B again", "a")
        Assert.Equal(1, tree.Nodes.Count)
        Assert.Equal("A", tree.Nodes(0).Text)
        Assert.Equal(1, tree.Nodes(0).Nodes.Count)
    End Sub

    <Fact>
    Public Sub GetparentiofFindsANestedNodeByKey()
        Dim tree As New TreeViewMu
        tree.Add("a", "A")
        tree.Add("z", "Z")
        tree.Add("b", "B", "z")
        tree.Add("c", "C", "b")
        ' The node found for key c is the one nested two levels down, and an unknown key gives
        ' Nothing.
        Assert.Equal("C", tree.Getparentiof("c").Text)
        Assert.Null(tree.Getparentiof("x"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesANodeWithItsSubtree()
        Dim tree As New TreeViewMu
        tree.Add("a", "A")
        tree.Add("b", "B", "a")
        tree.Add("c", "C", "b")
        tree.Add("d", "D", "a")
        tree.Delete("b")
        Assert.Null(tree.Getparentiof("b"))
        Assert.Null(tree.Getparentiof("c"))
        Assert.Equal("D", tree.Getparentiof("d").Text)
        tree.Add("b", "B2", "a")
        tree.Add("c", "C2", "b")
        ' Keys from a deleted subtree can be used again, and FullPath joins the texts with a
        ' backslash.
        Assert.Equal("A\B2\C2", tree.Getparentiof("c").FullPath)
    End Sub

    <Fact>
    Public Sub ClearingEmptiesTheTreeAndDropsWaitingNodes()
        Dim tree As New TreeViewMu
        tree.Add("a", "A")
        tree.Add("c", "C", "b")
        tree.clearing()
        Assert.Equal(0, tree.Nodes.Count)
        Assert.False(tree.FindKey("a"))
        tree.Add("b", "B")
        ' Clearing also drops the waiting c, so the later b gets no child.
        Assert.Equal(0, tree.Nodes("b").Nodes.Count)
    End Sub
End Class
