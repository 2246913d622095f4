Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports System.Xml
Imports System.Xml.Linq
Imports S10Net

Partial Class odata

    ''' <summary>
    ''' Builds the OData parameter string (name=literal&amp;...) from a GuiXT table or structure variable.
    ''' </summary>
    Public Function BuildODataParameters(guixt As guixt, parameters As String, converter As CustomValueConverter, isV2 As Boolean) As String
        ' A Nothing argument also equals "" in VB and returns "".
        If parameters = "" Then
            Return ""
        End If
        ' A missing colcount means the name is not a structure or table variable. A quote suggests
        ' literal text was passed instead of a name, which is rejected. Any other unknown name
        ' yields no parameters.
        If guixt.GetVariable(parameters & ".colcount") = "" Then
            If parameters.Contains("'") Then
                Throw New ODataException("parameters:  Please specify the name of a GuiXT structure or table variable")
            End If
            Return ""
        End If

        Dim json As String = guixt.GetVariable(parameters)
        Dim trimmed As String = json.TrimStart()
        If trimmed = "" Then
            Return ""
        End If

        ' The first non-blank character decides between table and structure.
        Select Case trimmed(0)
            Case "["c
                ' Table variable: list of name/value entries
                Dim variables As List(Of ParameterVariable)
                Try
                    variables = serializer.Deserialize(Of List(Of ParameterVariable))(json)
                Catch ex As Exception
                    Throw New ODataException(String.Format("GuiXT: Invalid parameters table '{0}' - {1}", parameters, ex.Message))
                End Try
                If variables Is Nothing Then
                    Return ""
                End If
                Dim parts As New List(Of String)
                For Each variable In variables
                    ' Entries without a name are skipped silently.
                    If variable.name IsNot Nothing AndAlso variable.name <> "" Then
                        ' A missing table value reaches the converter as "" rather than Nothing.
                        Dim rawValue As Object = If(variable.value, "")
                        Dim converted As Object = converter.ConvertParameterValue(variable.name, rawValue)
                        parts.Add(variable.name & "=" & FormatODataParameterLiteral(converted, isV2))
                    End If
                Next
                Return String.Join("&", parts)

            Case "{"c
                ' Structure variable: one object with the parameters as fields
                Dim fields As Dictionary(Of String, Object)
                Try
                    fields = TryCast(serializer.DeserializeObject(json), Dictionary(Of String, Object))
                Catch ex As Exception
                    Throw New ODataException(String.Format("GuiXT: Invalid parameters structure '{0}' - {1}", parameters, ex.Message))
                End Try
                If fields Is Nothing Then
                    Return ""
                End If
                Dim fieldParts As New List(Of String)
                For Each field In fields
                    If field.Key <> "" Then
                        ' A JSON null field reaches the converter as Nothing. Unless the converter
                        ' changes it, it is written as null.
                        Dim converted As Object = converter.ConvertParameterValue(field.Key, field.Value)
                        fieldParts.Add(field.Key & "=" & FormatODataParameterLiteral(converted, isV2))
                    End If
                Next
                Return String.Join("&", fieldParts)

            Case Else
                Throw New ODataException(String.Format("GuiXT: Invalid parameters '{0}' - expected JSON array or object, got '{1}'", parameters, trimmed(0)))
        End Select
    End Function

    ' ------------------------------------------------------------
    ' OData URL literal formatting
    '
    '   String          → single-quoted, escaped
    '   Integer         → plain number
    '   Decimal         → plain number; OData v2 appends 'M'
    '   DateTime        → plain in v4; datetime'...' in v2
    '   DateTimeOffset  → plain in v4; datetimeoffset'...' in v2
    ' ------------------------------------------------------------

    ''' <summary>
    ''' Converts a .NET value to a correctly formatted OData URL operator literal.
    ''' </summary>
    Public Function FormatODataParameterLiteral(value As Object, isV2 As Boolean) As String
        ' DBNull is treated like Nothing and becomes the unquoted keyword null.
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return "null"

        ElseIf TypeOf value Is String Then
            Return "'" & EscapeODataStringLiteral(CStr(value)) & "'"

        ElseIf TypeOf value Is Boolean Then
            ' OData needs lowercase keywords, whereas Boolean.ToString gives "True"/"False".
            Return If(CBool(value), "true", "false")

        ElseIf TypeOf value Is Int32 Then
            Return FormatIntegerLiteral(CInt(value), isV2)

        ElseIf TypeOf value Is Decimal Then
            Return FormatDecimalLiteral(CDec(value), isV2)

        ElseIf TypeOf value Is DateTimeOffset Then
            Return FormatDateTimeOffsetLiteral(CType(value, DateTimeOffset), isV2)

        ElseIf TypeOf value Is Date Then
            Return FormatDateLiteral(CDate(value), isV2)

        ElseIf TypeOf value Is DateTime Then
            Return FormatDateLiteral(CDate(value), isV2)

        Else
            ' Only Int32 and Decimal get their own formatting. Long, Double and similar types are
            ' written invariant, unquoted and without any v2 suffix, e.g. 1.5 gives "1.5".
            Return Convert.ToString(value, CultureInfo.InvariantCulture)

        End If
    End Function

    ''' <summary>
    ''' Formats a 32-bit integer as an OData URL operator literal. No separator characters.
    ''' </summary>
    Public Function FormatIntegerLiteral(value As Integer, isV2 As Boolean) As String
        ' Integer literal has no quotes or separator characters.
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Formats a decimal number as an OData URL operator literal.
    ''' Appends 'M' suffix for OData v2. No suffix for other OData versions.
    ''' </summary>
    Public Function FormatDecimalLiteral(value As Decimal, isV2 As Boolean) As String
        ' The scale of the decimal is kept, e.g. 1.50 gives "1.50", or "1.50M" in v2.
        Dim s As String = value.ToString(CultureInfo.InvariantCulture)
        If isV2 Then
            ' In OData v2, the decimal literal requires the 'M'/'m' suffix.
            Return s & "M"
        End If
        ' No suffix for other OData versions (e.g. v4).
        Return s
    End Function

    ''' <summary>
    ''' Formats a .NET date or date+time value as an OData URL operator literal.
    ''' Date-only values produce a literal without time (v2: with T00:00:00). Values with a time component
    ''' produce a literal with "T" separator, HH:mm:ss and optional milliseconds;
    ''' outside v2 followed by the local offset (+HH:MM / -HH:MM) for local times, otherwise Z.
    ''' </summary>
    Public Function FormatDateLiteral(value As DateTime, isV2 As Boolean, Optional asDateOnly As Boolean? = Nothing) As String
        ' An explicit asDateOnly wins. Otherwise any value at exactly 00:00:00.000 is written as
        ' date-only, even if a time was meant.
        Dim forceDateOnly As Boolean = If(asDateOnly.HasValue, asDateOnly.Value, value.TimeOfDay = TimeSpan.Zero)
        ' If the time part is midnight, treat as date-only.
        If forceDateOnly Then
            Dim s As String = value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            If isV2 Then
                Return "datetime'" & s & "T00:00:00'"
            End If
            Return s
        Else
            Dim s As String = value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
            ' Milliseconds appear only when non-zero, e.g. 14:05:09 with 120 ms gives
            ' "T14:05:09.120". Ticks below one millisecond are dropped.
            If value.Millisecond <> 0 Then s &= "." & value.Millisecond.ToString("000", CultureInfo.InvariantCulture)
            ' Timezone designator: DateTime.Kind = Local → offset; otherwise "Z".
            If isV2 Then
                ' OData v2: always the datetime'...' form with time portion.
                Return "datetime'" & s & "'"
            End If
            'Conversion of datetime 
            Dim offSetStr As String
            If value.Kind = DateTimeKind.Local Then
                ' Local time
                Dim ts As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(value)
                ' The offset is taken for this value's own instant, so daylight saving time is
                ' applied per value. Duration strips the sign before formatting, e.g. -05:30 gives
                ' "-05:30".
                offSetStr = If(ts < TimeSpan.Zero, "-", "+") & ts.Duration.ToString("hh\:mm")
            Else
                ' UTC or unspecified
                offSetStr = "Z"
            End If
            Return s & offSetStr
        End If
    End Function

    ''' <summary>
    ''' Formats a .NET DateTimeOffset value as an OData URL operator literal.
    ''' Date and time with optional milliseconds, offset Z (UTC) or +HH:MM / -HH:MM.
    ''' </summary>
    Public Function FormatDateTimeOffsetLiteral(value As DateTimeOffset, isV2 As Boolean) As String
        ' Date and time portion.
        Dim s As String = value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        If value.Millisecond <> 0 Then s &= "." & value.Millisecond.ToString("000", CultureInfo.InvariantCulture)
        'Timezone designator from offset.
        Dim offSetStr As String
        ' Any zero offset is written as Z, whatever the value's origin.
        If value.Offset = TimeSpan.Zero Then
            ' UTC offset
            offSetStr = "Z"
        Else
            offSetStr = If(value.Offset < TimeSpan.Zero, "-", "+") & value.Offset.Duration.ToString("hh\:mm")
        End If
        If isV2 Then
            Return "datetimeoffset'" & s & offSetStr & "'"
        End If
        Return s & offSetStr
    End Function


    Public Function makedistinctJSON(ByVal jsonString As String, ByVal columns As String) As String

        ' Without a column list the JSON is returned untouched and not deduplicated.
        If columns = "" Then Return jsonString

        'split the available columns and create a List
        Dim columnlist As List(Of String) = columns.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(c) c.Trim()).ToList()

        ' Only a string starting with "[" at position 0 is reduced. Objects and strings with
        ' leading whitespace come back unchanged.
        If jsonString.StartsWith("[") Then
            'auch für andere JSON, die mit [ eine Liste starten
            'Deserialize to list and remove non listed keys (should be removed by the controller!)
            Dim dictionaryList = serializer.Deserialize(Of List(Of Dictionary(Of String, Object)))(jsonString)

            ' Column names match case-insensitively here, but the kept keys keep the casing they
            ' had in the JSON.
            Dim newDictionaryList = dictionaryList.Select(Function(dict) dict.
                    Where(Function(kvp) columnlist.Contains(kvp.Key, StringComparer.OrdinalIgnoreCase)
                    ).ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
                ).ToList()

            Dim comparer As New DictionaryComparer()

            ' Now select only the distinct ones using the comparer
            Dim uniqueRows = newDictionaryList.Distinct(comparer)
            ' sort by values of the dictionaries
            newDictionaryList = uniqueRows.OrderBy(Function(r) String.Join(vbNullChar, r.Values.Select(Function(v) If(v Is Nothing, Nothing, v.ToString())))).ToList()
            jsonString = serializer.Serialize(newDictionaryList)
        End If

        Return jsonString

    End Function

    ''' <summary>
    ''' reduces rows to the specified columns by removing all other columns
    ''' used when a result variable defines columns, so that only those are delivered
    ''' </summary>
    ''' <param name="node">deserialized JSON node</param>
    ''' <param name="columnlist">list of columns which should remain</param>
    ''' <remarks></remarks>
    Private Sub ReduceColumns(node As Object, columnlist As List(Of String))

        ' Case 1: node is dictionary - remove all properties which are not in columnlist
        Dim dict As IDictionary(Of String, Object) = TryCast(node, IDictionary(Of String, Object))
        If dict IsNot Nothing Then
            ' Keys are collected first and removed afterwards, because removing from a dictionary
            ' while enumerating it throws.
            Dim toRemove As New List(Of String)
            For Each prop In dict
                ' This match is case-sensitive, unlike the column filter in makedistinctJSON.
                If Not columnlist.Contains(prop.Key) Then
                    toRemove.Add(prop.Key)
                End If
            Next
            For Each key In toRemove
                dict.Remove(key)
            Next
            ' A dictionary's own values are not visited, so nested objects inside a kept column
            ' keep all their properties.
            Exit Sub
        End If

        ' Case 2: node is an enumeration of items
        If TypeOf node Is IEnumerable AndAlso Not TypeOf node Is String Then
            For Each item In CType(node, IEnumerable)
                ReduceColumns(item, columnlist)
            Next
        End If

    End Sub

    Public Function ExtractMessage(ByVal jsonOrXmlString As String) As String
        ' Prüfe, ob jsonOrXmlString wie JSON aussieht
        If jsonOrXmlString.TrimStart.StartsWith("{") OrElse jsonOrXmlString.TrimStart.StartsWith("[") Then
            Try
                Dim serializer As New JavaScriptSerializer()
                Dim data = serializer.DeserializeObject(jsonOrXmlString)

                If data IsNot Nothing Then
                    ' A JSON array root fails this DirectCast. The catch then lets the body fall
                    ' through to the XML attempt, which also fails, so the raw input is returned.
                    Dim result As Dictionary(Of String, Object) = DirectCast(data, Dictionary(Of String, Object))
                    ' A JSON object without an "error" key also falls through, ending in the raw
                    ' input being returned.
                    If result.ContainsKey("error") Then
                        Dim errorDict As Dictionary(Of String, Object) = DirectCast(result("error"), Dictionary(Of String, Object))
                        Dim errorText As String = ""
                        If errorDict.ContainsKey("message") Then
                            Dim errorMessage = errorDict("message")
                            ' The message may be a dictionary holding "value" or a plain string.
                            ' Both shapes are read.
                            If TypeOf errorMessage Is Dictionary(Of String, Object) Then
                                Dim errorMessageDict As Dictionary(Of String, Object) = DirectCast(errorMessage, Dictionary(Of String, Object))
                                If errorMessageDict.ContainsKey("value") Then
                                    errorText &= CStr(errorMessageDict("value"))
                                End If
                            Else
                                errorText &= CStr(errorMessage)
                            End If
                        End If

                        Dim SAP_Transaction = DictionaryExtensions.GetNestedValue(errorDict, "innererror", "Error_Resolution", "SAP_Transaction")
                        Dim SAP_Note = DictionaryExtensions.GetNestedValue(errorDict, "innererror", "Error_Resolution", "SAP_Note")
                        If SAP_Transaction IsNot Nothing Then
                            errorText &= " " & vbCrLf & CStr(SAP_Transaction)
                        End If
                        If SAP_Note IsNot Nothing Then
                            errorText &= " " & vbCrLf & CStr(SAP_Note)
                        End If
                        Return errorText
                    End If
                End If
            Catch ex As Exception
                'nothing, try next format
            End Try
        End If
        ' Only a body starting with exactly "<html>" (lowercase, no attributes) takes this path.
        ' Other HTML goes to the XML parse below.
        If jsonOrXmlString.TrimStart.StartsWith("<html>") Then
            Return ExtractSapErrorText(jsonOrXmlString)
        End If
        ' Versuche, einen XML-Parse-Versuch durchzuführen
        Try
            Dim metadataNs As XNamespace = XNamespace.Get("http://schemas.microsoft.com/ado/2007/08/dataservices/metadata")
            Dim doc As XDocument = XDocument.Parse(jsonOrXmlString)
            ' Only direct children of the root in the dataservices metadata namespace are read.
            ' Well-formed XML without them yields "".
            Dim messageNode As XElement = doc.Root.Element(metadataNs + "message")
            Dim innerErrorNode As XElement = doc.Root.Element(metadataNs + "innererror")
            If messageNode IsNot Nothing Then
                ExtractMessage = messageNode.Value
            Else
                ExtractMessage = ""
            End If
            If innerErrorNode IsNot Nothing Then ExtractMessage &= " " & vbCrLf & innerErrorNode.Value
            Exit Function
        Catch ex As Exception
            ' Anything that is not well-formed XML, such as plain text, comes back unchanged as
            ' the message.
            Return jsonOrXmlString
        End Try

    End Function

    'Extracts the error text from an SAP HTML error response.
    Public Function ExtractSapErrorText(html As String) As String
        ' The match is non-greedy and takes only the first span. Singleline lets the text cross
        ' line breaks. Entities and inner tags are returned as they stand.
        Dim match = System.Text.RegularExpressions.Regex.Match(
            html,
            "<span class=""errorTextHeader"">(.*?)</span>",
            System.Text.RegularExpressions.RegexOptions.Singleline
        )
        If match.Success Then
            Return match.Groups(1).Value.Trim()
        End If
        Return ""
    End Function

    Public Function ConvertAndSerializeOutput(ByVal obj As Object, ByVal isV2 As Boolean, ByVal options As String, ByVal fieldInfos As Dictionary(Of String, String)) As String
        If obj Is Nothing Then
            Return ""
        End If
        ' Create a converter to handle datatype conversion from interface to format that JSON serialize can handle
        Dim converter As New CustomValueConverter(sessionuserformatsettings, isV2, options, fieldInfos)
        converter.ConvertDataTypesOutput(obj)

        ' Serialize the converted object to JSON
        Return serializer.Serialize(obj)
    End Function

    Public Function GetTotalCount(ByVal result As Dictionary(Of String, Object)) As Integer
        If result.ContainsKey("d") Then
            Dim d = TryCast(result("d"), Dictionary(Of String, Object))
            If d IsNot Nothing AndAlso d.ContainsKey("__count") Then
                ' The value is parsed with CInt, so a count above Int32 range throws. The v2
                ' "d/__count" takes precedence over "@odata.count".
                Return CInt(d("__count").ToString())
            End If
        End If
        If result.ContainsKey("@odata.count") Then
            Return CInt(result("@odata.count").ToString())
        End If
        ' -1 means no count was found in the reply.
        Return -1
    End Function

    Public Function GetDeliveredCount(ByVal result As Dictionary(Of String, Object)) As Integer
        If result.ContainsKey("d") Then
            ' V2-Format
            Dim d = TryCast(result("d"), Dictionary(Of String, Object))
            If d IsNot Nothing Then
                If d.ContainsKey("results") Then
                    ' Liste von Ergebnissen (Entity Set)
                    Dim results = d("results")
                    If results IsNot Nothing Then
                        Dim resultArray = TryCast(results, IList)
                        If resultArray IsNot Nothing Then
                            Return resultArray.Count
                        End If
                        ' A "results" object instead of an array counts as one row.
                        If TypeOf results Is Dictionary(Of String, Object) Then
                            Return 1
                        End If
                    End If
                End If
                ' Einzelelement (Entity Type)
                If d.Count > 0 Then
                    Return 1
                End If
            End If
        End If
        If result.ContainsKey("value") Then
            ' V4-Format
            Dim vals = result("value")
            If vals IsNot Nothing Then
                Dim valueArray = TryCast(vals, IList)
                If valueArray IsNot Nothing Then
                    Return valueArray.Count
                End If
                ' A non-array "value" counts as one row.
                Return 1
            End If
        End If
        ' Kein Ergebnis gefunden
        Return 1
    End Function

    ''' <summary>
    ''' This function identifies the column name that is mentioned between apostrophs in a message string like
    ''' invalid property name 'A1' specified [2026-04-02 12:28:29]
    ''' by testing each column of the columns parameter if it can find "'" + column + "'" in the message
    ''' </summary>
    Public Function IdentifyInvalidColumn(ByVal errorBody As String, ByVal columns As String) As String
        Try
            Dim message = ExtractMessage(errorBody)
            Dim columnList As List(Of String) = columns.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries) _
                                                       .Select(Function(c) c.Trim()) _
                                                       .ToList()

            For Each col In columnList
                ' The match is case-sensitive and must include the quotes. The first listed column
                ' found wins, even if others also appear.
                If message.Contains("'" & col & "'") Then
                    Return col
                End If
            Next

            Return ""
        Catch ex As Exception
            ' Any failure, such as a Nothing column list, yields "".
            Return ""
        End Try
    End Function

    Public Function ReduceSapMessage(ByVal json As String) As String
        If String.IsNullOrEmpty(json) Then
            Return ""
        End If
        Dim messageInfo As SapMessageInfo
        Try
            Dim serializer As New JavaScriptSerializer()
            ' The round trip keeps only the properties SapMessageInfo declares. Invalid JSON gives
            ' "".
            messageInfo = serializer.Deserialize(Of SapMessageInfo)(json)
            Return serializer.Serialize(messageInfo)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function GetFirstArrayEntry(ByVal arrValue As Object) As Dictionary(Of String, Object)
        Dim arr = TryCast(arrValue, Object())
        If arr IsNot Nothing AndAlso arr.Length > 0 Then
            Return TryCast(arr(0), Dictionary(Of String, Object))
        End If
        ' Arrays may arrive as Object() or as another IList depending on how the JSON was
        ' deserialized; both are accepted.
        Dim ilist = TryCast(arrValue, System.Collections.IList)
        If ilist IsNot Nothing AndAlso ilist.Count > 0 Then
            Return TryCast(ilist(0), Dictionary(Of String, Object))
        End If
        Return Nothing
    End Function

    'Parses an OData error response body and returns a SapMessageInfo structure.
    'Handles both V2 (message as string or dict) and V4 (message.value / details array) formats.
    Public Function ParseODataErrorBody(ByVal json As String) As SapMessageInfo
        ' This default stays unless a detail entry sets a severity. A non-string severity there
        ' becomes Nothing.
        Dim info As New SapMessageInfo() With {.severity = "error"}  'default severity
        Try
            Dim s As New JavaScriptSerializer()
            ' An array root makes DirectCast throw, and the catch falls back to ExtractMessage.
            Dim root = DirectCast(s.DeserializeObject(json), Dictionary(Of String, Object))
            If root Is Nothing OrElse Not root.ContainsKey("error") Then
                info.message = ExtractMessage(json)
                Return info
            End If
            Dim errObj = TryCast(root("error"), Dictionary(Of String, Object))
            If errObj Is Nothing Then
                info.message = ExtractMessage(json)
                Return info
            End If
            ' Top-level error code (e.g. "/IWBEP/CM_V4_COMMON/064")
            If errObj.ContainsKey("code") Then
                info.code = TryCast(errObj("code"), String)
            End If
            ' Top-level message - may be plain string (V2) or {lang, value} dict (V4)
            If errObj.ContainsKey("message") Then
                Dim msgVal = errObj("message")
                Dim msgDict = TryCast(msgVal, Dictionary(Of String, Object))
                If msgDict IsNot Nothing AndAlso msgDict.ContainsKey("value") Then
                    info.message = TryCast(msgDict("value"), String)
                Else
                    info.message = TryCast(msgVal, String)
                End If
            End If
            ' RequestID - Extract after top-level message and before detailmessage
            Dim requestID As String = Nothing
            ' Batch requests: a key ending in ".ContentID" (e.g. "@Request.ContentID": 3) identifies the failing request. If numeric, it is prefixed to the message text as "Request Nr. <contentID>".
            For Each key In errObj.Keys
                ' The first matching key in JSON order is used.
                If key.StartsWith("@") AndAlso key.EndsWith(".ContentID") Then
                    requestID = CStr(errObj(key))
                    Exit For
                End If
            Next
            ' In VB a Nothing string compares equal to "", so when no ContentID key is found the
            ' prefix is skipped without a null check.
            If requestID <> "" AndAlso IsNumeric(requestID) Then
                info.message = "Request Nr. " & requestID & " :" & info.message
            End If
            ' Detail entry with target / severity / code - may override the presentation of the top-level error
            Dim detail As Dictionary(Of String, Object) = Nothing
            If errObj.ContainsKey("details") Then
                detail = GetFirstArrayEntry(errObj("details"))
            End If
            ' innererror/errordetails is consulted only when "details" gave no entry.
            If detail Is Nothing AndAlso errObj.ContainsKey("innererror") Then
                Dim innerErr = TryCast(errObj("innererror"), Dictionary(Of String, Object))
                If innerErr IsNot Nothing AndAlso innerErr.ContainsKey("errordetails") Then
                    detail = GetFirstArrayEntry(innerErr("errordetails"))
                End If
            End If
            If detail IsNot Nothing Then
                If detail.ContainsKey("target") Then
                    info.target = TryCast(detail("target"), String)
                End If
                If detail.ContainsKey("severity") Then
                    ' A plain "severity" key is preferred over the annotation.
                    info.severity = TryCast(detail("severity"), String)
                ElseIf detail.ContainsKey("@SAP__common.Severity") Then
                    info.severity = TryCast(detail("@SAP__common.Severity"), String)
                End If
                ' Detail may refine the message with a more specific text
                If detail.ContainsKey("message") Then
                    Dim detailMsg = TryCast(detail("message"), String)
                    If Not String.IsNullOrEmpty(detailMsg) Then
                        If String.IsNullOrEmpty(info.message) Then
                            info.message = detailMsg
                        ElseIf Not info.message.Equals(detailMsg, StringComparison.OrdinalIgnoreCase) Then
                            ' The detail message is more specific - combine both texts.
                            info.message &= " / " & detailMsg
                        End If
                    End If
                End If
                ' Detail code provides the specific SAP error code (e.g. /IWFND/CM_V4_APPLICATION/008)
                If detail.ContainsKey("code") Then
                    Dim detailCode = TryCast(detail("code"), String)
                    If Not String.IsNullOrEmpty(detailCode) Then
                        ' An empty detail code keeps the top-level code.
                        info.code = detailCode
                    End If
                End If
            End If
        Catch ex As Exception
            ' Fields set before the failure are kept, and the severity remains as it was.
            info.message = ExtractMessage(json)
        End Try
        Return info
    End Function

    Public Function GetUserFormatSettings() As Dictionary(Of String, Object)
        ' SAP-spezifischer OData-Endpunkt für UserProfileProperties
        Dim url As String = sessionhttpserver + "/sap/opu/odata/ui2/interop/UserProfileProperties"
        Dim request As HttpRequestMessage = New HttpRequestMessage(
            HttpMethod.Get, url)
        request.Headers.Add("Accept", "application/json")
        Dim response As HttpResponseMessage
        Try
            response = SendRequest(request)
            ' Nothing leads DecodeUserFormatSettings to fall back to its defaults.
            If response.IsSuccessStatusCode = False Then
                'if user is a guest or an external person object under Business Partner objects, these properties may not be available.
                Return Nothing
            End If
            ' This blocks the calling thread until the whole body is read.
            Dim responseText As String = response.Content.ReadAsStringAsync().Result
            Dim serializer As New JavaScriptSerializer
            'Return the result of the deserialized response (contains results array)
            Dim result As Dictionary(Of String, Object) =
                serializer.Deserialize(Of Dictionary(Of String, Object))(responseText)
            ' A reply without "d" or "results" throws here, and the catch returns Nothing.
            Dim d As Dictionary(Of String, Object) = TryCast(result("d"), Dictionary(Of String, Object))
            Dim results As Collections.IEnumerable = TryCast(d("results"), Collections.IEnumerable)
            ' Extract id/value pairs from results array

            Dim output As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each entry In results
                Dim dict As Dictionary(Of String, Object) = TryCast(entry, Dictionary(Of String, Object))
                If dict IsNot Nothing AndAlso dict.ContainsKey("id") Then
                    ' Ids are keyed case-insensitively, and a later duplicate id overwrites an
                    ' earlier one.
                    output(dict("id").ToString()) = If(dict.ContainsKey("value"), dict("value"), Nothing)
                End If
            Next
            Return output
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Function DecodeUserFormatSettings(ByVal profileProps As Dictionary(Of String, Object)) As UserFormatSettings
        ' profileProps: Dictionary mit Profile-Property-Ids und Values, z.B. von GetUserFormatSettings()

        If profileProps Is Nothing Then
            ' Nothing is treated as an empty profile, so every setting takes its default below.
            profileProps = New Dictionary(Of String, Object)()
        End If

        Dim outprops As New UserFormatSettings
        'DATE_FORMAT
        Dim df As String = If(profileProps.ContainsKey("DATE_FORMAT"), profileProps("DATE_FORMAT").ToString(), "1")
        outprops.DateFormat = DecodeDateFormat(df, If(profileProps.ContainsKey("LANGUAGE"), profileProps("LANGUAGE").ToString(), "en"))

        'TIME_FORMAT
        Dim tf As String = If(profileProps.ContainsKey("TIME_FORMAT"), profileProps("TIME_FORMAT").ToString(), "1")
        DecodeTimeFormat(tf, outprops.TimeFormat, outprops.TimeShortFormat, outprops.TimeHoursFrom0, outprops.timeFormatInfo)

        'NUMBER_FORMAT
        Dim nf As String = If(profileProps.ContainsKey("NUMBER_FORMAT"), profileProps("NUMBER_FORMAT").ToString(), "X")
        DecodeNumberFormat(nf, outprops.DecimalSeparator, outprops.GroupSeparator)

        'LANGUAGE
        outprops.Language = If(profileProps.ContainsKey("LANGUAGE"), profileProps("LANGUAGE").ToString(), "en")

        'TIME_ZONE
        outprops.TimeZone = If(profileProps.ContainsKey("TIME_ZONE"), profileProps("TIME_ZONE").ToString(), "UTC")


        Return outprops

    End Function

End Class
