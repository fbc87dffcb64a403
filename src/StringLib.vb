Public Module StringLib
    '
    ' Language Library for Outlook Add-In
    ' This module is a collection of String extension routines
    '
    Public Const IGNORE_CASE As Boolean = True

    Function IsNotNullOrEmpty(ByVal str As String) As Boolean
        IsNotNullOrEmpty = Not (String.IsNullOrEmpty(str))
    End Function

    ''' <summary>
    ''' True for Nothing, empty or whitespace-only strings.
    ''' </summary>
    Function IsBlank(ByVal str As String) As Boolean
        ' 13jul10
        IsBlank = True
        If (IsNotNullOrEmpty(str)) Then
            If (str.Trim.Length > 0) Then IsBlank = False
        End If
    End Function

    Function IsNotBlank(ByVal str As String) As Boolean
        IsNotBlank = (IsBlank(str) = False)
    End Function

    ''' <summary>
    ''' The comparison is culture-sensitive and ignores case. Nothing equals only Nothing, not an
    ''' empty string.
    ''' </summary>
    Function StrEqual(ByVal str1 As String, ByVal str2 As String) As Boolean
        ' 23mar2012
        ' case-insensitive comparison
        StrEqual = (String.Compare(str1, str2, True) = 0)
    End Function

    Function StrNotEqual(ByVal str1 As String, ByVal str2 As String) As Boolean
        StrNotEqual = Not (StrEqual(str1, str2))
    End Function

    Enum STRING_MATCH
        EXACT_MATCH = 1
        MATCH_START = 2
        CONTAINS_STRING = 3
        MATCH_END = 4
    End Enum

    ''' <summary>
    ''' Exact match goes through StrEqual and the current culture, while the other modes use the
    ''' invariant culture. An empty forThis matches any string in the start, contains and end modes,
    ''' and an unknown mode returns False.
    ''' </summary>
    Function StringMatch(ByRef searchThis As String, ByRef forThis As String, _
                         ByVal match As STRING_MATCH) As Boolean
        ' 20feb13 - added method choice, and leading wildcard
        ' 23mar2012
        ' Return true if NOT Nil String AND matches provided string

        StringMatch = False                                 ' match found?
        Select Case match
            Case STRING_MATCH.EXACT_MATCH
                StringMatch = StrEqual(searchThis, forThis)
            Case STRING_MATCH.MATCH_START

                StringMatch = searchThis.StartsWith(forThis, _
                                            StringComparison.InvariantCultureIgnoreCase)
            Case STRING_MATCH.CONTAINS_STRING
                StringMatch = (searchThis.IndexOf(forThis, _
                        StringComparison.InvariantCultureIgnoreCase) >= 0)
            Case STRING_MATCH.MATCH_END
                StringMatch = searchThis.EndsWith(forThis, _
                                            StringComparison.InvariantCultureIgnoreCase)
        End Select
    End Function

    ''' <summary>
    ''' The test is case-sensitive and culture-sensitive, and only a leading token is replaced.
    ''' Example: "TaskA", "Task", "Job" gives "JobA".
    ''' </summary>
    Function ReplaceStart(ByVal sourceString As String, _
                                  ByVal token As String, _
                                  ByVal replacement As String) As String
        ' 20feb13 - simplified by using Strjng functions
        ' 21apr10

        ReplaceStart = sourceString
        If sourceString.StartsWith(token) Then
            ReplaceStart = replacement & sourceString.Substring(token.Length)
        End If
    End Function


    ''' <summary>
    ''' Example: "a[x]b" with "[" and "]" gives between "x", pos 1 and length 3, covering both
    ''' tokens. When False, the ByRef outputs are left unchanged.
    ''' </summary>
    Function StringBetween(ByVal searchString As String, _
                                       ByVal left As String, _
                                       ByVal right As String, _
                                       ByRef between As String, _
                                       ByRef pos As Integer, _
                                       ByRef length As Integer, _
                                       Optional ByVal startSearch As Integer = 0) As Boolean

        ' Function returns text between two tokens (left and right)
        ' Case-insensitive string searching used, by design.
        ' 21nov14 - removed ByVal modifier
        ' 29jun10
        '
        ' Function return True if BOTH the left and right tokens 
        ' are found, with right one actually to the right of the left one

        Assert.AssertTrue(IsNotNullOrEmpty(left), Assert.AssertIDs.ASSERT_512)
        Assert.AssertTrue(IsNotNullOrEmpty(right), Assert.AssertIDs.ASSERT_513)
        Assert.AssertTrue(startSearch >= 0, Assert.AssertIDs.ASSERT_514)

        StringBetween = False

        If (IsNotNullOrEmpty(left) And IsNotNullOrEmpty(right) And startSearch >= 0) Then
            Dim posLeft As Integer = searchString.IndexOf(left, startSearch, _
                            StringComparison.InvariantCultureIgnoreCase)
            If (posLeft >= 0) Then          ' does left delim exist?
                Dim posText As Integer = posLeft + left.Length  ' start of text
                Dim posRight As Integer = searchString.IndexOf(right, _
                                posText, _
                                StringComparison.InvariantCultureIgnoreCase)
                ' The right token is searched only after the end of the left one, so posText is at
                ' least 1 and any hit is greater than 0. Empty text between the tokens is
                ' accepted.
                If (posRight > 0) Then      ' does right delim exist, and is it to the right?
                    between = searchString.Substring(posText, posRight - posText) ' get string OK
                    pos = posLeft
                    length = posRight - posLeft + right.Length
                    StringBetween = True
                End If
            End If
        End If

    End Function

    Function StringBetween(ByVal searchString As String, _
                                       ByVal left As String, ByVal right As String, _
                                       ByRef between As String) As Boolean
        Dim pos As Integer, length As Integer
        StringBetween = StringBetween(searchString, left, right, between, pos, length, 0)
    End Function

    Function StringBetween(ByVal searchString As String, _
                                       ByVal left As String, ByVal right As String, _
                                       ByRef between As String, _
                                       ByRef startEnd As Integer) As Boolean
        ' Version 3 - does not use object variables as default params because they crash
        Dim pos As Integer, length As Integer
        StringBetween = StringBetween(searchString, left, right, between, pos, length, startEnd)
        ' On return startEnd points just past the right token, so repeated calls step through
        ' occurrences. On failure pos and length stay 0 and startEnd becomes 0.
        startEnd = pos + length
    End Function

    Function ReplaceString(ByVal source As String, _
                                    ByVal pos As Integer, ByVal length As Integer, _
                                    ByVal replacement As String) As String
        Assert.AssertTrue(IsNotNullOrEmpty(source), Assert.AssertIDs.ASSERT_515)
        Assert.AssertTrue(pos >= 0, Assert.AssertIDs.ASSERT_516)
        Assert.AssertTrue(length > 0, Assert.AssertIDs.ASSERT_517)
        Assert.AssertTrue(pos + length <= source.Length, Assert.AssertIDs.ASSERT_518)
        ReplaceString = source.Substring(0, pos) & _
            replacement & _
            source.Substring(pos + length)

    End Function

    Function ReplaceString(ByVal source As String, _
                           ByVal replaceThis As String, ByVal withThis As String) As String
        Assert.AssertTrue(IsNotNullOrEmpty(source), Assert.AssertIDs.ASSERT_507)
        Assert.AssertTrue(source.IndexOf(replaceThis) >= 0, Assert.AssertIDs.ASSERT_509)   ' source must contain string to replace

        ' String.Replace replaces all occurrences, using ordinal case-sensitive matching.
        ReplaceString = source.Replace(replaceThis, withThis)   ' use framework function
    End Function

    Function ReplaceString(ByVal source As String, _
                           ByVal replaceThis As String, ByVal withThis As String, _
                           ByVal nReplacements As Integer) As String
        Assert.AssertTrue(IsNotNullOrEmpty(source), Assert.AssertIDs.ASSERT_508)
        Assert.AssertTrue(source.IndexOf(replaceThis) >= 0, Assert.AssertIDs.ASSERT_520)   ' source must contain string to replace
        Assert.AssertTrue(nReplacements > 0, Assert.AssertIDs.ASSERT_521)                  ' must be replacing SOMETHING
        Dim result As String = source
        ' Each pass replaces every occurrence, so nReplacements counts passes, not occurrences.
        ' Example: "aaa" with "aa" to "a" and 2 passes gives "aa", then "a".
        For occurrence As Integer = 1 To nReplacements
            result = result.Replace(replaceThis, withThis)
        Next
        ReplaceString = result
    End Function

    Function DeleteStringBetween(ByRef searchString As String, _
                                           ByVal left As String, ByVal right As String) As Boolean
        ' Function deletes text between two tokens (left and right)
        Dim result As Boolean = False
        Dim between As String
        Dim pos As Integer, length As Integer

        If (IsNotBlank(searchString)) Then
            between = ""
            If (StringBetween(searchString, left, right, between, pos, length, 0)) Then
                ' Both tokens are removed with the text between them, and only the first pair is
                ' removed.
                searchString = searchString.Remove(pos, length)
                result = True
            End If
        End If
        Assert.AssertTrue(result, Assert.AssertIDs.ASSERT_510)
        DeleteStringBetween = result
    End Function

    Function DeleteStringsBetween(ByRef searchString As String, _
                                            ByVal left As String, ByVal right As String) As Boolean
        ' Function deletes multiple occurrences of text between two tokens (left and right)
        Dim result As Boolean = False
        Dim between As String
        Dim pos As Integer, length As Integer

        If (IsNotBlank(searchString)) Then
            between = ""
            ' Each search restarts at 0 on the shortened string. The loop ends because every
            ' removal drops at least the two tokens.
            While (StringBetween(searchString, left, right, between, pos, length, 0))
                searchString = searchString.Remove(pos, length)
                result = True
            End While
        End If
        Assert.AssertTrue(result, Assert.AssertIDs.ASSERT_511)
        DeleteStringsBetween = result
    End Function


    ''' <summary>
    ''' This is an ordinal, case-insensitive whole-string match. It returns the first index, or -1
    ''' when nothing matches or matchThis is empty.
    ''' </summary>
    Function StringLookup(ByVal strings() As String, ByVal matchThis As String) As Integer
        ' 20dec08

        StringLookup = -1
        If (IsNotNullOrEmpty(matchThis)) Then
            Dim ub As Integer = UBound(strings)
            For ind As Integer = 0 To ub
                If (matchThis.Equals(strings(ind), StringComparison.OrdinalIgnoreCase)) Then
                    StringLookup = ind
                    Exit For
                End If
            Next
        End If
    End Function


    ''' <summary>
    ''' Unlike StringLookup, matchThis must start with an entry. The first matching entry wins, so
    ''' {"Re", "Review"} with "Review notes" gives 0.
    ''' </summary>
    Function StringLookupStart(ByVal strings() As String, _
                                          ByVal matchThis As String) As Integer
        ' 9jul10
        StringLookupStart = -1
        If (IsNotNullOrEmpty(matchThis) AndAlso matchThis.Length > 0) Then
            Dim ub As Integer = UBound(strings)
            For ind As Integer = 0 To ub
                If (matchThis.StartsWith(strings(ind), StringComparison.OrdinalIgnoreCase)) Then
                    StringLookupStart = ind
                    Exit For
                End If
            Next
        End If
    End Function

    Function LookupAndTranslate(ByVal lookupThis As String, _
                                      ByVal inThis As String, _
                                      ByVal translateToThis As String) As String
        ' 20dec08

        Dim translation As String = lookupThis      ' default value
        ' The two lists are parallel, so ("b", "a;b;c", "x;y;z") gives "y". translateToThis needs
        ' at least as many entries as inThis, and no match returns lookupThis.
        Dim ind As Integer = StringLookup(inThis.Split(";"c), lookupThis)
        If (ind >= 0) Then
            Dim translations() As String = translateToThis.Split(";"c)
            translation = translations(ind)
        Else
            Assert.Unreachable(Assert.AssertIDs.ASSERT_519)
        End If
        LookupAndTranslate = translation
    End Function

    Function DeQuote(ByVal str As String) As String
        ' 5jul10

        DeQuote = str                               ' default result
        ' Strings shorter than 2, or not quoted at both ends, are returned unchanged.
        If (str.Length >= 2) Then
            If (Left(str, 1) = """" AndAlso Right(str, 1) = """") Then      ' must be 2 quotes, else no deQuote
                If (str.Length = 2) Then
                    DeQuote = ""
                Else
                    ' The fourth argument of Replace is the start position, so every doubled quote
                    ' inside is collapsed. Example: "a""b" in quotes gives a"b.
                    DeQuote = Replace(Mid(str, 2, _
                                          Len(str) - 2), """""", _
                                          """", _
                                          1)
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' The text is wrapped as given, and quotes inside it are not doubled.
    ''' </summary>
    Function Quote(ByVal str As String) As String
        ' 25jul10
        Quote = """" & str & """"
    End Function

    Function QuoteComma(ByVal str As String) As String
        ' 25jul10
        QuoteComma = """" & str & ""","
    End Function

    Function AddPrefix(ByVal sourceString As String, ByVal prefix As String) As String
        ' return String with given prefix added to string if not already present
        ' 22dec10

        Dim ln As Integer = prefix.Length
        ' Example: "Task" with "T:" gives "T:Task", and "T:Task" is returned unchanged.
        If (sourceString.Length >= ln AndAlso sourceString.Substring(0, ln) = prefix) Then    ' prefix already present
            AddPrefix = sourceString
        Else
            AddPrefix = prefix & sourceString               ' ok - add prefix
        End If
    End Function

    Function RemovePrefix(ByVal sourceString As String, ByVal prefix As String) As String
        ' 20feb13 - simplified by using Stringlib functions
        ' 21apr10

        RemovePrefix = ""
        ' Nothing or empty input gives an empty string, and only a leading prefix is removed.
        If (IsNotNullOrEmpty(sourceString)) Then
            RemovePrefix = ReplaceStart(sourceString, prefix, "")
        End If
    End Function

    ''' <summary>
    ''' Only ASCII 0 to 9 count as digits. Example: "123ab" gives 3. The result is str.Length when
    ''' all remaining characters are digits, and -1 when startPos is at or past the end, as with an
    ''' empty string.
    ''' </summary>
    Function Find1stNonInteger(ByVal str As String, Optional ByVal startPos As Integer = 0) As Integer
        ' Return index of first non-integer character in str
        ' 20nov13
        Dim result As Integer = -1
        Dim sln As Integer = str.Length
        If (startPos < sln) Then
            Dim c As Char
            For ind As Integer = startPos To sln - 1
                c = str(ind)
                If (c < "0"c Or c > "9"c) Then
                    result = ind
                    Exit For
                End If
            Next
            If (result < 0) Then result = sln       ' all integers in str
        End If
        Find1stNonInteger = result
    End Function

    Function IntegerStartOfString(ByVal str As String) As String
        ' 20nov13 - Returns starting string of all 0..9 integers in str
        '
        IntegerStartOfString = ""
        Dim pos As Integer = Find1stNonInteger(str)
        ' A sign or decimal point ends the run, so "-5" gives an empty string.
        If (pos >= 0) Then
            IntegerStartOfString = str.Substring(0, pos)
        End If
    End Function

    ''' <summary>
    ''' Example: a,"b,c",d with a comma gives {"a", "b,c", "d"}. A line with no delimiter outside
    ''' quotes returns Nothing, not a one-element array.
    ''' </summary>
    Function CSVparse(ByVal str As String, ByVal tokenDelim As Char) As String()
        ' Parse the string into substrings, using tokenDelim as separator
        ' This version handles Excel tokens with embedded commas
        ' i.e. in a comma-separated-values (csv) format, tokens with embedded
        ' commas are surrounded by quotes; embedded quotes are escaped with 2 quotes
        ' 3jul10
        '
        Dim ch As Char
        Dim maxi As Integer
        Dim inString As Boolean
        Dim tokenToken As Char = ChrW(1)
        Dim quoteToken As Char = """"c
        Dim ToStrings() As String

        ' tokenise csv: replace delimiters with a marker character, if not within quotes
        Dim sln As Integer = str.Length
        inString = False
        For ind As Integer = 0 To sln - 1
            ch = str(ind)
            Dim inPair As Boolean = False
            If (ch = quoteToken) Then
                ' allow for possible pairs of following quotes - they will be an escaped embedded single quote
                If (inString AndAlso (ind < sln - 1) AndAlso str(ind + 1) = quoteToken) Then
                    ' Inside a quoted field a doubled quote is an escaped quote. The second one is
                    ' skipped and both are kept, leaving DeQuote to collapse them later.
                    ind = ind + 1                                   ' move past next quote
                    inPair = True
                End If
                ' A lone quote opens or closes a quoted field. Outside a field a doubled quote
                ' toggles twice, giving an empty quoted field.
                If (inPair = False) Then inString = (inString = False)      ' toggle inString if single occurrence
            End If
            If ((inString = False) And (inPair = False) AndAlso (ch = tokenDelim)) Then
                ' One character is swapped for one, so the length and the loop indices stay valid.
                ' The marker assumes the input never contains ChrW(1).
                str = str.Substring(0, ind) & tokenToken & str.Substring(ind + 1)
            End If
        Next

        '
        ToStrings = str.Split(tokenToken)                       ' parse substrings marked with the marker character
        maxi = UBound(ToStrings)
        If (maxi = 0) Then
            ToStrings = Nothing
        Else
            For ind As Integer = 0 To maxi
                ' Trim comes before DeQuote so spaces around the quotes do not stop unquoting,
                ' while spaces inside them are kept.
                ToStrings(ind) = DeQuote(Trim(ToStrings(ind)))
            Next
        End If

        CSVparse = ToStrings
    End Function

    Function SafeToInteger(ByVal str As String, ByVal defltIfErr As Integer) As Integer
        ' Convert str to an Integer. Return defltIfErr if str cannot be parsed.
        ' 5sep10
        Dim result As Integer = defltIfErr
        Try
            ' Any parse or overflow failure returns the default, but Nothing converts to 0.
            ' Parsing follows the current culture.
            result = Convert.ToInt32(str)
        Catch ex As Exception

        End Try
        SafeToInteger = result
    End Function

    Function SafeToDouble(ByVal str As String, ByVal defltIfErr As Double) As Double
        ' Convert str to a Double. Return defltIfErr if str cannot be parsed.
        ' 21nov14
        Dim result As Double = defltIfErr
        Try
            ' Decimal separators follow the current culture, and Nothing converts to 0 rather than
            ' the default.
            result = Convert.ToDouble(str)
        Catch ex As Exception

        End Try
        SafeToDouble = result
    End Function

    Function Capitalise(ByVal str As String) As String
        ' Make first character of str upper case
        ' 11dec10
        Dim result As String = str
        If (IsNotNullOrEmpty(str)) Then
            ' Only the first character is upper-cased, using invariant rules, and the rest is left
            ' as is.
            result = str(0)                     ' 1st char as string
            result = result.ToUpperInvariant
            If (str.Length > 1) Then
                result = result & str.Substring(1)
            End If
        End If
        Capitalise = result
    End Function

End Module
