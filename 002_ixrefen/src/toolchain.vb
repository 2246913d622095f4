''' <summary>
''' A registry of named tools that can be invoked by name with a dictionary
''' of arguments.
''' </summary>
Public Class ToolChain

    ''' <summary>
    ''' Definition is the function schema handed out by Definitions; Handler receives the caller's
    ''' argument dictionary.
    ''' </summary>
    Private Class Tool
        Public Definition As Dictionary(Of String, Object)
        Public Handler As Func(Of Dictionary(Of String, Object), String)
    End Class

    ''' <summary>
    ''' Every access to _tools locks on the dictionary itself.
    ''' </summary>
    Private ReadOnly _tools As New Dictionary(Of String, Tool)()

    ''' <summary>Register a tool with a raw JSON properties string and optional required param names.</summary>
    Public Sub Register(name As String, description As String, propertiesJson As String, requiredNames As String(), handler As Func(Of Dictionary(Of String, Object), String))
        Dim params As New Dictionary(Of String, Object) From {
            {"type", "object"},
            {"properties", Json.Parse(propertiesJson)}
        }
        If requiredNames IsNot Nothing AndAlso requiredNames.Length > 0 Then
            ' The "required" key is only added when names are given; an empty array leaves it out.
            params("required") = New List(Of Object)(requiredNames)
        End If
        Register(name, description, params, handler)
    End Sub

    ''' <summary>Register a tool with a pre-parsed parameter schema dictionary.</summary>
    Public Sub Register(name As String, description As String, parametersSchema As Dictionary(Of String, Object), handler As Func(Of Dictionary(Of String, Object), String))
        Dim definition As New Dictionary(Of String, Object) From {
            {"type", "function"},
            {"function", New Dictionary(Of String, Object) From {
                {"name", name},
                {"description", description},
                {"parameters", parametersSchema}
            }}
        }
        SyncLock _tools
            ' Registering an existing name replaces the earlier tool.
            _tools(name) = New Tool() With {.Definition = definition, .Handler = handler}
        End SyncLock
    End Sub

    ''' <summary>Remove a tool by name.</summary>
    Public Function Remove(name As String) As Boolean
        SyncLock _tools
            Return _tools.Remove(name)
        End SyncLock
    End Function

    ''' <summary>Return all registered tool names joined by commas.</summary>
    Public Function Names() As String
        SyncLock _tools
            ' Order follows the dictionary's key enumeration, which is not guaranteed to be
            ' registration order.
            Return String.Join(",", _tools.Keys)
        End SyncLock
    End Function

    ''' <summary>Return the tool definitions for all registered tools.</summary>
    Friend Function Definitions() As List(Of Object)
        Dim defs As New List(Of Object)
        SyncLock _tools
            For Each t In _tools.Values
                ' The stored definition dictionaries themselves are added, so changes made by
                ' callers show in the registry.
                defs.Add(t.Definition)
            Next
        End SyncLock
        Return defs
    End Function

    ''' <summary>Execute a named tool with its arguments.</summary>
    Friend Function Execute(name As String, args As Dictionary(Of String, Object)) As String
        Dim tool As Tool = Nothing
        Dim exists As Boolean
        SyncLock _tools
            exists = _tools.TryGetValue(name, tool)
        End SyncLock
        If Not exists Then
            ' An unknown name and a handler exception both come back as text instead of being
            ' thrown.
            Return $"Unknown tool ""{name}""."
        End If
        Try
            ' The handler runs outside the lock, so it may call Register or Remove without
            ' blocking on itself.
            Return tool.Handler(args)
        Catch ex As Exception
            Return $"Tool ""{name}"" failed: {ex.Message}"
        End Try
    End Function

End Class
