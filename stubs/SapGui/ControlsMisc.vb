' Stand-in for the SAP GUI text edit (TEXTEDITLib), toolbar (SAPTOOLBARLib), picture (SAPIMAGELib)
' and HTML viewer (SAPHTMLCONTROLLib) controls as GuiXT hosts them.
Namespace StandIn

    ''' <summary>Text edit: lines end with a carriage return, as the control keeps them.</summary>
    Public Class TextEditStandIn
        Inherits HostedControl
        Implements TEXTEDITLib.ITextEditCtrl

        Public Sub New(d As IDictionary(Of String, Object))
            Text = ControlModel.Str(d, "text").Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            [ReadOnly] = ControlModel.Bool(d, "readonly", False)
        End Sub

        Protected Overrides ReadOnly Property WindowClass As String = "SAPTextEdit"

        Public Property Text As String
        Public Property TextModified As Boolean
        Public Property [ReadOnly] As Boolean Implements TEXTEDITLib.ITextEditCtrl.ReadOnly
    End Class

    ''' <summary>Toolbar: buttons by 0-based position, menus as popups; a click on the toolbar window
    ''' chooses the highlighted menu item.</summary>
    Public Class ToolbarStandIn
        Inherits HostedControl
        Implements SAPTOOLBARLib.ISAPToolBar

        Public ReadOnly Buttons As List(Of ToolbarButton)

        Public Sub New(d As IDictionary(Of String, Object))
            Buttons = ToolbarButton.List(If(d.ContainsKey("buttons"), d("buttons"), Nothing))
        End Sub

        Protected Overrides ReadOnly Property WindowClass As String = "SAPToolbar"

        Private Function Button(pos As Integer) As ToolbarButton
            If pos < 0 OrElse pos >= Buttons.Count Then Throw New ArgumentOutOfRangeException("button", pos, "no button at this position")
            Return Buttons(pos)
        End Function

        Private Function ButtonById(id As String) As ToolbarButton
            Dim b = Buttons.FirstOrDefault(Function(x) String.Equals(x.Id, id, StringComparison.OrdinalIgnoreCase))
            If b Is Nothing Then Throw New ArgumentException("no button " & id)
            Return b
        End Function

        Public ReadOnly Property ButtonCount As Integer Implements SAPTOOLBARLib.ISAPToolBar.ButtonCount
            Get
                Return Buttons.Count
            End Get
        End Property

        Public Function GetButtonIdFromPosition(pos As Integer) As String Implements SAPTOOLBARLib.ISAPToolBar.GetButtonIdFromPosition
            Return Button(pos).Id
        End Function

        Public Function GetButtonText(pos As Integer) As String Implements SAPTOOLBARLib.ISAPToolBar.GetButtonText
            Return Button(pos).Text
        End Function

        Public Function GetButtonTooltip(pos As Integer) As String Implements SAPTOOLBARLib.ISAPToolBar.GetButtonTooltip
            Return Button(pos).Tooltip
        End Function

        Public Function GetButtonIcon(pos As Integer) As String Implements SAPTOOLBARLib.ISAPToolBar.GetButtonIcon
            Return Button(pos).Icon
        End Function

        Public Function GetButtonType(pos As Integer) As String Implements SAPTOOLBARLib.ISAPToolBar.GetButtonType
            Return Button(pos).Type
        End Function

        Public Function GetButtonChecked(pos As Integer) As Boolean Implements SAPTOOLBARLib.ISAPToolBar.GetButtonChecked
            Return Button(pos).Checked
        End Function

        ''' <summary>Presses a button by id; a checkbox button toggles.</summary>
        Public Sub PressButton(id As String, ParamArray unused As Object())
            Dim b = ButtonById(id)
            If b.Type = "Checkbox" Then b.Checked = Not b.Checked
            Raise("PressButton " & b.Id)
        End Sub

        ''' <summary>Opens the button's menu; choosing an item raises "MenuItem button.item".</summary>
        Public Sub PressContextButton(id As String, ParamArray unused As Object())
            Dim b = ButtonById(id)
            OpenMenu(b.Menu, Sub(item) Raise("MenuItem " & b.Id & "." & item))
        End Sub

        ''' <summary>Id of the item at a position (from 1) of the open menu.</summary>
        Public Function GetMenuItemIdFromPosition(pos As Integer, ParamArray unused As Object()) As String
            If Menu Is Nothing OrElse pos < 1 OrElse pos > Menu.Items.Count Then Return ""
            Return Menu.Items(pos - 1).Id
        End Function

        ''' <summary>Highlights an item of the open menu; a click then chooses it.</summary>
        Public Sub SelectMenuItem(id As String, ParamArray unused As Object())
            If Menu Is Nothing Then Throw New InvalidOperationException("no menu open")
            Menu.Highlight(id)
        End Sub
    End Class

    Public Class ImageStandIn
        Inherits HostedControl
        Implements SAPIMAGELib.SAPImageCtrl

        Public Url As String

        Public Sub New(d As IDictionary(Of String, Object))
            Url = ControlModel.Str(d, "url")
        End Sub

        Protected Overrides ReadOnly Property WindowClass As String = "SAPImageCtrl"

        Public Function GetURL() As String Implements SAPIMAGELib.SAPImageCtrl.GetURL
            Return Url
        End Function
    End Class

    Public Class HtmlViewerStandIn
        Inherits HostedControl
        Implements SAPHTMLCONTROLLib.SAPHTMLControl

        Public Url As String

        Public Sub New(d As IDictionary(Of String, Object))
            Url = ControlModel.Str(d, "url")
        End Sub

        Protected Overrides ReadOnly Property WindowClass As String = "SAPHTMLControl"

        Public Function GetCurrentURL() As String Implements SAPHTMLCONTROLLib.SAPHTMLControl.GetCurrentURL
            Return Url
        End Function
    End Class
End Namespace
