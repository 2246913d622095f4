' Stand-in for the SAP GUI table tree control (SAPTableTree) as GuiXT hosts it: nodes with keys,
' data columns, levels and paths, folders whose children load on expand, selection, headers. Keys
' go to the child window of the tree's window: arrow right expands the selected node, F2 chooses it.
Namespace StandIn

    Public Class TreeNodeStandIn
        Implements SAPTableTree.ISAPTreeNode

        Private ReadOnly tree As TreeStandIn
        Private ReadOnly texts As New List(Of String)
        Friend ReadOnly parentNode As TreeNodeStandIn
        Friend ReadOnly loadedChildren As New List(Of TreeNodeStandIn)
        ''' <summary>Children the control has not fetched yet (the folder was never expanded).</summary>
        Friend ReadOnly pendingChildren As New List(Of TreeNodeStandIn)
        Private ReadOnly folder As Boolean
        Private ReadOnly nodeType As Integer
        Private isExpanded As Boolean

        Friend Sub New(tree As TreeStandIn, parent As TreeNodeStandIn, d As IDictionary(Of String, Object))
            Me.tree = tree : parentNode = parent
            Key = ControlModel.Str(d, "key")
            texts.AddRange(ControlModel.Items(If(d.ContainsKey("texts"), d("texts"), Nothing)).Select(AddressOf ControlModel.Str))
            nodeType = ControlModel.Int(d, "type", 0)
            Dim lazy = ControlModel.Bool(d, "lazy", False)
            For Each c In ControlModel.Items(If(d.ContainsKey("children"), d("children"), Nothing))
                Dim n As New TreeNodeStandIn(tree, Me, ControlModel.Obj(c))
                If lazy Then pendingChildren.Add(n) Else loadedChildren.Add(n)
            Next
            folder = ControlModel.Bool(d, "folder", lazy OrElse loadedChildren.Count > 0)
            isExpanded = Not lazy AndAlso ControlModel.Bool(d, "expanded", False)
        End Sub

        Public ReadOnly Property Key As String Implements SAPTableTree.ISAPTreeNode.Key

        Public ReadOnly Property [Type] As Integer Implements SAPTableTree.ISAPTreeNode.Type
            Get
                Return nodeType
            End Get
        End Property

        ''' <summary>The data columns as a 1-based array (column, 1).</summary>
        Public ReadOnly Property Data As Object(,) Implements SAPTableTree.ISAPTreeNode.Data
            Get
                Dim a = DirectCast(Array.CreateInstance(GetType(Object), {texts.Count, 1}, {1, 1}), Object(,))
                For i = 1 To texts.Count
                    a(i, 1) = texts(i - 1)
                Next
                Return a
            End Get
        End Property

        ''' <summary>The first data column of each node from the top, each followed by the path separator.</summary>
        Public ReadOnly Property FullPath As String Implements SAPTableTree.ISAPTreeNode.FullPath
            Get
                Return If(parentNode Is Nothing, "", parentNode.FullPath) & If(texts.Count > 0, texts(0), "") & tree.PathSeparator
            End Get
        End Property

        Public ReadOnly Property Parent As SAPTableTree.ISAPTreeNode Implements SAPTableTree.ISAPTreeNode.Parent
            Get
                Return parentNode
            End Get
        End Property

        Public ReadOnly Property Children As SAPTableTree.ISAPTreeNodes Implements SAPTableTree.ISAPTreeNode.Children
            Get
                Return New TreeNodes(loadedChildren)
            End Get
        End Property

        Public ReadOnly Property IsFolder As Boolean Implements SAPTableTree.ISAPTreeNode.IsFolder
            Get
                Return folder
            End Get
        End Property

        ''' <summary>True while the folder's children were never fetched.</summary>
        Public ReadOnly Property ForceExpander As Boolean Implements SAPTableTree.ISAPTreeNode.ForceExpander
            Get
                Return pendingChildren.Count > 0
            End Get
        End Property

        Public ReadOnly Property Expanded As Boolean Implements SAPTableTree.ISAPTreeNode.Expanded
            Get
                Return isExpanded
            End Get
        End Property

        Public ReadOnly Property NodeLevel As Integer Implements SAPTableTree.ISAPTreeNode.NodeLevel, SAPTableTree.ISAPTreeNode.Level
            Get
                Return If(parentNode Is Nothing, 0, parentNode.NodeLevel + 1)
            End Get
        End Property

        ''' <summary>Expands every folder above the node.</summary>
        Public Sub EnsureVisible() Implements SAPTableTree.ISAPTreeNode.EnsureVisible
            If parentNode Is Nothing Then Return
            parentNode.Expand()
            parentNode.EnsureVisible()
        End Sub

        ''' <summary>Expands the folder, fetching its children the first time.</summary>
        Friend Sub Expand()
            If Not folder Then Return
            loadedChildren.AddRange(pendingChildren)
            pendingChildren.Clear()
            isExpanded = True
        End Sub

        ''' <summary>This node and its fetched descendants, depth first.</summary>
        Friend Iterator Function Flatten() As IEnumerable(Of TreeNodeStandIn)
            Yield Me
            For Each c In loadedChildren
                For Each n In c.Flatten()
                    Yield n
                Next
            Next
        End Function
    End Class

    Public Class TreeNodes
        Implements SAPTableTree.ISAPTreeNodes

        Private ReadOnly nodes As List(Of TreeNodeStandIn)

        Friend Sub New(nodes As IEnumerable(Of TreeNodeStandIn))
            Me.nodes = nodes.ToList()
        End Sub

        Default Public ReadOnly Property Item(key As String) As SAPTableTree.ISAPTreeNode Implements SAPTableTree.ISAPTreeNodes.Item
            Get
                Dim n = nodes.FirstOrDefault(Function(x) x.Key = key)
                If n Is Nothing Then Throw New ArgumentException("no node " & key)
                Return n
            End Get
        End Property

        Public Function GetEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return nodes.GetEnumerator()
        End Function
    End Class

    Public Class TreeHeader
        Implements SAPTableTree.ISAPTreeHeader
        Public Property Name As String Implements SAPTableTree.ISAPTreeHeader.Name
        Public Property Heading As String Implements SAPTableTree.ISAPTreeHeader.Heading
        Public Property WidthInChar As Integer Implements SAPTableTree.ISAPTreeHeader.WidthInChar
    End Class

    Public Class TreeStandIn
        Inherits HostedControl
        Implements SAPTableTree.SAPTableTree

        Public ReadOnly Roots As New List(Of TreeNodeStandIn)
        Public ReadOnly HeaderList As New List(Of TreeHeader)
        Private selectedNode As TreeNodeStandIn

        Public Sub New(d As IDictionary(Of String, Object))
            PathSeparator = ControlModel.Str(d, "pathSeparator", "\")
            For Each h In ControlModel.Items(If(d.ContainsKey("headers"), d("headers"), Nothing))
                Dim j = ControlModel.Obj(h)
                HeaderList.Add(New TreeHeader With {.Name = ControlModel.Str(j, "name"), .Heading = ControlModel.Str(j, "heading"), .WidthInChar = ControlModel.Int(j, "width", 20)})
            Next
            For Each n In ControlModel.Items(If(d.ContainsKey("nodes"), d("nodes"), Nothing))
                Roots.Add(New TreeNodeStandIn(Me, Nothing, ControlModel.Obj(n)))
            Next
        End Sub

        Protected Overrides ReadOnly Property WindowClass As String = "SAPTableTreeContainer"

        ''' <summary>Keys are taken by the child window of the tree's window.</summary>
        Friend Overrides Sub CreateWindow(parent As Win, visible As Boolean)
            MyBase.CreateWindow(parent, visible)
            Windows.Create("SAPTableTree", "", Window, Me).Handler = AddressOf Handle
        End Sub

        Private Function AllNodes() As IEnumerable(Of TreeNodeStandIn)
            Return Roots.SelectMany(Function(r) r.Flatten())
        End Function

        Public ReadOnly Property PathSeparator As String Implements SAPTableTree.SAPTableTree.PathSeparator

        ''' <summary>Every fetched node, depth first.</summary>
        Public ReadOnly Property Nodes As SAPTableTree.ISAPTreeNodes Implements SAPTableTree.SAPTableTree.Nodes
            Get
                Return New TreeNodes(AllNodes())
            End Get
        End Property

        Public ReadOnly Property Headers As IEnumerable(Of SAPTableTree.ISAPTreeHeader) Implements SAPTableTree.SAPTableTree.Headers
            Get
                Return HeaderList
            End Get
        End Property

        Public ReadOnly Property TopNodeKey As String Implements SAPTableTree.SAPTableTree.TopNodeKey
            Get
                Return If(Roots.Count = 0, "", Roots(0).Key)
            End Get
        End Property

        Public ReadOnly Property SelectedItem As SAPTableTree.ISAPTreeNode Implements SAPTableTree.SAPTableTree.SelectedItem
            Get
                Return selectedNode
            End Get
        End Property

        Public ReadOnly Property hWnd As Integer Implements SAPTableTree.SAPTableTree.hWnd
            Get
                Return Window.Handle
            End Get
        End Property

        Public Function IsKey(key As String) As Boolean Implements SAPTableTree.SAPTableTree.IsKey
            Return AllNodes().Any(Function(n) n.Key = key)
        End Function

        ''' <summary>Selects the fetched node with this key.</summary>
        Public Property ABAPSelNodeKey As String Implements SAPTableTree.SAPTableTree.ABAPSelNodeKey
            Get
                Return If(selectedNode Is Nothing, "", selectedNode.Key)
            End Get
            Set(value As String)
                selectedNode = DirectCast(Nodes(value), TreeNodeStandIn)
            End Set
        End Property

        Protected Overrides Sub OnKey(key As Integer)
            If selectedNode Is Nothing Then Return
            Select Case key
                Case System.Windows.Forms.Keys.Right
                    selectedNode.Expand()
                    Raise("Expand " & selectedNode.Key)
                Case System.Windows.Forms.Keys.F2
                    Raise("DoubleClick " & selectedNode.Key)
            End Select
        End Sub
    End Class
End Namespace
