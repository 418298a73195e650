Imports System.Text

Partial Public Module M1
    ' Tag search and tag handling; conversions between OpenXML, XLIFF, the visible tags and HTML.

    '--------------------------------- tag search ---------------------------------

    ' True when tagName stands whole at pos: "<w:p" must not match "<w:pPr" nor "<tu" match "<tuv".
    Private Function isWholeTagAt(ByVal theText As String, ByVal pos As Integer, ByVal tagName As String) As Boolean
        ' A tagName that already ends in ">" or "/" marks its own end, so no boundary check is
        ' needed.
        If tagName.EndsWith(">") Or tagName.EndsWith("/") Then Return True
        ' Mid reads the character just past the match, and past the end of the text it gives "",
        ' which counts as a boundary. Example: "<w:p" found at 5 in "xxxx<w:pPr>" reads "P" at 9,
        ' so the hit is rejected.
        Dim c As String = Mid(theText, pos + tagName.Length, 1)
        Return c = "" OrElse InStr(" >/" & vbTab & vbCr & vbLf, c) > 0
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first whole occurrence of tagName at or after startPos,
    ''' or 0 when there is none. grabTag, grabPairedTag, the entry search and the DOCX code all
    ''' build on it.
    ''' </summary>
    Public Function instrTag(ByVal startPos As Integer, ByVal theText As String, ByVal tagName As String, ByVal compare As CompareMethod, Optional ByVal closingTag As Boolean = False) As Integer
        If theText Is Nothing OrElse Len(tagName) < 1 Then Return 0
        ' closingTag drops the leading "<" and puts "</" in front, so "<w:p" is searched as
        ' "</w:p".
        If closingTag Then tagName = "</" & Mid(tagName, 2)
        ' InStr rejects a start below 1, so the start is clamped.
        If startPos < 1 Then startPos = 1
        Dim p As Integer = InStr(startPos, theText, tagName, compare)
        Do While p > 0
            If isWholeTagAt(theText, p, tagName) Then Return p
            ' A rejected hit resumes one character later, so every candidate in a row such as
            ' "<tuv ... <tu " is tried in turn.
            p = InStr(p + 1, theText, tagName, compare)
        Loop
        Return 0
    End Function

    ''' <summary>
    ''' Reverse counterpart of instrTag. It always compares as text, so case is ignored, and it
    ''' returns 0 when no whole occurrence lies before startPos.
    ''' </summary>
    Public Function instrRevTag(ByVal theText As String, ByVal tagName As String, ByVal startPos As Integer) As Integer
        If theText Is Nothing OrElse Len(tagName) < 1 Then Return 0
        ' InStrRev takes -1 as "search from the end", so an out-of-range start searches the whole
        ' text.
        If startPos < 1 Or startPos > theText.Length Then startPos = -1 '0 = from the end
        Dim p As Integer = InStrRev(theText, tagName, startPos, CompareMethod.Text)
        Do While p > 0
            If isWholeTagAt(theText, p, tagName) Then Return p
            ' Nothing can lie before position 1, so the loop stops instead of calling InStrRev
            ' with a start of 0.
            If p < 2 Then Exit Do
            p = InStrRev(theText, tagName, p - 1, CompareMethod.Text)
        Loop
        Return 0
    End Function

    ' Position of the next real tag ("<" + letter, "/", "!" or "?") at or after fromPos; tagEnd gets its ">".
    ' A comment runs to its "-->". 0 when none.
    Private Function nextTag(ByVal theText As String, ByVal fromPos As Integer, ByRef tagEnd As Integer) As Integer
        ' fromPos must be 1 or more for InStr.
        Dim a As Integer = InStr(fromPos, theText, "<")
        Do While a > 0
            ' The appended space keeps Mid from returning "" when "<" is the last character, so
            ' CChar always gets one character.
            Dim c As Char = CChar(Mid(theText & " ", a + 1, 1))
            ' A "<" followed by a space, digit or other sign, as in "a < b", is plain text and is
            ' skipped.
            If Char.IsLetter(c) Or c = "/"c Or c = "!"c Or c = "?"c Then
                If Mid(theText, a, 4) = "<!--" Then
                    ' InStr finds the first "-" of "-->", and adding 2 moves tagEnd onto its ">".
                    tagEnd = InStr(a + 4, theText, "-->")
                    If tagEnd > 0 Then tagEnd += 2
                Else
                    tagEnd = InStr(a, theText, ">")
                End If
                ' An opening with no closing ">" ends the scan with 0, so callers keep the rest as
                ' text.
                If tagEnd = 0 Then Return 0
                Return a
            End If
            a = InStr(a + 1, theText, "<")
        Loop
        Return 0
    End Function

    ' "<g id=""1"">" gives "g", "</g>" gives "/g", a comment gives "!--".
    Private Function tagNameOf(ByVal theTag As String) As String
        If theTag.StartsWith("<!--") Then Return "!--"
        Dim i As Integer = 2
        ' The loop runs up to a space, ">", "/" or line break. A "/" right after "<" is taken into
        ' the name, so closing tags keep it.
        Do While i <= theTag.Length AndAlso InStr(" >/" & vbTab & vbCr & vbLf, Mid(theTag, i, 1)) = 0 Or i = 2 And Mid(theTag, i, 1) = "/"
            i += 1
        Loop
        ' Example: for "</g>" the loop stops at i = 4 on ">", and Mid(theTag, 2, 2) gives "/g".
        ' The name is lowercased, so callers compare against lowercase names.
        Return Mid(theTag, 2, i - 2).ToLower
    End Function

    ''' <summary>
    ''' Returns the opening tag from its "&lt;" to its first "&gt;", and sets foundPos to its
    ''' position. When the tag or its "&gt;" is missing, it returns "" and foundPos is 0.
    ''' </summary>
    Public Function grabTag(ByVal theText As String, ByVal tagStart As String, ByRef foundPos As Integer, ByVal startPos As Integer, ByVal compare As CompareMethod) As String
        Dim p As Integer = instrTag(startPos, theText, tagStart, compare)
        Dim e As Integer = 0
        If p > 0 Then e = InStr(p, theText, ">")
        If e = 0 Then foundPos = 0 : Return ""
        foundPos = p
        Return Mid(theText, p, e - p + 1)
    End Function

    ''' <summary>
    ''' Returns the whole element from its "&lt;" through the "&gt;" of the matching closing tag,
    ''' or, with contentOnly, only what lies between the two tags. foundPos is set only on success
    ''' and is 0 otherwise.
    ''' </summary>
    Public Function grabPairedTag(ByVal theText As String, ByVal tagStart As String, ByRef foundPos As Integer, ByVal startPos As Integer, ByVal contentOnly As Boolean) As String
        foundPos = 0
        Dim p As Integer = instrTag(startPos, theText, tagStart, CompareMethod.Text)
        If p = 0 Then Return ""
        Dim e As Integer = InStr(p, theText, ">")
        If e = 0 Then Return ""
        ' Trim lets callers pass "<w:p " with a trailing space; the closing tag then becomes
        ' "</w:p".
        Dim closeTag As String = "</" & Mid(tagStart.Trim, 2)
        ' A self-closing tag such as "<x/>" has no content and no closing tag.
        If Mid(theText, e - 1, 1) = "/" Then 'an empty element
            foundPos = p
            If contentOnly Then Return ""
            Return Mid(theText, p, e - p + 1)
        End If
        ' nested elements of the same name are counted, so the closing tag is the matching one
        Dim depth As Integer = 1
        Dim pos As Integer = e + 1
        Dim nextOpen As Integer, nextClose As Integer, k As Integer
        Do
            ' Each pass compares the next closing tag with the next opening tag of the same name
            ' after pos. Example: "<g>a<g>b</g>c</g>" goes to depth 2 at 5, back to 1 at 9, and to
            ' 0 at 14, so the content is "a<g>b</g>c".
            nextClose = instrTag(pos, theText, closeTag, CompareMethod.Text)
            ' With no matching close the element counts as unclosed, and "" is returned.
            If nextClose = 0 Then Return ""
            nextOpen = instrTag(pos, theText, tagStart.Trim, CompareMethod.Text)
            If nextOpen > 0 And nextOpen < nextClose Then
                k = InStr(nextOpen, theText, ">")
                ' A nested self-closing element does not raise depth, since it has no closing tag
                ' to match.
                If Mid(theText, k - 1, 1) <> "/" Then depth += 1
                pos = k + 1
            Else
                depth -= 1
                ' pos moves past the closing tag's ">". If that ">" is missing, InStr gives 0 and
                ' pos becomes 1, which ends the loop and makes the result "".
                pos = InStr(nextClose, theText, ">") + 1
                If depth = 0 Or pos = 1 Then Exit Do
            End If
        Loop
        If pos = 1 Then Return ""
        foundPos = p
        ' The content runs from just after the opening ">" to just before the closing tag that
        ' brought depth to 0.
        If contentOnly Then Return Mid(theText, e + 1, nextClose - e - 1)
        Return Mid(theText, p, pos - p)
    End Function

    ''' <summary>
    ''' Checks each tagStart opening tag in turn for attributeWithValue as a plain substring. It
    ''' returns the content of the first element whose opening tag has it, or "" when none does.
    ''' </summary>
    Public Function grabInnerPairedTagWithAttribute(ByVal theText As String, ByVal tagStart As String, ByVal attributeWithValue As String) As String
        Dim fp As Integer
        Dim p As Integer = instrTag(1, theText, tagStart, CompareMethod.Text)
        Do While p > 0
            If InStr(grabTag(theText, tagStart, fp, p, CompareMethod.Text), attributeWithValue) > 0 Then
                ' grabPairedTag starts at p, so it pairs the very occurrence whose opening tag
                ' matched.
                Return grabPairedTag(theText, tagStart, fp, p, True)
            End If
            p = instrTag(p + 1, theText, tagStart, CompareMethod.Text)
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' Checks each tagStart opening tag in turn for the attribute text, using compare. It returns
    ''' the first tag that contains it, or only the attribute's value when valueOnly is set, and ""
    ''' when no tag has it.
    ''' </summary>
    Public Function grabTagIfHasAttribute(ByVal theText As String, ByVal tagStart As String, ByVal attribute As String, ByVal valueOnly As Boolean, ByVal compare As CompareMethod) As String
        Dim fp As Integer
        Dim p As Integer = 1
        Dim theTag As String = grabTag(theText, tagStart, fp, p, compare)
        Do While fp > 0
            Dim a As Integer = InStr(1, theTag, attribute, compare)
            If a > 0 Then
                If Not valueOnly Then Return theTag
                ' the attribute may be given as " w:val=""" or as " href="
                a += attribute.Length
                ' The last character of the attribute tells how it was given. If it ends in a
                ' quote, the value starts right after it and ends at the same quote.
                Dim q As String = Mid(attribute, attribute.Length, 1)
                If q <> """" And q <> "'" Then
                    ' Given as a bare name, the search skips to just after the next "="; given
                    ' with its "=", a already stands on the value.
                    If q <> "=" Then a = InStr(a, theTag, "=") + 1
                    q = Mid(theTag, a, 1)
                    ' An unquoted value ends at the next space, or at ">" when no space follows.
                    ' Example: "<a href=x/>" with " href=" gives a on "x" and b on ">"; the "/" is
                    ' dropped and "x" remains.
                    If q = """" Or q = "'" Then a += 1 Else q = " "
                End If
                Dim b As Integer = InStr(a, theTag, q)
                If b = 0 Then b = InStr(a, theTag, ">")
                If b > 0 AndAlso Mid(theTag, b - 1, 1) = "/" And q = " " Then b -= 1
                Return Mid(theTag, a, b - a)
            End If
            ' The next search starts one past the last tag found, so the same tag is not read
            ' again.
            p = fp + 1
            theTag = grabTag(theText, tagStart, fp, p, compare)
        Loop
        Return ""
    End Function

    ' Value of attributeName in a tag (name="value") or a CSS list (name: value;).
    Public Function getAttributeByName(ByVal theTagOrCss As String, ByVal attributeName As String) As String
        ' The search ignores case. A hit counts only when it is preceded by the start, a space,
        ' "<", ";", a quote or a tab, and followed, after spaces, by "=" or ":". So "id" is
        ' rejected inside "data-id=".
        Dim i As Integer = InStr(1, theTagOrCss, attributeName, CompareMethod.Text)
        Do While i > 0
            Dim j As Integer = i + attributeName.Length
            Dim prev As String = If(i > 1, Mid(theTagOrCss, i - 1, 1), "")
            Do While Mid(theTagOrCss, j, 1) = " " : j += 1 : Loop
            If (i = 1 OrElse InStr(" <;""'" & vbTab, prev) > 0) AndAlso InStr("=:", Mid(theTagOrCss, j, 1)) > 0 Then
                j += 1
                Do While Mid(theTagOrCss, j, 1) = " " : j += 1 : Loop
                ' A quoted value runs to the same quote, and a missing closing quote takes the
                ' rest of the text. An unquoted value stops at a space, ";", ">", "/" or tab, so
                ' "color: red;" gives "red".
                Dim q As String = Mid(theTagOrCss, j, 1)
                Dim k As Integer
                If q = """" Or q = "'" Then
                    j += 1
                    k = InStr(j, theTagOrCss, q)
                Else
                    k = j
                    Do While k <= theTagOrCss.Length AndAlso InStr(" ;>/" & vbTab, Mid(theTagOrCss, k, 1)) = 0 : k += 1 : Loop
                End If
                ' InStr gives 0 when the quote never closes, so the value then runs to the end.
                If k = 0 Then k = theTagOrCss.Length + 1
                Return Mid(theTagOrCss, j, k - j).Trim
            End If
            i = InStr(i + 1, theTagOrCss, attributeName, CompareMethod.Text)
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' Like instrTag, but for words: the characters just before and just after the match must each
    ''' be the text edge or a character in theWordBorder. It returns 0 for empty text or an empty
    ''' word.
    ''' </summary>
    Public Function instrWholeWord(ByVal startPos As Integer, ByVal theText As String, ByVal theWord As String, Optional ByVal compare As CompareMethod = CompareMethod.Binary) As Integer
        If Len(theText) = 0 Or Len(theWord) = 0 Then Return 0
        If startPos < 1 Then startPos = 1
        Dim p As Integer = InStr(startPos, theText, theWord, compare)
        Do While p > 0
            If (p = 1 OrElse InStr(theWordBorder, Mid(theText, p - 1, 1)) > 0) AndAlso
                (p + theWord.Length > theText.Length OrElse InStr(theWordBorder, Mid(theText, p + theWord.Length, 1)) > 0) Then Return p
            p = InStr(p + 1, theText, theWord, compare)
        Loop
        Return 0
    End Function

    ' Entry boundaries of the current file format (startEntryTag / endEntryTag: "<tu", "<trans-unit", vbLf...).
    Public Function posStartTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If Len(startEntryTag) = 0 Or Len(theText) = 0 Then Return 0
        If fromPos < 1 Then fromPos = 1
        If fromPos > theText.Length Then Return 0
        ' A tag-shaped marker uses whole-tag matching, so "<tu" skips "<tuv". Any other marker is
        ' a plain case-sensitive substring.
        If startEntryTag.StartsWith("<") Then Return instrTag(fromPos, theText, startEntryTag, CompareMethod.Binary)
        Return InStr(fromPos, theText, startEntryTag)
    End Function

    Public Function posRevStartTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If Len(startEntryTag) = 0 Or Len(theText) = 0 Then Return 0
        ' instrRevTag clamps an out-of-range start itself.
        If startEntryTag.StartsWith("<") Then Return instrRevTag(theText, startEntryTag, fromPos)
        If fromPos < 1 Or fromPos > theText.Length Then fromPos = -1
        Return InStrRev(theText, startEntryTag, fromPos)
    End Function

    Public Function posEndTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If Len(endEntryTag) = 0 Or Len(theText) = 0 Then Return 0
        If fromPos < 1 Then fromPos = 1
        If fromPos > theText.Length Then Return 0
        ' The end marker is always a plain substring, even when it looks like a tag.
        Return InStr(fromPos, theText, endEntryTag)
    End Function

    Public Function posRevEndTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If Len(endEntryTag) = 0 Or Len(theText) = 0 Then Return 0
        ' -1 makes InStrRev search from the end of the text.
        If fromPos < 1 Or fromPos > theText.Length Then fromPos = -1
        Return InStrRev(theText, endEntryTag, fromPos)
    End Function

    '--------------------------------- removing tags ---------------------------------

    ' Deletes the WFC codes "&" + code ... ";" ("&tA;", "&f=...;", "&pB;") for each code letter of tagChars.
    Public Sub DeleteTagsFromString(ByRef theText As String, ByVal tagChars As String)
        If theText Is Nothing Then theText = "" : Exit Sub
        ' "=" in tagChars is dropped, so "f=" works the same as "f".
        For Each c As Char In tagChars.Replace("=", "")
            Dim p As Integer = InStr(theText, "&" & c)
            Do While p > 0
                Dim e As Integer = InStr(p, theText, ";")
                If e = 0 Then Exit Do
                Dim code As String = Mid(theText, p, e - p + 1)
                ' A candidate that holds a space or tab is ordinary text with an ampersand, as in
                ' "& so on;". It is kept, and the search moves one character on.
                If InStr(code, " ") + InStr(code, vbTab) = 0 Then
                    ' After a cut p stays where it is, so a code that slid into place right there
                    ' is checked next.
                    theText = Mid(theText, 1, p - 1) & Mid(theText, e + 1)
                Else
                    p += 1
                End If
                p = InStr(p, theText, "&" & c)
            Loop
        Next
    End Sub

    Public Function removeWFCTags(ByVal theSeg As String) As String
        ' Only the "t" and "f" codes are removed; "&pA;"-style number codes stay.
        DeleteTagsFromString(theSeg, "tf")
        Return theSeg
    End Function

    ' Strips the visible tags (lessThan n moreThan). removeAll also drops any other lessThan...moreThan span.
    Public Function removePlusToolsTags(ByVal theSeg As String, ByVal removeAll As Boolean) As String
        If theSeg Is Nothing Then Return ""
        Dim a As Integer = InStr(theSeg, lessThan)
        Do While a > 0
            Dim b As Integer = InStr(a, theSeg, moreThan)
            If b = 0 Then Exit Do
            ' A span counts as a visible tag only when its closing mark lies within four
            ' characters of the opening, as with a tag number of up to three digits. Longer spans
            ' stay unless removeAll is set.
            If removeAll Or b < a + 5 Then
                ' a tag between two words leaves a space so the words stay apart
                If a > 1 AndAlso Mid(theSeg, a - 1, 1) <> " " And Mid(theSeg, b + 1, 1) <> " " And Not removeAll Then
                    theSeg = Mid(theSeg, 1, a - 1) & " " & Mid(theSeg, b + 1)
                Else
                    theSeg = Mid(theSeg, 1, a - 1) & Mid(theSeg, b + 1)
                End If
                ' After a cut the search restarts at a, since the following character now sits
                ' there.
                a = InStr(a, theSeg, lessThan)
            Else
                a = InStr(a + 1, theSeg, lessThan)
            End If
        Loop
        ' Spaces that were left or added around cut tags collapse to one.
        If InStr(theSeg, "  ") > 0 Then StripMultipleSpaces(theSeg)
        Return theSeg.Trim
    End Function

    ' Removes the HTML tags whose name is not in allowedTags (",<button,</button,<span,...").
    Public Sub removeNonPlusToolsTags(ByRef theSeg As String, ByRef badTagFound As Boolean, ByVal allowedTags As String)
        If theSeg Is Nothing Then theSeg = "" : Exit Sub
        Dim e As Integer
        ' nextTag gives each tag's start and end; a comment counts as one tag, which tagNameOf
        ' names "!--".
        Dim a As Integer = nextTag(theSeg, 1, e)
        Do While a > 0
            ' The name is looked up in the list as ",<" + name + ",", ignoring case. Closing tags
            ' keep their "/", so they need their own entries. With "," alone, every tag goes.
            If InStr(1, allowedTags, ",<" & tagNameOf(Mid(theSeg, a, e - a + 1)) & ",", CompareMethod.Text) = 0 Then
                theSeg = Mid(theSeg, 1, a - 1) & Mid(theSeg, e + 1)
                badTagFound = True
                ' After a cut the next tag is searched from a, where the following text now
                ' starts.
                a = nextTag(theSeg, a, e)
            Else
                a = nextTag(theSeg, e + 1, e)
            End If
        Loop
    End Sub

    ' Removes the comments that protect content (skeleton "<!--WFX...XFW-->" and the like).
    Public Sub removeProtections(ByRef theSeg As String)
        Dim a As Integer = InStr(theSeg, "<!--")
        Do While a > 0
            Dim b As Integer = InStr(a + 4, theSeg, "-->")
            ' A comment with no "-->" ends the loop and stays in the text.
            If b = 0 Then Exit Do
            ' b + 3 skips the whole "-->".
            theSeg = Mid(theSeg, 1, a - 1) & Mid(theSeg, b + 3)
            a = InStr(a, theSeg, "<!--")
        Loop
    End Sub

    ' Unwraps the tagStart elements whose id is idValue, keeping their content.
    Public Sub removeTagById(ByRef theHtml As String, ByVal tagStart As String, ByVal idValue As String)
        Dim fp As Integer
        Dim p As Integer = instrTag(1, theHtml, tagStart, CompareMethod.Text)
        Do While p > 0
            ' Only the id attribute is compared, and the match must be exact.
            If getAttributeByName(grabTag(theHtml, tagStart, fp, p, CompareMethod.Text), "id") = idValue Then
                Dim whole As String = grabPairedTag(theHtml, tagStart, fp, p, False)
                ' An element with no matching close ends the loop and leaves the text as it is.
                If whole.Length = 0 Then Exit Do
                ' The element is replaced by its content. p stays put, so the next search starts
                ' on the unwrapped content and also finds matching elements nested inside it.
                theHtml = Mid(theHtml, 1, p - 1) & grabPairedTag(theHtml, tagStart, fp, p, True) & Mid(theHtml, p + whole.Length)
            Else
                p += 1
            End If
            p = instrTag(p, theHtml, tagStart, CompareMethod.Text)
        Loop
    End Sub

    ' Only letters are kept, so proper names can be compared.
    Public Sub removeNonLiterals(ByRef theSeg As String)
        ' Every non-letter becomes a space, then the spaces collapse and the ends are trimmed.
        ' Example: "O'Brien, J." gives "O Brien J".
        Dim sb As New StringBuilder(theSeg.Length)
        For Each c As Char In theSeg
            If Char.IsLetter(c) Then sb.Append(c) Else sb.Append(" "c)
        Next
        theSeg = sb.ToString
        StripMultipleSpaces(theSeg)
        theSeg = theSeg.Trim
    End Sub

    ' Equations match whatever spacing surrounds their operators.
    Public Sub noWhiteSpaceInAround(ByRef theSeg As String)
        For Each op As String In {"=", "+", "×", "÷", "±", "≤", "≥", "<", ">"}
            If InStr(theSeg, op) > 0 Then
                ' Example: "a = b + c" becomes "a=b+c"; a space that is not next to an operator is
                ' left alone.
                ReplaceIfFound(theSeg, " " & op, op, CompareMethod.Binary)
                ReplaceIfFound(theSeg, op & " ", op, CompareMethod.Binary)
            End If
        Next
    End Sub

    ' Numbers become placeholder + letter + ";" ("&pA;", "&pB;"...), as in makeSegRawNoNumbers.
    Public Sub substituteNumbers(ByVal placeholder As String, ByRef theSeg As String)
        ' Inside a visible tag, from lessThan to moreThan, digits are kept, so tag numbers are
        ' never replaced.
        If theSeg Is Nothing Then Exit Sub
        Dim sb As New StringBuilder
        Dim k As Integer = 0
        Dim i As Integer = 1
        Dim inTag As Boolean = False
        Do While i <= theSeg.Length
            Dim c As String = Mid(theSeg, i, 1)
            If c = lessThan Then inTag = True
            If c = moreThan Then inTag = False
            If Not inTag AndAlso listOfNumbers.IndexOf(c) > -1 Then
                i += 1
                ' A number runs on over digits, and over a "." or "," only when a digit follows.
                ' Example: "3.14 and 2." gives placeholder + "A;" for "3.14" and placeholder +
                ' "B;" for "2", and the final "." stays.
                Do While i <= theSeg.Length AndAlso (listOfNumbers.IndexOf(Mid(theSeg, i, 1)) > -1 OrElse
                        (".,".IndexOf(Mid(theSeg, i, 1)) > -1 AndAlso i < theSeg.Length AndAlso listOfNumbers.IndexOf(Mid(theSeg, i + 1, 1)) > -1))
                    i += 1
                Loop
                ' Chr(65 + k) gives the letters in order from "A", one per number found.
                sb.Append(placeholder & Chr(65 + k) & ";")
                k += 1
            Else
                sb.Append(c)
                i += 1
            End If
        Loop
        theSeg = sb.ToString
    End Sub

    ' QAD = quotes, apostrophes, dashes: each becomes ChrW(6); collect keeps the originals in qads.
    Public Sub anodizeQADs(ByRef theSeg As String, ByRef qads As String, ByVal collect As Boolean)
        For Each m As System.Text.RegularExpressions.Match In myRegexQAD.Matches(theSeg)
            If collect Then qads &= m.Value
            ' m.Index is 0-based, hence the + 1. The Mid statement overwrites a single character
            ' in place, so the length never changes and the later match indexes stay valid.
            Mid(theSeg, m.Index + 1, 1) = ChrW(6)
        Next
    End Sub

    '--------------------------------- placing tags (fixTags) ---------------------------------

    ' The visible tags of a segment, in order.
    Private Function visibleTagsOf(ByVal theSeg As String) As List(Of String)
        ' Collects the same short spans that removePlusToolsTags treats as visible tags, in order
        ' and with duplicates.
        Dim tags As New List(Of String)
        Dim a As Integer = InStr(theSeg, lessThan)
        Do While a > 0
            Dim b As Integer = InStr(a, theSeg, moreThan)
            If b = 0 Then Exit Do
            If b < a + 5 Then tags.Add(Mid(theSeg, a, b - a + 1))
            a = InStr(a + 1, theSeg, lessThan)
        Loop
        Return tags
    End Function

    ' Each tag of the MT output missing in newTarget goes next to the same word as in the MT output:
    ' after the word it follows when it sticks to it, else before the word that follows it.
    Public Sub tryToFixAllTags(ByVal mtTarget As String, ByRef newTarget As String)
        ' Only tags missing from newTarget are placed. Each one is located by its first occurrence
        ' in mtTarget.
        For Each t As String In visibleTagsOf(mtTarget)
            If InStr(newTarget, t) > 0 Then Continue For
            Dim p As Integer = InStr(mtTarget, t)
            ' A tag that has only tags before it in the MT output goes at the very start.
            If removePlusToolsTags(Mid(mtTarget, 1, p - 1), True).Length = 0 Then
                newTarget = t & newTarget
                Continue For
            End If
            ' The words come from the MT text with its tags turned into spaces, so the last word
            ' before the tag and the first word after it are plain words.
            Dim before() As String = Split(removePlusToolsTags(Mid(mtTarget, 1, p - 1), False), " ")
            Dim wordBefore As String = before(before.Length - 1)
            Dim wordAfter As String = Split(removePlusToolsTags(Mid(mtTarget, p + t.Length), False), " ")(0)
            For n As Integer = 1 To 2
                ' Pass 1 tries the word before when the tag touches it, and the word after when a
                ' space comes before the tag; pass 2 tries the other word. Example: in "the
                ' <1>cat" pass 1 looks for "cat", and pass 2 looks for "the".
                Dim useBefore As Boolean = (n = 1) = (Mid(mtTarget, p - 1, 1) <> " ")
                Dim w As String = If(useBefore, wordBefore, wordAfter)
                Dim k As Integer = 0
                ' One-character words are never used as anchors; k stays 0 and the next pass is
                ' tried.
                If w.Length > 1 Then k = instrWholeWord(1, newTarget, w)
                If k > 0 Then
                    ' Anchored on the word before, the tag goes right after that word; otherwise
                    ' it goes right before the word after.
                    If useBefore Then k += w.Length
                    newTarget = Mid(newTarget, 1, k - 1) & t & Mid(newTarget, k)
                    Exit For
                End If
            Next
        Next
    End Sub

    ' Tags still missing go at the start when they start the MT output (or the source), else at the end.
    Public Sub finalizeFixTags(ByVal mtTarget As String, ByRef newTarget As String)
        ' Without any visible tag in the MT output, the tags and their order come from
        ' sourceAsSeenInBrowser.
        If InStr(mtTarget, lessThan) = 0 Then mtTarget = sourceAsSeenInBrowser
        For Each t As String In visibleTagsOf(mtTarget)
            If InStr(newTarget, t) > 0 Then Continue For
            ' A tag goes first when only tags precede its first occurrence; any other tag is
            ' appended at the end.
            If Trim(removePlusToolsTags(Mid(mtTarget, 1, InStr(mtTarget, t) - 1), True)).Length = 0 Then
                newTarget = t & newTarget
            Else
                newTarget &= t
            End If
        Next
    End Sub

    '--------------------------------- find/replace protection ---------------------------------

    ' Each tag becomes ChrW(5) + its inner characters moved into the private use area + ChrW(5),
    ' so a find/replace cannot touch it.
    Public Sub escapeTagsInString(ByRef theText As String)
        Dim e As Integer
        Dim a As Integer = nextTag(theText, 1, e)
        Do While a > 0
            Dim sb As New StringBuilder(ChrW(5))
            ' Example: "<b>" becomes ChrW(5) & ChrW(&HE062) & ChrW(5), so a search for "b" no
            ' longer finds the tag name.
            For Each c As Char In Mid(theText, a + 1, e - a - 1)
                ' Characters at &H1000 or above are kept as they are; restoreTagsInString shifts
                ' back only &HE000 to &HEFFF.
                If AscW(c) < &H1000 Then sb.Append(ChrW(&HE000 + AscW(c))) Else sb.Append(c)
            Next
            sb.Append(ChrW(5))
            theText = Mid(theText, 1, a - 1) & sb.ToString & Mid(theText, e + 1)
            ' The protected tag is sb.Length characters long, so the search resumes right after
            ' it.
            a = nextTag(theText, a + sb.Length, e)
        Loop
    End Sub

    Public Sub restoreTagsInString(ByRef theText As String)
        If theText Is Nothing Then Exit Sub
        Dim a As Integer = InStr(theText, ChrW(5))
        Do While a > 0
            ' ChrW(5) marks are paired in order; a lone mark ends the loop.
            Dim b As Integer = InStr(a + 1, theText, ChrW(5))
            If b = 0 Then Exit Do
            Dim sb As New StringBuilder("<")
            For Each c As Char In Mid(theText, a + 1, b - a - 1)
                If AscW(c) >= &HE000 And AscW(c) < &HF000 Then sb.Append(ChrW(AscW(c) - &HE000)) Else sb.Append(c)
            Next
            sb.Append(">")
            theText = Mid(theText, 1, a - 1) & sb.ToString & Mid(theText, b + 1)
            a = InStr(a + sb.Length, theText, ChrW(5))
        Loop
    End Sub

    '--------------------------------- OpenXML <-> XLIFF ---------------------------------

    Private Function escapeCodes(ByVal theCodes As String) As String
        ' "&" is replaced first, so the entities made after it are not escaped again.
        Return theCodes.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    Private Function unescapeCodes(ByVal theCodes As String) As String
        ' "&amp;" is replaced last, so "&amp;lt;" becomes "&lt;" and not "<".
        Return theCodes.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&amp;", "&")
    End Function

    ' Every run of WordML tags between two pieces of text becomes one <ph> holding the escaped markup.
    ' Ids count from 0, as addToDocumentToTranslate reads them back from 0 (keepIds).
    Public Function tagOpenXMLSegment_To_XLIFF(ByVal theSeg As String) As String
        Dim sb As New StringBuilder
        Dim id As Integer = 0
        Dim p As Integer = 1
        Dim e As Integer, e2 As Integer
        Dim a As Integer = nextTag(theSeg, p, e)
        Do While a > 0
            sb.Append(Mid(theSeg, p, a - p))
            ' A tag that starts right after the previous ">" joins the run. Example:
            ' "A</w:t></w:r><w:r><w:t>B" gives A, then one ph with id 0 holding the four escaped
            ' tags, then B.
            Do While nextTag(theSeg, e + 1, e2) = e + 1
                e = e2
            Loop
            sb.Append("<ph id=""" & id & """>" & escapeCodes(Mid(theSeg, a, e - a + 1)) & "</ph>")
            id += 1
            p = e + 1
            a = nextTag(theSeg, p, e)
        Loop
        ' Text after the last tag is added, so a segment without tags comes back unchanged.
        sb.Append(Mid(theSeg, p))
        Return sb.ToString
    End Function

    ' XLIFF inline tags back to the original markup: <ph>, <bpt>, <ept>, <it> give their native code,
    ' <g>, <x/>, <bx/>, <ex/>, <mrk> carry none and go; other tags (skeleton XML) stay.
    ' Unless keepProtected, the fields protected by replaceField are restored.
    Public Function untagXLIFF_to_XML(ByVal theSeg As String, ByVal keepProtected As Boolean) As String
        If theSeg Is Nothing Then Return ""
        Dim sb As New StringBuilder
        Dim p As Integer = 1
        Dim e As Integer
        Dim a As Integer = nextTag(theSeg, p, e)
        Do While a > 0
            sb.Append(Mid(theSeg, p, a - p))
            Dim theTag As String = Mid(theSeg, a, e - a + 1)
            Dim name As String = tagNameOf(theTag)
            Select Case name
                Case "ph", "bpt", "ept", "it"
                    Dim c As Integer = 0
                    ' The code between the opening tag and its first closing tag is unescaped and
                    ' written out. e moves onto the ">" of that closing tag, at c + name length +
                    ' 2. A self-closing or unclosed tag adds nothing.
                    If Not theTag.EndsWith("/>") Then c = InStr(e, theSeg, "</" & name & ">", CompareMethod.Text)
                    If c > 0 Then
                        sb.Append(unescapeCodes(Mid(theSeg, e + 1, c - e - 1)))
                        e = c + name.Length + 2
                    End If
                Case "g", "/g", "x", "bx", "ex", "mrk", "/mrk"
                Case Else
                    sb.Append(theTag)
            End Select
            p = e + 1
            a = nextTag(theSeg, p, e)
        Loop
        sb.Append(Mid(theSeg, p))
        theSeg = sb.ToString
        If Not keepProtected Then
            ' A protected field is a comment that opens with "<!--" and one marker character, and
            ' ends with ChrW(&H169D) & "-->". Its inner text is mapped back, and the comment marks
            ' are dropped.
            a = InStr(theSeg, "<!--᚜")
            Do While a > 0
                e = InStr(a, theSeg, ChrW(&H169D) & "-->")
                If e = 0 Then Exit Do
                Dim f As String = Mid(theSeg, a + 5, e - a - 5)
                ListReplace(f, "ᚙ:<,ᚚ:>,᚛:=", CompareMethod.Binary)
                f = f.Replace("ᚘ", softBreak).Replace(ChrW(&H169E), ":")
                ' e + 4 skips the end character and "-->".
                theSeg = Mid(theSeg, 1, a - 1) & f & Mid(theSeg, e + 4)
                ' The search resumes after the restored text, so that text is not scanned again.
                a = InStr(a + f.Length, theSeg, "<!--᚜")
            Loop
        End If
        Return theSeg
    End Function

    ' Removes the redundant revision ids and proofing marks of a DOCX paragraph and joins neighbouring
    ' runs with the same properties, so they do not become tags.
    Public Sub removeRedundantAttributes(ByRef thePar As String, ByVal isNotTranslatable As Boolean)
        thePar = System.Text.RegularExpressions.Regex.Replace(thePar, " w:rsid[A-Za-z]*=""[^""]*""", "")
        thePar = System.Text.RegularExpressions.Regex.Replace(thePar, "<w:proofErr [^>]*/>|<w:lastRenderedPageBreak/>", "")
        thePar = Replace(thePar, "<w:rPr></w:rPr>", "")
        If isNotTranslatable Then Exit Sub
        Dim joint As String = "</w:t></w:r>"
        ' A joint is a place where one run's text closes and the next run begins at once.
        Dim j As Integer = InStr(thePar, joint & "<w:r")
        Do While j > 0
            ' r1 is the start of the run that the joint closes, and t1 is its text tag.
            Dim r1 As Integer = instrRevTag(thePar, "<w:r", j)
            Dim t1 As Integer = instrTag(r1, thePar, "<w:t", CompareMethod.Binary)
            Dim e2 As Integer = InStr(j + joint.Length, thePar, ">")
            Dim t2 As Integer = instrTag(j + joint.Length, thePar, "<w:t", CompareMethod.Binary)
            If t2 > 0 Then e2 = InStr(t2, thePar, ">")
            ' head2 is the second run's opening up to the ">" of its "<w:t" tag: the run start,
            ' its properties and its text tag.
            Dim head2 As String = Mid(thePar, j + joint.Length, e2 - j - joint.Length + 1)
            ' the same run start (properties and text tag) on both sides: the joint goes
            If r1 > 0 And t1 > 0 And t1 < j And t2 > 0 AndAlso Mid(thePar, r1, InStr(t1, thePar, ">") - r1 + 1) = head2 _
                AndAlso InStr(head2, "</w:r>") = 0 Then
                thePar = Mid(thePar, 1, j - 1) & Mid(thePar, e2 + 1)
                ' The search restarts at r1, so a third equal run joins the same merged run.
                j = InStr(r1, thePar, joint & "<w:r")
            Else
                j = InStr(j + 1, thePar, joint & "<w:r")
            End If
        Loop
    End Sub

    ' Segments one DOCX XML part: each paragraph goes through segmentOpenXml, the XML between
    ' paragraphs is kept in skeleton comments.
    Public Sub XML_to_XLIFF(ByRef xmlText As String, ByVal chunkIndex As Integer, ByVal docPath As String)
        Solnorix.ToolStripStatusLabel1.Text = "Converting " & xmlChunks(chunkIndex, 1) & " of " & IO.Path.GetFileName(docPath)
        Dim sb As New StringBuilder
        Dim segmentedPar As String = ""
        Dim fp As Integer
        Dim p As Integer = 1
        ' Whole-tag matching keeps "<w:pPr" from being taken for a paragraph, and grabPairedTag
        ' pairs nested paragraphs.
        Dim a As Integer = instrTag(p, xmlText, "<w:p", CompareMethod.Binary)
        Do While a > 0
            Dim thePar As String = grabPairedTag(xmlText, "<w:p", fp, a, False)
            ' An unclosed paragraph ends the loop, and the rest of the part goes into the last
            ' skeleton comment.
            If thePar.Length = 0 Then Exit Do
            ' The XML between paragraphs goes into a "<!--WFX...XFW-->" comment and a line break;
            ' XLIFF_to_XML opens the comment and removes the line breaks.
            If a > p Then sb.Append("<!--WFX" & Mid(xmlText, p, a - p) & "XFW-->" & vbCrLf)
            catTool.segmentOpenXml(thePar, segmentedPar)
            sb.Append(segmentedPar)
            ' p moves just past the paragraph, so the next "<w:p" search and the next skeleton
            ' start there.
            p = a + thePar.Length
            a = instrTag(p, xmlText, "<w:p", CompareMethod.Binary)
        Loop
        If p <= xmlText.Length Then sb.Append("<!--WFX" & Mid(xmlText, p) & "XFW-->" & vbCrLf)
        xmlText = sb.ToString
        ' The first part opens the XLIFF: its header gives the type and languages that guessFileType
        ' reads, and <!--WFN...NFW--> the original document's path.
        If chunkIndex = 0 Then xmlText = "<?xml version=""1.0"" encoding=""UTF-8""?><xliff version=""1.2""><file original=""" & IO.Path.GetFileName(docPath) & """ source-language=""" & flObject(fileChannel).bSourceLang & """ target-language=""" & flObject(fileChannel).bTargetLang & """ datatype=""x-docx""><!--WFN" & docPath & "NFW--><body>" & vbCrLf & xmlText
    End Sub

    ' Back from XLIFF: each trans-unit gives way to its target (its source while untranslated), the
    ' inline tags return to WordML and the skeleton comments are opened.
    Public Sub XLIFF_to_XML(ByRef theText As String)
        Dim sb As New StringBuilder
        Dim fp As Integer
        Dim p As Integer = 1
        Dim a As Integer = instrTag(p, theText, "<trans-unit", CompareMethod.Binary)
        Do While a > 0
            ' Each trans-unit is taken whole, and the text between units is copied as it is.
            Dim unit As String = grabPairedTag(theText, "<trans-unit", fp, a, False)
            If unit.Length = 0 Then Exit Do
            sb.Append(Mid(theText, p, a - p))
            Dim content As String = grabPairedTag(unit, "<target", fp, 1, True)
            ' A target holding only allWhite characters counts as untranslated.
            If content.Trim(allWhite).Length = 0 Then content = grabPairedTag(unit, "<source", fp, 1, True)
            sb.Append(content)
            ' a segment's tail tag stays in the unit, after its target
            fp = InStr(InStrRev(unit, "</target>") + 1, unit, "<!--WFX")
            If fp > 0 Then sb.Append(Mid(unit, fp, InStrRev(unit, "XFW-->") + 6 - fp))
            p = a + unit.Length
            a = instrTag(p, theText, "<trans-unit", CompareMethod.Binary)
        Loop
        sb.Append(Mid(theText, p))
        ' Inline tags become WordML and protected fields are restored before the skeleton marks
        ' are dropped, so the XML kept in the skeleton stays.
        theText = untagXLIFF_to_XML(sb.ToString, False)
        ListReplace(theText, "<!--WFX:,XFW-->:,<userSegmentBreak>:", CompareMethod.Binary)
        ' the other markers of the program: <!--WFCN...NCFW-->, <!--WFCSS...SSCFW--> ...
        a = InStr(theText, "<!--WF")
        Do While a > 0
            Dim b As Integer = InStr(a, theText, "FW-->")
            If b = 0 Then Exit Do
            theText = Mid(theText, 1, a - 1) & Mid(theText, b + 5)
            a = InStr(a, theText, "<!--WF")
        Loop
        ' This removes the line breaks that XML_to_XLIFF added, and any others in the text.
        theText = theText.Replace(vbCrLf, "")
    End Sub

    '--------------------------------- XLIFF <-> visible tags <-> HTML ---------------------------------

    ' Each XLIFF inline tag (<g>, </g>, <x/>, a whole <ph>...</ph> or <bpt>...</bpt>, a comment, any
    ' other tag) becomes lessThan & n & moreThan; tag buttons give back their own visible tag.
    ' mode 1 registers each tag in tagList(tagNumberBase + n, 0/1), mode -1 drops the tags.
    ' A target (tagNumberBase > 0) takes the number of the same source tag; keepIds numbers by the id.
    Public Function tagXLIFFSegment_To_Display(ByVal theSeg As String, ByVal tagNumberBase As Integer, ByVal mode As Integer, ByVal keepIds As Boolean) As String
        If theSeg Is Nothing Then Return ""
        If InStr(theSeg, "<") = 0 Then Return theSeg
        Dim sb As New StringBuilder
        Dim sourceCount As Integer = 0
        If tagNumberBase > 0 Then
            ' The registered source tags from index 1 are counted, 99 at most, so a target numbers
            ' its new tags after them.
            Do While sourceCount < 99 AndAlso Len(tagList(sourceCount + 1, 0)) > 0
                sourceCount += 1
            Loop
        End If
        Dim n As Integer = sourceCount
        Dim p As Integer = 1
        Dim e As Integer
        Dim a As Integer = nextTag(theSeg, p, e)
        Do While a > 0
            sb.Append(Mid(theSeg, p, a - p))
            Dim theTag As String = Mid(theSeg, a, e - a + 1)
            Dim name As String = tagNameOf(theTag)
            Dim c As Integer = 0
            ' A tag button gives back its inner text, the visible tag; e moves onto the ">" of
            ' "</button>", at c + 8.
            If name = "button" Then c = InStr(e, theSeg, "</button>", CompareMethod.Text)
            If c > 0 Then
                sb.Append(Mid(theSeg, e + 1, c - e - 1))
                e = c + 8
            Else
                ' A paired native-code element becomes one tag, so its code travels with the
                ' visible tag.
                If (name = "ph" Or name = "bpt" Or name = "ept" Or name = "it") And Not theTag.EndsWith("/>") Then
                    c = InStr(e, theSeg, "</" & name & ">", CompareMethod.Text)
                    If c > 0 Then
                        e = c + name.Length + 2
                        theTag = Mid(theSeg, a, e - a + 1)
                    End If
                End If
                If mode <> -1 Then
                    Dim num As Integer = 0
                    If keepIds Then
                        ' The number is read from the id attribute, and a missing id gives 0. n is
                        ' not advanced, so ids from tagOpenXMLSegment_To_XLIFF show as 0, 1, 2...
                        num = CInt(Val(getAttributeByName(theTag, "id")))
                    ElseIf tagNumberBase > 0 Then
                        For k As Integer = 1 To sourceCount
                            ' A target tag whose text equals registered source tag k takes number
                            ' k, so both sides show the same number.
                            If tagList(k, 0) = theTag Then num = k : Exit For
                        Next
                    End If
                    ' An unmatched tag gets the next number after the source tags. Example: with
                    ' two source tags registered, a new target tag shows as 3.
                    If num = 0 And Not keepIds Then n += 1 : num = n
                    Dim visible As String = lessThan & num & moreThan
                    sb.Append(visible)
                    ' A number past the bound of tagList is shown but not registered.
                    If mode = 1 And tagNumberBase + num <= tagList.GetUpperBound(0) Then
                        tagList(tagNumberBase + num, 0) = theTag
                        tagList(tagNumberBase + num, 1) = visible
                    End If
                End If
            End If
            p = e + 1
            a = nextTag(theSeg, p, e)
        Loop
        sb.Append(Mid(theSeg, p))
        Return sb.ToString
    End Function

    ' The page shown in the source/target browser: the visible tags become non-editable tag buttons
    ' (as convertXLIFFtagsToInputs makes them) inside the "segment" div, whose spellcheck attribute
    ' turns the browser engine's own spell-check on or off (QA setting catSpellcheck).
    Public Function tagXLIFFSegment_To_HTML(ByVal theSeg As String, ByVal tagNumberBase As Integer, ByVal foreColorHtml As String, ByVal backColorHtml As String, ByVal isSource As Boolean) As String
        If theSeg Is Nothing Then theSeg = ""
        ' The "{hColor}" placeholder takes the terminology style plus the foreground colour.
        ReplaceIfFound(theSeg, "{hColor}", webSourceTerminology1 & "; color:" & foreColorHtml, CompareMethod.Binary)
        Dim a As Integer = InStr(theSeg, lessThan)
        Do While a > 0
            Dim b As Integer = InStr(a, theSeg, moreThan)
            If b = 0 Then Exit Do
            If b < a + 5 Then
                Dim visible As String = Mid(theSeg, a, b - a + 1)
                ' The button id is "t" + tagNumberBase + the tag number, and Val stops at the
                ' first non-digit. Example: base 100 and tag 3 give "t103".
                Dim button As String = "<button id=""t" & (tagNumberBase + CInt(Val(Mid(visible, 2)))) & """ contenteditable=""false"">" & visible & "</button>"
                theSeg = Mid(theSeg, 1, a - 1) & button & Mid(theSeg, b + 1)
                ' The search resumes after the button, so its visible tag is not wrapped again.
                a = InStr(a + button.Length, theSeg, lessThan)
            Else
                a = InStr(a + 1, theSeg, lessThan)
            End If
        Loop
        ' Only the target div is editable; the source div is shown read-only.
        Return htmlHeader & "</head>" & bodyHTML & "<table id=""docTable"" style=""width:100%;""><tr><td>" &
            "<div id=""segment"" contenteditable=""" & (Not isSource).ToString.ToLower & """ spellcheck=""" & catSpellcheck.ToString.ToLower & """ style=""color:" & foreColorHtml &
            "; background-color:" & backColorHtml & "; min-height:1em;"">" & theSeg & "</div></td></tr></table></body></html>"
    End Function

    ' Browser HTML to the visible form: tag buttons give their visible tag, other HTML goes.
    Public Function convertHtmlTagsToVisibleTags(ByVal theHtml As String) As String
        If theHtml Is Nothing Then Return ""
        Dim fp As Integer
        ' Each button is replaced by its content, and the next search starts at fp, where that
        ' content now begins.
        Dim b As String = grabPairedTag(theHtml, "<button", fp, 1, False)
        Do While b.Length > 0
            theHtml = Mid(theHtml, 1, fp - 1) & grabPairedTag(theHtml, "<button", fp, fp, True) & Mid(theHtml, fp + b.Length)
            b = grabPairedTag(theHtml, "<button", fp, fp, False)
        Loop
        ' With the list "," every real tag that nextTag finds is removed; the visible tags are
        ' left.
        removeNonPlusToolsTags(theHtml, False, ",")
        ' Only "&nbsp;" is decoded here, to a no-break space.
        Return theHtml.Replace("&nbsp;", ChrW(160))
    End Function

    ' Browser HTML back to XLIFF: each visible tag gets the XLIFF tag registered for it in tagList.
    Public Function untagHTMLtoXLIFF(ByVal theHtml As String, ByVal tagNumberBase As Integer) As String
        theHtml = convertHtmlTagsToVisibleTags(theHtml)
        Dim a As Integer = InStr(theHtml, lessThan)
        Do While a > 0
            Dim b As Integer = InStr(a, theHtml, moreThan)
            If b = 0 Then Exit Do
            Dim idx As Integer = 0
            ' The same short-span rule applies. The number is read with Val and offset by
            ' tagNumberBase.
            If b < a + 5 Then idx = tagNumberBase + CInt(Val(Mid(theHtml, a + 1, b - a - 1)))
            If idx > 0 AndAlso idx <= tagList.GetUpperBound(0) AndAlso Len(tagList(idx, 0)) > 0 Then
                theHtml = Mid(theHtml, 1, a - 1) & tagList(idx, 0) & Mid(theHtml, b + 1)
                ' The search resumes after the inserted XLIFF tag, so that tag is not scanned
                ' again.
                a = InStr(a + tagList(idx, 0).Length, theHtml, lessThan)
            Else
                ' A visible tag with no registered entry stays as it is.
                a = InStr(a + 1, theHtml, lessThan)
            End If
        Loop
        Return theHtml
    End Function

    '--------------------------------- text conversions ---------------------------------

    ' Tags out (with the native code inside <ph>/<bpt>/<ept>/<it>, <script>, <style>); <br> and </p> end a line.
    Private Function stripTags(ByVal theText As String) As String
        Dim sb As New StringBuilder
        Dim p As Integer = 1
        Dim e As Integer
        Dim a As Integer = nextTag(theText, p, e)
        Do While a > 0
            sb.Append(Mid(theText, p, a - p))
            Dim theTag As String = Mid(theText, a, e - a + 1)
            Dim name As String = tagNameOf(theTag)
            Select Case name
                ' The code inside inline native-code tags and the contents of script and style are
                ' dropped with their tags.
                Case "ph", "bpt", "ept", "it", "script", "style"
                    Dim c As Integer = 0
                    If Not theTag.EndsWith("/>") Then c = InStr(e, theText, "</" & name & ">", CompareMethod.Text)
                    If c > 0 Then e = c + name.Length + 2
                Case "br", "br/", "/p"
                    sb.Append(vbCrLf)
            End Select
            p = e + 1
            a = nextTag(theText, p, e)
        Loop
        sb.Append(Mid(theText, p))
        Return sb.ToString
    End Function

    Public Function convertHTML2Text(ByVal theHtml As String) As String
        If theHtml Is Nothing Then Return ""
        If InStr(theHtml, "<") > 0 Then theHtml = stripTags(theHtml)
        ' Entities are decoded only after the tags are stripped, so a decoded "<" is never read as
        ' a tag.
        If InStr(theHtml, "&") > 0 Then theHtml = System.Net.WebUtility.HtmlDecode(theHtml)
        Return theHtml
    End Function

    Public Sub convertXml2Text(ByRef theText As String, ByVal decodeEntities As Boolean)
        If theText Is Nothing Then theText = "" : Exit Sub
        If InStr(theText, "<") > 0 Then theText = stripTags(theText)
        ' With decodeEntities off, entities such as "&lt;" stay encoded.
        If decodeEntities And InStr(theText, "&") > 0 Then theText = System.Net.WebUtility.HtmlDecode(theText)
    End Sub

    ' JSON escapes and the HTML-only entities of an HTTP answer; \uXXXX is left to decodeU_encoded,
    ' &lt; &gt; &amp; to convertXml2Text.
    Public Sub convertJsonHTML(ByRef theText As String)
        If theText Is Nothing Then theText = "" : Exit Sub
        ' The JSON-escaped angle brackets and ampersand become entities rather than characters, so
        ' convertXml2Text can strip tags before it decodes them.
        ListReplace(theText, "\u003c:&lt;,\u003e:&gt;,\u0026:&amp;,\u0027:',\u0022:"",\"":"",\/:/,&quot;:"",&#39;:',&#039;:',&apos;:',&nbsp;: ", CompareMethod.Text)
    End Sub

    ' Line breaks are shown as arrows for editing a cell, or as "&t#..;" codes when the text already
    ' has such arrows (editHadUnicodeArrows). True when something was encoded.
    Public Function encodeUnprintables(ByRef theText As String) As Boolean
        ' Text with no CR, LF or vertical tab is left alone, and editHadUnicodeArrows keeps its
        ' value.
        If theText Is Nothing OrElse theText.IndexOfAny({ChrW(13), ChrW(10), ChrW(11)}) < 0 Then Return False
        ' editHadUnicodeArrows is shared state that decodeUnprintables reads, so each decode has
        ' to follow the matching encode.
        editHadUnicodeArrows = InStr(theText, "🡇") + InStr(theText, "🡄") + InStr(theText, "⮨") > 0
        If editHadUnicodeArrows Then
            ' vbCrLf is replaced before vbCr and vbLf, so a pair becomes one code and not two.
            theText = theText.Replace(vbCrLf, "&t#CR;").Replace(vbCr, "&t#13;").Replace(vbLf, "&t#10;")
        Else
            theText = theText.Replace(vbCrLf, "⮨").Replace(vbCr, "🡄").Replace(vbLf, "🡇")
        End If
        ' Vertical tabs are always coded, whichever form is chosen.
        theText = theText.Replace(vbVerticalTab, "&t#11;")
        Return True
    End Function

    Public Sub decodeUnprintables(ByRef theText As String)
        If theText Is Nothing Then Exit Sub
        theText = theText.Replace("&t#CR;", vbCrLf).Replace("&t#13;", vbCr).Replace("&t#10;", vbLf).Replace("&t#11;", vbVerticalTab)
        ' The arrows are turned back only when encodeUnprintables made them; arrows that were in
        ' the text already stay.
        If Not editHadUnicodeArrows Then theText = theText.Replace("⮨", vbCrLf).Replace("🡄", vbCr).Replace("🡇", vbLf)
    End Sub

End Module
