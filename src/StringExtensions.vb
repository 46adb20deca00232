' String extension helpers for unique suffixes, null-tolerant comparison, file-name and URL
' escaping, email and URL checks, truncation, repetition and light reformatting. Most methods
' stand alone, but ContainsPhoneNumber builds on the three-argument Contains and LeftWithElispis
' falls back to LeftWithString. Several methods keep a pattern in a Static local, so it is built
' on first use and reused by later calls.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions

<HideModuleName()>
Public Module StringExtensions

    ''' <remarks>
    ''' 128 bit GUID-base64 encoded
    ''' </remarks>
    <Extension()>
    Public Function AppendUniqueSuffix(thisString As String) As String

        If (thisString Is Nothing) Then Return Nothing

        ' A GUID is 16 bytes, which Base64 encodes as 24 characters ending in "=="; trimming the
        ' padding leaves 22 characters, with "/" turned into "_" and "+" into "#".
        Return thisString & _
            Convert.ToBase64String(Guid.NewGuid.ToByteArray()).Replace("/"c, "_"c).Replace("+"c, "#"c).TrimEnd("="c)

    End Function

    <Extension()>
    Public Function Contains(thisString As String, value As String, comparisonType As StringComparison) As Boolean

        ' A null or empty string contains only a null or empty value, and any non-empty string
        ' contains a null or empty value; for example Contains("", "a") is False and Contains("a",
        ' "") is True.
        If (String.IsNullOrEmpty(thisString)) Then
            Return String.IsNullOrEmpty(value)
        ElseIf (String.IsNullOrEmpty(value)) Then
            Return True
        Else
            Return (thisString.IndexOf(value, comparisonType) >= 0)
        End If

    End Function

    <Extension()>
    Public Function ContainsPhoneNumber(thisString As String, value As String) As Boolean

        ' A null or empty value returns True here whatever thisString is, so the digit comparison
        ' below never sees a null value.
        If (thisString.Contains(value, StringComparison.CurrentCultureIgnoreCase)) Then Return True

        If (String.IsNullOrEmpty(thisString)) Then Return False

        ' This allows us to search phone numbers regardless of the formatting.

        Dim thisStringNumericOnly As String = Regex.Replace(thisString, "[^0-9]", "")
        ' Both sides are reduced to digits, so "(555) 123-4567" contains "555.123" because
        ' "5551234567" contains "555123"; a value with no digits returns False below.
        Dim valueNumericOnly As String = Regex.Replace(value, "[^0-9]", "")

        If (String.IsNullOrEmpty(thisStringNumericOnly)) Then
            Return False
        ElseIf (String.IsNullOrEmpty(valueNumericOnly)) Then
            Return False
        Else
            Return (thisStringNumericOnly.Contains(valueNumericOnly, StringComparison.Ordinal))
        End If

    End Function

    '''<remarks>Null equals the empty string.</remarks>
    <Extension()> _
    Public Function Equivalent(thisString As String, value As String, Optional comparisonType As StringComparison = StringComparison.Ordinal) As Boolean

        If String.Equals(thisString, value, comparisonType) Then
            Return True
        Else
            ' When the strings differ, null, the empty string and whitespace-only strings still
            ' count as equal to each other; "a" and "A" differ under the default ordinal
            ' comparison.
            Return (String.IsNullOrWhiteSpace(thisString) And String.IsNullOrWhiteSpace(value))
        End If

    End Function

    <Extension>
    Public Function GetSafeFileName(thisString As String, Optional replacementCharacter As String = Nothing) As String

        ' Every character from Path.GetInvalidFileNameChars is escaped into one regex character
        ' class, built on the first call; the set depends on the platform.
        Static reservedCharactersPattern As String = _
            "[" & _
            String.Concat( _
            Path.GetInvalidFileNameChars() _
            .Select(Function(c As Char) "\" & c)) & _
            "]"

        ' A null replacement removes each matched character; with "_", a character from that set
        ' such as the NUL character becomes "_".
        Return Regex.Replace(thisString, reservedCharactersPattern, If(replacementCharacter, String.Empty))

    End Function

    ''' <summary>
    ''' Encodes a String for safe use in a URL.
    ''' </summary>
    ''' <param name="thisString">The String to make safe.</param>
    ''' <param name="replaceReservedCharacters">Whether or not to replace additional reserved characters in the String that the System.Uri.EscapeUriString method does not encode.  Defaults to True.</param>
    ''' <returns>The encoded string.</returns>
    ''' <remarks>This extension encodes the String using the recommendations of the W3.org standards with additional optional characters encoded.</remarks>
    <Extension>
    Public Function GetSafeUrl(thisString As String, Optional replaceReservedCharacters As Boolean = True) As String

        ' EscapeUriString runs first, and "%" is not in the list below, so its escapes are not
        ' encoded a second time: "a b&c" becomes "a%20b&c" and then "a%20b%26c".
        Dim urlSafe As String = Uri.EscapeUriString(thisString)

        If (replaceReservedCharacters) Then

            Static replacementTuples As List(Of Tuple(Of Char, String))

            If (replacementTuples Is Nothing) Then
                replacementTuples = _
                    New Tuple(Of Char, String)() _
                    { _
                        Tuple.Create("$"c, "%24"),
                        Tuple.Create("&"c, "%26"),
                        Tuple.Create("+"c, "%2B"),
                        Tuple.Create(","c, "%2C"),
                        Tuple.Create("/"c, "%2F"),
                        Tuple.Create(":"c, "%3A"),
                        Tuple.Create(";"c, "%3B"),
                        Tuple.Create("="c, "%3D"),
                        Tuple.Create("?"c, "%3F"),
                        Tuple.Create("@"c, "%40"),
                        Tuple.Create(" "c, "%20"),
                        Tuple.Create("'"c, "%27"),
                        Tuple.Create("<"c, "%3C"),
                        Tuple.Create(">"c, "%3E"),
                        Tuple.Create("#"c, "%23"),
                        Tuple.Create("{"c, "%7B"),
                        Tuple.Create("}"c, "%7D"),
                        Tuple.Create("|"c, "%7C"),
                        Tuple.Create("\"c, "%5C"),
                        Tuple.Create("^"c, "%5E"),
                        Tuple.Create("~"c, "%7E"),
                        Tuple.Create("["c, "%5B"),
                        Tuple.Create("]"c, "%5D"),
                        Tuple.Create("`"c, "%60")
                    }.ToList()
            End If

            replacementTuples.ForEach(Sub (rc As Tuple(Of Char, String)) urlSafe = urlSafe.Replace(rc.Item1, rc.Item2))

        End If

        Return urlSafe

    End Function

    <Extension()>
    Public Function IsValidEmailAddress(thisString As String, Optional separatorCharacter As Char? = ";"c) As Boolean

        Dim matchOptions As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace

        If (String.IsNullOrWhiteSpace(thisString)) Then Return False

        Dim addresses As String() = If(separatorCharacter.HasValue, _
                                       thisString.Split(separatorCharacter.Value), _
                                       {thisString})

        For Each address In addresses

            If (address.StartsWith("@"c) Or address.EndsWith("@"c)) Then Return False

            ' The last "@" splits local from domain part, so any earlier "@" stays in the local
            ' part and is checked below.
            Dim lastAtSymbolPosition As Integer = address.LastIndexOf("@"c)

            If (lastAtSymbolPosition < 0) Then
                Return False
            End If

            Dim localPart As String = address.Substring(0, lastAtSymbolPosition)
            Dim domainPart As String = address.Substring(lastAtSymbolPosition + 1, (address.Length - (lastAtSymbolPosition + 1)))

            If (String.IsNullOrWhiteSpace(localPart)) Then Return False
            If (String.IsNullOrWhiteSpace(domainPart)) Then Return False


            'Check the local part.
            If (Not Regex.IsMatch(localPart, "^[^\.]+(\.[^\.]+)*$", matchOptions)) Then
                Return False
            End If

            ' An "@" inside the local part passes only if a quoted run containing it appears, as
            ' in "a@b"@example.com.
            If (localPart.Contains("@"c) And Not Regex.IsMatch(localPart, """[^""]*@[^""]*""", matchOptions)) Then
                Return False
            End If


            'Check the domain part.
            If (domainPart.StartsWith("["c) And domainPart.EndsWith("]")) Then
                'This is an address literal in square brackets.
            ElseIf (Not Regex.IsMatch(domainPart, "^[a-z0-9-]+(\.[a-z0-9-]+)*$", matchOptions)) Then
                ' A bracketed literal is accepted without further checks; otherwise the domain
                ' must be letters, digits or hyphens in labels joined by single dots, matched
                ' case-insensitively.
                Return False
            End If

        Next

        ' We are good at this point, the string must pass.
        Return True

    End Function

    <Extension()> _
    Public Function IsValidUrl(thisString As String) As Boolean

        Static urlRegEx As Regex = New Regex("^(https?://|www\.)")

        If String.IsNullOrEmpty(thisString) Then
            Return False
        Else
            Dim trimmedString As String = thisString.Trim()
            Return urlRegEx.IsMatch(trimmedString)
        End If
    End Function

    <Extension()>
    Public Function LeftWithElispis(thisString As String, length As Integer) As String

        If (String.IsNullOrEmpty(thisString)) Then
            Return thisString
        End If

        ' "Hello world" with length 8 gives Left(…, 5) = "Hello" plus "...", so "Hello..."; a
        ' length under 3 passes a negative count to Left, which throws. Strings that already fit
        ' come back unchanged through LeftWithString.
        If (thisString.Length > length) Then
            'subtract 3 to make room for the '...' at the end.
            Return Left(thisString, length - 3).TrimEnd() & "..."
        Else
            Return LeftWithString(thisString, "...", length)
        End If

    End Function

    <Extension()>
    Public Function LeftWithString(thisString As String, valueToAppendOnEnd As String, length As Integer) As String

        If (String.IsNullOrEmpty(thisString)) Then
            Return thisString
        End If

        If (thisString.Length > length) Then
            ' The suffix counts toward length, and trailing spaces are trimmed before it is
            ' appended.
            Return Left(thisString, length - valueToAppendOnEnd.Length).TrimEnd() & valueToAppendOnEnd
        Else
            Return thisString
        End If

    End Function

    ''' <remarks>Useful for adding indents.</remarks>
    <Extension()>
    Public Function Repeat(thisString As String, timesToRepeat As Integer) As String

        If (String.IsNullOrEmpty(thisString) Or timesToRepeat < 1) Then Return String.Empty

        Dim sb As StringBuilder = New StringBuilder(thisString.Length * timesToRepeat)

        ' Inserts timesToRepeat copies in one call into a builder sized for the result: "ab" with
        ' 3 gives "ababab".
        Return sb.Insert(0, thisString, timesToRepeat).ToString()

    End Function

    <Extension()>
    Public Function StartsWithOrEndsWithSquareBrackets(thisString As String) As Boolean

        If String.IsNullOrEmpty(thisString) Then Return False

        ' True when either end holds either bracket: "]x" and "x[" are True, "a[b" is False.
        Return (thisString.StartsWith("["c) Or thisString.EndsWith("["c) Or _
            thisString.StartsWith("]"c) Or thisString.EndsWith("]"c))

    End Function

    ''' <summary>
    ''' Converts a word Or words with No spaces to a space-Seperated Word.
    ''' </summary>
    ''' <param name="thisString">The Pascal-Case String To convert.</param>
    ''' <returns>The new String.</returns>
    <Extension>
    Public Function ToSpaceSeperatedPascalCaseString(thisString As String) As String

        ' Only strings made entirely of runs that each begin with a capital letter are split:
        ' "FirstName" becomes "First Name", "ID" becomes "I D", and "firstName" is returned
        ' unchanged.
        If (Not Regex.IsMatch(thisString, "^([A-Z][^A-Z]*)+$")) Then

            Return thisString

        Else

            Const regexPattern As String = "[A-Z][^A-Z]*"

            Return Regex.Matches(thisString, regexPattern) _
                .OfType(Of Match)() _
                .Select(Function(m As Match) m.Value.Trim) _
                .Aggregate(Function(aggregate As String, iteration As String) aggregate & " " & iteration).Trim

        End If

    End Function

    <Extension>
    Public Function RemoveRichTextFormatting(thisString As String) As String

        ' Matches brace groups that start with a backslash, backslash control words up to a word
        ' boundary plus one optional space, and a final "}"; "\b bold\b0" becomes "bold". Leftover
        ' braces and surrounding whitespace are then trimmed.
        Dim createdFormattingRegex As New Regex("(({\\)(.+?)(})|(\\)(.+?)(\b) ?)|}$")

        If ((Not String.IsNullOrEmpty(thisString)) AndAlso (createdFormattingRegex.IsMatch(thisString))) Then
            Return createdFormattingRegex.Replace(thisString, String.Empty).Trim({"{"c, "}"c}).Trim
        Else
            Return thisString
        End If

    End Function

    <Extension>
    Public Function IsNullOrWhitespace(thisString As String) As Boolean

        ' Lets the check be written as an extension call, which also works on a Nothing string.
        Return String.IsNullOrWhiteSpace(thisString)

    End Function

End Module
