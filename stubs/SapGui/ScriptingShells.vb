' Stand-in for the SAP GUI Scripting shells and table control (SAPFEWSELib.GuiGridView, GuiTree,
' GuiTextedit, GuiToolbarControl, GuiTableControl) over the elements of the screen model.
Imports StandIn
Namespace SAPFEWSELib

    Public Class GuiGridView
        Inherits GuiShell
        Friend ReadOnly ColumnIds As New List(Of String)
        Friend ReadOnly ColumnJson As New List(Of IDictionary(Of String, Object))
        Friend ReadOnly Rows As New List(Of String())
        Private first As Integer
        ''' <summary>Rows up to this one have been on screen; only they are fetched from the server.</summary>
        Private loadedUpTo As Integer
        ''' <summary>
        ''' VisibleRowCount is settable here, with a fixed default of 10 that also decides how many
        ''' rows Init marks as loaded; in SAP GUI Scripting a grid's VisibleRowCount is read-only
        ''' and follows the control's size on screen.
        ''' </summary>
        Public Property VisibleRowCount As Integer = 10
        Public Property CurrentCellRow As Integer = -1
        Public Property CurrentCellColumn As String = ""

        Friend Sub Init()
            loadedUpTo = Math.Min(VisibleRowCount, Rows.Count)
        End Sub

        Public ReadOnly Property RowCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Property FirstVisibleRow As Integer
            Get
                Return first
            End Get
            Set(value As Integer)
                first = Math.Max(0, Math.Min(value, Math.Max(0, Rows.Count - 1)))
                loadedUpTo = Math.Max(loadedUpTo, Math.Min(first + VisibleRowCount, Rows.Count))
            End Set
        End Property

        Private Function Col(column As String) As Integer
            Dim c = ColumnIds.FindIndex(Function(x) x = column)
            If c < 0 Then Throw New Runtime.InteropServices.COMException("Invalid column name " & column)
            Return c
        End Function

        Private Sub CheckRow(row As Integer)
            If row < 0 OrElse row >= loadedUpTo Then Throw New Runtime.InteropServices.COMException("Invalid row index " & row)
        End Sub

        Public Function GetCellValue(row As Integer, column As String) As String
            Dim c = Col(column)
            CheckRow(row)
            Return Rows(row)(c)
        End Function

        Public Sub ModifyCell(row As Integer, column As String, value As String)
            Dim c = Col(column)
            CheckRow(row)
            If Not ControlModel.Bool(ColumnJson(c), "changeable", False) Then Throw New Runtime.InteropServices.COMException("Cell " & column & " is not changeable")
            Rows(row)(c) = value
        End Sub

        Private Sub CurrentCellAction(kind As String)
            Dim c = Col(CurrentCellColumn)
            CheckRow(CurrentCellRow)
            Dim a = ScreenModel.Part(ColumnJson(c), kind)
            OwnerSession.RunAction(If(a, If(kind = "doubleclick", Action, Nothing)), Rows(CurrentCellRow)(c))
        End Sub

        Public Sub ClickCurrentCell()
            CurrentCellAction("click")
        End Sub

        Public Sub DoubleClickCurrentCell()
            CurrentCellAction("doubleclick")
        End Sub
    End Class

    Public Class GuiTree
        Inherits GuiShell
        Friend TreeType As Integer
        Friend ReadOnly ColumnNameList As New List(Of String)
        Friend ReadOnly Roots As New List(Of TreeNode)
        Public Property SelectedNode As String = ""

        Friend Class TreeNode
            Public Key As String
            Public Json As IDictionary(Of String, Object)
            Public Path As String
            Public Expanded As Boolean
            Public ReadOnly Children As New List(Of TreeNode)
        End Class

        Friend Sub AddNodes(list As List(Of TreeNode), nodes As Object, path As String)
            Dim i = 0
            For Each n In ControlModel.Items(nodes)
                Dim j = ControlModel.Obj(n)
                i += 1
                Dim node As New TreeNode With {.Key = ControlModel.Str(j, "key"), .Json = j, .Path = path & i, .Expanded = ControlModel.Bool(j, "expanded", False)}
                list.Add(node)
                AddNodes(node.Children, ScreenModel.Many(j, "children"), node.Path & "\")
            Next
        End Sub

        Private Function Node(key As String) As TreeNode
            Dim found = Find(Roots, key)
            If found Is Nothing Then Throw New Runtime.InteropServices.COMException("Node " & key & " not found")
            Return found
        End Function

        Private Shared Function Find(list As List(Of TreeNode), key As String) As TreeNode
            For Each n In list
                If n.Key = key Then Return n
                Dim c = Find(n.Children, key)
                If c IsNot Nothing Then Return c
            Next
            Return Nothing
        End Function

        Public Function GetTreeType() As Integer
            Return TreeType
        End Function

        Public Function GetNodesCol() As GuiCollection
            Return New GuiCollection(Roots.Select(Function(n) n.Key))
        End Function

        ''' <summary>The keys of the children; Nothing for a node without any, or a lazy folder not yet expanded.</summary>
        Public Function GetSubNodesCol(nodeKey As String) As GuiCollection
            Dim n = Node(nodeKey)
            If n.Children.Count = 0 OrElse (ControlModel.Bool(n.Json, "lazy", False) AndAlso Not n.Expanded) Then Return Nothing
            Return New GuiCollection(n.Children.Select(Function(c) c.Key))
        End Function

        Public Function GetNodePathByKey(nodeKey As String) As String
            Return Node(nodeKey).Path
        End Function

        Public Function GetNodeTextByKey(nodeKey As String) As String
            Return ControlModel.Str(Node(nodeKey).Json, "text")
        End Function

        Public Function GetItemText(nodeKey As String, itemName As String) As String
            Dim items = ScreenModel.Part(Node(nodeKey).Json, "items")
            If items Is Nothing OrElse Not items.ContainsKey(itemName) Then Throw New Runtime.InteropServices.COMException("Item " & itemName & " not found")
            Return ControlModel.Str(items(itemName))
        End Function

        Public Function GetColumnNames() As GuiCollection
            Return New GuiCollection(ColumnNameList)
        End Function

        Public Function IsFolder(nodeKey As String) As Boolean
            Dim n = Node(nodeKey)
            Return n.Children.Count > 0 OrElse ControlModel.Bool(n.Json, "folder", False)
        End Function

        Public Function IsFolderExpanded(nodeKey As String) As Boolean
            Return Node(nodeKey).Expanded
        End Function

        Public Sub ExpandNode(nodeKey As String)
            Node(nodeKey).Expanded = True
        End Sub

        Public Sub SelectNode(nodeKey As String)
            Node(nodeKey)
            SelectedNode = nodeKey
        End Sub

        Public Sub DoubleClickNode(nodeKey As String)
            Dim n = Node(nodeKey)
            OwnerSession.RunAction(If(ScreenModel.Part(n.Json, "action"), Action), nodeKey)
        End Sub

        Public Sub DoubleClickItem(nodeKey As String, itemName As String)
            GetItemText(nodeKey, itemName)
            DoubleClickNode(nodeKey)
        End Sub
    End Class

    Public Class GuiTextedit
        Inherits GuiShell

        Public Overrides Property Text As String
            Get
                Return textValue
            End Get
            Set(value As String)
                If Not Changeable Then Throw New Runtime.InteropServices.COMException("The text edit is read-only.")
                textValue = value
            End Set
        End Property
    End Class

    Public Class GuiToolbarControl
        Inherits GuiShell
        Friend ReadOnly Buttons As New List(Of IDictionary(Of String, Object))
        ''' <summary>The menu opened by PressContextButton, until an entry is chosen.</summary>
        Private openMenu As IEnumerable(Of Object)

        Public ReadOnly Property ButtonCount As Integer
            Get
                Return Buttons.Count
            End Get
        End Property

        Public Function GetButtonId(index As Integer) As String
            Return ControlModel.Str(Buttons(index), "id")
        End Function

        Public Function GetButtonType(index As Integer) As String
            Return ControlModel.Str(Buttons(index), "type", "Button")
        End Function

        Public Function GetButtonEnabled(index As Integer) As Boolean
            Return ControlModel.Bool(Buttons(index), "enabled", True)
        End Function

        Private Function Button(id As String) As IDictionary(Of String, Object)
            Dim b = Buttons.FirstOrDefault(Function(x) ControlModel.Str(x, "id") = id AndAlso ControlModel.Bool(x, "enabled", True))
            If b Is Nothing Then Throw New Runtime.InteropServices.COMException("Button " & id & " not found")
            Return b
        End Function

        Private Sub Run(item As IDictionary(Of String, Object), id As String)
            OwnerSession.RunAction(ScreenModel.Part(item, "action"), id)
        End Sub

        Public Sub PressButton(id As String)
            Run(Button(id), id)
        End Sub

        Public Sub PressContextButton(id As String)
            openMenu = ScreenModel.Many(Button(id), "menu")
        End Sub

        Public Sub SelectContextMenuItem(id As String)
            Dim item = If(openMenu, {}).Select(Function(x) ControlModel.Obj(x)).FirstOrDefault(Function(x) ControlModel.Str(x, "id") = id)
            If item Is Nothing Then Throw New Runtime.InteropServices.COMException("Menu item " & id & " not found")
            openMenu = Nothing
            Run(item, id)
        End Sub

        Public Sub SelectMenuItem(id As String)
            SelectContextMenuItem(id)
        End Sub
    End Class

    Public Class GuiScrollbar
        Private ReadOnly table As GuiTableControl

        Friend Sub New(table As GuiTableControl)
            Me.table = table
        End Sub

        Public Property Position As Integer
            Get
                Return table.FirstRow
            End Get
            Set(value As Integer)
                ' Scrolling here only moves FirstRow, without a server round trip, so references
                ' to the table and its cells stay usable; in SAP GUI a new Position sends the
                ' screen to the server, and a script has to fetch the table again by its id before
                ' reading cells.
                table.FirstRow = Math.Max(0, Math.Min(value, Maximum))
            End Set
        End Property

        Public ReadOnly Property Maximum As Integer
            Get
                Return Math.Max(0, table.CellRows.Count - 1)
            End Get
        End Property

        Public ReadOnly Property PageSize As Integer
            Get
                Return table.VisibleRowCount
            End Get
        End Property
    End Class

    Public Class GuiTableRow
        Private ReadOnly table As GuiTableControl
        Private ReadOnly row As Integer

        Friend Sub New(table As GuiTableControl, row As Integer)
            Me.table = table
            Me.row = row
        End Sub

        Public Property Selected As Boolean
            Get
                Return table.SelectedRows.Contains(row)
            End Get
            Set(value As Boolean)
                If value Then table.SelectedRows.Add(row) Else table.SelectedRows.Remove(row)
            End Set
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return table.CellRows(row).Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As GuiVComponent
            Get
                Return table.CellRows(row)(index)
            End Get
        End Property
    End Class

    ''' <summary>A table control: rows of cells (one element per column); only the rows of the visible
    ''' page are reachable, GetCell counts from the first visible row.</summary>
    Public Class GuiTableControl
        Inherits GuiVContainer
        Friend ReadOnly CellRows As New List(Of List(Of GuiVComponent))
        Friend ReadOnly ColumnList As New List(Of GuiComponent)
        Friend ReadOnly SelectedRows As New HashSet(Of Integer)
        Friend FirstRow As Integer
        ''' <summary>
        ''' Settable here, with a fixed default of 10; in SAP GUI Scripting a table control's
        ''' VisibleRowCount is read-only and set by the screen layout.
        ''' </summary>
        Public Property VisibleRowCount As Integer = 10

        Public ReadOnly Property RowCount As Integer
            Get
                Return CellRows.Count
            End Get
        End Property

        Public ReadOnly Property VerticalScrollbar As GuiScrollbar
            Get
                Return New GuiScrollbar(Me)
            End Get
        End Property

        Public ReadOnly Property Columns As GuiComponentCollection
            Get
                Return New GuiComponentCollection(ColumnList)
            End Get
        End Property

        Private Function Visible(row As Integer) As Boolean
            Return row >= FirstRow AndAlso row < FirstRow + VisibleRowCount AndAlso row < CellRows.Count
        End Function

        Public Function GetCell(row As Integer, column As Integer) As GuiVComponent
            If Not Visible(FirstRow + row) OrElse column < 0 OrElse column >= ColumnList.Count Then Throw New Runtime.InteropServices.COMException("Cell " & row & "," & column & " is not on the visible page")
            Return CellRows(FirstRow + row)(column)
        End Function

        Public Function GetAbsoluteRow(row As Integer) As GuiTableRow
            If Not Visible(row) Then Throw New Runtime.InteropServices.COMException("Row " & row & " is not on the visible page")
            Return New GuiTableRow(Me, row)
        End Function

        ''' <summary>The cells of the visible page, with ids "ctxtNAME[col,row]" as on the screen.</summary>
        Public Overrides ReadOnly Property Children As GuiComponentCollection
            Get
                Dim cells As New List(Of GuiComponent)
                For r = FirstRow To Math.Min(FirstRow + VisibleRowCount, CellRows.Count) - 1
                    For c = 0 To CellRows(r).Count - 1
                        Dim cell = CellRows(r)(c)
                        cell.IdPart = ScreenModel.IdPrefix(cell.Type) & cell.Name & "[" & c & "," & (r - FirstRow) & "]"
                        cells.Add(cell)
                    Next
                Next
                Return New GuiComponentCollection(cells)
            End Get
        End Property
    End Class

End Namespace
