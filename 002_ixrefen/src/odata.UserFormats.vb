' Translates short user format codes into .NET date and time patterns and number separators, with
' a fallback for every unrecognized code. DecodeDateFormat returns its pattern, while
' DecodeTimeFormat and DecodeNumberFormat hand results back through ByRef parameters that match
' the properties of UserFormatSettings. BatchOperationResult holds the status, body and headers of
' one batch operation and reads its ETag from those headers.
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Forms
Imports S10Net
Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization
Imports System.Web.Script.Serialization

Partial Public Class odata


    Public Function DecodeDateFormat(ByVal code As String, ByVal language As String) As String 'decode dateformat code to .net format
        Dim retval As String

        Select Case code
            Case "1"
                retval = "dd.MM.yyyy"
            Case "2"
                retval = "MM/dd/yyyy"
            Case "3"
                retval = "MM-dd-yyyy"
            Case "4"
                retval = "yyyy.MM.dd"
            Case "5"
                retval = "yyyy/MM/dd"
            Case "6"
                retval = "yyyy-MM-dd"
            ' Unknown codes, the empty string and Nothing all fall back to the same pattern as
            ' code "6".
            Case Else
                retval = "yyyy-MM-dd"
        End Select

        Return retval
    End Function


    Private Sub DecodeTimeFormat(
    ByVal code As String,
    ByRef timeFormat As String,
    ByRef timeShortFormat As String,
    ByRef TimeHoursFrom0 As Boolean,
    ByRef TimeFormatInfo As DateTimeFormatInfo)

        ' Nothing becomes an empty string and padding is removed, so " 2 " matches case "2".
        code = If(code, "").Trim()

        ' The invariant culture's format info is read-only, so a writable clone is needed before
        ' the designators can be changed; the invariant culture itself stays untouched.
        Dim usInfo As DateTimeFormatInfo = DirectCast(
        CultureInfo.InvariantCulture.DateTimeFormat.Clone(),
        DateTimeFormatInfo)

        TimeHoursFrom0 = False

        Select Case code
            Case "1"
                timeFormat = "hh:mm:ss tt"
                timeShortFormat = "hh:mm tt"

            Case "2"
                timeFormat = "hh:mm:ss tt"
                timeShortFormat = "hh:mm tt"
                usInfo.AMDesignator = "am"
                usInfo.PMDesignator = "pm"

            Case "3"
                ' Codes 3 and 4 use the same patterns as codes 1 and 2 and differ only in this
                ' flag.
                TimeHoursFrom0 = True
                timeFormat = "hh:mm:ss tt"
                timeShortFormat = "hh:mm tt"

            Case "4"
                TimeHoursFrom0 = True
                timeFormat = "hh:mm:ss tt"
                timeShortFormat = "hh:mm tt"
                usInfo.AMDesignator = "am"
                usInfo.PMDesignator = "pm"

            Case Else
                timeFormat = "HH:mm:ss"
                timeShortFormat = "HH:mm"
        End Select

        ' Returned for every code, even the 24-hour default, which leaves the designators
        ' unchanged.
        TimeFormatInfo = usInfo

    End Sub


    Private Sub DecodeNumberFormat(ByVal code As String, ByRef decimalseparator As String, ByRef groupseparator As String)

        ' Matching is case-sensitive and the code is not trimmed, so "x" gets the default
        ' separators.
        Select Case code
            Case "X"
                ' For example, with code "X" one thousand two hundred thirty-four and a half is
                ' written 1,234.5; with "Z" it is written 1 234,5.
                decimalseparator = "."
                groupseparator = ","
            Case "Y"
                decimalseparator = ","
                groupseparator = "."
            Case "Z"
                decimalseparator = ","
                groupseparator = " "
            Case Else
                decimalseparator = ","
                groupseparator = "."
        End Select

    End Sub


    Public Class BatchOperationResult

        Public Sub New()
            ' The case-insensitive comparer lets the ETag lookup also match a header stored as
            ' "etag".
            Headers = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Property HttpStatus As String
        Public Property Success As Boolean
        Public Property Body As String
        Public Property Headers As Dictionary(Of String, String)

        Public ReadOnly Property ETag As String
            Get
                Dim value As String = Nothing
                If Not Headers.TryGetValue("ETag", value) Then
                    Return Nothing
                End If
                Return value
            End Get
        End Property

    End Class

    Private Class ParameterVariable
        Public Property name As String
        Public Property value As Object
    End Class
End Class


Public Class UserFormatSettings
    Public Property DateFormat As String
    Public Property TimeFormat As String
    Public Property TimeShortFormat As String
    Public Property DecimalSeparator As String
    Public Property GroupSeparator As String
    Public Property Language As String
    Public Property TimeZone As String
    Public Property TimeHoursFrom0 As Boolean
    Public Property timeFormatInfo As DateTimeFormatInfo
End Class
