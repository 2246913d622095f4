Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath

Partial Public Class odata

    '''----------------------------------------------------------------------------------------------------------------------------------
    ''' <command>GuiXT: OData</command>
    ''' <syntax>Execute</syntax>
    ''' <define>Execute a URL with GET or POST operation</define>
    ''' <keyword service="YES"> OData service </keyword>
    ''' <keyword result="YES"> JSON table (e.g. _TABLE1) or field (e.g. LABEL-FIELD) to hold result </keyword>
    ''' <keyword headervariables="YES"> header variables with format ( Name1 = VAR1 | Name2 = VAR2 | ...) </keyword>
    ''' <keyword parameters="NO"> OData query parameters with format ( $filter(MATNR eq '*20*') $orderby(...) $select(VBELN POSNR NETWR) $expand ...</keyword>
    ''' <keyword values="NO"> new / updated values in JSON format
    ''' without navigation parameter: {"MBLNR": "{ML1F-TABLES-RESBD~MBLNR}", "POSNR": "0010", "MATNR": "{ID-CELL}", "LGORT": "{ML2F-TABLES-BUKRS~LGORTFIX}" }
    ''' with navigation parameter: [{"MBLNR": "{ML1F-TABLES-RESBD~MBLNR}", "POSNR": "0010", "MATNR": "{ID-CELL}", "LGORT": "{ML2F-TABLES-BUKRS~LGORTFIX}" }]</keyword>
    ''' <keyword navigation="NO"> one or more navigation parameters separated with '/' e.g. $expand=to_SalesOrderItem </keyword>
    ''' <keyword method="NO"> GET (default) or POST </keyword>
    ''' <keyword message="NO"> JSON structure with SAP Message </keyword>
    ''' <keyword options="NO"> JSON Options </keyword>
    ''' <description>
    ''' Read or write OData services. GET only works with one current user session/logon. GET parameters are generated through keyword
    ''' parameters. Several OData services may be used within one user session (keep-alive) and in one service loop. Therefore define
    ''' a new goal with label and goto parameter. With an finalize block you can close the session after a loop. POST {method="POST"} has
    ''' no logon. Batch operations may be used to post several items in one call. This is department for big sets of data. With POST a
    ''' values dataset and navigation properties may be used. To see the differences to a direct SAP access call please see 'Nesting data
    ''' in OData services'.
    '''
    ''' <div class="aligncenter">
    ''' <img src="guinethowto files/ixrefen-command-odataExecute.png" />
    ''' </div>
    '''
    ''' </description>
    ''' <example product="ixrefen File Interface" version="1.6.0">Example for reading OData
    ''' To generate the URL, the keywords headervariables and parameters will be used. The variables in the BODY of the message must be in
    ''' format {variablename}. The variables for the HEADER- definitions are single MessageItems or not brackted values. The result value
    ''' may contain a single field [{ALV-RESULT}] or a table [_TABLE1]. The result variable is added with a cell. The system resides in the
    ''' template variable TARGET-VARIABLE as defined in initialization. After ExecuteShowEntityTag the CSRFToken of the HTTP- method POST
    ''' is available as cell. The GET-call has to be the same URL than the POST method to use it.
    ''' Logoff ends also the keep-alive of the HTTP session.
    '''
    ''' <h3>Simple example without logon, the odata.*.true.url file contains query parameters</h3>
    ''' <list type="bullet">
    ''' <item>call initialize guixt= file = odata.*.true.url key=123456 target=SY-SYSID </item>
    ''' <item>call odata.execute service=Z_GUI_SERVICE_SRV/SalesOrderSet('{QT-FIELD-LINE~ID}') result="_TABLE1" message="STRUCT1" headervariables="APIKEY = _CVREG2~APIKEY | TARGET-VARIABLE= SY-SYSID | ID=LABEL-FIELD-LINE~ID | $format(json)" parameters="$expand(to_SalesOrderItems)" </item>
    ''' </list>
    ''' odata.*.true.url:
    ''' 	SALESORDER = 0000000999
    ''' 	APIKEY = APYKEY1
    ''' 	_odatabase02-csrftoken = Fetch
    '''
    ''' <h3>Simple example without logon, the *.false.url file contains query parameters</h3>
    ''' <list type="bullet">
    ''' <item>call initialize guixt= file = odata.*.false.url key=123456 target=SY-SYSID </item>
    ''' <item>call odata.execute service=Z_GUI_SERVICE_SRV/SalesOrderSet('{QT-FIELD-LINE~ID}') result="_TABLE1" message="STRUCT1" headervariables="APIKEY = _CVREG2~APIKEY | TARGET-VARIABLE= SY-SYSID | ID=LABEL-FIELD-LINE~ID | $format(json)" method=GET cache=file </item>
    ''' </list>
    ''' odata.*.false.url:
    ''' 	Service = /Z_GUI_SERVICE_SRV/SalesOrderSet('0000000999')
    ''' 	Parameter = $expand(to_SalesOrderItems)
    ''' </example>
    '''
    ''' <example product="ixrefen File Interface" version="1.6.0">
    ''' <h3>Example for simple data POST with OData (see Example in Execute() command for GET with OData)</h3>
    ''' This example explains the calling mechanism of Execute() with OData. Please be sure to use the right options in logon run (true / false
    ''' srv) and also matching url file. Therefore use the example from Execute() in case of any confusion for that run with true / false
    ''' server service name and query definitions (parameters).
    ''' </example>
    '''
    ''' <example product="ixrefen File Interface" version="1.73.0"> Generate the json body with employees
    ''' This sample generates a json body for a batch request. It contains the employees with empl1 and empl2, employee 1234 will not be created,
    ''' he already exists in SAP (a check via SAP_APPLICATIONLOG_READ Function Module is done). The employee is not added to the json because
    ''' the exist variable = 1. In the second sample, empl3, we just look at the result of the application log filter on top of the SAP table
    ''' BALHDR, if no record is found, then the variable was deleted, otherwise it exists and it's value is not empty. The check for empl2 is
    ''' the same, just the SAP_READTABLE is polling the SAP table ZEMPLOYEETRACK. The result of the read was _READ_TABLE and it's value is
    ''' translated into the exist variable (field 0 only).
    ''' <h3>Script</h3>
    ''' guixt.deactivate table = _json
    ''' guixt.call goal = employees
    ''' guixt.activate table = _json
    '''
    ''' guixt.label goal = employees
    ''' guixt.add table = _empl1 data = {ordinary: {firstname:"peter"}}
    ''' guixt.call odata.value service = ZTRPM_HR_EMPLOYEE_SRV/EmployeeSet values = "{ZTRPM_HR_EMPLOYEE_SRV.EmployeeSet}" headervariables="" parameter="" method= POST options = "{_OData.Type: 'ZTRPM_HR_EMPLOYEE_SRV.Ordinary'}"
    ''' guixt.goto goal = employees
    ''' </example>
    '''----------------------------------------------------------------------------------------------------------------------------------
    Public Function Execute(service As String, Optional result As String = "", Optional parameters As String = "", Optional values As String = "", Optional headervariables As String = "", Optional navigation As String = "", Optional method As String = "GET", Optional message As String = "", Optional options As String = "", Optional cache As String = "", Optional fromFile As String = "", Optional toFile As String = "", Optional toTempFile As String = "", Optional key As String = "", Optional reconnect As Boolean = True) As String
        ' Script variables are read and written through this instance for the whole call.
        Dim guixt As New guixt

        If message <> "" Then
            ' Cleared first, so a message left by an earlier call is never mistaken for this
            ' call's outcome. If the call throws before a message is set, the variable stays
            ' empty.
            guixt.SetVariable(message, "")
        End If

        '----- fromFile: file to be posted --------------------------------------------------------------------------------------------
        If fromFile <> "" Then

            '----- If using an optional 'fromFile' parameter, check for cache and if using a batch request --------------------------
            If isBatching Then Throw New ODataException("fromFile not supported in Batch mode.")

            ' Cache keys are not built from the file path, so file uploads are excluded from
            ' caching entirely.
            If cache <> "" Then Throw New ODataException("fromFile not supported in combination with cache.")

            '----- The filename must consist of valid characters, otherwise the security is no more ensured (like only writing to the
            '      temp directory, because we don't know what to search for in the filename) --------------------------------------
            Dim invalidCharsFile = Path.GetInvalidFileNameChars()
            ' GetFileName drops the directory part, so only characters in the last path
            ' segment are checked here.
            Dim fileNameOnly = Path.GetFileName(fromFile)

            ' Any invalid character rejects the file before a logon or request is made. The
            ' error lists every offending character, separated by spaces.
            If fileNameOnly.IndexOfAny(invalidCharsFile) >= 0 Then
                Throw New ODataException($"The filename '{fileNameOnly}' contains invalid characters: " &
                    String.Join(" ", fileNameOnly.Where(Function(c) invalidCharsFile.Contains(c))))
            End If
        End If

        '----- toTempFile should imply an arbitrary file name if a temp variable is given and no filename ----------------------------
        If toFile = "" And toTempFile <> "" Then
            ' Random name in the user's temp folder. The final extension is added only after
            ' the response arrives, from its Content-Type.
            toFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        End If

        If toFile <> "" Then
            '----- toFile requires a GET request -------------------------------------------------------------------------------------
            If method.Equals("GET", StringComparison.OrdinalIgnoreCase) = False Then
                ' Only "GET" in any casing is accepted. Any other text would also be sent as
                ' GET further down, but downloads reject it here. This check also covers
                ' toFile derived from toTempFile.
                Throw New ODataException("toFile requires method 'GET' ")
            End If

            '----- If using an optional 'toFile' parameter, check for cache and if using a batch request --------------------------
            If isBatching Then Throw New ODataException("toFile not supported in Batch mode.")
            If cache <> "" Then Throw New ODataException("toFile not supported in combination with cache.")

            '----- The filename must consist of valid characters, otherwise the security is no more ensured (like only writing to the
            '      temp directory, because we don't know what to search for in the filename) --------------------------------------
            Dim invalidChars = Path.GetInvalidFileNameChars()
            Dim fileName = Path.GetFileName(toFile)

            If fileName.IndexOfAny(invalidChars) >= 0 Then
                Throw New ODataException($"The filename '{fileName}' contains invalid characters: " &
                    String.Join(" ", fileName.Where(Function(c) invalidChars.Contains(c))))
            End If
        End If

        '----- Check if a logon has been made ------------------------------------------------------------------------------------------
        If sessionhttpclient Is Nothing Then
            ' With no session yet, the first Execute logs on implicitly with default
            ' arguments.
            Logon("*", "sap/opu/odata", "", "*", "*", "", "", "", "90", "")
        End If

        '----- Determine whether the service is V2 or V4 -------------------------------------------------------------------------------
        Dim isV2 = detectV2(service, guixt)

        '----- Build the request url with service, parameters, language and sap-client -------------------------------------------------
        Dim requesturl As String = sessionhttpserver & "/" & service

        '----- Add key (single value, composite key is not supported) and optional value for key. To identify the field for the key
        '      the service keyword is used. A specific GET is generated from parameters={key}, values = {key} OR parameters = {service}
        '       URL_Parameters -------------------------------------------------------------------------------------------------------
        Dim keyvalue As String
        ' key names a script variable, not a literal. An empty variable value adds no
        ' predicate, so the request addresses the whole entity set.
        If key <> "" Then

            '----- Get the variable value by the key name and try to build the key predicate -------------------------------------------
            keyvalue = guixt.GetVariable(key)

            If keyvalue <> "" Then

                Dim FieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, key)

                Dim keyvalueconverter As New CustomValueConverter(sessionuserformatsettings, isV2, options, FieldInfos)
                ' The predicate is appended right after the service path, e.g.
                ' "Svc/SalesOrderSet" becomes "Svc/SalesOrderSet(<predicate>)".
                requesturl &= "(" & BuildODataKeyPredicate(keyvalue, keyvalueconverter) & ")"

            End If
        End If

        '----- Builds the odata.value url variants --------------------------------------------------------------------------------------
        If toFile <> "" Then requesturl &= "/$value"

        '----- Language and client -----------------------------------------------------------------------------------------------------
        requesturl &= "?sap-language=" & sessionlanguage & "&sap-client=" & sessionclient

        '----- Add the parameters from the parameters variable -------------------------------------------------------------------------
        If parameters <> "" Then

            ' Fill Fieldinfo dictionary
            Dim FieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, parameters)

            ' Build parameters ! keyword parameters (not keyword values) with options
            Dim ParameterValueConverter As New CustomValueConverter(sessionuserformatsettings, isV2, options, FieldInfos)
            ' An empty parameter string adds nothing to the URL.
            Dim requestparameters As String = BuildODataParameters(guixt, parameters, ParameterValueConverter, isV2)

            '----- Add the parameters to the url --------------------------------------------------------------------------------------
            If requestparameters <> "" Then requesturl &= "&" & requestparameters

        End If

        '----- Remember URL ------------------------------------------------------------------------------------------------------------
        If cache = "" Then
            ' Set on every call, including batch and cache-hit calls, before any request is
            ' sent.
            guixt.SetVariable("_odatalasturl", requesturl)
        Else
            ' Example: cache "File" is recorded as "<url> cache:=file".
            guixt.SetVariable("_odatalasturl", requesturl & " cache:=" & cache.ToLowerInvariant)
        End If

        '----- Determine the HTTP method -----------------------------------------------------------------------------------------------
        Dim requestmethod As HttpMethod = If(method.ToUpperInvariant = "POST", HttpMethod.Post, HttpMethod.Get)

        '----- Build the body with values. ---------------------------------------------------------------------------------------------
        Dim jsontext As String = ""
        ' messageinfo stays Nothing unless an error is parsed; the message handling at the end
        ' depends on this.
        Dim messageinfo As SapMessageInfo = Nothing
        ' Stays Nothing on a cache hit.
        Dim httpresponse As HttpResponseMessage = Nothing

        ' No field infos here: header values are converted with the session and option
        ' settings only.
        Dim valueconverter = New CustomValueConverter(sessionuserformatsettings, isV2, options, Nothing)

        Dim json As String = ""
        Dim bytecontent As Byte() = Nothing

        If fromFile <> "" Then
            '----- Ein Dateiinhalt wird als Request übergeben ------------------------------------------------------------------------
            Try
                ' The whole file is held in memory and sent as one byte array.
                bytecontent = File.ReadAllBytes(fromFile)
            Catch ex As Exception
                Dim errorString = $"GuiXT: Could not read contentfile '{fromFile}' - {ex.Message}"

                If message <> "" Then
                    Dim errorinfo As New SapMessageInfo With {
                        .code = "GuiXT",
                        .severity = "error",
                        .message = errorString,
                        .target = ""
                    }
                    ' The error is written to the message variable before throwing, so scripts
                    ' that catch the failure still see the reason.
                    guixt.SetVariable(message, serializer.Serialize(errorinfo))
                End If

                Throw New ODataException(errorString)
            End Try

        ElseIf values <> "" Then

            Try
                ' BuildNestedJson reports the failing property in PropertyName. It goes to
                ' target, or "" when not set.
                json = BuildNestedJson(guixt, values, navigation, isV2, options)
            Catch exop As ODataException

                If message <> "" Then
                    Dim errorinfo As New SapMessageInfo With {
                        .code = "GuiXT",
                        .severity = "error",
                        .message = $"{exop.Message} (OData API)",
                        .target = If(exop.PropertyName, "")
                    }
                    guixt.SetVariable(message, serializer.Serialize(errorinfo))
                End If

                ' A bare Throw rethrows the original exception unchanged.
                Throw
            End Try
            ' Set only when values are given; a call without values leaves the previous
            ' _odatajson in place.
            guixt.SetVariable("_odatajson", json)

        End If

        '----- Check for existing cache call with a hash key ---------------------------------------------------------------------------
        Dim cacheKey As String = requesturl
        If bytecontent IsNot Nothing Then
            ' The body hash is part of the cache key, so two calls with the same URL but
            ' different JSON or file content are cached separately. Example: "<url>#body=<hash
            ' of json>". Without a body, the key is the URL alone.
            cacheKey &= "#body=" & ComputeSha256Hex(bytecontent)
        ElseIf json <> "" Then
            cacheKey &= "#body=" & ComputeSha256Hex(json)
        End If

        ' On a hit, jsontext receives the cached body and no request is sent, even in batch
        ' mode.
        If TryGetFromCache(cacheKey, cache, guixt, jsontext) Then

            '----- Result is already in cache -------------------------------------------------------------------------------------------
        Else

            '----- Starting a Batch Request. A batch service without method? Set method and check for same HTTP- Method -------------
            If isBatching Then

                ' The first queued operation fixes the HTTP method for the whole batch.
                If batchhttpmethod Is Nothing Then
                    batchhttpmethod = requestmethod

                ElseIf batchhttpmethod <> requestmethod Then
                    Throw New ODataException("Different HTTP methods in one request batch are not supported: " & batchhttpmethod.ToString() & ", " & requestmethod.ToString())

                End If

                '----- The batchservice name may be shorter than all other ones. It must match the first chars of the next batch call
                If batchservice = "" Then

                    '----- Use service name up to last slash only -----------------------------------------------------------------------
                    Dim index = service.LastIndexOf("/"c)
                    ' The batch prefix is the first service up to its last slash. For example,
                    ' "Z_SRV/SalesOrderSet" gives "Z_SRV", so a later "Z_SRV/ItemSet" passes
                    ' the StartsWith check. If there is no slash, or the slash is the first
                    ' character, the whole service is the prefix.
                    If index > 0 Then
                        batchservice = service.Substring(0, index)
                    Else
                        batchservice = service
                    End If

                End If

                '----- All batches must be within the same service name ------------------------------------------------------------------
                If Not service.StartsWith(batchservice, StringComparison.OrdinalIgnoreCase) Then
                    Throw New ODataException($"URL does not match batch service '{batchservice}': {service}")
                End If

                '----- The headers variable must contain the Accept and Content-Type header only once ------------------------------
                Dim Headers As List(Of (Name As String, Value As String)) = ResolveHeaderVariables(guixt, headervariables, valueconverter)

                ' Each queued operation carries the same Accept header as a single request.
                Headers.Add(("Accept", "application/json, application/xml;q=0.9, */*;q=0.8;odata.metadata=minimal"))

                If bytecontent IsNot Nothing AndAlso
                          Not Headers.Any(Function(h) h.Name.Equals("Content-Type", StringComparison.OrdinalIgnoreCase)) Then
                    Headers.Add(("Content-Type", GetMimeTypeFromExtension(fromFile)))
                End If

                If bytecontent IsNot Nothing AndAlso
                          Not Headers.Any(Function(h) h.Name.Equals("Slug", StringComparison.OrdinalIgnoreCase)) Then
                    Headers.Add(("Slug", EscapeHeaderValue(Path.GetFileName(fromFile))))
                End If

                ' Batch parts address their resource relative to the batch service, including
                ' the query string built above.
                Dim relativeUrl As String = RelativePath(requesturl, batchservice)

                '----- Hinzufügen der Anfrage zur Batchliste -----------------------------------------------------------------------------
                batchQueue.Add(New BatchOperation() With {
                    .RelativeUrl = relativeUrl,
                    .Body = json,
                    .Headers = Headers,
                    .ResultVariable = result,
                    .MessageVariable = message,
                    .IsV2 = isV2,
                    .Options = options
                })

                ' Queued operations return immediately without touching the result or message
                ' variables. Those variable names are stored in the operation so they can be
                ' filled when the batch runs.
                Return ""

            End If

            '----- Sending a simple request ------------------------------------------------------------------------------------------
            Dim requestmessage As HttpRequestMessage = New HttpRequestMessage(requestmethod, requesturl)

            requestmessage.Headers.Add("Accept", "application/json, application/xml;q=0.9, */*;q=0.8;odata.metadata=minimal")

            If bytecontent IsNot Nothing Then
                ' Use the files content
                requestmessage.Content = New ByteArrayContent(bytecontent)
            ElseIf json <> "" Then
                ' Set the Content-Type
                requestmessage.Content = New StringContent(json, Encoding.UTF8, "application/json")
            End If

            '----- Apply additional headers ------------------------------------------------------------------------------------------
            ApplyHeaderVariables(requestmessage, guixt, headervariables, valueconverter)

            '----- Attach file parameters ------------------------------------------------------------------------------------------------
            If bytecontent IsNot Nothing AndAlso requestmessage.Content.Headers.ContentType Is Nothing Then
                ' This runs after ApplyHeaderVariables so that a Content-Type given in
                ' headervariables wins. The extension-based type only fills a gap.
                requestmessage.Content.Headers.ContentType = New MediaTypeHeaderValue(GetMimeTypeFromExtension(fromFile))
            End If

            ' Same ordering as Content-Type: a Slug from headervariables is kept, otherwise
            ' the bare file name of fromFile is sent.
            If bytecontent IsNot Nothing AndAlso requestmessage.Headers.Contains("Slug") = False Then
                AddRequestHeader(requestmessage, "Slug", Path.GetFileName(fromFile), valueconverter)
            End If

            If requestmethod = HttpMethod.Post Then
                ' Only POST carries the CSRF token from the session. GET requests never send
                ' it.
                requestmessage.Headers.Add("X-CSRF-Token", sessioncsrfToken)
            End If

            Try
                httpresponse = SendRequest(requestmessage)
                ' Example value: "404 NotFound". It is set before the success check, so errors
                ' are recorded too.
                guixt.SetVariable("_odatahttpstatuscode", CInt(httpresponse.StatusCode).ToString() & " " & httpresponse.StatusCode.ToString)

                '---- Check the response status code for success or error -----------------------------------------------------------
                If Not httpresponse.IsSuccessStatusCode Then

                    ' The body is read synchronously with .Result, and it is read again later
                    ' as jsontext.
                    Dim responseContent = httpresponse.Content.ReadAsStringAsync().Result

                    '---- Bad Request and not a password change, either timeout or CSRF --------------------------------------------
                    If httpresponse.StatusCode = HttpStatusCode.BadRequest AndAlso responseContent.Trim().StartsWith("{") = False And reconnect Then

                        '---- Offer a retry after reconnect -------------------------------------------------------------------------
                        httpdispose()
                        ' A 400 whose body does not start with "{" is treated as an expired
                        ' session or a rejected CSRF token, not as a service error. The client
                        ' is dropped and a fresh logon fetches a new session before the one
                        ' retry.
                        ReLogon()
                        ' The retry passes reconnect=False, so a second non-JSON 400 after the
                        ' new logon is handled as an ordinary error instead of looping. The
                        ' recursive call repeats every step from the top, including clearing
                        ' the message variable and rebuilding the body.
                        Return Execute(service, result, parameters, values, headervariables, navigation, method, message, options, cache, fromFile, toFile, toTempFile, key, False)
                    End If

                    ' If a message variable is given, an HTTP error does not throw. Execution
                    ' continues: the error body is read again below, can fill the result
                    ' variable, and the parsed error ends up in the message variable.
                    messageinfo = ParseODataErrorBody(responseContent)

                    If message = "" Then
                        Throw New ODataException(messageinfo.message)
                    End If

                End If

            Catch odataex As ODataException
                ' ODataExceptions, including those thrown for error responses above, pass
                ' through unchanged; only other exceptions are wrapped below.
                Throw
            Catch ex As Exception
                Dim errorMessage As String = ex.Message
                ' Inner exception messages are appended one per line. Network failures from
                ' HttpClient often carry the useful cause only in an inner exception.
                Do While ex.InnerException IsNot Nothing
                    ex = ex.InnerException
                    errorMessage &= vbNewLine & ex.Message
                Loop
                Throw New ODataException(errorMessage)
            End Try

            '----- In case of $value and file content write bytes to file ----------------------------------------------------------
            If toFile <> "" Then

                ' With toFile, an HTTP error always throws, even when a message variable is
                ' given. The message is stored first so the script can still read it.
                If messageinfo IsNot Nothing Then
                    '----- An error message that occurred while reading the content is returned --------------------------------
                    If message <> "" Then
                        guixt.SetVariable(message, serializer.Serialize(messageinfo))
                    End If

                    Throw New ODataException(messageinfo.message)
                End If

                Dim targetFile = toFile

                '----- Generate a temp name irrespective of the parameter variant and store in toTempFile variable result ----------
                If toTempFile <> "" Then
                    Dim extension = GetExtensionFromMimeType(httpresponse.Content.Headers.ContentType?.MediaType)
                    ' The extension from the response Content-Type is appended directly to the
                    ' random name, with no separator added here. If Content-Type is missing,
                    ' Nothing is passed to the lookup.
                    targetFile &= extension

                    ' Only files named through toTempFile are recorded in TempFiles; a plain
                    ' toFile is not.
                    TempFiles.Add(targetFile)
                    guixt.SetVariable(toTempFile, targetFile)
                End If

                '----- The target folder must exist, otherwise don't write and throw an error -------------------------------------
                Dim targetDirectory = Path.GetDirectoryName(targetFile)

                ' An empty directory means a bare file name, which is written relative to the
                ' current directory.
                If Not String.IsNullOrEmpty(targetDirectory) AndAlso Not Directory.Exists(targetDirectory) Then
                    Try
                        Directory.CreateDirectory(targetDirectory)
                    Catch dirEx As Exception
                        Throw New ODataException($"Target folder '{targetDirectory}' could not be created: {dirEx.Message}")
                    End Try
                End If

                Dim contentstream As Stream = Nothing

                Try
                    contentstream = httpresponse.Content.ReadAsStreamAsync().Result

                    '----- Write the content ------------------------------------------------------------------------------------------
                    Try
                        ' FileMode.Create overwrites an existing file of the same name.
                        Using targetstream As New FileStream(targetFile, FileMode.Create, FileAccess.Write)
                            contentstream.CopyTo(targetstream)
                            targetstream.Flush()
                        End Using

                    Catch exAccess As UnauthorizedAccessException
                        Throw New ODataException($"No authorization to write file '{targetFile}'. ")

                    Catch dirEx As DirectoryNotFoundException
                        Throw New ODataException($"The target folder for '{targetFile}' does not exist.")

                    Catch pathEx As PathTooLongException
                        Throw New ODataException($"File path '{targetFile}' too long (Windows-Limit).")

                    Catch notSupportedEx As NotSupportedException
                        Throw New ODataException($"File path '{targetFile}' invalid.")

                    Catch argEx As ArgumentException
                        Throw New ODataException($"File name '{targetFile}' contains invalid characters.")

                    Catch ioEx As IOException
                        '----- Check for special conditions Disk full, file is locked, ... -----------------------------------------
                        If (ioEx.HResult And &HFFFF) = 112 Then ' 0x80070070	ERROR_DISK_FULL 112 (0x70)	Es ist nicht genügend Festplattenspeicher vorhanden.
                            Throw New ODataException($"Not enough space to write '{targetFile}'.")

                        ElseIf (ioEx.HResult And &HFFFF) = 32 Then ' ERROR_SHARING_VIOLATION 32 (0x20)	Der Prozess kann nicht auf die Datei zugreifen, da sie von einem anderen Prozess verwendet wird.

                            Throw New ODataException($"The file '{targetFile}' is locked by a different process.")
                        Else
                            Throw New ODataException($"Error while writing file '{targetFile}': {ioEx.Message}")
                        End If

                    End Try

                Catch odae As ODataException
                    ' Write failures are stored in the message variable with an "(OData API)"
                    ' suffix, then rethrown.
                    If message <> "" Then
                        messageinfo = New SapMessageInfo With {
                            .code = "GuiXT",
                            .severity = "error",
                            .message = $"{odae.Message} (OData API)"
                        }

                        guixt.SetVariable(message, serializer.Serialize(messageinfo))
                    End If
                    Throw

                Finally
                    If contentstream IsNot Nothing Then
                        ' The response stream is released whether or not the write succeeded.
                        contentstream.Dispose()
                    End If
                End Try

                ' Downloads return here, before the result and message handling. On success
                ' the result variable is left unchanged and the message variable keeps the
                ' empty value set at the start.
                Return ""
            End If

            ' The body is read as text for the result, the message and the cache.
            jsontext = httpresponse.Content.ReadAsStringAsync().Result
            ' Only non-download responses reach this point; the raw body text of a successful
            ' response is stored under the key built above.
            If messageinfo Is Nothing Then StoreInCache(cacheKey, cache, jsontext)

        End If

        '----- Handling of response values and sap message -----------------------------------------------------------------------------
        Dim elementtext As String

        '----- Result to a variable ----------------------------------------------------------------------------------------------------
        If result <> "" Then
            '----- Extract the result rows from the JSON, keep the result's columns and convert them to the output format ---------------
            '----- The _metadata- part of the result may be missing in case of service = filename -----------------------------------

            If String.IsNullOrEmpty(jsontext) Then
                ' An empty body clears the result variable instead of leaving an old value.
                guixt.SetVariable(result, "")
            Else
                Dim totalcount As Integer = 0
                Dim deliveredcount As Integer = 0
                ' The total and delivered counts are not used here.
                Dim newresult = ExtractResults(jsontext, totalcount, deliveredcount, Nothing, Nothing)
                ' V2 wraps a function import's complex or primitive result in a property named after it
                Dim functionimport = service.Substring(service.LastIndexOf("/"c) + 1)
                If isV2 AndAlso TypeOf newresult Is IDictionary(Of String, Object) AndAlso newresult.Count = 1 AndAlso newresult.ContainsKey(functionimport) Then newresult = newresult(functionimport)

                If newresult Is Nothing Then
                    guixt.SetVariable(result, "")
                Else

                    '----- Only a part of the fields? --------------------------------------------------------------------------------------

                    Dim columns As String = determineColumns(guixt, result)
                    ' Columns are comma-separated; empty entries are dropped. "Name,,Material"
                    ' keeps two columns.
                    If columns <> "" Then

                        ' Spalten aus Metadaten extrahieren (z. B. Name, Material, Chargennummer, QM im Prüfbestand)
                        Dim metadataColumns As List(Of String) = columns.Trim().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()

                        ' Tabelle auf gewünschte Spalten reduzieren (unsichtbare Felder ausfiltern)
                        ReduceColumns(newresult, metadataColumns)

                    End If

                    '----- Get the correct output format settings -----------------------------------------------------------------------

                    Dim FieldInfos As Dictionary(Of String, String) = determineFieldInfos(guixt, result)

                    '----- Get the settings from user settings and options for V2 /V4 ---------------------------------------------------
                    elementtext = ConvertAndSerializeOutput(newresult, isV2, options, FieldInfos)

                    guixt.SetVariable(result, elementtext)

                End If
            End If

        End If

        '----- Handling of sap_message header response ---------------------------------------------------------------------------------
        If message <> "" Then

            ' Warning: According to SAP Notes 194160 - "SAP Message Management", the maximum length of a process message is limited to
            '          220 characters. Ergo the maximum length of the "sap-message" is limited
            Dim serialized As String = ""

            ' Message priority: a parsed error first, then the sap-message response header,
            ' then the plain HTTP status, and last the cache-hit placeholder. A Nothing
            ' httpresponse here means the answer came from the cache.
            If messageinfo IsNot Nothing Then
                serialized = serializer.Serialize(messageinfo)
            ElseIf httpresponse IsNot Nothing Then
                Dim sapmessage = getHeaderValue(httpresponse, jsontext, "sap-message")
                If sapmessage <> "" Then
                    serialized = ReduceSapMessage(sapmessage)
                Else
                    ' Reached only for successful responses without a sap-message header,
                    ' because errors already set messageinfo. Example: status 200 gives code
                    ' "HTTP200" and message "OK".
                    messageinfo = New SapMessageInfo() With {
                        .code = $"HTTP{CInt(httpresponse.StatusCode)}",
                        .message = httpresponse.StatusCode.ToString,
                        .severity = "success"
                        }
                    serialized = serializer.Serialize(messageinfo)
                End If

            Else
                ' Cache hit: no request was sent, so a fixed success message stands in for the
                ' HTTP status.
                messageinfo = New SapMessageInfo() With {
                    .code = "200 (Cache)",
                    .message = "Done",
                    .severity = "success"
                    }
                serialized = serializer.Serialize(messageinfo)
            End If

            guixt.SetVariable(message, serialized)

        End If

        ' Always returns ""; all output goes through script variables.
        Return ""

    End Function


End Class
