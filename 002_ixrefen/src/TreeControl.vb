Imports System.Runtime.InteropServices

Public Class TreeControl
    Public guixt As New guixt
    ''' <summary>
    ''' Retrieve the key of the top node
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TopNodeKey() As String
        ' This always reads tree number 1.
        Dim treeView As SAPTableTree.SAPTableTree = guixt.getcontrol("tree", 1)
        If treeView Is Nothing Then Return ""
        Return treeView.TopNodeKey
    End Function
    ''' <summary>
    ''' Retrieve currently selected Nodekey
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSelectedItem(Optional treeNo As Integer = 1, Optional treeView As SAPTableTree.SAPTableTree = Nothing) As String
        If treeView Is Nothing Then treeView = guixt.getcontrol("tree", treeNo)
        If treeView Is Nothing Then Return ""
        Dim SelNode As SAPTableTree.ISAPTreeNode
        SelNode = treeView.SelectedItem
        If SelNode Is Nothing Then Return ""
        ' These script variables are set only when a node is selected. With no selection they keep
        ' their earlier values.
        guixt.SetVariable("_treenode.fullpath", get_fullpath(SelNode))
        guixt.SetVariable("_treenode.key", SelNode.Key)
        guixt.SetVariable("_treenode.type", CInt(SelNode.Type).ToString)
        Dim nData As Object(,) = SelNode.Data
        Dim j As Integer = nData.Length
        If j > 0 Then
            ' The label is read from the last data column.
            guixt.SetVariable("_treenode.label", ixrefen.guixt.OCXUTF8(nData(j, 1)))
        End If

        Return SelNode.Key
    End Function
    ''' <summary>
    ''' select Nodekey
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelectNodeByKey(ByVal key As String, ByVal Optional delimiter As String = ",", ByVal Optional treeNo As Integer = 1, Optional treeView As SAPTableTree.SAPTableTree = Nothing) As String
        If treeView Is Nothing Then treeView = guixt.getcontrol("tree", treeNo)
        If treeView Is Nothing Then Return ""
        Dim nodeKey As String = ""
        Dim n As Integer = 0
        For Each it In key.Split(
                    New Char() {CChar(delimiter)})
            ' n is the 1-based position of the first key that exists in the tree. For "K9,K2" with
            ' only K2 present, "2" is returned.
            n += 1
            If treeView.IsKey(it) Then
                nodeKey = it
                Exit For
            End If
        Next

        ' "0" means no key in the list exists in the tree.
        If nodeKey = "" Then
            Return "0"
        End If

        Dim SelNode As SAPTableTree.ISAPTreeNode
        SelNode = treeView.Nodes(nodeKey)
        ' The node is scrolled into view before its key is written to ABAPSelNodeKey.
        SelNode.EnsureVisible()
        treeView.ABAPSelNodeKey = SelNode.Key

        Return n.ToString
    End Function

    ''' <summary>
    ''' select node by path
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="delimiter"></param>
    ''' <returns>0 = not found, relative position in the list of found nodes otherwise (negative = it's technically not yet found but can be expanded)</returns>
    Public Function SelectNodeByPath(ByVal path As String, ByVal Optional delimiter As String = ",", ByVal Optional treeNo As Integer = 1, Optional treeView As SAPTableTree.SAPTableTree = Nothing) As Integer
        If treeView Is Nothing Then treeView = guixt.getcontrol("tree", treeNo)
        If treeView Is Nothing Then Return 0
        Dim n As Integer = 0
        Dim nodeKey As String = KeyByPath(treeView, path, delimiter, n)
        If n = 0 Then Return 0   'not found

        Dim SelNode As SAPTableTree.ISAPTreeNode
        SelNode = treeView.Nodes(nodeKey)
        SelNode.EnsureVisible()
        treeView.ABAPSelNodeKey = SelNode.Key

        ' For an unloaded folder the node is expanded with VK_RIGHT rather than used directly.
        If n < 0 Then
            guixt.Retry(True)
            Enter(treeView, ixrefen.guixt.VirtualKey.VK_RIGHT, False, SelNode.Key)
            wait_for_subtree(treeView, SelNode.Key)
        End If

        Return n
    End Function

    ''' <summary>
    ''' select node by path and DoubleClick on it
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="delimiter"></param>
    ''' <returns>0 = not found, relative position in the list of found nodes otherwise (negative = it's technically not yet found but can be expanded)</returns>
    Public Function DoubleClickNodeByPath(ByVal path As String, ByVal Optional delimiter As String = ",", ByVal Optional treeNo As Integer = 1, Optional treeView As SAPTableTree.SAPTableTree = Nothing) As Integer
        If treeView Is Nothing Then treeView = guixt.getcontrol("tree", treeNo)
        If treeView Is Nothing Then Return 0

        Dim n As Integer = 0

        Dim nodeKey As String = KeyByPath(treeView, path, delimiter, n)
        If n = 0 Then Return n   'not found

        Dim SelNode As SAPTableTree.ISAPTreeNode
        SelNode = treeView.Nodes(nodeKey)
        SelNode.EnsureVisible()
        treeView.ABAPSelNodeKey = SelNode.Key

        ' An unloaded folder is only expanded. The double-click key VK_F2 is sent only when an
        ' actual match is found.
        If n < 0 Then
            guixt.Retry(True)
            Enter(treeView, ixrefen.guixt.VirtualKey.VK_RIGHT, False, SelNode.Key)
            wait_for_subtree(treeView, SelNode.Key)
        Else
            Enter(treeView, ixrefen.guixt.VirtualKey.VK_F2, True)
        End If

        Return n
    End Function

    ''' <summary>
    ''' select node by key and DoubleClick on it
    ''' </summary>
    ''' <param name="key"></param>
    ''' <param name="delimiter"></param>
    ''' <returns>0 = not found, relative position in the list of found nodes otherwise (negative = it's technically not yet found but can be expanded)</returns>
    Public Function DoubleClickNodeByKey(ByVal key As String, ByVal Optional delimiter As String = ",", ByVal Optional treeNo As Integer = 1, Optional treeView As SAPTableTree.SAPTableTree = Nothing) As Integer
        If treeView Is Nothing Then treeView = guixt.getcontrol("tree", treeNo)
        If treeView Is Nothing Then Return 0

        Dim nodeKey As String = ""
        Dim n As Integer = 0
        For Each it In key.Split(
                    New Char() {CChar(delimiter)})
            n += 1
            If treeView.IsKey(it) Then
                nodeKey = it
                Exit For
            End If
        Next

        If nodeKey = "" Then
            Return 0
        End If

        Dim SelNode As SAPTableTree.ISAPTreeNode
        SelNode = treeView.Nodes(nodeKey)
        SelNode.EnsureVisible()
        treeView.ABAPSelNodeKey = SelNode.Key

        Enter(treeView, ixrefen.guixt.VirtualKey.VK_F2, True)

        Return n
    End Function

    ''' <summary>
    ''' Get the key of the atomic node by path
    ''' eg: "node1,node2,node3"
    ''' eg: "node1\\node2,node3"
    ''' eg: "node1\node2,node3"
    ''' if no node is found, n = 0 and an empty string is returned.
    ''' if a node is not expanded, n is negative and the key of the expandable node is returned
    ''' Behaviors for timing issues are not implemented here
    ''' </summary>
    ''' <param name="treeView"></param>
    ''' <param name="pathList"></param>
    ''' <param name="delimiter"></param>
    ''' <param name="n"></param>
    ''' <returns></returns>
    Private Function KeyByPath(treeView As SAPTableTree.SAPTableTree, ByVal pathList As String, ByVal delimiter As String, ByRef n As Integer) As String
        If treeView Is Nothing OrElse pathList = "" Then Return ""
        ' start searching top nodes
        Dim pathSeparator As String = treeView.PathSeparator
        n = 0

        ' n counts the alternatives, starting at 1. For "A\B,A\C", a match on "A\C" leaves n = 2,
        ' and a hit on an unexpanded folder there gives n = -2.
        For Each path In pathList.Split(New Char() {CChar(delimiter)})
            n += 1
            ' path should be separated by \
            If Not path.EndsWith(pathSeparator) Then path += pathSeparator

            ' search all nodes with target path
            Dim allNodes As New Dictionary(Of String, SAPTableTree.ISAPTreeNode)
            build_all_nodes(treeView, allNodes, path)

            ' first pass: search each found node if it matches the final path
            For Each nd In allNodes.Values
                If check_final_node_path(path, nd) Then
                    Return nd.Key
                End If
            Next

            ' second pass: if a node was not generically found, search it as a folder and check if it's unopened and has children
            For Each nd In allNodes.Values
                ' A folder counts as openable only while it shows an expander, is not expanded and
                ' lies on the search path. Its Children collection is then probed, because it
                ' stays empty until the client loads the subtree.
                If nd.IsFolder AndAlso nd.ForceExpander AndAlso Not nd.Expanded AndAlso check_node_path(path, nd) Then
                    Dim found_child As Boolean = False
                    For Each ch As SAPTableTree.ISAPTreeNode In nd.Children
                        found_child = True
                        Exit For
                    Next
                    If Not found_child Then
                        ' not technically found but it's openable if we want
                        n = -n
                        Return nd.Key
                    End If
                End If
            Next

        Next

        ' not found
        n = 0
        Return ""

    End Function

    ''' <summary>
    ''' give SAP focus to the tree
    ''' </summary>
    ''' <returns>"X" = o.k., "" = can't find</returns>
    Public Function SetFocus(Optional treeNo As Integer = 1, Optional treeView As SAPTableTree.SAPTableTree = Nothing) As String
        If treeView Is Nothing Then treeView = guixt.getcontrol("tree", treeNo)
        If treeView Is Nothing Then Return ""
        ' Focus goes to the tree's first child window (GW_CHILD) rather than to the control's own
        ' handle. If there is no child window, "" is returned.
        Dim handle As IntPtr = ixrefen.guixt.GetWindow(CType(treeView.hWnd, IntPtr), ixrefen.guixt.GW_CHILD)
        If handle = Nothing Then Return ""
        guixt.SetFocus(handle)
        Return "X"
    End Function

    ''' <summary>
    ''' Build a flat list of all nodes, in a depth-first order, from a sub tree
    ''' If parentNode = Nothing, starts from the top-level nodes. 
    ''' Then recurses on folder child nodes
    ''' </summary>
    ''' <param name="treeView"></param>
    ''' <param name="allNodes"></param>
    ''' <param name="searchPath"></param>
    ''' <param name="parentNode"></param>
    Private Sub build_all_nodes(treeView As SAPTableTree.SAPTableTree, allNodes As Dictionary(Of String, SAPTableTree.ISAPTreeNode), ByVal Optional searchPath As String = "",
                                ByVal Optional parentNode As SAPTableTree.ISAPTreeNode = Nothing)
        ' Only the top-level call clears the dictionary. Recursive calls add to the same
        ' dictionary, and ContainsKey below keeps each key once.
        If parentNode Is Nothing Then
            ' do it first time only
            allNodes.Clear()
            ' build the flat list for the top-root nodes 
            For Each nd As SAPTableTree.ISAPTreeNode In treeView.Nodes
                If nd.NodeLevel = 0 AndAlso check_node_path(searchPath, nd) Then
                    If searchPath <> "" AndAlso check_final_node_path(searchPath, nd) Then
                        ' we just need to get the found node, nothing else
                        allNodes.Clear()
                        allNodes.Add(nd.Key, nd)
                        Return
                    End If
                    allNodes.Add(nd.Key, nd)
                    If nd.IsFolder Then
                        ' then recurse on the children (if folder)
                        build_all_nodes(treeView, allNodes, searchPath, nd)
                    End If
                End If
            Next
        Else
            ' first check children: add each child node to the list of all nodes, and recurse if needed
            For Each ch As SAPTableTree.ISAPTreeNode In parentNode.Children
                If check_node_path(searchPath, ch) AndAlso Not allNodes.ContainsKey(ch.Key) Then
                    If searchPath <> "" AndAlso check_final_node_path(searchPath, ch) Then
                        ' we found the node, we don't need to go further (as it's useless to show other nodes)
                        allNodes.Clear()
                        allNodes.Add(ch.Key, ch)
                        Return
                    End If
                    allNodes.Add(ch.Key, ch)
                    If ch.IsFolder Then
                        ' then recurse on the children (if folder)
                        build_all_nodes(treeView, allNodes, searchPath, ch)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' read Tree into guixt variable
    ''' named as path\path\key,f1,f2,f3
    ''' </summary>
    ''' <returns>string with the result in the DEFAULT encoding</returns>
    ''' <remarks></remarks>
    Public Function copytext(ByVal Optional textName As String = "", ByVal Optional delimiter As String = ",", ByVal Optional path As String = "",
                             ByVal Optional treeNo As Integer = 1, Optional treeView As SAPTableTree.SAPTableTree = Nothing, Optional colNames As String = "", Optional colTitles As String = "") As String
        If treeView Is Nothing Then treeView = guixt.getcontrol("tree", treeNo)
        If treeView Is Nothing Then Return ""
        Dim sb As New Text.StringBuilder

        ' "X" is matched case-insensitively. Name and title lines come before the node rows, in
        ' that order.
        If colNames.ToUpper = "X" Then
            Dim colNameElement As String = ""
            For Each col In treeView.Headers
                If colNameElement <> "" Then colNameElement += delimiter
                colNameElement += ixrefen.guixt.OCXUTF8(col.Name)
            Next
            If sb.Length > 0 Then sb.Append(vbNewLine)
            sb.Append(colNameElement)
        End If

        If colTitles.ToUpper = "X" Then
            Dim colTitleElement As String = ""
            For Each col In treeView.Headers
                If colTitleElement <> "" Then colTitleElement += delimiter
                colTitleElement += ixrefen.guixt.OCXUTF8(col.Heading)
            Next
            If sb.Length > 0 Then sb.Append(vbNewLine)
            sb.Append(colTitleElement)
        End If

        Dim n As Integer = 0
        Dim nodeKey As String = ""
        Dim node As SAPTableTree.ISAPTreeNode = Nothing
        Dim allNodes As New Dictionary(Of String, SAPTableTree.ISAPTreeNode)
        If path <> "" Then
            ' "#" is used as the delimiter, so a comma in path is not read as a list of
            ' alternatives.
            nodeKey = KeyByPath(treeView, path, "#", n)
            If n = 0 Then
                If textName <> "" Then guixt.SetText(textName, sb.ToString)
                Return sb.ToString
            End If
            node = treeView.Nodes(nodeKey)
            allNodes.Add(nodeKey, node)

            If node.IsFolder AndAlso node.ForceExpander Then
                Dim found_child As Boolean = False
                For Each ch As SAPTableTree.ISAPTreeNode In node.Children
                    found_child = True
                    Exit For
                Next

                ' The folder's children are not loaded yet. The code expands it and returns "", so
                ' the rows are read on a later call once the subtree exists.
                If Not found_child Then
                    guixt.Retry(True)
                    node.EnsureVisible()
                    treeView.ABAPSelNodeKey = node.Key
                    Enter(treeView, ixrefen.guixt.VirtualKey.VK_RIGHT, False, node.Key)
                    wait_for_subtree(treeView, node.Key)
                    Return ""
                End If
            End If

        End If

        build_all_nodes(treeView, allNodes, "", node)

        For Each nd In allNodes.Values
            ' Any unloaded folder under the path stops the export in the same way. Expansion
            ' happens one folder per call until nothing is left to load.
            If nd.IsFolder AndAlso nd.ForceExpander AndAlso (path = "" OrElse check_node_parent_path(path, nd)) Then
                Dim found_child As Boolean = False
                For Each ch As SAPTableTree.ISAPTreeNode In nd.Children
                    found_child = True
                    Exit For
                Next

                If Not found_child Then
                    guixt.Retry(True)
                    nd.EnsureVisible()
                    treeView.ABAPSelNodeKey = nd.Key
                    Enter(treeView, ixrefen.guixt.VirtualKey.VK_RIGHT, False, nd.Key)
                    wait_for_subtree(treeView, nd.Key)
                    Return ""
                End If
            End If
        Next

        For Each nd In allNodes.Values
            ' A root node given by path is also in the list, so this filter drops anything not
            ' under the path.
            If path <> "" AndAlso Not check_node_parent_path(path, nd) Then Continue For

            Dim nData As Object(,) = nd.Data
            If sb.Length > 0 Then sb.Append(vbNewLine)
            ' Each row is the key followed by every data column, as in "N1,A,B" for key N1 with
            ' columns A and B.
            sb.Append(nd.Key)
            Dim j = nData.Length
            For i = 1 To j
                sb.Append(delimiter + ixrefen.guixt.OCXUTF8(nData(i, 1)))
            Next
        Next

        If textName <> "" Then guixt.SetText(textName, sb.ToString)
        Return sb.ToString
    End Function


    Private Function check_node_path(searchPath As String, node As SAPTableTree.ISAPTreeNode) As Boolean
        Dim full_path As String = get_fullpath(node)
        ' This is a prefix test, so every ancestor on the search path passes as well as the
        ' target. For "A\B\C\", node "A\" passes and "A\X\" does not. An empty search path accepts
        ' every node.
        If searchPath = "" OrElse searchPath.StartsWith(full_path) Then
            Return True
        End If
        Return False
    End Function

    Private Function check_node_parent_path(parentPath As String, node As SAPTableTree.ISAPTreeNode) As Boolean
        Dim full_path As String = get_fullpath(node)
        ' This keeps the node itself and everything below the given path.
        Return full_path.StartsWith(parentPath)
    End Function


    Public Function get_fullpath(node As SAPTableTree.ISAPTreeNode) As String
        ' A FullPath that does not start with "\" is used as is. Otherwise the path is rebuilt
        ' from the ancestors' texts, taking the last non-empty data column among the first ten.
        ' For a level-1 node whose column reads "Orders" under parent "Root\", the result is
        ' "Root\Orders\".
        If Not node.FullPath.StartsWith("\") Then Return ixrefen.guixt.OCXUTF8(node.FullPath)
        Dim fld As String = ""
        Dim l = node.Data.Length
        If l > 10 Then l = 10
        If l > 0 Then
            fld = ixrefen.guixt.OCXUTF8(node.Data(l, 1))
            Do While fld = "" AndAlso l > 1
                l -= 1
                fld = ixrefen.guixt.OCXUTF8(node.Data(l, 1))
            Loop
        Else
            ' A node with no data columns is named by its key in the path.
            fld = node.Key
        End If
        If node.level = 0 Then
            Return fld & "\"
        Else
            Return get_fullpath(CType(node.Parent, SAPTableTree.ISAPTreeNode)) & fld & "\"
        End If
    End Function

    ''' <summary>
    ''' read Tree headers
    ''' 
    ''' </summary>
    ''' <returns>string with the result in the DEFAULT encoding</returns>
    ''' <remarks></remarks>
    Public Function Header(ByVal Optional delimiter As String = ",", ByVal Optional treeNo As Integer = 1, Optional treeView As SAPTableTree.SAPTableTree = Nothing) As String
        If treeView Is Nothing Then treeView = guixt.getcontrol("tree", treeNo)
        If treeView Is Nothing Then Return ""
        Dim s As String = ""
        For Each col In treeView.Headers

            If s <> "" Then s += delimiter

            ' Each column is written as name|width|heading, for example "COL1|20|Amount", and
            ' columns are joined by delimiter.
            s &= ixrefen.guixt.OCXUTF8(col.Name) & "|" & col.WidthInChar & "|" & ixrefen.guixt.OCXUTF8(col.Heading)

        Next

        Return s
    End Function

    ''' <summary>
    ''' check if node path is final
    ''' </summary>
    ''' <returns>True if the node's full path equals the search path (or no search path is given)</returns>
    Private Function check_final_node_path(searchPath As String, node As SAPTableTree.ISAPTreeNode) As Boolean
        Dim full_path As String = get_fullpath(node)
        ' Only an exact full-path match counts as final, unless no search path is given.
        If searchPath = "" OrElse searchPath = full_path Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Key like f4, f7, press tab, space, etc
    ''' </summary>
    ''' <param name="treeView"></param>
    ''' <param name="keyCode"></param>
    ''' <param name="modeSend"></param>
    ''' <returns></returns>
    Public Function Enter(treeView As SAPTableTree.SAPTableTree, ByVal Optional keyCode As UInt32 = ixrefen.guixt.VirtualKey.VK_ENTER, ByVal Optional modeSend As Boolean = True, Optional nodeKey As String = "") As String
        If treeView Is Nothing Then Return ""
        Dim handle As IntPtr = ixrefen.guixt.GetWindow(CType(treeView.hWnd, IntPtr), ixrefen.guixt.GW_CHILD)
        If handle = Nothing Then Return ""
        guixt.Enter(handle, keyCode, modeSend)
        ' give SAP GUI time to build the child subtree
        guixt.DoEvents()

        If nodeKey <> "" Then

            ' wait for the expander...wait enough!
            For count = 20 To 1 Step -1
                Dim NodeObject As SAPTableTree.ISAPTreeNode = treeView.Nodes(nodeKey)
                If Not NodeObject.ForceExpander Then count = 0
                For Each nd As SAPTableTree.ISAPTreeNode In NodeObject.Children
                    count = 0
                    Exit For
                Next
                If count > 0 Then
                    ' give SAP GUI time to build the child subtree
                    guixt.DoEvents()
                End If
            Next

        End If

        Return "X"
    End Function

    ''' <summary>
    ''' press the expand key and then wait that it's loaded, but maybe with nothing!
    ''' </summary>
    ''' <param name="treeView"></param>
    ''' <param name="nodeKey"></param>
    ''' <returns></returns>
    Public Function wait_for_subtree(treeView As SAPTableTree.SAPTableTree, nodeKey As String) As Boolean
        ' At most two more expand keys are sent, in send mode. The result is always True, whether
        ' or not children appeared.
        For count = 1 To 2

            Dim NodeObject As SAPTableTree.ISAPTreeNode = treeView.Nodes(nodeKey)
            If Not NodeObject.ForceExpander Then Return True
            For Each nd As SAPTableTree.ISAPTreeNode In NodeObject.Children
                Return True
            Next
            Enter(treeView, ixrefen.guixt.VirtualKey.VK_RIGHT, True, nodeKey)

        Next
        Return True
    End Function

End Class
