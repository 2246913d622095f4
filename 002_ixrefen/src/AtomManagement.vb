' Wraps the Windows global atom table through kernel32's ANSI functions as shared calls: a string
' is added or found to get its atom number, and that number is later used to read the string back
' or delete it.
Imports System.Runtime.InteropServices

Public Class AtomManagement
    Private Declare Function GlobalAddAtom Lib "kernel32.dll" Alias "GlobalAddAtomA" (ByVal lpString As String) As Integer
    Private Declare Function GlobalFindAtom Lib "kernel32.dll" Alias "GlobalFindAtomA" (ByVal lpString As String) As Integer
    Private Declare Function GlobalDeleteAtom Lib "kernel32.dll" (ByVal nAtom As Integer) As Integer
    Private Declare Function GlobalGetAtomName Lib "kernel32.dll" Alias "GlobalGetAtomNameA" (ByVal nAtom As Integer, _
                        ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    Public Shared Function AddAtom(TheString As String) As Integer
        TheString = TheString & vbNullChar
        AddAtom = GlobalAddAtom(TheString)
    End Function

    Public Shared Function FindAtom(TheString As String) As Integer
        TheString = TheString & vbNullChar
        FindAtom = GlobalFindAtom(TheString)
    End Function

    Public Shared Sub DeleteAtom(TheAtom As Integer)
        GlobalDeleteAtom(TheAtom)
    End Sub

    Public Shared Function GetAtomName(AtomID As Integer) As String
        Dim ThisAtomName As String
        Dim AtomNameSize As Integer

        ' GlobalGetAtomName fills this 255-space buffer and returns how many characters it copied;
        ' for a copied length of 6, only the first 6 characters are kept.
        ThisAtomName = Space(255)
        AtomNameSize = GlobalGetAtomName(AtomID, ThisAtomName, 255)
        If AtomNameSize = 0 Then
            GetAtomName = ""         ' Invalid atom name.
            Exit Function
        End If
        GetAtomName = ThisAtomName.Substring(0, AtomNameSize)    ' Get valid part of string.
    End Function

End Class
