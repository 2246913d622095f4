' Provides helpers for building OData requests: a content comparer for string-keyed dictionaries,
' an encrypted file cache keyed by URL, an exception type, small data holders, and a $filter
' rewriter. CacheManager maps each URL to a hash-named file under one directory. It encrypts
' content with ProtectedData on write, and on read it returns Nothing for a missing file or for
' content that cannot be read or decrypted. ODataDateConverter.ConvertFilterToV2V4 is the only
' public entry of the rewriter and chains the private passes in a fixed order. Each pass skips
' quoted string literals while scanning. An invalid literal value aborts the conversion with
' ODataException.
Imports System.Text

''' <summary>
''' Compares dictionaries by content rather than by reference, so equal contents count as the same
''' key in hash-based collections.
''' </summary>
Public Class DictionaryComparer
    Implements IEqualityComparer(Of Dictionary(Of String, Object))

    Public Overloads Function Equals(x As Dictionary(Of String, Object), y As Dictionary(Of String, Object)) As Boolean Implements IEqualityComparer(Of Dictionary(Of String, Object)).Equals
        ' Equal counts plus every key of x being present in y with an Object.Equals value leave no
        ' room for extra keys in y, so both hold the same key set; insertion order is ignored.
        Return x.Count = y.Count AndAlso x.All(Function(kv) y.ContainsKey(kv.Key) AndAlso Object.Equals(kv.Value, y(kv.Key)))
    End Function

    Public Overloads Function GetHashCode(obj As Dictionary(Of String, Object)) As Integer Implements IEqualityComparer(Of Dictionary(Of String, Object)).GetHashCode
        ' Keys are sorted before joining, so insertion order cannot change the hash: {b=2, a=1}
        ' and {a=1, b=2} both hash the text "a=1|b=2". A Nothing value contributes "key=" with an
        ' empty right side.
        Return String.Join("|", obj.OrderBy(Function(kv) kv.Key).Select(Function(kv) $"{kv.Key}={kv.Value?.ToString()}")).GetHashCode()
    End Function
End Class

''' <summary>
''' Stores URL content as encrypted files named by a hash of the URL inside one directory; the
''' in-memory dictionary is filled only by LoadIndex.
''' </summary>
Public Class CacheManager
    Private cache As Dictionary(Of String, String)
    Private cacheDir As String
    Public Sub New(cacheDir As String)
        Me.cacheDir = cacheDir
        cache = New Dictionary(Of String, String)
        ' Creating the directory up front lets SetUrlContent write files without checking for it;
        ' an existing directory is reused.
        If Not IO.Directory.Exists(cacheDir) Then
            IO.Directory.CreateDirectory(cacheDir)
        End If
    End Sub

    Public Function Encrypt(plainText As String) As String
        Try
            Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
            ' The cache directory path doubles as the entropy, so data written under one path
            ' string decrypts only when the same path string is supplied again.
            Dim entropy As Byte() = Encoding.UTF8.GetBytes(cacheDir)

            ' LocalMachine scope ties the ciphertext to this computer rather than to one user;
            ' data copied from another machine fails to unprotect, which Decrypt turns into
            ' Nothing.
            Dim encryptedBytes As Byte() = Security.Cryptography.ProtectedData.Protect(plainBytes, entropy, Security.Cryptography.DataProtectionScope.LocalMachine)
            Return Convert.ToBase64String(encryptedBytes)
        Catch ex As Exception
            ' Any failure here is rethrown as ODataException carrying only the inner message text.
            Throw New ODataException("Error in cache encryption: " & ex.Message)
        End Try
    End Function

    Public Function Decrypt(encryptedText As String) As String
        Try
            ' Bad Base64, a different cacheDir string or data protected on another machine all
            ' throw here or in Unprotect and fall into the Catch below.
            Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedText)
            Dim entropy As Byte() = Encoding.UTF8.GetBytes(cacheDir)
            Dim decryptedBytes As Byte() = Security.Cryptography.ProtectedData.Unprotect(encryptedBytes, entropy, Security.Cryptography.DataProtectionScope.LocalMachine)
            Return Encoding.UTF8.GetString(decryptedBytes)
        Catch
            ' При ошибке расшифровки (например, другой компьютер), возвращать null
            ' Файл при записи заново перезапишется.
            Return Nothing
        End Try
    End Function

    ' Формирование имени файла по SHA256-хешу URL
    Public Function GetCacheFileName(url As String) As String
        ' Using disposes the hash object even though Return leaves from inside the block.
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim hashBytes As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(url))
            ' BitConverter yields "AB-CD-..." text, so the dashes are removed and the result
            ' lowercased, giving 64 hex characters; the file name is fixed-length for any URL, and
            ' byte-identical URLs always map to the same file.
            Dim hash As String = BitConverter.ToString(hashBytes).Replace("-", "").ToLower()
            Return IO.Path.Combine(Me.cacheDir, hash & ".cache")
        End Using
    End Function

    Public Function GetUrlContent(url As String) As String
        ' Nothing comes back in three cases: no file, a file that cannot be read, or content
        ' Decrypt rejects; the caller cannot tell them apart.
        Dim filePath As String = GetCacheFileName(url)
        If IO.File.Exists(filePath) Then
            Try
                Dim base64Data As String = IO.File.ReadAllText(filePath)
                Return Decrypt(base64Data) ' Преобразуем в UTF-8 строку
            Catch
                ' При ошибке чтения файла возвращаем пустой результат
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    Public Sub SetUrlContent(url As String, value As String)
        Dim filePath As String = GetCacheFileName(url)
        Try
            ' If Encrypt throws, nothing is written; WriteAllText replaces any earlier entry for
            ' the same URL, and its errors are swallowed as well.
            Dim encryptedBase64 As String = Encrypt(value)
            System.IO.File.WriteAllText(filePath, encryptedBase64)
        Catch ex As Exception
            ' При ошибке шифрования/записи, не сохраняем
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the dictionary so its keys are the full paths of the *.cache files currently in the
    ''' directory, each with an empty value.
    ''' </summary>
    Public Sub LoadIndex()
        ' Очищаем текущий индекс
        Try
            ' Проверяем, существует ли папка
            If Not IO.Directory.Exists(Me.cacheDir) Then
                ' Exit Try jumps past the listing, leaving the existing entries untouched when the
                ' directory is gone.
                Exit Try
            End If

            Dim files As String() = IO.Directory.GetFiles(Me.cacheDir, "*.cache")
            ' Clear runs only after GetFiles succeeded, so a failed listing keeps the previous
            ' index instead of leaving it empty.
            cache.Clear()
            For Each filePath In files
                cache(filePath) = "" ' Значение неважно, индекс ускоряет работу. Ключом явл. путь к файлу
            Next
        Catch
            ' При любой ошибке индекс остаётся прежним
        End Try
    End Sub


End Class

''' <summary>
''' Raised by the cache and by the filter rewriter; PropertyName is set only by the two-argument
''' constructor and stays Nothing otherwise.
''' </summary>
Public Class ODataException
    Inherits Exception
    Public ReadOnly Property PropertyName As String
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(message As String, propertyName As String)
        MyBase.New(message)
        Me.PropertyName = propertyName
    End Sub
End Class

''' <summary>
''' Plain name/value pair with no behaviour of its own.
''' </summary>
Public Class HeaderVariable
    Public Property name As String
    Public Property value As String
End Class

''' <summary>
''' Holds one message record; type derives a one-letter code from severity.
''' </summary>
Public Class SapMessageInfo
    Public Property code As String
    Public Property message As String
    Public Property severity As String
    Public Property target As String
    Public ReadOnly Property type As String
        Get
            ' A Nothing severity is treated as empty and matching ignores case, so "Warning" gives
            ' "W", "ERROR" gives "E", and Nothing or any unlisted text gives "".
            Select Case (If(severity, "")).ToLowerInvariant()
                Case "success" : Return "S"
                Case "error" : Return "E"
                Case "warning" : Return "W"
                Case "info" : Return "I"
                Case Else : Return ""
            End Select
        End Get
    End Property
End Class

''' <summary>
''' All rewriting is reached through ConvertFilterToV2V4; the shared regexes and format arrays are
''' read-only and built once, and every other value lives in locals of each call.
''' </summary>
Public Class ODataDateConverter
    ' --- $filter — IN -> OR (только для v2) ---
    ' Regex для нахождения операторов IN на верхнем уровне фильтра. Operand может быть как
    ' simple property name ("sno"), так и property с вызовом функции вида tolower(sno).
    ' В regex - (?:\([^()]*\))? допускает один уровень скобок после operand (без вложенных).
    Private Shared ReadOnly InOperatorRegex As New Text.RegularExpressions.Regex(
        "(?<![A-Za-z0-9_])(?<operand>[A-Za-z_][A-Za-z0-9_\.\/]*(?:\([^()]*\))?)\s+in\s*\(",
        Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>Допустимые форматы даты в dateliteral(...).</summary>
    Private Shared ReadOnly FilterDateFormats() As String = {"yyyyMMdd",
        "yyyy-MM-dd", "yyyy/MM/dd", "yyyy.MM.dd", "d.M.yyyy", "M/d/yyyy", "M-d-yyyy"}

    ''' <summary>
    ''' V4-литерал даты: dateliteral('...') -> yyyy-MM-dd; для V2 в обёртке datetime'yyyy-MM-ddT00:00:00'.
    ''' </summary>
    Private Shared ReadOnly DateLiteralRegex As New Text.RegularExpressions.Regex(
        "(?<![\w])dateliteral\(\s*(?<q>'?)(?<val>[^)']*)\k<q>\s*\)",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>V4-литерал десятичного числа: decimalliteral('X') -> X с учётом сепараторов.</summary>
    Private Shared ReadOnly DecimalLiteralRegex As New Text.RegularExpressions.Regex(
        "(?<![\w])decimalliteral\(\s*(?<q>'?)(?<num>[^)']*)\k<q>\s*\)",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>V4-литерал GUID: guidliteral('X') -> GUID; для V2 в обёртке guid'X'.</summary>
    Private Shared ReadOnly GuidLiteralRegex As New Text.RegularExpressions.Regex(
        "(?<![\w])guidliteral\(\s*(?<q>'?)(?<val>[^)']*)\k<q>\s*\)",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>V4-литерал времени: timeliteral('HHmmss') -> HH:mm:ss; для V2 в обёртке time'PT{H}H{M}M{S}S'.</summary>
    Private Shared ReadOnly FilterTimeFormats() As String = {"HHmmss",
        "H:mm", "H:mm:ss", "H:mm:ss.FFFFFFF", "h:mm tt", "h:mm:ss tt"}

    ''' <summary>
    ''' In each literal regex the lookbehind rejects a preceding word character, so
    ''' mytimeliteral(...) is not matched. The q group takes an optional opening quote and
    ''' \k&lt;q&gt; demands the same at the end, so both timeliteral('x') and timeliteral(x) match,
    ''' while a value containing ')' or a quote never matches.
    ''' </summary>
    Private Shared ReadOnly TimeLiteralRegex As New Text.RegularExpressions.Regex(
        "(?<![\w])timeliteral\(\s*(?<q>'?)(?<val>[^)']*)\k<q>\s*\)",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' Универсальный конвертер $filter: V2<-V4.
    ''' </summary>
    ''' <param name="filter">исходный $filter целиком (уже сформированный запрос, ещё не URL-кодированный).</param>
    ''' <param name="isV2">true — генерируем запрос к V2; false — V4.</param>
    Public Shared Function ConvertFilterToV2V4(filter As String, isV2 As Boolean, options As String, groupSeparator As String, decimalSeparator As String) As String
        ' Nothing or an empty filter is returned as is.
        If String.IsNullOrEmpty(filter) Then Return filter
        ' When odata.check_option reports -keepfilterformat in options, every pass below is
        ' bypassed.
        If odata.check_option(options, "-keepfilterformat") Then Return filter ' Опция -keepfilterformat: фильтр передаётся без конвертации
        Dim result As String = filter
        ' Only V2 targets get IN and contains rewritten; for V4 both stay as written.
        If isV2 Then
            result = ConvertInToOr(result)
            result = ConvertContainsToSubstringof(result) ' после IN->OR (важно: внутренний IN уже развёрнут)
        End If
        ' The four literal passes run for both versions and differ only in the V2 wrappers they
        ' add; each pass returns its input untouched when its function name does not occur.
        result = ConvertDateLiterals(result, isV2)
        result = ConvertTimeLiterals(result, isV2)
        result = ConvertDecimalLiterals(result, isV2, groupSeparator, decimalSeparator)
        result = ConvertGuidLiterals(result, isV2)
        Return result
    End Function

    ''' <summary>
    ''' "contains(FIRST, SECOND)" -> "substringof(SECOND,FIRST) eq true".
    ''' Преобразование применяется ко всему строковому фильтру <paramref name="filter"/>,
    ''' вложенные contains() в аргументах также преобразуются.
    ''' Аргумент вида tolower('литерал') заменяется на литерал в нижнем регистре
    ''' (contains(tolower(LEN_TEXT),tolower('IMP')) -> substringof('imp',tolower(LEN_TEXT)) eq true).
    ''' contains( внутри строкового литерала ('...contains(...)...') пропускается —
    ''' это данные, а не функция.
    ''' </summary>
    Private Shared Function ConvertContainsToSubstringof(filter As String) As String
        ' Copies the filter character by character and replaces each two-argument contains call
        ' with swapped arguments: contains(Name,'abc') becomes substringof('abc',Name) eq true.
        Dim sb As New Text.StringBuilder()
        Dim lenF As Integer = filter.Length
        Dim i As Integer = 0
        While i < lenF
            Dim c As Char = filter(i)
            If c = "'"c Then
                ' Строковый литерал '...' — пропускаем целиком (данные, contains внутри не трогаем).
                Dim litEnd As Integer = SkipStringLiteral(filter, i)
                sb.Append(filter, i, litEnd - i)
                i = litEnd
                Continue While
            End If
            ' IsKeywordAt checks only the character before the word; requiring "(" after optional
            ' blanks also rules out longer words such as containsX.
            If IsKeywordAt(filter, i, "contains") Then
                Dim j As Integer = i + "contains".Length
                While j < lenF AndAlso Char.IsWhiteSpace(filter(j)) : j += 1 : End While
                If j < lenF AndAlso filter(j) = "("c Then
                    Dim args As List(Of String) = Nothing
                    Dim closePos As Integer = Nothing
                    ' When the brackets never close or the call has other than two top-level
                    ' arguments, nothing is replaced: only the current character is copied and
                    ' scanning resumes at the next one, so contains calls nested inside are still
                    ' converted.
                    If TryParseArguments(filter, j, args, closePos) AndAlso args.Count = 2 Then
                        ' Рекурсивно приводим вложенные contains() в каждом аргументе.
                        Dim firstArg As String = SimplifyToLowerLiteral(ConvertContainsToSubstringof(args(0).Trim()))
                        Dim secondArg As String = SimplifyToLowerLiteral(ConvertContainsToSubstringof(args(1).Trim()))
                        sb.Append("substringof(").Append(secondArg).Append(",").Append(firstArg).Append(") eq true")
                        ' Scanning resumes after the closing bracket, so the consumed arguments
                        ' are not copied a second time.
                        i = closePos + 1
                        Continue While
                    End If
                End If
            End If
            sb.Append(c)
            i += 1
        End While
        Return sb.ToString()
    End Function

    ''' <summary>Пропускает строковый литерал, начиная с открывающей кавычки (') в позиции start; поддерживает '' как экранированную кавычку. Возвращает индекс следующего за закрывающей кавычкой символа. </summary>
    Private Shared Function SkipStringLiteral(s As String, start As Integer) As Integer
        ' For "'it''s' eq x" with start 0, the doubled quote at positions 3 and 4 is stepped over
        ' and 7 is returned, the index just past the closing quote.
        Dim i As Integer = start + 1
        While i < s.Length
            If s(i) = "'"c Then
                If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                    i += 2 : Continue While
                End If
                Return i + 1
            End If
            i += 1
        End While
        ' An unterminated literal consumes the rest of the string.
        Return s.Length
    End Function

    ''' <summary> True, если в позиции pos строка s содержит ключевое слово keyword (регистронезависимо),
    ''' причём не как часть более длинного token: предыдущий символ — не буква/цифра/подчёркивание/слэш.</summary>
    Private Shared Function IsKeywordAt(s As String, pos As Integer, keyword As String) As Boolean
        ' The length check comes first, so the ranged Compare never reads past the end of s.
        If pos + keyword.Length > s.Length Then Return False
        If String.Compare(s, pos, keyword, 0, keyword.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then
            Return False
        End If
        If pos > 0 Then
            Dim prev As Char = s(pos - 1)
            ' The slash is included so a path segment such as Nav/contains is not treated as a
            ' function call.
            If Char.IsLetterOrDigit(prev) OrElse prev = "_"c OrElse prev = "/"c Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>Разбирает s[openPos] = "("; собирает аргументы верхнего уровня (с пропуском литералов '...').
    ''' Возвращает true при успехе; args — список аргументов; closePos — индекс закрывающей скобки. </summary>
    Private Shared Function TryParseArguments(s As String, openPos As Integer, ByRef args As List(Of String), ByRef closePos As Integer) As Boolean
        ' args is replaced even when parsing fails, so callers must test the return value before
        ' using args or closePos.
        args = New List(Of String)()
        Dim depth As Integer = 0
        Dim argStart As Integer = openPos + 1
        Dim i As Integer = argStart
        While i < s.Length
            Dim c As Char = s(i)
            ' Literals are skipped before bracket counting, so a ')' or ',' inside quotes neither
            ' closes the call nor splits an argument.
            If c = "'"c Then
                i = SkipStringLiteral(s, i)
                Continue While
            End If
            If c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                If depth = 0 Then
                    ' For "f(a,(b,c))" with openPos 1, the arguments are "a" and "(b,c)" and
                    ' closePos is 9; arguments are not trimmed here.
                    args.Add(s.Substring(argStart, i - argStart))
                    closePos = i
                    Return True
                End If
                depth -= 1
            ElseIf c = ","c AndAlso depth = 0 Then
                args.Add(s.Substring(argStart, i - argStart))
                argStart = i + 1
            End If
            i += 1
        End While
        ' Reaching the end without a closing bracket at depth zero reports failure.
        Return False
    End Function

    ''' <summary> Если аргумент — tolower('строковый литерал'), заменяет на lowercased-литерал ('imp' вместо tolower('IMP')).
    ''' Другие аргументы (tolower(LEN_TEXT), цифры, строки без функции) возвращаются как есть.</summary>
    Private Shared Function SimplifyToLowerLiteral(arg As String) As String
        ' The anchors demand that the whole argument be one tolower call around one literal, so
        ' tolower('A') eq x is left alone; doubled quotes are allowed inside the literal, and
        ' invariant lowercasing applies to the text together with its quotes.
        Dim m As Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(
            arg, "^tolower\(\s*('(?:[^']|'')*')\s*\)$", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If m.Success Then
            Return m.Groups(1).Value.ToLowerInvariant()
        End If
        Return arg
    End Function

    ''' <summary>
    ''' Преобразование IN ( ... ) -> (EXPR eq v1 or EXPR eq v2 ...).
    ''' Заменяет каждый top-level оператор <c>OPND IN (LIST)</c> на <c>(OPND eq v1 or OPND eq v2 ...)</c>.
    ''' Skip: значения в кавычках '...'.
    ''' </summary>
    Private Shared Function ConvertInToOr(filter As String) As String
        ' Empty input is returned unchanged. The probe below and the regex are case-sensitive, so
        ' only lower-case "in" is expanded.
        If String.IsNullOrEmpty(filter) Then Return filter
        ' Быстрый выход: если в строке нет " in", то нечего обрабатывать
        If filter.IndexOf(" in", StringComparison.Ordinal) < 0 Then Return filter

        Dim quotedSpans = GetQuotedSpans(filter)
        Dim sb As New System.Text.StringBuilder()
        Dim lastEnd As Integer = 0
        ' Matches are found on the original string and the output is rebuilt from the gaps after
        ' lastEnd: "sno in ('A','B') and x eq 1" becomes "(sno eq 'A' or sno eq 'B') and x eq 1".
        For Each m As Text.RegularExpressions.Match In InOperatorRegex.Matches(filter)
            ' Skip если match (или его скобка-открывашка) внутри quoted span
            If m.Index < lastEnd OrElse IsInsideAnySpan(quotedSpans, m.Index) Then Continue For
            ' Позиция открывающей скобки IN
            Dim openParenIdx As Integer = m.Index + m.Length - 1
            ' Парный закрывающий paren
            Dim closeParenIdx As Integer = FindMatchingParen(filter, openParenIdx)
            ' A skipped match leaves its text in place, to be copied with the next gap.
            If closeParenIdx < 0 Then Continue For   ' unbalanced - skip
            Dim operand As String = m.Groups("operand").Value
            Dim listText As String = filter.Substring(openParenIdx + 1, closeParenIdx - openParenIdx - 1)
            ' Split-OR только на top-level запятых (внутри скобок/quotes запятая не разделитель)
            Dim items = SplitTopLevel(listText)
            ' Собираем условия
            Dim parts As New List(Of String)
            For Each it In items
                Dim v As String = it.Trim()
                ' Blank items, for example from a trailing comma, are dropped.
                If v.Length = 0 Then Continue For
                parts.Add(operand & " eq " & v)
            Next
            sb.Append(filter.Substring(lastEnd, m.Index - lastEnd))
            ' "x in ()" gives SplitTopLevel one empty item, so parts stays empty and the false
            ' condition is emitted.
            If parts.Count > 0 Then
                sb.Append("(").Append(String.Join(" or ", parts)).Append(")")
            Else
                sb.Append("(1 eq 0)")    ' пустой список -> условие всегда ложно
            End If
            ' The next gap starts after the list's closing bracket, so the original list text is
            ' not copied again.
            lastEnd = closeParenIdx + 1
        Next
        sb.Append(filter.Substring(lastEnd))
        Return sb.ToString()
    End Function

    ''' <summary>Возвращает позиции строковых литералов '...' (начало и конец включительно); '' внутри литерала — экранированная кавычка.</summary>
    Private Shared Function GetQuotedSpans(s As String) As List(Of Tuple(Of Integer, Integer))
        ' For "a eq 'x''y'" one span (5,10) is produced; the doubled quote does not end the
        ' literal, and an unterminated literal spans to the last index.
        Dim spans As New List(Of Tuple(Of Integer, Integer))()
        Dim i As Integer = 0
        Dim length As Integer = s.Length
        While i < length
            If s(i) = "'"c Then
                Dim start As Integer = i
                i += 1
                While i < length
                    If s(i) = "'"c Then
                        If i + 1 < length AndAlso s(i + 1) = "'"c Then
                            i += 2 : Continue While
                        End If
                        i += 1
                        Exit While
                    End If
                    i += 1
                End While
                spans.Add(Tuple.Create(start, i - 1))
            Else
                i += 1
            End If
        End While
        Return spans
    End Function

    ''' <summary>True, если позиция index попадает в один из литералов '...'.</summary>
    Private Shared Function IsInsideAnySpan(spans As List(Of Tuple(Of Integer, Integer)), index As Integer) As Boolean
        ' Linear scan over all spans; the literal passes call it once per regex match.
        For Each span In spans
            If index >= span.Item1 AndAlso index <= span.Item2 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Индекс парной закрывающей скобки для скобки в позиции openIndex (литералы '...' пропускаются); -1, если не найдена.</summary>
    Private Shared Function FindMatchingParen(s As String, openIndex As Integer) As Integer
        ' The scan starts on the opening bracket itself, which lifts depth to 1, so the first ')'
        ' that brings depth back to 0 is its partner; quoted text is skipped with the same
        ' doubled-quote rule as SkipStringLiteral.
        Dim depth As Integer = 0
        Dim i As Integer = openIndex
        Dim length As Integer = s.Length
        While i < length
            Dim c As Char = s(i)
            If c = "'"c Then
                i += 1
                While i < length
                    If s(i) = "'"c Then
                        If i + 1 < length AndAlso s(i + 1) = "'"c Then
                            i += 2 : Continue While
                        End If
                        i += 1
                        Exit While
                    End If
                    i += 1
                End While
            ElseIf c = "("c Then
                depth += 1
                i += 1
            ElseIf c = ")"c Then
                depth -= 1
                If depth = 0 Then
                    Return i
                End If
                i += 1
            Else
                i += 1
            End If
        End While
        ' Reached only when the brackets never balance.
        Return -1
    End Function

    ''' <summary>Разбивает строку по запятым верхнего уровня (запятые внутри скобок и литералов '...' не разделяют).</summary>
    Private Shared Function SplitTopLevel(s As String) As List(Of String)
        ' At least one item is always returned because the tail after the last top-level comma is
        ' added unconditionally: "" gives one empty item, and "'a,b',(1,2)" gives "'a,b'" and
        ' "(1,2)". Items keep their surrounding blanks.
        Dim items As New List(Of String)()
        Dim depth As Integer = 0
        Dim itemStart As Integer = 0
        Dim i As Integer = 0
        Dim length As Integer = s.Length
        While i < length
            Dim c As Char = s(i)
            If c = "'"c Then
                i += 1
                While i < length
                    If s(i) = "'"c Then
                        If i + 1 < length AndAlso s(i + 1) = "'"c Then
                            i += 2 : Continue While
                        End If
                        i += 1
                        Exit While
                    End If
                    i += 1
                End While
            ElseIf c = "("c Then
                depth += 1
                i += 1
            ElseIf c = ")"c Then
                depth -= 1
                i += 1
            ElseIf c = ","c AndAlso depth = 0 Then
                items.Add(s.Substring(itemStart, i - itemStart))
                i += 1
                itemStart = i
            Else
                i += 1
            End If
        End While
        items.Add(s.Substring(itemStart))
        Return items
    End Function

    '''<summary>Парсер аргументов V4-литерала '...'</summary>
    Private Shared Function ConvertDateLiterals(filter As String, isV2 As Boolean) As String
        ' A cheap case-insensitive probe avoids the regex pass; quoted spans are computed once
        ' because Replace reports match positions in the original string.
        If filter.IndexOf("dateliteral(", StringComparison.OrdinalIgnoreCase) < 0 Then Return filter
        Dim quotedSpans = GetQuotedSpans(filter)
        Return DateLiteralRegex.Replace(filter, Function(m As Text.RegularExpressions.Match) As String
                                                    If IsInsideAnySpan(quotedSpans, m.Index) Then Return m.Value
                                                    Dim v As String = m.Groups("val").Value.Trim()
                                                    Dim d As DateTime
                                                    ' Invariant parsing accepts only the listed layouts:
                                                    ' eight digits as yyyyMMdd, dash, slash or dot
                                                    ' separated year-first forms, dotted day-first
                                                    ' d.M.yyyy, or month-first M/d/yyyy and M-d-yyyy.
                                                    ' Anything else aborts the whole conversion with
                                                    ' ODataException.
                                                    If Not DateTime.TryParseExact(v, FilterDateFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                                                        Throw New ODataException($"$filter: invalid date '{v}' in {m.Value}")
                                                    End If
                                                    Dim iso As String = d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                                                    ' V4 receives a bare yyyy-MM-dd; V2 receives the
                                                    ' same date at midnight inside
                                                    ' datetime'...T00:00:00'.
                                                    Return If(isV2, "datetime'" & iso & "T00:00:00'", iso)
                                                End Function)
    End Function

    ''' <summary>Парсер аргументов V4-литерала '...'</summary>
    Private Shared Function ConvertDecimalLiterals(filter As String, isV2 As Boolean, groupSeparator As String, decimalSeparator As String) As String
        If filter.IndexOf("decimalliteral(", StringComparison.OrdinalIgnoreCase) < 0 Then Return filter
        Dim quotedSpans = GetQuotedSpans(filter)
        Return DecimalLiteralRegex.Replace(filter, Function(m As Text.RegularExpressions.Match) As String
                                                      If IsInsideAnySpan(quotedSpans, m.Index) Then Return m.Value
                                                      Dim raw As String = m.Groups("num").Value.Trim()
                                                      ' Приводим к invariant-формату (группировка/сепаратор десятичный).
                                                      Dim norm As String = raw
                                                      ' Group separators are removed before the decimal
                                                      ' separator is replaced; with group "." and decimal
                                                      ' ",", "1.234,5" becomes "1234,5" and then "1234.5",
                                                      ' while the reverse order would strip the converted
                                                      ' point.
                                                      If Not String.IsNullOrEmpty(groupSeparator) Then norm = norm.Replace(groupSeparator, "")
                                                      ' Plain and no-break spaces are always removed, so
                                                      ' "1 234,50" with decimal "," becomes "1234.50".
                                                      norm = norm.Replace(" ", "").Replace(ChrW(&HA0), "")
                                                      If Not String.IsNullOrEmpty(decimalSeparator) AndAlso decimalSeparator <> "." Then norm = norm.Replace(decimalSeparator, ".")
                                                      Dim d As Decimal
                                                      ' Only a leading sign and one decimal point are
                                                      ' allowed, so an exponent, a currency sign or a
                                                      ' leftover separator fails; Decimal keeps trailing
                                                      ' zeros, so "1234.50" is written back unchanged.
                                                      If Not Decimal.TryParse(norm, Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, d) Then
                                                          Throw New ODataException($"$filter: invalid decimal value '{raw}' in {m.Value}")
                                                      End If
                                                      ' V4 и V2: одинаковый invariant-формат
                                                      Return d.ToString(Globalization.CultureInfo.InvariantCulture)
                                                  End Function)
    End Function

    ''' <summary>Парсер аргументов V4-литерала '...'</summary>
    Private Shared Function ConvertGuidLiterals(filter As String, isV2 As Boolean) As String
        If filter.IndexOf("guidliteral(", StringComparison.OrdinalIgnoreCase) < 0 Then Return filter
        Dim quotedSpans = GetQuotedSpans(filter)
        Return GuidLiteralRegex.Replace(filter, Function(m As Text.RegularExpressions.Match) As String
                                                    If IsInsideAnySpan(quotedSpans, m.Index) Then Return m.Value
                                                    Dim v As String = m.Groups("val").Value.Trim()
                                                    Dim g As Guid
                                                    ' Guid.TryParse accepts the usual layouts, such as
                                                    ' braced or plain 32 hex digits; the "D" format then
                                                    ' normalises to lower-case hyphenated 8-4-4-4-12
                                                    ' text.
                                                    If Not Guid.TryParse(v, g) Then Throw New ODataException($"$filter: invalid GUID value '{v}' in {m.Value}")
                                                    Dim norm As String = g.ToString("D")
                                                    Return If(isV2, $"guid'{norm}'", norm)
                                                End Function)
    End Function

    ''' <summary> Парсер аргументов V4-литерала '...' </summary>
    Private Shared Function ConvertTimeLiterals(filter As String, isV2 As Boolean) As String
        If filter.IndexOf("timeliteral(", StringComparison.OrdinalIgnoreCase) < 0 Then Return filter
        Dim quotedSpans = GetQuotedSpans(filter)
        Return TimeLiteralRegex.Replace(filter, Function(m As Text.RegularExpressions.Match) As String
                                                    If IsInsideAnySpan(quotedSpans, m.Index) Then Return m.Value
                                                    Dim v As String = m.Groups("val").Value.Trim()
                                                    Dim t As DateTime
                                                    ' NoCurrentDateDefault leaves the date part at its
                                                    ' minimum, so only TimeOfDay matters; "HHmmss" reads
                                                    ' six digits, and the other formats take colons,
                                                    ' fractions or an AM/PM designator.
                                                    If Not DateTime.TryParseExact(v, FilterTimeFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, t) Then
                                                        Throw New ODataException($"$filter: invalid time '{v}' in {m.Value}")
                                                    End If
                                                    Dim ts As TimeSpan = t.TimeOfDay
                                                    ' Дробная часть до семи знаков.
                                                    Dim frac As Long = ts.Ticks Mod TimeSpan.TicksPerSecond
                                                    ' The fraction is kept in ticks and trimmed of
                                                    ' trailing zeros: "13:05:07.25" leaves 2500000
                                                    ' ticks, written "2500000" and trimmed to ".25".
                                                    Dim fracPart As String = If(frac > 0, "." & frac.ToString("0000000", Globalization.CultureInfo.InvariantCulture).TrimEnd("0"c), "")
                                                    If isV2 Then
                                                        ' The V2 duration has no zero padding, so the same
                                                        ' value becomes time'PT13H5M7.25S', while V4 gets
                                                        ' "13:05:07.25".
                                                        Return String.Format("time'PT{0}H{1}M{2}{3}S'", ts.Hours, ts.Minutes, ts.Seconds, fracPart)
                                                    Else
                                                        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:00}:{1:00}:{2:00}{3}", ts.Hours, ts.Minutes, ts.Seconds, fracPart)
                                                    End If
                                                End Function)
    End Function

End Class
