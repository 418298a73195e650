Option Compare Binary
Option Explicit On

Partial Public Module catTool

    Public Function verifyTerminology(sourceSeg As String, targetSeg As String, warnIfBad As Boolean) As Boolean
        If qaVerifyTerminology = False And catMinimalSetup = False Then Return False
        ' Dont bother with verifying tiny segments
        If Len(sourceSeg) / Len(targetSeg) < 0.25 Then Return False
        If Len(qagloCandidates) < 2 Then Return False
        Dim thisFuzziedTerm As String = ""
        Dim missingTerms As String = ""
        Dim sourceSegTemp As String = ControlChars.Tab & " "
        Dim collectingList As String = ""
        Dim highlightChanged As Boolean = False
        ' Candidates are separated by Chr(5). The text before Chr(3) is the reported source term,
        ' and the text between the first and second tab is the term searched for, running to the
        ' end when there is no second tab.
        zh = Split(qagloCandidates, Chr(5))
        Dim j, i As Integer
        Dim T As Integer
        For T = 0 To zh.Length - 1
            i = InStr(zh(T), ControlChars.Tab)
            If i > 0 Then j = InStr(i + 1, zh(T), ControlChars.Tab)
            If j = 0 Then j = Len(zh(T)) + 1
            If j > i And i > 0 Then thisFuzziedTerm = Mid(zh(T), i + 1, j - i - 1)
            Dim termReport As String = gloArrow
            ' Cleared for each entry so foundExpression builds a fresh pattern for this term; the
            ' second call below reuses it.
            collectingList = ""
            j = InStr(zh(T), Chr(3))
            If Len(thisFuzziedTerm) > 1 And j > 1 Then
                Dim isMissing As Boolean = False
                If foundExpression(targetSeg, thisFuzziedTerm, collectingList, termReport) = False Then
                    ' A term missing from the target still counts as present when it matches the
                    ' source text of an earlier entry that was found, which sourceSegTemp
                    ' collects.
                    If foundExpression(sourceSegTemp, thisFuzziedTerm, collectingList, "") = False Then
                        isMissing = True
                        missingTerms = missingTerms & Mid(zh(T), 1, j - 1) & termReport & "~"
                        If warnIfBad = True Then
                        Else
                            ' With warnIfBad each item ends in "~"; otherwise "§, " follows it. In
                            ' both cases the last two characters are dropped later.
                            missingTerms = missingTerms & "§, "
                        End If
                    End If
                End If
                If isMissing = False Then sourceSegTemp = sourceSegTemp & Mid(zh(T), 1, j - 1) & ControlChars.Tab & " " & ControlChars.Tab
                If autoMode = 7 And T = -16 Then
                    If changeTermHighlight(thisFuzziedTerm, isMissing) = True Then highlightChanged = True
                End If
            End If
        Next T
        If autoMode = 7 And highlightChanged _
            And T = -16 Then
            'Replace the web HTML segment with precurso
            T = autoMode
            autoMode = 0
            writeIntoWebBrowser(webBrowserSourceHTML, Solnorix.WebBrowserSource)
            originalWebTargetSegmentHTML = webBrowserSourceHTML
            originalSourceRepairSegment = getBrowserSegmentInnerHTML(Solnorix.WebBrowserSource)
            autoMode = T
        End If
        Dim reportThem As String = ""
        If Len(missingTerms) > 3 Then
            missingTerms = Mid(missingTerms, 1, missingTerms.Length - 2)
            reportThem = "Terminology: " & missingTerms
            If warnIfBad = True Then
                ' A warning already present is not added again.
                If InStr(qaTotalWarnings, reportThem) = 0 Then qaTotalWarnings = qaTotalWarnings & reportThem & vbCrLf
            Else
                ' One tab-separated row per flagged segment: id, summary, full message, then
                ' source and target as shown in the browser. qaID must stay within the bounds of
                ' QAreturns.
                QAreturns(qaID) = currentSegmentID & ControlChars.Tab & "Glo: " & missingTerms & ControlChars.Tab & reportThem _
                    & ControlChars.Tab & sourceAsSeenInBrowser & ControlChars.Tab & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        Else
            Return False
        End If
    End Function
    Public Function changeTermHighlight(theTerm As String, isMissing As Boolean) As Boolean
        ' CAT mode only for now
        ' 1. Find the location of a term's highlight span and get its starting and ending 
        Dim j As Integer
        Dim thePart As String = ""
        Dim hasChanges As String = ""
        Dim hasChangesConfirmed As Boolean = False
        j = InStr(webBrowserSourceHTML, " title=""" & theTerm & """")

        If j > 7 Then
            j = InStr(j - 6, webBrowserSourceHTML, "background-color:")
            If j > 0 Then
                ' to be able to replace it, get the extent of each term with its style attribute
                Dim i As Integer = InStr(j, webBrowserSourceHTML, ";")
                If i > 0 Then i = InStr(i + 2, webBrowserSourceHTML, ";")
                If i > 0 Then
                    thePart = Mid(webBrowserSourceHTML, j, i - j + 1)
                    If isMissing = True Then
                        If InStr(thePart, termLightHighlight1) > 0 Then _
                    hasChanges = Replace(thePart, termLightHighlight1, webSourceTerminology1)
                        If InStr(thePart, termLightHighlight2) > 0 Then _
                    hasChanges = Replace(thePart, termLightHighlight2, webSourceTerminology2)
                    Else
                        If InStr(thePart, webSourceTerminology1) > 0 Then _
                    hasChanges = Replace(thePart, webSourceTerminology1, termLightHighlight1)
                        If InStr(thePart, webSourceTerminology2) > 0 Then _
                    hasChanges = Replace(thePart, webSourceTerminology2, termLightHighlight2)
                    End If

                    If Len(hasChanges) > 0 Then
                        hasChangesConfirmed = True
                        ' The Mid statement never changes the length of webBrowserSourceHTML. It
                        ' writes at most i - j + 1 characters of hasChanges, so each highlight
                        ' colour must be as long as the colour it is swapped with, or the style
                        ' text is cut short or left partly unchanged.
                        Mid(webBrowserSourceHTML, j, i - j + 1) = hasChanges
                    End If

                End If

            End If
        End If
        Return hasChangesConfirmed
    End Function
    Public Function foundExpression(ByVal theSeg As String, ByVal thisTerm As String, ByRef thisFuzziedTerm As String,
                                ByRef theReport As String) As Boolean
        ' provides fuzzied up term search down to last word
        ' used only when evaluating if tU targat is present or for QA, not for mt fuzzies
        ' CAUTION: don't forget to add fuzzy star when used for searching a gloArray
        Dim j As Integer

        ' The pattern is built only when the caller passes an empty one, and it returns through
        ' the ByRef argument so a later call can reuse it. Each word goes through fuzzyUpTerm and
        ' gets a trailing "*". theReport receives the plain words, each followed by a space.
        If Len(thisFuzziedTerm) < 1 Then
            zg = Split(thisTerm, " ")
            ' The flag is taken from the words of the term in zg, so it is True when the term has
            ' more than two words.
            Dim strongFuzzy As Boolean = zg.Length > 2
            For j = 0 To zg.Length - 1
                theReport = theReport & zg(j) & " "
                thisFuzziedTerm = thisFuzziedTerm & fuzzyUpTerm(zg(j), strongFuzzy) & "* "
            Next
        End If
        Dim foundTermAt As Integer = InstrWholeTerm(theSeg, thisFuzziedTerm.Trim, j, vbTextCompare)

        ' With no match the function ends without Return and yields False.
        If foundTermAt > 0 Then Return True

    End Function
    Public Function verifyPlaceables(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        ' Look for missing numbers, acrononyms and other placeables exactly as they appear in the source
        ' for now only checks for presence of numbers in any order anywhere in the segments
        ' Dont bother with verifying tiny segments
        If qaVerifyPlaceables = False And catMinimalSetup = False Then Exit Function
        If Len(sourceSeg) / Len(targetSeg) < 0.25 Then Exit Function
        ' Starts as a single space so the " value " lookup below also finds the first recorded
        ' value.
        qaReportedPlaceables = " "
        If InStr(sourceSeg, lessThan) > 0 Then sourceSeg = removePlusToolsTags(sourceSeg, False)
        If InStr(targetSeg, lessThan) > 0 Then targetSeg = removePlusToolsTags(targetSeg, False)
        ' Non-digits are stripped from every token containing a digit. For example, "1,000" and
        ' "1.000" both compare as "1000", and trailing punctuation on a number does not block a
        ' match.
        anodizeSegmentPlaceables(sourceSeg)
        anodizeSegmentPlaceables(targetSeg)
        Dim j, i As Integer
        Dim tempString As String
        For h As Integer = 1 To 2
            ' First time source is target for targett segment, second time they are swapped back
            tempString = targetSeg
            targetSeg = sourceSeg
            sourceSeg = tempString
            ' The padding lets a token at the start or end of the segment match the " token "
            ' lookup.
            targetSeg = " " & targetSeg & " "
            zh = Split(sourceSeg, " ")
            'any number of the same placeable will do for QA, no need to check for extra glossary entries
            For j = 0 To zh.Length - 1
                i = 0
                If Len(zh(j)) > 0 Then
                    ' check if the source is number, if yes, look for the exact match in target
                    If zh(j) Like "*[0123456789]*" Then i = 1
                    ' numbers, Dates, names from within other full expression translations
                    If i = 1 Then
                        ' This is an exact, case-sensitive match under Option Compare Binary; the
                        ' duplicate check on the next line ignores case.
                        If InStr(targetSeg, " " & zh(j) & " ") = 0 Then
                            If InStr(1, qaReportedPlaceables, " " & zh(j) & " ", vbTextCompare) = 0 Then qaReportedPlaceables = qaReportedPlaceables & zh(j) & " "
                        End If
                    End If
                End If
            Next j
        Next h
        Dim reportThem As String = ""
        ' A lone single-digit value such as "5" trims to one character and is not reported.
        If Len(qaReportedPlaceables.Trim) > 1 Then
            reportThem = "Untranslatable " & qaReportedPlaceables
            If warnIfBad = True Then
                If InStr(qaTotalWarnings, reportThem) = 0 _
            Then qaTotalWarnings = qaTotalWarnings & reportThem & vbCrLf
            Else
                QAreturns(qaID) = currentSegmentID & ControlChars.Tab & qaReportedPlaceables & ControlChars.Tab & reportThem & ControlChars.Tab _
                    & sourceAsSeenInBrowser & ControlChars.Tab & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Function verifyProperNames(sourceSeg As String, targetSeg As String, warnIfBad As Boolean) As Boolean
        'To avoid importing them all, check only for those containing at least 4 letters and ignore the rest.
        'full name defined as more than 3 letters
        ' show/report full name typo ?
        If qaVerifyProperNames = False And catMinimalSetup = False Then Exit Function
        If sourceSeg.Length < 8 Or targetSeg.Length < 8 Then Exit Function
        If Len(sourceSeg) > Len(targetSeg) Then
            If Len(sourceSeg) / Len(targetSeg) > 5 Then Exit Function
            If Len(targetSeg) / Len(sourceSeg) > 5 Then Exit Function
        End If
        Dim findPos, target1stTypo, target2ndTypo As Integer
        Dim targetTypo As String
        Dim properNameTypos As String = ""
        Dim properNames As String = ""

        'preprocessing target: no iso tags, no ending dot
        If InStr(targetSeg, lessThan) > 0 Then targetSeg = removePlusToolsTags(targetSeg, False)
        removeNonLiterals(targetSeg)
        targetSeg = targetSeg & " "

        ' check successively if the proper name is right or there is a typo after it
        For T As Integer = 0 To srcWords.Length - 1
            If Len(srcWords(T)) > 0 Then
                If Char.IsUpper(srcWords(T).Chars(0)) Then
                    findPos = 1
                    ' Repeats while the word is not found whole in the target but some target word
                    ' from findPos on starts with its first three letters. findPos grows by 3 each
                    ' pass, so the loop ends, though the same candidate can be examined more than
                    ' once.
                    Do While InStr(targetSeg, " " & srcWords(T) & " ") = 0 And InStr(findPos, targetSeg, " " & Mid(srcWords(T), 1, 3)) > 0
                        'Look for placeable candidates in targetSeg
                        target1stTypo = InStr(findPos, targetSeg, " " & Mid(srcWords(T), 1, 3))
                        target2ndTypo = InStr(target1stTypo + 1, targetSeg, " ")
                        If target2ndTypo <= target1stTypo Then target2ndTypo = Len(targetSeg) + 1
                        targetTypo = Mid(targetSeg, target1stTypo + 1, target2ndTypo - target1stTypo - 1)
                        trimWhiteSpaces(targetTypo, listOfNonLetters, 1)
                        If InStr(properNameTypos, (srcWords(T) & " ?= ")) = 0 Then
                            If properNamesContainTypo(srcWords(T), targetTypo) = True Then
                                properNameTypos = properNameTypos & srcWords(T) & " ?= " & targetTypo & ", "
                            End If
                        End If
                        findPos = findPos + 3
                    Loop
                End If
            End If
        Next
        Dim reportThem As String = ""
        If Len(properNameTypos) > 3 Then
            properNameTypos = Mid(properNameTypos, 1, properNameTypos.Length - 2)
            reportThem = "Possible proper name typo: " & properNameTypos
            If warnIfBad = True Then
                If InStr(qaTotalWarnings, reportThem) = 0 Then qaTotalWarnings = qaTotalWarnings & reportThem & vbCrLf
            Else
                ' properNames is never filled here, so this field starts with a space.
                QAreturns(qaID) = currentSegmentID & ControlChars.Tab & properNames & " " & properNameTypos & ControlChars.Tab & reportThem & ControlChars.Tab _
                    & sourceAsSeenInBrowser & ControlChars.Tab & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        Else
            Return False
        End If
    End Function
    Public Function properNamesContainTypo(ByVal sourceProper As String, targetProper As String) As Boolean
        ' Assumes no ending dot or trailing spaces
        ' it will also capture acronyms while ignoring some misspellings like numbers and also some short names
        ' it does throw off observational typos (like 4123/87 recorded as 4123/88) and that's reported as missing not a misspelling
        'NOTE that the objective is not to find typos in proper names but rather to weed them out
        Dim samePairs As Integer = 0
        Dim sourceSegLen As Integer
        Dim targetSegLen As Integer = 0

        removeNonLiterals(sourceProper)
        sourceSegLen = sourceProper.Length
        If sourceSegLen < 4 Then Return False
        targetSegLen = targetProper.Length
        If targetSegLen < 4 Then Return False
        If sourceSegLen - targetSegLen > 2 Then Return False
        If targetSegLen - sourceSegLen > 2 Then Return False
        ' Assigning the quotient to an Integer rounds it. With both lengths at least 4 and at most
        ' 2 apart, 6 / 4 = 1.5 becomes 2 and is rejected below, while 5 / 4 = 1.25 and 4 / 6 =
        ' 0.67 both become 1 and pass.
        sourceSegLen = sourceSegLen / targetSegLen
        If sourceSegLen < 0.65 Or sourceSegLen > 1.4 Then Return False

        ' The count starts at 2 and only pairs from the second character on are tested, so the
        ' count reaches the longer word's length when every pair matches, and samePairs is the
        ' number of unmatched pairs. Example: "Torronto" against "Toronto" matches 5 of 6 pairs,
        ' so the count is 7, samePairs is 8 - 7 = 1, and a typo is reported.
        Dim number_of_matching_pairs_in_longer_segment As Integer = 2
        If sourceProper.Length >= targetProper.Length Then
            'Ensure the 2-characters match in a sliding window using a for loop
            Dim pairedLetters As String
            For j As Integer = 2 To sourceProper.Length - 1
                pairedLetters = Mid(sourceProper, j, 2)
                If InStr(targetProper, pairedLetters) > 0 Then number_of_matching_pairs_in_longer_segment += 1
            Next j
            'If only 1 matching pair of letters in the short segment and 2 + from the longer one then short is at the beginning of long
            samePairs = Math.Abs(sourceProper.Length - number_of_matching_pairs_in_longer_segment)
            If samePairs < 3 Then
                ' A typo is also reported when the shorter word's text from its fourth character
                ' on does not appear in the longer one.
                If InStr(sourceProper, Mid(targetProper, 4)) = 0 Then Return True
            End If
        Else
            'Ensure the 2-characters match in a sliding window using a for loop
            Dim pair As String
            For j As Integer = 2 To targetProper.Length - 1
                pair = Mid(targetProper, j, 2)
                If InStr(sourceProper, pair) > 0 Then number_of_matching_pairs_in_longer_segment += 1
            Next j
            'If only 1 matching pair of letters in the short segment and 2 + from the longer one then short is at the beginning of long
            samePairs = Math.Abs(targetProper.Length - number_of_matching_pairs_in_longer_segment)
            If samePairs < 3 Then
                If InStr(targetProper, Mid(sourceProper, 4)) = 0 Then Return True
            End If
        End If
        ' Identical words give samePairs 0 and are not reported. Three or more unmatched pairs
        ' count as a different word, not a typo.
        If samePairs = 1 Or samePairs = 2 Then Return True

        Return False
    End Function
    Public Sub anodizeSegmentPlaceables(ByRef theSeg As String)
        'Strips everything but the digits from each placeable containing numbers
        'Does not need to check placeables without numbers as only numbers can apply to IDs, dates codes etc
        Dim j, i, k As Integer
        Dim thePlaceable As String = ""
        zh = Split(theSeg)
        For j = 0 To zh.Length - 1
            i = 0
            If Len(zh(j)) > 0 Then
                If zh(j) Like "*[0123456789]*" Then i = 1
                If i = 1 Then
                    thePlaceable = zh(j)
                    k = 1
                    For Each placeableChar As Char In thePlaceable
                        ' Marking each non-digit with Chr(5) and then removing it leaves only the
                        ' digits; for example, "12/05" becomes "1205".
                        If InStr("0123456789", placeableChar) = 0 Then Mid(thePlaceable, k, 1) = Chr(5)
                        k = k + 1
                    Next
                    If InStr(thePlaceable, Chr(5)) > 0 Then thePlaceable = Replace(thePlaceable, Chr(5), "")
                    ' Replace changes every occurrence of the token text in theSeg, not only this
                    ' token.
                    theSeg = Replace(theSeg, zh(j), thePlaceable)
                End If
            End If
        Next j
    End Sub
    Public Sub doMachineTranslate(displayInPopup As Boolean)
        Dim mtChunks As String = ""
        Dim storedVbBusy As Boolean = vbBusy
        Dim storedBlockEvents As Boolean = blockEvents
        Dim storedDgvKeyPressed As Boolean = dgvKeyPressed
        Dim storedChannel As Integer = mtChannel

        ' Lets the .Length and InStr tests below run on an empty string instead of Nothing.
        If mtTUs(mtChannel) Is Nothing Then mtTUs(mtChannel) = ""
        If MTstatus(mtChannel) > 89 Then Exit Sub
        ' Every path after these flags are set ends at TUsready, which restores them and
        ' mtChannel. Any new early exit below must go there too.
        vbBusy = True
        blockEvents = True
        dgvKeyPressed = True ' logic is that keyboard isnt locking here'
        'When CAT, show TU in the segment pop-up is requested
        If MTstatus(mtChannel) = 2 Then 'The mt prefetch has an answer waiting
            ' A waiting answer is used as is only when it is non-empty and lacks this marker
            ' sequence. Otherwise it is fetched again.
            If mtTUs(mtChannel).Length > 0 And InStr(mtTUs(mtChannel), ChrW(&H2006) & " " & ChrW(&HA0)) = 0 Then GoTo TUsready
            getMachineTranslate()
            If Len(originalDocToMT) < 2 And displayInPopup = True And autoMode = 0 Then
                blockEvents = True
                showTUsinPopup(True)
            End If
            ' Reset to the channel saved on entry, so the status tests below read the same
            ' channel.
            mtChannel = storedChannel
            If autoMode = 0 Then GoTo queueCurrentSegment
            GoTo TUsready
        End If
        mtChannel = storedChannel
        ' Queue presend for the next doc segment
        If MTstatus(mtChannel) = 3 And Len(originalDocToMT) < 2 _
            And autoMode = 0 Then
            MTtimer(mtChannel) = 0
            ' ensure that (again) it's not already processed from web browser or Source edit box
            If MTstatus(mtChannel) <> 3 Then GoTo TUsready
            MTtimer(mtChannel) = DateTimeOffset.Now.ToUnixTimeSeconds
            ' A queued prefetch ends here. When nothing could be prefetched, the channel is set to
            ' status 5.
            If preQueryNextSegment() = True Then GoTo TUsready
            MTstatus(mtChannel) = 5
            GoTo TUsready
        End If
queueCurrentSegment:
        If Len(mtTUs(mtChannel)) > 2 And autoMode = 0 Then MTstatus(mtChannel) = 3
        'Queue the current segment or chunk for mt because user needs it to type next target
        If mtChunks.Length = 0 And (MTstatus(mtChannel) = 1 Or MTstatus(mtChannel) = 3) Then
            If autoMode = 0 And MTstatus(mtChannel) = 1 Then
                currentMTid = currentSegmentID
            End If
            ' A source already prepared for MT is sent as is. Otherwise it comes from the
            ' displayed source, or from the chunk when originalDocToMT has 2 or more characters.
            If Len(mtSourcePreppedForMT) < 1 Then
                If Len(originalDocToMT) < 2 Then
                    mtSourcePreppedForMT = prepareTagsForMT(sourceAsSeenInBrowser.Trim)
                Else
                    mtSourcePreppedForMT = prepareTagsForMT(sourceChunkToMT.Trim)
                End If
            End If
            sendMachineTranslate(mtSourcePreppedForMT)
        End If
        ' if waiting is done or presend is suspended, is it ready to send or in progress?
TUsready:
        mtChannel = storedChannel
        vbBusy = storedVbBusy
        blockEvents = storedBlockEvents
        dgvKeyPressed = storedDgvKeyPressed
    End Sub
    Public Function getCatIdxMarker(ByVal localEntry As String) As String
        Dim j As Integer
        Dim spacedIdPos As Integer
        Dim thisSegXlfIdx As String
        ' If there is no match use an unlikely to match lookupIdx "!:?;><"
        j = InStr(localEntry, " id=")
        spacedIdPos = InStr(localEntry, " id =")
        ' Whichever of " id=" and " id =" comes first is used.
        If (spacedIdPos > 0 And spacedIdPos < j) Or j = 0 Then j = spacedIdPos
        If j > 0 Then
            ' For <trans-unit id="7"> the match is at 12, so 22 characters are kept before any cut
            ' at ">".
            thisSegXlfIdx = Mid(localEntry, 1, j + 10)
            If InStr(thisSegXlfIdx, ">") > 0 Then truncateStr(thisSegXlfIdx, ">", CompareMethod.Binary, 0)
            Return thisSegXlfIdx
        Else : Return "!:?;><"
        End If
    End Function
    Public Function preQueryNextSegment() As Boolean ' preps MT next segment cache in MT chunk status by reading next xlf trans-unit after currentSegment
        If autoMode <> 0 Then Return False ' all segments are prefetched for autotranslation
        Dim j As Integer = 0
        Dim n As Integer = 0
        Dim v As Integer
        Dim xlfTU As String
        Dim tusrc As String = ""
        Dim nextXlfIdx As String = ""
        'Offset the find pointer in the xlf doc 
        ' It is a step into the future, read ahead, check if the entry is in the filter and if found, load it into mtTUs(mtChannel)
        'get a pointer to the cat doc first matching segment. Dont presume id ="1" is always there
        j = InStr(dataBlock, thisEntryXlfIdx)
        'Check next three entries for any nontranslatables
        preFetchSource = ""
        ' At most three following entries are examined, skipped untranslatable ones included, and
        ' the search stops once a source is found.
        Do While n < 3 And j > 0 And preFetchSource.Length < 2
            ' The +10 moves past the current "<trans-unit" so the next entry is found.
            j = instrTag(j + 10, dataBlock, "<trans-unit", vbTextCompare, False)
            If j <= 0 Then Exit Do
            v = InStr(j, dataBlock, "</trans-unit>")
            If j > 0 And v > j Then
                ' 13 is the length of "</trans-unit>", so the closing tag is included.
                xlfTU = Mid(dataBlock, j, v - j + 13)
            Else : xlfTU = ""
            End If
            If InStr(xlfTU, """untranslatable""") = 0 Then
                nextXlfIdx = getCatIdxMarker(xlfTU)
                singleParagraphs(xlfTU, True, False)
                ListReplace(xlfTU, "> <:><,>" & ControlChars.Tab & "<:><", CompareMethod.Binary)
                ' at this point the trans-unit in xlfTU should have no internal </trans-unit> tags
                tusrc = grabPairedTag(xlfTU, "<target", 0, 1, False)
                If tusrc.Length > 10 Then
                    tusrc = Replace(tusrc, "</source>", "")
                    v = InStr(tusrc, ">")
                    If v > 0 Then tusrc = Mid(tusrc, v + 1)
                    If Len(tusrc) > 0 Then
                        If InStr(tusrc, "<") > 0 Then tusrc = convertHTML2Text(tusrc)
                    End If
                Else : tusrc = ""
                End If
                preFetchSource = grabPairedTag(xlfTU, "<source", 0, 1, False)
                If preFetchSource.Length > 10 Then
                    preFetchSource = Replace(preFetchSource, "</source>", "")
                    v = InStr(preFetchSource, ">")
                    If v > 0 Then preFetchSource = Mid(preFetchSource, v + 1)
                End If
                ' Only an entry with no target is prefetched. The first entry that already has a
                ' target ends the search with nothing to send.
                If preFetchSource.Length > 1 And tusrc.Length < 1 Then
                    preFetchSource = tagXLIFFSegment_To_Display(preFetchSource, 0, 0, False)
                    preFetchSource = prepareTagsForMT(preFetchSource.Trim)
                Else
                    preFetchSource = ""
                    Exit Do
                End If
            End If
            n = n + 1
            j = j + 10
        Loop
        ' The xxx queue will send this string to the MT server and exit
        If preFetchSource.Length > 0 Then
            ' This queue will keep this string for when it is actually added to the document
            xlfTU = thisEntryXlfIdx
            thisEntryXlfIdx = nextXlfIdx
            sendMachineTranslate(preFetchSource)
            thisEntryXlfIdx = xlfTU
            Return True
        Else : Return False
        End If
    End Function
    Public Function getTargetFromMtedTU(ByVal theSeg As String) As String
        ' A leading "MT ", "TM " or "RT " removes the first six characters. The rest is then cut
        ' at the first tab, Chr(2), Chr(3) or carriage return.
        If InStr(",MT ,TM ,RT ,", Mid(theSeg, 1, 3)) > 0 Then theSeg = Mid(theSeg, 7)
        Dim j As Integer = InStr(theSeg, ControlChars.Tab)
        If j > 0 Then theSeg = Mid(theSeg, 1, j - 1)
        j = InStr(theSeg, Chr(2))
        If j > 0 Then theSeg = Mid(theSeg, 1, j - 1)
        j = InStr(theSeg, Chr(3))
        If j > 0 Then theSeg = Mid(theSeg, 1, j - 1)
        j = InStr(theSeg, vbCr)
        If j > 0 Then theSeg = Mid(theSeg, 1, j - 1)
        Return theSeg.Trim
    End Function

End Module
