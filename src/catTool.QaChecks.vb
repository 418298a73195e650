' Runs quality checks on the current source/target segment pair held in sourceAsSeenInBrowser and
' targetAsSeenInBrowser. runAllQA calls the individual verify functions in a fixed order, and also
' provides whole-term search helpers that handle wildcards. Each check either appends a one-time
' message to qaTotalWarnings or writes a tab-separated row (segment ID, category, message, source,
' target) into QAreturns at index qaID and then increments qaID. Callers share this state, so
' QAreturns must be allocated before a check writes a row, which runAllQA ensures.
Imports System.Runtime.InteropServices

Partial Public Module catTool

    ''' <summary>
    ''' Compares the closing punctuation of source and target and returns True only when they
    ''' differ. It returns False when the check is switched off (unless catMinimalSetup is set) or
    ''' when the target is more than four times longer than the source.
    ''' </summary>
    Public Function verifyPunctuation(sourceSeg As String, targetSeg As String, warnIfBad As Boolean) As Boolean

        If qaVerifyPunctuation = False And catMinimalSetup = False Then Return False
        If Len(sourceSeg) / Len(targetSeg) < 0.25 Then Return False

        'Check end punctuation

        Dim sEndChar As String, tEndChar As String
        Dim lastL As Integer

        ' lastLetterInSegment skips trailing digits, brackets, quotes, dashes, apostrophes and
        ' spaces but not punctuation, so "Done." and "Fertig.)" both end in ".".
        lastL = lastLetterInSegment(sourceSeg)
        sEndChar = Mid(sourceSeg, lastL, 1)
        lastL = lastLetterInSegment(targetSeg)
        tEndChar = Mid(targetSeg, lastL, 1)

        ' Any ending outside ".,;:!?" becomes Chr(5) on both sides, so two segments ending in
        ' different letters still compare equal and only punctuation mismatches are reported.
        If InStr(".,;:!?", sEndChar) = 0 Then sEndChar = Chr(5)

        If InStr(".,;:!?", tEndChar) = 0 Then tEndChar = Chr(5)

        If sEndChar <> tEndChar Then
            Dim mErr As String = "Diff. ending punctuation"

            ' In warning mode the message is added to the summary only once, checked with InStr;
            ' otherwise a report row is written and qaID advances.
            If warnIfBad = True Then
                If InStr(qaTotalWarnings, mErr) = 0 Then qaTotalWarnings = qaTotalWarnings & mErr & vbNewLine
            Else
                QAreturns(qaID) = currentSegmentID & vbTab & "End punctuation" & vbTab & mErr & vbTab & sourceAsSeenInBrowser & vbTab & targetAsSeenInBrowser
                qaID += 1
            End If
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first character that is not a digit, space,
    ''' lessThan/moreThan marker or listed non-letter.
    ''' </summary>
    Public Function firstLetterInSegment(theSeg As String) As Integer
        firstLetterInSegment = 1
        While InStr("0123456789 " & lessThan & moreThan & listOfNonLetters, Mid(theSeg, firstLetterInSegment, 1)) > 0
            firstLetterInSegment += 1
            If firstLetterInSegment > theSeg.Length Then Exit While
        End While

        ' If every character is skipped, the position runs past the end and is reset to 1, so
        ' callers always get a valid start index.
        If firstLetterInSegment > theSeg.Length Then firstLetterInSegment = 1
    End Function

    ''' <summary>
    ''' Scans backwards from the end, skipping digits, tag markers, brackets, spaces, quotes, dashes
    ''' and apostrophes, and returns the 1-based position where it stops. It never returns less than
    ''' 1.
    ''' </summary>
    Public Function lastLetterInSegment(theSeg As String) As Integer
        lastLetterInSegment = theSeg.Length
        While InStr("0123456789" & lessThan & moreThan & "()<>{} " & listOfQuotes & listOfDashes & listOfApostrophes, Mid(theSeg, lastLetterInSegment, 1)) > 0
            lastLetterInSegment -= 1
            If lastLetterInSegment < 1 Then Exit While
        End While

        If lastLetterInSegment < 1 Then lastLetterInSegment = 1
    End Function

    ''' <summary>
    ''' Flags a mismatch when the first letter is upper case in one segment and not in the other,
    ''' for example "Open" against "öffnen".
    ''' </summary>
    Public Function verifyFirstLetter(sourceSeg As String, targetSeg As String, warnIfBad As Boolean) As Boolean
        'Check for differences in the first letter (CAPS, lwr-case)
        Dim sFL As Integer
        Dim tFL As Integer
        Dim sL1, tL1 As Boolean

        If qaVerifyFirstLetter = False And catMinimalSetup = False Then Return False
        If Len(sourceSeg) / Len(targetSeg) < 0.25 Then Return False

        'Make sure we have letters in both source and target

        sFL = firstLetterInSegment(sourceSeg)
        tFL = firstLetterInSegment(targetSeg)
        If sFL < 1 Or tFL < 1 Then Return False

        ' firstLetterInSegment is 1-based and Chars is 0-based, hence the -1. A non-letter at that
        ' position counts as not upper case.
        sL1 = Char.IsUpper(sourceSeg.Chars(sFL - 1))
        tL1 = Char.IsUpper(targetSeg.Chars(tFL - 1))

        If sL1 <> tL1 Then
            Dim mErr As String = "First-letter case diff."

            If warnIfBad = True Then
                If InStr(qaTotalWarnings, mErr) = 0 Then qaTotalWarnings = qaTotalWarnings & mErr & vbNewLine
            Else
                QAreturns(qaID) = currentSegmentID & vbTab & "1st-letter case" & vbTab & mErr & vbTab & sourceAsSeenInBrowser & vbTab & targetAsSeenInBrowser
                qaID += 1
            End If
        End If
        ' Returns False in every case. A finding is visible only through qaTotalWarnings or
        ' QAreturns.
        Return False
    End Function

    ''' <summary>
    ''' Runs every check on the current segment pair. In autoMode 0 or 7 it first clears earlier
    ''' rows. The tag check always runs in warning mode, and the other checks run only if qaOnlyTags
    ''' is off.
    ''' </summary>
    Public Sub runAllQA(warnIfBad As Boolean)
        Dim q As Integer
        Dim qaQuestions As Integer = 0

        ' ReDim QAreturns(5000) gives indices 0 to 5000, so stopping above 4980 leaves room for
        ' the rows one pass can add.
        If qaID > 4980 Then Exit Sub 'don't waste time if no more room for more errors.

        If QAreturns Is Nothing Then
            ReDim QAreturns(5000)
        End If

        ' Clears filled rows from the start and stops at the third empty entry met. For example,
        ' rows "a","b","","c","","" clear a, b and c and stop at the sixth entry. The final
        ' element is excluded.
        If autoMode = 7 Or autoMode = 0 Then
            For q = 0 To QAreturns.Length - 2 'make sure we don't catch the cue-context segement
                If Len(QAreturns(q)) > 0 Then
                    QAreturns(q) = ""
                Else
                    qaQuestions += 1
                    If qaQuestions > 2 Then Exit For
                End If
            Next q
        End If

        ' catMinimalSetup forces every check after the tag check into report-row mode.
        Dim w As Boolean = warnIfBad And catMinimalSetup = False

        ' A missing display string is replaced by "" and the pass ends, so later string functions
        ' never see Nothing.
        If targetAsSeenInBrowser Is Nothing Then targetAsSeenInBrowser = "" : Exit Sub
        If sourceAsSeenInBrowser Is Nothing Then sourceAsSeenInBrowser = "" : Exit Sub
        ' A target that still contains "<input" markup is converted to display form before any
        ' comparison.
        If InStr(1, targetAsSeenInBrowser, "<input", CompareMethod.Text) > 0 Then targetAsSeenInBrowser = tagXLIFFSegment_To_Display(targetAsSeenInBrowser, 100, 0, False)

        If Len(targetAsSeenInBrowser) >= 2 Then
            If Len(sourceAsSeenInBrowser) < 2 Then Exit Sub
            ' Resets the record of already reported placeables so each segment gets its own
            ' complaints.
            qaReportedPlaceables = "&nbsp;" 'Eliminate repeated complaints
            qaCollectTagsInRun()

            verifyTags(True)
            If qaOnlyTags = True Then Return

            ' Each call below receives the same display strings and mode. Their return values are
            ' not used here.
            verifyPlaceables(sourceAsSeenInBrowser, targetAsSeenInBrowser, w)
            verifyPunctuation(sourceAsSeenInBrowser, targetAsSeenInBrowser, w)
            verifyFirstLetter(sourceAsSeenInBrowser, targetAsSeenInBrowser, w)
            verifyLengths(sourceAsSeenInBrowser, targetAsSeenInBrowser, w)
            verifyProperNames(sourceAsSeenInBrowser, targetAsSeenInBrowser, w)
            verifyTerminology(sourceAsSeenInBrowser, targetAsSeenInBrowser, w)
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the target has missing, extra or orphan tags. It works on a copy of the
    ''' target in which each expected tag is blanked so the leftovers can be found.
    ''' </summary>
    Public Function verifyTags(warnIfBad As Boolean) As Boolean

        If qaVerifyTags = False And catMinimalSetup = False Then Return False
        If oldQAtarget Is Nothing Then Return False

        Dim theTargetSeg As String, foundFlag As Boolean, theChar As String, mPtr As Integer, tagID As Integer
        Dim tagTerm As String

        theTargetSeg = targetAsSeenInBrowser
        foundFlag = False
        For tagID = 1 To 99
            ' The list of expected tags in tagList(n,1) ends at the first entry of one character
            ' or less.
            If Len(tagList(tagID, 1)) <= 1 Then Exit For 'TagLlist(n,1)=[0] is a 2-byte string, so count>1 is for something real
            If InStr(theTargetSeg, tagList(tagID, 1)) > 0 Then 'DAMN! Inefficent!
                ' Only the first occurrence is replaced, with spaces of equal length, so positions
                ' in the copy stay aligned and a duplicated tag remains as a leftover.
                theTargetSeg = Replace(theTargetSeg, tagList(tagID, 1), StrDup(tagList(tagID, 1).Length, " "), 1, 1)
            Else
                ' A missing tag counts as an error unless its description in tagList(n,0) contains
                ' "noBreak", compared case-insensitively.
                If (InStr(1, tagList(tagID, 0), "noBreak", CompareMethod.Text) = 0) Then
                    foundFlag = True
                End If
            End If
            If theTargetSeg Is Nothing Then theTargetSeg = "" : Exit For 'params 1 throws null error here. How? 5.03.2010
        Next tagID

        ' Any lessThan marker left in the copy belongs to a tag not matched above. The two
        ' characters after it give its number.
        mPtr = InStr(theTargetSeg, lessThan)
        Do While mPtr > 0
            theChar = Mid(theTargetSeg, mPtr + 1, 2)
            ' For example, "07" after the marker gives tagID 107, because these entries are stored
            ' at 100 and above.
            tagID = safeIntVal(theChar) + 100 'tagList() stores tags form 100-199
            If tagList(tagID, 0) Is Nothing Then tagList(tagID, 0) = ""

            ' When the slot has no description, the current translation unit is fetched from the
            ' grid and redisplayed with mode 1 before the slot is checked again.
            If Len(tagList(tagID, 0)) = 0 Then
                Dim dgv2 As String = My.Forms.Solnorix.getDgv2Tag(fnPtr(fileChannel, 0), 0)
                Dim tag_idField As Integer = 0
                getXlfTU(dgv2, tag_idField)
                tagXLIFFSegment_To_Display(tuFields(tuTargetIdx), 100, 1, False)
                If tagList(tagID, 0) Is Nothing Then tagList(tagID, 0) = "" 'don't know why, but it can be a problem
            End If

            If Len(tagList(tagID, 0)) > 0 And InStr(1, tagList(tagID, 0), "noBreak", CompareMethod.Text) = 0 Then foundFlag = True : Exit Do

            mPtr = InStr(mPtr + 2, theTargetSeg, lessThan)
        Loop

        'Report orphan source tags
        If InStr(targetAsSeenInBrowser, lessThan) > 0 Then
            ' A target with tags against a source with none is also an error.
            If InStr(sourceAsSeenInBrowser, lessThan) = 0 Then foundFlag = True
        End If

        If foundFlag = True Then
            tagTerm = "Tag error in segment"
            ' The summary message is added whenever a fault is found. A report row is written only
            ' when warnIfBad is True, the reverse of the other checks.
            If InStr(qaTotalWarnings, tagTerm) = 0 Then qaTotalWarnings = qaTotalWarnings & tagTerm & vbNewLine

            If warnIfBad = True Then
                QAreturns(qaID) = currentSegmentID & vbTab & "Tag error" & vbTab & tagTerm & vbTab & sourceAsSeenInBrowser & vbTab & targetAsSeenInBrowser
                qaID += 1
            End If
        End If

        Return foundFlag
    End Function

    ''' <summary>
    ''' Returns True when source and target lengths look implausible. The result is carried in the
    ''' function name, which starts as False.
    ''' </summary>
    Public Function verifyLengths(sourceSeg As String, targetSeg As String, warnIfBad As Boolean) As Boolean

        If qaVerifyLengths = False And catMinimalSetup = False Then Return False

        Dim sLen As Integer, tLen As Integer


        sLen = sourceSeg.Length : tLen = targetSeg.Length
        If sLen < 2 Then Return False

        ' A target under two characters is flagged only in autoMode 6. Otherwise the check gives
        ' up.
        If tLen < 2 Then
            If autoMode = 6 Then
                verifyLengths = True
            Else
                Return False
            End If
        End If

        ' Only sources over 16 characters are compared by ratio. Outside autoMode 6 a ratio below
        ' 0.5 or above 2 returns False at once, so the flag on the next line can only be set in
        ' autoMode 6, and only for sources containing a space. For example, source 20 and target 8
        ' gives 0.4.
        If sLen > 16 Then
            If autoMode <> 6 AndAlso (CDbl(tLen) / CDbl(sLen) < 0.5 Or CDbl(tLen) / CDbl(sLen) > 2) Then Return False
            If InStr(sourceSeg, " ") > 0 And (CDbl(tLen) / CDbl(sLen) < 0.5 Or CDbl(tLen) / CDbl(sLen) > 2) Then verifyLengths = True
        End If

        If verifyLengths = True Then
            Dim mErr As String = "Source/target length"

            If warnIfBad = True Then
                If InStr(qaTotalWarnings, mErr) = 0 Then qaTotalWarnings = qaTotalWarnings & mErr & vbNewLine
            Else
                QAreturns(qaID) = currentSegmentID & vbTab & "Src/trg length" & vbTab & mErr & vbTab & sourceAsSeenInBrowser & vbTab & targetAsSeenInBrowser
                qaID += 1
            End If
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Custom version of InStr() which searches for whole words in a segment
    ''' when searching in multi-words, only asterisk or vertical pipe is interpretted as a wildcard. Others are considered to be literal
    ''' </summary>
    ''' <param name="theSegment"></param>
    ''' <param name="oneTerm"></param>
    ''' <param name="endOfTerm"></param>
    ''' <param name="theCase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InstrWholeTerm(theSegment As String, oneTerm As String, ByRef endOfTerm As Integer, theCase As CompareMethod) As Integer
        Dim charsAfterTerm As String = ""
        Dim charsBeforeTerm As String = ""
        Dim tempTerm As String = ""
        Dim outStr As Integer
        Dim wordStart As Integer, wordEnd As Integer

        ' Returns the 1-based start of oneTerm as a whole term in theSegment, or 0, and sets
        ' endOfTerm to the position just after the match. A one-character term is accepted only if
        ' it begins with a listed number or languageFamily(0) is 3.
        If Len(oneTerm) < 1 Then Return 0

        'Collapse '|' into '*' after processing the term for multiple word definitions.
        If Len(oneTerm) < 2 AndAlso InStr(listOfNumbers, Mid(oneTerm, 1, 1)) = 0 AndAlso languageFamily(0) <> 3 Then Return 0
        ' Each "|" becomes "*" and the text after it up to the next space is blanked. "colo|ur
        ' red" becomes "colo*   red", which is then trimmed and passed to StripMultipleSpaces.
        While InStr(oneTerm, "|") > 0
            wordEnd = InStr(oneTerm, "|")
            Mid(oneTerm, wordEnd, 1) = "*"
            wordStart = InStr(wordEnd, oneTerm, " ")

            If wordStart > 0 And wordStart > wordEnd Then
                Dim sp As String = Space(255)
                Mid(oneTerm, wordEnd + 1, wordStart - wordEnd) = sp
            End If

            'and remove any now unnecessary spaces.
            oneTerm = Trim(oneTerm)
            Call StripMultipleSpaces(oneTerm)
        End While

        ' outStr ends up as the position of the earliest wildcard among "*", "#" and "?". A "#" or
        ' "?" in position 1 always takes precedence.
        wordEnd = InStr(oneTerm, "*")
        If wordEnd > 0 Then outStr = wordEnd
        If InStr(oneTerm, "#") > 0 Then
            wordEnd = InStr(oneTerm, "#")
            If wordEnd > 1 Then
                If wordEnd < outStr Or outStr = 0 Then outStr = wordEnd
            ElseIf wordEnd > 0 Then
                outStr = wordEnd
            End If
        End If
        If InStr(oneTerm, "?") > 0 Then
            wordEnd = InStr(oneTerm, "?")
            If wordEnd > 1 Then 'let "?" be a word start
                If wordEnd < outStr Or outStr = 0 Then outStr = wordEnd
            ElseIf wordEnd > 0 Then
                outStr = wordEnd
            End If
        End If

        ' With a wildcard, "[" is rewritten as "?" and line breaks in the local copy of the
        ' segment become spaces, so the word-based matching below sees one line.
        If outStr > 0 Then
            If InStr(oneTerm, "[") > 0 Then oneTerm = Replace(oneTerm, "[", "?")
            If InStr(theSegment, vbCrLf) > 0 Then theSegment = Replace(theSegment, vbCrLf, " ")
            If InStr(theSegment, Chr(10)) > 0 Then theSegment = Replace(theSegment, vbLf, " ")
            If InStr(theSegment, Chr(13)) > 0 Then theSegment = Replace(theSegment, vbCr, " ")
        End If

        'Is there a word after (or before if asterisk) the begin of the search term?
        If outStr > 0 Then
            ' charsAfterTerm is the literal text after the wildcard, cut at the next wildcard. A
            ' hit must be followed by it.
            charsAfterTerm = Mid(oneTerm, outStr + 1)
            Call TruncateAtWildcard(charsAfterTerm, 0)
        End If

        ' A leading wildcard makes the rest of the term the search object. The words after its
        ' first space go to charsBeforeTerm and are matched as following words.
        If outStr = 1 Then
            'If the asterisk is at the beginning, ignore it, but store 
            'the term as the object of the search, reverse the after term
            'and the before term
            tempTerm = Mid(oneTerm, 2)
            wordEnd = InStr(oneTerm, " ")
            If wordEnd > 1 Then charsBeforeTerm = Mid(oneTerm, wordEnd + 1)
            Call TruncateAtWildcard(tempTerm, 0)
        ElseIf outStr = 0 Then
            'there is no asterisk, so just store the term 
            tempTerm = oneTerm
        Else
            'otherwise, chop the search term at the asterick
            'and store it as the object of the search 
            tempTerm = Left(oneTerm, outStr - 1)

            ' For an inner wildcard, the words after the next space go to charsBeforeTerm. A term
            ' with no space at all has none.
            If InStr(outStr, oneTerm, " ") > 0 Then
                wordStart = InStr(outStr, oneTerm, " ")
            Else
                wordStart = outStr
                wordEnd = InStrRev(oneTerm, " ", outStr)
                If wordEnd > 0 And wordEnd < wordStart Then
                    wordStart = wordEnd
                End If
                If InStr(oneTerm, " ") = 0 Then
                    wordStart = 0
                End If
            End If

            If wordStart > 0 Then
                charsBeforeTerm = Mid(oneTerm, wordStart + 1)
            End If
        End If

        ' "?" is removed from the literal part before it is used with InStr.
        If InStr(tempTerm, "?") > 0 Then tempTerm = Replace(tempTerm, "?", "")
        ' For languageFamily 3, a plain case-insensitive InStr is used with no word-border rules,
        ' and endOfTerm is based on the full term length.
        If languageFamily(0) = 3 Then
            InstrWholeTerm = InStr(1, theSegment, tempTerm, CompareMethod.Text)
            If InstrWholeTerm > 0 Then endOfTerm = InstrWholeTerm + Len(oneTerm)
            Exit Function
        End If

        ' Quick reject: if the literal part occurs nowhere (compared in lower case for Text), the
        ' search ends with 0 before the costlier loop.
        If outStr > 0 Then
            If theCase = CompareMethod.Text Then
                If Not LCase(theSegment) Like "*" & LCase(tempTerm) & "*" Then
                    InstrWholeTerm = 0 : endOfTerm = 0 : Exit Function
                End If
            ElseIf Not theSegment Like "*" & tempTerm & "*" Then
                InstrWholeTerm = 0 : endOfTerm = 0 : Exit Function
            End If
        End If

        'At this point, we are sure that the object of the search is the tempTerm
        'So we find the tempTerm in the Segment

        Dim greenFlag As Boolean
        wordStart = 1

        ' Each pass finds the next hit from wordStart. A hit that fails the border tests is set to
        ' 0 and the loop continues from the following position.
        Do
            InstrWholeTerm = InStr(wordStart, theSegment, tempTerm, theCase)

            ' With text after the wildcard, a hit stands only if that text appears at or after it
            ' and the next stretch of twice the term length matches the term pattern. Otherwise
            ' the search advances by 2.
            While Len(charsAfterTerm) > 0 And InstrWholeTerm > 0
                wordStart = InStr(InstrWholeTerm, theSegment, charsAfterTerm, theCase)
                If theCase = CompareMethod.Text Then
                    greenFlag = Mid(LCase(theSegment), InstrWholeTerm, Len(oneTerm) * 2) Like "*" & LCase(oneTerm) & "*"
                Else
                    greenFlag = Mid(theSegment, InstrWholeTerm, Len(oneTerm) * 2) Like "*" & oneTerm & "*"
                End If

                If wordStart >= InstrWholeTerm And greenFlag Then
                    Exit While
                Else
                    InstrWholeTerm = InStr(InstrWholeTerm + 2, theSegment, tempTerm, theCase)
                    If InstrWholeTerm < 1 Then Exit While
                End If
            End While

            If InstrWholeTerm < 1 Then Exit Do
            wordStart = InstrWholeTerm + 1

            ' For a plain term, the characters before and after must be in theWordBorder. At the
            ' segment end Mid returns "" and InStr of "" returns 1, so the end counts as a border.
            ' "cat" in "a cat sat" gives 3 with endOfTerm 6, while "a catalog" gives 0.
            If outStr < 1 Then
                If InstrWholeTerm > 1 AndAlso InStr(theWordBorder, Mid(theSegment, InstrWholeTerm - 1, 1)) = 0 Then InstrWholeTerm = 0

                endOfTerm = InstrWholeTerm + Len(oneTerm)
                If InStr(theWordBorder, Mid(theSegment, endOfTerm, 1)) = 0 Then InstrWholeTerm = 0
                If endOfTerm > 1 AndAlso endOfTerm < Len(theSegment) AndAlso InStr(theWordBorder, Mid(theSegment, endOfTerm, 1)) = 0 Then InstrWholeTerm = 0
            Else
                ' With a wildcard, the end is extended over the rest of the word up to a border or
                ' "/", "\", "-", and then over any following words through movePastWords.
                endOfTerm = InstrWholeTerm + Len(tempTerm)
                wordEnd = endOfTerm

                'Move past the word constituent.
                While endOfTerm <= Len(theSegment) And InStr(LeftWordBorder & RightWordBorder & "/\-", Mid(theSegment, endOfTerm, 1)) = 0
                    endOfTerm += 1
                End While
                If wordEnd <> endOfTerm Then endOfTerm += 1
                If Len(charsBeforeTerm) > 0 Then Call movePastWords(theSegment, endOfTerm, charsBeforeTerm)
            End If

            ' A space just before endOfTerm is excluded from the match.
            If endOfTerm > 1 AndAlso InStr(" ", Mid(theSegment, endOfTerm - 1, 1)) > 0 Then endOfTerm -= 1
            If InstrWholeTerm > 1 AndAlso outStr > 1 AndAlso InStr(theWordBorder, Mid(theSegment, InstrWholeTerm - 1, 1)) = 0 Then InstrWholeTerm = 0
        Loop Until InstrWholeTerm > 0 And endOfTerm > InstrWholeTerm

        ' A leading wildcard moves the start back to the beginning of the word. In "the unhappy
        ' man" with "*happy", the hit at 7 walks back to the space at 4 and becomes 5, provided
        ' the space is in theWordBorder.
        If outStr = 1 And InstrWholeTerm > 0 Then
            wordEnd = InstrWholeTerm
            Dim InStrWordBorder As String
            While InstrWholeTerm > 1
                InStrWordBorder = Mid(theSegment, InstrWholeTerm, 1)
                If InStr(theWordBorder, InStrWordBorder) = 0 Then InstrWholeTerm -= 1 Else Exit While
            End While
            If wordEnd <> InstrWholeTerm Then If InstrWholeTerm > 0 Then InstrWholeTerm += 1
        End If

        Return InstrWholeTerm

    End Function

    ''' <summary>
    ''' Advances endOfTerm past the words in restOfWord. It sets endOfTerm to 0 when those words are
    ''' not found after the match point, and leaves it unchanged when they also occur earlier.
    ''' </summary>
    Public Sub movePastWords(theSegment As String, ByRef endOfTerm As Integer, restOfWord As String)
        'Skips over words specified in the in restOfWord
        Const inRange As Integer = 1
        Dim myWC As Boolean
        Dim lastW As Integer = 1, numWs As Integer = 1
        Dim aW As Integer = 1, sL As Integer = endOfTerm - 1
        If sL < 2 Then sL = 2

        ' A wildcard in the following words keeps only the literal part and later stretches the
        ' end to the next space.
        If restOfWord Like "*[\*\?\|]*" Then
            Call TruncateAtWildcard(restOfWord, 0)
            myWC = True
        End If

        ' numWs is one more than the number of spaces, that is, the number of words to skip.
        While InStr(aW, restOfWord, " ") > 0
            aW = InStr(aW + 1, restOfWord, " ")
            If aW = 0 Then
                aW = Len(restOfWord) + 1
                Exit While
            Else
                numWs += 1
            End If
        End While

        aW = endOfTerm : lastW = 1
        If InStr(aW, theSegment, " ") = 0 Then aW = Len(theSegment) + 1

        ' Counts how many words remain in the segment after endOfTerm, up to numWs.
        While InStr(aW, theSegment, " ") > 0 And lastW <= numWs
            aW = InStr(aW + 1, theSegment, " ")
            If aW = 0 Then
                aW = Len(theSegment) + 1
                Exit While
            Else
                lastW += 1
            End If
        End While

        ' Gives up with 0 when too few words remain right after the match point.
        If (aW - endOfTerm) < 2 And lastW < numWs Then endOfTerm = 0 : Exit Sub
        ' aW is the first case-insensitive hit at or after one character before endOfTerm, with a
        ' minimum of 2. lastW is the first hit anywhere. Equal values mean no earlier occurrence.
        aW = InStr(sL, theSegment, " " & restOfWord, CompareMethod.Text)
        lastW = InStr(inRange, theSegment, " " & restOfWord, CompareMethod.Text)
        If lastW = aW Then lastW = 0

        ' For example, "key" in "turn the key" with endOfTerm 5 gives aW 9 and endOfTerm 9+1+3 =
        ' 13, just past the end.
        If aW > 0 And lastW = 0 Then
            endOfTerm = aW + 1 + Len(restOfWord)
            If myWC And endOfTerm > 0 Then
                aW = InStr(endOfTerm, theSegment, " ")
                If aW > 0 Then
                    endOfTerm = aW
                Else
                    endOfTerm = Len(theSegment)
                End If
            End If
        ElseIf lastW = 0 Then
            endOfTerm = 0
        End If

    End Sub

    'Support for wildcard list at start of word
    Public Sub TruncateAtWildcard(ByRef strT As String, Optional ByVal theOffset As Integer = 0)
        'Sets strT up as a substring query, where the substr is upto the specified wildcard char
        If theOffset > -1 Then
            ' A non-negative offset leaves strings without any of * | ? # [ untouched. A negative
            ' offset forces the cut with an offset of 0.
            If Not (strT Like "*[\*\|\?\#\[]*") Then Exit Sub
        Else
            theOffset = 0
        End If

        ' A leading "?" is passed to trimWhiteSpaces, so it counts as a word start rather than a
        ' cut point.
        If InStr(strT, "?") = 1 Then trimWhiteSpaces(strT, "?", 0)
        ' Each wildcard from position 2 on cuts the string in turn, keeping theOffset extra
        ' characters. "colo*r" becomes "colo", or "colo*" with offset 1.
        If InStr(2, strT, "*") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "*") - 1 + theOffset)
        If InStr(2, strT, "|") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "|") - 1 + theOffset)
        If InStr(2, strT, "?") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "?") - 1 + theOffset)
        If InStr(2, strT, "#") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "#") - 1 + theOffset)
        If InStr(2, strT, "[") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "[") - 1 + theOffset)

    End Sub

End Module
