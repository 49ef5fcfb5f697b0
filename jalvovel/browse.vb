Public Class browse

    ''' <summary>
    ''' Setting Checked inside AfterCheck raises AfterCheck again, so this flag makes those nested
    ''' raises return at once.
    ''' </summary>
    Dim PreventLoop As Boolean = False
    ''' <summary>
    ''' Holds Tag &amp; Text of every node already seen as checked, so AfterCheck can find the node
    ''' that changed by comparing its Checked state with this list.
    ''' </summary>
    Dim CheckedList As New List(Of String)
    Dim tempPathList As New List(Of String)

    Private Sub browse_DoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles browse_tree.NodeMouseDoubleClick
        ' Only a node with no children fetches subfolders; expanding or collapsing a loaded node
        ' does nothing here.
        Dim nodecount As Integer = e.Node.GetNodeCount(False)
        If nodecount = 0 Then 'If there are no filenodes
            Dim hasSelected As Boolean = False
            Dim has_folders As Boolean = False
            If browse_tree.SelectedNode IsNot Nothing Then
                hasSelected = True
                If (browse_tree.SelectedNode.Name = "folder" Or browse_tree.SelectedNode.Name = "drive") Then
                    If browse_tree.SelectedNode.Nodes.Count > 0 Then
                        'Only folders have child nodes
                        has_folders = True
                    End If
                Else
                    Exit Sub
                End If
            End If
            If e.Node.Nodes.Count = 0 Then 'If there are no subnodes
                'Fetch more directories below the selected one
                ok.Enabled = False
                browse_tree.Enabled = False

                Dim nodetext As String = Nothing
                Dim selectedItem As String = CStr(task_settings.ComboBox1.SelectedItem)
                
                Dim path As String = Nothing

                ' For any other Tag the path and network stay Nothing when passed to getfiletree.
                If Me.Tag = "agent" Or Me.Tag = "store" Then
                    If browse_tree.CheckBoxes = False Then
                        ' Without checkboxes the tree picks a destination, so the store list
                        ' selection is fetched instead of ComboBox1's.
                        selectedItem = CStr(task_settings.store_list.SelectedItem)
                    End If

                    If browse_tree.Nodes.Count = 0 Then
                        'No directories at root level, so no path. 
                        path = "root"
                    Else
                        ' nodetext receives the root node's Tag, the network this path belongs to.
                        GenerateNodePath(e.Node, path, nodetext)
                    End If
                End If

                'Asynchronous directory fetching
                task_settings.getfiletree(selectedItem, path, nodetext)
                'Indicates that the list is being fetched
                e.Node.Text &= "...Fetching Directories..."
                ' Expanded so the marker text is visible until FindNode locates this node again.
                e.Node.Expand()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each node's Text is prepended with a separator, so drive "C:" then folder "data" gives
    ''' "C:\data\". network ends as the Tag of the topmost node, because every step up overwrites
    ''' it.
    ''' </summary>
    Private Sub GenerateNodePath(ByVal StartNode As TreeNode, ByRef path As String, ByRef network As String)
        'Goes back up to the root of the tree generating a path and network 
        Dim tempNode As TreeNode = StartNode

        While Not tempNode Is Nothing
            ' A Nothing path concatenates as an empty string, so the first pass gives just
            ' "Text\".
            path = tempNode.Text & "\" & path
            network = tempNode.Tag
            tempNode = tempNode.Parent
        End While
        If StartNode.Name = "folder" Or StartNode.Name = "drive" Then
            'Don't remove a path seperator for paths like C:\ and \\server\network\
        Else
            ' Drops the trailing separator for nodes that are neither folder nor drive.
            path = path.Remove(path.Length - 1)
        End If
    End Sub

    ''' <summary>
    ''' A checked node stops the descent; its subfolders are covered by its path and are never
    ''' listed.
    ''' </summary>
    Private Sub GetNodePaths(ByVal ParentNode As TreeNode)
        'Checks which directories are selected and adds them to the source list
        If ParentNode.Checked = True Then
            'If the node is selected adds it to the selected paths list
            Dim path As String = Nothing
            Dim network As String = Nothing
            GenerateNodePath(ParentNode, path, network)
            'Builds the path to thic directory
            Dim ParentContainFlag As Boolean = False
            'Checks if the path is a child directory of one already included
            For Each i In task_settings.source_list.Items
                ' A path under a source already in the list is skipped.
                If path.StartsWith(i) Then
                    ParentContainFlag = True
                    Exit For
                    'Don't add the path if it's in one of the parent directories already included
                End If
            Next
            If ParentContainFlag = False Then
                tempPathList.Add(path)
            End If
        Else
            If ParentNode.Nodes.Count > 0 Then
                For Each childNode In ParentNode.Nodes
                    'Does the same thing recursivley if the node is not selected
                    GetNodePaths(childNode)
                Next
            End If
        End If
    End Sub

    Private Sub ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ok.Click
        'Adds the item to the combo box in "task_settings"
        If browse_tree.CheckBoxes Then
            'If checkboxes are enabled than this is a tree to pick a source directory or multiple
            Dim path As String = ""
            ' The list is rebuilt from the tree on every click.
            tempPathList.Clear()
            'Clears the working path list incase it still has information in it
            For Each top_node As TreeNode In browse_tree.Nodes
                GetNodePaths(top_node) 
            Next

            ' Counts sources already added plus new ones; more than one needs preserve paths. If
            ' the user answers No nothing is added, but the dialog still closes.
            If task_settings.preservePaths.Checked = False And (task_settings.source_list.Items.Count + tempPathList.Count) > 1 Then
                If MsgBox("Do you want to enable preserve path to allow multiple sources?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Multiple sources are not alowed") = vbYes Then
                    task_settings.preservePaths.Checked = True
                    'Enables preserve path for sending multiple sources
                    For Each i As String In tempPathList
                        task_settings.source_list.Items.Add(i)
                        'Adds the paths to the source list if user agrees
                    Next
                End If
            Else
                For Each i In tempPathList
                    task_settings.source_list.Items.Add(i)
                    'Adds the paths to the source list if user required only one is allowed
                Next
            End If

            Me.Close()

        Else
            ' Only a title starting with "Storage" sets a destination; otherwise OK does nothing.
            If Me.Text.StartsWith("Storage") Then
                If browse_tree.SelectedNode IsNot Nothing Then
                    Dim dest_path As String = Nothing
                    Dim dest_network As String = Nothing
                    GenerateNodePath(browse_tree.SelectedNode, dest_path, dest_network)
                    Dim enableCont As Boolean = True
                    ' A path ending in ":\", such as "C:\", is a drive root.
                    If task_settings.preservePaths.Checked = False And dest_path.EndsWith(":\") Then
                        'if path preservation is not on and the user has selected a root drive top level directory
                        MsgBox("Unable to replicate to drive root without preserving paths")
                        enableCont = False
                    Else

                    End If
                    If enableCont Then
                        task_settings.destination_box.Text = dest_path
                        task_settings.destination_box.Tag = dest_network
                        Me.Close()
                    End If
                Else
                    MsgBox("no path selected")
                End If
            Else

            End If

        End If
    End Sub
    Private Sub cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancel.Click
        Me.Close()
    End Sub

    Public Function FindNode(ByVal startnode As TreeNode) As TreeNode
        ' Depth first, the first node carrying the fetching marker is returned; Nothing if none is
        ' pending.
        If startnode.Text.EndsWith("...Fetching Directories...") Then
            Return startnode
        Else
            If startnode.Nodes.Count > 0 Then
                For Each n As TreeNode In startnode.Nodes
                    'Goes through all child nodes of start recursivley
                    Dim target As TreeNode = FindNode(n)
                    If Not target Is Nothing Then
                        Return target
                    End If
                Next
            End If
            Return Nothing
        End If
    End Function

    Private Sub browse_tree_AfterCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles browse_tree.AfterCheck
        'Checks/unchecks child nodes of a node that is checked/unchecked
        If PreventLoop = False Then
            PreventLoop = True
            'To prevent repetition
            For Each top_node As TreeNode In browse_tree.Nodes
                ' Only one node changes per event, so each branch stops the loop once it has
                ' handled a change.
                If top_node.Checked = True Then
                    If CheckedList.Contains(top_node.Tag & top_node.Text) = False Then
                        'If the top node is checked then it adds it to the checkedlist
                        'and checks all child nodes
                        CheckedList.Add(top_node.Tag & top_node.Text)
                        SetChildChecks(top_node, True)
                        Exit For
                    End If
                Else
                    If CheckedList.Contains(top_node.Tag & top_node.Text) Then
                        CheckedList.Remove(top_node.Tag & top_node.Text)
                        SetChildChecks(top_node, False)
                        Exit For
                    End If
                End If
                ' This top node is unchanged, so the change is looked for among its descendants.
                CheckChildNodes(top_node)
            Next

            PreventLoop = False

        End If
    End Sub

    Private Sub CheckChildNodes(ByVal ParentNode As TreeNode)
        'Checks if any child nodes have checked/unchecked parents because they 
        'don't know about it yet
        For Each childNode As TreeNode In ParentNode.Nodes
            If childNode.Checked = True Then
                If CheckedList.Contains(childNode.Tag & childNode.Text) = False Then
                    CheckedList.Add(childNode.Tag & childNode.Text)
                    SetChildChecks(childNode, True)
                    Exit For
                End If
            Else
                If CheckedList.Contains(childNode.Tag & childNode.Text) Then
                    CheckedList.Remove(childNode.Tag & childNode.Text)
                    SetChildChecks(childNode, False)
                    'Sets the parent to unchecked if all children are uncehcked
                    SetParentChecks(childNode)
                    Exit For
                End If
            End If
            CheckChildNodes(childNode)
        Next

    End Sub

    Private Sub SetChildChecks(ByVal ParentNode As TreeNode, ByVal checked As Boolean)
        'Checks/unchecks every element of the checklist that is a child of Parent
        If ParentNode.Nodes.Count > 0 Then
            For Each childNode As TreeNode In ParentNode.Nodes
                ' Children are recorded as checked or dropped as unchecked, once each, so later
                ' events do not treat them as newly changed.
                CheckedList.Remove(childNode.Tag & childNode.Text)
                If checked Then CheckedList.Add(childNode.Tag & childNode.Text)
                childNode.Checked = checked
                SetChildChecks(childNode, checked)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks up clearing each checked ancestor; at Level 1 the parent is a root node, so the
    ''' recursion stops there.
    ''' </summary>
    Private Sub SetParentChecks(ByVal ChildNode As TreeNode)
        'Unchecks every level for this node
        If ChildNode.Level > 0 Then
            'If the node is not the root above which there could not be any other node
            If ChildNode.Parent.Checked Then
                ' This raises AfterCheck, which returns at once because PreventLoop is still True.
                ChildNode.Parent.Checked = False
                CheckedList.Remove(ChildNode.Parent.Tag & ChildNode.Parent.Text)
                If ChildNode.Level > 1 Then
                    SetParentChecks(ChildNode.Parent)
                End If
            End If
        End If
    End Sub

End Class
