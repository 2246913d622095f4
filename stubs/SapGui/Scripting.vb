' Stand-in for SAP GUI Scripting (type library SAPFEWSELib): application, connections, sessions,
' windows, status bar and the screen elements, over the screen model that StandIn.ScreenModel loads.
Namespace SAPFEWSELib

    Public Enum GuiComponentType
        GuiUnknown = -1
        GuiComponent = 0
        GuiVComponent = 1
        GuiVContainer = 2
        GuiApplication = 10
        GuiConnection = 11
        GuiSession = 12
        GuiFrameWindow = 20
        GuiMainWindow = 21
        GuiModalWindow = 22
        GuiMessageWindow = 23
        GuiLabel = 30
        GuiTextField = 31
        GuiCTextField = 32
        GuiPasswordField = 33
        GuiComboBox = 34
        GuiOkCodeField = 35
        GuiButton = 40
        GuiRadioButton = 41
        GuiCheckBox = 42
        GuiStatusPane = 43
        GuiCustomControl = 50
        GuiContainerShell = 51
        GuiBox = 62
        GuiContainer = 70
        GuiSimpleContainer = 71
        GuiScrollContainer = 72
        GuiListContainer = 73
        GuiUserArea = 74
        GuiSplitterContainer = 75
        GuiTableControl = 80
        GuiTableColumn = 81
        GuiTableRow = 82
        GuiTabStrip = 90
        GuiTab = 91
        GuiScrollbar = 100
        GuiToolbar = 101
        GuiTitlebar = 102
        GuiStatusbar = 103
        GuiMenu = 110
        GuiMenubar = 111
        GuiCollection = 120
        GuiSessionInfo = 121
        GuiShell = 122
        GuiGOSShell = 123
        GuiSplitterShell = 124
        GuiDialogShell = 125
        GuiDockShell = 126
        GuiContextMenu = 127
        GuiComponentCollection = 128
        GuiVHViewSwitch = 129
    End Enum

    Public Class GuiComponentCollection
        Implements IEnumerable
        Protected ReadOnly list As New List(Of Object)

        Public Sub New()
        End Sub

        Friend Sub New(items As IEnumerable)
            For Each o In items
                list.Add(o)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return list(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class GuiCollection
        Inherits GuiComponentCollection

        Public Sub New()
        End Sub

        Friend Sub New(items As IEnumerable)
            MyBase.New(items)
        End Sub

        Public Sub Add(item As Object)
            list.Add(item)
        End Sub
    End Class

    Public Class GuiComponent
        Public Property Name As String = ""
        Public Property Type As String = "GuiComponent"
        Public Property TypeAsNumber As Integer
        Public Property Parent As Object
        Friend IdPart As String = ""

        Public Overridable ReadOnly Property ContainerType As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property Id As String
            Get
                Dim p = TryCast(Parent, GuiComponent)
                Return If(p Is Nothing, "", p.Id) & "/" & IdPart
            End Get
        End Property

        ''' <summary>The session the component belongs to (Nothing above it).</summary>
        Friend ReadOnly Property OwnerSession As GuiSession
            Get
                Dim c As Object = Me
                Do While c IsNot Nothing AndAlso Not TypeOf c Is GuiSession
                    c = DirectCast(c, GuiComponent).Parent
                Loop
                Return c
            End Get
        End Property
    End Class

    Public Class GuiVComponent
        Inherits GuiComponent
        Protected textValue As String = ""
        Public Property Changeable As Boolean = True
        Public Property ScreenTop As Integer
        Public Property ScreenLeft As Integer
        Public Property Height As Integer = 1
        Public Property IconName As String = ""
        ''' <summary>Model action run by Press / Select / double click (F2) on the element.</summary>
        Friend Action As IDictionary(Of String, Object)

        Public Overridable Property Text As String
            Get
                Return textValue
            End Get
            Set(value As String)
                textValue = value
            End Set
        End Property

        Friend Sub InitText(value As String)
            textValue = value
        End Sub

        Public Sub SetFocus()
            Dim s = OwnerSession
            If s IsNot Nothing Then s.Focused = Me
        End Sub

        Protected Sub Perform(Optional value As String = Nothing)
            Dim s = OwnerSession
            If s IsNot Nothing Then s.RunAction(Action, If(value, Text))
        End Sub
    End Class

    Public Class GuiVContainer
        Inherits GuiVComponent
        Friend ReadOnly Items As New List(Of GuiComponent)

        Public Overrides ReadOnly Property ContainerType As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property Children As GuiComponentCollection
            Get
                Return New GuiComponentCollection(Items)
            End Get
        End Property

        Friend Sub Add(c As GuiComponent)
            c.Parent = Me
            Items.Add(c)
        End Sub

        ''' <summary>The child with the id segment part (e.g. "usr", "ctxtVBAK-VBELN"), or Nothing.</summary>
        Friend Overridable Function FindChild(part As String) As GuiComponent
            For Each c As GuiComponent In Children
                If String.Equals(c.IdPart, part, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Public Function FindById(id As String, Optional raise As Boolean = True) As Object
            Dim c As GuiComponent = Me
            For Each part In id.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim v = TryCast(c, GuiVContainer)
                c = If(v Is Nothing, Nothing, v.FindChild(part))
                If c Is Nothing Then Exit For
            Next
            If c Is Nothing AndAlso raise Then Throw New Runtime.InteropServices.COMException("The control could not be found by id.")
            Return c
        End Function

        Public Function FindAllByNameEx(name As String, type As Integer) As GuiComponentCollection
            Dim found As New List(Of GuiComponent)
            Collect(Me, found, Function(c) c.TypeAsNumber = type AndAlso String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            Return New GuiComponentCollection(found)
        End Function

        Private Shared Sub Collect(cont As GuiVContainer, found As List(Of GuiComponent), match As Func(Of GuiComponent, Boolean))
            For Each c As GuiComponent In cont.Children
                If match(c) Then found.Add(c)
                Dim v = TryCast(c, GuiVContainer)
                If v IsNot Nothing Then Collect(v, found, match)
            Next
        End Sub
    End Class

    <Runtime.InteropServices.ComVisible(True), Runtime.InteropServices.ProgId("SapGui.ScriptingCtrl.1")>
    Public Class GuiApplication
        Inherits GuiVContainer
        ''' <summary>The connections of the running SAP GUI (one per process, shared by every instance).</summary>
        Friend Shared ReadOnly Running As New List(Of GuiComponent)
        ''' <summary>
        ''' Only a stored flag in this stub, which nothing reads. In SAP GUI, setting it to False
        ''' turns off the input history of the entry fields.
        ''' </summary>
        Public Property HistoryEnabled As Boolean = True

        Public Sub New()
            Type = "GuiApplication"
            TypeAsNumber = GuiComponentType.GuiApplication
            IdPart = "app"
        End Sub

        Public Overrides ReadOnly Property Children As GuiComponentCollection
            Get
                SyncLock Running
                    Return New GuiComponentCollection(Running.ToList())
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Connections As GuiComponentCollection
            Get
                Return Children
            End Get
        End Property

        Public Function GetScriptingEngine() As GuiApplication
            Return Me
        End Function

        ''' <summary>Opens a connection on the loaded model: one session on its logon screen.</summary>
        Public Function OpenConnectionByConnectionString(connectString As String, Optional sync As Boolean = True, Optional raise As Boolean = True) As GuiConnection
            ' The connection string only shows up in the error text, and sync is ignored. The real
            ' method connects to the system the string names. Here every connection opens on the
            ' loaded model's logon screen.
            Dim model = StandIn.ScreenModel.Current
            If model Is Nothing Then
                If raise Then Throw New Runtime.InteropServices.COMException("SAP system is not reachable: " & connectString)
                Return Nothing
            End If
            Dim con = model.AddConnection()
            con.AddSession(Nothing, model.LogonScreen)
            Return con
        End Function
    End Class

    Public Class GuiConnection
        Inherits GuiVContainer
        Public Property DisabledByServer As Boolean
        Friend Model As StandIn.ScreenModel

        Public Sub New()
            Type = "GuiConnection"
            TypeAsNumber = GuiComponentType.GuiConnection
        End Sub

        Public ReadOnly Property Sessions As GuiComponentCollection
            Get
                Return Children
            End Get
        End Property

        ''' <summary>A new session, its main window shown in win (a new session window when Nothing).</summary>
        Friend Function AddSession(win As StandIn.Win, screenKey As String) As GuiSession
            Dim n = 0
            Do While Items.Any(Function(c) c.IdPart = "ses[" & n & "]")
                n += 1
            Loop
            If win Is Nothing Then win = StandIn.Windows.Create("SAP_FRONTEND_SESSION", "")
            Dim s As New GuiSession With {.IdPart = "ses[" & n & "]"}
            Add(s)
            s.Start(win, screenKey)
            Return s
        End Function

        Public Sub CloseSession(sessionId As String)
            Dim s = Items.FirstOrDefault(Function(c) c.Id = sessionId OrElse c.IdPart = sessionId)
            If s IsNot Nothing Then DirectCast(s, GuiSession).Close()
        End Sub

        Public Sub CloseConnection()
            For Each s In Items.ToList()
                DirectCast(s, GuiSession).Close()
            Next
            SyncLock GuiApplication.Running
                GuiApplication.Running.Remove(Me)
            End SyncLock
        End Sub
    End Class

    Public Class GuiSessionInfo
        Public Property Transaction As String = ""
        Public Property Program As String = ""
        Public Property ScreenNumber As Integer
        Public Property IsLowSpeedConnection As Boolean
    End Class

    Public Class GuiFrameWindow
        Inherits GuiVContainer
        Friend Win As StandIn.Win
        ''' <summary>The model screen shown in the window.</summary>
        Friend Screen As IDictionary(Of String, Object)
        Friend Maximized As Boolean

        Public ReadOnly Property Handle As Integer
            Get
                Return Win.Handle
            End Get
        End Property

        Public Overrides Property Text As String
            Get
                Return textValue
            End Get
            Set(value As String)
                textValue = value
                If Win IsNot Nothing Then Win.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Only sets the flag, and the window shown in Win keeps its size. The real
        ''' GuiFrameWindow.Maximize maximizes the window itself.
        ''' </summary>
        Public Sub Maximize()
            Maximized = True
        End Sub
    End Class

    Public Class GuiStatusbar
        Inherits GuiVComponent
        Public Property MessageType As String = ""
        Public Property MessageId As String = ""
        Public Property MessageNumber As String = ""
        Friend Parameters As String() = {}

        ''' <summary>Message parameter index (0-based), "" beyond the given ones.</summary>
        Public Function Item(index As Integer) As String
            Return If(index >= 0 AndAlso index < Parameters.Length, Parameters(index), "")
        End Function

        Friend Sub SetMessage(type As String, id As String, number As String, text As String, params As String())
            MessageType = type : MessageId = id : MessageNumber = number : Parameters = params
            For i = 0 To params.Length - 1
                text = text.Replace("&" & (i + 1), params(i))
            Next
            Me.Text = text
        End Sub
    End Class

    Public Class GuiTextField
        Inherits GuiVComponent

        Public Overrides Property Text As String
            Get
                Return textValue
            End Get
            Set(value As String)
                If Not Changeable Then Throw New Runtime.InteropServices.COMException("The field " & Name & " is not changeable.")
                textValue = value
            End Set
        End Property
    End Class

    Public Class GuiCTextField
        Inherits GuiTextField
    End Class

    Public Class GuiPasswordField
        Inherits GuiTextField
    End Class

    Public Class GuiComboBoxEntry
        Public Property Key As String = ""
        Public Property Value As String = ""
    End Class

    Public Class GuiComboBox
        Inherits GuiVComponent
        Friend ReadOnly EntryList As New List(Of GuiComboBoxEntry)
        Private keyValue As String = ""

        Public ReadOnly Property Entries As GuiCollection
            Get
                Return New GuiCollection(EntryList)
            End Get
        End Property

        Public Property Key As String
            Get
                Return keyValue
            End Get
            Set(value As String)
                If Not Changeable Then Throw New Runtime.InteropServices.COMException("The combo box " & Name & " is not changeable.")
                If Not EntryList.Any(Function(e) e.Key = value) Then Throw New Runtime.InteropServices.COMException("Key '" & value & "' is not an entry of " & Name & ".")
                keyValue = value
                Perform(value)
            End Set
        End Property

        Friend Sub InitKey(value As String)
            keyValue = value
        End Sub

        Public ReadOnly Property Value As String
            Get
                Dim e = EntryList.FirstOrDefault(Function(x) x.Key = keyValue)
                Return If(e Is Nothing, "", e.Value)
            End Get
        End Property

        Public Overrides Property Text As String
            Get
                Return Value
            End Get
            Set(v As String)
            End Set
        End Property
    End Class

    Public Class GuiRadioButton
        Inherits GuiVComponent
        Private sel As Boolean
        Friend Group As String = ""

        Public Property Selected As Boolean
            Get
                Return sel
            End Get
            Set(value As Boolean)
                If Not Changeable Then Throw New Runtime.InteropServices.COMException("The radio button " & Name & " is not changeable.")
                If value Then
                    For Each r In DirectCast(Parent, GuiVContainer).Items.OfType(Of GuiRadioButton)()
                        If r IsNot Me AndAlso r.Group = Group Then r.sel = False
                    Next
                    sel = True
                    Perform()
                End If
            End Set
        End Property

        Friend Sub InitSelected(value As Boolean)
            sel = value
        End Sub
    End Class

    Public Class GuiCheckBox
        Inherits GuiVComponent
        Private sel As Boolean

        Public Property Selected As Boolean
            Get
                Return sel
            End Get
            Set(value As Boolean)
                If Not Changeable Then Throw New Runtime.InteropServices.COMException("The check box " & Name & " is not changeable.")
                sel = value
                Perform()
            End Set
        End Property

        Friend Sub InitSelected(value As Boolean)
            sel = value
        End Sub
    End Class

    Public Class GuiButton
        Inherits GuiVComponent

        Public Sub Press()
            Perform()
        End Sub
    End Class

    Public Class GuiTabStrip
        Inherits GuiVContainer
        Public Property SelectedTab As GuiTab
    End Class

    ''' <summary>A tab page: only the selected one shows its content, as on the screen.</summary>
    Public Class GuiTab
        Inherits GuiVContainer

        Public Overrides ReadOnly Property Children As GuiComponentCollection
            Get
                Dim ts = TryCast(Parent, GuiTabStrip)
                If ts IsNot Nothing AndAlso ts.SelectedTab IsNot Me Then Return New GuiComponentCollection()
                Return MyBase.Children
            End Get
        End Property

        Public Sub [Select]()
            DirectCast(Parent, GuiTabStrip).SelectedTab = Me
            Perform()
        End Sub
    End Class

    Public Class GuiMenu
        Inherits GuiVContainer

        Public Sub [Select]()
            Perform()
        End Sub
    End Class

    Public Class GuiShell
        Inherits GuiVContainer
        Public Property SubType As String = ""
    End Class

End Namespace
