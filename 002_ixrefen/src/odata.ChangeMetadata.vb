Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Linq
Partial Public Class odata

    Public Function UpdateCreateDeleteData(mode As String, service As String, _
        Optional values As String = "", Optional headervariables As String = "", Optional etag As String = "", _
        Optional navigation As String = "", Optional message As String = "", Optional options As String = "", Optional result As String = "", Optional newetag As String = "", Optional reconnect As Boolean = True) As String
        Dim urlkey As String
        Dim httprequest As HttpRequestMessage
        Dim httpresponse As HttpResponseMessage
        Dim responseContent As String
        Dim mess As SapMessageInfo
        Dim guixt As New guixt

        UpdateCreateDeleteData = ""

        If message <> "" Then guixt.SetVariable(message, "")
        ' The incoming etag is echoed into newetag first, so the variable holds a value even when
        ' the request fails.
        If newetag <> "" Then guixt.SetVariable(newetag, etag)

        If sessionhttpclient Is Nothing Then
            ' no connection to the server exists
            Logon("*", "sap/opu/odata", "", "*", "*", "", "", "", "90", "")
        End If
        Dim isV2 As Boolean = detectV2(service, guixt)

        Dim valueconverter As New CustomValueConverter(sessionuserformatsettings, isV2, options, Nothing)

        ' convert result and navigation to list
        Dim result_list As List(Of String) = result.Trim().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        Dim navigation_list As List(Of String) = navigation.Trim().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()

        ' This check only applies when result is given. For example, result "a,b" needs exactly
        ' one navigation entry.
        If result_list.Count > 0 AndAlso result_list.Count <> navigation_list.Count + 1 Then
            Throw New ODataException("The 'result:=' list must have one more element than the 'navigation:=' list")
        End If

        ' create a list of columns to be used for the request
        Dim columns_list As New List(Of String)

        For Each v As String In result_list
            columns_list.Add(determineColumns(guixt, v))
        Next

        'if a single entity is in the url or the mode POST is used then no top and skip are required
        Dim uniqueresult As Boolean = IsSingleEntityUrl(service)
        ' POST creates one entity, so it is handled like a single-entity URL and uses top 1
        ' instead of BatchDefaultTop.
        If mode = "POST" Then uniqueresult = True
        ' a V2 POST requires no columns either, because each result set is returned
        If isV2 AndAlso mode = "POST" Then
            columns_list.Clear()
        End If

        ' build url
        Dim topnumber = BatchDefaultTop
        If uniqueresult Then topnumber = 1
        urlkey = BuildUrl(service, "", "", "", "", If(columns_list.Count > navigation_list.Count, navigation, ""), options, "", topnumber, columns_list, navigation_list, uniqueresult)

        ' create the json request body
        mess = Nothing
        Dim json As String = ""
        Try
            json = BuildNestedJson(guixt, values, navigation, isV2, options)
        Catch ex1 As ODataException

            ' save message in the json message variable
            If message <> "" Then
                mess = New SapMessageInfo With {
                    .code = "GuiXT",
                    .severity = "error",
                    .message = String.Format("{0} (OData API)", ex1.Message),
                    .target = ex1.PropertyName
                }
                ' set the target variable to empty string to avoid null value
                If ex1.PropertyName Is Nothing Then mess.target = ""

                guixt.SetVariable(message, serializer.Serialize(mess))
            End If

            ' The message variable is filled first, then the exception still propagates, so
            ' callers get both.
            Throw
        End Try

        ' set ETag parameter
        If etag = "" Then etag = sessionetag
        ' The ETag is chosen in this order: the explicit parameter, then the ETag of the last
        ' successful response, then "*", which matches any version in If-Match.
        If etag = "" Then etag = "*"

        ' check if batching is active
        If isBatching Then

            ' http method should always be post inside a batch
            If batchhttpmethod Is Nothing Then
                ' The batch method is fixed by its first operation. A batch started by an
                ' operation with a different method rejects this POST.
                batchhttpmethod = HttpMethod.Post
            ElseIf batchhttpmethod <> HttpMethod.Post Then
                Throw New ODataException("Different HTTP methods in one request batch are not supported: " & batchhttpmethod.ToString & ", " & HttpMethod.Post.ToString)
            End If

            ' determine batchservice for the first time
            If batchservice = "" Then
                ' The batch service is taken from the first operation by cutting at the last
                ' slash; for example, "SRV/Orders" gives "SRV". A slash at index 0 or no slash
                ' keeps the whole string.
                Dim k As Integer = service.LastIndexOf("/"c)
                If k > 0 Then
                    batchservice = service.Substring(0, k)
                Else
                    batchservice = service
                End If
            End If
            ' Every later operation must start with the same service prefix, compared
            ' case-insensitively, so that RelativePath can strip it.
            If Not service.StartsWith(batchservice, StringComparison.OrdinalIgnoreCase) Then
                Throw New ODataException(String.Format("URL does not match batch service '{0}': {1}", batchservice, service))
            End If

            Dim headers As List(Of (String, String)) = ResolveHeaderVariables(guixt, headervariables, valueconverter)
            ' add basic headers
            headers.Add(("Accept", "application/json"))

            ' headers for modify operations
            If mode = "PATCH" OrElse mode = "DELETE" Then
                headers.Add(("If-Match", etag))
            End If

            If mode = "PATCH" AndAlso Not isV2 Then
                headers.Add(("Prefer", "return=representation"))
            End If

            ' save input variables
            guixt.SetVariable("_odatalasturl", urlkey)
            guixt.SetVariable("_odatajson", json)
            guixt.SetVariable("_odataetag", etag)

            ' Add the operation to the batch queue
            Dim bo As New BatchOperation With {
                .RelativeUrl = RelativePath(urlkey, batchservice),
                .Body = json,
                .Headers = headers,
                .ResultVariable = result,
                .MessageVariable = message,
                .NewEtagVariable = newetag,
                .IsV2 = isV2,
                .Options = options,
                .IsRead = False,
                .Mode = mode
            }
            ' Nothing is sent here. The result, message and newetag variables are not filled now;
            ' only their names travel with the queued operation.
            batchQueue.Add(bo)

        Else
            ' normal non-batch operation

            ' save input variables
            guixt.SetVariable("_odatalasturl", urlkey)
            guixt.SetVariable("_odatajson", json)
            guixt.SetVariable("_odataetag", etag)

            ' Every mode goes out as an HTTP POST; PATCH and DELETE are carried in the
            ' X-HTTP-Method header below, so the request method itself never changes.
            httprequest = New HttpRequestMessage(HttpMethod.Post, urlkey)

            httpresponse = Nothing

            ' First try

            ' handling of OData V2 to provide JSON content and accept header
            If mode <> "DELETE" Then
                ' DELETE sends no body, even when values produced JSON.
                Dim jsonContent As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
                ' Add IEEE754Compatible=true parameter
                If Not isV2 Then jsonContent.Headers.ContentType.Parameters.Add(New NameValueHeaderValue("IEEE754Compatible", "true"))
                httprequest.Content = jsonContent
            End If

            httprequest.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            If mode = "PATCH" OrElse mode = "DELETE" Then
                ' set ETag of the row to be replaced 
                httprequest.Headers.Add("If-Match", etag)
                ' set also correct http method
                httprequest.Headers.Add("X-HTTP-Method", mode)
            End If

            ' In case of PATCH we also submit a "Prefer" header, asking for the 
            ' object to be returned as a result of the call.
            ' We do this to receive the new ETag of the post result and to be able 
            ' to make a further post without reading in between thus reducing the 
            ' number of HTTP calls.
            If mode = "PATCH" Then
                httprequest.Headers.Add("Prefer", "return=representation")
            End If

            ' provide also CSRF-Token in the header
            httprequest.Headers.Add("X-CSRF-Token", sessioncsrfToken)

            ' add headers variable values
            ApplyHeaderVariables(httprequest, guixt, headervariables, valueconverter)

            Try

                httpresponse = SendRequest(httprequest)
                guixt.SetVariable("_odatahttpstatuscode", CInt(httpresponse.StatusCode).ToString() & " " & httpresponse.StatusCode.ToString())

                If Not (httpresponse.IsSuccessStatusCode) Then
                    Dim responseBody = httpresponse.Content.ReadAsStringAsync().Result

                    ' Check error before if SAP connection information should be reconnected
                    ' reconnect if SAML problem is discovered (access denied with bad request, unfortunately Http-Code 400); repeat the logon only once
                    If httpresponse.StatusCode = System.Net.HttpStatusCode.BadRequest AndAlso Not (responseBody.Trim.StartsWith("{")) And reconnect Then
                        httpdispose()
                        ReLogon()
                        ' repeat update or insert request and do not repeat reconnection
                        Return UpdateCreateDeleteData(mode, service, values, headervariables, etag, navigation, message, options, result, newetag, False)
                    ElseIf httpresponse.StatusCode = HttpStatusCode.Forbidden AndAlso
                           String.Equals(getHeaderValue(httpresponse, "X-CSRF-Token"), "Required", StringComparison.OrdinalIgnoreCase) AndAlso csrf_request() <> "" Then
                        ' repeat update or insert request; csrf_request() will update sessionhttpclient with the new X-CSRF-Token
                        Return UpdateCreateDeleteData(mode, service, values, headervariables, etag, navigation, message, options, result, newetag, False)
                    Else
                        ' Other HTTP errors do not throw here. The parsed error is kept in mess,
                        ' the result is emptied, and the error only throws later if no message
                        ' variable is given.
                        mess = ParseODataErrorBody(responseBody)
                    End If
                End If

            Catch exg1 As Exception
                Dim exg = exg1
                Dim mssg1 = exg.Message
                While exg.InnerException IsNot Nothing
                    exg = exg.InnerException
                    mssg1 &= vbCrLf & exg.Message
                End While
                Throw New ODataException(mssg1)
            End Try

            ' The body is read even on error, so the sap-message header lookup below still has
            ' content to use.
            responseContent = httpresponse.Content.ReadAsStringAsync().Result

            Try

                ' return the result variable
                If result <> "" Then
                    If Not httpresponse.IsSuccessStatusCode Then
                        ' determine an empty resulting output structure or table
                        guixt.SetVariable(result, "")
                    Else
                        If String.IsNullOrEmpty(responseContent) Then
                            guixt.SetVariable(result, "")
                        Else
                            Dim expanded As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))
                            Dim extractedData As Object = ExtractResults(responseContent, sessionTotalCount, sessionDeliveredCount, navigation_list, expanded)
                            If extractedData Is Nothing Then
                                guixt.SetVariable(result, "")
                            Else
                                ' The result variable's own column list narrows the returned
                                ' fields.
                                Dim list_c As List(Of String) = determineColumns(guixt, result_list(0)).Trim().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
                                ReduceColumns(extractedData, list_c)
                                Dim dict_fi = determineFieldInfos(guixt, result_list(0))
                                guixt.SetVariable(result_list(0), ConvertAndSerializeOutput(extractedData, isV2, options, dict_fi))
                                ' Each further result variable gets the rows of its navigation
                                For i = 1 To result_list.Count - 1
                                    Dim rows As List(Of Dictionary(Of String, Object)) = Nothing
                                    expanded.TryGetValue(navigation_list(i - 1), rows)
                                    guixt.SetVariable(result_list(i), ConvertAndSerializeOutput(rows, isV2, options, determineFieldInfos(guixt, result_list(i))))
                                Next
                            End If
                        End If
                    End If
                End If

            Catch ex As ODataException
                ' A conversion failure of the response becomes an error message instead of an
                ' exception. Without a message variable it is rethrown at the end.
                mess = New SapMessageInfo
                mess.code = "GuiXT"
                mess.severity = "error"
                mess.message = String.Format("{0} (OData API)", ex.Message)
                mess.target = If(ex.PropertyName, "")
            End Try

            ' save the etag in the session and guixt variable for later reuse (e.g. next client call)
            If httpresponse.IsSuccessStatusCode Then
                ' The ETag is overwritten on every successful response, with "" if none is found.
                ' A later call without an etag then falls back to "*".
                sessionetag = getHeaderValue(httpresponse, responseContent, "ETag")
                If sessionetag <> "" Then
                    guixt.SetVariable("_odataetag", sessionetag)
                End If
                If newetag <> "" Then
                    guixt.SetVariable(newetag, sessionetag)
                End If

                ' in the case of CFIN x-csrf-token may change with a POST
                ' save the new x-csrf-token
                Dim resp_tok = getHeaderValue(httpresponse, "X-CSRF-Token")
                ' The CSRF token is replaced only by a real value. A "Required" reply, compared
                ' case-insensitively, keeps the old token.
                If Not String.IsNullOrEmpty(resp_tok) AndAlso resp_tok.ToLowerInvariant() <> "required" Then
                    sessioncsrfToken = resp_tok
                    guixt.SetVariable("_odatacsrftoken", sessioncsrfToken)
                End If

            End If


            ' The message variable is filled in this order: a parsed error, then the sap-message
            ' header, then a success entry built from the status code, for example code "HTTP201"
            ' with message "Created".
            If message <> "" Then
                Dim tmp_message As String = ""
                ' fill the message variable with the odata error if there is one
                If mess IsNot Nothing Then
                    tmp_message = serializer.Serialize(mess)
                Else
                    ' in case the result was filled with a message use it
                    If result IsNot Nothing Then
                        Dim tmp_mssg As String = getHeaderValue(httpresponse, responseContent, "sap-message")
                        If tmp_mssg <> "" Then
                            tmp_message = ReduceSapMessage(tmp_mssg)
                        Else
                            ' no message in SAP information -> fill success message
                            mess = New SapMessageInfo With {
                                .code = String.Format("HTTP{0}", CType(httpresponse.StatusCode, Integer)),
                                .message = httpresponse.StatusCode.ToString,
                                .severity = "success"}
                            tmp_message = serializer.Serialize(mess)
                        End If
                    Else
                        ' on insert and update set success message (maybe empty result)
                        mess = New SapMessageInfo With {
                            .code = "200",
                            .message = "Done",
                            .severity = "success"}
                        tmp_message = serializer.Serialize(mess)
                    End If
                End If
                guixt.SetVariable(message, tmp_message)
            Else
                ' without a message variable an error message is raised as an exception
                If mess IsNot Nothing AndAlso mess.severity = "error" Then
                    Throw New ODataException(mess.message)
                End If
            End If


        End If ' batching

    End Function

    ' convert JSON values to values in the userformat
    Public Sub ConvertValues(values As String, result As String, Optional options As String = "", Optional direction As String = "both", Optional odataVersion As String = "v2")
        If String.IsNullOrEmpty(values) Then
            Throw New ODataException("GuiXT: 'values' parameter is required")
        End If
        If String.IsNullOrEmpty(result) Then
            Throw New ODataException("GuiXT: 'result' parameter is required")
        End If

        Dim dir As String = If(direction, "").Trim().ToLowerInvariant()
        If dir <> "input" AndAlso dir <> "output" AndAlso dir <> "both" Then
            Throw New ODataException(String.Format("GuiXT: 'direction' must be 'input', 'output' or 'both', got '{0}'", direction))
        End If

        Dim odataver As String = If(odataVersion, "").Trim().ToLowerInvariant()
        If odataver = "" Then odataver = "v2"
        If odataver <> "v2" AndAlso odataver <> "v4" Then
            Throw New ODataException(String.Format("GuiXT: 'odataVersion' must be 'v2' or 'v4', got '{0}'", odataVersion))
        End If
        Dim isV2 As Boolean = (odataver = "v2")

        Dim guixt As New guixt
        Dim json As String = guixt.GetVariable(values)
        If String.IsNullOrEmpty(json) Then json = ""

        ' v2 services use /Date(ms)/ notation
        If isV2 Then json = ConvertV2DateTimeOffsets(json)

        Dim obj As Object
        Try
            obj = serializer.DeserializeObject(json)
        Catch ex As Exception
            Throw New ODataException(String.Format("GuiXT: invalid JSON in variable '{0}' - {1}", values, ex.Message))
        End Try

        Dim conv As New CustomValueConverter(sessionuserformatsettings, isV2, options, Nothing)

        ' convert the values
        If dir = "input" OrElse dir = "both" Then
            conv.ConvertDataTypesInput(obj)
        End If
        If dir = "output" OrElse dir = "both" Then
            conv.ConvertDataTypesOutput(obj)
        End If

        guixt.SetVariable(result, serializer.Serialize(obj))
    End Sub

    ''' <summary>
    ''' An empty values string gives an empty body, which is what DELETE sends. The first variable
    ''' must be a structure, since it is deserialized as a dictionary. Each later variable must be a
    ''' table, whose rows become the navigation property of the same position.
    ''' </summary>
    Public Function BuildNestedJson(guixt As guixt, values As String, navigation As String, isV2 As Boolean, options As String) As String
        ' check parameters
        If values = "" Then
            BuildNestedJson = ""
        Else
            ' build values list
            Dim values_list = values.Split(New Char() {","c}).Select(Function(s) s.Trim()).ToList()

            ' build navigation list
            Dim navigation_list As List(Of String)
            If Not String.IsNullOrEmpty(navigation) Then
                navigation_list = navigation.Split(New Char() {","c}).Select(Function(s) s.Trim()).ToList()
            Else
                navigation_list = New List(Of String)()
            End If

            If values_list.Count <> navigation_list.Count + 1 Then
                Throw New ODataException($"values ({values_list.Count} Elemente) must contain one element more than navigation ({navigation_list.Count} ")
            End If

            ' build list of json strings introduced from the values list
            Dim json_list As New List(Of String)
            For Each v In values_list
                Dim json_s As String = guixt.GetVariable(v)
                ' Only the first character is checked here; malformed JSON fails later in
                ' Deserialize.
                If String.IsNullOrEmpty(json_s) OrElse Not (json_s.StartsWith("[") Or json_s.StartsWith("{")) Then
                    Throw New ODataException(String.Format("GuiXT variable '{0}' is neither a table nor a structure variable", v))
                End If
                json_list.Add(json_s)

            Next

            ' deserialize the first json string into a dictionary
            Dim root = serializer.Deserialize(Of Dictionary(Of String, Object))(json_list(0))

            ' field infos of the first variable
            Dim values_fi = determineFieldInfos(guixt, values_list(0))

            ' convert input values in the first table
            Dim rootconverter As New CustomValueConverter(sessionuserformatsettings, isV2, options, values_fi)
            rootconverter.ConvertDataTypesInput(root)

            For i = 0 To navigation_list.Count - 1
                ' set variables
                Dim navigation_item = navigation_list(i)

                'json string of the navigation table variable
                Dim table_arr_json_string = json_list(i + 1)

                ' get object list from the json string of the current navigation table
                Dim t = serializer.Deserialize(Of Object())(table_arr_json_string)

                ' get fieldinfos for the table
                Dim values_fi_t = determineFieldInfos(guixt, values_list(i + 1))

                ' convert input values in the navigation table
                Dim tableconverter As New CustomValueConverter(sessionuserformatsettings, isV2, options, values_fi_t)
                tableconverter.ConvertDataTypesInput(t)

                ' Assigning the navigation key replaces any field of that name already in the
                ' structure.
                root(navigation_item) = t

            Next

            ' Serialize the root into a json string
            BuildNestedJson = serializer.Serialize(root)

        End If

    End Function

    Public Function ReadMetaData(
        ByVal service As String,
        Optional result As String = "", Optional ByVal entitytype As String = "", Optional ByVal entityname As String = "",
        Optional urloptions As String = "", Optional cache As String = "session", Optional message As String = "",
        Optional ByVal reconnect As Boolean = True
    ) As String

        Dim urlkey As String

        Dim httprequest As HttpRequestMessage
        Dim httpresponse As HttpResponseMessage
        Dim responseContent As String
        Dim mess As SapMessageInfo

        Dim tmp_result As String = ""

        ' metadata output
        Dim guixt As New guixt

        If message <> "" Then guixt.SetVariable(message, "")

        If sessionhttpclient Is Nothing Then
            ' no connection to the server exists
            Logon("*", "sap/opu/odata", "", "*", "*", "", "", "", "90", "")
        End If

        detectV2(service, guixt)

        ' Without a result variable nothing is read, but the service version has already been
        ' detected above.
        If result = "" Then
            ReadMetaData = ""
            Exit Function
        End If
        Dim selkey As String = determineColumns(guixt, result)
        Dim serv_qop = sessionhttpserver & "/" & service & "/$metadata"

        ' add client, language and urloptions to serv_qop
        serv_qop &= "?sap-language=" & sessionlanguage & "&sap-client=" & sessionclient
        If urloptions <> "" Then
            serv_qop &= "&" & urloptions
        End If
        ' The cache key is not the request URL. It appends the column selection and a
        ' "?entitytype=" / "?entityname=" suffix, so each filter combination is cached separately.
        ' The server is always asked for the full $metadata, which is filtered locally.
        urlkey = serv_qop & selkey
        ' add the cache keys to the urlkey
        If entitytype <> "" Then urlkey &= "?entitytype=" & entitytype
        If entityname <> "" Then urlkey &= "?entityname=" & entityname

        ' set the odata lasturl variable to the URL being read
        If cache = "" Then
            ' On a cache miss this value is overwritten below with the URL actually requested.
            guixt.SetVariable("_odatalasturl", serv_qop)
        Else
            guixt.SetVariable("_odatalasturl", serv_qop & " cache:=" & cache.ToLowerInvariant)
        End If


        Dim odatacache As String = ""
        Select Case cache.ToLowerInvariant
            Case "", "none"
                ' do not use the cache
            Case "transaction"
                ' The transaction cache is dropped whenever _transactionid changes, so entries
                ' live only for one transaction.
                Dim transid As String = guixt.GetVariable("_transactionid")
                If transactioncache_id <> transid Then
                    transactioncache = New Dictionary(Of String, String)
                    transactioncache_id = transid
                End If
                transactioncache.TryGetValue(urlkey, odatacache)
            Case "session"
                sessioncache.TryGetValue(urlkey, odatacache)
            Case "file"
                odatacache = filecache.GetUrlContent(urlkey)
            Case Else
                Throw New ODataException("Option cache=" & cache & " is not valid")
        End Select

        ' read metadata if it is not in the cache
        If odatacache = "" Then
            If cache = "" OrElse cache = "none" Then
                guixt.SetVariable("_odatalasturl", serv_qop)
            Else
                guixt.SetVariable("_odatalasturl", serv_qop & "  (cache:" & cache.ToLowerInvariant & ")")
            End If

            httprequest = New HttpRequestMessage(HttpMethod.Get, serv_qop)
            httpresponse = Nothing

            httprequest.Headers.Add("Accept", "application/xml")

            Try

                httpresponse = SendRequest(httprequest)
                guixt.SetVariable("_odatahttpstatuscode", CInt(httpresponse.StatusCode).ToString & " " & httpresponse.StatusCode.ToString)

                If Not (httpresponse.IsSuccessStatusCode) Then
                    Dim responseBody = httpresponse.Content.ReadAsStringAsync().Result

                    ' reconnect if SAML problem is discovered (access denied with bad request, unfortunately Http-Code 400); repeat the logon only once
                    If httpresponse.StatusCode = System.Net.HttpStatusCode.BadRequest AndAlso Not (responseBody.Trim.StartsWith("{")) And reconnect Then
                        httpdispose()
                        ReLogon()
                        ' repeat meta data fetching and do not repeat reconnection
                        Return ReadMetaData(service, result, entitytype, entityname, urloptions, cache, message, False)
                    End If

                    ' A 404 that names one of the selected columns is reported as an unknown
                    ' column instead of the raw OData error.
                    If httpresponse.StatusCode = System.Net.HttpStatusCode.NotFound Then
                        Dim errCol = IdentifyInvalidColumn(responseBody, selkey)
                        If errCol <> "" Then
                            Dim errText = "Column '" & errCol & "' not found"
                            If message <> "" Then
                                Dim errInfo As New SapMessageInfo With {
                                .code = "GuiXT",
                                .severity = "error",
                                .message = errText
                            }
                                guixt.SetVariable(message, serializer.Serialize(errInfo))
                            End If
                            Throw New ODataException(errText)
                        End If
                    End If

                    mess = ParseODataErrorBody(responseBody)
                    If message <> "" Then guixt.SetVariable(message, serializer.Serialize(mess))
                    Throw New ODataException(mess.message)
                End If

            Catch ex As Exception
                Dim ex1 = ex
                Dim mssg1 = ex1.Message
                While ex1.InnerException IsNot Nothing
                    ex1 = ex1.InnerException
                    mssg1 &= vbCrLf & ex1.Message
                End While
                Throw New ODataException(mssg1)
            End Try

            responseContent = httpresponse.Content.ReadAsStringAsync().Result

            tmp_result = ParseODataMetadata(responseContent, entitytype, entityname, selkey)
            ' if only some columns are required create distinct json
            If selkey <> "" Then tmp_result = makedistinctJSON(tmp_result, selkey)

            ' save metadata in cache
            Select Case cache.ToLowerInvariant
                Case "transaction"
                    transactioncache(urlkey) = tmp_result
                Case "session"
                    sessioncache(urlkey) = tmp_result
                Case "file"
                    filecache.SetUrlContent(urlkey, tmp_result)
            End Select
        Else
            ' cache is active and metadata is in the cache
            tmp_result = odatacache
        End If

        guixt.SetVariable(result, tmp_result)
        ReadMetaData = ""
    End Function

    ''' <summary>
    ''' This blocks the caller but pumps the message loop every 50 ms, so the UI stays responsive.
    ''' Other UI event handlers can run while a request is pending.
    ''' </summary>
    Public Function SendRequest(request As HttpRequestMessage) As HttpResponseMessage
        Dim t As Task(Of HttpResponseMessage) = sessionhttpclient.SendAsync(request)

        ' Let UI refresh while waiting until the request completes or the timeout exceeds
        While (Not t.IsCompleted)
            Application.DoEvents()
            Thread.Sleep(50)
        End While

        ' The HttpClient timeout ends the task as canceled. Other failures surface as an
        ' AggregateException from t.Result, which callers unwrap through InnerException.
        If t.IsCanceled Then
            Throw New ODataException($"OData request timeout exceeded after {CInt(sessionhttpclient.Timeout.TotalSeconds)} seconds" &
                                     $"(URL: {request.RequestUri}). If this happens frequently (e.g., with large batches)," &
                                     "use ixrefen.odata.logon and set  timeoutseconds:= to a higher value")
        End If

        Return t.Result
    End Function

    ' Helper to safely get attribute values
    Public Function GetAttrValue(attr As XAttribute, defaultValue As String) As String
        Return If(attr Is Nothing, defaultValue, attr.Value)
    End Function

End Class
