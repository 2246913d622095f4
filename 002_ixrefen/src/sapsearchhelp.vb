''' <summary>
''' Carries the inputs and outputs of one search help call as public fields: the search help, a
''' technical name, a selected value, a modal flag, a field name, and twelve numbered name and value
''' slots in each of two sets. execute passes the whole object to a new ixrefen.guixt instance.
''' raiseValueSelected lets code outside the class fire ValueSelected with this same object.
''' </summary>
Public Class sapsearchhelp
    Public searchhelp As String
    Public techname As String
    Public selectedvalue As String
    Public modal As Boolean
    Public selname1 As String
    Public selname2 As String
    Public selname3 As String
    Public selname4 As String
    Public selname5 As String
    Public selname6 As String
    Public selname7 As String
    Public selname8 As String
    Public selname9 As String
    Public selname10 As String
    Public selname11 As String
    Public selname12 As String
    Public selvalue1 As String
    Public selvalue2 As String
    Public selvalue3 As String
    Public selvalue4 As String
    Public selvalue5 As String
    Public selvalue6 As String
    Public selvalue7 As String
    Public selvalue8 As String
    Public selvalue9 As String
    Public selvalue10 As String
    Public selvalue11 As String
    Public selvalue12 As String
    Public fieldname As String
    Public name1 As String
    Public name2 As String
    Public name3 As String
    Public name4 As String
    Public name5 As String
    Public name6 As String
    Public name7 As String
    Public name8 As String
    Public name9 As String
    Public name10 As String
    Public name11 As String
    Public name12 As String
    Public value1 As String
    Public value2 As String
    Public value3 As String
    Public value4 As String
    Public value5 As String
    Public value6 As String
    Public value7 As String
    Public value8 As String
    Public value9 As String
    Public value10 As String
    Public value11 As String
    Public value12 As String
    Public Event ValueSelected(ByVal sh As sapsearchhelp)

    Public Function execute(Optional ByVal techname As String = "")
        ' An empty argument keeps the techname already stored, so callers can set the field first
        ' and call execute() with no arguments.
        If techname <> "" Then Me.techname = techname
        Dim n As New ixrefen.guixt
        n.executeSearchhelp(Me)
        ' Once executeSearchhelp returns, the result is True; the function declares no type, so
        ' callers get it as Object.
        Return True
    End Function

    ''' <summary>
    ''' Visual Basic lets only the declaring class raise an event, so this public wrapper is how
    ''' outside code fires ValueSelected.
    ''' </summary>
    Public Sub raiseValueSelected()
        RaiseEvent ValueSelected(Me)
    End Sub
End Class
