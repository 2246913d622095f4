' Stand-in for the object types of the framework that hosts sapguisession in its own process (user
' session with messages and event log, objects with slots, folders of objects).
Namespace S10Net

    Public Class session
        Public Property Language As String = "en"
        Public Property SessionID As String = "1"
        Public Property User As String = Environment.UserName
        Public ReadOnly Property ic As New SessionInterface
    End Class

    ''' <summary>What the session shows and logs: "I title: text", "E title: text", "L text".</summary>
    Public Class SessionInterface
        Public ReadOnly Lines As New List(Of String)

        Public Sub InfoMessage(title As String, text As String)
            Lines.Add("I " & title & ": " & text)
        End Sub

        Public Sub ErrorMessage(title As String, text As String)
            Lines.Add("E " & title & ": " & text)
        End Sub

        Public Sub LogEvent(text As String)
            Lines.Add("L " & text)
        End Sub
    End Class

    Public Class Slot
        Public Property Name As String
        Public Property Value As Object
    End Class

    ''' <summary>An object with named slots; SlotByIndex counts from 1.</summary>
    Public Class Any
        Public Shared Property UserSession As New session
        Public ReadOnly Property ic As AnyInterface

        Public Sub New(ParamArray slotNames As String())
            ic = New AnyInterface(slotNames.Select(Function(n) New Slot With {.Name = n}).ToList())
        End Sub
    End Class

    Public Class AnyInterface
        Public ReadOnly Slots As List(Of Slot)

        Friend Sub New(slots As List(Of Slot))
            Me.Slots = slots
        End Sub

        Public Function SlotByIndex(index As Integer) As Slot
            Return If(index >= 1 AndAlso index <= Slots.Count, Slots(index - 1), Nothing)
        End Function

        Public Function SlotByName(name As String) As Slot
            Return Slots.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>A folder of objects that all have the folder's slots.</summary>
    Public Class Folder
        Private ReadOnly slotNames As String()
        Public ReadOnly Rows As New List(Of Any)

        Public Sub New(ParamArray slotNames As String())
            Me.slotNames = slotNames
        End Sub

        Public Sub Clear()
            Rows.Clear()
        End Sub

        Public Function AddNew() As Any
            Dim a As New Any(slotNames)
            Rows.Add(a)
            Return a
        End Function
    End Class

End Namespace
