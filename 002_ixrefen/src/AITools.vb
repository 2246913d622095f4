''' <summary>
''' The GuiXT transactions of one SAP GUI session as AI tools. The catalogue
''' {"tools":[{name, description, input_schema}]} is the GuiXT long text _aitools_;
''' a tool runs as the GuiXT process function of its name, with its arguments in
''' GuiXT variables of the same names. Everything goes through the guixt class,
''' for the session window that was current when the object was created.
''' </summary>
Public Class AITools

    Private Const CatalogText As String = "_aitools_"

    Private ReadOnly _hwnd As Integer
    Private ReadOnly _xt As New guixt
    Private _catalog As String
    Private _loaded As Boolean
    Private _tools As IList ' the tools of the last catalogue text that parsed

    Public Sub New()
        _hwnd = _xt.privhwndsession()
    End Sub

    ''' <summary>Names the session by its window, e.g. TAB_1234.</summary>
    Public ReadOnly Property SessionName As String
        Get
            Return "TAB_" & _hwnd
        End Get
    End Property

    ''' <summary>Lets the calling thread act for the session that created this object.</summary>
    Public Sub AttachThread()
        _xt.addThread(_hwnd)
    End Sub

    ''' <summary>Reads the catalogue from the GuiXT session again.</summary>
    Public Sub LoadTools()
        _catalog = _xt.GetText(CatalogText)
        _loaded = True
        ' A catalogue that does not parse leaves the tools of the last one that did, as ChatSession keeps them.
        Try
            _tools = Json.List(Json.AsObject(Json.Parse(_catalog)), "tools")
        Catch
        End Try
    End Sub

    ''' <summary>The catalogue JSON; "" when the session offers none.</summary>
    Public Function GetCatalog() As String
        If Not _loaded Then LoadTools()
        Return If(_catalog, "")
    End Function

    ''' <summary>
    ''' Runs the catalogue tool cmd in the session. Returns its result text, or the list when the
    ''' result is a JSON array.
    ''' </summary>
    Public Function Execute(cmd As String, args As Dictionary(Of String, Object)) As Object
        Dim tool As Dictionary(Of String, Object) = FindTool(cmd)
        If tool Is Nothing Then Throw New ArgumentException("Unknown command '" & cmd & "': the GuiXT tool catalog has no such tool.")
        ' Every declared parameter is set, so a value left from an earlier call never leaks in.
        Dim schema = Json.AsObject(If(tool.ContainsKey("input_schema"), tool("input_schema"), Nothing))
        Dim props = Json.AsObject(If(schema IsNot Nothing AndAlso schema.ContainsKey("properties"), schema("properties"), Nothing))
        If props IsNot Nothing Then
            For Each name As String In props.Keys
                _xt.SetVariable(name, "")
            Next
        End If
        If args IsNot Nothing Then
            For Each kv In args
                Dim v As String
                If kv.Value Is Nothing OrElse TypeOf kv.Value Is String OrElse TypeOf kv.Value Is ValueType Then
                    v = Convert.ToString(kv.Value, Globalization.CultureInfo.InvariantCulture)
                Else
                    v = Json.Serialize(kv.Value)
                End If
                _xt.SetVariable(kv.Key, v)
            Next
        End If
        Dim result As String = _xt.Process(CStr(tool("name")))
        If result IsNot Nothing AndAlso result.TrimStart().StartsWith("[") Then
            Try
                Dim list = TryCast(Json.Parse(result), IList)
                If list IsNot Nothing Then Return list
            Catch
            End Try
        End If
        Return result
    End Function

    Private Function FindTool(cmd As String) As Dictionary(Of String, Object)
        If String.IsNullOrEmpty(cmd) Then Return Nothing
        Dim catalog As String = GetCatalog()
        If catalog = "" Then Return Nothing
        If _tools Is Nothing Then Return Nothing
        For Each t In _tools
            Dim entry = Json.AsObject(t)
            If String.Equals(Json.Str(entry, "name"), cmd, StringComparison.OrdinalIgnoreCase) Then Return entry
        Next
        Return Nothing
    End Function

End Class
