Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Xml


Partial Public Class odata


    ''' <summary>
    ''' columns picks the mode: an "Association" item returns association ends, a
    ''' "NavigationProperty" item returns navigation properties, anything else plain properties. All
    ''' values are strings.
    ''' </summary>
    Function ParseODataMetadata(xmlContent As String, entityTypeFilter As String, entityNameFilter As String, columns As String) As String
        Try
            Dim results As New List(Of Dictionary(Of String, Object))

            ' Parse XML content
            Dim doc As XDocument = XDocument.Parse(xmlContent)


            ' Define namespaces
            Dim edmxNs As XNamespace = doc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Schema").Name.Namespace
            ' Label, quickinfo and display-format are read in this namespace; Name, Type,
            ' MaxLength and Nullable in none.
            Dim sapNs As XNamespace = "http://www.sap.com/Protocols/SAPData"

            If columns.Split(","c).Contains("Association") Then
                'if association are required, find them
                For Each assoc In doc.Descendants(edmxNs + "Association")
                    Dim assocName As String = GetAttrValue(assoc.Attribute("Name"), "")
                    ' The label is matched by local name in any namespace.
                    Dim assocLabelAttr = assoc.Attributes().FirstOrDefault(Function(a) a.Name.LocalName = "label")
                    Dim associationLabel As String = GetAttrValue(assocLabelAttr, "")

                    For Each ends In assoc.Descendants(edmxNs + "End")

                        ' One row per End, so a two-ended association yields two rows sharing name
                        ' and label.
                        Dim parseresult As New Dictionary(Of String, Object) From {
                        {"Association", assocName},
                        {"AssociationLabel", associationLabel},
                        {"Type", GetAttrValue(ends.Attribute("Type"), "")},
                        {"Role", GetAttrValue(ends.Attribute("Role"), "")},
                        {"Multiplicity", GetAttrValue(ends.Attribute("Multiplicity"), "")}
                    }
                        ' Associations without a name are dropped.
                        If assocName <> "" Then
                            results.Add(parseresult)
                        End If

                    Next

                Next

            Else
                'pre-match entityname to entitytype if entityname is given
                If entityNameFilter <> "" Then
                    For Each entitySet In doc.Descendants(edmxNs + "EntitySet")
                        ' The set name overrides entityTypeFilter only when a matching set with a
                        ' non-empty type is found; otherwise the given type filter stays in
                        ' effect.
                        If GetAttrValue(entitySet.Attribute("Name"), "") = entityNameFilter Then
                            Dim full_entitytypename = GetAttrValue(entitySet.Attribute("EntityType"), "")
                            If full_entitytypename.Contains(".") Then

                                ' The qualifier is dropped: Model.OrderType becomes OrderType, so
                                ' types match by unqualified name across schemas.
                                full_entitytypename = full_entitytypename.Substring(full_entitytypename.LastIndexOf(".") + 1)
                            End If
                            If full_entitytypename <> "" Then
                                entityTypeFilter = full_entitytypename
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Find all entity types
                For Each entityType In doc.Descendants(edmxNs + "EntityType")

                    Dim entityTypeName = GetAttrValue(entityType.Attribute("Name"), "")
                    Dim entityLabelAttr = entityType.Attributes().FirstOrDefault(Function(a) a.Name.LocalName = "label")
                    Dim entityLabel = GetAttrValue(entityLabelAttr, "")
                    'If entity type no is specified, use all of them, otherwise process only if this matches the specified entity type filter
                    If entityTypeFilter = "" OrElse entityTypeName = entityTypeFilter Then
                        Dim entityName As String = ""
                        ' Substring test on the whole columns text, unlike the item tests for
                        ' Association and NavigationProperty.
                        If columns.Contains("EntityName") Then
                            'get the entitysetname associated with the entitytype:
                            For Each entitySet In doc.Descendants(edmxNs + "EntitySet")
                                Dim full_typename = GetAttrValue(entitySet.Attribute("EntityType"), "")
                                If full_typename.Contains(".") Then
                                    full_typename = full_typename.Substring(full_typename.LastIndexOf(".") + 1)
                                End If
                                ' The first entity set of this type wins; with none, EntityName
                                ' stays "".
                                If entityTypeName = full_typename Then
                                    entityName = GetAttrValue(entitySet.Attribute("Name"), "")
                                    Exit For
                                End If
                            Next

                        End If
                        ' Find all properties
                        If columns.Split(","c).Contains("NavigationProperty") Then
                            For Each prop In entityType.Descendants(edmxNs + "NavigationProperty")
                                Dim parseresult As New Dictionary(Of String, Object) From {
                                    {"EntityType", entityTypeName},
                                    {"EntityName", entityName},
                                    {"EntityLabel", entityLabel},
                                    {"NavigationProperty", GetAttrValue(prop.Attribute("Name"), "")},
                                    {"Type", GetAttrValue(prop.Attribute("Type"), "")},
                                    {"Partner", GetAttrValue(prop.Attribute("Partner"), "")}
                                }
                                If entityTypeName <> "" Then
                                    results.Add(parseresult)
                                End If
                            Next

                        Else
                            For Each prop In entityType.Descendants(edmxNs + "Property")
                                Dim parseresult As New Dictionary(Of String, Object) From {
                                    {"EntityType", entityTypeName},
                                    {"EntityName", entityName},
                                    {"EntityLabel", entityLabel},
                                    {"PropertyName", GetAttrValue(prop.Attribute("Name"), "")},
                                    {"Type", GetAttrValue(prop.Attribute("Type"), "")},
                                    {"Label", GetAttrValue(prop.Attribute(sapNs + "label"), "")},
                                    {"Quickinfo", GetAttrValue(prop.Attribute(sapNs + "quickinfo"), "")},
                                    {"MaxLength", GetAttrValue(prop.Attribute("MaxLength"), "")},
                                    {"Nullable", GetAttrValue(prop.Attribute("Nullable"), "true")},
                                    {"DisplayFormat", GetAttrValue(prop.Attribute(sapNs + "display-format"), "")}
                                }
                                ' Types without a Name are skipped.
                                If entityTypeName <> "" Then
                                    results.Add(parseresult)


                                End If
                            Next
                        End If

                    End If
                Next


            End If
            'Return JSON result
            Dim jss As New Web.Script.Serialization.JavaScriptSerializer
            Return jss.Serialize(results)

        Catch ex As Exception
            ' Failures come back as an object instead of an array, so callers must check the
            ' shape.
            Return "{""error"":  " & serializer.Serialize(ex.Message) & "}"
        End Try

    End Function

    Function RemoveConsecutiveDuplicates(Of T As Dictionary(Of String, Object))(items As List(Of T)) As List(Of T)
        ' Handle edge cases: empty list or single element
        If items.Count <= 1 Then
            ' For zero or one item the same list instance is returned, otherwise a new list, so
            ' changing the result may change the input.
            Return items
        End If

        Dim result As New List(Of T)
        result.Add(items(0)) ' Add the first element

        ' Iterate through the list starting from the second element
        For i As Integer = 1 To items.Count - 1
            ' Compare current element with the previous one
            If Not AreEqual(items(i), items(i - 1)) Then
                ' Only adjacent duplicates go: A,A,B,A becomes A,B,A.
                result.Add(items(i))
            End If
        Next

        Return result
    End Function

    Function AreEqual(dict1 As Dictionary(Of String, Object), dict2 As Dictionary(Of String, Object)) As Boolean
        ' Check if both dictionaries have the same number of keys
        If dict1.Count <> dict2.Count Then
            Return False
        End If

        ' Compare each key-value pair
        For Each key In dict1.Keys
            ' Check if dict2 has the same key
            If Not dict2.ContainsKey(key) Then
                Return False
            End If

            ' Check if values are equal (handles nulls and reference types)
            If Not Object.Equals(dict1(key), dict2(key)) Then
                ' Object.Equals matches nested dictionaries or arrays only when they are the same
                ' instance, and Int32 1 differs from Decimal 1. Key order does not matter.
                Return False
            End If
        Next

        Return True
    End Function

    Public Function getHeaderValue(response As HttpResponseMessage, id As String) As String
        Dim values As IEnumerable(Of String) = Nothing

        ' Try response headers first
        If response.Headers.TryGetValues(id, values) Then
            ' Multiple values are joined with ", ".
            Return String.Join(", ", values)
        End If

        ' Try content headers next
        If response.Content IsNot Nothing AndAlso response.Content.Headers.TryGetValues(id, values) Then
            Return String.Join(", ", values)
        End If

        ' Returns Nothing here, whereas the three-argument overload returns "" when nothing is
        ' found.
        Return Nothing ' Key not found
    End Function


    ''' <summary>
    ''' retrieve a header value from a response, checking the headers first, then the jsonString
    ''' </summary>
    ''' <param name="response"></param>
    ''' <param name="jsonString"></param>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks>if the response does not contain the header value, it will return the value from the jsonString.</remarks>
    Public Function getHeaderValue(response As HttpResponseMessage, jsonString As String, id As String) As String
        ' Only response.Headers is searched, not content headers, and only the first value is
        ' returned, unlike the two-argument overload.
        Dim matchesId = Function(h As KeyValuePair(Of String, IEnumerable(Of String))) h.Key = id
        'iterate through response.Headers
        If Not response Is Nothing Then
            Dim header = response.Headers.FirstOrDefault(matchesId)


            If Not header.Value Is Nothing Then
                Return header.Value.FirstOrDefault
            End If

        End If
        'if the header is not found, try to find it in the form of @odata.<id> in the returned jsonstring.
        Dim data As Dictionary(Of String, Object)
        data = Nothing

        ' A top-level array passes this check but cannot deserialize into a dictionary, so it ends
        ' in "".
        If jsonString.TrimStart.StartsWith("{") OrElse jsonString.TrimStart.StartsWith("[") Then
            Try

                data = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonString)

            Catch ex As Exception
                data = Nothing
            End Try
        End If

        If data Is Nothing Then
            Return ""
        Else
            Dim returnElement = ""
            ' V4 form: id "ETag" is looked up as "@odata.etag". The "d" lookups below use id in
            ' its original case.
            If data.ContainsKey("@odata." & id.ToLower) Then
                returnElement = data("@odata." & id.ToLower).ToString
            End If
            If returnElement <> "" Then
                Return returnElement
            Else
                'try to extract header from "d" in returned jsonstring.
                Dim strHeaderValue = ""
                If data.ContainsKey("d") Then
                    Dim d = TryCast(data("d"), Dictionary(Of String, Object))

                    If d IsNot Nothing AndAlso d.ContainsKey(id) Then
                        strHeaderValue = d(id).ToString
                    End If
                    'alternatively the header values might be in the __metadata object
                    If d IsNot Nothing AndAlso d.ContainsKey("__metadata") Then
                        Dim metadata = TryCast(d("__metadata"), Dictionary(Of String, Object))
                        If metadata IsNot Nothing AndAlso metadata.ContainsKey(id) Then
                            'if the metadata contains the header, use it
                            strHeaderValue = metadata(id).ToString()
                        End If
                    End If

                End If
                If strHeaderValue <> "" Then
                    Return strHeaderValue
                Else
                    Return ""
                End If
            End If

        End If

    End Function

    Public Function detectV2(service As String, Optional guixt As guixt = Nothing) As Boolean
        ' Lowercased, so matching ignores case. "/odata4/" does not contain "/odata/", so the
        ' second test only matters when both segments appear. Anything else counts as V4.
        Dim isV2 = service.ToLower.Contains("/odata/") And Not service.ToLower.Contains("/odata4/")
        If Not guixt Is Nothing Then
            guixt.SetVariable("_odataversion", If(isV2, "v2", "v4"))
        End If
        Return isV2
    End Function

    ''' <summary>
    ''' Takes a URL and its root service, e.g. Z_SRV, and returns the rest, e.g. SalesOrderSet?$filter=..., without sap-language and sap-client
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="rootservice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RelativePath(url As String, rootservice As String) As String
        ' url must be absolute; a relative string makes the Uri constructor throw.
        Dim uri = New Uri(url)
        ' AbsolutePath and Query keep percent-encoding, so kept parameters pass through still
        ' encoded.
        Dim path = uri.AbsolutePath
        path = path.TrimStart("/"c)
        rootservice = rootservice.TrimStart("/"c)
        ' Case-sensitive prefix test; a path that does not start with rootservice is returned
        ' whole. Example: svc/root/Orders with rootservice /svc/root gives Orders.
        If path.StartsWith(rootservice) Then
            path = path.Substring(rootservice.Length)
            path = path.TrimStart("/"c)
        End If

        'PARAMETERS
        Dim query = uri.Query ' e.g  ?$filter...... & sap-language= ...&sap-client=...
        If query.StartsWith("?") Then
            query = query.Substring(1) ' $filter...&sap-language=...&sap-client=...
        End If

        Dim queryParams As New List(Of String)

        If query.Length > 0 Then
            Dim pairs = query.Split("&"c)
            For Each pair In pairs
                If pair.Length = 0 Then Continue For

                Dim eqIndex = pair.IndexOf("="c)
                ' A parameter without "=" uses the whole pair as its key and is kept. Example:
                ' ?$top=5&sap-client=100 leaves $top=5.
                Dim key As String = If(eqIndex >= 0, pair.Substring(0, eqIndex), pair)

                ' Skip sap-language and sap-client (case-insensitive)
                If key.Equals("sap-language", StringComparison.OrdinalIgnoreCase) OrElse
                   key.Equals("sap-client", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                queryParams.Add(pair)
            Next
        End If


        ' Reconstruct path with remaining params
        If queryParams.Count > 0 Then
            Return path & "?" & String.Join("&", queryParams)
        Else
            Return path
        End If

    End Function

    ''' <summary>
    ''' True only when the closing parenthesis ends the string (trailing whitespace allowed).
    ''' Orders('4711') matches; Orders('4711')/Items and Orders(1)?$expand=X do not.
    ''' </summary>
    Public Function IsSingleEntityUrl(url As String) As Boolean
        ' Simple regex: checks if an "id" in brackets is at the end of the url
        Return System.Text.RegularExpressions.Regex.IsMatch(url, "\([^)]+\)\s*$")
    End Function

    ''' <summary>
    ''' "_value" and "_1" count as local; "_Value" and "value" do not.
    ''' </summary>
    Public Function IsLocalColumn(colName As String) As Boolean
        ' Must start with underscore
        If Not colName.StartsWith("_", StringComparison.Ordinal) Then Return False

        ' Must have NO uppercase letters
        For Each c As Char In colName
            If Char.IsUpper(c) Then Return False
        Next

        Return True
    End Function

    Public Function RemoveLocalColumns(columnList As String) As String
        ' Input:  "Matnr,Bukrs,_value,_totalcount,Ernam"
        ' Output: "Matnr,Bukrs,Ernam"

        If String.IsNullOrEmpty(columnList) Then Return columnList

        Dim columns As New List(Of String)
        Dim parts = columnList.Split(","c)

        For Each part As String In parts
            ' Entries are trimmed and empty ones dropped, so " a, ,b" becomes "a,b"; null or ""
            ' comes back unchanged.
            Dim col = part.Trim()
            If col.Length = 0 Then Continue For
            If Not IsLocalColumn(col) Then
                columns.Add(col)
            End If
        Next

        Return String.Join(",", columns)
    End Function
    Public Function determineColumns(guixt As guixt, varname As String) As String
        ' Determines the column list, given a source variable (varname)
        If varname = "" Then Return ""

        ' Check if the source variable has column definitions
        Dim colcount = 0
        ' A missing or non-numeric colcount, or one of zero or less, yields "".
        If Integer.TryParse(guixt.GetVariable(varname & ".colcount"), colcount) Then


            If colcount > 0 Then
                Dim s = ""
                Dim cindex = 0
                While cindex < colcount
                    cindex += 1
                    If s <> "" Then s &= ","
                    ' For varname src and colcount 2 this builds
                    ' &V[src.colname.1],&V[src.colname.2].
                    s &= "&V[" & varname & ".colname." & cindex.ToString & "]"
                End While
                Dim result = guixt.Value(s)
                'remove any local columns (starting with _)
                result = RemoveLocalColumns(result)
                Return result
            End If
        End If
        Return ""
    End Function

    Public Function determineFieldInfos(guixt As guixt, varname As String) As Dictionary(Of String, String)
        ' Parse annotation metadata for a source variable (varname).
        ' Returns dictionary: columnName -> annotation
        Dim result As New Dictionary(Of String, String)
        If varname = "" Then Return result

        Dim colcount = 0
        If Integer.TryParse(guixt.GetVariable(varname & ".colcount"), colcount) AndAlso colcount > 0 Then
            Dim s = ""
            Dim cindex = 0
            While cindex < colcount
                cindex += 1
                If s <> "" Then s &= vbTab
                ' Each tab-separated entry is column?annotation, e.g.
                ' &V[src.colname.1]?&V[src.colname_annotation.1], which ParseFieldInfos splits
                ' apart.
                s &= "&V[" & varname & ".colname." & cindex.ToString & "]?" & "&V[" & varname & ".colname_annotation." & cindex.ToString & "]"
            End While
            Dim raw = guixt.Value(s)
            Return ParseFieldInfos(raw)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Split a tab separated list of "column?annotation" entries into a dictionary (case-insensitive keys).
    ''' </summary>
    Public Function ParseFieldInfos(s As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(s) Then Return result

        For Each entry As String In s.Split(ControlChars.Tab)
            ' Splits at the first "?", so a column name cannot contain "?" but an annotation can.
            ' Entries with an empty name or annotation are skipped.
            Dim sepIndex = entry.IndexOf("?"c)
            If sepIndex >= 0 Then
                Dim colName = entry.Substring(0, sepIndex).Trim()
                Dim info = entry.Substring(sepIndex + 1).Trim()
                If colName <> "" AndAlso info <> "" Then
                    ' Keys ignore case, so a later duplicate column overwrites an earlier one.
                    result(colName) = info
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Extract the result rows from an OData V2 or V4 JSON response.
    ''' Expanded navigation records are collected in expandResults, keyed by navigation name.
    ''' </summary>
    Public Function ExtractResults(strjson As String, ByRef totalcount As Integer, ByRef deliveredCount As Integer, Optional expandArray As List(Of String) = Nothing, Optional expandResults As Dictionary(Of String, List(Of Dictionary(Of String, Object))) = Nothing) As Object
        ' Non-JSON text is returned unchanged, so callers can get a String back instead of rows.
        If Not strjson.TrimStart.StartsWith("{") AndAlso Not strjson.TrimStart.StartsWith("[") Then
            Return strjson
        End If

        Dim results As Object = Nothing
        ' Appends rather than replaces, so records of one navigation from every row land in one
        ' list, duplicates included. The caller's dictionary is filled in place; nothing happens
        ' when it is Nothing.
        Dim collectExpanded As Action(Of Dictionary(Of String, Object), String) =
            Sub(item As Dictionary(Of String, Object), navName As String)
                If expandResults Is Nothing Then Return
                If Not expandResults.ContainsKey(navName) Then
                    expandResults(navName) = New List(Of Dictionary(Of String, Object))
                End If
                expandResults(navName).Add(item)
            End Sub

        Try
            Dim parsed As Object = serializer.Deserialize(Of Object)(Regex.Replace(strjson, "(\\/Date\(-?\d+)[+-]\d{4}(\)\\/)", "$1$2")) ' offset dropped: .NET ignores it, Mono fails on it
            ' Stripped before anything is read, so no "__metadata" reaches the counts, the
            ' returned rows or expandResults.
            StripMetadata(parsed)
            Dim root = TryCast(parsed, Dictionary(Of String, Object))
            ' Counts are taken before the Nothing check, so they receive Nothing when the
            ' top-level JSON is an array; that input then returns Nothing.
            totalcount = GetTotalCount(root)
            deliveredCount = GetDeliveredCount(root)
            If root Is Nothing Then
                Return Nothing
            End If

            ' Priority: V4 "value", then V2 "d.results", then "d" itself as a single entity, then
            ' the whole root. A "d" that is not an object leaves results Nothing.
            If root.ContainsKey("value") Then
                ' V4: rows are in "value"
                results = root("value")
            ElseIf root.ContainsKey("d") Then
                ' V2: rows are in "d" or "d.results"
                Dim d As Object = root("d")
                Dim dDict = TryCast(d, Dictionary(Of String, Object))
                If dDict IsNot Nothing Then
                    If dDict.ContainsKey("results") Then
                        results = dDict("results")
                    Else
                        results = d
                    End If
                End If
            Else
                results = root
            End If

            If results Is Nothing Then
                Return Nothing
            End If
        Catch ex As Exception
            ' Any parse error returns Nothing; totalcount and deliveredCount keep the caller's
            ' values if the failure comes before they are assigned.
            Return Nothing
        End Try

        If expandArray IsNot Nothing AndAlso expandArray.Count > 0 Then
            If TypeOf results Is IDictionary(Of String, Object) Then
                ' single entity
                Dim entity = CType(results, Dictionary(Of String, Object))
                For Each navName As String In expandArray
                    If entity.ContainsKey(navName) Then
                        Dim nav As Object = If(GetNestedValue(entity, navName, "results"), entity(navName))
                        If TypeOf nav Is IList Then
                            For Each child As Object In CType(nav, IList)
                                If TypeOf child Is Dictionary(Of String, Object) Then
                                    collectExpanded(CType(child, Dictionary(Of String, Object)), navName)
                                End If
                            Next
                        ElseIf TypeOf nav Is Dictionary(Of String, Object) Then
                            collectExpanded(CType(nav, Dictionary(Of String, Object)), navName)
                        End If
                    End If
                Next
            ElseIf TypeOf results Is IEnumerable And Not TypeOf results Is String Then
                ' list of entities
                For Each row As Dictionary(Of String, Object) In TryCast(results, IEnumerable)
                    For Each navName As String In expandArray
                        If row.ContainsKey(navName) Then
                            Dim nav As Object = If(GetNestedValue(row, navName, "results"), row(navName))
                            If TypeOf nav Is IList Then
                                For Each child As Object In CType(nav, IList)
                                    If TypeOf child Is Dictionary(Of String, Object) Then
                                        collectExpanded(CType(child, Dictionary(Of String, Object)), navName)
                                    End If
                                Next
                            ElseIf TypeOf nav Is Dictionary(Of String, Object) Then
                                collectExpanded(CType(nav, Dictionary(Of String, Object)), navName)
                            End If
                        End If
                    Next
                Next
            End If
        End If

        Return results
    End Function

    ''' <summary>
    ''' Remove all "__metadata" entries from a deserialized JSON tree.
    ''' </summary>
    Private Sub StripMetadata(node As Object)
        Dim dict = TryCast(node, IDictionary(Of String, Object))
        Dim list As IEnumerable
        If dict IsNot Nothing Then
            dict.Remove("__metadata")
            For Each kvp As KeyValuePair(Of String, Object) In dict.ToList()
                StripMetadata(kvp.Value)
            Next
        Else
            list = TryCast(node, IEnumerable)
            ' Strings are IEnumerable of Char; excluding them keeps the walk from descending into
            ' characters.
            If list IsNot Nothing AndAlso Not TypeOf node Is String Then
                For Each item As Object In list
                    StripMetadata(item)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape a string value for use inside OData single quotes.
    ''' Doubles any single quote characters.
    ''' </summary>
    Public Function EscapeODataStringLiteral(value As String) As String
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Build an OData key predicate from a JSON-encoded key value.
    ''' Handles simple keys, composite keys, and proper quoting per OData spec.
    ''' Uses the converter to determine key format (V2 guid'', V4 plain 'guid').
    ''' </summary>
    Public Function BuildODataKeyPredicate(keyJson As String, converter As CustomValueConverter) As String
        If keyJson = "" Then Return ""

        Dim keyValue As Object
        Try
            ' Text that is not valid JSON falls back to the raw string. Valid JSON that is neither
            ' a string nor an object, such as 4711 or null, ends in the final fallback, giving
            ' '4711' or 'null'.
            keyValue = serializer.DeserializeObject(keyJson)
        Catch ex As Exception
            keyValue = keyJson
        End Try

        If TypeOf keyValue Is String Then
            ' Quotes are doubled before percent-encoding, and the outer quotes are added
            ' afterwards so they stay literal. Example: AB'C is doubled to AB''C, only then
            ' encoded, and finally wrapped in quotes.
            Return "'" & Uri.EscapeDataString(EscapeODataStringLiteral(CStr(keyValue))) & "'"
        End If

        Dim dict = TryCast(keyValue, Dictionary(Of String, Object))
        If dict IsNot Nothing Then
            Dim pairs As New List(Of String)
            For Each kvp In dict
                Dim strval As String
                If TypeOf kvp.Value Is String Then
                    ' Try guid conversion for OAPI / GUID keys
                    Dim convertedValue = converter.ConvertInputValue(kvp.Key, CStr(kvp.Value))
                    Dim convertedText = convertedValue.ToString()
                    ' Only a Guid result gets the guid'' prefix, and only for V2; Guid text needs
                    ' no percent-encoding.
                    If TypeOf convertedValue Is Guid Then
                        ' guid parsed successfully — use version-appropriate format
                        If converter.IsV2Service() Then
                            pairs.Add(kvp.Key & "=guid'" & EscapeODataStringLiteral(convertedText) & "'")
                        Else
                            pairs.Add(kvp.Key & "='" & EscapeODataStringLiteral(convertedText) & "'")
                        End If
                    ElseIf TypeOf convertedValue Is Int32 Then
                        ' numeric strings: 000000000054, 000000000000000003
                        pairs.Add(kvp.Key & "=" & convertedText)
                    Else
                        ' stringvalue: escape quotes for single-quoted OData literal
                        pairs.Add(kvp.Key & "='" & Uri.EscapeDataString(EscapeODataStringLiteral(convertedText)) & "'")
                    End If
                Else
                    ' Numeric or other literals — only quote if conversion actually changes the value
                    strval = Convert.ToString(kvp.Value, CultureInfo.InvariantCulture)
                    Dim converted = converter.ConvertInputValue(kvp.Key, strval).ToString()
                    ' Numbers and booleans stay unquoted unless the converter changes their
                    ' invariant-culture text; only then are they quoted, e.g. Gjahr=2024 stays
                    ' bare if unchanged.
                    If converted <> strval Then
                        pairs.Add(kvp.Key & "='" & EscapeODataStringLiteral(converted) & "'")
                    Else
                        pairs.Add(kvp.Key & "=" & strval)
                    End If
                End If
            Next
            ' Composite keys join as Key1=...,Key2=... in dictionary order; an empty object {}
            ' gives "".
            Return String.Join(",", pairs)
        End If

        ' Fallback: treat as simple string key, escape and quote
        Return "'" & Uri.EscapeDataString(EscapeODataStringLiteral(keyJson)) & "'"
    End Function

End Class
