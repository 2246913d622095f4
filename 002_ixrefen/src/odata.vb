' Partial odata class holding the session state for OData HTTP calls: the client and handler pair,
' connection and login settings, caches, row counters, per-request timings and the batch queue,
' plus shared helpers. Header variables flow from ParseHeaderVariables, which reads a JSON array
' or object, into ResolveHeaderVariables or ApplyHeaderVariables. Both convert each value through
' the CustomValueConverter and percent-encode it with EscapeHeaderValue. Dispose only deletes the
' tracked temp files, while httpdispose separately releases the client and handler. The remaining
' helpers hash text or bytes to lowercase hex and map between file extensions and MIME types.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions

Partial Public Class odata
    Implements IDisposable

    ''' <summary>
    ''' The handler and client are released together by httpdispose, which resets both fields to
    ''' Nothing.
    ''' </summary>
    Private sessionhttphandler As HttpClientHandler = Nothing
    Private sessionhttpclient As HttpClient = Nothing
    Private sessionserver As String = ""
    Private sessionhttpserver As String = ""
    Private sessionservice As String = ""
    Private sessionauthmode As String = ""
    Private sessionuser As String = ""
    Private sessionclient As String = ""
    Private sessionlanguage As String = ""
    Private sessionpassword As String = ""
    Private sessionticket As String = ""
    Private sessiontimeoutseconds As String = ""
    Private sessionnocertificatevalidation As String = ""
    ''' <summary>
    ''' Starts as Nothing, unlike the other session strings, which start empty.
    ''' </summary>
    Private sessioncsrfToken As String = Nothing
    Private sessionetag As String = ""
    Private sessionusersettings As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    ''' <summary>
    ''' Defaults apply until other values are set: year-month-day dates, dot as decimal separator,
    ''' comma as group separator, English and UTC.
    ''' </summary>
    Private sessionuserformatsettings As New UserFormatSettings With {.DateFormat = "yyyy-MM-dd", .DecimalSeparator = ".", .GroupSeparator = ",", .Language = "en", .TimeZone = "UTC"}
    Private sessioncache As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private transactioncache As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private transactioncache_id As String
    Private filecache As CacheManager = Nothing
    Private sessionTotalCount As Integer = 0
    Private sessionDeliveredCount As Integer = 0
    ' Network request durations and the rows each request delivered
    Private sessionRequestMs As List(Of Long)
    Private sessionRequestRows As List(Of Long)
    Private sessionValueObjects As List(Of Object)
    Private sessionExpandObjects As List(Of Dictionary(Of String, List(Of Dictionary(Of String, Object))))
    Private Const BatchDefaultTop As Integer = 999999
    ' batch mode started with CreateBatch
    ' batch mode left in: RequestBatch, DeleteBatch
    Private isBatching As Boolean = False
    Private batchQueue As New List(Of BatchOperation)
    Private lastBatchOps As List(Of BatchOperation) = Nothing
    Private lastBatchResults As List(Of BatchOperationResult) = Nothing
    Private batchservice As String = ""
    Private batchhttpmethod As HttpMethod = Nothing
    ' Flag whether all batched changes are treated like one UOW in one shared changeset (transactional) or each change has its own changeset and commit
    Private batchTransactional As Boolean = True
    ' Track temp files for cleanup
    Private TempFiles As New List(Of String)
    ''' <summary>
    ''' Lifting MaxJsonLength keeps large JSON texts, such as response bodies or header tables, from
    ''' failing on the serializer's default length limit.
    ''' </summary>
    Private serializer As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    ' Range limits for V2 date values (DateTimeOffset range)
    Private Const MinUnixMs As Long = -62135596800000L
    ''' <summary>
    ''' Together with MinUnixMs, this is the DateTimeOffset minimum and maximum expressed as
    ''' milliseconds since the Unix epoch, so counts outside it cannot become a date.
    ''' </summary>
    Private Const MaxUnixMs As Long = 253402300799999L

    ''' <summary>
    ''' Each delete is tried on its own and its exception is swallowed, so one locked file does not
    ''' stop the rest. The list is cleared afterwards even if some deletes failed, so those files
    ''' are not tried again.
    ''' </summary>
    Private Sub CleanupTempFiles()
        For Each file In TempFiles
            Try
                If IO.File.Exists(file) Then IO.File.Delete(file)
            Catch ex As Exception
            End Try
        Next
        TempFiles.Clear()
    End Sub

    ' Implement IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only temp files are removed here; the HTTP client and handler stay alive until
        ' httpdispose runs.
        CleanupTempFiles()
    End Sub
    ''' <summary>
    ''' Matches a quoted "\/Date(ms+offset)\/" literal, with or without the escaping backslashes.
    ''' Group 1 is the signed millisecond count and group 2 is the signed four-digit offset in minutes, e.g.
    ''' "\/Date(1700000000000+0100)\/" gives "1700000000000" and "+0100". A value without an offset
    ''' does not match.
    ''' </summary>
    Private Shared ReadOnly RxDateTimeOffset As Regex =
        New Regex("""\\?/Date\((-?\d+)([+-]\d{4})\)\\?/""", RegexOptions.Compiled)


    ''' <summary>
    ''' Matches whole words only, ignoring case: options "  nocache   Debug" and s "debug" split
    ''' into "nocache" and "Debug" and give True, but s "deb" gives False. An empty options string
    ''' splits into one empty word.
    ''' </summary>
    Public Shared Function check_option(options As String, s As String) As Boolean
        ' split into words; compare ignoring case
        Return Regex.Split(options.Trim(), "\s+").Any(Function(o) String.Equals(o, s, StringComparison.OrdinalIgnoreCase))
    End Function
    ''' <summary>
    ''' Hashes the UTF-8 bytes and turns BitConverter's "AB-CD-..." form into "abcd...", always 64
    ''' lowercase hex characters.
    ''' </summary>
    Private Shared Function ComputeSha256Hex(s As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(s))
            Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Same output format as the string overload, so hashing a string and hashing its UTF-8 bytes
    ''' give identical text.
    ''' </summary>
    Private Shared Function ComputeSha256Hex(data() As Byte) As String
        Using sha As SHA256 = SHA256.Create()
            Dim hash = sha.ComputeHash(data)
            Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' A single character above 127 makes the whole value percent-encoded as UTF-8, including ASCII
    ''' characters such as spaces: "Größe" becomes "Gr%C3%B6%C3%9Fe" and "a bü" becomes
    ''' "a%20b%C3%BC". Pure ASCII values, spaces included, pass through unchanged.
    ''' </summary>
    Public Function EscapeHeaderValue(value As String) As String
        ' Check if the value contains any non-ASCII characters
        Dim hasNonAscii As Boolean = False
        For Each c As Char In value
            If AscW(c) > 127 Then
                hasNonAscii = True
                Exit For
            End If
        Next

        If hasNonAscii Then
            ' Percent-encode the value if it contains non-ASCII characters
            Return Uri.EscapeDataString(value)
        Else
            ' No encoding needed for ASCII values
            Return value
        End If
    End Function

    ''' <summary>
    ''' The value is converted first and then escaped, so escaping applies to the converted text
    ''' rather than the raw input.
    ''' </summary>
    Private Sub AddRequestHeader(request As HttpRequestMessage, name As String, value As String, converter As CustomValueConverter)
        ' No attempt to validate the header is an odata business parameter
        Dim newvalue As String = converter.ConvertInputValue(name, value).ToString
        ' Escape header value if it contains non-ASCII characters
        Dim escapedValue As String = EscapeHeaderValue(newvalue)
        ' request.Headers refuses content headers such as Content-Type, so these go to the content
        ' headers. If the request has no content yet, the header is dropped without an error.
        If Not request.Headers.TryAddWithoutValidation(name, escapedValue) Then
            If request.Content IsNot Nothing Then request.Content.Headers.TryAddWithoutValidation(name, escapedValue)
        End If

    End Sub


    ' Helper to convert file extension to MIME type (aka content-type)
    Private Shared Function GetMimeTypeFromExtension(fileName As String) As String
        ' Lowercasing lets ".PDF" match. A name without an extension yields "" and falls through
        ' to application/octet-stream.
        Dim ext As String = IO.Path.GetExtension(fileName).ToLowerInvariant()
        Select Case ext
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".png" : Return "image/png"
            Case ".gif" : Return "image/gif"
            Case ".bmp" : Return "image/bmp"
            Case ".pdf" : Return "application/pdf"
            Case ".txt" : Return "text/plain"
            Case ".xml" : Return "application/xml"
            Case ".json" : Return "application/json"
            Case ".csv" : Return "text/csv"
            Case ".zip" : Return "application/zip"
            Case ".doc" : Return "application/msword"
            Case ".docx" : Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".xls" : Return "application/vnd.ms-excel"
            Case ".xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".mp4" : Return "video/mp4"
            Case ".mp3" : Return "audio/mpeg"
            Case Else : Return "application/octet-stream"
        End Select
    End Function
    Private Shared Function GetExtensionFromMimeType(mimeType As String) As String
        ' The MIME type is lowercased and trimmed before matching, and a Nothing type ends in Case
        ' Else. A value with parameters, such as "text/plain; charset=utf-8", matches no case and
        ' yields "".
        Select Case mimeType?.ToLowerInvariant().Trim()

            Case "image/jpeg" : Return ".jpg"
            Case "image/png" : Return ".png"
            Case "image/gif" : Return ".gif"
            Case "image/bmp" : Return ".bmp"
            Case "image/tiff" : Return ".tiff"
            Case "image/webp" : Return ".webp"
            Case "image/svg+xml" : Return ".svg"

            Case "application/pdf" : Return ".pdf"
            Case "text/plain" : Return ".txt"
            Case "application/xml", "text/xml" : Return ".xml"
            Case "application/json" : Return ".json"
            Case "text/csv" : Return ".csv"
            Case "text/html" : Return ".html"
            Case "application/zip" : Return ".zip"

            Case "application/msword" : Return ".doc"
            Case "application/vnd.openxmlformats-officedocument.wordprocessingml.document" : Return ".docx"
            Case "application/vnd.ms-excel" : Return ".xls"
            Case "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet" : Return ".xlsx"
            Case "application/vnd.ms-powerpoint" : Return ".ppt"
            Case "application/vnd.openxmlformats-officedocument.presentationml.presentation" : Return ".pptx"


            Case "video/mp4" : Return ".mp4"
            Case "audio/mpeg" : Return ".mp3"

            ' Generic binary content deliberately gets no extension, the same result as an unknown
            ' type.
            Case "application/octet-stream" : Return ""

            Case Else : Return ""
        End Select
    End Function


    ' Parses headervariables value into a list of (name, value) tuples
    ' Accepts JSON Array of {name,value} objects or JSON object (key:value)
    Public Function ParseHeaderVariables(guixt As guixt, headervariables As String) As List(Of (Name As String, Value As String))

        Dim result As New List(Of (Name As String, Value As String))
        ' An empty argument, an empty value from guixt.GetVariable or a whitespace-only value all
        ' give an empty list rather than an error.
        If headervariables = "" Then
            Return result
        End If

        ' Resolve potential #varname reference
        Dim hvValue As String = guixt.GetVariable(headervariables)
        If hvValue = "" Then
            Return result
        End If

        ' Try JSON-style parsing first
        Dim trimmed As String = hvValue.TrimStart()
        ' Only the leading-whitespace test uses the trimmed copy; the untrimmed hvValue is what
        ' gets deserialized.
        If trimmed = "" Then Return result

        ' The first non-blank character picks the format: '[{"name":"X-A","value":"1"}]' and
        ' '{"X-A":"1"}' both give the pair ("X-A", "1").
        Select Case trimmed(0)
            Case "["c
                ' JSON Array of header variable objects [{name:"n",value:"v"}]
                Dim headerVariablesArray As List(Of HeaderVariable)
                Try
                    headerVariablesArray = serializer.Deserialize(Of List(Of HeaderVariable))(hvValue)
                Catch ex As Exception
                    ' Parse failures are rethrown as ODataException, quoting the argument as
                    ' given, not the resolved JSON.
                    Throw New ODataException($"GuiXT: Invalid headervariables table '{headervariables}' - {ex.Message}")
                End Try

                If headerVariablesArray Is Nothing Then Return result
                For Each header In headerVariablesArray
                    ' Entries with a missing or empty name are skipped and a missing value becomes
                    ' "". Duplicate names are all kept, in array order.
                    If header.name IsNot Nothing AndAlso Not header.name = "" Then
                        result.Add((header.name, If(header.value, "")))
                    End If
                Next

            Case "{"c
                ' JSON object {"key":"value"}
                Dim headerVariablesDict As Dictionary(Of String, String)
                Try
                    headerVariablesDict = serializer.Deserialize(Of Dictionary(Of String, String))(hvValue)
                Catch ex As Exception
                    Throw New ODataException($"GuiXT: Invalid headervariables structure '{headervariables}' - {ex.Message}")
                End Try

                If headerVariablesDict Is Nothing Then Return result
                For Each kvp In headerVariablesDict
                    If Not kvp.Key = "" Then
                        result.Add((kvp.Key, If(kvp.Value, "")))
                    End If
                Next

            Case Else
                ' Anything other than an array or object is rejected, and the message names the
                ' offending first character.
                Throw New ODataException($"GuiXT: Invalid headervariables '{headervariables}' - expected JSON array or object, got '{trimmed(0)}'")
        End Select

        Return result

    End Function

    ' Resolves and converts all header variables, returning a list of (name, encodedValue) ready for use
    Public Function ResolveHeaderVariables(guixt As guixt, headervariables As String, converter As CustomValueConverter) As List(Of (Name As String, Value As String))
        ' Produces converted, escaped pairs without touching a request, using the same conversion
        ' and escaping as ApplyHeaderVariables.
        Dim resolved As New List(Of (Name As String, Value As String))

        ' Resolve expression and perform datatype conversion
        For Each kvp In ParseHeaderVariables(guixt, headervariables)
            Dim value As String = converter.ConvertInputValue(kvp.Name, kvp.Value).ToString()
            resolved.Add((kvp.Name, EscapeHeaderValue(value)))
        Next
        Return resolved
    End Function

    ''' <summary>
    ''' Call after request.Content is set, or content-type headers from the variables are lost in
    ''' AddRequestHeader.
    ''' </summary>
    Private Sub ApplyHeaderVariables(request As HttpRequestMessage, guixt As guixt, headervariables As String, converter As CustomValueConverter)
        For Each kvp In ParseHeaderVariables(guixt, headervariables)
            AddRequestHeader(request, kvp.Name, kvp.Value, converter)
        Next
    End Sub

    ''' <summary>
    ''' Each field is set to Nothing after disposal, so calling this again does nothing.
    ''' </summary>
    Private Sub httpdispose()
        If sessionhttpclient IsNot Nothing Then
            sessionhttpclient.Dispose()
            sessionhttpclient = Nothing
        End If
        If sessionhttphandler IsNot Nothing Then
            sessionhttphandler.Dispose()
            sessionhttphandler = Nothing
        End If
    End Sub


End Class
