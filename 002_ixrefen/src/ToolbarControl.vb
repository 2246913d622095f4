Imports System.Runtime.InteropServices
Public Class ToolbarControl

    Public guixt As New guixt

    ''' <summary>
    ''' With 0, toolbars are scanned from 1 up to the first missing or hidden one, capped at 1000;
    ''' the two grid bar counts are always added, even when one toolbar is given.
    ''' </summary>
    Public Function GetButtonCount(Optional ByVal toolBarNo As Integer = 0) As Integer

        ' Always starts counting from 1 or given ToolbarControls
        Dim firstNo As Integer = toolBarNo
        Dim lastNo As Integer = toolBarNo
        If toolBarNo = 0 Then
            firstNo = 1
            lastNo = 1000
        End If

        ' Count button in GUI toolbars
        Dim num As Integer = 0

        ' First 2 button bar are directly in the GridControl object and RightButtons, actions = "contextButton")
        Dim grid As New GridControl
        num += grid.GetButtonCount(1)
        num += grid.GetButtonCount(2)

        ' Loop on all toolbars/rows
        For no As Integer = firstNo To lastNo
            Dim t As SAPTOOLBARLib.ISAPToolBar = guixt.getcontrol("toolbar", no)
            ' No more row found (or not visible)
            If t Is Nothing Or guixt.controlIsVisible("toolbar", no) <> "X" Then
                ' Toolbars after the first hidden one are not counted.
                Exit For
            End If

            ' buttons in new toolbar
            num += t.ButtonCount
        Next no

        ' Returns the number of buttons
        Return num

    End Function

    ''' <summary>
    ''' butNo is 1-based across grid bar 1, grid bar 2, then toolbars in order; each bar's count is
    ''' subtracted as it is passed. With grid bars of 3 and 2 buttons, butNo 7 is the second button
    ''' of toolbar 1.
    ''' </summary>
    Public Function GetButtonName(ByVal butNo As Integer, Optional ByVal toolBarNo As Integer = -1) As String

        ' Always starts counting from 1 or given ToolbarControls
        Dim firstNo As Integer = toolBarNo
        Dim lastNo As Integer = toolBarNo
        ' -1 scans everything, with position 0 standing for both grid bars; an explicit 0 searches
        ' only the grid bars.
        If toolBarNo = -1 Then
            firstNo = 0
            lastNo = 1000
        End If

        ' Loop on all toolbars/rows
        For no As Integer = firstNo To lastNo
            ' First 2 button bars are directly in the GridControl object and RightButtons, actions = "contextButton" 
            If no = 0 Then
                Dim gr As New GridControl()
                If butNo >= 1 AndAlso butNo <= gr.GetButtonCount(1) Then
                    Return gr.GetButtonName(butNo, 1)
                Else
                    butNo -= gr.GetButtonCount(1)
                    If butNo >= 1 AndAlso butNo <= gr.GetButtonCount(2) Then
                        Return gr.GetButtonName(butNo, 2)
                    End If
                    butNo -= gr.GetButtonCount(2)
                End If
            Else
                ' Get ToolbarControl window
                Dim t As SAPTOOLBARLib.ISAPToolBar = guixt.getcontrol("toolbar", no)
                ' No more row found (or not visible)
                If t Is Nothing Or guixt.controlIsVisible("toolbar", no) <> "X" Then
                    Return ""
                End If

                'buttons in new row
                If butNo >= 1 AndAlso butNo <= t.ButtonCount Then
                    ' Toolbar positions are 0-based, hence butNo - 1.
                    Dim id As String = guixt.MyTrim(t.GetButtonIdFromPosition(butNo - 1))
                    Dim txt As String = guixt.MyTrim(t.GetButtonText(butNo - 1))
                    Dim tooltip As String = guixt.MyTrim(t.GetButtonTooltip(butNo - 1))
                    Dim icon As String = guixt.MyTrim(t.GetButtonIcon(butNo - 1))
                    Dim buttontype As String = guixt.MyTrim(t.GetButtonType(butNo - 1))
                    Dim isChecked As String = t.GetButtonChecked(butNo - 1)
                    ' Tab-separated fields in this order: type, id, text, toolbar number, tooltip,
                    ' icon, checked state.
                    Return buttontype & vbTab & id & vbTab & txt & vbTab & no.ToString() & vbTab & tooltip & vbTab & icon & vbTab & isChecked
                Else
                    butNo -= t.ButtonCount
                End If
            End If
        Next no

        ' Not found
        Return ""

    End Function

    '------------------------------------------------------------
    ' Find the toolbar holding a button by id or tooltip
    '------------------------------------------------------------
    Private Function FindToolbar(ByRef butName As String, ByVal toolBarNo As Integer, ByRef containerHwnd As IntPtr) As SAPTOOLBARLib.ISAPToolBar
        ' Grid bars are not searched here; -1 scans toolbars from 1.
        Dim firstRow As Integer = toolBarNo
        Dim lastRow As Integer = toolBarNo
        If toolBarNo = -1 Then
            firstRow = 1
            lastRow = 1000
        End If
        For no As Integer = firstRow To lastRow
            Dim toolbar As SAPTOOLBARLib.ISAPToolBar = guixt.getcontrol("toolbar", no)
            ' The scan stops at the first missing toolbar; hidden toolbars are still searched.
            If toolbar Is Nothing Then Return Nothing
            ' First the ID
            For i As Integer = 0 To toolbar.ButtonCount - 1
                ' All ids of a toolbar are tried before its tooltips, but a tooltip match in an
                ' earlier toolbar wins over an id in a later one.
                If toolbar.GetButtonIdFromPosition(i) <> Nothing Then
                    If toolbar.GetButtonIdFromPosition(i).ToUpper.Trim() = butName.ToUpper.Trim() Then
                        ' containerHwnd is only written on a match; otherwise the caller's value
                        ' stays as it was.
                        containerHwnd = guixt.getcontrolwindow("toolbar", no)
                        Return toolbar
                    End If
                End If
            Next
            ' Then the Tooltip
            For i As Integer = 0 To toolbar.ButtonCount - 1
                If toolbar.GetButtonIdFromPosition(i) <> Nothing AndAlso toolbar.GetButtonTooltip(i) <> Nothing Then
                    If toolbar.GetButtonTooltip(i).ToUpper.Trim() = butName.ToUpper.Trim() Then
                        ' butName is replaced with the matching id, upper-cased and trimmed, so
                        ' the caller can open the menu by id.
                        butName = toolbar.GetButtonIdFromPosition(i).ToUpper.Trim()
                        containerHwnd = guixt.getcontrolwindow("toolbar", no)
                        Return toolbar
                    End If
                End If
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Per toolbar the order is id, then text, then tooltip, and Menu-type buttons are never
    ''' pressed; with -1, grid bar 1 is tried first and grid bar 2 is not tried.
    ''' </summary>
    Public Function ClickButton(ByVal butName As String, Optional ByVal toolBarNo As Integer = -1) As String

        ' Loop on all toolbars/rows
        Dim firstNo As Integer = toolBarNo
        Dim lastNo As Integer = toolBarNo
        If toolBarNo = -1 Then
            firstNo = 0
            lastNo = 1000
        End If
        For no As Integer = firstNo To lastNo

            ' First 2 button bars are directly in the GridControl object and RightButtons, actions = "contextButton" 
            If no = 0 Then
                Dim grid As New GridControl
                ' Click in button while scanning main buttons
                If grid.ClickButton(butName, 1, Nothing) = "X" Then Return "X"
                Continue For
            End If

            ' Get ToolbarControl window
            Dim t As SAPTOOLBARLib.ISAPToolBar = guixt.getcontrol("toolbar", no)
            ' The scan ends at the first missing toolbar; visibility is not checked here.
            If t Is Nothing Then Return ""

            'buttons in new row - First the ID
            For i As Integer = 0 To t.ButtonCount - 1
                If t.GetButtonIdFromPosition(i) <> Nothing Then
                    ' Both sides are compared in upper case, as in FindToolbar.
                    If t.GetButtonIdFromPosition(i).ToUpper.Trim() = butName.ToUpper.Trim() AndAlso t.GetButtonType(i) <> "Menu" Then
                        guixt.InvokeMethod(t, "PressButton", t.GetButtonIdFromPosition(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return "X"
                    End If
                End If
            Next i
            'buttons in new row - Then the text
            For i As Integer = 0 To t.ButtonCount - 1
                If t.GetButtonIdFromPosition(i) <> Nothing AndAlso
                    t.GetButtonText(i) <> Nothing AndAlso
                    t.GetButtonText(i).ToUpper.Trim() = butName.ToUpper.Trim() AndAlso t.GetButtonType(i) <> "Menu" Then
                    guixt.InvokeMethod(t, "PressButton", t.GetButtonIdFromPosition(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return "X"
                End If
            Next
            'buttons in new row - Then the tooltip
            For i As Integer = 0 To t.ButtonCount - 1
                If t.GetButtonIdFromPosition(i) <> Nothing AndAlso
                    t.GetButtonTooltip(i) <> Nothing AndAlso
                    t.GetButtonTooltip(i).ToUpper.Trim() = butName.ToUpper.Trim() AndAlso t.GetButtonType(i) <> "Menu" Then
                    guixt.InvokeMethod(t, "PressButton", t.GetButtonIdFromPosition(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return "X"
                End If
            Next
        Next no

        ' Not found
        Return ""

    End Function

    Public Function SelectMenuItem(ByVal itemName As String, Optional ByVal toolBarNo As Integer = -1, Optional ByVal delayMs As Integer = 100) As String
        Dim containerHwnd As IntPtr = Nothing


        ' Extracts button name and menuItem id (or number)
        Dim itemNames As String() = itemName.Split(".")
        ' itemName must be exactly "button.item" with both parts non-empty; a name with extra dots
        ' returns "".
        If itemNames.Length <> 2 OrElse itemNames(0) = "" OrElse itemNames(1) = "" Then Return ""

        ' Find toolbar
        Dim butName As String = itemNames(0)
        Dim toolbar As SAPTOOLBARLib.ISAPToolBar = FindToolbar(butName, toolBarNo, containerHwnd)
        If toolbar Is Nothing Then
            Dim grid As New GridControl()
            ' When no toolbar button matches, the whole dotted name is passed on to grid bar 1.
            Return grid.SelectMenuItem(itemName, 1, Nothing, delayMs)
        End If

        ' Open menu
        guixt.NoInputscriptProcessing(True)
        guixt.InvokeMethod(toolbar, "PressContextButton", butName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Wait until popupmenu is open
        Dim i As Integer = 0
        ' Polls every 50 ms up to 400 times, about 20 seconds, then continues even if no popup
        ' appeared.
        While guixt.popupmenu() = Nothing And i < 400
            System.Threading.Thread.Sleep(50)
            i += 1
        End While

        ' Adds a delay (default 100ms) to get the popupmenu buffered/completed
        System.Threading.Thread.Sleep(delayMs)
        guixt.NoInputscriptProcessing(False)

        Dim itemId As String = itemNames(1)
        ' A numeric item part is a position that the toolbar converts to a menu item id.
        If IsNumeric(itemId) Then
            itemId = guixt.InvokeMethod(toolbar, "GetMenuItemIdFromPosition", CInt(itemId), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        guixt.InvokeMethod(toolbar, "SelectMenuItem", itemId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Because invoke doesn't work with menus, then post a mouse event to activate the menu item
        Dim nullParam As UInteger = guixt.MakeDWord(0, 0)
        ' wParam 1 is MK_LBUTTON, and lParam
        ' 0 places the click at client point (0,0) of the container.
        guixt.PostMessage(containerHwnd, ixrefen.guixt.WM_LBUTTONDOWN, 1, nullParam) ' Mouse down
        guixt.PostMessage(containerHwnd, ixrefen.guixt.WM_LBUTTONUP, 1, nullParam) ' Then release the button

        ' Done without error
        Return "X"

    End Function

    ' The buffer address goes as a pointer-sized lParam.
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (hwnd As IntPtr, wMsg As Integer, wParam As UInt32, lParam As IntPtr) As Integer

    ' Pure P/Invoke toolbar struct use for button state retrieval
    <StructLayout(LayoutKind.Sequential)>
    Private Structure TBBUTTON
        ''' <summary>
        ''' Field order and sizes must match the native TBBUTTON filled by the message, or the copy
        ''' back reads the wrong bytes.
        ''' </summary>
        Public iBitmap As Integer
        Public idCommand As Integer
        Public fsState As Byte
        Public fsStyle As Byte
        Public bReserved1 As Byte
        Public bReserved2 As Byte
        Public dwData As IntPtr
        Public iString As IntPtr
    End Structure


    Private Function ButtonState(ByVal containerHwnd As UInt32, ByVal n As Integer) As TBBUTTON
        ' The toolbar window is taken as the first child three levels below the
        ' container.
        Dim subwin1 As IntPtr = guixt.GetWindow(New IntPtr(CLng(containerHwnd)), ixrefen.guixt.GW_CHILD)
        Dim subwin2 As IntPtr = guixt.GetWindow(subwin1, ixrefen.guixt.GW_CHILD)
        Dim subwin3 As IntPtr = guixt.GetWindow(subwin2, ixrefen.guixt.GW_CHILD)

        Dim button = New TBBUTTON
        Dim p_button = Marshal.AllocHGlobal(Marshal.SizeOf(button))

        Marshal.StructureToPtr(button, p_button, True)
        ' n is the button index and the buffer receives the
        ' TBBUTTON.
        SendMessage(subwin3, ixrefen.guixt.TB_GETBUTTON, CUInt(n), p_button)

        Dim retVal = Marshal.PtrToStructure(p_button, GetType(TBBUTTON))
        Marshal.FreeHGlobal(p_button)
        If retVal Is Nothing Then
            Return Nothing
        End If

        Return CType(retVal, TBBUTTON)
    End Function

End Class
