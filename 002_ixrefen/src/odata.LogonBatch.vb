Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Partial Public Class odata

#Region "Connect_disconnect"

    Function Logon(
            Optional server As String = "*", Optional service As String = "sap/opu/odata", Optional authmode As String = "",
            Optional user As String = "*", Optional password As String = "*", Optional ticket As String = "",
            Optional headervariables As String = "", Optional message As String = "",
            Optional timeoutseconds As String = "90", Optional nocertificatevalidation As String = "") As String

        Dim app As New guixt
        If message <> "" Then app.SetVariable(message, "")
        Try
            ' Check Feature
            Dim state = app.Info(0)
            If state.StartsWith("E: ") Then Throw New ODataException("GuiXT feature 'OData interface' " & " not available: " & state.Substring(3))
            If app.Info(0) <> "X" Then Throw New ODataException("GuiXT feature 'OData interface' " & " not available")
            httpdispose()
            ' Default server values
            If server = "*" Then server = app.Info(1)
            server = server.Trim.ToLowerInvariant
            server = server.TrimEnd("/"c)
            If authmode = "" Then
                authmode = "basic"
                If server.Contains("authmode=sso") Then
                    authmode = "sso"
                    server = server.Replace("authmode=sso", "").Trim
                End If
            End If
            ' Initialize Cache (for the current session)
            If filecache Is Nothing Then
                Dim cachepath = app.Info(3)
                filecache = New CacheManager(cachepath)
            End If
            ' Security protocol
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ' Set connection limits (Depending on your server capacity)
            Net.ServicePointManager.DefaultConnectionLimit = 10
            Net.ServicePointManager.MaxServicePointIdleTime = 300000
            Try : Net.ServicePointManager.ReusePort = True : Catch ex As NotImplementedException : End Try ' Mono has no ReusePort
            Net.ServicePointManager.Expect100Continue = False
            ' Handle http client connection setup
            sessionhttphandler = New HttpClientHandler()
            sessionhttphandler.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
            sessionhttphandler.UseCookies = True
            sessionhttphandler.CookieContainer = New System.Net.CookieContainer()
            ' nocertificatevalidation must be set to X for not raising an error if certificate is not validated
            If nocertificatevalidation.ToLowerInvariant = "x" Then
                sessionhttphandler.ServerCertificateCustomValidationCallback = Function(requestMessage, certificate, chain, sslErrors) True
            End If
            ' Get the certificates from the store
            Dim store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2
            Dim certenum As System.Security.Cryptography.X509Certificates.X509Certificate2Enumerator = store.Certificates.GetEnumerator
            Do While certenum.MoveNext
                cert = certenum.Current
                sessionhttphandler.ClientCertificates.Add(cert)
            Loop
            store.Close()
            ' Server + service
            If (server.StartsWith("http://") Or server.StartsWith("https://")) Then
                sessionhttpserver = server
            Else
                sessionhttpserver = "https://" & server
            End If
            ' Determine auth method
            Select Case authmode.ToLowerInvariant
                Case = "anonymous"
                Case = "basic"
                    ' Get the user and password, if necessary from request
                    If user = "*" Then user = app.GetVariable("_user")
                    ' Password not passed to logon, try to take from mem
                    If password = "*" Then
                        Dim cinfo = app.Info(2)
                        password = app.Dec(cinfo, "guixtinter_info")
                    End If
                    ' No password found => enter it once
                    If (password = "") Then
                        ' Ask for the password
                        ' create form and controls
                        Dim form As New Windows.Forms.Form
                        Dim labelPassword As Windows.Forms.Label
                        Dim textBox As Windows.Forms.TextBox
                        Dim button As Windows.Forms.Button
                        ' configure form
                        form.Text = "Password required for SAP OData access on " & server
                        form.Width = 300
                        form.Height = 200
                        ' Configure controls	
                        labelPassword = New Windows.Forms.Label With {.Text = "Please enter the password of user " & user, .Left = 10, .Top = 10, .Width = 270}
                        textBox = New Windows.Forms.TextBox With {.PasswordChar = "*"c, .Left = 10, .Top = 50, .Width = 270}
                        button = New Windows.Forms.Button With {.Text = "OK", .Left = 210, .Top = 100}
                        AddHandler button.Click, Sub(sender, e)
                                                     form.Close()
                                                 End Sub
                        form.Controls.Add(labelPassword)
                        form.Controls.Add(textBox)
                        form.Controls.Add(button)
                        form.ShowDialog()
                        ' Set password
                        password = textBox.Text
                        form.Dispose()
                    End If
                    If user = "" OrElse password = "" Then Exit Select
                    sessionhttphandler.Credentials = New Net.NetworkCredential(user, password)

                Case = "sso"
                    ' Use the logged-in user's credentials for SSO, additional to X509 Windows domain certificate
                    sessionhttphandler.Credentials = Net.CredentialCache.DefaultNetworkCredentials
                    ' Use the logged-in user's credentials for any proxy with proxy-based authentication
                    sessionhttphandler.DefaultProxyCredentials = Net.CredentialCache.DefaultCredentials
                    ' Preauthenticate for SSO
                    sessionhttphandler.PreAuthenticate = True

                Case = "ticket"
                    ' Prepare MYSAPSSO2 cookie for SAP authentication via CookieContainer
                    Dim mysapsso2Cookie As New System.Net.Cookie("MYSAPSSO2", ticket) With {
                        .Domain = New Uri(sessionhttpserver).Host}
                    sessionhttphandler.CookieContainer.Add(New Uri(sessionhttpserver), mysapsso2Cookie)

            End Select
            ' Fetch csrf token at logon only
            Dim fullUri = sessionhttpserver & "/" & service
            ' Append client
            sessionclient = app.GetVariable("_client")
            fullUri &= "?sap-client=" & sessionclient
            ' Append language from user settings
            sessionlanguage = app.GetVariable("_language2") ' 2-char format, to be compatible with OData conventions, anyway distinct from _language
            If Not sessionlanguage = "" Then fullUri &= "&sap-language=" & sessionlanguage
            Dim responseMessage As HttpResponseMessage = Nothing

            sessionhttpclient = New HttpClient(sessionhttphandler)
            Dim resolvedTimeoutSeconds As Integer
            If Not Integer.TryParse(timeoutseconds, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, resolvedTimeoutSeconds) OrElse
                        resolvedTimeoutSeconds <= 0 Then
                Throw New ODataException($"GuiXT: Invalid Logon parameter timeoutseconds:= '{timeoutseconds}' ")
            End If
            sessionhttpclient.Timeout = TimeSpan.FromSeconds(resolvedTimeoutSeconds)
            ' Add x-csrf-token and set to fetch
            sessionhttpclient.DefaultRequestHeaders.Add("X-CSRF-Token", "Fetch")
            ' Add cache headers
            sessionhttpclient.DefaultRequestHeaders.Add("Cache-Control", "no-cache, no-store")
            sessionhttpclient.DefaultRequestHeaders.Add("Pragma", "no-cache")
            Dim request As New HttpRequestMessage(HttpMethod.Get, fullUri)
            request.Headers.Add("Accept", "application/json, application/xml;q=0.9, */*;q=0.8")
            app.SetVariable("_odatalasturl", fullUri)
            ' Execute logon
            Try
                responseMessage = SendRequest(request)
                app.SetVariable("_odatahttpstatuscode", CType(responseMessage.StatusCode, Integer).ToString & " " & responseMessage.StatusCode.ToString)
                If responseMessage.StatusCode = Net.HttpStatusCode.BadRequest Then
                    Dim body = responseMessage.Content.ReadAsStringAsync.Result
                    httpdispose()
                    Throw New ODataException(body)
                ElseIf responseMessage.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    httpdispose()
                    Throw New ODataException("No authorization")
                End If
            Catch ex As Exception
                Dim x = ex
                Dim msg = x.Message
                Do While x.InnerException IsNot Nothing
                    x = x.InnerException
                    msg &= vbCrLf & x.Message
                Loop
                httpdispose()
                Throw New ODataException(msg)
            End Try
            ' Logon done. Set all Session variables  
            sessionserver = server
            sessionservice = service
            sessionauthmode = authmode
            sessionuser = user
            sessionpassword = app.Enc(password, sessionuser & sessionuser)
            sessionticket = ticket
            sessiontimeoutseconds = timeoutseconds
            sessionnocertificatevalidation = nocertificatevalidation
            ' Save csrf token to session variable
            Dim token = getHeaderValue(responseMessage, "X-CSRF-Token")
            If Not String.IsNullOrEmpty(token) AndAlso token.ToLowerInvariant <> "required" Then
                sessioncsrfToken = token
                app.SetVariable("_odatacsrftoken", sessioncsrfToken)
            End If
            ' Load user and format settings, needed to convert JSON object model to ABAP format and into serialized ABAP data, sent back to caller
            sessionusersettings = GetUserFormatSettings()
            If sessionusersettings IsNot Nothing Then
                sessionuserformatsettings = DecodeUserFormatSettings(sessionusersettings)
            Else
                ' Default format settings
                sessionuserformatsettings = New UserFormatSettings With {.DateFormat = "yyyy-MM-dd", .DecimalSeparator = ".", .GroupSeparator = ",", .Language = "en", .TimeZone = "UTC"}
            End If

            Logon = ""

        Catch ex As ODataException
            ' Save error message to Guixt variable if given
            If message <> "" Then
                Dim sapinfo As New SapMessageInfo
                sapinfo.code = "GuiXT"
                sapinfo.severity = "error"
                sapinfo.message = $"OData Logon failed: {ex.Message}"
                sapinfo.target = ""
                app.SetVariable(message, serializer.Serialize(sapinfo))
            End If
            Throw
        End Try
    End Function

    ' ReLogon() — re-authenticates using all session variables stored at the last Logon() call.
    ' The caller is responsible for any subsequent retry of failed requests (e.g. in RequestBatch reconnect path).
    ' - Returns: "" on success, throws ODataException on failure
    ' - Belongs to reconnection workflow of RequestBatch.
    Private Function ReLogon() As String
        Dim app As New guixt
        Return Logon(sessionserver, sessionservice, sessionauthmode, sessionuser, app.Dec(sessionpassword, sessionuser & sessionuser), sessionticket, "", "", sessiontimeoutseconds, sessionnocertificatevalidation)
    End Function

    ' Logoff()
    ' - Closes connection, session and cleans up application variables
    ' - Returns "" for compatibility with application model  
    Function Logoff() As String
        Dim app As New guixt
        httpdispose()
        app.SetVariable("_odata*", "")
        Logoff = ""
    End Function

#End Region

#Region "Csrf"

    Function csrf_request() As String
        ' Requests and returns a CSRF token from the server if available.
        ' This method sends a GET request to the SAP UserProfileProperties OData service.
        ' If the server responds with a valid token, it is stored in the session and returned.
        ' - Returns the token header value if the request succeeded.
        ' - Returns an empty String "" if the request fails.

        Dim fullUri = sessionhttpserver & "/sap/opu/odata/ui2/interop/UserProfileProperties"
        Dim request As New HttpRequestMessage(HttpMethod.Get, fullUri)
        request.Headers.Add("Accept", "application/json")
        Dim response = SendRequest(request)
        If Not response.IsSuccessStatusCode Then
            Return ""
        End If
        ' Get and save token, if set
        Dim token = getHeaderValue(response, "X-CSRF-Token")
        If Not String.IsNullOrEmpty(token) AndAlso token.ToLowerInvariant <> "required" Then
            sessioncsrfToken = token
            Dim app As New guixt
            app.SetVariable("_odatacsrftoken", sessioncsrfToken)
        End If
        Return token
    End Function

#End Region

#Region "Batch"

    Function CreateBatch(Optional service As String = "", Optional Transactional As String = "X") As String
        If sessionhttpclient Is Nothing Then
            Logon()
        End If
        DeleteBatch()
        Me.isBatching = True
        Me.batchQueue = New List(Of BatchOperation)
        Me.batchservice = service
        Me.batchhttpmethod = Nothing ' Set by first operation
        Me.batchTransactional = Transactional.ToUpperInvariant = "X"
        Dim app As New guixt
        app.SetVariable("_odatalasturl", "CreateBatch " & service)
        app.SetVariable("_odatajson", "")
        app.SetVariable("_odataetag", "")
        Return ""
    End Function

    Function DeleteBatch() As String
        Me.isBatching = False
        Me.batchQueue = New List(Of BatchOperation)
        Me.batchservice = ""
        Me.batchhttpmethod = Nothing
        Me.lastBatchOps = Nothing
        Me.lastBatchResults = Nothing
        Dim app As New guixt
        app.SetVariable("_odatalasturl", "DeleteBatch")
        app.SetVariable("_odatajson", "")
        app.SetVariable("_odataetag", "")
        Return ""
    End Function

    Function RequestBatch(Optional message As String = "", Optional returnstatus As String = "", Optional returnrequestbody As String = "", Optional reconnect As Boolean = True, Optional ops As List(Of BatchOperation) = Nothing) As String
        ' Request Batch only resets batchQueue and internal Batch Variables to avoid usage without CreateBatch
        ' Results are filled in passed ops list for each operation. Operations are kept in batch 
        Me.isBatching = False
        InitializeReadSession()
        If ops Is Nothing Then ops = Me.batchQueue
        Me.batchQueue = New List(Of BatchOperation)
        If ops.Count = 0 Then Return ""

        Dim app As New guixt
        Dim responseBody As String = ""
        ' --- CACHE CHECK: partition all operations into cache-hits and actual network requests ---
        Dim networkOps = ops.Where(Function(o) o.CachedResult Is Nothing).ToList()
        app.SetVariable("_odatalasturl", "RequestBatch " & ops.Count.ToString & " requests " & batchservice)

        ' --- EXECUTE SINGLE BATCH REQUEST (only for non-cached operations) ---
        Dim responseParts As List(Of BatchOperationResult)
        Dim requestbody As String = ""
        If networkOps.Count = 0 Then
            ' All operations were served from cache — skip HTTP entirely
            responseParts = New List(Of BatchOperationResult)
        Else
            ' Build multipart/mixed request body
            Dim isWriteBatch As Boolean = Me.batchhttpmethod <> HttpMethod.Get
            Dim batchBoundary As String = "batch_" & Guid.NewGuid().ToString("N")
            Dim changesetBoundary As String = "changeset_" & Guid.NewGuid().ToString("N")
            ' Create batch request
            Dim fullUri = Me.sessionhttpserver & "/" & Me.batchservice & "/$batch"
            ' Language, if used must go to the batch URL 
            fullUri &= "?sap-language=" & Me.sessionlanguage & "&sap-client=" & Me.sessionclient

            ' Detect V2 protocol from the service URL, passed to the body builder (only networkOps)
            Dim isV2 = detectV2(batchservice, app)
            requestbody = BuildBatchBody(networkOps, batchBoundary, changesetBoundary, isWriteBatch, batchTransactional, isV2)

            ' Construct a method request for the batch

            Dim request As New HttpRequestMessage(HttpMethod.Post, fullUri)
            ' Set mandatory multipart headers before setting content
            Dim content As New StringContent(requestbody)
            content.Headers.ContentType = New MediaTypeHeaderValue("multipart/mixed")
            content.Headers.ContentType.Parameters.Add(New NameValueHeaderValue("boundary", batchBoundary))

            ' Set content, headers and  request
            request.Content = content
            request.Headers.Add("Accept", "multipart/mixed")
            ' Set security token if required
            request.Headers.Add("X-CSRF-Token", Me.sessioncsrfToken)

            ' Send request to server

            Dim responseMessage As HttpResponseMessage
            Try
                ' Send the OData request to the OData server and measure its duration
                Dim requestWatch As New Stopwatch
                requestWatch.Start()
                responseMessage = SendRequest(request)
                requestWatch.Stop()
                Me.sessionRequestMs.Add(requestWatch.ElapsedMilliseconds)
                app.SetVariable("_odatahttpstatuscode", CType(responseMessage.StatusCode, Integer).ToString & " " & responseMessage.StatusCode.ToString)
                If responseMessage.StatusCode = Net.HttpStatusCode.BadRequest Then
                    ' Invalid client-side request
                    Dim body = responseMessage.Content.ReadAsStringAsync.Result
                    ' Check to reconnect (no OData error body returned)
                    If (Not body.Trim().StartsWith("{")) And reconnect Then
                        httpdispose()
                        ReLogon()
                        Return RequestBatch(message, returnstatus, returnrequestbody, False, ops)
                    End If
                    httpdispose()
                    Throw New ODataException(body)
                ElseIf responseMessage.StatusCode = Net.HttpStatusCode.Forbidden AndAlso String.Equals(getHeaderValue(responseMessage, "X-CSRF-Token"), "Required", StringComparison.OrdinalIgnoreCase) Then
                    ' Request CSRF Token if possible and rerun batch
                    If Not csrf_request() = "" Then Return (RequestBatch(message, returnstatus, returnrequestbody, False, ops))
                ElseIf responseMessage.StatusCode = Net.HttpStatusCode.Unauthorized Then ' Unauthorized
                    httpdispose()
                    Throw New ODataException("No authorization")
                End If
            Catch ex As Exception
                Dim x = ex
                Dim msg = x.Message
                Do While x.InnerException IsNot Nothing
                    x = x.InnerException
                    msg &= vbCrLf & x.Message
                Loop
                ' Throwing exception for connection failed
                Throw New ODataException("GuiXT: Batch-Request failed - " & msg)
            End Try

            ' Save csrf token from response to allow running next operations in new session
            Dim token = getHeaderValue(responseMessage, "X-CSRF-Token")
            If Not String.IsNullOrEmpty(token) AndAlso token.ToLowerInvariant <> "required" Then
                sessioncsrfToken = token
                app.SetVariable("_odatacsrftoken", sessioncsrfToken)
            End If

            ' Parse raw batch result

            responseBody = responseMessage.Content.ReadAsStringAsync.Result
            Dim responseBoundary = ExtractBoundary(responseMessage)
            responseParts = ParseBatchResponse(responseBody, responseBoundary, networkOps.Count, 0)
        End If
        ' --- BUILD FULL RESULT LIST: cached ops get status 200, network ops get actual response ---
        Dim allResults As New List(Of BatchOperationResult)
        Dim networkIndex As Integer = 0
        For Each o In ops
            If o.CachedResult IsNot Nothing Then
                ' Operation was already in cache
                allResults.Add(New BatchOperationResult With {.HttpStatus = "200 (cached)", .Success = True, .Body = o.CachedResult})
            Else
                ' Operation was actually executed over the network (if networkIndex >= responseParts.Count,
                ' the changeset returned one response only, or nothing at all).
                Dim resp As BatchOperationResult
                If networkIndex < responseParts.Count Then
                    resp = responseParts(networkIndex)
                ElseIf responseParts.Count > 0 Then
                    resp = responseParts(0)
                Else
                    resp = New BatchOperationResult With {.Success = False, .HttpStatus = "", .Body = "Changeset rolled back"}
                End If
                allResults.Add(resp)
                o.HttpStatus = resp.HttpStatus
                ' Save successful read result in cache
                If o.IsRead AndAlso o.CacheMode <> "" AndAlso resp.Success Then
                    StoreInCache(o.CacheKey, o.CacheMode, resp.Body)
                End If
                networkIndex += 1
            End If
        Next
        Me.lastBatchOps = ops
        Me.lastBatchResults = allResults

        ' --- SAVE STATUS IF REQUESTED: JSON array with one entry per operation (1:1 match with URLs) ---
        If returnstatus <> "" Then
            Dim statusList As New List(Of Dictionary(Of String, Object))
            For i As Integer = 0 To allResults.Count - 1
                Dim resp = allResults(i)
                If resp.Success Then
                    statusList.Add(New Dictionary(Of String, Object) From {
                    {"index", i + 1},
                    {"url", ops(i).RelativeUrl},
                    {"httpstatus", resp.HttpStatus},
                    {"success", resp.Success},
                    {"type", "S"},
                    {"message", ""},
                    {"code", ""},
                    {"target", ""}})
                Else
                    ' For errors use ODataErrorBody parsing
                    Dim errorInfo = ParseODataErrorBody(resp.Body)
                    statusList.Add(New Dictionary(Of String, Object) From {
                    {"index", i + 1},
                    {"url", ops(i).RelativeUrl},
                    {"httpstatus", resp.HttpStatus},
                    {"success", resp.Success},
                    {"type", errorInfo.type},
                    {"message", errorInfo.message},
                    {"code", errorInfo.code},
                    {"target", errorInfo.target}})
                End If
            Next
            app.SetVariable(returnstatus, serializer.Serialize(statusList))
        End If

        ' --- SAVE REQUEST BODY IF REQUESTED ---
        If returnrequestbody <> "" Then
            app.SetVariable(returnrequestbody, requestbody)
        End If

        ' --- SAVE ERROR RESULT TO MESSAGE ---

        If message <> "" Then
            ' Save first failed operation in GuiXT variable "message" as ABAP messages.
            Dim firstError = responseParts.FirstOrDefault(Function(r) Not r.Success)
            If firstError IsNot Nothing Then
                Dim serror = ParseODataErrorBody(firstError.Body)
                app.SetVariable(message, serializer.Serialize(serror))
            Else
                ' Save Default Result OK message
                Dim sapinfo As New SapMessageInfo
                sapinfo.code = "ODATA_BATCH_PROCESSED"
                sapinfo.severity = "success"
                sapinfo.message = "OData batch request processed"
                app.SetVariable(message, serializer.Serialize(sapinfo))
            End If
        End If

        ' --- PREPARE REQUEST DURATION ---
        Dim totalms = Me.sessionRequestMs.Sum()
        Dim requeststime = String.Format("{0} batched requests in {1} ms", ops.Count.ToString, totalms)
        If networkOps.Count <> ops.Count Then
            requeststime = String.Format("{0} batched requests, where {1} cached, in {2} ms", ops.Count.ToString, (ops.Count - networkOps.Count).ToString, totalms)
        End If
        app.SetVariable("_odatarequests", requeststime)
        Return ""
    End Function

    Function FetchBatchResult(indexfrom1 As Integer) As String

        ' Validate that a completed batch is available (i.e. RequestBatch() was called before)
        If Me.lastBatchOps Is Nothing OrElse Me.lastBatchResults Is Nothing Then
            Throw New ODataException("GuiXT: FetchBatchResult was called, but there is no completed batch (RequestBatch is missing or the batch was empty).")
        End If
        ' Map number to list index (count from 1)
        Dim indexfrom0 = indexfrom1 - 1
        If indexfrom0 < 0 OrElse indexfrom0 >= Me.lastBatchOps.Count Then
            Throw New ODataException($"GuiXT: FetchBatchResult - Index {indexfrom1} is outside the valid range (1 to {Me.lastBatchOps.Count}).")
        End If

        Dim app As New guixt
        Dim op = Me.lastBatchOps(indexfrom0)
        Dim result = If(indexfrom0 < Me.lastBatchResults.Count, Me.lastBatchResults(indexfrom0), Nothing)
        Dim resultvariable = op.ResultVariable
        Dim messagevariable = op.MessageVariable
        Dim etagvariable = op.NewEtagVariable
        Dim success = If(result IsNot Nothing, result.Success, False)
        Dim responseBody = If(result IsNot Nothing, result.Body, "")

        ' --- V2 DATETIMEOFFSET CONVERSION ---
        ' In V2, DateTimeOffset is output in /Date(ms+offset)/ format in JSON. Convert to ISO 8601 before processing.
        If detectV2(batchservice, app) Then
            responseBody = ConvertV2DateTimeOffsets(responseBody)
        End If

        app.SetVariable("_odatalasturl", "Fetch Nr." & (indexfrom0 + 1).ToString & " Status Code: " & op.HttpStatus)
        app.SetVariable("_odatajson", "")
        app.SetVariable("_odataetag", "")

        ' Handle Read Operation and return
        If op.IsRead Then
            Return FetchReadBatchResult(op, success, responseBody)
        End If

        ' Save result to GuiXT output variable (Output fields)
        If resultvariable <> "" Then
            If Not success OrElse String.IsNullOrEmpty(responseBody) Then
                app.SetVariable(resultvariable, "")
            Else
                Dim totalcount = 0
                Dim deliveredcount = 0
                Dim results = ExtractResults(responseBody, totalcount, deliveredcount, Nothing, Nothing)
                If results Is Nothing Then
                    app.SetVariable(resultvariable, "")
                Else
                    Dim cols As String = determineColumns(app, resultvariable)
                    If cols <> "" Then
                        ' Convert the column list string to List(Of String) for ReduceColumns
                        Dim listcolumns = cols.Trim.Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList
                        ReduceColumns(results, listcolumns)
                    End If
                    ' Convert and serialize results using the field infos of the result variable
                    Dim fieldinfos = determineFieldInfos(app, resultvariable)
                    Dim jsonOutput = ConvertAndSerializeOutput(results, op.IsV2, op.Options, fieldinfos)
                    app.SetVariable(resultvariable, jsonOutput)
                End If
            End If
        End If

        ' Save result to GuiXT output variable (message)
        If messagevariable <> "" Then
            Dim messagejson As String = ""
            If Not success Then
                ' Parse errors and consider ErrorDetails in message text
                Dim serror = ParseODataErrorBody(responseBody)
                messagejson = serializer.Serialize(serror)
            End If
            app.SetVariable(messagevariable, messagejson)
        End If

        ' -----------------------
        ' Save etag in variables 
        ' -----------------------

        If success And Not result Is Nothing Then

            ' Collect from result first
            sessionetag = result.ETag
            If sessionetag = "" Then
                ' Otherwise take the etag from the body
                sessionetag = getHeaderValue(Nothing, responseBody, "ETag")
            End If
            If Not sessionetag = "" Then app.SetVariable("_odataetag", sessionetag)
            If Not etagvariable = "" Then app.SetVariable(etagvariable, sessionetag)
        End If
        ' Return blank for Function lib compatibility
        Return ""
    End Function

    ' FetchAllBatchResults()
    Function FetchAllBatchResults() As String
        ' Save All batch results to underlying GuiXT variables
        Dim app As New guixt
        If Me.lastBatchOps Is Nothing Then
            app.SetVariable("_odatalasturl", "FetchAllBatchResults, no results")
            Return ""
        End If

        Dim resultindex = 0
        Do While Me.lastBatchOps IsNot Nothing AndAlso resultindex < Me.lastBatchOps.Count
            resultindex += 1
            FetchBatchResult(resultindex)
        Loop
        app.SetVariable("_odatalasturl", "FetchAllBatchResults, count: " & Me.lastBatchOps.Count.ToString)
        Return ""
    End Function

#End Region

End Class
