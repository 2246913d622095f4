' Reads OData data over HTTP with optional caching and writes the results into guixt variables,
' and sends PATCH, POST and DELETE requests. FetchJson first asks TryGetFromCache, then sends a
' GET, turns any failure into an ODataException, converts V2 date offsets, and publishes ETag,
' CSRF token and message variables before StoreInCache keeps the text. StorePageResults is called
' once per page and adds to sessionValueObjects and sessionExpandObjects. MergeAndSetResults then
' joins those pages, serializes the main result and each expand result, and sets both lists to
' Nothing, so pages must be stored again before another merge. Update, Create and Delete build the
' target URL and pass the work to UpdateCreateDeleteData.
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports System.Numerics

Partial Public Class odata

    'We have the following caching solutions:
    '1. transactioncache, active within one transaction
    '2. sessioncache, active in session and therefore all transactions, saved in Dictionary(Of String, String) sessioncache
    '3 filecache, active in session and therefore all transactions, saved in Dictionary(Of String, String) filecache, class CacheManager

    Public Function TryGetFromCache(url As String, cache As String, guixt As guixt, ByRef jsonString As String) As Boolean
        ' The option is matched case-insensitively, so "Session" and "SESSION" pick the same
        ' cache; an empty option means no caching and never throws.
        Select Case cache.ToLowerInvariant
            Case ""
                Return False
            Case "transaction"
                Dim s_id As String = guixt.GetVariable("_transactionid")
                ' The transaction dictionary lives only as long as one _transactionid: when the id
                ' changes from "A" to "B" it is replaced by an empty one, so entries cached under
                ' "A" are never returned under "B".
                If Me.transactioncache_id <> s_id Then
                    Me.transactioncache = New Dictionary(Of String, String)
                    Me.transactioncache_id = s_id
                End If
                ' On a miss, TryGetValue sets jsonString to Nothing, but FetchJson then overwrites
                ' it with the fetched text.
                Return Me.transactioncache.TryGetValue(url, jsonString)
            Case "session"
                Return Me.sessioncache.TryGetValue(url, jsonString)
            Case "file"
                ' A Nothing result counts as a miss; any other string, even an empty one, counts
                ' as a hit.
                jsonString = filecache.GetUrlContent(url)
                Return jsonString IsNot Nothing
            Case Else
                ' An unknown option fails here, before any request is sent, so a mistyped option
                ' is reported instead of silently skipping the cache.
                Throw New ODataException("Option cache=" & cache & " is not valid")
        End Select
    End Function

    ''' <summary>
    ''' Relies on TryGetFromCache having run first with the same option, which creates the
    ''' transaction dictionary for the current id; an empty or unknown option stores nothing.
    ''' </summary>
    Private Sub StoreInCache(url As String, cache As String, jsonString As String)
        Select Case cache.ToLowerInvariant
            Case "transaction"
                Me.transactioncache(url) = jsonString
            Case "session"
                Me.sessioncache(url) = jsonString
            Case "file"
                filecache.SetUrlContent(url, jsonString)
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' The F specifiers drop trailing zeros, so a fraction of .1200000 seconds is written as .12
    ''' and a zero fraction leaves out the decimal point as well. A zero offset is written as UTC
    ''' with a trailing Z, and any other offset as +HH:MM or -HH:MM through zzz.
    ''' </summary>
    Private Shared Function ToIso8601(dto As System.DateTimeOffset) As String
        ' Basisdarstellung: siehe Hinweise zu Offset und "Z"
        Dim s As String
        If dto.Offset = System.TimeSpan.Zero Then
            ' UTC mit Z am Ende, Mikro-/Nanosekunden beibehalten
            s = dto.UtcDateTime.ToString("yyyy-MM-dd'T'HH:mm:ss.FFFFFFF'Z'", System.Globalization.CultureInfo.InvariantCulture)
        Else
            ' Mit Offset (+HH:MM) formatieren, ohne unnötige Nullen
            s = dto.ToString("yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return s
    End Function

    Public Function FetchJson(url As String, cache As String, guixt As guixt, service As String, columns As String, filter As String, top As String, skip As String, orderby As String, expand As String, options As String, headervariables As String, message As String, etag As String, reconnect As Boolean, SingleEntityUrl As Boolean, isV2 As Boolean) As String

        Dim jsonString As String = ""

        'retrieve result from cache
        'when cache parameter <> ""
        '1. Transaction Cache (cache=transaction)
        '2. Session Cache (cache=session)
        '3. File Cache (cache=file)
        If TryGetFromCache(url, cache, guixt, jsonString) Then
            ' A cache hit returns without any HTTP traffic, so _odatahttpstatuscode, _odataetag,
            ' the CSRF token and the message variable keep the values from the last real request.
            Return jsonString
        End If

        Dim request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Get, url)
        ' OData V4 is asked for minimal metadata; V2 gets plain JSON. Both accept XML or anything
        ' else at lower weight.
        If isV2 Then
            ' The OData V2 backend returns in some cases a 400 error json content but with dateTimeOffset (OData v4) 
            request.Headers.Add("Accept", "application/json, application/xml;q=0.9, */*;q=0.8")
        Else
            ' The OData V4 backend returns in some cases a 400 error json content but with DateTime (OData v2)
            request.Headers.Add("Accept", "application/json;odata.metadata=minimal, application/xml;q=0.9, */*;q=0.8")
        End If
        ' Entity-collection URLs ask the server to include the total count; single-entity URLs
        ' leave this header out.
        If Not SingleEntityUrl Then
            'make OData V4 to return @odata.count also for c/r/u/d
            request.Headers.Add("Prefer", "data.include-count=True")
        End If
        Dim customValueConverter As New CustomValueConverter(Me.sessionuserformatsettings, isV2, options, Nothing)
        ' Header variables are applied after the fixed Accept and Prefer headers, and their values
        ' are formatted with the user's session format settings.
        ApplyHeaderVariables(request, guixt, headervariables, customValueConverter)

        Dim response As HttpResponseMessage = Nothing
        Dim csrfToken As String

        Try
            Dim stopwatch As New Stopwatch()
            ' Only the send is timed; reading the body below is not part of the entry added to
            ' sessionRequestMs.
            stopwatch.Start()

            response = SendRequest(request)

            stopwatch.Stop()
            Me.sessionRequestMs.Add(stopwatch.ElapsedMilliseconds)

            ' Stores the numeric code followed by the enum name, so a 404 becomes "404 NotFound".
            guixt.SetVariable("_odatahttpstatuscode", CInt(response.StatusCode).ToString & " " & response.StatusCode.ToString)          '200 OK
            If Not response.IsSuccessStatusCode Then
                Dim error_string As String = response.Content.ReadAsStringAsync.Result
                ' A 400 whose body does not start with "{" (not JSON) triggers one reconnect and a
                ' retry. The recursive call passes reconnect=False, so a second such 400 falls
                ' through to normal error handling instead of looping.
                If response.StatusCode = System.Net.HttpStatusCode.BadRequest AndAlso (Not error_string.Trim.StartsWith("{") And reconnect) Then
                    'This block of code can be removed if the cx's are running with this new OData core (System.Web.OData),
                    'see www.nuget.org and check packages: Microsoft.AspNet.OData
                    'This code can be removed also if the backend is per default with metadata=none, metadata=full is done here in the client
                    httpdispose()
                    ReLogon()
                    Return FetchJson(url, cache, guixt, service, columns, filter, top, skip, orderby, expand, options, headervariables, message, etag, False, SingleEntityUrl, isV2)
                End If
                If response.StatusCode = System.Net.HttpStatusCode.NotFound Then
                    ' For a 404, the error text is checked against the requested columns so the
                    ' caller gets "Column 'X' not found" rather than the raw server text; the
                    ' message variable is then set with code GuiXT.
                    Dim invalid_column = IdentifyInvalidColumn(error_string, columns)
                    If invalid_column <> "" Then
                        Dim error_text As String = String.Format("Column '{0}' not found", invalid_column)
                        If message <> "" Then
                            Dim columnmessageinfo As New SapMessageInfo() With {
                                .code = "GuiXT",
                                .severity = "error",
                                .message = error_text
                            }
                            guixt.SetVariable(message, serializer.Serialize(columnmessageinfo))
                        End If
                        Throw New ODataException(error_text)
                    End If
                End If
                ' Any other error body is parsed into a SapMessageInfo, whose message text becomes
                ' the exception text.
                Dim sapMessageInfo As SapMessageInfo = ParseODataErrorBody(error_string)
                If message <> "" Then
                    guixt.SetVariable(message, serializer.Serialize(sapMessageInfo))
                End If
                Throw New ODataException(sapMessageInfo.message)
            End If

        Catch ex As ODataException
            ' ODataExceptions raised above are rethrown unchanged, so the generic handler below
            ' does not wrap them a second time.
            Throw
        Catch ex As Exception
            ' Other failures, such as network errors, are flattened into one ODataException: each
            ' inner exception's message is added on its own line, outermost first.
            Dim error_text As String = ex.Message
            Do While ex.InnerException IsNot Nothing
                ex = ex.InnerException
                error_text += vbCrLf + ex.Message
            Loop
            Throw New ODataException(error_text)

        End Try

        ' The body is read synchronously with .Result, so the calling thread waits for the whole
        ' response.
        jsonString = response.Content.ReadAsStringAsync.Result
        ' The conversion runs before StoreInCache, so cached strings already hold the converted
        ' dates and cache hits need no conversion.
        If isV2 Then
            'here, Edm.DateTimeOffset values "/Date(ms+offset)/" are replaced by
            'ISO 8601 text with the offset; Edm.DateTime values
            '"/Date(ms)/" without an offset stay as they are
            jsonString = ConvertV2DateTimeOffsets(jsonString)
        End If

        ' sessionetag is overwritten on every fetch, even with an empty value. _odataetag is set
        ' only when a value exists, but the caller's etag variable is set in both cases.
        sessionetag = getHeaderValue(response, jsonString, "ETag")
        If sessionetag <> "" Then
            guixt.SetVariable("_odataetag", sessionetag)
        End If
        If etag <> "" Then
            guixt.SetVariable(etag, sessionetag)
        End If

        csrfToken = getHeaderValue(response, "X-CSRF-Token")

        ' A returned value of "required" in any case is a request for a token, not a token, so the
        ' stored session token is kept.
        If Not String.IsNullOrEmpty(csrfToken) AndAlso csrfToken.ToLowerInvariant <> "required" Then
            sessioncsrfToken = csrfToken
            guixt.SetVariable("_odatacsrftoken", Me.sessioncsrfToken)
        End If

        If message <> "" Then
            Dim returnmessage As String = ""
            If response IsNot Nothing Then
                ' A sap-message header is shortened by ReduceSapMessage. Without one, a success
                ' message is built from the status, e.g. code "HTTP200" and message "OK".
                Dim sapmessage As String = getHeaderValue(response, jsonString, "sap-message")
                If sapmessage <> "" Then
                    returnmessage = ReduceSapMessage(sapmessage)
                Else
                    Dim sapmessageinfo As New SapMessageInfo() With {
                        .code = String.Format("HTTP{0}", CInt(response.StatusCode)),
                        .message = response.StatusCode.ToString,
                        .severity = "success"
                    }
                    returnmessage = serializer.Serialize(sapmessageinfo)
                End If
            Else
                Dim sapmessageinfo As New SapMessageInfo() With {
                    .code = "200 (Cache)",
                    .message = "Found",
                    .severity = "success"
                }
                returnmessage = serializer.Serialize(sapmessageinfo)
            End If
            guixt.SetVariable(message, returnmessage)
        End If

        ' Storing happens only after a successful response, so error responses are never cached.
        StoreInCache(url, cache, jsonString)

        Return jsonString

    End Function

    ''' <summary>
    ''' Called once per page. Each call appends one value list and, with expands, one dictionary per
    ''' page, and records the rows this page delivered.
    ''' </summary>
    Private Sub StorePageResults(jsonString As String, expandArray As List(Of String), mainColumnList As List(Of String))

        ' Without expands, ExtractResults gets no expand names or dictionary and only the main
        ' rows are kept.
        If expandArray.Count = 0 Then
            Dim values = ExtractResults(jsonString, sessionTotalCount, sessionDeliveredCount, Nothing, Nothing)
            ReduceColumns(values, mainColumnList)
            Me.sessionValueObjects.Add(values)
        Else
            ' Every expand name is seeded with an empty list, so every page's dictionary has the
            ' same keys, even when a page delivers no rows for some expand;
            ' MergeAndSetExpandResults depends on this.
            Dim dict = New Dictionary(Of String, List(Of Dictionary(Of String, Object)))()
            For Each expandName As String In expandArray
                dict(expandName) = New List(Of Dictionary(Of String, Object))()
            Next
            Dim values = ExtractResults(jsonString, sessionTotalCount, sessionDeliveredCount, expandArray, dict)
            ReduceColumns(values, mainColumnList)
            Me.sessionValueObjects.Add(values)
            Me.sessionExpandObjects.Add(dict)
        End If

        ' Records sessionDeliveredCount as it stands after ExtractResults has processed this page.
        sessionRequestRows.Add(Me.sessionDeliveredCount)

    End Sub

    ''' <summary>
    ''' resultArray(0) names the main result variable. resultArray(i) for i ≥ 1 names the variable
    ''' for expandArray(i-1), whose column list is columnlistarray(i).
    ''' </summary>
    Public Function MergeAndSetResults(resultArray As List(Of String), expandArray As List(Of String), columnlistarray As List(Of String), options As String, isV2 As Boolean, guixt As guixt, SingleEntityUrl As Boolean) As String

        Dim content As String
        If SingleEntityUrl Then
            Dim fieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, resultArray(0))
            ' A single-entity request serializes the first stored page object as it is, not
            ' wrapped in a list.
            content = ConvertAndSerializeOutput(Me.sessionValueObjects(0), isV2, options, fieldInfos)
        Else
            Dim value_list As New List(Of Object)
            For Each values As Object In Me.sessionValueObjects
                ' Pages are joined in the order they were stored; pages with 100 and 37 rows give
                ' one array of 137 rows.
                value_list.AddRange(CType(values, IList).Cast(Of Object))
            Next
            Dim fieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, resultArray(0))
            content = ConvertAndSerializeOutput(value_list.ToArray(), isV2, options, fieldInfos)
        End If

        guixt.SetVariable(resultArray(0), content)

        If expandArray.Count > 0 Then
            MergeAndSetExpandResults(expandArray, columnlistarray, resultArray, options, isV2, guixt)
        End If

        'free memory
        Me.sessionValueObjects = Nothing
        ' Both page lists are Nothing after this, so a second merge needs pages stored again
        ' first.
        Me.sessionExpandObjects = Nothing

        Return ""
    End Function

    Private Sub MergeAndSetExpandResults(expandArray As List(Of String), columnlistarray As List(Of String), resultArray As List(Of String), options As String, isV2 As Boolean, guixt As guixt)
        If Not Me.sessionExpandObjects.Count = 0 Then
            'make a list of results per expand
            Dim expandresults As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))
            ' Keys come from the first page; StorePageResults gives every page the same expand
            ' names, so the lookups below find each key.
            For Each expandelement In Me.sessionExpandObjects(0)
                expandresults(expandelement.Key) = New List(Of Dictionary(Of String, Object))
            Next

            For Each resultpage In Me.sessionExpandObjects
                For Each expandelementlist In resultpage
                    ' Rows of each expand are joined across pages in page order.
                    expandresults(expandelementlist.Key).AddRange(expandelementlist.Value)
                Next
            Next
            'run through all expand statements
            For index As Integer = 1 To resultArray.Count - 1
                'we leave at this point the result dictionary and we concentrate now on a specific expand
                Dim expandname As String = expandArray(index - 1)
                ' The lookup throws KeyNotFoundException if an expand name was not seeded by
                ' StorePageResults.
                Dim values = expandresults(expandname)

                'distinct may be set differently for each expand
                If values.Count > 1 Then
                    ' Per-result options such as -name.expanddistinct apply to that result alone.
                    Dim distinct As Boolean = check_option(options, "-expanddistinct") OrElse
                           check_option(options, "-expanddistinctignorecase") OrElse
                           check_option(options, "-" & resultArray(index) & ".expanddistinct") OrElse
                           check_option(options, "-" & resultArray(index) & ".expanddistinctignorecase")
                    ' Rows are sorted for -expandordered or any distinct option, using the
                    ' comma-separated columns of this result with empty entries removed. Case is
                    ' ignored if either the global or this result's own ignorecase option is set.
                    If check_option(options, "-expandordered") OrElse distinct Then
                        Dim expandcolumnlist() As String
                        Dim ignorecase As Boolean
                        expandcolumnlist = columnlistarray(index).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                        ignorecase = check_option(options, "-expanddistinctignorecase") OrElse check_option(options, "-" & resultArray(index) & ".expanddistinctignorecase")
                        ' List.Sort is not stable, so rows that are equal on all key columns may
                        ' change their relative order.
                        values.Sort(Function(a, b) CompareByKeys(a, b, expandcolumnlist, ignorecase))
                        If distinct Then
                            ' Removing duplicates depends on the sort above having placed equal
                            ' rows next to each other.
                            values = MakeDistinctTable(values, expandcolumnlist, ignorecase)
                        End If
                    End If
                End If

                Dim fieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, resultArray(index))
                Dim content As String = ConvertAndSerializeOutput(values, isV2, options, fieldInfos)
                guixt.SetVariable(resultArray(index), content)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Accepts an optional sign followed by digits only: "-007" and "+42" match, while "1.5", "1e3"
    ''' and empty strings do not.
    ''' </summary>
    Public Function IsNumericToken(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        ' Ganze Zahl in Textform (international etwas allgemeiner)
        Return System.Text.RegularExpressions.Regex.IsMatch(s, "^[+-]?\d+$") 'should be enough for ID's, KeyFigures, Dates, ...
    End Function

    ''' <summary>
    ''' Keys are compared in order and the first difference decides. A key missing from either row
    ''' throws KeyNotFoundException.
    ''' </summary>
    Public Function CompareByKeys(a As Dictionary(Of String, Object), b As Dictionary(Of String, Object), keys As String(), ignoreCase As Boolean) As Integer
        For Each k In keys
            Dim va = a(k)
            Dim vb = b(k)

            Dim c As Integer
            If TypeOf va Is String AndAlso TypeOf vb Is String Then
                Dim sa As String = CType(va, String)
                Dim sb As String = CType(vb, String)

                Dim sAIsNum As Boolean = IsNumericToken(sa)
                Dim sBIsNum As Boolean = IsNumericToken(sb)

                ' Integer strings are compared by value with BigInteger, so "10" sorts after "9",
                ' while a plain string comparison would put it first, and values beyond Int64
                ' still compare correctly.
                If sAIsNum AndAlso sBIsNum Then
                    ' Numerischer Vergleich (mit Vorzeichen). Werte können deutlich größer als UInt64 sein.
                    Dim na As BigInteger = BigInteger.Parse(sa, Globalization.NumberStyles.AllowLeadingSign)
                    Dim nb As BigInteger = BigInteger.Parse(sb, Globalization.NumberStyles.AllowLeadingSign)
                    c = na.CompareTo(nb)
                ElseIf sAIsNum <> sBIsNum Then
                    ' Wenn genau einer numerisch ist: numerische Werte zuerst
                    c = If(sAIsNum, -1, 1)
                Else
                    ' Fallback: klassischer kultur-sensitiver String-Vergleich
                    Dim opts As Globalization.CompareOptions = If(ignoreCase,
                            Globalization.CompareOptions.IgnoreCase,
                            Globalization.CompareOptions.None)
                    ' Non-numeric strings use the current culture, so the order can change with
                    ' the user's culture settings.
                    c = Globalization.CultureInfo.CurrentCulture.CompareInfo.Compare(sa, sb, opts)
                End If
            Else
                ' Non-string values use the default comparer, which treats Nothing as less than
                ' any other value.
                c = Comparer(Of Object).Default.Compare(va, vb)
            End If

            If c <> 0 Then Return c
        Next
        Return 0
    End Function

    Public Function MakeDistinctTable(table As List(Of Dictionary(Of String, Object)), columnList As String(), ignoreCase As Boolean) As List(Of Dictionary(Of String, Object))
        ' Nothing or a list of fewer than two rows is returned as the same instance, not copied.
        If table Is Nothing OrElse table.Count < 2 Then Return table
        Dim result = New List(Of Dictionary(Of String, Object))
        For i As Integer = 0 To table.Count - 1
            ' Keeps the first row of each run of equal rows, so keys A, A, B give A, B. Equal rows
            ' that are not next to each other are both kept, which is why callers sort first.
            If i = 0 OrElse Me.CompareByKeys(table(i), table(i - 1), columnList, ignoreCase) <> 0 Then
                result.Add(table(i))
            End If
        Next
        Return result
    End Function

    Public Function Update(service As String, Optional key As String = "", Optional values As String = "", Optional headervariables As String = "", Optional etag As String = "", Optional navigation As String = "", Optional message As String = "", Optional newetag As String = "", Optional options As String = "", Optional result As String = "") As String
        ' A leading slash is removed so the URL stays relative to the service root.
        If service.StartsWith("/") Then service = service.Substring(1)
        Dim url = service
        If key <> "" Then
            Dim guixt As New guixt
            ' key names a guixt variable; its value, not the name, becomes the key predicate. An
            ' empty value leaves the URL as the bare service path.
            Dim keyvalue As String = guixt.GetVariable(key)         'Remarks: settings "_" do not work
            If keyvalue <> "" Then
                ' A key given both here and in the service URL is rejected, because the URL would
                ' end up with two key predicates.
                If IsSingleEntityUrl(service) Then Throw New ODataException(String.Format("Key specified as key:= parameter and in URL: {0}", service))
                Dim isV2 = detectV2(service, guixt)
                Dim fieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, key)
                Dim customValueConverter As New CustomValueConverter(Me.sessionuserformatsettings, isV2, options, fieldInfos)
                ' The predicate is formatted with the service's OData version and the field infos
                ' of the key variable, e.g. service "Orders" gives "Orders(" & predicate & ")".
                url = service & "(" & BuildODataKeyPredicate(keyvalue, customValueConverter) & ")"
            End If
        End If
        Return UpdateCreateDeleteData("PATCH", url, values, headervariables, etag, navigation, message, options, result, newetag, True)
    End Function

    Public Function Create(service As String, Optional values As String = "", Optional headervariables As String = "", Optional etag As String = "", Optional navigation As String = "", Optional message As String = "", Optional options As String = "", Optional result As String = "", Optional newetag As String = "") As String
        ' Create passes the service unchanged to a POST, without removing a leading slash or
        ' adding a key.
        Return UpdateCreateDeleteData("POST", service, values, headervariables, etag, navigation, message, options, result, newetag, True)
    End Function

    Public Function Delete(service As String, Optional key As String = "", Optional headervariables As String = "", Optional etag As String = "", Optional message As String = "", Optional options As String = "") As String
        If service.StartsWith("/") Then service = service.Substring(1)
        Dim url = service
        If key <> "" Then
            Dim guixt As New guixt
            Dim keyvalue As String = guixt.GetVariable(key)         'Remarks: settings "_" do not work
            If keyvalue <> "" Then
                If IsSingleEntityUrl(service) Then Throw New ODataException(String.Format("Key specified as key:= parameter and in URL: {0}", service))
                Dim isV2 = detectV2(service, guixt)
                Dim fieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, key)
                Dim customValueConverter As New CustomValueConverter(Me.sessionuserformatsettings, isV2, options, fieldInfos)
                url = service & "(" & BuildODataKeyPredicate(keyvalue, customValueConverter) & ")"
            End If
        End If
        ' DELETE sends no body, navigation, result or new-ETag target; only headers, ETag, message
        ' and options are passed on.
        Return UpdateCreateDeleteData("DELETE", url, "", headervariables, etag, "", message, options, "", "", True)
    End Function

End Class
