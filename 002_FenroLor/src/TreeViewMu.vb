''' <summary>
''' A TreeView that places nodes by their Name as a key and lets a child arrive before its parent.
''' Each Add overload either puts a node at the root or hangs it under the node named by a parent
''' key. If that parent is not in the tree yet, the child is queued in _pending. After every
''' successful attach, AttachPending retries the queue. _keys mirrors the names currently in the
''' tree, so duplicate checks need no tree walk. Delete and clearing keep _keys and the tree in
''' step.
''' </summary>
Public Class TreeViewMu
    Inherits System.Windows.Forms.TreeView
    ''' <summary>
    ''' Holds the names of nodes placed in the tree. Queued children are absent until they attach,
    ''' so FindKey reports them as unknown.
    ''' </summary>
    Dim _keys As New List(Of String)
    ''' <summary>
    ''' Children whose parent key has not been seen yet, in arrival order.
    ''' </summary>
    Dim _pending As New List(Of PendingNode)
    Private Structure PendingNode
        Dim child As System.Windows.Forms.TreeNode
        Dim ParentKey As String
    End Structure

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Depth-first search below tNode that returns the first descendant whose Name equals key, or
    ''' Nothing.
    ''' </summary>
    Private Function Getparentiof(ByVal tNode As System.Windows.Forms.TreeNode, ByVal key As String) As System.Windows.Forms.TreeNode
        Dim tn As System.Windows.Forms.TreeNode, tn2 As System.Windows.Forms.TreeNode

        For Each tn In tNode.Nodes
            If tn.Name = key Then
                Return tn
            Else
                tn2 = Getparentiof(tn, key)
                If Not tn2 Is Nothing Then
                    Return tn2
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Checks each root node and then its subtree before moving to the next root, so the first
    ''' match in display order wins.
    ''' </summary>
    Public Function Getparentiof(ByVal key As String)
        Dim tn As System.Windows.Forms.TreeNode, tn2 As System.Windows.Forms.TreeNode

        For Each tn In Me.Nodes
            If tn.Name = key Then
                Return tn
            Else
                tn2 = Getparentiof(tn, key)
                If Not tn2 Is Nothing Then
                    Return tn2
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds the node named PKey below tNode and adds Tr under it unless Tr's name is already a
    ''' key. It returns True once the parent is found, whether or not Tr was added.
    ''' </summary>
    Private Function FindandConnect(ByVal tNode As System.Windows.Forms.TreeNode, ByVal PKey As String, ByVal Tr As System.Windows.Forms.TreeNode) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim found As Boolean
        For Each tn In tNode.Nodes
            If tn.Name = PKey Then
                If Not FindKey(Tr.Name) Then
                    tn.Nodes.Add(Tr)
                    _keys.Add(Tr.Name)
                End If
                Return True
            Else
                found = FindandConnect(tn, PKey, Tr)
                If found = True Then Return True
            End If
        Next
        Return found
    End Function
    ''' <summary>
    ''' Returns True when the parent named Key exists and has been handled. Only then may the caller
    ''' treat Tr as placed or drop it from the queue.
    ''' </summary>
    Private Function ConnectToKnownParent(ByVal Key As String, ByVal Tr As System.Windows.Forms.TreeNode) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim found As Boolean
        ' A parent missing from _keys cannot be in the tree, so the walk is skipped.
        If _keys.Contains(Key) = False Then Return False
        For Each tn In Me.Nodes
            If tn.Name = Key Then
                ' Returns True even when the child key already exists, so AttachPending drops a
                ' pending duplicate instead of keeping it.
                If Not FindKey(Tr.Name) Then
                    tn.Nodes.Add(Tr)
                    _keys.Add(Tr.Name)
                End If
                Return True
            Else
                found = FindandConnect(tn, Key, Tr)
                If found = True Then Return True
            End If
        Next
        Return found
    End Function
    Private Function FindandConnect(ByVal Key As String, ByVal Tr As System.Windows.Forms.TreeNode) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim found As Boolean
        For Each tn In Me.Nodes
            If tn.Name = Key Then
                If Not FindKey(Tr.Name) Then
                    tn.Nodes.Add(Tr)
                    _keys.Add(Tr.Name)
                End If
                Return True
            Else
                found = FindandConnect(tn, Key, Tr)
                If found = True Then Return True
            End If
        Next
        Return found
    End Function
    Private Function FindKey(ByVal tNode As System.Windows.Forms.TreeNode, ByVal PKey As String) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim found As Boolean
        For Each tn In tNode.Nodes
            If tn.Name = PKey Then
                Return True
            Else
                found = FindKey(tn, PKey)
                If found = True Then Return True
            End If
        Next
        Return found
    End Function
    ''' <summary>
    ''' Resets all three stores together, so no stale key or queued child survives into the next
    ''' fill.
    ''' </summary>
    Public Sub clearing()
        Me.Nodes.Clear() : _pending.Clear() : _keys.Clear()
    End Sub
    ''' <summary>
    ''' Removes only the first node named PKey, with its subtree. The loop exits right after Remove
    ''' because the collection being enumerated has changed. Queued children that wait for a removed
    ''' key stay queued.
    ''' </summary>
    Public Sub Delete(ByVal PKey As String)
        Dim tn As System.Windows.Forms.TreeNode
        For Each tn In Me.Nodes
            If tn.Name = PKey Then
                Me.Nodes.Remove(tn) : Forget(tn)
                Exit Sub
            Else
                If DeleteIn(tn, PKey) Then Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns True once a node has been removed, which stops every outer loop.
    ''' </summary>
    Private Function DeleteIn(ByVal tNode As System.Windows.Forms.TreeNode, ByVal PKey As String) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        For Each tn In tNode.Nodes
            If tn.Name = PKey Then
                tNode.Nodes.Remove(tn) : Forget(tn)
                Return True
            ElseIf DeleteIn(tn, PKey) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Drops the keys of a removed node and its subtree, so they can be added again.
    ''' </summary>
    Private Sub Forget(ByVal tNode As System.Windows.Forms.TreeNode)
        _keys.Remove(tNode.Name)
        For Each tn As System.Windows.Forms.TreeNode In tNode.Nodes
            Forget(tn)
        Next
    End Sub
    ''' <summary>
    ''' Answers from _keys alone, so the cost does not depend on tree depth.
    ''' </summary>
    Public Function FindKey(ByVal PKey As String) As Boolean
        Return _keys.Contains(PKey)
    End Function
    ''' <summary>
    ''' AttachPending runs even when MyKey already exists, so queued children of that key can still
    ''' attach.
    ''' </summary>
    Public Sub Add(ByVal MyKey As String, ByVal Text As String)
        If Not FindKey(MyKey) Then
            Me.Nodes.Add(MyKey, Text) : _keys.Add(MyKey)
        End If
        AttachPending()
    End Sub
    ''' <summary>
    ''' A duplicate key is ignored at once. If the parent is missing, the node waits in _pending and
    ''' is not yet counted in _keys.
    ''' </summary>
    Public Sub Add(ByVal MyKey As String, ByVal Text As String, ByVal ParentKey As String)
        If FindKey(MyKey) Then Exit Sub
        Dim tr As New Windows.Forms.TreeNode
        tr.Name = MyKey : tr.Text = Text
        If ConnectToKnownParent(ParentKey, tr) Then
            AttachPending()
            Exit Sub
        End If
        Dim pending As PendingNode
        pending.child = tr : pending.ParentKey = ParentKey
        _pending.Add(pending)
    End Sub
    ''' <summary>
    ''' Behaves like the key-and-text root overload but keeps the caller's node, including any
    ''' children it already has.
    ''' </summary>
    Public Sub Add(ByVal Myself As System.Windows.Forms.TreeNode)
        If Not FindKey(Myself.Name) Then
            Me.Nodes.Add(Myself) : _keys.Add(Myself.Name)
        End If
        AttachPending()
    End Sub
    ''' <summary>
    ''' Behaves like the key-text-parent overload but takes the caller's node.
    ''' </summary>
    Public Sub Add(ByVal Myself As System.Windows.Forms.TreeNode, ByVal ParentKey As String)
        If FindKey(Myself.Name) Then Exit Sub
        If ConnectToKnownParent(ParentKey, Myself) Then
            AttachPending()
            Exit Sub
        End If
        Dim pending As PendingNode
        pending.child = Myself : pending.ParentKey = ParentKey
        _pending.Add(pending)
    End Sub
    ''' <summary>
    ''' Each success removes one entry, then rescans from index 0, because the new node may be the
    ''' parent of an entry passed earlier. Exiting the loop avoids running on with shifted indices.
    ''' For example, with the queue [C under B, B under A], adding A fails C, attaches B, and the
    ''' rescan then attaches C.
    ''' </summary>
    Private Sub AttachPending()
        For i As Integer = 0 To _pending.Count - 1
            If Me.ConnectToKnownParent(_pending(i).ParentKey, _pending(i).child) = True Then
                _pending.RemoveAt(i) : AttachPending() : Exit For
            End If
        Next
    End Sub
End Class
