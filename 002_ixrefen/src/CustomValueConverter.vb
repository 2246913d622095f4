' Converts field values in both directions between a user's display conventions and OData wire
' formats, for either an OData v2 or a v4 service. The constructor merges a UserFormatSettings
' with an option string to set date and number conventions, per-column type sets and per-column
' conversion exits, and an optional fieldInfos map adds per-column hints. ConvertDataTypesOutput
' and ConvertDataTypesInput walk dictionaries and lists in place, while ConvertInputValue and
' ConvertParameterValue convert one value at a time. For each value, a conversion exit wins over a
' column type hint, which wins over the value's runtime type. Exit names that aren't built in go
' to a guixt instance, and its results are cached.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports System.Xml

Public Class CustomValueConverter

    'user settings
    Private dateFormatOutput As String = "yyyy-MM-dd" 'default iso
    ''' <summary>
    ''' These defaults are all replaced by the constructor from its UserFormatSettings argument.
    ''' Input and output fields start out equal and differ only when an -...input or -...output
    ''' option overrides one side.
    ''' </summary>
    Private timeFormatOutput As String = "HH:mm:ss" 'default display/output
    Private timeShortFormatOutput As String = "HH:mm" 'default display/output
    Private timeFormatInfo As DateTimeFormatInfo = CultureInfo.InvariantCulture.DateTimeFormat
    ''' <summary>
    ''' When True, FormatWithTime prints a 12-hour hh as 00 instead of 12 for hours 0 and 12.
    ''' </summary>
    Private timeHoursFrom0 As Boolean = False
    Private decimalSeparatorOutput As String = "." 'default iso
    Private groupSeparatorOutput As String = "," 'default iso
    Private dateFormatInput As String = "yyyy-MM-dd" 'default iso
    Private decimalSeparatorInput As String = "." 'default iso
    Private groupSeparatorInput As String = "," 'default iso
    ''' <summary>
    ''' Selects the v2 wire forms (/Date(ms)/ numbers, PTnHnMnS times) over the v4 ISO text. It also
    ''' switches on the PT and decimal-point rewrites in FormatSapOutputValue.
    ''' </summary>
    Private isV2 As Boolean = False
    ''' <summary>
    ''' Kept raw because the keep-format flags are checked again on every ConvertDataTypesOutput and
    ''' ConvertDataTypesInput call, not only in the constructor.
    ''' </summary>
    Private options As String = ""
    ''' <summary>
    ''' Column name mapped to an exit spec such as alpha:10, with keys compared ignoring case. The
    ''' From map drives output and the To map drives input. Both maps also receive the
    ''' direction-neutral convOData entries.
    ''' </summary>
    Private conversionExitsFromOData As Dictionary(Of String, String)
    Private conversionExitsToOData As Dictionary(Of String, String)
    ''' <summary>
    ''' Each set holds column names tagged by an option such as -date.NAME, looked up ignoring case.
    ''' A column may sit in several sets; the fixed order of checks in each method then decides
    ''' which conversion applies.
    ''' </summary>
    Private isDateColumns As HashSet(Of String)
    Private isTimeColumns As HashSet(Of String)
    Private isTimeShortColumns As HashSet(Of String)
    Private isDateTimeColumns As HashSet(Of String)
    Private isDateTimeShortColumns As HashSet(Of String)
    Private isDecimalColumns As HashSet(Of String)
    Private isIntegerColumns As HashSet(Of String)
    Private isBooleanColumns As HashSet(Of String)
    ''' <summary>
    ''' Column name mapped to a comma-separated token list. A token is either a type word (date,
    ''' time, timeshort, datetime, datetimeshort, integer, decimal, boolean) or an exit spec with a
    ''' convFromOData=, convToOData= or convOData= prefix. Tokens are compared untrimmed, so they
    ''' must carry no spaces around the commas.
    ''' </summary>
    Private fieldInfos As Dictionary(Of String, String)
    ''' <summary>
    ''' Caches guixt.Process results under exit spec, a unit-separator character and the input text.
    ''' Entries stay for the converter's lifetime. FormatViaExitInput and FormatViaExitOutput both
    ''' use this cache with the same key format.
    ''' </summary>
    Private GuiXTProcessCache As New Dictionary(Of String, String)
    ''' <summary>
    ''' Replaced by a new instance in the constructor. It receives every exit name that no built-in
    ''' case handles.
    ''' </summary>
    Private guixt As guixt = Nothing

    ''' <summary>
    ''' MaxJsonLength is raised to its maximum so that large nested values can be serialized for
    ''' output exits and large json exit inputs can be deserialized.
    ''' </summary>
    Private serializer As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    ''' <summary>
    ''' Prefixes of exit tokens inside a fieldInfos entry. convOData= applies in both directions;
    ''' the other two apply to one direction each.
    ''' </summary>
    Private Const ConvToODataPrefix As String = "convToOData="
    Private Const ConvFromOdataPrefix As String = "convFromOData="
    Private Const ConvODataPrefix As String = "convOData="
    ''' <summary>
    ''' Kind Utc, because DateTimeOffsetToJson subtracts it from values that ToUtc has already made
    ''' UTC.
    ''' </summary>
    Private Shared ReadOnly utcEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' Reads the v2 JSON date form, with or without escaping backslashes. Group 1 holds the signed
    ''' milliseconds and group 2 an optional ±hhmm offset, e.g. \/Date(3600000+0100)\/ gives 3600000
    ''' and +0100.
    ''' </summary>
    Private Shared ReadOnly msDateRegex As New Regex(
        "^\\?/Date\((-?\d+)([+-]\d{4})?\)\\?/$",
        RegexOptions.Compiled)
    ''' <summary>
    ''' Kind Unspecified, so TryParseDateTime can decide the result's Kind afterwards: Utc when no
    ''' offset is given, left Unspecified when one is.
    ''' </summary>
    Private Shared ReadOnly unixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Unspecified)
    ''' <summary>
    ''' Fallback patterns that TryParseDateTime tries after the user format, the v2 date and the
    ''' duration attempts. A pattern with no date part takes the current date, as exact parsing does
    ''' by default. FFFFFFF accepts zero to seven fractional digits.
    ''' </summary>
    Private Shared ReadOnly parseFormats As String() = {
        "yyyyMMdd", "HHmmss", "yyyyMMddHHmmss", "yyyyMMddHHmmss.FFFFFFF",
        "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
        "yyyy/MM/dd", "yyyy/MM/dd HH:mm", "yyyy/MM/dd HH:mm:ss",
        "d.M.yyyy", "d.M.yyyy H:mm", "d.M.yyyy H:mm:ss",
        "yyyy.MM.dd",
        "M/d/yyyy", "M/d/yyyy H:mm", "M/d/yyyy H:mm:ss",
        "M/d/yyyy h:mm tt", "M/d/yyyy h:mm:ss tt",
        "M-d-yyyy", "M-d-yyyy H:mm", "M-d-yyyy H:mm:ss",
        "H:mm", "H:mm:ss", "H:mm:ss.FFFFFFF",
        "h:mm tt", "h:mm:ss tt"
    }


    ''' <summary>
    ''' Starts both the input and output conventions from the user's format, then lets option flags
    ''' override them. For each setting the checks run in sequence, so the later flag wins when both
    ''' are given: -dbdateoutput beats -isodateoutput, and -decimalcommaoutput beats
    ''' -decimalpointoutput.
    ''' </summary>
    Public Sub New(format As UserFormatSettings, isV2 As Boolean, options As String, Optional fieldInfos As Dictionary(Of String, String) = Nothing)
        dateFormatOutput = format.DateFormat
        dateFormatInput = format.DateFormat
        timeFormatOutput = format.TimeFormat
        timeShortFormatOutput = format.TimeShortFormat
        timeHoursFrom0 = format.TimeHoursFrom0
        timeFormatInfo = format.timeFormatInfo
        decimalSeparatorOutput = format.DecimalSeparator
        decimalSeparatorInput = format.DecimalSeparator
        groupSeparatorOutput = format.GroupSeparator
        groupSeparatorInput = format.GroupSeparator
        Me.isV2 = isV2
        Me.options = options
        Me.fieldInfos = fieldInfos
        ' A missing fieldInfos becomes an empty dictionary, so every later ContainsKey call can
        ' skip a null test.
        If fieldInfos Is Nothing Then
            Me.fieldInfos = New Dictionary(Of String, String)
        End If
        If odata.check_option(options, "-isodateoutput") Then
            'overwrite with value from options
            dateFormatOutput = "yyyy-MM-dd" 'iso
        End If
        If odata.check_option(options, "-dbdateoutput") Then
            'overwrite with value from options
            dateFormatOutput = "yyyyMMdd" 'SAP
        End If

        If odata.check_option(options, "-decimalpointoutput") Then
            'overwrite with value from options
            decimalSeparatorOutput = "." 'iso
            groupSeparatorOutput = ","
        End If
        If odata.check_option(options, "-decimalcommaoutput") Then
            'overwrite with value from options
            decimalSeparatorOutput = "," 'SAP
            groupSeparatorOutput = "."
        End If

        If odata.check_option(options, "-isodateinput") Then
            'overwrite with value from options
            dateFormatInput = "yyyy-MM-dd" 'iso
        End If
        If odata.check_option(options, "-dbdateinput") Then
            'overwrite with value from options
            dateFormatInput = "yyyyMMdd" 'SAP
        End If

        If odata.check_option(options, "-decimalpointinput") Then
            'overwrite with value from options
            decimalSeparatorInput = "." 'iso
            groupSeparatorInput = ","
        End If
        If odata.check_option(options, "-decimalcommainput") Then
            'overwrite with value from options
            decimalSeparatorInput = "," 'SAP
            groupSeparatorInput = "."
        End If

        ' Order matters here: convOData entries are collected first and the direction-specific
        ' keyword second. For the same column, convFromOData therefore overrides convOData in this
        ' map, and convToOData overrides it in the next one.
        conversionExitsFromOData = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' compatibility with old naming: convOData, new name: convFromOData
        CollectConversionExits(options, "convOData", conversionExitsFromOData)
        CollectConversionExits(options, "convFromOData", conversionExitsFromOData)

        conversionExitsToOData = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        CollectConversionExits(options, "convOData", conversionExitsToOData)
        CollectConversionExits(options, "convToOData", conversionExitsToOData)

        isDateColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        isDateTimeColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        isDateTimeShortColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        isTimeColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        isTimeShortColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        isDecimalColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        isIntegerColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        isBooleanColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Each flag must be followed by a dot, so -datetime.X adds X only to the datetime set.
        ' -date doesn't match it, because the character after -date there is a t, not a dot.
        ParseColumnFlag(options, "-date", isDateColumns)
        ParseColumnFlag(options, "-time", isTimeColumns)
        ParseColumnFlag(options, "-timeshort", isTimeShortColumns)
        ParseColumnFlag(options, "-datetime", isDateTimeColumns)
        ParseColumnFlag(options, "-datetimeshort", isDateTimeShortColumns)
        ParseColumnFlag(options, "-decimal", isDecimalColumns)
        ParseColumnFlag(options, "-integer", isIntegerColumns)
        ParseColumnFlag(options, "-boolean", isBooleanColumns)
        ' Each converter gets its own guixt instance for exits that aren't built in.
        Me.guixt = New guixt
    End Sub

    ''' <summary>
    ''' Finds every keyword.COLUMN=EXIT pair in the option text, ignoring case; the \b keeps the
    ''' keyword from matching at the end of a longer word. COLUMN stops at =, whitespace, comma,
    ''' semicolon or dot, and EXIT stops at whitespace, comma or semicolon. So
    ''' convOData.NAME=alpha:18 stores NAME with alpha:18, and a later pair for the same column
    ''' overwrites an earlier one.
    ''' </summary>
    Private Shared Sub CollectConversionExits(options As String, keyword As String, exits As Dictionary(Of String, String))
        Dim pattern As String = "\b" & Regex.Escape(keyword) & "\.([^=\s,;.]+)=([^\s,;]+)"

        For Each m As Match In Regex.Matches(options, pattern, RegexOptions.IgnoreCase)
            Dim key As String = m.Groups(1).Value.Trim()
            Dim exitFunc As String = m.Groups(2).Value.Trim()

            If key <> "" AndAlso exitFunc <> "" Then
                exits(key) = exitFunc
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the version flag fixed at construction.
    ''' </summary>
    Public Function IsV2Service() As Boolean
        Return isV2
    End Function

    ''' <summary>
    ''' Adds each NAME found as flagName.NAME in the option text, ignoring case. flagName goes into
    ''' the pattern unescaped and without a word boundary; the constructor passes only letters and
    ''' hyphens.
    ''' </summary>
    Private Sub ParseColumnFlag(options As String, flagName As String, target As HashSet(Of String))
        Dim pattern As String = flagName & "\.([^=\s,;.]+)"

        For Each m As Match In Regex.Matches(options, pattern, RegexOptions.IgnoreCase)
            Dim key As String = m.Groups(1).Value.Trim()
            If key <> "" Then
                target.Add(key)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Konvertiert alle Werte in obj in das Ausgabeformat des Benutzers.
    ''' Modifiziert obj in-place, wenn obj ein Dictionary ist.
    ''' </summary>
    ''' <param name="obj">Dictionary, Array oder beliebiges Objekt</param>
    Public Sub ConvertDataTypesOutput(obj As Object)
        ' Nothing, or the -keepoutputformat option, leaves the data as it is.
        If obj Is Nothing Then Return
        If odata.check_option(options, "-keepoutputformat") Then Return

        ' For each key, an exit from conversionExitsFromOData comes first, then the first
        ' convFromOData= or convOData= token in fieldInfos, then formatting by runtime type. The
        ' exit paths first turn the value into text: ISO round-trip for DateTime, the user number
        ' format for numbers, X or empty for booleans, and JSON for nested structures.
        Dim dict = TryCast(obj, IDictionary(Of String, Object))

        If dict IsNot Nothing Then
            ' Keys are copied first because values are reassigned inside the loop, and a
            ' dictionary's enumerator throws once the dictionary has been modified.
            Dim keys = dict.Keys.ToList()
            For Each key In keys
                Dim v = dict(key)
                ' Nothing values are skipped and stay Nothing.
                If v IsNot Nothing Then

                    If conversionExitsFromOData.ContainsKey(key) Then

                        If TypeOf v Is DateTime Then
                            ' The round-trip o format keeps fractional seconds and the Kind
                            ' marker, so the exit receives text that TryParseDateTime can read
                            ' through its T branch.
                            Dim DateString As String = CDate(v).ToString("o", CultureInfo.InvariantCulture)
                            dict(key) = FormatViaExitOutput(DateString, conversionExitsFromOData(key))
                        ElseIf TypeOf v Is Decimal Then
                            Dim s = FormatDecimalOutput(CDec(v))
                            dict(key) = FormatViaExitOutput(s, conversionExitsFromOData(key))
                        ElseIf TypeOf v Is Boolean Then
                            Dim s = FormatBooleanOutput(CBool(v))
                            dict(key) = FormatViaExitOutput(s, conversionExitsFromOData(key))

                        ElseIf TypeOf v Is Double Then
                            ' Doubles are formatted as decimals, so 0.1 is passed to the exit as
                            ' 0.10 with the default separators.
                            Dim s = FormatDecimalOutput(Convert.ToDecimal(v))
                            dict(key) = FormatViaExitOutput(s, conversionExitsFromOData(key))
                        ElseIf TypeOf v Is IDictionary(Of String, Object) Then

                            ' json with convOData
                            Dim s = serializer.Serialize(v)
                            ' On an exit path, nested structures are not converted item by item;
                            ' the whole structure becomes one JSON string for the exit.
                            dict(key) = FormatViaExitOutput(s, conversionExitsFromOData(key))
                        ElseIf TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then

                            ' json with convOData
                            Dim s = serializer.Serialize(v)
                            dict(key) = FormatViaExitOutput(s, conversionExitsFromOData(key))
                        Else
                            dict(key) = FormatViaExitOutput(v.ToString(), conversionExitsFromOData(key))
                        End If

                    Else

                        If fieldInfos.ContainsKey(key) Then
                            Dim fieldInfoParts = fieldInfos(key).Split(","c)
                            For Each fieldInfoValue In fieldInfoParts
                                ' Only the first exit token in the list is used.
                                If fieldInfoValue.StartsWith(ConvFromOdataPrefix, StringComparison.OrdinalIgnoreCase) OrElse
                            fieldInfoValue.StartsWith(ConvODataPrefix, StringComparison.OrdinalIgnoreCase) Then
                                    Dim pos As Integer = fieldInfoValue.IndexOf("="c)
                                    ' Everything after the first = is the exit spec, e.g.
                                    ' convFromOData=template:###.### gives template:###.###.
                                    Dim conv As String = fieldInfoValue.Substring(pos + 1).Trim()

                                    If TypeOf v Is DateTime Then
                                        Dim s = CDate(v).ToString("o", CultureInfo.InvariantCulture)
                                        dict(key) = FormatViaExitOutput(s, conv)

                                    ElseIf TypeOf v Is Decimal Then
                                        Dim s = FormatDecimalOutput(CDec(v))
                                        dict(key) = FormatViaExitOutput(s, conv)
                                    ElseIf TypeOf v Is Boolean Then
                                        Dim s = FormatBooleanOutput(CBool(v))
                                        dict(key) = FormatViaExitOutput(s, conv)

                                    ElseIf TypeOf v Is Double Then
                                        Dim s = FormatDecimalOutput(Convert.ToDecimal(v))
                                        dict(key) = FormatViaExitOutput(s, conv)
                                    ElseIf TypeOf v Is IDictionary(Of String, Object) Then

                                        ' json with convOData
                                        Dim s = serializer.Serialize(v)
                                        dict(key) = FormatViaExitOutput(s, conv)
                                    ElseIf TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then

                                        ' json with convOData
                                        Dim s = serializer.Serialize(v)
                                        dict(key) = FormatViaExitOutput(s, conv)
                                    Else
                                        dict(key) = FormatViaExitOutput(v.ToString(), conv)
                                    End If
                                    ' Skips the type-based formatting below, so a value an exit
                                    ' has produced isn't formatted a second time.
                                    GoTo NEXT_KEY
                                End If
                            Next
                        End If

                        ' The DateTime goes through its ISO text and ConvertDateTimeOutput, so
                        ' only the user's output date format is applied to it.
                        If TypeOf v Is DateTime Then
                            Dim s = CDate(v).ToString("o", CultureInfo.InvariantCulture)
                            dict(key) = ConvertDateTimeOutput(s, "date")
                        ElseIf TypeOf v Is Decimal Then
                            dict(key) = FormatDecimalOutput(CDec(v))
                        ElseIf TypeOf v Is Boolean Then
                            dict(key) = FormatBooleanOutput(CBool(v))

                        ElseIf TypeOf v Is Double Then
                            dict(key) = FormatDecimalOutput(Convert.ToDecimal(v))
                        ElseIf TypeOf v Is String Then
                            ' The key is passed along so FormatSapOutputValue can apply the column
                            ' sets and fieldInfos type tokens to plain strings.
                            dict(key) = FormatSapOutputValue(CStr(v), key)

                            ' Rekursive Behandlung verschachtelter Strukturen
                        ElseIf TypeOf v Is IDictionary(Of String, Object) Then
                            ' Nested dictionaries are converted in place by recursion and lists by
                            ' ProcessIterableOutput. Integers and other unhandled types match no
                            ' branch and stay as they are.
                            ConvertDataTypesOutput(v)
                        ElseIf TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                            ProcessIterableOutput(v)
                        End If
                    End If
                End If
' Target of the GoTo above. It sits inside the For, so the loop goes on with the next key.
NEXT_KEY:
            Next
            ' Dictionaries end here; only a top-level array or list reaches the code below.
            Return
        End If

        ' Bei direkten IEnumerable-Werten (z. B. Arrays oder Lists)
        If TypeOf obj Is IEnumerable AndAlso Not TypeOf obj Is String Then
            ProcessIterableOutput(obj)
        End If
    End Sub

    ''' <summary>
    ''' Hilfsmethode zur Konvertierung der Werte in einer Sammlung (Array oder List).
    ''' </summary>
    Private Sub ProcessIterableOutput(iterable As Object)
        ' Fall 1: Array
        If TypeOf iterable Is Object() Then

            ' Items are replaced in place by index. DateTime items use dateFormatOutput under the
            ' current culture, not the invariant culture used on the dictionary path. Strings are
            ' formatted without a key, so only the v2 PT and decimal rewrites can apply.
            ' Dictionaries recurse; nested lists and other types are left unchanged.
            Dim arr = CType(iterable, Object())
            For i = 0 To arr.Length - 1
                Dim item = arr(i)

                If TypeOf item Is DateTime Then
                    arr(i) = CDate(item).ToString(dateFormatOutput)
                ElseIf TypeOf item Is Decimal Then
                    arr(i) = FormatDecimalOutput(CDec(item))
                ElseIf TypeOf item Is Boolean Then
                    arr(i) = FormatBooleanOutput(CBool(item))
                ElseIf TypeOf item Is Double Then
                    arr(i) = FormatDecimalOutput(Convert.ToDecimal(item))
                ElseIf TypeOf item Is String Then ' string
                    arr(i) = FormatSapOutputValue(CStr(item))
                ElseIf TypeOf item Is IDictionary(Of String, Object) Then
                    ConvertDataTypesOutput(item)
                End If
            Next

            ' Fall 2: IList
        ElseIf TypeOf iterable Is IList Then

            ' The same per-item rules apply to any other IList, writing back through its indexer.
            Dim lst = CType(iterable, IList)
            For i = 0 To lst.Count - 1
                Dim item = lst(i)
                If TypeOf item Is DateTime Then
                    lst(i) = CDate(item).ToString(dateFormatOutput)
                ElseIf TypeOf item Is Decimal Then
                    lst(i) = FormatDecimalOutput(CDec(item))
                ElseIf TypeOf item Is Double Then
                    lst(i) = FormatDecimalOutput(Convert.ToDecimal(item))
                ElseIf TypeOf item Is Boolean Then
                    lst(i) = FormatBooleanOutput(CBool(item))
                ElseIf TypeOf item Is String Then ' string
                    lst(i) = FormatSapOutputValue(CStr(item))
                ElseIf TypeOf item Is IDictionary(Of String, Object) Then
                    ConvertDataTypesOutput(item)
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Whole values use #,##0; other values use #,##0.00############, so a fraction shows at least
    ''' two and at most fourteen digits. With the default separators, 1234 gives 1,234 and 1234.5
    ''' gives 1,234.50; under -decimalcommaoutput, 1234.5 gives 1.234,50. A decimal 5.00 equals its
    ''' truncation, so it prints as 5.
    ''' </summary>
    Public Function FormatDecimalOutput(v As Decimal) As String
        Dim isWholeNumber As Boolean = (v = Math.Truncate(v))

        ' A new NumberFormatInfo starts from culture-independent settings, so only the two
        ' separators come from the user and the minus sign stays -.
        Dim numberFormatInfo As New NumberFormatInfo()
        numberFormatInfo.NumberGroupSeparator = groupSeparatorOutput
        numberFormatInfo.NumberDecimalSeparator = decimalSeparatorOutput

        If isWholeNumber Then
            Return v.ToString("#,##0", numberFormatInfo)
        Else
            Return v.ToString("#,##0.00############", numberFormatInfo)
        End If

    End Function
    ''' <summary>
    ''' Checkbox form. ConvertBooleanOutput maps X back to X, and the empty string back to the empty
    ''' string.
    ''' </summary>
    Public Function FormatBooleanOutput(b As Boolean) As String
        If b = True Then
            Return "X"
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' With a key, the five date/time sets are tried first, then integer, decimal and boolean;
    ''' fieldInfos is consulted only for a column in none of these sets. Without a key, or when no
    ''' hint applies, only the generic v2 rewrites further down run, on the trimmed text. Nothing or
    ''' empty input returns the empty string.
    ''' </summary>
    Public Function FormatSapOutputValue(ByVal s As String, Optional key As String = "") As String

        If String.IsNullOrEmpty(s) Then
            Return ""
        End If
        ' Zeitfelder

        If key <> "" Then
            If isDateColumns.Contains(key) Then
                Return ConvertDateTimeOutput(s, "date")
            End If
            If isTimeColumns.Contains(key) Then
                Return ConvertDateTimeOutput(s, "time")
            End If
            If isTimeShortColumns.Contains(key) Then
                Return ConvertDateTimeOutput(s, "timeshort")
            End If
            If isDateTimeColumns.Contains(key) Then
                Return ConvertDateTimeOutput(s, "datetime")
            End If
            If isDateTimeShortColumns.Contains(key) Then
                Return ConvertDateTimeOutput(s, "datetimeshort")
            End If

            ' Numbers are parsed with invariant rules, so the text must use . as the decimal
            ' point; 1234 becomes 1,234 with the default separators. If parsing fails, the value
            ' falls through to the generic rewrites, not to fieldInfos.
            If isIntegerColumns.Contains(key) Then
                Dim val As Decimal
                If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, val) Then
                    Return FormatDecimalOutput(val)
                End If
            ElseIf isDecimalColumns.Contains(key) Then
                Dim val As Decimal
                If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, val) Then
                    Return FormatDecimalOutput(val)
                End If

            ElseIf isBooleanColumns.Contains(key) Then
                Return ConvertBooleanOutput(s)

            ElseIf fieldInfos.ContainsKey(key) Then
                Dim fieldInfoParts = fieldInfos(key).Split(","c)
                ' The first recognized type token wins. If an integer or decimal token's parse
                ' fails, the loop moves on to the later tokens.
                For Each fieldInfoValue In fieldInfoParts
                    If fieldInfoValue.ToLowerInvariant() = "date" Then
                        Return ConvertDateTimeOutput(s, "date")
                    ElseIf fieldInfoValue.ToLowerInvariant() = "time" Then
                        Return ConvertDateTimeOutput(s, "time")
                    ElseIf fieldInfoValue.ToLowerInvariant() = "timeshort" Then
                        Return ConvertDateTimeOutput(s, "timeshort")
                    ElseIf fieldInfoValue.ToLowerInvariant() = "datetime" Then
                        Return ConvertDateTimeOutput(s, "datetime")
                    ElseIf fieldInfoValue.ToLowerInvariant() = "datetimeshort" Then
                        Return ConvertDateTimeOutput(s, "datetimeshort")
                    ElseIf fieldInfoValue.ToLowerInvariant() = "integer" Then
                        Dim val As Decimal
                        If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, val) Then
                            Return FormatDecimalOutput(val)
                        End If
                    ElseIf fieldInfoValue.ToLowerInvariant() = "decimal" Then
                        Dim val As Decimal
                        If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, val) Then
                            Return FormatDecimalOutput(val)
                        End If
                    ElseIf fieldInfoValue.ToLowerInvariant() = "boolean" Then
                        Return ConvertBooleanOutput(s)
                    End If
                Next
            End If
        End If

        ' Trimmed copy used by the decimal rewrite and by the final return. The duration test
        ' below inspects the untrimmed text.
        Dim candidate As String = s.Trim()
        ' --- Zeitfelder: Nur eigentliche Zeiten umwandeln, nicht Strings wie "PT00M00S" ---
        ' SAP weiß nichts von ISO8601.
        If isV2 AndAlso s.StartsWith("PT") AndAlso s.Length = 11 AndAlso s.EndsWith("S") Then

            ' Regex prüft PT21H13M57S oder auch einzelne Angaben wie PT2H ...
            Dim durationMatch = Regex.Match(s, "^PT(?:(\d+)H)?(?:(\d+)M)?(?:(\d+(?:\.\d+)?)S)?$")
            ' Only text of exactly eleven characters qualifies, the length of the full PThhHmmMssS
            ' form, e.g. PT21H13M57S becomes 21:13:57. If any of the three parts is missing, that
            ' part gets -1 and fails the range test, so the text falls through.
            Dim hh As Integer = If(durationMatch.Groups(1).Success, Integer.Parse(durationMatch.Groups(1).Value), -1)
            Dim mm As Integer = If(durationMatch.Groups(2).Success, Integer.Parse(durationMatch.Groups(2).Value), -1)
            Dim ss As Integer = If(durationMatch.Groups(3).Success, Integer.Parse(durationMatch.Groups(3).Value), -1)

            ' Hours up to 24 are accepted, so PT24H00M00S becomes 24:00:00.
            If hh > -1 AndAlso hh < 25 AndAlso mm > -1 AndAlso mm < 60 AndAlso ss > -1 AndAlso ss < 60 Then
                Return $"{hh:D2}:{mm:D2}:{ss:D2}"
            End If
        End If

        ' Zahlen: "."-Trennzeichen nach decimalSeparatorOutput, alles andere unverändert
        If isV2 AndAlso decimalSeparatorOutput <> "." AndAlso Regex.IsMatch(candidate, "^\d+\.\d+$") Then
            ' Only unsigned digits-dot-digits text is rewritten, e.g. 12.50 becomes 12,50 when the
            ' output separator is a comma. Signed or grouped numbers, and all text on v4 services,
            ' are left as they are.
            Dim parts = candidate.Split("."c)
            Return parts(0) & decimalSeparatorOutput & parts(1)
        End If

        ' Anything else is returned trimmed as text, with no change of type.
        Return candidate
    End Function


    ''' <summary>
    ''' Konvertiert alle Werte in obj von User-Format nach OData-Format,
    ''' wobei bei Dictionary-Eingabe obj direkt modifiziert wird.
    ''' </summary>
    Public Sub ConvertDataTypesInput(obj As Object)
        ' Nothing, or the -keepinputformat option, leaves the data as it is.
        If obj Is Nothing Then Return
        If odata.check_option(options, "-keepinputformat") Then Return

        ' Fall 1: Dictionary wird in place verändert
        Dim dict = TryCast(obj, IDictionary(Of String, Object))
        If dict IsNot Nothing Then
            ' Keys are copied because entries are reassigned inside the loop. For each key the
            ' order is: recursion into a nested dictionary or list, then a conversionExitsToOData
            ' exit, then the first convToOData= or convOData= token in fieldInfos, then conversion
            ' by column set or fieldInfos type token. A column holding a dictionary or list is
            ' always recursed into, even if it has an exit.
            Dim keys = dict.Keys.ToList()
            For Each key In keys
                Dim v = dict(key)
                ' Nothing stays Nothing.
                If v Is Nothing Then Continue For

                ' Verschachtelte Strukturen rekursiv behandeln
                If TypeOf v Is IDictionary(Of String, Object) Then
                    ConvertDataTypesInput(v)
                ElseIf TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                    ProcessIterableInput(v)
                ElseIf conversionExitsToOData.ContainsKey(key) Then
                    dict(key) = FormatViaExitInput(v.ToString(), conversionExitsToOData(key))
                Else

                    If fieldInfos.ContainsKey(key) Then
                        Dim fieldInfoParts = fieldInfos(key).Split(","c)
                        For Each fieldInfoValue In fieldInfoParts
                            If fieldInfoValue.StartsWith(ConvToODataPrefix, StringComparison.OrdinalIgnoreCase) OrElse
                                fieldInfoValue.StartsWith(ConvODataPrefix, StringComparison.OrdinalIgnoreCase) Then
                                Dim pos As Integer = fieldInfoValue.IndexOf("="c)
                                Dim conv As String = fieldInfoValue.Substring(pos + 1).Trim()
                                ' The first matching exit token wins. The GoTo below skips the
                                ' type conversion.
                                dict(key) = FormatViaExitInput(v.ToString(), conv)
                                GoTo NEXT_PROPERTY
                            End If
                        Next
                    End If

                    ' For text values, a blank date or time converts to an empty string and is
                    ' stored as Nothing, so it goes out as null. Unreadable dates throw an
                    ' ODataException that names the property.
                    If TypeOf v Is String Then
                        Dim strVal As String = CStr(v)
                        If isDateColumns.Contains(key) Then
                            Dim d = ConvertUserDateTimeToOData(strVal, "date", isV2, key)
                            If d = "" Then
                                dict(key) = Nothing
                            Else
                                dict(key) = d
                            End If
                        ElseIf isDateTimeColumns.Contains(key) OrElse isDateTimeShortColumns.Contains(key) Then
                            ' Datetime and datetimeshort share the datetime wire form, and time
                            ' and timeshort share the time form; the short variants differ only on
                            ' output.
                            Dim dt = ConvertUserDateTimeToOData(strVal, "datetime", isV2, key)
                            If dt = "" Then
                                dict(key) = Nothing
                            Else
                                dict(key) = dt
                            End If
                        ElseIf isTimeColumns.Contains(key) OrElse isTimeShortColumns.Contains(key) Then
                            Dim t = ConvertUserDateTimeToOData(strVal, "time", isV2, key)
                            If t = "" Then
                                dict(key) = Nothing
                            Else
                                dict(key) = t
                            End If
                        ElseIf isIntegerColumns.Contains(key) Then
                            ' CInt converts with VB rules under the current culture and throws on
                            ' text that isn't numeric.
                            dict(key) = CInt(v)
                        ElseIf isDecimalColumns.Contains(key) Then
                            ' The result is an invariant decimal string built with the input
                            ' decimal separator.
                            dict(key) = ConvertUserDecimalToOData(strVal, decimalSeparatorInput, key)
                        ElseIf isBooleanColumns.Contains(key) Then
                            ' Boolean columns become real Boolean values here, whereas
                            ' ConvertInputValue returns the strings true and false.
                            dict(key) = ConvertUserBooleanToODataTyped(strVal, isV2, key)
                        ElseIf fieldInfos.ContainsKey(key) Then
                            ' fieldInfos type tokens apply only when the column is in none of the
                            ' sets above. The first recognized token decides, and Exit For ends
                            ' the scan.
                            Dim fieldInfoParts = fieldInfos(key).Split(","c)
                            For Each fieldInfoValue In fieldInfoParts
                                If fieldInfoValue.ToLowerInvariant() = "date" Then
                                    Dim d = ConvertUserDateTimeToOData(strVal, "date", isV2, key)
                                    If d = "" Then
                                        dict(key) = Nothing
                                    Else
                                        dict(key) = d
                                    End If
                                    Exit For
                                ElseIf fieldInfoValue.ToLowerInvariant() = "datetime" OrElse fieldInfoValue.ToLowerInvariant() = "datetimeshort" Then
                                    Dim dt = ConvertUserDateTimeToOData(strVal, "datetime", isV2, key)
                                    If dt = "" Then
                                        dict(key) = Nothing
                                    Else
                                        dict(key) = dt
                                    End If
                                    Exit For
                                ElseIf fieldInfoValue.ToLowerInvariant() = "time" OrElse fieldInfoValue.ToLowerInvariant() = "timeshort" Then
                                    Dim t = ConvertUserDateTimeToOData(strVal, "time", isV2, key)
                                    If t = "" Then
                                        dict(key) = Nothing
                                    Else
                                        dict(key) = t
                                    End If
                                    Exit For
                                ElseIf fieldInfoValue.ToLowerInvariant() = "integer" Then
                                    dict(key) = CInt(v)
                                    Exit For
                                ElseIf fieldInfoValue.ToLowerInvariant() = "decimal" Then
                                    dict(key) = ConvertUserDecimalToOData(strVal, decimalSeparatorInput, key)
                                    Exit For
                                ElseIf fieldInfoValue.ToLowerInvariant() = "boolean" Then
                                    dict(key) = ConvertUserBooleanToODataTyped(strVal, isV2, key)
                                    Exit For
                                End If
                            Next
                        End If
                    ElseIf TypeOf v Is DateTime Then
                        ' A DateTime value always goes out in datetime form, whatever date or time
                        ' hint its column has.
                        Dim dt = ConvertUserDateTimeToOData(CDate(v), "datetime", isV2, key)
                        If dt = "" Then
                            dict(key) = Nothing
                        Else
                            dict(key) = dt
                        End If
                    ElseIf TypeOf v Is Integer Then
                        ' Numbers become invariant decimal strings, e.g. 42 gives 42 and 1.5 gives
                        ' 1.5. Other types, such as Boolean, are left unchanged.
                        dict(key) = Convert.ToDecimal(v).ToString(CultureInfo.InvariantCulture)
                    ElseIf TypeOf v Is Decimal Then
                        dict(key) = Convert.ToDecimal(v).ToString(CultureInfo.InvariantCulture)
                    ElseIf TypeOf v Is Double Then
                        dict(key) = Convert.ToDecimal(v).ToString(CultureInfo.InvariantCulture)
                    End If
' Target of the GoTo above. It sits inside the If, so the loop goes on with the next key.
NEXT_PROPERTY:
                End If
            Next
            Return
        End If

        ' Fall 2: Direkt mit Iterable
        If TypeOf obj Is IEnumerable Then
            ' A String is IEnumerable as well, but ProcessIterableInput acts only on Object() and
            ' IList, and a String is neither.
            ProcessIterableInput(obj)
        End If

    End Sub

    Private Sub ProcessIterableInput(iterable As Object)
        ' Fall 1: Array
        If TypeOf iterable Is Object() Then
            ' Only dictionary items are converted. Scalar items in arrays and lists are left as
            ' they are, so a list of plain strings passes through unchanged.
            Dim arr = CType(iterable, Object())
            For i = 0 To arr.Length - 1
                Dim item = arr(i)
                If TypeOf item Is IDictionary(Of String, Object) Then
                    ConvertDataTypesInput(item)
                End If
            Next

            ' Fall 2: IList
        ElseIf TypeOf iterable Is IList Then
            Dim lst = CType(iterable, IList)
            For i = 0 To lst.Count - 1
                Dim item = lst(i)
                If TypeOf item Is IDictionary(Of String, Object) Then
                    ConvertDataTypesInput(item)
                End If
            Next
        End If

    End Sub

    '''''''INPUT'''''''
    Public Function ConvertUserDateTimeToOData(rawValue As String, style As String, isV2 As Boolean, propName As String) As String
        ' Blank text returns an empty string, which ConvertDataTypesInput stores as Nothing. Text
        ' that TryParseDateTime can't read throws an ODataException carrying the property name.
        Dim raw = rawValue.Trim()
        If raw = "" Then Return raw

        Dim dt As DateTime
        If Not TryParseDateTime(raw, dt) Then
            Throw New ODataException($"Property '{propName}': invalid date/time '{raw}'", propName)
        End If

        Return ConvertUserDateTimeToOData(dt, style, isV2, propName)
    End Function

    Public Function ConvertUserDateTimeToOData(dt As DateTime, style As String, isV2 As Boolean, propName As String) As String

        ' The style is matched ignoring case. Both short styles share their long style's branch.
        Select Case style.ToLowerInvariant()
            Case "date"
                If isV2 Then
                    ' SpecifyKind relabels a Local or Unspecified value as UTC without shifting
                    ' it, so the calendar date survives unchanged; a value at midnight yields a
                    ' whole multiple of 86400000 ms.
                    Dim utcValue As New DateTimeOffset(If(dt.Kind = DateTimeKind.Utc, dt, DateTime.SpecifyKind(dt, DateTimeKind.Utc)))
                    Dim ms As Long = utcValue.ToUnixTimeMilliseconds()
                    Return $"/Date({ms})/"

                Else
                    Return dt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                End If

            Case "time", "timeshort"
                If isV2 Then
                    ' The v2 time form has no padding: 9:05:07 becomes PT9H5M7S, and milliseconds
                    ' are dropped.
                    Return $"PT{dt.Hour}H{dt.Minute}M{dt.Second}S"
                Else
                    ' The colons are escaped, so they stay literal instead of becoming the
                    ' culture's time separator.
                    Return dt.ToString("HH\:mm\:ss")
                End If

            Case "datetime", "datetimeshort"
                ' Unlike date, datetime converts to UTC first, so a Local or Unspecified value is
                ' shifted by the machine's offset.
                Return DateTimeOffsetToJson(dt, isV2)

            Case Else ' format defined by user
                ' Any other style falls back to the user's output date format.
                Return dt.ToString(dateFormatOutput, CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' UTC values pass unchanged. Local and Unspecified values are shifted by ToUniversalTime,
    ''' which treats Unspecified as local time.
    ''' </summary>
    Public Function ToUtc(dt As DateTime) As DateTime
        If dt.Kind = DateTimeKind.Utc Then Return dt
        Return dt.ToUniversalTime()
    End Function

    ' -------------------- Formatierung --------------------
    Public Function DateTimeOffsetToJson(dt As DateTime, isV2 As Boolean, Optional precision As Integer = 0) As String
        Dim utc = ToUtc(dt)
        If Not isV2 Then
            ' v4 returns ISO text ending in a literal Z; with precision 0 the fractional seconds
            ' are dropped.
            Return utc.ToString(IsoFormat(precision), CultureInfo.InvariantCulture)
        Else
            ' v2 uses whole milliseconds since the Unix epoch with an explicit +0000 offset.
            ' Math.Floor rounds values before the epoch downward, e.g. -1.5 ms becomes -2.
            Dim ms As Long = CLng(Math.Floor((utc - utcEpoch).TotalMilliseconds))
            Return "/Date(" & ms.ToString(CultureInfo.InvariantCulture) & "+0000)/"

        End If
    End Function

    ''' <summary>
    ''' Both versions use the same UTC ISO text; only v2 wraps it in datetimeoffset'...'.
    ''' </summary>
    Public Function DateTimeOffsetToUrlLiteral(dt As DateTime, isV2 As Boolean, Optional precision As Integer = 0) As String
        Dim iso = ToUtc(dt).ToString(IsoFormat(precision), CultureInfo.InvariantCulture)
        If Not isV2 Then
            Return iso
        End If

        Return "datetimeoffset'" & iso & "'"
    End Function

    ''' <summary>
    ''' Precision 3 gives yyyy-MM-dd'T'HH:mm:ss.fff'Z'. Values above 7 are capped at seven f's, the
    ''' most a .NET format string accepts, and zero or a negative value drops the fraction.
    ''' </summary>
    Public Function IsoFormat(precision As Integer) As String
        If precision <= 0 Then
            Return "yyyy-MM-dd'T'HH:mm:ss'Z'"
        Else
            Return "yyyy-MM-dd'T'HH:mm:ss." & New String("f"c, Math.Min(precision, 7)) & "'Z'"
        End If
    End Function


    ''' <summary>
    ''' Checks the grouping with CheckDecimalFormat, then keeps only digits, the decimal separator
    ''' and sign characters, so any grouping character is dropped. With decSep ',', the text 1.234,5
    ''' passes the check, is cleaned to 1234,5, becomes 1234.5 and is returned as that invariant
    ''' string. Blank input returns empty.
    ''' </summary>
    Public Function ConvertUserDecimalToOData(rawValue As String, decSep As String, propName As String) As String
        Dim raw = rawValue.Trim()
        If raw = "" Then Return raw
        If Not CheckDecimalFormat(raw, decSep) Then
            Throw New ODataException($"Property '{propName}': Incorrect decimal value '{rawValue}' - group separator inconsistent to decimalseparator '{decSep}'", propName)
        End If

        ' Grouping characters are filtered out in this loop, so it is CheckDecimalFormat that
        ' rejects misplaced grouping.
        Dim sb As New StringBuilder()
        For Each c As Char In raw
            If Char.IsDigit(c) OrElse CStr(c) = decSep OrElse c = "-"c OrElse c = "+"c Then
                sb.Append(c)
            End If
        Next
        Dim cleaned = sb.ToString()

        ' Once the separator is replaced by a point, the value can be parsed with invariant rules
        ' whatever the user's separator.
        If decSep <> "." Then
            cleaned = cleaned.Replace(decSep, ".")
        End If

        Dim theVal As Decimal
        ' Only a leading sign and one point are allowed. With decSep ',', 1,2,3 passes the check
        ' but cleans to 1.2.3, fails here and throws.
        If Not Decimal.TryParse(cleaned,
                            NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint,
                            CultureInfo.InvariantCulture,
                            theVal) Then
            Throw New ODataException($"Property '{propName}': invalid decimal value '{rawValue}'", propName)
        End If

        ' Invariant ToString keeps the decimal's scale, so 1234,50 comes back as 1234.50.
        Return theVal.ToString(CultureInfo.InvariantCulture)
    End Function

    ' Prüft, ob ein String als Dezimalzahl mit angegebenem Separator und optionaler Gruppierung interpretierbar ist.
    Public Function CheckDecimalFormat(value As String, decSep As String) As Boolean
        ' Only the part before the first decimal separator is checked. It may use one kind of
        ' non-digit character as a grouping mark: one to three leading digits, then groups of
        ' exactly three. Any single non-digit kind is accepted, whatever the configured group
        ' separator. With decSep '.', 1,234,567.89 passes, 12,34.5 fails on the two-digit group,
        ' and 1,234 567 fails for mixing two marks.
        Dim raw As String = value.Trim()
        If raw = "" Then Return True 'null-value is valid

        ' Vorzeichen entfernen
        If raw.StartsWith("-") OrElse raw.StartsWith("+") Then
            raw = raw.Substring(1)
        End If

        ' Suche nach Dezimaltrennzeichen
        Dim intPart As String = Nothing
        ' Text after the first separator isn't examined here. A second separator is caught later,
        ' when ConvertUserDecimalToOData parses the value.
        Dim pos As Integer = raw.IndexOf(decSep)
        If pos >= 0 Then
            intPart = raw.Substring(0, pos)
        Else
            intPart = raw
        End If

        ' Distinct characters, so the count below is the number of different grouping marks, not
        ' how often they occur.
        Dim separators = intPart.Where(Function(c) Not Char.IsDigit(c)).Distinct().ToList()
        If separators.Count = 0 Then Return True 'no separators is valid

        ' Es darf nur ein Gruppierungszeichen verwendet werden
        If separators.Count > 1 Then Return False

        ' Bestimme das verwendete Gruppierungszeichen
        Dim groupSep As Char = separators(0)

        ' Ganzzahlteil in Gruppen aufteilen
        Dim groups = intPart.Split(groupSep)

        'Ganzzahlteil nicht leer und nicht mehr als drei Ziffern
        If groups(0).Length = 0 OrElse groups(0).Length > 3 Then Return False

        ' Rest muss aus Dreiergruppen bestehen
        For i = 1 To groups.Length - 1
            If groups(i).Length <> 3 Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Validiert eine numerische Eingabe:
    ''' - nicht rein numerischer String -> bleibt (getrimmt) unverändert
    ''' - Kurzform z.B. "5" -> wird zu "00005" falls length = 5.
    ''' </summary>
    Public Function ConvertAlphaInput(s As String, length As Integer) As String
        ' Nothing or empty input is returned as given, whitespace-only input trims to empty, and
        ' non-digit text comes back trimmed. Shorter all-digit input is padded, e.g. 42 with
        ' length 6 gives 000042.
        If String.IsNullOrEmpty(s) Then Return s

        Dim candidate = s.Trim()
        If candidate.Length = 0 Then Return candidate

        ' Nur zulassen, wenn alles Ziffern sind
        If candidate.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
            ' Longer input loses its leading zeros and is padded again, so 0000123 with length 5
            ' gives 00123 and 000000 gives 00000. If it is still too long, the stripped digits
            ' come back, e.g. 1234567 stays 1234567.
            If candidate.Length > length Then
                Dim trimmed = candidate.TrimStart("0"c)

                If trimmed.Length = 0 Then
                    Return "0".PadLeft(length, "0"c)
                ElseIf trimmed.Length <= length Then
                    Return trimmed.PadLeft(length, "0"c)
                Else
                    Return trimmed 'candidate is longer than length
                End If
            ElseIf candidate.Length = length Then
                Return candidate
            Else
                Return candidate.PadLeft(length, "0"c)
            End If
        Else
            Return candidate ' String enthält nicht-ziffern → unverändert zurückgeben
        End If
    End Function

    ''' <summary>
    ''' Returns an Object: mostly strings, an Integer for integer columns, and whatever
    ''' FormatViaExitInput yields for exits, such as a Guid or deserialized JSON. Nothing is
    ''' returned unchanged. A blank date returns empty text rather than Nothing, and booleans stay
    ''' the strings true and false.
    ''' </summary>
    Public Function ConvertInputValue(key As String, value As String) As Object
        If value Is Nothing Then Return value

        'check conversion exits (key has precedence)
        If conversionExitsToOData.ContainsKey(key) Then

            Return FormatViaExitInput(value, conversionExitsToOData(key)) ' String
        End If

        ' Column sets come before any fieldInfos token here, including fieldInfos exits.
        ' ConvertDataTypesInput checks those exits first.
        If isDateColumns.Contains(key) Then
            Return ConvertUserDateTimeToOData(value, "date", isV2, key) 'String
        ElseIf isTimeColumns.Contains(key) OrElse isTimeShortColumns.Contains(key) Then
            Return ConvertUserDateTimeToOData(value, "time", isV2, key) 'String
        ElseIf isDateTimeColumns.Contains(key) OrElse isDateTimeShortColumns.Contains(key) Then
            Return ConvertUserDateTimeToOData(value, "datetime", isV2, key) 'String
        ElseIf isIntegerColumns.Contains(key) Then
            Return CInt(value) 'Integer
        ElseIf isDecimalColumns.Contains(key) Then
            Return ConvertUserDecimalToOData(value, decimalSeparatorInput, key) ' String
        ElseIf isBooleanColumns.Contains(key) Then
            Return ConvertUserBooleanToOData(value, isV2, key) 'String

        Else
            ' Exit tokens and type tokens share one ordered loop, and the first token that matches
            ' returns. Unrecognized tokens are skipped.
            If fieldInfos.ContainsKey(key) Then
                Dim fieldInfoParts = fieldInfos(key).Split(","c)
                For Each fieldInfoValue In fieldInfoParts
                    If fieldInfoValue.StartsWith(ConvToODataPrefix, StringComparison.OrdinalIgnoreCase) OrElse
                                fieldInfoValue.StartsWith(ConvODataPrefix, StringComparison.OrdinalIgnoreCase) Then
                        Dim pos As Integer = fieldInfoValue.IndexOf("="c)
                        Dim conv As String = fieldInfoValue.Substring(pos + 1).Trim()
                        Return FormatViaExitInput(value, conv)

                    ElseIf fieldInfoValue.ToLowerInvariant() = "date" Then
                        Return ConvertUserDateTimeToOData(value, "date", isV2, key)
                    ElseIf fieldInfoValue.ToLowerInvariant() = "time" OrElse fieldInfoValue.ToLowerInvariant() = "timeshort" Then
                        Return ConvertUserDateTimeToOData(value, "time", isV2, key)
                    ElseIf fieldInfoValue.ToLowerInvariant() = "datetime" OrElse fieldInfoValue.ToLowerInvariant() = "datetimeshort" Then
                        Return ConvertUserDateTimeToOData(value, "datetime", isV2, key)
                    ElseIf fieldInfoValue.ToLowerInvariant() = "integer" Then
                        Return CInt(value) 'Integer
                    ElseIf fieldInfoValue.ToLowerInvariant() = "decimal" Then
                        Return ConvertUserDecimalToOData(value, decimalSeparatorInput, key) ' String
                    ElseIf fieldInfoValue.ToLowerInvariant() = "boolean" Then
                        Return ConvertUserBooleanToOData(value, isV2, key) 'String
                    End If
                Next
            End If
        End If

        Return value ' return unchanged (String)
    End Function

    ''' <summary>
    ''' true, x and 1 count as true, ignoring case and surrounding blanks; any other text, including
    ''' blank, gives false. The result is a lowercase string.
    ''' </summary>
    Public Function ConvertUserBooleanToOData(rawValue As String, isV2 As Boolean, propName As String) As String
        Dim normalized = rawValue.Trim().ToLowerInvariant()
        Select Case normalized
            Case "true", "x", "1"
                Return "true"
            Case "false", "", "0"
                Return "false"
            Case Else
                Return "false"
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as ConvertUserBooleanToOData, but it returns a Boolean for
    ''' ConvertDataTypesInput to store.
    ''' </summary>
    Public Function ConvertUserBooleanToODataTyped(rawValue As String, isV2 As Boolean, propName As String) As Boolean
        Dim normalized = rawValue.Trim().ToLowerInvariant()
        Select Case normalized
            Case "true", "x", "1"
                Return True
            Case "false", "", "0"
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Konvertiert Benutzerwerte vor Übergabe an OData.Query in entsprechend typisierte .NET-Objekte.
    ''' Erwartet:
    ''' - Datum/Zeit: User-Formatstring -> DateTime
    ''' - Zahlen: String -> Integer/Decimal
    ''' - Booleans: String -> Boolean
    ''' </summary>
    Public Function ConvertParameterValue(key As String, value As Object) As Object
        ' Unlike the other input methods, this returns typed .NET values: DateTime for dates and
        ' times, or Integer, Decimal or Boolean. Exits come first, the key's own exit and then
        ' fieldInfos exit tokens, and return their own results. Text that fails to parse for its
        ' column type comes back unchanged instead of throwing.
        If value Is Nothing Then Return value

        'check conversion exits (key has precedence)
        If conversionExitsToOData.ContainsKey(key) Then
            Return FormatViaExitInput(value.ToString(), conversionExitsToOData(key)) ' String
        End If

        ' Here fieldInfos exit tokens are checked before the column sets, unlike in
        ' ConvertInputValue.
        If fieldInfos.ContainsKey(key) Then
            Dim fieldInfoParts = fieldInfos(key).Split(","c)
            For Each fieldInfoValue In fieldInfoParts
                If fieldInfoValue.StartsWith(ConvToODataPrefix, StringComparison.OrdinalIgnoreCase) OrElse fieldInfoValue.StartsWith(ConvODataPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Dim pos As Integer = fieldInfoValue.IndexOf("="c)
                    Dim conv As String = fieldInfoValue.Substring(pos + 1).Trim()
                    Return FormatViaExitInput(value.ToString(), conv)

                End If
            Next
        End If

        ' for non-standard conversions there are the column sets
        If isDateColumns.Contains(key) Then
            ' Only the date, time, integer, decimal and boolean sets are consulted in this method;
            ' a column in a datetime or short-time set goes on to fieldInfos. Values that already
            ' have the target type are returned as they are.
            If TypeOf value Is DateTime Then Return value
            Dim d As DateTime
            ' dateFormatInput is tried first, then yyyyMMdd and yyyy-MM-dd. The result has Kind
            ' Unspecified and a midnight time.
            If DateTime.TryParseExact(value.ToString(), {dateFormatInput, "yyyyMMdd", "yyyy-MM-dd"},
                                  CultureInfo.InvariantCulture,
                                  DateTimeStyles.None, d) Then
                Return d
            End If

        ElseIf isTimeColumns.Contains(key) Then
            ' A DateTimeOffset passes through as it is. Text is read as hh:mm:ss or hh:mm and
            ' added to today's date, e.g. 07:30 gives today at 07:30:00.
            If TypeOf value Is DateTimeOffset Then Return value
            Dim ts As TimeSpan
            If TimeSpan.TryParseExact(value.ToString(), "hh\:mm\:ss",
                                  CultureInfo.InvariantCulture, ts) OrElse
               TimeSpan.TryParseExact(value.ToString(), "hh\:mm",
                                  CultureInfo.InvariantCulture, ts) Then
                Return DateTime.Today.Add(ts)
            End If

        ElseIf isIntegerColumns.Contains(key) Then
            If TypeOf value Is Integer Then Return value
            Dim n As Integer
            ' NumberStyles.Number accepts the invariant thousands comma, so 1,234 gives 1234.
            If Integer.TryParse(value.ToString(), NumberStyles.Number, CultureInfo.InvariantCulture, n) Then
                Return n
            End If

        ElseIf isDecimalColumns.Contains(key) Then
            If TypeOf value Is Decimal Then Return value
            Dim d As Decimal
            ' Parsed with invariant rules, where . is the decimal point and , a thousands mark.
            If Decimal.TryParse(value.ToString(), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                Return d
            End If

        ElseIf isBooleanColumns.Contains(key) Then
            ' Unrecognized text yields False, as in the other boolean readers.
            If TypeOf value Is Boolean Then Return value
            Dim b As Boolean = False
            Dim normalized = value.ToString().ToLowerInvariant().Trim()
            Select Case normalized
                Case "true", "x", "1"
                    b = True
                Case "false", "", "0"
                    b = False
            End Select
            Return b
        Else
            ' Type tokens are tried in order. If a date, time, integer or decimal token's parse
            ' fails, the loop moves on to later tokens; a boolean token always returns.
            If fieldInfos.ContainsKey(key) Then
                Dim fieldInfoParts = fieldInfos(key).Split(","c)
                For Each fieldInfoValue In fieldInfoParts
                    If fieldInfoValue.ToLowerInvariant() = "date" Then
                        If TypeOf value Is DateTime Then Return value
                        Dim d As DateTime
                        If DateTime.TryParseExact(value.ToString(), {dateFormatInput, "yyyyMMdd", "yyyy-MM-dd"},
                                                  CultureInfo.InvariantCulture,
                                                  DateTimeStyles.None, d) Then
                            Return d
                        End If

                    ElseIf fieldInfoValue.ToLowerInvariant() = "time" OrElse fieldInfoValue.ToLowerInvariant() = "timeshort" Then
                        If TypeOf value Is DateTimeOffset Then Return value
                        Dim ts As TimeSpan
                        If TimeSpan.TryParseExact(value.ToString(), "hh\:mm\:ss",
                                                  CultureInfo.InvariantCulture, ts) OrElse
                           TimeSpan.TryParseExact(value.ToString(), "hh\:mm",
                                                  CultureInfo.InvariantCulture, ts) Then
                            Return DateTime.Today.Add(ts)
                        End If

                    ElseIf fieldInfoValue.ToLowerInvariant() = "integer" Then
                        If TypeOf value Is Integer Then Return value
                        Dim n As Integer
                        If Integer.TryParse(value.ToString(), NumberStyles.Number, CultureInfo.InvariantCulture, n) Then
                            Return n
                        End If

                    ElseIf fieldInfoValue.ToLowerInvariant() = "decimal" Then
                        If TypeOf value Is Decimal Then Return value
                        Dim d As Decimal
                        If Decimal.TryParse(value.ToString(), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                            Return d
                        End If

                    ElseIf fieldInfoValue.ToLowerInvariant() = "boolean" Then
                        If TypeOf value Is Boolean Then Return value
                        Dim b As Boolean = False
                        Dim normalized = value.ToString().ToLowerInvariant().Trim()
                        Select Case normalized
                            Case "true", "x", "1"
                                b = True
                            Case "false", "", "0"
                                b = False
                        End Select
                        Return b
                    End If
                Next
            End If
        End If

        ' Reached by columns without hints and by text that no hint could parse.
        Return value ' default: unverändert zurückgeben
    End Function

    ''' <summary>
    ''' Only the exact text none, or an empty spec, skips conversion.
    ''' </summary>
    Public Function FormatViaExitInput(s As String, exitname As String) As Object
        If exitname = "none" OrElse String.IsNullOrEmpty(exitname) Then
            Return s ' no conversion
        End If
        ' Splits at the first colon only, so the parameter may contain further colons. The name
        ' before it is matched ignoring case.
        Dim toks = exitname.Split({":"c}, 2)

        Select Case toks(0).Trim().ToLowerInvariant()
            Case "alpha"
                Dim param As String = If(toks.Length > 1, toks(1).Trim(), "")

                ' alpha needs an integer length, e.g. alpha:10, or the text is returned unchanged;
                ' the output side instead strips zeros when no length is given.
                Dim len As Integer
                If Integer.TryParse(param, len) Then
                    Return ConvertAlphaInput(s, len)
                Else
                    Return s
                End If

            Case "json"
                ' DeserializeObject returns Dictionary(Of String, Object) for JSON objects and
                ' Object() for arrays, so the property carries a structure instead of text.
                Return serializer.DeserializeObject(s)
            Case "guid"
                Dim g As Guid
                If Guid.TryParse(s, g) Then
                    Return g
                End If
                Return s
            Case "template"
                ' A template exit needs a mask after the colon; without one the text passes
                ' unchanged.
                If toks.Length < 2 Then Return s
                Return ConvertTemplateInput(s, toks(1).Trim())


            Case Else
                ' The full spec, including any parameter, goes to guixt and also forms the cache
                ' key. FormatViaExitOutput builds the same key in the same cache, so a cached
                ' result is reused across both directions.
                Dim key As String = exitname & ChrW(31) & s ' ASCII US (unit separator) - very rare in normal text.
                Dim Converted As String = Nothing
                If GuiXTProcessCache.TryGetValue(key, Converted) Then
                    Return Converted
                Else
                    Converted = guixt.Process(exitname, s)
                    GuiXTProcessCache(key) = Converted
                    Return Converted
                End If

        End Select


    End Function

    ''' <summary>
    ''' Turns masked input back into bare digits. Input that fits the mask exactly, e.g. 012.345.678
    ''' for ###.###.###, yields the digits at # positions. Otherwise every digit is collected, and
    ''' blanks and the mask's literal characters are tolerated, so 12 345 678 gives 12345678. Any
    ''' other character returns the trimmed input.
    ''' </summary>
    Public Function ConvertTemplateInput(s As String, template As String) As String
        ' trim spaces

        s = s.Trim()
        template = template.Trim()

        If s = "" OrElse template = "" Then Return s

        Dim sb As New StringBuilder()
        ' Exact-shape input is read by position, so literal characters in the mask are never
        ' mistaken for digits.
        If MatchesMask(s, template) Then
            ' Der Input ist korrekt maskiert: Nur Ziffern an Template-Positionen entnehmen
            For i = 0 To template.Length - 1
                If template(i) = "#"c Then
                    sb.Append(s(i))
                End If
            Next
        Else
            ' Der Input ist NICHT maskiert: Alle Ziffern nacheinander entnehmen
            Dim allowedCharsInTemplate() As Char = template.Where(Function(c) c <> "#"c).ToArray()

            ' PRÜFUNG: Enthält das Template selbst Ziffern, ist die Entnahme nicht eindeutig
            If allowedCharsInTemplate.Any(AddressOf IsAsciiDigit) Then
                Return s ' Unsichere Prüfung -> keine Konvertierung
            End If

            For Each ch In s ' normale Entnahme
                If IsAsciiDigit(ch) Then
                    sb.Append(ch)
                ElseIf ch = " "c OrElse allowedCharsInTemplate.Contains(ch) Then
                    'NOP - Leerzeichen oder Template-Zeichen erlauben
                Else
                    Return s ' Unvereinbares Zeichen → Fallback
                End If
            Next
        End If

        ' Leading zeros are stripped, so 012.345.678 ends as 12345678. An all-zero or digit-free
        ' result becomes 0, e.g. 000.000.000 gives 0.
        Dim normalized = sb.ToString.TrimStart("0"c)
        If normalized = "" Then normalized = "0"

        Return normalized
    End Function

    ' Hilfsfunktionen
    Private Function MatchesMask(input As String, mask As String) As Boolean
        ' Exact-shape test: same length, an ASCII digit at every # and, at every other position,
        ' the same character as the mask.
        If input.Length <> mask.Length Then Return False
        For i = 0 To mask.Length - 1
            If mask(i) = "#"c Then
                If Not IsAsciiDigit(input(i)) Then Return False
            ElseIf input(i) <> mask(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function IsAsciiDigit(c As Char) As Boolean
        Return c >= "0"c AndAlso c <= "9"c
    End Function

    ''' <summary>
    ''' json returns the already-serialized text unchanged, and guid normalizes any parsable GUID.
    ''' Every other name not listed goes to guixt through the cache shared with FormatViaExitInput.
    ''' </summary>
    Public Function FormatViaExitOutput(s As String, exitname As String) As String
        If exitname = "none" OrElse String.IsNullOrEmpty(exitname) Then
            Return s ' no conversion
        End If

        ' The lowercase name before the first colon picks the converter, and the trimmed rest is
        ' its parameter, e.g. scale:1000:2 gives name scale and parameter 1000:2.
        Dim fname As String = exitname.Split({":"c}, 2)(0).Trim().ToLowerInvariant()
        Dim param As String = If(exitname.Split({":"c}, 2).Length > 1, exitname.Split({":"c}, 2)(1).Trim(), "")

        Select Case fname
            Case "alpha"
                Return ConvertAlphaOutput(s, param)
            Case "template"
                Return ConvertTemplateOutput(s, param)
            ' The parameter is the style. A date exit without one falls through to the user's date
            ' format in ConvertDateTimeOutput's Case Else.
            Case "date"
                Return ConvertDateTimeOutput(s, param)
            Case "round"
                Return ConvertRoundOutput(s, param)
            Case "scale"
                Return ConvertScaleOutput(s, param)
            Case "json"
                Return s
            Case "guid"
                Dim g As Guid
                If Guid.TryParse(s, g) Then
                    ' D is the hyphenated 8-4-4-4-12 form in lowercase hex, so braces or uppercase
                    ' letters are normalized.
                    Return g.ToString("D") ' Standard-GUID-Format
                End If
                Return s
            Case Else
                Dim key As String = exitname & ChrW(31) & s ' ASCII US (unit separator) - very rare in normal text.
                Dim Converted As String = Nothing
                If GuiXTProcessCache.TryGetValue(key, Converted) Then
                    Return Converted
                Else
                    Converted = guixt.Process(exitname, s)
                    GuiXTProcessCache(key) = Converted
                    Return Converted
                End If

        End Select

    End Function

    ''' <summary>
    ''' Konvertiert Alpha-Werte für die Ausgabe.
    ''' Nicht rein numerischer Input wird getrimmt unverändert zurückgegeben.
    ''' Rein numerischer Input:
    '''   Ohne Längenparameter → führende Nullen werden entfernt.
    '''   Mit Längenparameter → führende Nullen entfernen und auf die Länge mit Nullen auffüllen.
    '''   Ungültiger Längenparameter → getrimmter Input.
    ''' </summary>
    Public Function ConvertAlphaOutput(s As String, param As String) As String
        ' With input 000123: no parameter gives 123, parameter 8 gives 00000123, and parameter 2
        ' gives 123, because padding never truncates. An all-zero input normalizes to 0.
        If String.IsNullOrEmpty(s) Then Return s

        ' nicht rein numerischer Input wird unverändert zurück gegeben
        Dim candidate = s.Trim()
        If candidate.Length = 0 OrElse Not candidate.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
            Return candidate
        End If

        ' ab hier Datenbank-Ausgabe-Konvertierung
        Dim normalized = candidate.TrimStart("0"c)
        If normalized = "" Then normalized = "0"

        ' Falls kein Parameter vorhanden, nur normalisierte Version der Eingabe ausgeben
        Dim length As Integer
        If param = "" Then
            Return normalized
        End If

        If Not Integer.TryParse(param, length) Then
            Return candidate
        End If

        ' Falls Parameter vorhanden, Konvertierung durchführen
        If normalized.Length <= length Then
            Return normalized.PadLeft(length, "0"c)
        Else
            Return normalized
        End If
    End Function

    ''' <summary>
    ''' Füllt rein numerische Ausgabewerte in eine Maske ein (# = Ziffer).
    ''' Nicht numerische oder zu lange Eingaben werden getrimmt unverändert zurückgegeben.
    ''' </summary>
    ''' <param name="mask">Template z.B. "###.###.###"</param>
    Public Function ConvertTemplateOutput(s As String, mask As String) As String
        ' Leading zeros are removed before counting. So 0012345 in ###.### becomes five digits,
        ' padded to the six # positions and filled in from the left: 012.345.
        If String.IsNullOrEmpty(s) OrElse String.IsNullOrEmpty(mask) Then Return s

        Dim candidate As String = s.Trim().TrimStart("0"c)
        If candidate = "" Then candidate = "0"

        ' Nur rein numerischen Input verarbeiten
        If Not candidate.All(AddressOf Char.IsDigit) Then
            Return s.Trim()
        End If

        ' The length limit counts significant digits only, so 0001234567 is still too long for six
        ' positions and comes back trimmed.
        Dim digitCount As Integer = mask.Count(Function(c) c = "#"c)

        ' Falls Eingabe länger als digitCount zeichen komplett rausgeben!
        If candidate.Length > digitCount Then

            Return s.Trim()
        End If

        ' Eingabe auf die richtige Anzahl von Ziffern auffüllen
        Dim padded As String = candidate.PadLeft(digitCount, "0"c)

        ' Template mit Eingabeziffern auffüllen
        Dim digitIndex As Integer = 0
        Dim sb As New StringBuilder()

        For Each ch In mask
            If ch = "#"c Then
                sb.Append(padded(digitIndex))
                digitIndex += 1
            Else
                sb.Append(ch)
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Formatiert Datum/Zeit-Strings gemäß Benutzerformat.
    ''' </summary>
    ''' <param name="s">Datum/Zeit als String</param>
    ''' <param name="style">
    '''       "date" bzw. unbekannte Werte: Datumsformat des Benutzers,
    '''       "verbose": "d. MMMM yyyy" (ausgeschrieben),
    '''       "time" / "timeshort": Zeitformat des Benutzers (lang/kurz),
    '''       "datetime" / "datetimeshort": Datum und Zeit im Benutzerformat.
    ''' </param>
    ''' <returns>formatierter String oder "", wenn s nicht als Datum lesbar ist</returns>
    Public Function ConvertDateTimeOutput(s As String, style As String) As String
        ' Nothing or empty input is returned as given. Date styles format with the invariant
        ' culture, verbose uses the current culture's month names, and the time and datetime
        ' styles go through FormatWithTime with timeFormatInfo.
        If String.IsNullOrEmpty(s) Then Return s

        Dim d As DateTime
        If Not TryParseDateTime(s, d) Then Return ""

        Select Case style.ToLowerInvariant()
            Case "date"
                Return d.ToString(dateFormatOutput, CultureInfo.InvariantCulture)
            Case "verbose"
                Return d.ToString("d. MMMM yyyy", CultureInfo.CurrentCulture)
            Case "time"
                Return FormatWithTime(d, timeFormatOutput)
            Case "timeshort"
                Return FormatWithTime(d, timeShortFormatOutput)
            Case "datetime"
                Return FormatWithTime(d, dateFormatOutput & " " & timeFormatOutput)
            Case "datetimeshort"
                Return FormatWithTime(d, dateFormatOutput & " " & timeShortFormatOutput)
            Case Else
                Return d.ToString(dateFormatOutput, CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' With timeHoursFrom0 set, hours 0 and 12 print 00 for a 12-hour hh: at 12:30, hh:mm gives
    ''' 00:30 instead of 12:30. Only the lowercase pair hh is replaced, so the 24-hour HH is
    ''' untouched. timeFormatInfo supplies the AM/PM designators and the time separator.
    ''' </summary>
    Public Function FormatWithTime(dt As DateTime, fmt As String) As String
        If timeHoursFrom0 AndAlso dt.Hour Mod 12 = 0 Then
            fmt = fmt.Replace("hh", "'00'")
        End If
        Return dt.ToString(fmt, timeFormatInfo)
    End Function

    ''' <summary>
    ''' Tries each reader in a fixed order and stops at the first success: the exact user output
    ''' format, the v2 /Date(ms±hhmm)/ form, an ISO 8601 duration under one day, the parseFormats
    ''' list, then any text containing T. A value that matches the user format is never
    ''' reinterpreted by the later formats. On failure, result is DateTime.MinValue.
    ''' </summary>
    Public Function TryParseDateTime(s As String, ByRef result As DateTime) As Boolean

        ' defensive check
        result = DateTime.MinValue
        If s Is Nothing Then Return False
        s = s.Trim()
        If s.Length = 0 Then Return False

        ' First try to parse as user format
        If Not String.IsNullOrEmpty(dateFormatOutput) Then
            ' dateFormatOutput is the format tried here, also when input values are read through
            ' ConvertUserDateTimeToOData.
            If DateTime.TryParseExact(
                         s,
                         dateFormatOutput,
                         CultureInfo.InvariantCulture,
                         DateTimeStyles.None,
                         result) Then
                Return True
            End If
        End If


        ' 1) Parse MS-Date syntax
        Dim m = msDateRegex.Match(s)
        ' A /Date value whose milliseconds fall outside DateTime's range returns False at once;
        ' the later readers aren't tried.
        If m.Success Then
            Try
                ' 1a) ms-Ticks holen und auf die Epoche addieren (unspezifisch)
                Dim ms = Long.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
                ' Milliseconds are added to an Unspecified epoch; the Kind is decided below.
                result = unixEpoch.AddMilliseconds(ms)

                ' 1b) falls Offset (±hhmm) vorhanden, in Minuten umrechnen und addieren
                If m.Groups(2).Success Then
                    Dim offRaw = Integer.Parse(m.Groups(2).Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture)
                    ' Offset z.B. "+0100" = +60 Minuten
                    Dim offMin = (offRaw \ 100) * 60 + (offRaw Mod 100)
                    ' Integer division and Mod keep the sign, so -0130 gives offRaw -130 and
                    ' (-1)*60 + (-30) = -90 minutes. With an offset, the result is the wall-clock
                    ' time at that offset, and its Kind stays Unspecified.
                    result = result.AddMinutes(offMin)
                Else
                    ' Without an offset the value is the UTC instant itself.
                    result = DateTime.SpecifyKind(result, DateTimeKind.Utc)
                End If

                Return True

            Catch ex As ArgumentOutOfRangeException
                ' Range from -62135596800000 .. 253402300799999 range of date time
                result = DateTime.MinValue
                Return False
            End Try
        End If


        ' try OData 4.0 Duration format (PT#H#M#S, but also as local "24 hour time") before the list of formats
        If s.StartsWith("P", StringComparison.OrdinalIgnoreCase) Then
            Try
                ' XmlConvert reads ISO 8601 durations such as PT9H30M. Only values from zero up to
                ' just under one day are used, as a time on today's date; longer durations and
                ' non-duration text fall through to the format list.
                Dim ts = XmlConvert.ToTimeSpan(s)
                If ts >= TimeSpan.Zero AndAlso ts < TimeSpan.FromDays(1) Then
                    ' rein zeitlicher Wert, keine lokale Anpassung
                    result = DateTime.Today.Add(ts)
                    Return True
                End If
            Catch ex As FormatException
                ' kein ISO-8601-Duration-Format, tue nichts
            End Try
        End If
        ' Try parse array of formats
        If DateTime.TryParseExact(s, parseFormats, CultureInfo.InvariantCulture,
                                  DateTimeStyles.AllowWhiteSpaces, result) Then
            ' AllowWhiteSpaces lets extra blanks before, inside and after the text through.
            Return True
        End If

        ' OData 4.0 ISO zeit-pattern parsing - if T is contained...
        If s.Contains("T") AndAlso DateTime.TryParse(s,
                         CultureInfo.InvariantCulture,
                         System.Globalization.DateTimeStyles.RoundtripKind,
                         result) Then
            ' Text containing an uppercase T is parsed keeping its Kind: Z gives Utc, an explicit
            ' offset gives a Local value, and no zone gives Unspecified.
            Return True

        End If

        result = DateTime.MinValue
        Return False
    End Function
    ''' <summary>
    ''' Rundet Dezimalzahlen und gibt sie im Ausgabeformat des Benutzers zurück.
    ''' Defaultparameter: 0 Nachkommastellen
    ''' </summary>
    ''' <param name="s">der zu rundende Wert</param>
    ''' <param name="param">Parameter als string z.B. "2"</param>
    ''' <returns>gerundeter, formatierter oder unveränderter String</returns>
    Public Function ConvertRoundOutput(s As String, param As String) As String
        ' Input is read with invariant rules and NumberStyles.Any, so it must use . as the decimal
        ' point; unreadable input, or a non-integer parameter, returns the text unchanged.
        If String.IsNullOrEmpty(s) Then Return s

        Dim val As Decimal
        If Not Decimal.TryParse(s.Trim(),
                            NumberStyles.Any,
                            CultureInfo.InvariantCulture,
                            val) Then
            Return s
        End If

        Dim digits As Integer = 0
        If param <> "" AndAlso Not Integer.TryParse(param, digits) Then
            Return s ' bad parameter, do not convert
        End If

        Dim nfi As New NumberFormatInfo()
        nfi.NumberGroupSeparator = groupSeparatorOutput
        nfi.NumberDecimalSeparator = decimalSeparatorOutput

        ' Midpoints round away from zero, so 2.5 gives 3. With parameter 2, 1234.567 gives
        ' 1,234.57 with the default separators, always with exactly that many decimals.
        Dim rounded As Decimal = Math.Round(val, digits, MidpointRounding.AwayFromZero)

        If digits = 0 Then
            Return rounded.ToString("#,##0", nfi)
        Else
            Return rounded.ToString("#,##0." & New String("0"c, digits), nfi)
        End If
    End Function
    ''' <summary>
    ''' Teilt Dezimalzahlen durch einen Divisor und gibt sie im Ausgabeformat des Benutzers zurück.
    ''' Es kann angegeben werden, wieviele Nachkommaziffern angezeigt werden.
    ''' </summary>
    ''' <param name="s">der zu skalierende Wert</param>
    ''' <param name="param">Divisor und optional Anzahl der Nachkommastellen: divisor[:Stellen]. Beispiel: "1000:2"</param>
    ''' <returns>formatierter oder unveränderter String, kann Gruppentrennzeichen enthalten</returns>
    Public Function ConvertScaleOutput(s As String, param As String) As String
        ' An empty, unreadable or zero divisor, or a non-integer digits part, returns the text
        ' unchanged, so a scale exit with no parameter never converts.
        If String.IsNullOrEmpty(s) Then Return s

        Dim val As Decimal
        If Not Decimal.TryParse(s.Trim(),
                            NumberStyles.Any,
                            CultureInfo.InvariantCulture,
                            val) Then
            Return s
        End If

        ' The first part is the divisor and the optional second part the number of decimals; any
        ' further parts are ignored.
        Dim parts = param.Split(":"c)
        Dim divisor As Decimal
        If parts.Length < 1 OrElse
       Not Decimal.TryParse(parts(0),
                            NumberStyles.Any,
                            CultureInfo.InvariantCulture,
                            divisor) OrElse
       divisor = 0 Then
            Return s
        End If

        Dim digits As Integer = 0
        If parts.Length > 1 AndAlso Not Integer.TryParse(parts(1), digits) Then
            Return s
        End If

        Dim nfi As New NumberFormatInfo()
        nfi.NumberGroupSeparator = groupSeparatorOutput
        nfi.NumberDecimalSeparator = decimalSeparatorOutput

        ' 1234567 with 1000:2 gives 1234.567, rounded half away from zero to 1234.57 and printed
        ' as 1,234.57 with the default separators.
        Dim scaled As Decimal = Math.Round(val / divisor, digits, MidpointRounding.AwayFromZero)

        If digits = 0 Then
            Return scaled.ToString("#,##0", nfi)
        Else
            Return scaled.ToString("#,##0." & New String("0"c, digits), nfi)
        End If
    End Function

    Public Function ConvertBooleanOutput(s As String) As String
        ' Checkbox-Konvertierung: true → "X", false oder leer → ""
        s = s.Trim.ToLowerInvariant()
        ' Matches true, x or 1 in any case. Every other text, including false and blank, maps to
        ' the empty string.
        If s = "true" Or s = "x" Or s = "1" Then
            Return "X"
        Else
            Return ""
        End If
    End Function


End Class
