Imports System.IO

Namespace Global.pelritoUtils

    ''' <summary>
    ''' Shared helpers for reading and editing fields of one-line JSON text, splitting and
    ''' converting delimited text with the invariant culture, and small file operations.
    ''' ScanJSONPairs is the only JSON parser: FindJSONPair searches the spans it yields, and the
    ''' extract, replace and update calls cut the line at the value span found, so any change to its
    ''' span rules reaches all of them. Settings are key=value lines in Settings.txt under the data
    ''' folder from GetMyDaldarixFolder, which Redirect.txt can move. Logging, the form and desktop
    ''' folders and FOID block numbering all build on that folder.
    ''' </summary>
    Public Module pelritoUtils

#Region "JSON lines"
        ''' <summary>
        ''' Only the value is wrapped in quotes and the name is used as given, so
        ''' mkJSONpair("Name","x") gives Name:"x"; a quoted key needs its quotes in sName.
        ''' </summary>
        Public Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
            Return sName & ":""" & sValue & """"
        End Function

        ''' <summary>
        ''' Returns the first index at or after i that is not whitespace, or sLine.Length when the
        ''' rest is blank, so callers check the result against the length before indexing.
        ''' </summary>
        Private Function SkipSpaces(ByVal sLine As String, ByVal i As Integer) As Integer
            While i < sLine.Length AndAlso Char.IsWhiteSpace(sLine(i))
                i += 1
            End While
            Return i
        End Function

        ' Every key:value pair of a line, nested objects included, as {key start, key length,
        ' value start, value length}; the value span leaves out its quotes.
        Private Iterator Function ScanJSONPairs(ByVal sLine As String) As IEnumerable(Of Integer())
            ' Len gives 0 for Nothing, so a null line yields no pairs.
            Dim n As Integer = Len(sLine)
            Dim i As Integer = 0
            While i < n
                ' Brackets, commas and spaces between tokens are passed over, so each pass starts
                ' on the first character of a possible key.
                If "{}[],".Contains(sLine(i)) Or Char.IsWhiteSpace(sLine(i)) Then
                    i += 1
                    Continue While
                End If
                Dim iKey As Integer = i
                If sLine(i) = """"c Then
                    ' i lands just past the closing quote of the key; with no closing quote
                    ' IndexOf gives -1, which makes i 0 and ends the scan.
                    i = sLine.IndexOf(""""c, i + 1) + 1
                    If i = 0 Then Exit While
                Else
                    ' An unquoted key runs up to the next structural character or quote, so in {a
                    ' :1} its span is "a " with length 2, and callers trim it.
                    i = sLine.IndexOfAny(":,{}[]""".ToCharArray, i)
                    If i < 0 Then Exit While
                End If
                Dim iKeyLen As Integer = i - iKey
                i = SkipSpaces(sLine, i)
                ' In ["x","y"] each string is read as a key, finds no colon, and the scan goes on
                ' from the character after it.
                If i >= n OrElse sLine(i) <> ":"c Then Continue While 'a bare value, not a key
                i = SkipSpaces(sLine, i + 1)
                If i < n AndAlso sLine(i) = """"c Then
                    ' The closing quote is the one followed by a comma, a closing bracket or the end.
                    Dim iStart As Integer = i + 1
                    Dim iEnd As Integer = sLine.IndexOf(""""c, iStart)
                    ' In {"a":"x"y","b":"2"} the quote after x is followed by y, so the search
                    ' moves on to the quote after y, which a comma follows; the value is x"y.
                    While iEnd >= 0
                        Dim j As Integer = SkipSpaces(sLine, iEnd + 1)
                        If j >= n OrElse ",}]".Contains(sLine(j)) Then Exit While
                        iEnd = sLine.IndexOf(""""c, iEnd + 1)
                    End While
                    ' With no closing quote the value runs to the end of the line and i passes n,
                    ' which ends the scan.
                    If iEnd < 0 Then iEnd = n
                    i = iEnd + 1
                    ' A value whose quotes were doubled ("x":""1"") is taken without the extra pair.
                    If iEnd - iStart >= 2 AndAlso sLine(iStart) = """"c AndAlso sLine(iEnd - 1) = """"c Then
                        iStart += 1
                        iEnd -= 1
                    End If
                    ' The key span keeps its quotes; FindJSONPair and ExtractJSONFieldNames deal
                    ' with them.
                    Yield {iKey, iKeyLen, iStart, iEnd - iStart}
                ElseIf i < n AndAlso (sLine(i) = "{"c Or sLine(i) = "["c) Then
                    'nested: its own pairs follow
                Else
                    ' Unquoted values such as numbers, true or null end at the next comma or
                    ' closing bracket, with trailing spaces left out of the length; i stays on
                    ' that delimiter, which the next pass skips.
                    Dim iEnd As Integer = sLine.IndexOfAny(",}]".ToCharArray, i)
                    If iEnd < 0 Then iEnd = n
                    Yield {iKey, iKeyLen, i, sLine.Substring(i, iEnd - i).TrimEnd.Length}
                    i = iEnd
                End If
            End While
        End Function

        ' Whole keys, case ignored; quotes around the name or the key do not matter.
        Private Function FindJSONPair(ByVal sName As String, ByVal sLine As String) As Integer()
            ' Appending "" turns Nothing into an empty string before Trim. Nested pairs are
            ' scanned too and the first match is returned, so a nested key appearing before a
            ' top-level key of the same name is the one found.
            Dim sKey As String = (sName & "").Trim.Trim(""""c)
            For Each pair As Integer() In ScanJSONPairs(sLine)
                If sLine.Substring(pair(0), pair(1)).Trim.Trim(""""c).Equals(sKey, StringComparison.OrdinalIgnoreCase) Then Return pair
            Next
            Return Nothing
        End Function

        Public Function ExtractJSONfield(ByVal sName As String, ByVal sLine As String) As String
            Dim pair As Integer() = FindJSONPair(sName, sLine)
            ' An empty string is returned both for a missing key and for an empty value.
            If pair Is Nothing Then Return ""
            Return sLine.Substring(pair(2), pair(3))
        End Function

        Public Function ExtractJSONFieldNames(ByVal sLine As String) As List(Of String)
            Dim names As New List(Of String)
            For Each pair As Integer() In ScanJSONPairs(sLine)
                ' Only spaces are trimmed, so a quoted key such as "a" is listed with its quotes.
                names.Add(sLine.Substring(pair(0), pair(1)).Trim)
            Next
            Return names
        End Function

        Public Function ReplaceJSONfield(ByVal sName As String, ByVal sValue As String, ByVal sLine As String) As String
            Dim pair As Integer() = FindJSONPair(sName, sLine)
            If pair Is Nothing Then Return sLine
            ' Only the value span is replaced, so a quoted value keeps its quotes around sValue,
            ' and an unquoted one takes sValue bare. A missing key leaves the line unchanged; no
            ' pair is added.
            Return sLine.Substring(0, pair(2)) & sValue & sLine.Substring(pair(2) + pair(3))
        End Function

        Public Function UpdateJSONField(ByVal sName As String, ByVal sValue As String, ByVal sLine As String) As String
            Return ReplaceJSONfield(sName, sValue, sLine)
        End Function
#End Region

#Region "Text"
        Public Function getCSVField(ByVal iField As Integer, ByVal s As String, ByVal sDelimiter As String) As String
            ' Split takes no notice of quotes, so a delimiter inside quotes still splits;
            ' SafeCSVSplit handles that case. An index out of range gives "".
            Dim fields() As String = Split(s, sDelimiter)
            If iField < 0 Or iField >= fields.Length Then Return ""
            Return fields(iField)
        End Function

        Public Function getCSVFieldN(ByVal iField As Integer, ByVal s As String, ByVal sDelimiter As String) As Double
            Return ToDouble(getCSVField(iField, s, sDelimiter))
        End Function

        Public Function getCSVFieldI(ByVal iField As Integer, ByVal s As String, ByVal sDelimiter As String) As Integer
            Return ToInt(getCSVField(iField, s, sDelimiter))
        End Function

        ' Splits on the delimiter outside double quotes; the quotes stay in the fields.
        Public Function SafeCSVSplit(ByVal s As String, ByVal sDelimiter As String) As List(Of String)
            Dim fields As New List(Of String)
            Dim iStart As Integer = 0
            Dim bQuoted As Boolean = False
            Dim i As Integer = 0
            While i < s.Length
                If s(i) = """"c Then bQuoted = Not bQuoted
                ' Quote characters toggle bQuoted, so with "," the text a,"b,c",d splits into a,
                ' "b,c" and d.
                If Not bQuoted AndAlso String.CompareOrdinal(s, i, sDelimiter, 0, sDelimiter.Length) = 0 Then
                    fields.Add(s.Substring(iStart, i - iStart))
                    i += sDelimiter.Length
                    iStart = i
                Else
                    i += 1
                End If
            End While
            ' The last field is always added, so an empty string gives one empty field and a
            ' trailing delimiter gives a trailing empty field.
            fields.Add(s.Substring(iStart))
            Return fields
        End Function

        Public Function getCharCount(ByVal s As String, ByVal sChar As String) As Integer
            ' Removed length divided by the pattern length counts occurrences that do not overlap,
            ' so "a::b::" with "::" gives (6 - 2) \ 2 = 2.
            Return (Len(s) - Len(Replace(s, sChar, ""))) \ Len(sChar)
        End Function

        Public Function isOdd(ByVal n As Integer) As Boolean
            Return (n Mod 2) <> 0
        End Function

        Public Function ToDouble(ByVal s As String) As Double
            Dim d As Double = 0
            Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
            Return d
        End Function

        Public Function ToInt(ByVal s As String) As Integer
            Dim i As Integer = 0
            ' With NumberStyles.Float, "12.0" and "1e3" parse (1e3 gives 1000), but "12.5" fails
            ' and gives 0; the same holds for ToLong.
            Integer.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, i)
            Return i
        End Function

        Public Function ToLong(ByVal s As String) As Long
            Dim l As Long = 0
            Long.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, l)
            Return l
        End Function

        Public Function ToDate(ByVal s As String) As Date
            ' Day comes before month, with one or two digits each. Text in any other shape throws
            ' FormatException and gets no default, unlike the number converters.
            Return Date.ParseExact(s.Trim, {"d/M/yyyy H:mm:ss", "d/M/yyyy H:mm", "d/M/yyyy"},
                                   Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces)
        End Function

        Public Function StandardDate(ByVal dt As Date, ByVal bWithTime As Boolean) As String
            ' Two-digit day and month are written, which ToDate reads back because d and M also
            ' accept two digits.
            If bWithTime Then Return dt.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return dt.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' Characters that Windows-1252 holds at 128-159 (Mac and Office text carries them as
        ' Unicode, e.g. the euro) are put back to those codes; a space marks an unused code. The
        ' curly double quotes are written as ChrW: in a literal Visual Basic reads them as a quote.
        Public Function ReplaceExtendedChars(ByVal s As String) As String
            Const sWindows1252 As String = "€ ‚ƒ„…†‡ˆ‰Š‹Œ Ž  ‘’" & ChrW(&H201C) & ChrW(&H201D) & "•–—˜™š›œ žŸ"
            For i As Integer = 0 To sWindows1252.Length - 1
                ' The character at position i becomes code 128 + i, so position 2 gives 130. The
                ' spaces hold the places of unused codes so that later positions stay aligned.
                If sWindows1252(i) <> " "c Then s = s.Replace(sWindows1252(i), ChrW(128 + i))
            Next
            Return s
        End Function

        Public Function ContainsUnicodeCharacter(ByVal s As String) As Boolean
            ' True for any character above 255. Characters mapped by ReplaceExtendedChars land at
            ' 128 to 159 and no longer count.
            Return s.Any(Function(c) AscW(c) > 255)
        End Function
#End Region

#Region "Files"
        Public Function ReadCompleteFile(ByVal sFile As String) As String
            ' A missing file gives "" with no exception, whereas ReadAllLines below throws in that
            ' case.
            If Not File.Exists(sFile) Then Return ""
            Return File.ReadAllText(sFile)
        End Function

        Public Sub WriteCompleteFile(ByVal sFile As String, ByVal sText As String)
            File.WriteAllText(sFile, sText)
        End Sub

        Public Sub AppendToFile(ByVal sFile As String, ByVal sLine As String)
            ' Each call opens, appends and closes the file, adding the line break.
            File.AppendAllText(sFile, sLine & Environment.NewLine)
        End Sub

        Public Function ReadAllLines(ByVal sFile As String) As List(Of String)
            Return File.ReadAllLines(sFile).ToList
        End Function

        Public Sub CopyFile(ByVal sSource As String, ByVal sTarget As String)
            File.Copy(sSource, sTarget, True)
        End Sub

        Public Sub DeleteFile(ByVal sFile As String)
            If File.Exists(sFile) Then File.Delete(sFile)
        End Sub

        ' name_1.ext, name_2.ext, ... until the name is free
        Public Function mkUnique(ByVal sFile As String) As String
            Dim sUnique As String = sFile
            Dim i As Integer = 1
            While File.Exists(sUnique)
                ' Each name is built from the original path with its extension stripped, so the
                ' results are report_1.txt, report_2.txt and so on, never report_1_2.txt.
                sUnique = Path.ChangeExtension(sFile, Nothing) & "_" & i & Path.GetExtension(sFile)
                i += 1
            End While
            Return sUnique
        End Function

        Public Function GetTempFolder() As String
            Return Path.GetTempPath.TrimEnd("\"c, "/"c)
        End Function

        Public Sub logtofile(ByVal sMsg As String)
            Directory.CreateDirectory(GetMyDaldarixFolder())
            ' The log line is the timestamp from StandardDate followed by the message.
            AppendToFile(GetMyDaldarixFolder() & "\Log.txt", StandardDate(Now, True) & " " & sMsg)
        End Sub

        ' Conversions run with nobody at the screen, so errors are logged, not shown.
        Public Sub ShowError(ByVal sMsg As String)
            logtofile("ERROR " & sMsg)
            Console.Error.WriteLine(sMsg)
        End Sub
#End Region

#Region "Places and settings"
        Public Function getAppPath() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
        End Function

        Public Function GetMyDaldarixFolder() As String
            Dim sRedirect As String = getAppPath() & "\Redirect.txt"
            ' When present, the trimmed first line of Redirect.txt replaces the default data
            ' folder.
            If Not File.Exists(sRedirect) Then Return getAppPath() & "\data"
            Using sr As New StreamReader(sRedirect)
                Return (sr.ReadLine & "").Trim
            End Using
        End Function

        ' Makes the folder: the form definition jobs write their .JSN files there without making it.
        Public Function GetMyDaldarixFormsFolder() As String
            Dim sForms As String = GetMyDaldarixFolder() & "\Forms"
            ' CreateDirectory does nothing when the folder already exists, so calling it each time
            ' is harmless.
            Directory.CreateDirectory(sForms)
            Return sForms
        End Function

        Public Function GetFormFilePath(ByVal sClass As String) As String
            Return GetMyDaldarixFormsFolder() & "\" & sClass & ".JSN"
        End Function

        ' Makes its inbox\ too: frmLocalSyncAlpha writes its commit JFLs there without making it.
        Public Function GetMyDaldarixDesktopDataFolder() As String
            Dim sDesktop As String = GetMyDaldarixFolder() & "\Desktop"
            Directory.CreateDirectory(sDesktop & "\inbox")
            Return sDesktop
        End Function

        ' The value of a key=value line of sFile, sDefault when the file or the key is missing.
        Public Function GetSetting(ByVal sKey As String, ByVal sFile As String, ByVal sDefault As String) As String
            If File.Exists(sFile) Then
                For Each sLine As String In File.ReadAllLines(sFile)
                    Dim i As Integer = sLine.IndexOf("=")
                    ' i > 0 passes over lines with no "=" or with one at the start. The first
                    ' matching line wins, and the value keeps any further "=", so url=a=b gives
                    ' a=b.
                    If i > 0 AndAlso sLine.Substring(0, i).Trim.Equals(sKey, StringComparison.OrdinalIgnoreCase) Then Return sLine.Substring(i + 1).Trim
                Next
            End If
            Return sDefault
        End Function

        Public Function GetConfigSetting(ByVal sKey As String) As String
            Return GetSetting(sKey, GetMyDaldarixFolder() & "\Settings.txt", "")
        End Function

        Public Sub SetConfigSetting(ByVal sKey As String, ByVal sValue As String)
            Dim sFile As String = GetMyDaldarixFolder() & "\Settings.txt"
            Dim lines As New List(Of String)
            If File.Exists(sFile) Then lines = ReadAllLines(sFile)
            ' getCSVField with index 0 gives the text before the first "=". Every line for the key
            ' is removed, so exactly one remains, but it moves to the end of the file.
            lines.RemoveAll(Function(sLine) getCSVField(0, sLine, "=").Trim.Equals(sKey, StringComparison.OrdinalIgnoreCase))
            lines.Add(sKey & "=" & sValue)
            Directory.CreateDirectory(GetMyDaldarixFolder())
            File.WriteAllLines(sFile, lines)
        End Sub

        ' Each import takes the next block of a million ids, so imports never share ids.
        Public Function GenerateStartingFOID() As Long
            ' A missing or unparseable setting gives 0, which is raised to 1. With NEXTFOID=5 the
            ' call returns 5 and stores 1000005.
            Dim lStart As Long = ToLong(GetConfigSetting("NEXTFOID"))
            If lStart < 1 Then lStart = 1
            SetConfigSetting("NEXTFOID", (lStart + 1000000).ToString)
            Return lStart
        End Function
#End Region

    End Module

End Namespace
