Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Numerics
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web.Script.Serialization

Partial Public Class odata

    ''' <summary>
    ''' Writes one queued read part into its result variables and always returns "". The message
    ''' variable is cleared first, so it is non-empty afterwards only on error.
    ''' </summary>
    Public Function FetchReadBatchResult(op As BatchOperation, success As Boolean, jsonString As String) As String
        Dim guixt As New guixt

        If op.MessageVariable <> "" Then
            guixt.SetVariable(op.MessageVariable, "")
        End If

        ' An empty body counts as a failure even when the part reported success.
        If success = False OrElse String.IsNullOrEmpty(jsonString) Then
            ' GET failed for this part → clear targets, write message
            For Each varName In op.ResultArray
                If varName <> "" Then
                    guixt.SetVariable(varName, "")
                End If
            Next
            If op.MessageVariable <> "" Then
                guixt.SetVariable(op.MessageVariable, serializer.Serialize(ParseODataErrorBody(jsonString)))
            End If
            Return ""
        End If

        Dim totalResultCount As Integer = 0
        Dim deliveredResultCount As Integer = 0
        Dim expand As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))

        Dim jsonObject As Object
        If op.ExpandArray.Count = 0 Then
            jsonObject = ExtractResults(jsonString, totalResultCount, deliveredResultCount, Nothing, Nothing)
        Else
            ' One list is created per expand name, so the lookup below finds an entry for every
            ' name. Duplicate names share a single entry.
            For Each key In op.ExpandArray
                expand(key) = New List(Of Dictionary(Of String, Object))
            Next
            jsonObject = ExtractResults(jsonString, totalResultCount, deliveredResultCount, op.ExpandArray, expand)
        End If

        ' This total builds up across batch parts and is reset only by InitializeReadSession.
        sessionTotalCount += totalResultCount

        If op.SingleEntityUrl = False Then
            ' An empty top means no limit and an empty skip means 0. CInt throws on text that is
            ' not numeric.
            Dim requestedTop As Integer = If(op.RequestedTop <> "", CInt(op.RequestedTop), Integer.MaxValue)
            Dim requestedSkip As Integer = If(op.RequestedSkip <> "", CInt(op.RequestedSkip), 0)

            ' Batch mode cannot fetch follow-up pages, so an incomplete page clears every target
            ' instead of delivering a partial table. For example, skip 0 with 1000 of 2500 rows
            ' delivered and no top fails, while the same reply with top "1000" is accepted.
            If requestedSkip + deliveredResultCount < totalResultCount AndAlso deliveredResultCount < requestedTop Then
                For Each varName In op.ResultArray
                    If varName <> "" Then
                        guixt.SetVariable(varName, "")
                    End If
                Next

                If op.MessageVariable <> "" Then
                    Dim m As New SapMessageInfo With {
                        .code = "GuiXT",
                        .severity = "error",
                        .target = "",
                        .message = $"GuiXT: Read in Batch uncomplete - Server delivered {deliveredResultCount} of {totalResultCount} entities (no further loading possible in batch mode)."
                    }
                    guixt.SetVariable(op.MessageVariable, serializer.Serialize(m))
                End If
                Return ""
            End If
        End If

        ReduceColumns(jsonObject, op.MainColumnList)

        ' Field infos are looked up per target variable, so each output is converted with the
        ' field types of its own variable.
        Dim fieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, op.ResultArray(0))

        guixt.SetVariable(op.ResultArray(0), ConvertAndSerializeOutput(jsonObject, op.IsV2, op.Options, fieldInfos))

        ' ResultArray(i) pairs with ExpandArray(i - 1) and ColumnListArray(i); index 0 always
        ' holds the main entity.
        For i As Integer = 1 To op.ResultArray.Count - 1
            Dim expandName As String = op.ExpandArray(i - 1)
            Dim dicts As List(Of Dictionary(Of String, Object)) = expand(expandName)
            If dicts.Count > 1 Then
                ' Sorting runs with -expandordered or a global or per-variable distinct option.
                Dim distinct As Boolean = check_option(op.Options, "-expanddistinct") OrElse check_option(op.Options, "-expanddistinctignorecase") OrElse check_option(op.Options, "-" & op.ResultArray(i) & ".expanddistinct") OrElse check_option(op.Options, "-" & op.ResultArray(i) & ".expanddistinctignorecase")
                If check_option(op.Options, "-expandordered") OrElse distinct Then
                    Dim sortColumns As String() = op.ColumnListArray(i).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim ignoreCase As Boolean = check_option(op.Options, "-expanddistinctignorecase") OrElse check_option(op.Options, "-" & op.ResultArray(i) & ".expanddistinctignorecase")
                    ' Missing or Nothing values sort before any value. If either side is a String,
                    ' both sides are compared as text. Otherwise the default comparer is used,
                    ' which needs values of comparable types.
                    Dim rowComparison = New Comparison(Of Dictionary(Of String, Object))(Function(x As Dictionary(Of String, Object), y As Dictionary(Of String, Object)) As Integer
                                                                                            For Each col In sortColumns
                                                                                                Dim xc As Object = Nothing
                                                                                                Dim yc As Object = Nothing
                                                                                                x.TryGetValue(col, xc)
                                                                                                y.TryGetValue(col, yc)
                                                                                                Dim compareResult As Integer
                                                                                                If xc Is Nothing AndAlso yc Is Nothing Then
                                                                                                    compareResult = 0
                                                                                                ElseIf xc Is Nothing Then
                                                                                                    compareResult = -1
                                                                                                ElseIf yc Is Nothing Then
                                                                                                    compareResult = 1
                                                                                                ElseIf xc.GetType Is GetType(String) OrElse yc.GetType Is GetType(String) Then
                                                                                                    compareResult = String.Compare(CStr(xc), CStr(yc), ignoreCase)
                                                                                                Else
                                                                                                    compareResult = Comparer(Of Object).Default.Compare(xc, yc)
                                                                                                End If
                                                                                                ' The first column that differs decides the order;
                                                                                                ' later columns only break ties.
                                                                                                If compareResult < 0 Then Return -1
                                                                                                If compareResult > 0 Then Return 1
                                                                                            Next
                                                                                            Return 0
                                                                                        End Function)
                    ' List.Sort is not stable, so rows that are equal on every sort column may
                    ' come out in any order.
                    dicts.Sort(rowComparison)
                    If distinct Then
                        ' The distinct step receives the rows already sorted, with the same
                        ' columns and case rule used for sorting.
                        dicts = MakeDistinctTable(dicts, sortColumns, ignoreCase)
                    End If
                End If
            End If
            fieldInfos = determineFieldInfos(guixt, op.ResultArray(i))
            guixt.SetVariable(op.ResultArray(i), ConvertAndSerializeOutput(dicts, op.IsV2, op.Options, fieldInfos))
        Next

        Return ""
    End Function

    ' --- Batch collection and execution (generic ChangeSet/Operation engine) ---

#Region "Batch Request Body Building"

    ''' <summary>
    ''' Build multipart batch body for changeset operations.
    ''' Constructs one shared changeset boundary, puts all ops inside as a single
    ''' multipart/mixed part, followed by the closing batch boundary.
    ''' </summary>
    Public Function BuildBatchBody(ops As List(Of BatchOperation), batchBoundary As String, changesetBoundary As String, isChangeset As Boolean, isTransactional As Boolean, isV2 As Boolean) As String
        ' Content-Id values are numbered 1 to n in queue order. In transactional mode all
        ' operations share one changeset, so the server applies all of them or none.
        Dim sb As New System.Text.StringBuilder()

        If isChangeset = True Then
            If isTransactional = True Then
                ' One shared changeset boundary containing ALL changeset parts (atomic: all-or-nothing)
                sb.Append("--").Append(batchBoundary).Append(vbCrLf)
                sb.Append("Content-Type: multipart/mixed; boundary=").Append(changesetBoundary).Append(vbCrLf)
                sb.Append(vbCrLf)
                For i As Integer = 0 To ops.Count - 1
                    AppendRequestBatchPart(sb, changesetBoundary, ops(i), i + 1, isChangeset, isV2)
                Next
                ' The changeset's closing marker must come before the closing batch boundary
                ' below.
                sb.Append("--").Append(changesetBoundary).Append("--").Append(vbCrLf)
            Else
                ' Non-atomic: each operation in its own changeset (partial success allowed).
                ' Each changeset is a separate top-level part and shares the batch boundary.
                For i As Integer = 0 To ops.Count - 1
                    ' A fresh GUID in "N" format, 32 hex digits, gives each changeset its own
                    ' boundary.
                    Dim changesetBound As String = "changeset_" & System.Guid.NewGuid.ToString("N")
                    sb.Append("--").Append(batchBoundary).Append(vbCrLf)
                    sb.Append("Content-Type: multipart/mixed; boundary=").Append(changesetBound).Append(vbCrLf)
                    sb.Append(vbCrLf)
                    AppendRequestBatchPart(sb, changesetBound, ops(i), i + 1, isChangeset, isV2)
                    sb.Append("--").Append(changesetBound).Append("--").Append(vbCrLf)
                Next
            End If
        Else
            ' Read-only batch: no changesets
            For i As Integer = 0 To ops.Count - 1
                AppendRequestBatchPart(sb, batchBoundary, ops(i), i + 1, isChangeset, isV2)
            Next
        End If

        ' Closing batch boundary
        sb.Append("--").Append(batchBoundary).Append("--").Append(vbCrLf)
        Return sb.ToString()
    End Function


    ' Append request batch part with headers and body to the StringBuilder
    Private Sub AppendRequestBatchPart(sb As System.Text.StringBuilder, boundary As String, op As BatchOperation, contentId As Integer, isChangeset As Boolean, isV2 As Boolean)
        sb.Append("--").Append(boundary).Append(vbCrLf)
        sb.Append("Content-Type: application/http").Append(vbCrLf)
        sb.Append("Content-Transfer-Encoding: binary").Append(vbCrLf)
        ' OData V2 does not support Content-ID for changeset operations other than POST
        ' OData V2 does not support Content-ID for read operations inside batches
        If isV2 = False OrElse op.Mode = "POST" Then
            sb.Append("Content-Id: ").Append(contentId.ToString()).Append(vbCrLf)
        End If
        ' This blank line separates the MIME part headers from the embedded HTTP request.
        sb.Append(vbCrLf)
        ' OData V2 does not support PATCH method, use MERGE instead
        If isV2 = True AndAlso op.Mode = "PATCH" Then
            sb.Append("MERGE").Append(" ").Append(op.RelativeUrl).Append(" HTTP/1.1").Append(vbCrLf)
        Else
            ' Writes carry their own method; reads and Execute calls use the batch-wide one.
            sb.Append(If(op.Mode = "GET", batchhttpmethod.Method, op.Mode)).Append(" ").Append(op.RelativeUrl).Append(" HTTP/1.1").Append(vbCrLf)
        End If
        For Each item In op.Headers
            sb.Append(item.Item1).Append(": ").Append(item.Item2).Append(vbCrLf)
        Next
        If op.Body <> "" Then
            ' Ensure Content-Type is set for operations with a body (generated requests always have JSON bodies).
            ' Keep pre-set headers (e.g. "If-Match:*" from unlock, merge actions).
            If Not op.Headers.Any(Function(h) h.Item1.Equals("Content-Type", StringComparison.OrdinalIgnoreCase)) Then
                If isV2 = True Then
                    sb.Append("Content-Type: application/json").Append(vbCrLf)
                Else
                    ' IEEE754Compatible=true tells a V4 server that Int64 and Decimal values are
                    ' sent as JSON strings.
                    sb.Append("Content-Type: application/json;IEEE754Compatible=true").Append(vbCrLf)
                End If
            End If
        End If
        ' This blank line ends the request headers and is written even when there is no body.
        sb.Append(vbCrLf)
        If op.Body <> "" Then
            sb.Append(op.Body)
        End If
        sb.Append(vbCrLf)
    End Sub


#End Region

#Region "Batch Response Parsing"

    ''' <summary>
    ''' Extract boundary string from the Content-Type header (e.g. "multipart/mixed; boundary=xyz").
    ''' </summary>
    Public Function ExtractBoundary(response As HttpResponseMessage) As String
        Dim contentType As MediaTypeHeaderValue = response.Content.Headers.ContentType
        If contentType Is Nothing Then Return ""
        For Each param In contentType.Parameters
            If param.Name.Equals("boundary", StringComparison.OrdinalIgnoreCase) Then
                ' The boundary parameter may be quoted. An empty return makes ParseBatchResponse
                ' return an empty list.
                Return param.Value.Trim(""""c)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Recursive multipart response parser.
    ''' Splits by boundary. If a part has multipart/mixed (nested changeset), recurses with depth limit.
    ''' </summary>
    Public Function ParseBatchResponse(responseBody As String, boundary As String, expectedCount As Integer, Optional depth As Integer = 0) As List(Of BatchOperationResult)
        If depth > 10 Then
            Throw New InvalidOperationException("Batch response nesting too deep (>10) - possible parser bug")
        End If

        Dim results As New List(Of BatchOperationResult)()
        ' A missing boundary or body yields an empty list rather than an exception.
        If String.IsNullOrEmpty(boundary) OrElse String.IsNullOrEmpty(responseBody) Then
            Return results
        End If

        ' Split on start-of-line boundary markers, so boundary substrings
        ' inside embedded JSON bodies are not treated as separators.
        Dim boundaryPattern As String = "(?m)^--" & System.Text.RegularExpressions.Regex.Escape(boundary)
        ' Splitting removes each "--boundary" prefix. The text after the closing marker starts
        ' with "--" and is skipped below. For example, "--b\r\nX\r\n--b--" splits into "",
        ' "\r\nX\r\n" and "--".
        Dim rawParts() As String = System.Text.RegularExpressions.Regex.Split(responseBody, boundaryPattern)

        For Each rawPart In rawParts
            ' Trimming drops the line break that follows the boundary, so the part headers start
            ' at index 0.
            Dim trimmedPart = rawPart.Trim()
            If trimmedPart = "" OrElse trimmedPart.StartsWith("--") Then Continue For

            ' Find end of MIME part headers (after Content-Type etc.) — marks the body start
            Dim partSepLen As Integer
            Dim partHeaderEnd As Integer = FindHeaderEnd(trimmedPart, partSepLen)
            Dim partMimeText As String = If(partHeaderEnd >= 0, trimmedPart.Substring(0, partHeaderEnd), trimmedPart)
            ' Without a blank line the whole part is treated as headers and the body is empty.
            Dim partBodyText As String = If(partHeaderEnd >= 0, trimmedPart.Substring(partHeaderEnd + partSepLen), "")

            ' Check for nested multipart/mixed (changeset response inside batch response)
            Dim nestedMatch = System.Text.RegularExpressions.Regex.Match(partMimeText, "multipart/mixed\s*;\s*boundary=([^\r\n;]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If nestedMatch.Success Then
                Dim nestedBound As String = nestedMatch.Groups(1).Value.Trim().Trim(""""c)
                ' Changeset results are added flat, in document order, at the position where the
                ' changeset appeared.
                results.AddRange(ParseBatchResponse(partBodyText, nestedBound, expectedCount, depth + 1))
                Continue For
            End If

            ' Parse HTTP response inside the part body: "HTTP/1.1 200 OK\r\n" + headers + "\r\n\r\n" or "\n\n" + JSON body
            ' First strip the HTTP status line if present (it appears before the inner header separator),
            ' then inspect MIME part-headers separately from inner HTTP headers.
            Dim httpMatch = System.Text.RegularExpressions.Regex.Match(partBodyText, "HTTP/1\.\d (\d{3})[^\r\n]*")
            ' Parts without an HTTP status line are dropped, so the result list can be shorter
            ' than the number of parts.
            If Not httpMatch.Success Then Continue For

            Dim httpStatusCode As Integer = Integer.Parse(httpMatch.Groups(1).Value)
            ' For example, "HTTP/1.1 204 No Content" gives "204 No Content".
            Dim httpStatusText As String = httpMatch.Value.Substring(httpMatch.Value.IndexOf(" "c) + 1).Trim()
            ' Strip everything up to and including the status line for inner header parsing
            Dim innerText As String = partBodyText.Substring(httpMatch.Index + httpMatch.Length)
            Dim sepLen As Integer
            Dim innerHeadersEnd As Integer = FindHeaderEnd(innerText, sepLen)
            Dim innerHeaderText As String = If(innerHeadersEnd >= 0, innerText.Substring(0, innerHeadersEnd), innerText)
            ' The body is empty when no blank line follows the inner headers, as with bodiless
            ' replies.
            Dim jsonBody As String = If(innerHeadersEnd >= 0, innerText.Substring(innerHeadersEnd + sepLen).Trim(), "")

            ' Extract data headers (Content-Type, Location, ETag) from inner HTTP response headers only
            Dim result As New BatchOperationResult() With {
                .HttpStatus = httpStatusText,
                .Success = httpStatusCode >= 200 AndAlso httpStatusCode < 300,
                .Body = jsonBody
            }
            ParseHeaderLines(innerHeaderText, result.Headers)

            results.Add(result)
        Next

        Return results
    End Function

    ''' <summary>
    ''' Find the end of a MIME header block.
    ''' Returns the position of the first separator (blank line) and the matched separator length (2 or 4),
    ''' or -1 if not found.
    ''' </summary>
    Public Function FindHeaderEnd(text As String, ByRef sepLen As Integer) As Integer
        ' Whichever separator appears first wins, and CRLFCRLF wins a tie. CRLFCRLF does not
        ' contain LFLF, so the two searches never match the same spot.
        Dim idx4 As Integer = text.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
        Dim idx2 As Integer = text.IndexOf(vbLf & vbLf, StringComparison.Ordinal)
        If idx4 >= 0 AndAlso (idx2 < 0 OrElse idx4 <= idx2) Then
            sepLen = 4
            Return idx4
        End If
        sepLen = 2
        Return idx2
    End Function

    ''' <summary>
    ''' Parse "Key: Value" header lines into the given dictionary.
    ''' Duplicate keys are concatenated with ", ", graceful on malformed lines.
    ''' </summary>
    Private Sub ParseHeaderLines(headerBlock As String, target As Dictionary(Of String, String))
        If String.IsNullOrEmpty(headerBlock) Then Return
        ' Splitting on LF and then trimming CR accepts both CRLF and bare LF line endings.
        Dim lines() As String = headerBlock.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each hLine In lines
            Dim cleanLine As String = hLine.TrimEnd(ControlChars.Cr)
            If cleanLine.Trim() = "" Then Continue For
            Dim colonIdx As Integer = cleanLine.IndexOf(":"c)
            ' Lines with no colon, or with a colon in the first position, are skipped.
            If colonIdx <= 0 Then Continue For
            Dim hKey As String = cleanLine.Substring(0, colonIdx).Trim()
            Dim hValue As String = cleanLine.Substring(colonIdx + 1).Trim()
            ' Repeated headers are joined; two ETag lines "a" and "b" become "a, b".
            If target.ContainsKey(hKey) Then
                target(hKey) &= ", " & hValue
            Else
                target(hKey) = hValue
            End If
        Next
    End Sub


#End Region

    Public Function read(service As String, Optional result As String = "", Optional key As String = "", Optional filter As String = "", Optional top As String = "", Optional skip As String = "", Optional fetchsize As String = "", Optional orderby As String = "", Optional expand As String = "", Optional options As String = "", Optional urloptions As String = "", Optional headervariables As String = "", Optional cache As String = "", Optional message As String = "", Optional etag As String = "", Optional delayMs As String = "") As String

        ' The session counters are reset on every call, including in batch mode.
        InitializeReadSession()

        Dim guixt As New guixt

        If message <> "" Then
            guixt.SetVariable(message, "")
        End If
        If etag <> "" Then
            guixt.SetVariable(etag, "")
        End If

        ' Compute result and expand lists
        Dim resultArray As List(Of String) = result.Trim.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList
        Dim expandArray As List(Of String) = expand.Trim.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList
        ' For example, result "T1,T2,T3" needs exactly two expand names, such as "A,B".
        If resultArray.Count <> expandArray.Count + 1 Then
            Throw New ODataException("The 'result:=' list must have one more element than the 'expand:=' list")
        End If

        Dim columnListArray As New List(Of String)
        For Each Name In resultArray
            columnListArray.Add(determineColumns(guixt, Name))
        Next

        ' Single key lookup (key: parameter)
        Dim keyvalue As String
        Dim serviceEntity As String

        ' In batch mode these stay "0" and "" because no fetch happens here.
        guixt.SetVariable("_odatacount", "0")
        guixt.SetVariable("_odatarequests", "")

        ' Initial detection of v2 or v4 - 
        ' Functions may change the service name (erase /sap/ for v2)
        ' and need to be detected again in BuildUrl()
        Dim IsV2 As Boolean = detectV2(service, guixt)

        If service.StartsWith("/") Then
            service = service.Substring(1)
        End If

        serviceEntity = service

        If key <> "" Then
            keyvalue = guixt.GetVariable(key)
            ' An empty key value leaves the URL unchanged, so the whole collection is read.
            If keyvalue <> "" Then
                ' A URL that already names one entity would otherwise end up with two key
                ' predicates.
                If IsSingleEntityUrl(service) Then
                    Throw New ODataException(String.Format("Key specified as key:= parameter and in URL: {0}", service))
                End If
                ' Process Key predicate
                Dim fieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, key)
                Dim vc As New CustomValueConverter(sessionuserformatsettings, IsV2, options, fieldInfos)
                serviceEntity = service & "(" & BuildODataKeyPredicate(keyvalue, vc) & ")"
            End If
        End If

        Dim resultCode As String

        If isBatching = True Then
            ' The number shown is the position this request will take once it is queued.
            guixt.SetVariable("_odatalasturl", "Batch Request Nr. " & (batchQueue.Count + 1).ToString & " " & service)
            resultCode = QueueReadBatch(guixt, serviceEntity, filter, top, skip, fetchsize, orderby, expand, options, urloptions, headervariables, cache, message, resultArray, expandArray, columnListArray, IsV2)
        Else
            ' Optional delay before fetch (capped at 10 seconds)
            If delayMs <> "" Then
                Dim delayValue As Integer
                ' Non-numeric or non-positive delays are ignored, and a delay applies only outside
                ' batch mode.
                If Integer.TryParse(delayMs, delayValue) AndAlso delayValue > 0 Then
                    delayValue = Math.Min(delayValue, 10000)
                    System.Threading.Thread.Sleep(delayValue)
                End If
            End If

            ' Not in batch: fetch eagerly
            resultCode = readInternal(guixt, serviceEntity, filter, top, skip, fetchsize, orderby, expand, options, urloptions, headervariables, cache, message, etag, True, 0, resultArray, expandArray, columnListArray, IsV2)
        End If

        Return resultCode

    End Function


    ''' <summary>
    ''' Fetch OData data- called from recursion when 2nd+ Fetch
    ''' needed to get all results (Nextlink / "It's physically not possible to get all results")
    ''' </summary>
    Public Function readInternal(guixt As guixt, service As String, filter As String, top As String, skip As String, fetchsize As String, orderby As String, expand As String, options As String, urloptions As String, headervariables As String, cache As String, message As String, etag As String, reconnect As Boolean, clientFetchSize As Integer, resultArray As List(Of String), expandArray As List(Of String), columnlistarray As List(Of String), isV2 As Boolean) As String

        ' Initialize odata HttpClient if not done
        If sessionhttpclient Is Nothing Then
            ' The first read without a session logs on with default settings.
            Logon("*", "sap/opu/odata", "", "*", "*", "", "", "", "90", "")
        End If

        Dim SingleEntityUrl As Boolean = IsSingleEntityUrl(service)
        If SingleEntityUrl = True Then
            ' GET by key: one-record server limit

            clientFetchSize = 1
        ElseIf clientFetchSize = 0 Then
            If fetchsize <> "" Then
                ' First fetch: set page size
                clientFetchSize = Math.Max(1, CInt(fetchsize))
            ElseIf expandArray.Count > 0 Then
                ' With expansion: 1000
                clientFetchSize = 1000
            Else
                ' Standard read: 10000
                clientFetchSize = 10000
            End If
        End If

        ' Build request Url
        Dim requesturl As String = BuildUrl(service, filter, top, skip, orderby, expand, options, urloptions, clientFetchSize, columnlistarray, expandArray, SingleEntityUrl)

        If cache = "" Then
            guixt.SetVariable("_odatalasturl", requesturl)
        Else
            guixt.SetVariable("_odatalasturl", requesturl & " cache:=" & cache.ToLowerInvariant)
        End If

        ' Send Odata request, receive data in Json format (cached or live)
        Dim columns As String = String.Join(",", columnlistarray)
        Dim result As String = FetchJson(requesturl, cache, guixt, service, columns, filter, top, skip, orderby, expand, options, headervariables, message, etag, reconnect, SingleEntityUrl, isV2)

        ' Store paged data in session objects (first element = column list of the main entity)
        Dim mainColumnList As List(Of String) = columnlistarray(0).Trim.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        ' The paging check below reads sessionDeliveredCount and sessionTotalCount after this
        ' call.
        StorePageResults(result, expandArray, mainColumnList)

        If SingleEntityUrl = False Then
            ' backend retrieved less entities than requested ?
            Dim requestedtop As Integer = Integer.MaxValue
            If top <> "" Then
                ' The caller's top shrinks and skip grows by the rows delivered so far. For
                ' example, top 25000, skip 100 and 10000 rows delivered give a next request with
                ' top 15000 and skip 10100.
                requestedtop = CInt(top) - sessionDeliveredCount
                top = requestedtop.ToString
            End If

            Dim requestedskip As Integer
            If skip <> "" Then
                requestedskip = CInt(skip) + sessionDeliveredCount
            Else
                requestedskip = sessionDeliveredCount
            End If

            ' Another page is requested when rows remain past the advanced skip, or when the last
            ' page came back exactly full, since a full page is taken as a sign that more rows may
            ' follow.
            If requestedskip < sessionTotalCount OrElse sessionDeliveredCount = clientFetchSize Then
                ' ... and there are rows left to be read
                If requestedtop > 0 Then
                    ' Recursive call to read additional records
                    ' Only the innermost call merges and sets the result variables; every outer
                    ' call returns that call's result unchanged.
                    Return readInternal(guixt, service, filter, requestedtop.ToString, requestedskip.ToString, fetchsize, orderby, expand, options, urloptions, headervariables, cache, message, etag, True, clientFetchSize, resultArray, expandArray, columnlistarray, isV2)
                End If

            End If
        End If

        ' Merge paged data from session objects and set the result variables
        ' Final output: row count and REST call statistics
        Dim totalCount As Long = sessionRequestRows.Sum
        Dim totalMs As Long = sessionRequestMs.Sum
        Dim requestInfo As String = $"{totalCount} rows in {totalMs} ms"
        ' A per-request breakdown is added only when paging made more than one request, as in
        ' "25000 rows in 900 ms (10000 rows in 400 ms, …)".
        If sessionRequestMs.Count > 1 Then
            Dim info = sessionRequestRows.Zip(sessionRequestMs, Function(c, m) $"{c} rows in {m} ms")
            Dim infotext = String.Join(", ", info)
            requestInfo = requestInfo & " (" & infotext & ")"
        End If

        guixt.SetVariable("_odatacount", totalCount.ToString)
        guixt.SetVariable("_odatarequests", requestInfo)

        Return MergeAndSetResults(resultArray, expandArray, columnlistarray, options, isV2, guixt, SingleEntityUrl)

    End Function


    ''' <summary>
    ''' Queue GET request into batch.
    ''' SAP GW limits $top values for read in batch to ca. 1000. Setting "top" for read in batch is not encouraged.
    ''' </summary>
    Public Function QueueReadBatch(guixt As guixt, service As String, filter As String, top As String, skip As String, fetchsize As String, orderby As String, expand As String, options As String, urloptions As String, headervariables As String, cache As String, message As String, resultArray As List(Of String), expandArray As List(Of String), columnlistarray As List(Of String), isV2 As Boolean) As String

        ' Check http method (only 1 method allowed in batch)
        If batchhttpmethod Is Nothing Then
            ' The first queued operation fixes the method for the whole batch.
            batchhttpmethod = HttpMethod.Get
        ElseIf batchhttpmethod <> HttpMethod.Get Then
            Throw New ODataException("Different HTTP methods in one request batch are not supported: " & batchhttpmethod.ToString & ", " & HttpMethod.Get.ToString)
        End If

        ' Check service (must be same in one request batch)
        If batchservice = "" Then
            Dim slash As Integer = service.LastIndexOf("/"c)
            If slash > 0 Then
                batchservice = service.Substring(0, slash)
            Else
                batchservice = service
            End If
        End If

        If service.StartsWith(batchservice, StringComparison.OrdinalIgnoreCase) = False Then
            Throw New ODataException(String.Format("URL does not match batch service '{0}': {1}", batchservice, service))
        End If

        Dim SingleEntityUrl As Boolean = IsSingleEntityUrl(service)
        ' Reads in a batch cannot page, so BatchDefaultTop stands in as the page size. A lower
        ' caller top is still sent as given.
        Dim batchTop As Integer = If(SingleEntityUrl, 1, BatchDefaultTop)

        ' Build final request URL
        Dim requestUrl As String = BuildUrl(service, filter, top, skip, orderby, expand, options, urloptions, batchTop, columnlistarray, expandArray, SingleEntityUrl)
        Dim MainColumnList As List(Of String) = columnlistarray(0).Trim.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList

        ' Build batch part content
        Dim relativeUrl As String = RelativePath(requestUrl, batchservice)

        Dim op As New BatchOperation With {
            .RelativeUrl = relativeUrl,
            .MessageVariable = message,
            .IsV2 = isV2,
            .Options = options,
            .IsRead = True,
            .SingleEntityUrl = SingleEntityUrl,
            .RequestedTop = top,
            .RequestedSkip = skip,
            .ResultArray = resultArray,
            .ExpandArray = expandArray,
            .MainColumnList = MainColumnList,
            .ColumnListArray = columnlistarray,
            .CacheMode = cache,
            .CacheKey = requestUrl,
            .Mode = "GET"
        }

        ' Cache check at QueueReadBatch time: if cached, use it immediately
        ' and don't send via batch (cache concept: read once per batch processing).
        If cache <> "" Then
            Dim cachedResult As String = ""
            If TryGetFromCache(requestUrl, cache, guixt, cachedResult) Then
                ' A cached operation is still queued but carries no headers; its cached result
                ' stands in for a server reply.
                op.CachedResult = cachedResult
            End If
        End If

        ' Build headers if not read from cache
        If op.CachedResult Is Nothing Then
            Dim customValueConverter As New CustomValueConverter(sessionuserformatsettings, isV2, options, Nothing)
            Dim headers = ResolveHeaderVariables(guixt, headervariables, customValueConverter)
            ' Accept is added after the caller's header variables.
            headers.Add(New System.ValueTuple(Of String, String)("Accept", "application/json"))
            op.Headers = headers
        End If

        batchQueue.Add(op)
        Return ""

    End Function


    ''' <summary>
    ''' Initialize OData Session object for current read request.
    ''' </summary>
    Private Sub InitializeReadSession()
        ' Initialize odata Session object
        sessionTotalCount = 0
        sessionDeliveredCount = 0
        sessionRequestMs = New List(Of Long)
        sessionRequestRows = New List(Of Long)
        sessionValueObjects = New List(Of Object)
        sessionExpandObjects = New List(Of Dictionary(Of String, List(Of Dictionary(Of String, Object))))
    End Sub


    ''' <summary>
    ''' Build the full OData URL with query parameters.
    ''' </summary>
    Public Function BuildUrl(service As String, Filter As String, top As String, skip As String, orderby As String, expand As String, options As String, urloptions As String, clientPagingSize As Integer, columnlistarray As List(Of String), expandArray As List(Of String), SingleEntityUrl As Boolean) As String

        ' v2 or v4 protocol
        Dim IsV2 As Boolean = detectV2(service, Nothing)


        ' Main part
        Dim serviceAndParams As String = sessionhttpserver & "/" & service

        ' Every URL gets the language and client parameters first, so everything after them is
        ' joined with "&".
        serviceAndParams = serviceAndParams & "?sap-language=" & sessionlanguage & "&sap-client=" & sessionclient

        ' inline count (skip for single entity requests)
        If Not SingleEntityUrl Then
            If IsV2 = True Then
                serviceAndParams = serviceAndParams & "&$inlinecount=allpages"
            Else
                serviceAndParams = serviceAndParams & "&$count=true"
            End If
        End If

        ' filter
        If Filter <> "" Then
            Dim convertedFilter As String =
                ODataDateConverter.ConvertFilterToV2V4(
                    Filter,
                    IsV2,
                    options,
                    sessionuserformatsettings.GroupSeparator,
                    sessionuserformatsettings.DecimalSeparator)

            serviceAndParams = serviceAndParams & "&$filter=" & System.Uri.EscapeDataString(convertedFilter)
        End If

        ' top and skip parameters (not allowed with single entity requests)
        If SingleEntityUrl = False Then
            ' Paging parameters - use client page size unless the caller's $top is lower
            If clientPagingSize > 0 AndAlso (top = "" OrElse CInt(top) > clientPagingSize) Then
                serviceAndParams = serviceAndParams & "&$top=" & clientPagingSize.ToString
            Else
                ' $top specified explicitly by caller (no client paging, or caller's limit lower)
                If top <> "" Then
                    serviceAndParams = serviceAndParams & "&$top=" & top
                End If
            End If

            If skip <> "" Then
                serviceAndParams = serviceAndParams & "&$skip=" & skip
            End If

            ' OData orderby
            If orderby <> "" Then
                serviceAndParams = serviceAndParams & "&$orderby=" & System.Uri.EscapeDataString(orderby)
            End If
        End If

        If urloptions <> "" Then
            ' urloptions is appended verbatim, so it must already be URL-encoded. Only the filter
            ' and orderby are escaped here.
            serviceAndParams = serviceAndParams & "&" & urloptions
        End If

        If expand.Trim <> "" Then
            ' Url parameters for expand
            If IsV2 = True Then
                ' OData v2
                serviceAndParams = serviceAndParams & "&$expand=" & expand
                ' A V2 nested select prefixes each expanded column with its navigation name. For
                ' example, expand "Items" with columns "A,B" gives
                ' "$select=M1,M2,Items/A,Items/B".
                serviceAndParams = serviceAndParams & "&$select=" & columnlistarray.Item(0)
                For idxexpand As Integer = 1 To columnlistarray.Count - 1
                    Dim nestedlist As String
                    nestedlist = columnlistarray.Item(idxexpand)
                    ' Add the ColumnList Prefix to each element in the OData 2 nested Select clause
                    Dim expandfield As String = expandArray(idxexpand - 1) & "/"
                    nestedlist = String.Join(",", nestedlist.Split(","c).Select(Function(v) expandfield & v))
                    serviceAndParams = serviceAndParams & "," & nestedlist
                Next
            Else
                ' OData v4
                serviceAndParams = serviceAndParams & "&$select=" & columnlistarray(0)
                Dim expandSelects As New List(Of String)
                For idxexpand As Integer = 0 To expandArray.Count - 1
                    ' V4 nests the select inside the expand, as in "Items($select=A,B)".
                    expandSelects.Add(expandArray(idxexpand) & "($select=" & columnlistarray(idxexpand + 1) & ")")
                Next
                serviceAndParams = serviceAndParams & "&$expand=" & String.Join(",", expandSelects)
            End If
        Else
            ' Set up $select for the main entity columns
            If columnlistarray.Count > 0 AndAlso columnlistarray(0) <> "" Then
                serviceAndParams = serviceAndParams & "&$select=" & columnlistarray(0)
            End If
        End If

        Return serviceAndParams
    End Function


    ''' <summary>
    ''' Convert the V2 JSON dates with an offset in a JSON string to ISO 8601 strings with that offset.<br/><br/>
    ''' For example, translate<br/>
    '''    /Date(1507287478000+0120)/<br/> 
    ''' to<br/>
    '''    an ISO 8601 date string with offset<br/>
    ''' </summary>
    Public Shared Function ConvertV2DateTimeOffsets(json As String) As String
        ' For example, "/Date(1507287478000+0120)/" becomes the instant 1507287478000 ms after the
        ' Unix epoch, expressed at offset +02:00. The offset is given in minutes, not in HHMM
        ' form.
        Return RxDateTimeOffset.Replace(json, Function(m)
                                                  ' m.Groups(1): epoch ms (may be negative, signed)
                                                  ' m.Groups(2): offset in minutes, signed (e.g. +0000, -0240, +0120)
                                                  Dim epochMs As Long
                                                  If Not Long.TryParse(m.Groups(1).Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, epochMs) Then
                                                      Return "null"
                                                  End If

                                                  ' Minutes offset (Integer)
                                                  Dim offsetMinutes As Integer
                                                  ' An offset that fails to parse leaves offsetMinutes
                                                  ' at 0, which is UTC.
                                                  Integer.TryParse(m.Groups(2).Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, offsetMinutes)

                                                  ' Range check: ensure value is within DateTimeOffset range
                                                  If epochMs <= MinUnixMs OrElse epochMs > MaxUnixMs Then
                                                      Return "null"
                                                  End If

                                                  Try
                                                      Dim dto As DateTimeOffset = DateTimeOffset.FromUnixTimeMilliseconds(epochMs).ToOffset(TimeSpan.FromMinutes(offsetMinutes))
                                                      Return """" & ToIso8601(dto) & """"
                                                  Catch ex As ArgumentOutOfRangeException
                                                      Return "null"
                                                  End Try
                                              End Function)
    End Function

End Class
