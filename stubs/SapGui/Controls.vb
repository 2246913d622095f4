' Stand-in for the type libraries of the SAP GUI controls that GuiXT hosts (ALV grid, table tree,
' text edit, toolbar, picture, HTML viewer): the interfaces with the members ixrefen calls. The
' classes in ControlsGrid.vb, ControlsTree.vb and ControlsMisc.vb implement them.
Namespace GRIDVIEWLib
    Public Interface GridView
        Property Title As String
        Property TitleMultiLine As Boolean
        Property TitleSize As Integer
        Property ColumnOrder As Object
        Property SelectedRowsColl As String
        Property FirstVisibleRow As Integer
        ReadOnly Property CurrentCellRow As Integer
        ReadOnly Property CurrentCellCol As Integer
        ReadOnly Property CurrentCellColID As String
        ReadOnly Property CurrentCellText As String
        Function GetColCount() As Integer
        Function GetRowCount() As Integer
        Function GetColIDFromPos(pos As Integer) As String
        Function GetColPosFromID(colId As String) As Integer
        Function GetColText(pos As Integer) As String
        Function GetColDataType(colId As String) As String
        Function GetColWidth(pos As Integer) As Integer
        Function GetColStyle(colId As String) As Integer
        Function GetColType(pos As Integer) As String
        Sub SetColWidth(pos As Integer, width As Integer)
        Sub SetColInfo(pos As Integer, colId As String, title As String, width As Integer, visible As Boolean, style As Integer, type As String, tooltip As String, newPos As Integer, flags As Integer)
        Function GetCellText(row As Integer, col As Integer) As String
        Sub ClearSelection()
        Sub SelectCol(colId As String)
        Sub SetSelectedRow(row As Integer)
        Sub SelectAllRows()
        Sub SetCurrentCell(row As Integer, col As Integer)
        Sub SetFocusToGrid()
        Function GetToolBarButtonCount() As Integer
        Function GetToolBarButtonId(pos As Integer) As String
        Function GetToolBarButtonText(pos As Integer) As String
        Function GetToolBarButtonQuickInfo(pos As Integer) As String
        Function GetToolBarButtonIcon(pos As Integer) As String
        Function GetToolBarButtonType(pos As Integer) As Integer
        Function GetToolBarButtonChecked(pos As Integer) As Boolean
        Function GetButtonText(pos As Integer) As String
        Function GetButtonTooltip(pos As Integer) As String
    End Interface
End Namespace

Namespace SAPTableTree
    Public Interface SAPTableTree
        ReadOnly Property TopNodeKey As String
        ReadOnly Property SelectedItem As ISAPTreeNode
        ReadOnly Property Nodes As ISAPTreeNodes
        ReadOnly Property Headers As IEnumerable(Of ISAPTreeHeader)
        ReadOnly Property PathSeparator As String
        ReadOnly Property hWnd As Integer
        Property ABAPSelNodeKey As String
        Function IsKey(key As String) As Boolean
    End Interface

    Public Interface ISAPTreeNodes
        Inherits Collections.IEnumerable
        Default ReadOnly Property Item(key As String) As ISAPTreeNode
    End Interface

    Public Interface ISAPTreeNode
        ReadOnly Property Key As String
        ReadOnly Property [Type] As Integer
        ReadOnly Property Data As Object(,)
        ReadOnly Property FullPath As String
        ReadOnly Property Parent As ISAPTreeNode
        ReadOnly Property Children As ISAPTreeNodes
        ReadOnly Property IsFolder As Boolean
        ReadOnly Property ForceExpander As Boolean
        ReadOnly Property Expanded As Boolean
        ReadOnly Property NodeLevel As Integer
        ReadOnly Property Level As Integer
        Sub EnsureVisible()
    End Interface

    Public Interface ISAPTreeHeader
        ReadOnly Property Name As String
        ReadOnly Property Heading As String
        ReadOnly Property WidthInChar As Integer
    End Interface
End Namespace

Namespace TEXTEDITLib
    Public Interface ITextEditCtrl
        Property [ReadOnly] As Boolean
    End Interface
End Namespace

Namespace SAPTOOLBARLib
    Public Interface ISAPToolBar
        ReadOnly Property ButtonCount As Integer
        Function GetButtonIdFromPosition(pos As Integer) As String
        Function GetButtonText(pos As Integer) As String
        Function GetButtonTooltip(pos As Integer) As String
        Function GetButtonIcon(pos As Integer) As String
        Function GetButtonType(pos As Integer) As String
        Function GetButtonChecked(pos As Integer) As Boolean
    End Interface
End Namespace

Namespace SAPIMAGELib
    Public Interface SAPImageCtrl
        Function GetURL() As String
    End Interface
End Namespace

Namespace SAPHTMLCONTROLLib
    Public Interface SAPHTMLControl
        Function GetCurrentURL() As String
    End Interface
End Namespace
