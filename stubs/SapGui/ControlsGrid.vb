' Stand-in for the SAP GUI ALV grid control (GRIDVIEWLib.GridView) as GuiXT hosts it: columns,
' rows that load when scrolled to, current cell, selections, title, toolbar buttons with menus.
' Its window (class "SAPALVGrid" below a container) takes typed text, Enter and F2.
Namespace StandIn

    Public Class GridColumn
        Public Id As String
        Public Title As String
        Public Tooltip As String
        Public DataType As String
        Public Width As Integer
        Public Style As Integer
        Public Visible As Boolean = True
    End Class

    Public Class ToolbarButton
        Public Id As String
        Public Text As String
        Public Tooltip As String
        Public Icon As String
        ''' <summary>Button, ButtonAndMenu, Menu, Separator, Group or Checkbox.</summary>
        Public Type As String
        Public Checked As Boolean
        Public Menu As List(Of MenuItem)

        Friend Shared Function List(v As Object) As List(Of ToolbarButton)
            Return ControlModel.Items(v).Select(Function(o)
                                                    Dim d = ControlModel.Obj(o)
                                                    Return New ToolbarButton With {.Id = ControlModel.Str(d, "id"), .Text = ControlModel.Str(d, "text"),
                                                        .Tooltip = ControlModel.Str(d, "tooltip"), .Icon = ControlModel.Str(d, "icon"), .Type = ControlModel.Str(d, "type", "Button"),
                                                        .Checked = ControlModel.Bool(d, "checked", False), .Menu = MenuItem.List(If(d.ContainsKey("menu"), d("menu"), Nothing))}
                                                End Function).ToList()
        End Function
    End Class

    Public Class GridStandIn
        Inherits HostedControl
        Implements GRIDVIEWLib.GridView

        ''' <summary>Type codes of toolbar buttons by position.</summary>
        Private Shared ReadOnly buttonTypes As String() = {"Button", "ButtonAndMenu", "Menu", "Separator", "Group", "Checkbox"}

        ''' <summary>Columns in display order.</summary>
        Public ReadOnly Columns As New List(Of GridColumn)
        ''' <summary>Cell texts by column id, one dictionary a row.</summary>
        Public ReadOnly Rows As New List(Of Dictionary(Of String, String))
        ''' <summary>Rows (from 1) the control has fetched; the others read as empty until scrolled to.</summary>
        Public ReadOnly LoadedRows As New HashSet(Of Integer)
        ''' <summary>Rows fetched per scroll position.</summary>
        Public VisibleRows As Integer
        Public ReadOnly Buttons As List(Of ToolbarButton)
        Public ReadOnly SelectedColumns As New List(Of String)
        Private ReadOnly selected As New SortedSet(Of Integer)
        Private curRow As Integer = -1, curCol As Integer = -1, editing As Boolean, firstVisible As Integer

        Public Sub New(d As IDictionary(Of String, Object))
            Title = ControlModel.Str(d, "title")
            For Each o In ControlModel.Items(If(d.ContainsKey("columns"), d("columns"), Nothing))
                Dim c = ControlModel.Obj(o)
                Columns.Add(New GridColumn With {.Id = ControlModel.Str(c, "id").ToUpperInvariant, .Title = ControlModel.Str(c, "title"), .Tooltip = ControlModel.Str(c, "tooltip"),
                            .DataType = ControlModel.Str(c, "type", "CHAR"), .Width = ControlModel.Int(c, "width", 10), .Style = ControlModel.Int(c, "style", 0)})
            Next
            For Each o In ControlModel.Items(If(d.ContainsKey("rows"), d("rows"), Nothing))
                Dim cells = ControlModel.Items(o).ToList()
                Dim r As New Dictionary(Of String, String)
                For i = 0 To Columns.Count - 1
                    r(Columns(i).Id) = If(i < cells.Count, ControlModel.Str(cells(i)), "")
                Next
                Rows.Add(r)
            Next
            Buttons = ToolbarButton.List(If(d.ContainsKey("toolbar"), d("toolbar"), Nothing))
            VisibleRows = ControlModel.Int(d, "visibleRows", Math.Max(Rows.Count, 1))
            FirstVisibleRow = 0
        End Sub

        Protected Overrides ReadOnly Property WindowClass As String = "SAPALVGridContainer"

        ''' <summary>The control window is a container; the grid proper is its child of class "SAPALVGrid".</summary>
        Friend Overrides Sub CreateWindow(parent As Win, visible As Boolean)
            MyBase.CreateWindow(parent, visible)
            Windows.Create("SAPALVGrid", "", Window, Me).Handler = AddressOf Handle
        End Sub

        Public Property Title As String Implements GRIDVIEWLib.GridView.Title
        Public Property TitleMultiLine As Boolean Implements GRIDVIEWLib.GridView.TitleMultiLine
        Public Property TitleSize As Integer = 2 Implements GRIDVIEWLib.GridView.TitleSize

        Private Function Col(pos As Integer) As GridColumn
            If pos < 1 OrElse pos > Columns.Count Then Throw New ArgumentOutOfRangeException("column", pos, "no column at this position")
            Return Columns(pos - 1)
        End Function

        Private Function ColById(colId As String) As GridColumn
            Dim p = GetColPosFromID(colId)
            If p < 1 Then Throw New ArgumentException("no column " & colId)
            Return Columns(p - 1)
        End Function

        Private Function ColPos(colId As String) As Integer
            Return Columns.IndexOf(ColById(colId)) + 1
        End Function

        Private Function Row(r As Integer) As Dictionary(Of String, String)
            If r < 1 OrElse r > Rows.Count Then Throw New ArgumentOutOfRangeException("row", r, "no row at this position")
            Return Rows(r - 1)
        End Function

        Public Function GetColCount() As Integer Implements GRIDVIEWLib.GridView.GetColCount
            Return Columns.Count
        End Function

        Public Function GetRowCount() As Integer Implements GRIDVIEWLib.GridView.GetRowCount
            Return Rows.Count
        End Function

        Public Function GetColIDFromPos(pos As Integer) As String Implements GRIDVIEWLib.GridView.GetColIDFromPos
            If pos < 1 OrElse pos > Columns.Count Then Return ""
            Return Columns(pos - 1).Id
        End Function

        Public Function GetColPosFromID(colId As String) As Integer Implements GRIDVIEWLib.GridView.GetColPosFromID
            Return Columns.FindIndex(Function(c) c.Id = colId) + 1
        End Function

        Public Function GetColText(pos As Integer) As String Implements GRIDVIEWLib.GridView.GetColText
            Return Col(pos).Title
        End Function

        Public Function GetColDataType(colId As String) As String Implements GRIDVIEWLib.GridView.GetColDataType
            Return ColById(colId).DataType
        End Function

        Public Function GetColWidth(pos As Integer) As Integer Implements GRIDVIEWLib.GridView.GetColWidth
            Return Col(pos).Width
        End Function

        Public Function GetColStyle(colId As String) As Integer Implements GRIDVIEWLib.GridView.GetColStyle
            Return ColById(colId).Style
        End Function

        Public Function GetColType(pos As Integer) As String Implements GRIDVIEWLib.GridView.GetColType
            Return Col(pos).DataType
        End Function

        Public Sub SetColWidth(pos As Integer, width As Integer) Implements GRIDVIEWLib.GridView.SetColWidth
            Col(pos).Width = width
        End Sub

        Public Sub SetColInfo(pos As Integer, colId As String, title As String, width As Integer, visible As Boolean, style As Integer, type As String, tooltip As String, newPos As Integer, flags As Integer) Implements GRIDVIEWLib.GridView.SetColInfo
            Dim c = ColById(colId)
            c.Title = title : c.Width = width : c.Visible = visible : c.Style = style : c.DataType = type : c.Tooltip = tooltip
            If newPos >= 1 AndAlso newPos <= Columns.Count Then
                Columns.Remove(c)
                Columns.Insert(newPos - 1, c)
            End If
        End Sub

        ''' <summary>Column ids in display order; set from any collection of ids, the ones not named keep their order behind.</summary>
        Public Property ColumnOrder As Object Implements GRIDVIEWLib.GridView.ColumnOrder
            Get
                Return Columns.Select(Function(c) c.Id).ToList()
            End Get
            Set(value As Object)
                Dim order As New List(Of GridColumn)
                For Each id In DirectCast(value, Collections.IEnumerable)
                    Dim c = ColById(CStr(id))
                    If Not order.Contains(c) Then order.Add(c)
                Next
                order.AddRange(Columns.Where(Function(c) Not order.Contains(c)).ToList())
                Columns.Clear()
                Columns.AddRange(order)
            End Set
        End Property

        Public Function GetCellText(r As Integer, c As Integer) As String Implements GRIDVIEWLib.GridView.GetCellText
            Dim cells = Row(r)
            Dim id = Col(c).Id
            If Not LoadedRows.Contains(r) Then Return ""
            Return cells(id)
        End Function

        ''' <summary>The row id of a fetched row, "" for a row not fetched yet.</summary>
        Public Function GetRowIDFromPos(r As Integer) As String
            If r < 1 OrElse r > Rows.Count OrElse Not LoadedRows.Contains(r) Then Return ""
            Return r.ToString
        End Function

        ''' <summary>0-based first row shown; scrolling there fetches VisibleRows rows.</summary>
        Public Property FirstVisibleRow As Integer Implements GRIDVIEWLib.GridView.FirstVisibleRow
            Get
                Return firstVisible
            End Get
            Set(value As Integer)
                firstVisible = Math.Max(0, Math.Min(value, Rows.Count - 1))
                For r = firstVisible + 1 To Math.Min(firstVisible + VisibleRows, Rows.Count)
                    LoadedRows.Add(r)
                Next
            End Set
        End Property

#Region " Selection and current cell "
        Public Sub ClearSelection() Implements GRIDVIEWLib.GridView.ClearSelection
            selected.Clear()
            SelectedColumns.Clear()
        End Sub

        Public Sub SelectCol(colId As String) Implements GRIDVIEWLib.GridView.SelectCol
            Dim c = ColById(colId)
            If Not SelectedColumns.Contains(c.Id) Then SelectedColumns.Add(c.Id)
        End Sub

        Public Sub SetSelectedRow(r As Integer) Implements GRIDVIEWLib.GridView.SetSelectedRow
            Row(r)
            selected.Clear()
            selected.Add(r - 1)
        End Sub

        Public Sub SelectAllRows() Implements GRIDVIEWLib.GridView.SelectAllRows
            selected.Clear()
            For r = 0 To Rows.Count - 1
                selected.Add(r)
            Next
        End Sub

        ''' <summary>Selected rows, 0-based, "a-b" for a run of rows: e.g. "0-2,5".</summary>
        Public Property SelectedRowsColl As String Implements GRIDVIEWLib.GridView.SelectedRowsColl
            Get
                Dim parts As New List(Of String)
                Dim l = selected.ToList()
                Dim i = 0
                While i < l.Count
                    Dim j = i
                    While j + 1 < l.Count AndAlso l(j + 1) = l(j) + 1
                        j += 1
                    End While
                    parts.Add(If(j > i, l(i) & "-" & l(j), l(i).ToString))
                    i = j + 1
                End While
                Return String.Join(",", parts)
            End Get
            Set(value As String)
                selected.Clear()
                For Each part In If(value, "").Split(","c)
                    Dim b = part.Split("-"c)
                    Dim a, z As Integer
                    If Not Integer.TryParse(b(0), a) OrElse Not Integer.TryParse(b(b.Length - 1), z) OrElse b.Length > 2 Then Continue For
                    For r = Math.Max(a, 0) To Math.Min(z, Rows.Count - 1)
                        selected.Add(r)
                    Next
                Next
            End Set
        End Property

        Public Sub SetCurrentCell(r As Integer, c As Integer) Implements GRIDVIEWLib.GridView.SetCurrentCell
            Row(r) : Col(c)
            curRow = r : curCol = c : editing = False
            ' the grid scrolls to its current cell, so that row is fetched
            LoadedRows.Add(r)
        End Sub

        Public ReadOnly Property CurrentCellRow As Integer Implements GRIDVIEWLib.GridView.CurrentCellRow
            Get
                Return curRow
            End Get
        End Property

        Public ReadOnly Property CurrentCellCol As Integer Implements GRIDVIEWLib.GridView.CurrentCellCol
            Get
                Return curCol
            End Get
        End Property

        Public ReadOnly Property CurrentCellColID As String Implements GRIDVIEWLib.GridView.CurrentCellColID
            Get
                Return GetColIDFromPos(curCol)
            End Get
        End Property

        Public ReadOnly Property CurrentCellText As String Implements GRIDVIEWLib.GridView.CurrentCellText
            Get
                Return If(curRow < 1 OrElse curCol < 1, "", GetCellText(curRow, curCol))
            End Get
        End Property

        Public Sub SetFocusToGrid() Implements GRIDVIEWLib.GridView.SetFocusToGrid
            Raise("Focus")
        End Sub
#End Region

#Region " Cell actions (called late-bound) "
        Public Sub ClickCell(r As Integer, colId As String)
            SetCurrentCell(r, ColPos(colId))
            Raise("ClickCell " & r & " " & colId)
        End Sub

        Public Sub DoubleClickCell(r As Integer, colId As String)
            SetCurrentCell(r, ColPos(colId))
            Raise("DoubleClickCell " & r & " " & colId)
        End Sub

        Public Sub ButtonClickCell(r As Integer, colId As String)
            SetCurrentCell(r, ColPos(colId))
            Raise("ButtonClickCell " & r & " " & colId)
        End Sub

        Public Sub ModifyCell(r As Integer, colId As String, value As String)
            Row(r)(ColById(colId).Id) = value
            LoadedRows.Add(r)
            Raise("ModifyCell " & r & " " & colId)
        End Sub

        ''' <summary>Enter ends typing into a cell, F2 double-clicks the current cell.</summary>
        Protected Overrides Sub OnKey(key As Integer)
            Select Case key
                Case System.Windows.Forms.Keys.Enter
                    editing = False
                    Raise("Enter")
                Case System.Windows.Forms.Keys.F2
                    If curRow >= 1 Then DoubleClickCell(curRow, GetColIDFromPos(curCol))
            End Select
        End Sub

        ''' <summary>Typing replaces the current cell's text with what is typed, backspace deletes.</summary>
        Protected Overrides Sub OnChar(ch As Char)
            If curRow < 1 OrElse curCol < 1 Then Return
            Dim cells = Rows(curRow - 1)
            Dim id = Columns(curCol - 1).Id
            Dim t = If(editing, cells(id), "")
            editing = True
            cells(id) = If(ch = ControlChars.Back, If(t = "", t, t.Substring(0, t.Length - 1)), t & ch)
        End Sub
#End Region

#Region " Toolbar "
        Private Function Button(pos As Integer) As ToolbarButton
            If pos < 0 OrElse pos >= Buttons.Count Then Throw New ArgumentOutOfRangeException("button", pos, "no toolbar button at this position")
            Return Buttons(pos)
        End Function

        Private Function ButtonById(id As String) As ToolbarButton
            Dim b = Buttons.FirstOrDefault(Function(x) x.Id = id)
            If b Is Nothing Then Throw New ArgumentException("no toolbar button " & id)
            Return b
        End Function

        Public Function GetToolBarButtonCount() As Integer Implements GRIDVIEWLib.GridView.GetToolBarButtonCount
            Return Buttons.Count
        End Function

        Public Function GetToolBarButtonId(pos As Integer) As String Implements GRIDVIEWLib.GridView.GetToolBarButtonId
            Return Button(pos).Id
        End Function

        Public Function GetToolBarButtonText(pos As Integer) As String Implements GRIDVIEWLib.GridView.GetToolBarButtonText, GRIDVIEWLib.GridView.GetButtonText
            Return Button(pos).Text
        End Function

        Public Function GetToolBarButtonQuickInfo(pos As Integer) As String Implements GRIDVIEWLib.GridView.GetToolBarButtonQuickInfo, GRIDVIEWLib.GridView.GetButtonTooltip
            Return Button(pos).Tooltip
        End Function

        Public Function GetToolBarButtonIcon(pos As Integer) As String Implements GRIDVIEWLib.GridView.GetToolBarButtonIcon
            Return Button(pos).Icon
        End Function

        Public Function GetToolBarButtonType(pos As Integer) As Integer Implements GRIDVIEWLib.GridView.GetToolBarButtonType
            Return Array.IndexOf(buttonTypes, Button(pos).Type)
        End Function

        Public Function GetToolBarButtonChecked(pos As Integer) As Boolean Implements GRIDVIEWLib.GridView.GetToolBarButtonChecked
            Return Button(pos).Checked
        End Function

        ''' <summary>Presses a button by id; a checkbox button toggles.</summary>
        Public Sub PressToolBarButton(id As String)
            Dim b = ButtonById(id)
            If b.Type = "Checkbox" Then b.Checked = Not b.Checked
            Raise("PressToolBarButton " & id)
        End Sub

        ''' <summary>Opens the button's menu as a popup; choosing an item raises "MenuItem button.item".</summary>
        Public Sub PressToolBarContextButton(id As String)
            Dim b = ButtonById(id)
            OpenMenu(b.Menu, Sub(item) Raise("MenuItem " & b.Id & "." & item))
        End Sub

        ''' <summary>Highlights an item of the open popup menu; a click then chooses it.</summary>
        Public Sub SelectContextMenuItem(id As String)
            If Menu Is Nothing Then Throw New InvalidOperationException("no context menu open")
            Menu.Highlight(id)
        End Sub
#End Region

    End Class
End Namespace
