Public Class TreeViewMu
    Inherits System.Windows.Forms.TreeView
    ''' <summary>
    ''' Keys of every node attached through this class. FindKey checks only this list, not the tree.
    ''' </summary>
    Dim _nowkeys As New List(Of String)
    ''' <summary>
    ''' Nodes waiting for a parent key that is not attached yet, in arrival order.
    ''' </summary>
    Dim _tmp As New List(Of mystr)
    Private Structure mystr
        Dim child As System.Windows.Forms.TreeNode
        Dim ParentKey As String
    End Structure

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' MyClass.New runs this class's parameterless constructor, so InitializeComponent runs
        ' before the control is added to the container.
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
    ''' Depth-first search returning the first node named key in pre-order, or Nothing.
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
    Private Function FindandConnect(ByVal tNode As System.Windows.Forms.TreeNode, ByVal PKey As String, ByVal Tr As System.Windows.Forms.TreeNode) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim tmp As Boolean
        For Each tn In tNode.Nodes
            If tn.Name = PKey Then
                If Not FindKey(Tr.Name) Then
                    tn.Nodes.Add(Tr)
                    _nowkeys.Add(Tr.Name)
                End If
                Return True
            Else
                tmp = FindandConnect(tn, PKey, Tr)
                If tmp = True Then Return True
            End If
        Next
        Return tmp
    End Function
    Private Function FNC(ByVal Key As String, ByVal Tr As System.Windows.Forms.TreeNode) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim tmp As Boolean
        ' A parent missing from _nowkeys cannot be in the tree, so the walk is skipped.
        If _nowkeys.Contains(Key) = False Then Return False
        For Each tn In Me.Nodes
            If tn.Name = Key Then
                ' Returns True even when the child key already exists, so chkold drops a pending
                ' duplicate instead of keeping it.
                If Not FindKey(Tr.Name) Then
                    tn.Nodes.Add(Tr)
                    _nowkeys.Add(Tr.Name)
                End If
                Return True
            Else
                tmp = FindandConnect(tn, Key, Tr)
                If tmp = True Then Return True
            End If
        Next
        Return tmp
    End Function
    Private Function FindandConnect(ByVal Key As String, ByVal Tr As System.Windows.Forms.TreeNode) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim tmp As Boolean
        For Each tn In Me.Nodes
            If tn.Name = Key Then
                If Not FindKey(Tr.Name) Then
                    tn.Nodes.Add(Tr)
                    _nowkeys.Add(Tr.Name)
                End If
                Return True
            Else
                tmp = FindandConnect(tn, Key, Tr)
                If tmp = True Then Return True
            End If
        Next
        Return tmp
    End Function
    Private Function FindKey(ByVal tNode As System.Windows.Forms.TreeNode, ByVal PKey As String) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        Dim tmp As Boolean
        For Each tn In tNode.Nodes
            If tn.Name = PKey Then
                Return True
            Else
                tmp = FindKey(tn, PKey)
                If tmp = True Then Return True
            End If
        Next
        Return tmp
    End Function
    Public Sub clearing()
        ' Pending entries are cleared too, so they cannot attach to later nodes that reuse the
        ' same keys.
        Me.Nodes.Clear() : _tmp.Clear() : _nowkeys.Clear()
    End Sub
    Public Sub Delete(ByVal PKey As String)
        Dim tn As System.Windows.Forms.TreeNode
        For Each tn In Me.Nodes
            If tn.Name = PKey Then
                ' Exit right after Remove so the For Each never continues over the changed
                ' collection. The node's whole subtree goes with it.
                Me.Nodes.Remove(tn) : Forget(tn)
                Exit Sub
            Else
                If DeleteIn(tn, PKey) Then Exit Sub
            End If
        Next
    End Sub
    Private Function DeleteIn(ByVal tNode As System.Windows.Forms.TreeNode, ByVal PKey As String) As Boolean
        Dim tn As System.Windows.Forms.TreeNode
        For Each tn In tNode.Nodes
            If tn.Name = PKey Then
                ' Return at once after Remove, for the same reason.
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
        _nowkeys.Remove(tNode.Name)
        For Each tn As System.Windows.Forms.TreeNode In tNode.Nodes
            Forget(tn)
        Next
    End Sub
    Public Function FindKey(ByVal PKey As String) As Boolean
        Return _nowkeys.Contains(PKey)
    End Function
    Public Sub Add(ByVal MyKey As String, ByVal Text As String)
        If Not FindKey(MyKey) Then
            Me.Nodes.Add(MyKey, Text) : _nowkeys.Add(MyKey)
        End If
        chkold()
    End Sub
    Public Sub Add(ByVal MyKey As String, ByVal Text As String, ByVal ParentKey As String)
        ' A key that is still pending does not count as found here.
        If FindKey(MyKey) Then Exit Sub
        Dim tr As New Windows.Forms.TreeNode
        tr.Name = MyKey : tr.Text = Text
        ' The parent is present, so attach now and let waiting children of the new node follow.
        If FNC(ParentKey, tr) Then
            chkold()
            Exit Sub
        End If
        Dim tmp As mystr
        tmp.child = tr : tmp.ParentKey = ParentKey
        ' The parent is absent, so hold the node until that parent is added.
        _tmp.Add(tmp)
    End Sub
    Public Sub Add(ByVal Myself As System.Windows.Forms.TreeNode)
        If Not FindKey(Myself.Name) Then
            Me.Nodes.Add(Myself) : _nowkeys.Add(Myself.Name)
        End If
        chkold()
    End Sub
    Public Sub Add(ByVal Myself As System.Windows.Forms.TreeNode, ByVal ParentKey As String)
        If FindKey(Myself.Name) Then Exit Sub
        If FNC(ParentKey, Myself) Then
            chkold()
            Exit Sub
        End If
        Dim tmp As mystr
        tmp.child = Myself : tmp.ParentKey = ParentKey
        _tmp.Add(tmp)
    End Sub
    ''' <summary>
    ''' Attaches pending nodes whose parent is now present. After each success it restarts from
    ''' index 0, because RemoveAt shifts indexes and the new node may be the parent of earlier
    ''' entries. Example: pending C under B, then B under A; adding A attaches B, and the restart
    ''' attaches C.
    ''' </summary>
    Private Sub chkold()
        For i As Integer = 0 To _tmp.Count - 1
            If Me.FNC(_tmp(i).ParentKey, _tmp(i).child) = True Then
                _tmp.RemoveAt(i) : chkold() : Exit For
            End If
        Next
    End Sub
End Class
