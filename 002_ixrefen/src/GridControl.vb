' Wraps the GridView controls on the current screen so that scripts can read, search, select,
' click and edit grids with plain string and integer arguments. Each method finds its grid by
' number through guixt.getcontrol unless a GridView is passed in. Column arguments are read either
' as a 1-based position or as a column id, and the grid is then driven directly or through
' guixt.InvokeMethod. Results come back as "X"/"" flags, row numbers or delimited text, and many
' methods also write guixt variables or texts such as _grid_current_rowno or _grid_selected_rows.
' Cell readers call the private LoadRow first, which scrolls and polls until row ids appear; on
' their normal path, the bulk exports switch input script processing around their loops and
' restore FirstVisibleRow afterwards.
Imports System.Linq
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml.Schema
Imports GRIDVIEWLib
Imports SAPFEWSELib

Public Class GridControl

    ''' <summary>
    ''' Each GridControl owns its own guixt instance, and every grid lookup, window lookup, variable
    ''' write and input-script switch in this class goes through it. Helpers such as OCXUTF8, MyTrim
    ''' and PostMessage are reached through the ixrefen.guixt type name instead.
    ''' </summary>
    Public guixt As New guixt

    ''' <summary>
    ''' Returns the empty string and touches no grid.
    ''' </summary>
    Public Function emptyFunction()
        Return ""
    End Function

    ''' <summary>
    ''' Sums column counts over grids. gridNo 0 widens the range to grids 1 through 100, and the
    ''' loop stops at the first number with no grid. With grid 1 holding 5 columns, grid 2 holding 3
    ''' and no grid 3, GetColumnCount(0) returns 8. Any other gridNo counts only that grid, or
    ''' returns 0 when it is absent.
    ''' </summary>
    Public Function GetColumnCount(Optional ByVal gridNo As Integer = 1) As Integer

        Dim grid As GridView
        Dim gridNoStart As Integer = gridNo
        If gridNo = 0 Then
            gridNoStart = 1
            gridNo = 100
        End If

        Dim colCnt As Integer = 0
        For i As Integer = gridNoStart To gridNo
            grid = guixt.getcontrol("grid", i)
            If grid Is Nothing Then Return colCnt
            colCnt += grid.GetColCount()
        Next

        Return colCnt

    End Function

    ''' <summary>
    ''' A passed GridView takes precedence over gridNo. The result is 0 when neither yields a grid,
    ''' so a missing grid and an empty one look the same to the caller.
    ''' </summary>
    Public Function GetRowCount(Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As Integer

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return 0

        Return gridView.GetRowCount()

    End Function

    ''' <summary>
    ''' Maps a 1-based column number to a column id. With gridNo 0, grids 1 to 100 are treated as
    ''' one run of columns laid end to end: each grid too short for colNo subtracts its column count
    ''' and hands the rest on. With 5 columns in grid 1, colNo 7 becomes position 2 in grid 2.
    ''' </summary>
    Public Function GetColumnId(ByVal colNo As Integer, Optional ByVal gridNo As Integer = 1) As String

        Dim grid As GridView = guixt.getcontrol("grid", gridNo)
        Dim gridNoStart As Integer = gridNo
        If gridNo = 0 Then
            gridNoStart = 1
            gridNo = 100
        End If

        For i As Integer = gridNoStart To gridNo

            grid = guixt.getcontrol("grid", i)
            ' A missing grid, or one that guixt does not report as visible ("X"), ends the search
            ' with an empty result, so the spanning only reaches across consecutive visible grids.
            If grid Is Nothing Or guixt.controlIsVisible("grid", i) <> "X" Then Return ""

            If colNo <= grid.GetColCount Then
                Return grid.GetColIDFromPos(colNo)
            Else
                colNo -= grid.GetColCount
            End If

        Next
        Return ""

    End Function

    ''' <summary>
    ''' Uses the same spanning rule as GetColumnId but without the visibility test. The header text
    ''' is passed through OCXUTF8 before it is returned.
    ''' </summary>
    Public Function GetColumnTitle(ByVal colNo As Integer, Optional ByVal gridNo As Integer = 1) As String

        Dim grid As GridView = guixt.getcontrol("grid", gridNo)
        Dim gridNoStart As Integer = gridNo
        If gridNo = 0 Then
            gridNoStart = 1
            gridNo = 100
        End If

        For i As Integer = gridNoStart To gridNo

            grid = guixt.getcontrol("grid", i)
            If grid Is Nothing Then Return ""

            If colNo <= grid.GetColCount Then
                Return ixrefen.guixt.OCXUTF8(grid.GetColText(colNo))
            Else
                colNo -= grid.GetColCount
            End If

        Next
        Return ""

    End Function

    ''' <summary>
    ''' Builds one tab-separated descriptor: data type, column id and header text. For a column
    ''' found in grid 2 or later, the text gets the grid as a suffix, so a title Amount in grid 2
    ''' becomes "Amount (Grid 2)".
    ''' </summary>
    Public Function GetColumnName(ByVal colNo As Integer, Optional ByVal gridNo As Integer = 1) As String

        Dim grid As GridView = guixt.getcontrol("grid", gridNo)
        Dim gridNoStart As Integer = gridNo
        If gridNo = 0 Then
            gridNoStart = 1
            gridNo = 100
        End If

        For i As Integer = gridNoStart To gridNo

            grid = guixt.getcontrol("grid", i)
            If grid Is Nothing Then Return ""

            If colNo <= grid.GetColCount Then
                Dim colName As String = ixrefen.guixt.OCXUTF8(grid.GetColText(colNo))
                If i > 1 Then colName &= " (Grid " & i.ToString & ")"
                Dim colid As String = grid.GetColIDFromPos(colNo)
                ' GetColDataType is queried by id, while GetColText and GetColIDFromPos take the
                ' position.
                Return grid.GetColDataType(colid) & vbTab & colid & vbTab & colName
            Else
                colNo -= grid.GetColCount
            End If

        Next
        Return ""

    End Function

    ''' <summary>
    ''' VB strings have no escapes, so the two characters \n in myTitle are replaced by CR LF, and
    ''' any CR switches TitleMultiLine on; "Sales\nQ1" becomes a two-line title. Size words match
    ''' case-insensitively, and an empty or unknown size leaves TitleSize as it was. The result is
    ''' "" whether or not a grid was found.
    ''' </summary>
    Public Function SetTitle(ByVal myTitle As String, Optional ByVal size As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        myTitle = myTitle.Replace("\n", vbCrLf)
        If myTitle.Contains(vbCr) Then
            gridView.TitleMultiLine = True
        Else
            gridView.TitleMultiLine = False
        End If

        Select Case size.ToLower
            Case "small"
                gridView.TitleSize = 1
            Case "normal"
                gridView.TitleSize = 2
            Case "medium"
                gridView.TitleSize = 4
            Case "large"
                gridView.TitleSize = 3
        End Select

        gridView.Title = myTitle
        Return ""

    End Function

    ''' <summary>
    ''' Negative widths are rejected before the column is resolved. The column is then taken as a
    ''' position or an id, as described below.
    ''' </summary>
    Public Function SetColumnWidth(ByVal colId As String, ByVal width As Integer, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        If width < 0 Then Return ""

        colId = colId.ToUpper

        Try
            Dim col As Integer = 0
            ' Only a canonical positive integer counts as a position. "3" means the third column,
            ' while "03", "0" or "+3" fail the round-trip check col.ToString = colId and are
            ' looked up as ids instead. Both branches leave col holding the position, which is
            ' what SetColWidth takes.
            If Integer.TryParse(colId, col) AndAlso col > 0 AndAlso col.ToString = colId Then
                colId = gridView.GetColIDFromPos(col)
            Else
                col = gridView.GetColPosFromID(colId)
                ' A position below 1 is treated as an id the grid does not know, and the call ends
                ' with "".
                If col <= 0 Then
                    Return ""
                End If
            End If

            gridView.SetColWidth(col, width)

            Return "X"

        Catch ex As Exception
            Return ""
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Rewrites the whole column definition through SetColInfo. The current width, style and type
    ''' are therefore read back first and passed on unchanged, and only title and tooltip are
    ''' replaced. Omitting tooltip passes an empty one.
    ''' </summary>
    Public Function SetColumnTitle(ByVal colId As String, ByVal title As String, Optional ByVal tooltip As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        colId = colId.ToUpper

        Try
            Dim col As Integer = 0
            If Integer.TryParse(colId, col) AndAlso col > 0 AndAlso col.ToString = colId Then
                colId = gridView.GetColIDFromPos(col)
            Else
                col = gridView.GetColPosFromID(colId)
                If col <= 0 Then
                    Return ""
                End If
            End If

            ' colId here is the resolved id, so a numeric argument still ends up as the column's
            ' real id.
            gridView.SetColInfo(col, colId, title, gridView.GetColWidth(col), True, gridView.GetColStyle(colId), gridView.GetColType(col), tooltip, col, 0)

            Return "X"

        Catch ex As Exception
            Return ""
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Returns the column ids in the order ColumnOrder gives them, joined by commas (for example
    ''' "A,B,C"), or "" when there is no grid.
    ''' </summary>
    Public Function GetColumnOrder(Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        Dim colList As New List(Of String)
        For Each col As String In gridView.ColumnOrder
            colList.Add(col)
        Next

        Return String.Join(",", colList)

    End Function

    ''' <summary>
    ''' Reorders columns from a comma list of ids. Existing listed ids come first in the given
    ''' order, and all other columns follow in their previous relative order. For a current order
    ''' A,B,C,D and columns "c,x,a", the result is C,A,B,D: ids are upper-cased, and X is unknown
    ''' and skipped. An empty list returns "" at once.
    ''' </summary>
    Public Function SetColumnOrder(ByVal columns As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If columns = "" Then Return ""

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        Dim colList As New List(Of String)
        For Each col As String In gridView.ColumnOrder
            colList.Add(col)
        Next

        ' ColumnOrder is assigned a GuiCollection, which is created here as a COM object from its
        ' class id. If none is created, the call gives up with "".
        Dim colColl As SAPFEWSELib.GuiCollection = Activator.CreateInstance(GetTypeFromCLSID(New Guid("C08AB035-3820-4FA7-9420-B0259A4DA2B8")))
        If colColl Is Nothing Then
            Return ""
        End If

        For Each col As String In columns.ToUpper.Split(","c)
            ' Each matched id is removed from colList, so a repeated id in columns is added only
            ' once, and colList ends up holding exactly the columns still to append.
            If colList.Contains(col) Then
                colColl.Add(col)
                colList.Remove(col)
            End If
        Next

        For Each col As String In colList
            colColl.Add(col)
        Next

        ' If the grid rejects the new order, the exception is turned into "".
        Try
            gridView.ColumnOrder = colColl
        Catch ex As Exception
            Return ""
        End Try

        Return "X"

    End Function

    ''' <summary>
    ''' Selects one column by position or id. Unless addSelection is "X", the existing selection is
    ''' cleared first. That happens before the column is resolved, so an unknown column still leaves
    ''' the grid with nothing selected.
    ''' </summary>
    Public Function SelectColumn(ByVal colId As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing,
                                 Optional ByVal addSelection As String = "") As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        If addSelection = "X" Then
        Else
            gridView.ClearSelection()
        End If

        colId = colId.ToUpper

        Try
            Dim col As Integer = 0
            If Integer.TryParse(colId, col) AndAlso col > 0 AndAlso col.ToString = colId Then
                colId = gridView.GetColIDFromPos(col)
            Else
                col = gridView.GetColPosFromID(colId)
                If col <= 0 Then
                    Return ""
                End If
            End If

            ' SelectCol takes the id, which is why a numeric argument was converted with
            ' GetColIDFromPos.
            gridView.SelectCol(colId)
            Return "X"

        Catch ex As Exception
            Return ""
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Reads one cell as text. A positive rowNo overrides row, so callers may use either name, and
    ''' the effective row must lie in 1..GetRowCount. GetCellValue(colId:="3", rowNo:=2) reads
    ''' position 3 of row 2.
    ''' </summary>
    Public Function GetCellValue(Optional ByVal row As Integer = 0, Optional ByVal colId As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing, Optional ByVal rowNo As Integer = 0) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If rowNo > 0 Then row = rowNo
        If gridView Is Nothing OrElse row < 1 OrElse row > gridView.GetRowCount() Then Return ""

        colId = colId.ToUpper

        Try
            Dim col As Integer = 0
            If Integer.TryParse(colId, col) AndAlso col > 0 AndAlso col.ToString = colId Then
                colId = gridView.GetColIDFromPos(col)
            Else
                col = gridView.GetColPosFromID(colId)
                If col <= 0 Then
                    Return ""
                End If
            End If

            ' LoadRow fetches the row and the next one before the text is read. It may change
            ' FirstVisibleRow, and this method leaves that value as LoadRow set it.
            LoadRow(gridView, row)

            ' Any exception while resolving, loading or reading falls through to the final "".
            Return guixt.MyTrim(gridView.GetCellText(row, col))
        Catch ex As Exception
        End Try

        Return ""

    End Function

#Region " SelectCellByValue "

    ''' <summary>
    ''' Finds the first cell that equals or matches value, makes it the current cell and returns its
    ''' 1-based row. It returns 0 when nothing matches or no grid is found. Rows are the outer loop
    ''' and columns the inner one, so the hit is the first in row order: a match in row 2, column 5
    ''' wins over one in row 3, column 1. rowSelection "X" also selects the hit row.
    ''' </summary>
    Public Function SelectCellByValue(ByVal value As String, Optional ByVal column As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing,
                                 Optional rowSelection As String = "", Optional ByVal isRegex As String = "", Optional ByVal ignoreCase As String = "") As Integer

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return 0

        Dim colList As New List(Of Integer)

        column = column.ToUpper
        ' column may list several ids separated by commas. Ids the grid does not know are dropped,
        ' and if none remain the scan finds nothing.
        If column = "" Then
            'no col specified - use all cols
            For i As Integer = 1 To gridView.GetColCount()
                colList.Add(i)
            Next
        Else
            For Each colId As String In column.Split(","c)
                Dim col As Integer = gridView.GetColPosFromID(colId)
                If col > 0 Then colList.Add(col)
            Next
        End If

        ' The flags count as set only when they equal "X" after MyTrim and upper-casing, so "x"
        ' also switches them on.
        ignoreCase = ixrefen.guixt.MyTrim(ignoreCase).ToUpper
        isRegex = ixrefen.guixt.MyTrim(isRegex).ToUpper

        ' The regex is built once, before the scan. An invalid pattern throws here, before
        ' NoInputscriptProcessing(True) is called, so no switch is left pending. Without regex but
        ' with ignoreCase, both sides are lower-cased instead.
        Dim myregex As Regex = Nothing
        If isRegex = "X" Then
            If ignoreCase = "X" Then
                myregex = New Regex(value, RegexOptions.IgnoreCase)
            Else
                myregex = New Regex(value)
            End If
        Else
            If ignoreCase = "X" Then value = value.ToLower
        End If

        guixt.NoInputscriptProcessing(True)

        For i As Integer = 1 To gridView.GetRowCount()
            For Each col As Integer In colList

                Dim colId = gridView.GetColIDFromPos(col)

                ' LoadRow is told not to toggle input script processing, because the scan already
                ' switched it for its whole duration.
                LoadRow(gridView, i, False)
                Dim cellvalue As String = ixrefen.guixt.MyTrim(gridView.GetCellText(i, col))

                If ignoreCase = "X" Then cellvalue = cellvalue.ToLower

                ' The plain comparison is exact equality with the trimmed value, so "  42 " finds
                ' a cell reading 42 but not 420. A regex only has to match somewhere in the cell
                ' text unless the pattern is anchored.
                If (isRegex <> "X" AndAlso cellvalue = value.Trim) OrElse
                        (isRegex = "X" AndAlso myregex.IsMatch(cellvalue)) Then
                    If rowSelection.ToUpper = "X" Then gridView.SetSelectedRow(i)
                    gridView.SetCurrentCell(i, col)
                    ' The hit is published in the _grid_current_* variables for scripts that run
                    ' afterwards, with the row as a decimal string. Input script processing is
                    ' switched back before returning on both the hit path and the miss path.
                    guixt.SetVariable("_grid_current_rowno", i.ToString)
                    guixt.SetVariable("_grid_current_colid", colId)
                    guixt.SetVariable("_grid_current_value", cellvalue)
                    guixt.DoEvents()
                    guixt.NoInputscriptProcessing(False)
                    Return i
                End If

            Next
        Next

        guixt.NoInputscriptProcessing(False)

        Return 0

    End Function

    ''' <summary>
    ''' Runs the same search as SelectCellByValue. On a hit, it changes the row selection instead of
    ''' the current cell, according to addSelection and removeSelection.
    ''' </summary>
    Public Function SelectRowByValue(ByVal value As String, Optional ByVal column As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing,
                                 Optional ByVal isRegex As String = "", Optional ByVal ignoreCase As String = "",
                                     Optional ByVal addSelection As String = "", Optional removeSelection As String = "") As Integer

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return 0

        Dim colList As New List(Of Integer)

        column = column.ToUpper
        If column = "" Then
            'no col specified - use all cols
            For i As Integer = 1 To gridView.GetColCount()
                colList.Add(i)
            Next
        Else
            For Each colId As String In column.Split(","c)
                Dim col As Integer = gridView.GetColPosFromID(colId)
                If col > 0 Then colList.Add(col)
            Next
        End If

        ignoreCase = ixrefen.guixt.MyTrim(ignoreCase).ToUpper
        isRegex = ixrefen.guixt.MyTrim(isRegex).ToUpper

        Dim myregex As Regex = Nothing
        If isRegex = "X" Then
            If ignoreCase = "X" Then
                myregex = New Regex(value, RegexOptions.IgnoreCase)
            Else
                myregex = New Regex(value)
            End If
        Else
            If ignoreCase = "X" Then value = value.ToLower
        End If

        guixt.NoInputscriptProcessing(True)

        For i As Integer = 1 To gridView.GetRowCount()
            For Each col As Integer In colList

                Dim colId = gridView.GetColIDFromPos(col)

                LoadRow(gridView, i, False)
                Dim cellvalue As String = ixrefen.guixt.MyTrim(gridView.GetCellText(i, col))

                If ignoreCase = "X" Then cellvalue = cellvalue.ToLower

                If (isRegex <> "X" AndAlso cellvalue = value.Trim) OrElse
                        (isRegex = "X" AndAlso myregex.IsMatch(cellvalue)) Then
                    ' SelectedRowsColl holds zero-based numbers, so row i is stored as i - 1.
                    ' Adding only edits an existing selection; with an empty selection control
                    ' falls through, and unless removeSelection is set, SetSelectedRow selects the
                    ' row. The list is sorted as text, so "10" comes before "2".
                    If addSelection.ToUpper = "X" AndAlso ixrefen.guixt.MyTrim(gridView.SelectedRowsColl) <> "" Then
                        Dim rowName As String = (i - 1).ToString
                        Dim rowList As List(Of String) = gridView.SelectedRowsColl.Split(","c).ToList
                        If Not rowList.Contains(rowName) Then
                            rowList.Add(rowName)
                            rowList.Sort()
                            gridView.SelectedRowsColl = String.Join(",", rowList)
                        End If
                    ElseIf removeSelection.ToUpper = "X" Then
                        Dim rowName As String = (i - 1).ToString
                        Dim rowList As List(Of String) = gridView.SelectedRowsColl.Split(","c).ToList
                        If rowList.Contains(rowName) Then
                            rowList.RemoveAt(rowList.IndexOf(rowName))
                            gridView.SelectedRowsColl = String.Join(",", rowList)
                        End If
                    Else
                        gridView.SetSelectedRow(i)
                    End If
                    guixt.SetVariable("_grid_current_rowno", i.ToString)
                    guixt.SetVariable("_grid_current_colid", colId)
                    guixt.SetVariable("_grid_current_value", cellvalue)
                    guixt.DoEvents()
                    guixt.NoInputscriptProcessing(False)
                    Return i
                End If

            Next
        Next

        guixt.NoInputscriptProcessing(False)

        Return 0

    End Function

#End Region

    ''' <summary>
    ''' Selects a row and makes the given cell current. The row number goes to the grid unchecked,
    ''' and the column may be a canonical positive position or an id.
    ''' </summary>
    Public Function SelectCell(ByVal row As Integer, ByVal column As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        column = column.ToUpper

        Dim colm As Integer = 0
        If Integer.TryParse(column, colm) AndAlso colm > 0 AndAlso colm.ToString = column Then
            column = gridView.GetColIDFromPos(colm)
        Else
            colm = gridView.GetColPosFromID(column)
            If colm <= 0 Then Return ""
        End If

        gridView.SetSelectedRow(row)
        gridView.SetCurrentCell(row, colm)
        guixt.DoEvents()

        Return "X"

    End Function

    ''' <summary>
    ''' Makes the cell current and then clicks it, both through guixt.InvokeMethod. SetCurrentCell
    ''' takes the column position and ClickCell the column id, so the argument is resolved into both
    ''' forms first.
    ''' </summary>
    Public Function ClickCell(ByVal row As Integer, ByVal column As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        column = column.ToUpper

        Dim colm As Integer = 0
        If Integer.TryParse(column, colm) AndAlso colm > 0 AndAlso colm.ToString = column Then
            column = gridView.GetColIDFromPos(colm)
        Else
            colm = gridView.GetColPosFromID(column)
            If colm <= 0 Then Return ""
        End If

        guixt.InvokeMethod(gridView, "SetCurrentCell", row, colm)
        guixt.InvokeMethod(gridView, "ClickCell", row, column)
        guixt.DoEvents()

        Return "X"

    End Function

    ''' <summary>
    ''' Follows the same sequence as ClickCell, with DoubleClickCell as the second call.
    ''' </summary>
    Public Function DoubleclickCell(ByVal row As Integer, ByVal column As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        column = column.ToUpper

        Dim colm As Integer = 0
        If Integer.TryParse(column, colm) AndAlso colm > 0 AndAlso colm.ToString = column Then
            column = gridView.GetColIDFromPos(colm)
        Else
            colm = gridView.GetColPosFromID(column)
            If colm <= 0 Then Return ""
        End If

        guixt.InvokeMethod(gridView, "SetCurrentCell", row, colm)
        guixt.InvokeMethod(gridView, "DoubleClickCell", row, column)
        guixt.DoEvents()

        Return "X"

    End Function

    ''' <summary>
    ''' Presses the button inside a cell via ButtonClickCell after making the cell current. Unlike
    ''' the other cell actions, it has no GridView parameter and looks the grid up by gridNo.
    ''' </summary>
    Public Function ClickCellButton(ByVal row As Integer, ByVal column As String, Optional ByVal gridNo As Integer = 1) As String

        Dim gridView As GridView = Nothing

        gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        column = column.ToUpper

        Dim colm As Integer = 0
        If Integer.TryParse(column, colm) AndAlso colm > 0 AndAlso colm.ToString = column Then
            column = gridView.GetColIDFromPos(colm)
        Else
            colm = gridView.GetColPosFromID(column)
            If colm <= 0 Then Return ""
        End If

        guixt.InvokeMethod(gridView, "SetCurrentCell", row, colm)
        guixt.InvokeMethod(gridView, "ButtonClickCell", row, column)
        guixt.DoEvents()

        Return "X"

    End Function

#Region " ClickCellByValue (=SelectCellByValue + ClickCurrentCell) and DoubleclickCellByValue (=SelectCellByValue + DoubleclickCurrentCell)"

    ''' <summary>
    ''' Runs SelectCellByValue and clicks the current cell only when a row above 0 comes back. That
    ''' cell is the hit, because SelectCellByValue called SetCurrentCell on it. No match gives "".
    ''' </summary>
    Public Function ClickCellByValue(ByVal value As String, Optional ByVal column As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing,
                                 Optional ByVal rowSelection As String = "", Optional ByVal isRegex As String = "", Optional ByVal ignoreCase As String = "") As String
        column = column.ToUpper
        Dim row As Integer = SelectCellByValue(value, column, gridNo, gridView, rowSelection, isRegex, ignoreCase)

        If row > 0 Then
            Return ClickCurrentCell(gridNo, gridView)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Works like ClickCellByValue but finishes with DoubleclickCurrentCell. gridNo and gridView
    ''' are passed to both steps, so both work on the same grid.
    ''' </summary>
    Public Function DoubleclickCellByValue(ByVal value As String, Optional ByVal column As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing,
                                 Optional ByVal rowSelection As String = "", Optional ByVal isRegex As String = "", Optional ByVal ignoreCase As String = "") As String
        column = column.ToUpper
        Dim row As Integer = SelectCellByValue(value, column, gridNo, gridView, rowSelection, isRegex, ignoreCase)

        If row > 0 Then
            Return DoubleclickCurrentCell(gridNo, gridView)
        End If

        Return ""
    End Function

#End Region

    ''' <summary>
    ''' Clicks the cell the grid reports as current, without moving it. The result is "" when there
    ''' is no current cell (row or column below 1) or when the position has no id.
    ''' </summary>
    Public Function ClickCurrentCell(Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        Dim row As Integer = gridView.CurrentCellRow
        If row < 1 Then Return ""

        Dim colm As Integer = gridView.CurrentCellCol
        If colm < 1 Then Return ""

        Dim column As String = gridView.GetColIDFromPos(colm)
        If column = "" Then Return ""

        guixt.InvokeMethod(gridView, "ClickCell", row, column)
        guixt.DoEvents()

        Return "X"

    End Function

    ''' <summary>
    ''' Double-click counterpart of ClickCurrentCell, with the same checks.
    ''' </summary>
    Public Function DoubleclickCurrentCell(Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        Dim row As Integer = gridView.CurrentCellRow
        If row < 1 Then Return ""

        Dim colm As Integer = gridView.CurrentCellCol
        If colm < 1 Then Return ""

        Dim column As String = gridView.GetColIDFromPos(colm)
        If column = "" Then Return ""

        guixt.InvokeMethod(gridView, "DoubleClickCell", row, column)
        guixt.DoEvents()

        Return "X"

    End Function

    ''' <summary>
    ''' Changes the row selection for a 1-based row. addSelection "X" adds row - 1 to an existing
    ''' selection list, removeSelection "X" removes it, and with neither flag SetSelectedRow is
    ''' used; for row 4, the entry written or removed is "3". Whenever a grid exists the result is
    ''' "X", even if nothing changed.
    ''' </summary>
    Public Function SelectRow(ByVal row As Integer, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing,
                              Optional ByVal addSelection As String = "", Optional ByVal removeSelection As String = "") As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        ' When addSelection is set but nothing is selected yet, control falls into the Else
        ' branch. There, SetSelectedRow selects the row unless removeSelection is also set.
        If addSelection.ToUpper = "X" AndAlso ixrefen.guixt.MyTrim(gridView.SelectedRowsColl) <> "" Then
            Dim rowName As String = (row - 1).ToString
            Dim rowList As List(Of String) = gridView.SelectedRowsColl.Split(","c).ToList
            If Not rowList.Contains(rowName) Then
                rowList.Add(rowName)
                rowList.Sort()
                gridView.SelectedRowsColl = String.Join(",", rowList)
            End If
        Else
            Dim rowName As String = (row - 1).ToString
            If removeSelection.ToUpper = "X" Then
                Dim rowList As List(Of String) = gridView.SelectedRowsColl.Split(","c).ToList
                If rowList.Contains(rowName) Then
                    rowList.RemoveAt(rowList.IndexOf(rowName))
                    gridView.SelectedRowsColl = String.Join(",", rowList)
                End If
            Else
                gridView.SetSelectedRow(row)
            End If
        End If
        guixt.DoEvents()

        Return "X"

    End Function

    ''' <summary>
    ''' Selects every row and lets guixt.DoEvents process pending events before reporting "X".
    ''' </summary>
    Public Function SelectAllRows(Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing Then Return ""

        gridView.SelectAllRows()
        guixt.DoEvents()

        Return "X"

    End Function

    ''' <summary>
    ''' Writes a value into a cell as an edit. The row must be in 1..GetRowCount, and the column may
    ''' be a position or an id. Focus moves to the grid and the cell is made current before
    ''' ModifyCell, and the whole sequence runs between the two NoInputscriptProcessing calls.
    ''' </summary>
    Public Function SetCellValue(ByVal row As Integer, ByVal column As String, ByVal value As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing OrElse row <= 0 OrElse row > gridView.GetRowCount() Then Return ""

        column = column.ToUpper

        Dim colm As Integer = 0
        If Integer.TryParse(column, colm) AndAlso colm > 0 AndAlso colm.ToString = column Then
            column = gridView.GetColIDFromPos(colm)
        Else
            colm = gridView.GetColPosFromID(column)
            If colm <= 0 Then Return ""
        End If

        guixt.NoInputscriptProcessing(True)

        gridView.SetFocusToGrid()
        guixt.InvokeMethod(gridView, "SetCurrentCell", row, colm)
        ' ModifyCell takes the column id, while SetCurrentCell took the position.
        guixt.InvokeMethod(gridView, "ModifyCell", row, column, value)

        guixt.NoInputscriptProcessing(False)

        Return "X"

    End Function

    ''' <summary>
    ''' Types the value by posting it to the child window of class "SAPALVGrid" instead of calling
    ''' ModifyCell. Returns "" when the column or that window isn't found.
    ''' </summary>
    Public Function SetCellValueViaMessage(ByVal row As Integer, ByVal column As String, ByVal value As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)
        If gridView Is Nothing OrElse row <= 0 OrElse row > gridView.GetRowCount() Then Return ""

        column = column.ToUpper

        Dim colm As Integer = 0
        If Integer.TryParse(column, colm) AndAlso colm > 0 AndAlso colm.ToString = column Then
            column = gridView.GetColIDFromPos(colm)
        Else
            colm = gridView.GetColPosFromID(column)
            If colm <= 0 Then Return ""
        End If

        Try
            ' The window is looked up by gridNo even when a GridView was passed, so gridNo has to
            ' point at the same grid.
            Dim w As IntPtr = guixt.getcontrolwindow("grid", gridNo)
            Dim g As IntPtr = guixt.SearchChildWindowByClassname(w, "SAPALVGrid")
            If g = 0 Then Return ""

            ' Application.DoEvents between the steps lets pending window messages be handled
            ' before the cell change, before the text is posted and before returning.
            Application.DoEvents()
            gridView.SetCurrentCell(row, colm)

            Application.DoEvents()
            guixt.PostString(g, value)

            Application.DoEvents()
        Catch ex As Exception
            Return ""
        End Try

        Return "X"

    End Function

    ''' <summary>
    ''' Converts SelectedRowsColl into 1-based row numbers. Entries are comma separated, each a
    ''' single zero-based number or a range from-to, so "0,2-3" gives rows 1, 3 and 4, returned as
    ''' "1,3,4". The rows also go, separated by CR LF, into the text _grid_selected_rows. If colids
    ''' names columns, each row's cell texts joined by delimiter go into _grid_selected_values.
    ''' Without a grid or a selection, both texts are set to "" and "" is returned.
    ''' </summary>
    Public Function GetSelectedRows(Optional ByVal colids As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing, Optional ByVal delimiter As String = ",") As String
        'Liefert eine Liste der selektierten Zeilen

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)

        Dim rowListText As String = ""
        Dim rowTexts As String = ""
        Dim rowValues As String = ""

        colids = colids.ToUpper

        Dim colList As New List(Of Integer)

        ' Unknown ids in colids are skipped; if none is known, every value line is empty.
        If colids <> "" AndAlso Not gridView Is Nothing Then
            For Each colId As String In colids.Split(","c)
                Dim col As Integer = gridView.GetColPosFromID(colId)
                If col > 0 Then colList.Add(col)
            Next
        End If

        If Not gridView Is Nothing AndAlso Not gridView.SelectedRowsColl Is Nothing AndAlso gridView.SelectedRowsColl.ToString <> "" Then
            rowListText = gridView.SelectedRowsColl.ToString
            For Each rowRange As String In gridView.SelectedRowsColl.ToString.Split(","c)
                Dim rowFrom As Integer = 0
                Dim rowTill As Integer = 0
                If rowRange.Contains("-") Then
                    rowFrom = rowRange.Split("-"c)(0)
                    rowTill = rowRange.Split("-"c)(1)
                Else
                    rowFrom = rowRange
                    rowTill = rowFrom
                End If
                For i As Integer = rowFrom To rowTill
                    Dim row As Integer = i + 1
                    Dim rowText As String = row.ToString
                    Dim rowValue As String = ""
                    ' Cells are read directly with GetCellText, without a LoadRow call.
                    For Each col As Integer In colList
                        If rowValue = "" Then
                            rowValue = gridView.GetCellText(row, col)
                        Else
                            rowValue = rowValue & delimiter & gridView.GetCellText(row, col)
                        End If
                    Next
                    If rowTexts = "" Then
                        rowTexts = rowText
                        rowListText = rowText
                        If colids <> "" Then
                            rowValues = rowValue
                        End If
                    Else
                        rowTexts = rowTexts & vbCrLf & rowText
                        rowListText = rowListText & "," & rowText
                        If colids <> "" Then rowValues = rowValues & vbCrLf & rowValue
                    End If
                Next
            Next
        End If

        guixt.SetText("_grid_selected_rows", rowTexts)
        guixt.SetText("_grid_selected_values", rowValues)

        Return rowListText

    End Function

    ''' <summary>
    ''' Reports the grid's current cell. The three _grid_current_* variables are written in every
    ''' case, with row 0 and empty strings when there is no grid or no current column, so values
    ''' from an earlier search are overwritten.
    ''' </summary>
    Public Function GetSelectedValue(Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String

        If gridView Is Nothing Then gridView = guixt.getcontrol("grid", gridNo)

        Dim col As String = ""
        Dim row As Integer = 0
        Dim cellText As String = ""

        If Not gridView Is Nothing AndAlso gridView.CurrentCellColID <> "" Then
            cellText = gridView.CurrentCellText
            col = gridView.CurrentCellColID
            row = gridView.CurrentCellRow
        End If

        guixt.SetVariable("_grid_current_rowno", row.ToString)
        guixt.SetVariable("_grid_current_colid", col)
        guixt.SetVariable("_grid_current_value", cellText)

        Return cellText

    End Function

#Region " GetTableRows and GetTableOfValues "

    ''' <summary>
    ''' Checks row nRow and the row after it in up to three stages: cell text, then row ids, then
    ''' scrolling and polling. nRow2 is capped at the row count, so for the last row nRow2 equals
    ''' nRow and the cell-text shortcut is skipped.
    ''' </summary>
    Private Function LoadRow(gridview As GridView, nRow As Integer, Optional ByVal switchInputScriptProcessing As Boolean = True, Optional ByVal traceoutput As StringBuilder = Nothing) As Boolean

        'returns true if both the grid row and the following row are loaded

        Dim nRow2 As Integer = Math.Min(nRow + 1, gridview.GetRowCount)

        ' As a shortcut, text in column 1 or 2 of both rows counts as loaded without asking for
        ' row ids. Errors in this check are ignored, and the slower checks follow.
        Try
            If nRow <> nRow2 Then
                If gridview.GetCellText(nRow, 2) <> "" OrElse gridview.GetCellText(nRow, 1) <> "" Then
                    If gridview.GetCellText(nRow2, 2) <> "" OrElse gridview.GetCellText(nRow2, 1) <> "" Then
                        Return True
                    End If
                End If
            End If
        Catch ex2 As Exception

        End Try

        ' Row ids come through guixt.InvokeMethod, and an empty id after MyTrim is treated as a
        ' row not yet fetched.
        Dim rowid1 As String = guixt.MyTrim(guixt.InvokeMethod(gridview, "GetRowIDFromPos", nRow))
        Dim rowid2 As String = guixt.MyTrim(guixt.InvokeMethod(gridview, "GetRowIDFromPos", nRow2))

        If rowid1 <> "" AndAlso rowid2 <> "" Then Return True

        If Not traceoutput Is Nothing Then
            traceoutput.AppendLine("  Returned row ids: " & rowid1 & ", " & rowid2)
            traceoutput.AppendLine("  Load new grid data starting in row " & nRow)
        End If

        ' FirstVisibleRow is moved to nRow - 1, and the ids are then polled until they appear. The
        ' property is not restored here, so the bulk callers save and restore it themselves.
        If switchInputScriptProcessing Then guixt.NoInputscriptProcessing(True)
        guixt.SetProperty(gridview, "FirstVisibleRow", nRow - 1)

        Dim startTime As Long = Date.Now.Ticks
        Dim counter As Integer = 0

        ' Both loops share one counter, so the wait is capped at 10000 polls of 10 ms, about 100
        ' seconds of sleep, for both rows together. If rowid1 uses up the budget, rowid2 gets no
        ' further polls.
        While rowid1 = "" And counter < 10000
            Threading.Thread.Sleep(10)
            If Not traceoutput Is Nothing Then
                Dim timeElapsed As New TimeSpan(Date.Now.Ticks - startTime)
                traceoutput.AppendLine("  ...elapsed time " & CLng(timeElapsed.TotalMilliseconds).ToString & "ms")
            End If
            counter += 1
            rowid1 = guixt.MyTrim(guixt.InvokeMethod(gridview, "GetRowIDFromPos", nRow))
        End While

        While rowid2 = "" And counter < 10000
            Threading.Thread.Sleep(10)
            If Not traceoutput Is Nothing Then
                Dim timeElapsed As New TimeSpan(Date.Now.Ticks - startTime)
                traceoutput.AppendLine("  ...elapsed time " & CLng(timeElapsed.TotalMilliseconds).ToString & "ms")
            End If
            counter += 1
            rowid2 = guixt.MyTrim(guixt.InvokeMethod(gridview, "GetRowIDFromPos", nRow2))
        End While

        If counter = 10000 Then If Not traceoutput Is Nothing Then traceoutput.AppendLine("  Error: Grid date could not be loaded")

        If switchInputScriptProcessing Then guixt.NoInputscriptProcessing(False)

        Return (rowid1 <> "" AndAlso rowid2 <> "")

    End Function

    ''' <summary>
    ''' Passes every row through LoadRow and returns the row count, or -1 when no grid is found. The
    ''' count is read before loading and does not reflect rows that LoadRow could not load. With
    ''' tracetext set, a step log is built in a StringBuilder and written to that text at the start,
    ''' on a missing grid and at the end.
    ''' </summary>
    Public Function LoadAllRows(Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing, Optional ByVal tracetext As String = "") As Integer

        Dim traceoutput As StringBuilder = Nothing
        If tracetext <> "" Then
            traceoutput = New StringBuilder
        End If

        If Not traceoutput Is Nothing Then
            traceoutput.AppendLine("GridControl.LoadAllRows Trace")
            traceoutput.AppendLine("Loading Grid...")
            guixt.SetText(tracetext, traceoutput.ToString)
        End If

        If gridView Is Nothing Then
            gridView = guixt.getcontrol("grid", gridNo)
            If gridView Is Nothing Then
                If Not traceoutput Is Nothing Then traceoutput.AppendLine("Grid not found on screen. GridNo: " & gridNo.ToString)
                If tracetext <> "" Then guixt.SetText(tracetext, traceoutput.ToString)
                Return -1
            End If
        End If

        Dim rowCount As Integer = gridView.GetRowCount

        'set inputscriptprocessing to manual after a control name has been checked
        guixt.NoInputscriptProcessing(True)

        ' Each LoadRow may scroll the grid, so FirstVisibleRow is saved here and put back after
        ' the loop.
        Dim savedFirstVisibleRow As Integer = gridView.FirstVisibleRow

        For i As Integer = 1 To rowCount
            If Not traceoutput Is Nothing Then traceoutput.AppendLine("Load row Nr. " & i.ToString)
            LoadRow(gridView, i, False, traceoutput)
        Next

        gridView.FirstVisibleRow = savedFirstVisibleRow
        guixt.NoInputscriptProcessing(False)

        If Not traceoutput Is Nothing Then
            traceoutput.AppendLine("All done: " & rowCount.ToString & " rows")
            guixt.SetText(tracetext, traceoutput.ToString)
        End If

        Return rowCount

    End Function

#End Region

    ''' <summary>
    ''' Exports the grid as delimited text, one CR LF separated line per row, with a first line of
    ''' column ids when header is "X". columns is "*" or a comma list of ids; spaces are ignored and
    ''' unknown ids skipped. A delimiter inside a cell becomes replaceDelimiter, so with the default
    ''' tab a cell "a&lt;TAB&gt;b" is written as "a b" and the columns stay aligned. The text is
    ''' returned, and also stored under textName if one is given.
    ''' </summary>
    Public Function CopyText(Optional ByVal textName As String = "", Optional ByVal columns As String = "*", Optional ByVal delimiter As String = vbTab, Optional ByVal replaceDelimiter As String = " ", Optional ByVal header As String = "", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing, Optional ByVal tracetext As String = "") As String

        Dim traceoutput As StringBuilder = Nothing
        If tracetext <> "" Then
            traceoutput = New StringBuilder
        End If

        If Not traceoutput Is Nothing Then
            traceoutput.AppendLine("GridControl.CopyText Trace")
            traceoutput.AppendLine("Parameter textName:" & textName)
            traceoutput.AppendLine("Reading Grid...")
            guixt.SetText(tracetext, traceoutput.ToString)
        End If

        If gridView Is Nothing Then
            gridView = guixt.getcontrol("grid", gridNo)
            If gridView Is Nothing Then
                If Not traceoutput Is Nothing Then traceoutput.AppendLine("Grid not found on screen. GridNo: " & gridNo.ToString)
                If tracetext <> "" Then guixt.SetText(tracetext, traceoutput.ToString)
                Return 0
            End If
        End If

        columns = columns.ToUpper

        Dim sb As New StringBuilder
        Dim colIds As New List(Of Integer)
        If columns = "*" Then
            'no col specified - use all cols
            For i As Integer = 1 To gridView.GetColCount()
                colIds.Add(i)
            Next
        Else
            For Each colId As String In columns.Replace(" ", "").Split(","c)
                Dim col As Integer = gridView.GetColPosFromID(colId.ToUpper)
                If col > 0 Then colIds.Add(col)
            Next
        End If

        If header.Trim.ToUpper = "X" Then
            For i As Integer = 0 To colIds.Count - 1
                If i > 0 Then sb.Append(delimiter)
                sb.Append(gridView.GetColIDFromPos(colIds(i)))
            Next
        End If

        'set inputscriptprocessing to manual after a control name has been checked
        guixt.NoInputscriptProcessing(True)

        Dim savedFirstVisibleRow As Integer = gridView.FirstVisibleRow

        For i As Integer = 1 To gridView.GetRowCount

            ' A line break is written before a row only when the buffer already holds something.
            ' Without a header the text starts directly with row 1; with one, the header ends the
            ' first line.
            If sb.Length > 0 Then sb.Append(vbCrLf)

            If Not traceoutput Is Nothing Then traceoutput.AppendLine("Load row Nr. " & i.ToString)

            LoadRow(gridView, i, False, traceoutput)

            For j As Integer = 0 To colIds.Count - 1
                If j > 0 Then sb.Append(delimiter)
                Dim cell As String = gridView.GetCellText(i, colIds(j))
                cell = cell.Replace(delimiter, replaceDelimiter)
                sb.Append(cell)
            Next

        Next

        gridView.FirstVisibleRow = savedFirstVisibleRow
        guixt.NoInputscriptProcessing(False)

        If textName <> "" Then
            guixt.SetText(textName, sb.ToString)
        End If

        If Not traceoutput Is Nothing Then
            ' The size is the character count divided by 1024, formatted with the N format, so
            ' 3072 characters show as 3.00.
            Dim textsize As Decimal = sb.ToString.Length / 1024
            traceoutput.AppendLine("All done. Returned text size: " & textsize.ToString("N") & " KB")
            guixt.SetText(tracetext, traceoutput.ToString)
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Copies grid rows into guixt variables named table.cell.column.n, where n counts written rows
    ''' from 1. A name in the form V[name] is reduced to name, so "V[orders]" and "orders" address
    ''' the same table. The result is the number of rows written: 0 when no grid is found or
    ''' selectedRows is "X" with nothing selected, and -1 when a row cannot be loaded.
    ''' </summary>
    Public Function GridToTable(ByVal tablename As String, Optional ByVal columns As String = "*", Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing,
                                Optional ByVal selectedRows As String = "", Optional ByVal maxRowCount As Integer = 0, Optional ByVal tracetext As String = "") As Integer

        Dim traceoutput As StringBuilder = Nothing
        If tracetext <> "" Then
            traceoutput = New StringBuilder
        End If

        If Not traceoutput Is Nothing Then
            traceoutput.AppendLine("GridControl.GridToTable Trace")
            traceoutput.AppendLine("Parameter tableName:" & tablename)
            traceoutput.AppendLine("Parameter columns:" & columns)
            If selectedRows <> "" Then traceoutput.AppendLine("Parameter selectedRows:" & selectedRows)
            If maxRowCount > 0 Then traceoutput.AppendLine("Parameter maxRowCount:" & maxRowCount)
            traceoutput.AppendLine("Reading Grid...")
            guixt.SetText(tracetext, traceoutput.ToString)
        End If

        If gridView Is Nothing Then
            gridView = guixt.getcontrol("grid", gridNo)
            If gridView Is Nothing Then
                If Not traceoutput Is Nothing Then traceoutput.AppendLine("Grid not found on screen. GridNo: " & gridNo.ToString)
                If tracetext <> "" Then guixt.SetText(tracetext, traceoutput.ToString)
                Return 0
            End If
        End If

        If tablename.ToLowerInvariant.StartsWith("v[") AndAlso tablename.EndsWith("]") Then
            tablename = tablename.Substring(2, tablename.Length - 3)
        End If

        Dim colIds As New List(Of Integer)
        Dim colNames As New List(Of String)
        ' With "*", each column is written under its id in lower case. A list entry may add an
        ' output name after a colon: "matnr:material" reads column MATNR and writes it as
        ' material. A colon at the very start or end is not taken as a separator, and unknown ids
        ' are skipped.
        If columns = "*" Then
            'no col specified - use all cols
            For i As Integer = 1 To gridView.GetColCount()
                colIds.Add(i)
                colNames.Add(gridView.GetColIDFromPos(i).ToLower)
            Next
        Else
            For Each colId As String In columns.Replace(" ", "").Split(","c)
                Dim outputname As String = colId
                Dim posOfColon As Integer = colId.IndexOf(":")
                If posOfColon > 0 And posOfColon < colId.Length - 1 Then
                    outputname = colId.Substring(posOfColon + 1)
                    colId = colId.Substring(0, posOfColon)
                End If
                Dim col As Integer = gridView.GetColPosFromID(colId.ToUpper)
                If col > 0 Then
                    colIds.Add(col)
                    colNames.Add(outputname)
                End If
            Next
        End If

        'set inputscriptprocessing to manual after a control name has been checked
        guixt.NoInputscriptProcessing(True)

        Dim selectedRowsList As List(Of String) = Nothing
        ' SelectedRowsColl is read once. Its zero-based entries, single numbers or ranges, are
        ' compared below against each 1-based rownr.
        If selectedRows = "X" Then
            'only selected rows are requested
            If gridView.SelectedRowsColl = "" Then
                guixt.NoInputscriptProcessing(False)
                Return 0
            End If
            selectedRowsList = gridView.SelectedRowsColl.Split(","c).ToList
        End If

        Dim savedFirstVisibleRow As Integer = gridView.FirstVisibleRow
        Dim governingRowCount As Integer = gridView.GetRowCount()

        If Not traceoutput Is Nothing Then
            traceoutput.AppendLine("Grid row count: " & governingRowCount.ToString)
        End If

        Dim rowCounter As Integer = 0

        For rownr As Integer = 1 To governingRowCount

            Dim loadThisRow As Boolean = True

            If selectedRows = "X" Then
                loadThisRow = False
                For Each selectedRow As String In selectedRowsList
                    If selectedRow.Contains("-") Then
                        Dim boundaries As String() = selectedRow.Split("-"c)
                        ' Entries are tried in order, and the first one covering rownr ends the
                        ' search; the entry "2-4" lets rows 3 to 5 pass.
                        loadThisRow = rownr >= CInt(boundaries(0)) + 1 And rownr <= CInt(boundaries(1)) + 1
                    Else
                        loadThisRow = rownr = CInt(selectedRow) + 1
                    End If
                    If loadThisRow Then Exit For
                Next
            End If

            If loadThisRow Then

                If Not traceoutput Is Nothing Then traceoutput.AppendLine("Load row Nr. " & rownr.ToString)

                ' A row that cannot be loaded stops the export with -1, and the variables already
                ' written for earlier rows stay set.
                If Not LoadRow(gridView, rownr, False, traceoutput) Then
                    guixt.NoInputscriptProcessing(False)
                    If tracetext <> "" Then
                        traceoutput.AppendLine("Terminateion, grid could not be fully loaded. Returning rowcount -1")
                        guixt.SetText(tracetext, traceoutput.ToString)
                    End If
                    Return -1
                End If

                rowCounter += 1

                For colCounter As Integer = 0 To colIds.Count - 1
                    guixt.SetVariable(tablename & ".cell." & colNames(colCounter) & "." & rowCounter.ToString, gridView.GetCellText(rownr, colIds(colCounter)))
                Next

                ' maxRowCount 0 never equals the counter after its first increment, so 0 means no
                ' limit. With 5, the loop ends right after the fifth written row.
                If rowCounter = maxRowCount Then Exit For

            End If

        Next

        gridView.FirstVisibleRow = savedFirstVisibleRow
        guixt.NoInputscriptProcessing(False)

        If Not traceoutput Is Nothing Then
            traceoutput.AppendLine("All done: " & rowCounter.ToString & " rows")
            guixt.SetText(tracetext, traceoutput.ToString)
        End If

        Return rowCounter

    End Function

    ''' <summary>
    ''' Counts toolbar buttons. Here the sentinel for all grids is -1, not 0 as in the column
    ''' methods: it scans grids 1 to 100 and stops at the first missing or invisible grid. A single
    ''' grid that exists but is not visible also gives 0.
    ''' </summary>
    Public Function GetButtonCount(Optional ByVal gridNo As Integer = 1) As Integer

        Dim grid As GridView
        Dim gridNoStart As Integer = gridNo
        If gridNo = -1 Then
            gridNoStart = 1
            gridNo = 100
        End If

        Dim butCnt As Integer = 0
        For i As Integer = gridNoStart To gridNo
            grid = guixt.getcontrol("grid", i)
            If grid Is Nothing Or guixt.controlIsVisible("grid", i) <> "X" Then Return butCnt
            butCnt += grid.GetToolBarButtonCount()
        Next

        Return butCnt

    End Function

    ''' <summary>
    ''' Describes one toolbar button, chosen by 1-based number, as a tab-separated line: type name,
    ''' id, text, G plus the grid number, tooltip, icon and checked state. The grid's toolbar
    ''' methods are 0-based, hence butNo - 1. Numbers outside 1..count give "".
    ''' </summary>
    Public Function GetButtonName(ByVal butNo As Integer, Optional ByVal gridNo As Integer = 1) As String
        'GridView (unterschiedliche - keine Standardkomponenten)

        Dim grid As GridView = guixt.getcontrol("grid", gridNo)
        If grid Is Nothing Then Return ""

        If butNo >= 1 AndAlso butNo <= grid.GetToolBarButtonCount Then
            Dim id As String = grid.GetToolBarButtonId(butNo - 1)
            Dim text As String = ixrefen.guixt.OCXUTF8(grid.GetToolBarButtonText(butNo - 1))
            Dim tooltip As String = ixrefen.guixt.OCXUTF8(grid.GetToolBarButtonQuickInfo(butNo - 1))
            Dim iconpath As String = grid.GetToolBarButtonIcon(butNo - 1)
            Dim buttype As Integer = grid.GetToolBarButtonType(butNo - 1)
            Dim checked As String = grid.GetToolBarButtonChecked(butNo - 1)
            Dim bt As String = ""

            ' Type codes 0 to 5 are named as listed; any other code leaves the type field empty.
            Select Case buttype
                Case 0
                    bt = "Button"
                Case 1
                    bt = "ButtonAndMenu"
                Case 5
                    bt = "Checkbox"
                Case 4
                    bt = "Group"
                Case 2
                    bt = "Menu"
                Case 3
                    bt = "Separator"
            End Select

            Return bt & vbTab & id & vbTab & text & vbTab & "G" & gridNo & vbTab & tooltip & vbTab & iconpath & vbTab & checked
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Presses a toolbar button found in three passes: by id, then by button text, then by tooltip,
    ''' each comparing trimmed values with butName upper-cased. The first pass upper-cases only
    ''' butName, so it finds ids stored in upper case; the other two upper-case both sides. The
    ''' button is pressed by its stored id, and "" means no pass found it.
    ''' </summary>
    Public Function ClickButton(ByVal butName As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing) As String
        'GridView (unterschiedliche - keine Standardkomponenten)

        If gridView Is Nothing Then
            gridView = guixt.getcontrol("grid", gridNo)
            If gridView Is Nothing Then Return ""
        End If

        If gridView Is Nothing Then Return ""

        For i As Integer = 0 To gridView.GetToolBarButtonCount - 1
            If gridView.GetToolBarButtonId(i) <> Nothing AndAlso
                gridView.GetToolBarButtonId(i).Trim = butName.ToUpper.Trim() Then
                'Clickbaren Button gefunden
                butName = gridView.GetToolBarButtonId(i)
                guixt.InvokeMethod(gridView, "PressToolBarButton", butName)
                Return "X"
            End If
        Next

        For i As Integer = 0 To gridView.GetToolBarButtonCount - 1
            If gridView.GetToolBarButtonId(i) <> Nothing Then
                If gridView.GetButtontext(i) <> Nothing AndAlso
                    gridView.GetButtonText(i).ToUpper.Trim() = butName.ToUpper.Trim() Then
                    'Clickbaren Button gefunden (über Namen aus Text)
                    butName = gridView.GetToolBarButtonId(i)
                    guixt.InvokeMethod(gridView, "PressToolBarButton", butName)
                    Return "X"
                End If
            End If
        Next

        For i As Integer = 0 To gridView.GetToolBarButtonCount - 1
            If gridView.GetToolBarButtonId(i) <> Nothing Then
                If gridView.GetButtontooltip(i) <> Nothing AndAlso
                       gridView.GetButtontooltip(i).ToUpper.Trim() = butName.ToUpper.Trim() Then
                    'Clickbaren Button gefunden (über Namen aus tooltip)
                    butName = gridView.GetToolBarButtonId(i)
                    guixt.InvokeMethod(gridView, "PressToolBarButton", butName)
                    Return "X"
                End If
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Opens a toolbar context button and picks an item from its menu. itemName must be exactly two
    ''' non-empty parts, "button.item", such as "MENU.2" or "MENU.ITEM". Anything else returns ""
    ''' before anything is pressed.
    ''' </summary>
    Public Function SelectMenuItem(ByVal itemName As String, Optional ByVal gridNo As Integer = 1, Optional ByVal gridView As GridView = Nothing, Optional ByVal delayMs As Integer = 100) As String

        If gridView Is Nothing Then
            gridView = guixt.getcontrol("grid", gridNo)
            If gridView Is Nothing Then Return ""
        End If

        If gridView Is Nothing Then Return ""

        Dim gridWindow As IntPtr = guixt.getcontrolwindow("grid", gridNo)
        Dim nameTokens As String() = itemName.Split("."c)
        If nameTokens.Length <> 2 OrElse nameTokens(0) = "" OrElse nameTokens(1) = "" Then Return ""

        guixt.NoInputscriptProcessing(True)
        ' After the press, it waits up to 400 × 50 ms (20 seconds) for guixt.popupmenu to become
        ' non-zero, then a further delayMs. Item selection goes ahead even if that wait ran out.
        guixt.InvokeMethod(gridView, "PressToolBarContextButton", nameTokens(0))

        Dim counter As Integer = 0
        While guixt.popupmenu = 0 And counter < 400
            Threading.Thread.Sleep(50)
            counter += 1
        End While

        Threading.Thread.Sleep(delayMs)

        ' Input script processing is switched back before the item is chosen, so the selection
        ' itself falls outside the switched section.
        guixt.NoInputscriptProcessing(False)

        Dim i As Integer = 0
        ' A canonical positive number picks by position: "2" sends VK_DOWN twice, then VK_ENTER.
        If Integer.TryParse(nameTokens(1), i) AndAlso i > 0 AndAlso i.ToString = nameTokens(1) Then
            While i > 0
                guixt.Enter(gridWindow, ixrefen.guixt.VirtualKey.VK_DOWN)
                i -= 1
            End While
            guixt.Enter(gridWindow, ixrefen.guixt.VirtualKey.VK_ENTER)
        Else
            ' A non-numeric item is chosen by id through SelectContextMenuItem, followed by a left
            ' button down and up posted to the grid window with lParam 0.
            guixt.InvokeMethod(gridView, "SelectContextMenuItem", nameTokens(1))
            Dim lParam As UInteger = guixt.MakeDWord(0, 0)
            ixrefen.guixt.PostMessage(gridWindow, ixrefen.guixt.WM_LBUTTONDOWN, &H1, lParam)
            ixrefen.guixt.PostMessage(gridWindow, ixrefen.guixt.WM_LBUTTONUP, &H1, lParam)
        End If

        Return "X"

    End Function

    ''' <summary>
    ''' Focuses the grid's child window of class SAPALVGrid and sends it Enter, passing wait on to
    ''' guixt.Enter. The result is "" when that window is not found.
    ''' </summary>
    Public Function pressEnter(Optional ByVal gridNo As Integer = 1, Optional ByVal wait As Boolean = False) As String

        Dim w As IntPtr = guixt.getcontrolwindow("grid", gridNo)
        Dim g As IntPtr = guixt.SearchChildWindowByClassname(w, "SAPALVGrid")
        If g = 0 Then Return ""
        guixt.SetFocus(g)
        guixt.Enter(g, ixrefen.guixt.VirtualKey.VK_ENTER, wait)
        Application.DoEvents()

        Return "X"

    End Function

    ''' <summary>
    ''' Focuses the grid's window by number; a zero handle means there is no window, and the result
    ''' is "".
    ''' </summary>
    Public Function SetFocus(Optional ByVal gridNo As Integer = 1) As String

        Dim w As IntPtr = guixt.getcontrolwindow("grid", gridNo)
        If w = 0 Then Return ""

        guixt.SetFocus(w)
        Return "X"

    End Function

End Class
