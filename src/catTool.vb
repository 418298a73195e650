' Looks up words of a source segment in a line-based glossary index, ranks the matching entries
' and queues the best ones as candidates. It also collects source placeables, wraps matched terms
' in highlight spans and clears the glossary grid. findWordInGlossary drives the lookup: it picks
' index lines with fuzzyUpTerm and evaluateExpression, then scores each one with rankCandidate
' before a trigram sort. State is shared through variables such as srcWords, whichGlo,
' gloCandidates and foundEntries. The scratch arrays zh and zg are reused: findWordInGlossary
' leaves zh holding a split pair, while both highlight methods read zh as filled by their caller.
' Records are separated by control characters: ChrW(7) before the case-preserved line, ChrW(3)
' between source and entry, and ChrW(5) & ChrW(4) between candidates.
Imports System.Text.RegularExpressions

Partial Public Module catTool

    ''' <summary>
    ''' Cuts a term to a prefix for loose prefix matching. Terms of 2 to 4 characters come back
    ''' whole because no case lowers xLen, and terms shorter than 2 are returned unchanged. Strong
    ''' mode cuts harder: "voltage" (7) gives "volt" in strong mode and "volta" otherwise, and terms
    ''' of 9 or more characters keep 6 or 7 characters.
    ''' </summary>
    Public Function fuzzyUpTerm(ByVal theTerm As String, ByVal strongFuzzy As Boolean) As String
        Dim xLen As Integer
        xLen = Len(theTerm)
        If strongFuzzy Then
            Select Case xLen
                Case Is < 2
                    Return theTerm
                Case Is > 8 : xLen = 6
                Case Is > 7 : xLen = 5
                Case Is > 6 : xLen = 4
                Case Is > 5 : xLen = 3
                Case Is > 4 : xLen = 2
            End Select
        Else
            Select Case xLen
                Case Is < 2
                    Return theTerm
                Case Is > 8 : xLen = 7
                Case Is > 7 : xLen = 6
                Case Is > 6 : xLen = 5
                Case Is > 5 : xLen = 4
                Case Is > 4 : xLen = 3
            End Select
        End If
        If xLen < 1 Then xLen = 1

        Return Mid(theTerm, 1, xLen)
    End Function

    ''' <summary>
    ''' Checks the source words after the trigger against a multiword entry. gloTerm carries a
    ''' trailing space, so Split yields one item more than the word count and the loop runs once for
    ''' each entry word after the first. Each source word's strong prefix must occur after a space
    ''' somewhere in gloTerm, and word order is not checked. Running out of source words fails only
    ''' on the first pass; after that a partial match stays True. Example: for "power supply " the
    ''' loop runs 1 to 1, the next source word "supplies" gives "suppl", and " suppl" is found, so
    ''' the result is True.
    ''' </summary>
    Public Function evaluateExpression(ByVal docTermIdx As Integer, ByVal gloTerm As String) As Boolean
        Dim gloIdx As Integer
        evaluateExpression = True
        For gloIdx = 1 To Split(gloTerm, " ").Length - 2
            If docTermIdx > srcWords.Length - 1 Then
                If gloIdx = 1 Then
                    evaluateExpression = False
                End If
                Exit For
            End If
            If InStr(1, gloTerm, " " & fuzzyUpTerm(srcWords(docTermIdx), True), vbTextCompare) = 0 Then
                evaluateExpression = False
                Exit For
            End If
            docTermIdx = docTermIdx + 1
        Next
    End Function

    ''' <summary>
    ''' Collects glossary entries for srcWords(wordIdx) from CatGloIndex(whichGlo), ranks them and
    ''' appends up to three new ones to gloCandidates(whichGlo).
    ''' </summary>
    Public Sub findWordInGlossary(ByVal wordIdx As Integer)
        Dim indexPos As Integer
        Dim candidateIdx As Integer, tabStart As Integer, tabStop As Integer, candidateFound As Boolean
        Dim triggerTerm As String
        candidateIdx = 0
        Dim shortWord As Boolean

        Dim theEntry As String

        shortWord = False
        theEntry = ""

        ' zh is grown to 1000 slots so that the 998-candidate cap plus two empty terminators fit.
        If zh.Length < 999 Then
            ReDim zh(999)
        End If
        triggerTerm = srcWords(wordIdx).ToLower
        ' Words under 5 characters must match a key exactly, either as a whole key (followed by a
        ' tab) or as the first word of a multiword key (followed by a space). Longer words visit
        ' every key that starts with their first four characters. Each key begins right after a
        ' vbCr.
        If triggerTerm.Length < 5 Then
            shortWord = True
        End If
        If shortWord Then
            indexPos = InStr(CatGloIndex(whichGlo), vbCr & triggerTerm & " ")
            If indexPos = 0 Then
                indexPos = InStr(CatGloIndex(whichGlo), vbCr & triggerTerm & vbTab)
            End If
        Else
            indexPos = InStr(CatGloIndex(whichGlo), vbCr & Mid(triggerTerm, 1, 4))
        End If
        ' Set before ranking so that rankCandidate compares source words by prefix rather than in
        ' full.
        catGloautoFuzzyThreshold = True
        Do While indexPos > 0
            ' tabStart and tabStop are reused here as the first tab and the next vbCr after the
            ' line start. A line counts only if some text precedes a tab on that same line.
            tabStart = InStr(indexPos + 1, CatGloIndex(whichGlo), vbTab)
            tabStop = InStr(indexPos + 1, CatGloIndex(whichGlo), vbCr)
            If tabStart > indexPos + 1 And tabStart < tabStop Then
                theEntry = Mid(CatGloIndex(whichGlo), indexPos + 1, tabStart - indexPos - 1).Trim
                simpleQuotesDashesApostrophes(theEntry)
                ' An asterisk key compares its text, up to the character before the one preceding
                ' the asterisk ("volt*" gives "vol"), with the start of the trigger. A multiword
                ' key checks the following words through evaluateExpression. A single-word key
                ' matches if the trigger starts with its soft prefix; key "voltage" gives "volta",
                ' which "voltages" starts with. An asterisk at index 0 or 1 falls through to the
                ' other rules.
                If theEntry.IndexOf("*") > 1 Then
                    tabStart = theEntry.IndexOf("*")
                    'A. determine whether the term is found
                    candidateFound = triggerTerm.IndexOf(theEntry.Substring(0, tabStart - 1), StringComparison.OrdinalIgnoreCase) = 0
                ElseIf InStr(theEntry, " ") > 0 Then
                    candidateFound = evaluateExpression(wordIdx + 1, theEntry & " ")
                Else
                    candidateFound = triggerTerm.IndexOf(fuzzyUpTerm(theEntry, False), StringComparison.OrdinalIgnoreCase) = 0
                End If

                If candidateFound Then
                    'first time the theEntry is matched --> store it in an array with other theEntrys that have the same length
                    ' this array will be selected after all theEntrys have been found and will be sorted from longest to shortest theEntry size.
                    Dim caseEntry As String = Mid(CatGloIndexCase(whichGlo), indexPos + 1, tabStop - indexPos - 1)
                    ' The same span is read from CatGloIndexCase, which must line up character for
                    ' character with CatGloIndex, to keep the original casing. It is cut before
                    ' its second tab, leaving the key and the first target field. With one tab or
                    ' none, tabStop becomes Len-1 and the line is kept whole.
                    tabStop = InStr(caseEntry, vbTab)
                    If tabStop > 0 Then tabStop = InStr(tabStop + 1, caseEntry, vbTab)
                    If tabStop = 0 Then tabStop = Len(caseEntry) - 1
                    If Len(caseEntry) > tabStop + 1 Then
                        caseEntry = Mid(caseEntry, 1, tabStop)
                    End If
                    ' The prefix 103 minus the entry length makes longer entries sort first:
                    ' "voltage" (7 chars) becomes "096voltage". Entries of up to 103 characters get a
                    ' three-digit prefix, which Substring(3) strips later.
                    zh(candidateIdx) = CStr(103 - theEntry.Length).PadLeft(3, "0"c) & theEntry & ChrW(7) & caseEntry
                    ' Each replacement runs only when a space actually touches a tab.
                    If InStr(zh(candidateIdx), " " & vbTab) > 0 Then ReplaceIfFound(zh(candidateIdx), " " & vbTab, vbTab, vbBinaryCompare)
                    If InStr(zh(candidateIdx), vbTab & " ") > 0 Then ReplaceIfFound(zh(candidateIdx), vbTab & " ", vbTab, vbBinaryCompare)

                    candidateIdx = candidateIdx + 1
                    ' Stops at 998 candidates (indices 0-997), leaving zh(998) and zh(999) for the
                    ' terminators.
                    If candidateIdx > 997 Then Exit Do
                End If
            End If
            If shortWord Then
                tabStart = InStr(indexPos + 1, CatGloIndex(whichGlo), vbCr & triggerTerm & " ")
                If tabStart = 0 Then
                    indexPos = InStr(indexPos + 1, CatGloIndex(whichGlo), vbCr & triggerTerm & vbTab)
                Else
                    indexPos = tabStart
                End If
            Else
                indexPos = InStr(indexPos + 1, CatGloIndex(whichGlo), vbCr & Mid(triggerTerm, 1, 4))
            End If
        Loop
        ' Two empty strings end the list, and the ranking loop stops at the first one. With no
        ' candidates, the jump skips everything and leaves gloCandidates unchanged.
        zh(candidateIdx) = "" : zh(candidateIdx + 1) = ""
        candidateIdx = candidateIdx - 1
        If candidateIdx < 0 Then GoTo gCplaceablesOnly

        Dim i As Integer
        ' An ascending sort on the three-digit prefix puts the longest keys first.
        If candidateIdx > 0 Then Array.Sort(zh, 0, candidateIdx + 1)
        'rank the terms
        'now zh has the selected candidates pointing to the shortest equivalents. 
        'zg will hold the weight and the original noncase sensitive term pointing to a string with all source-target pairs for the selected expression
        If zg.Length < 900 Then
            ReDim zg(999)
        End If
        candidateIdx = 0
        i = 0
        'copy only those candidates with the right length into zg
        Do
            ' Each candidate, with its prefix stripped, is kept only if rankCandidate returns a
            ' nonempty result. Results are packed into zg from index 0 and then closed by two
            ' empty strings.
            If zh(i) Is Nothing OrElse zh(i).Length < 2 Then Exit Do
            tabStop = zh(i).IndexOf(ChrW(7))
            If tabStop = 0 Then tabStop = zh(i).Length - 1
            theEntry = rankCandidate(wordIdx, zh(i).Substring(3)) 'selected candidates are ranked and sorted according to a new weight
            If Len(theEntry) > 0 Then zg(candidateIdx) = theEntry : candidateIdx = candidateIdx + 1
            i = i + 1
        Loop Until i > 998

        zg(candidateIdx) = "" : zg(candidateIdx + 1) = ""

        i = 0
        candidateIdx = 0
        Dim tabCount As Integer
        For i = 0 To zg.Length - 1
            If zg(i) Is Nothing Then Exit For
            tabCount = 0
            If Len(zg(i)) > 0 Then
                tabCount = InStr(zg(i), ChrW(7))
                If tabCount > 0 Then
                    ' The part before ChrW(7) splits at ChrW(3) into source words and key. This
                    ' overwrites zh, so the candidate list is gone afterwards.
                    zh = Split(Mid(zg(i), 1, tabCount - 1), ChrW(3))
                Else
                    zh = Split("A", vbTab)
                End If
            Else
                Exit For
            End If
            ' The weight counts the 3-character chunks of each side found anywhere in the other,
            ' ignoring case, for up to 41 chunks per side. It stores 9999 minus both counts as 4
            ' hex digits, so more overlap sorts first. Example: "power supply" against itself
            ' gives "pow", "er ", "sup" and "ply" hits, 4 + 4 = 8, and 9991 becomes "2707".
            If zh.Length = 2 And tabCount > 0 Then
                tabCount = 0
                For tabStart = 1 To Len(zh(0)) - 2 Step 3
                    If InStr(1, zh(1), Mid(zh(0), tabStart, 3), vbTextCompare) > 0 Then tabCount = tabCount + 1
                    If tabStart > 120 Then Exit For
                Next
                tabStop = 0
                For tabStart = 1 To Len(zh(1)) - 2 Step 3
                    If InStr(1, zh(0), Mid(zh(1), tabStart, 3), vbTextCompare) > 0 Then tabStop = tabStop + 1
                    If tabStart > 120 Then Exit For
                Next
                tabCount = 9999 - tabStop - tabCount
                zg(i) = Hex(tabCount).PadLeft(4, "0"c) & zg(i)
                candidateIdx = candidateIdx + 1
            Else
                ' Results lacking ChrW(7), or with other than exactly one ChrW(3) before it, are
                ' blanked.
                zg(i) = "" 'ignore this candidate
            End If
        Next

        candidateIdx = candidateIdx - 1
        If candidateIdx > 0 Then Array.Sort(zg, 0, candidateIdx + 1)

        'produce the glosary entries
        tabStart = 0
        tabCount = 0
        For i = 0 To zg.Length - 1
            tabStop = InStr(zg(i), ChrW(3))
            ' The text from ChrW(3) onward identifies a candidate, and it is skipped if either
            ' glossary's gloCandidates already holds it. New candidates are appended without the
            ' 4-digit weight. Only the first new one also goes to qagloCandidates, and at most
            ' three are added per call.
            If tabStop <= 3 Then Exit For
            If InStr(gloCandidates(0), Mid(zg(i), tabStop) & ChrW(5)) + InStr(gloCandidates(1), Mid(zg(i), tabStop) & ChrW(5)) = 0 Then
                'copy the candidates in the post-it column                
                If tabCount = 0 And whichGlo > -1 Then qagloCandidates = qagloCandidates & Mid(zg(i), 5) & ChrW(5)
                tabCount = tabCount + 1
                gloCandidates(whichGlo) = gloCandidates(whichGlo) & Mid(zg(i), 5) & ChrW(5) & ChrW(4)
                tabStart = tabStart + 1
            End If
            If tabStart > 2 Then Exit For
        Next
gCplaceablesOnly:
    End Sub

    ''' <summary>
    ''' Measures how many consecutive source words, starting at wordIdx, match the start of the text
    ''' after ChrW(7) in the candidate. Each matching word updates the result, and the loop stops at
    ''' the first failure. The result is therefore the longest run, written as source words &amp;
    ''' ChrW(3) &amp; candidate, or "" if the first word already fails.
    ''' </summary>
    Public Function rankCandidate(ByVal wordIdx As Integer, ByVal thisCandidate As String) As String
        Dim docTermIdx As Int32, closeCount As Integer
        Dim candidateSearchExpression As String, glossaryRankResult As String, tmpSourceExpression As String
        docTermIdx = 1 : candidateSearchExpression = "" : tmpSourceExpression = "" : glossaryRankResult = ""
        simpleQuotesDashesApostrophes(thisCandidate)
        Do
            If wordIdx > srcWords.Length - 1 OrElse Len(srcWords(wordIdx)) <= 0 Then Exit Do
            If catGloautoFuzzyThreshold Then
                closeCount = srcWords(wordIdx).Length
                ' For words over 8 characters the first 5 are used, for 6 to 8 characters the
                ' first 4, and otherwise the whole word.
                If closeCount > 8 Then closeCount = 5 Else If closeCount > 5 Then closeCount = 4
                'fuzzy match ------------
                candidateSearchExpression = candidateSearchExpression & Mid(srcWords(wordIdx), 1, closeCount) & "* "
            Else
                'bonus match --------
                candidateSearchExpression = candidateSearchExpression & srcWords(wordIdx) & " "
            End If
            tmpSourceExpression = tmpSourceExpression & srcWords(wordIdx) & " "
            simpleQuotesDashesApostrophes(tmpSourceExpression)
            ' Example: with source words "power", "supply", "unit" and a line starting "Power
            ' supply", the patterns "power*" and "power* supp*" match, but "power* supp* unit*"
            ' fails, so the run "power supply" is returned.
            If thisCandidate.ToLower Like "*" & ChrW(7) & Trim(candidateSearchExpression.ToLower) Then
                glossaryRankResult = Trim(tmpSourceExpression) & ChrW(3) & Trim(thisCandidate)
                ' A run is capped at about 256 words.
                If docTermIdx > 256 Then
                    Exit Do
                Else
                    wordIdx = wordIdx + 1
                    docTermIdx = docTermIdx + 1
                End If
            Else
                Exit Do
            End If
        Loop
        Return glossaryRankResult.Trim
    End Function

    ''' <summary>
    ''' Runs only when autoMode is 0. It rewrites the segment through the comma-separated from:to
    ''' pair list, with lessThan and moreThan filled in, collapses repeated spaces and splits the
    ''' result at spaces. Tokens that isPlaceable accepts are stored in sourcePlaceables.
    ''' </summary>
    Public Sub getSourcePlaceables(ByVal theSeg As String)
        Dim xpl As Integer, placeableOK As Integer
        Dim sortPlaceables As String
        'create a sorted vector containing source placeables
        If autoMode = 0 Then
            sortPlaceables = "-: ,': ,/: ,<: >,>:> ,lessThan: lessThan,moreThan:moreThan ,&: &,;:; "    'convert these placeables into &lt; &gt;
            sortPlaceables = sortPlaceables.Replace("lessThan", lessThan) : sortPlaceables = sortPlaceables.Replace("moreThan", moreThan)
            ListReplace(theSeg, sortPlaceables, vbBinaryCompare) 'convert the terms according to HTML Encode an standarizations
            If theSeg.IndexOf(" ") > -1 Then StripMultipleSpaces(theSeg)

            zh = Split(theSeg)
            totalPlaceables = 0
            For xpl = 0 To zh.Length - 1
                If isPlaceable(zh(xpl), 2) Then
                    ' Columns 0 and 2 take the token, and column 1 is filled by the next loop. At
                    ' most 291 tokens are kept, so the two empty terminators stay below index 299,
                    ' where the next loop also stops.
                    sourcePlaceables(totalPlaceables, 0) = zh(xpl) : sourcePlaceables(totalPlaceables, 2) = zh(xpl)
                    totalPlaceables = totalPlaceables + 1
                End If
                If totalPlaceables > 290 Then Exit For
            Next
            sourcePlaceables(totalPlaceables, 0) = "" : sourcePlaceables(totalPlaceables + 1, 0) = ""
            currentPlaceable = -1
            xpl = 0
            Do While sourcePlaceables(xpl, 0).Length > 0 And xpl < 299
                placeableOK = 0
                ' A token containing lessThan is read as a numbered tag. Characters 2-3 give its
                ' number n, and a positive n maps column 1 to tagList(n-1, 0); otherwise column 1
                ' repeats the token.
                If sourcePlaceables(xpl, 0).IndexOf(lessThan) > -1 Then placeableOK = safeIntVal(sourcePlaceables(xpl, 0).Substring(1, 2))
                If placeableOK > 0 Then
                    sourcePlaceables(xpl, 1) = tagList(placeableOK - 1, 0)
                Else
                    sourcePlaceables(xpl, 1) = sourcePlaceables(xpl, 0)
                End If
                xpl = xpl + 1
            Loop
        End If
    End Sub

    ''' <summary>
    ''' For each zh entry, the text from the second character up to ChrW(3) is the source term. The
    ''' rest after ChrW(3), prefixed by the glossary number, goes into foundEntries(l). The term is
    ''' located in a tag-blanked copy of SourceInBrowserHighlighted and wrapped in a span in both
    ''' strings at the same offsets, so the copy keeps matching the real HTML. l counts recorded
    ''' entries and entryIdx counts highlighted ones.
    ''' </summary>
    Public Sub addTermsToSourceAndHighlight(ByRef l As Integer, ByRef entryIdx As Integer)
        Dim numericValue As Integer, startTerm As Integer, stopTerm As Integer, tabPos As Integer
        Dim foundSourceTerm As String, highlightTag As String, sourceInBrowserHighlighted2 As String
        foundSourceTerm = ""
        sourceInBrowserHighlighted2 = SourceInBrowserHighlighted
        blankOutAllTags(sourceInBrowserHighlighted2)
        simpleQuotesDashesApostrophes(sourceInBrowserHighlighted2)
        For numericValue = 0 To zh.Length - 1
            If zh(numericValue).Length > 3 Then
                'get the longest term which is not a subterm into the source table
                startTerm = InStr(zh(numericValue), ChrW(3))
                stopTerm = 0
                If startTerm > 2 Then
                    foundSourceTerm = Mid(zh(numericValue), 2, startTerm - 2)
                    foundEntries(l) = CStr(whichGlo) & Mid(zh(numericValue), startTerm + 1)
                    l = l + 1
                    startTerm = InstrWholeTerm(sourceInBrowserHighlighted2, foundSourceTerm, 1, vbTextCompare)
                    If Len(foundSourceTerm) > 1 Then
                        ' The span ends at the first following character found in both
                        ' LeftWordBorder and RightWordBorder. If there is none, the For leaves
                        ' stopTerm one past the end, so the span runs to the end. One-character
                        ' terms are highlighted only when languageFamily(0) is 3, and then cover
                        ' just that character.
                        For stopTerm = startTerm + foundSourceTerm.Length - 1 To sourceInBrowserHighlighted2.Length
                            If stopTerm > 0 AndAlso InStr(LeftWordBorder, Mid(sourceInBrowserHighlighted2, stopTerm, 1)) > 0 AndAlso InStr(RightWordBorder, Mid(sourceInBrowserHighlighted2, stopTerm, 1)) > 0 Then Exit For
                        Next
                    ElseIf languageFamily(0) = 3 Then
                        stopTerm = startTerm + 1
                    End If
                End If
                If startTerm > 0 And stopTerm > startTerm And foundSourceTerm.Length > 0 Then
                    ' The span title is the target text after the first tab up to the next tab, or
                    ' a blank when there is no tab. {hColorN} stands in for the glossary's colour.
                    tabPos = InStr(zh(numericValue), vbTab)
                    If tabPos > 0 Then
                        foundSourceTerm = Mid(zh(numericValue), tabPos + 1) : truncateStr(foundSourceTerm, vbTab, vbBinaryCompare, 0)
                    Else
                        foundSourceTerm = " "
                    End If
                    highlightTag = "<span id=" & ChrW(34) & "wf" & ChrW(34) & " title=" & ChrW(34) & foundSourceTerm & ChrW(34) & " style=" & ChrW(34) & "background-color: {hColor" & whichGlo & "};" & ChrW(34) & ">"
                    If startTerm > 1 Then
                        SourceInBrowserHighlighted = Mid(SourceInBrowserHighlighted, 1, startTerm - 1) & highlightTag & Mid(SourceInBrowserHighlighted, startTerm, stopTerm - startTerm) & "</span>" & Mid(SourceInBrowserHighlighted, stopTerm)
                        sourceInBrowserHighlighted2 = Mid(sourceInBrowserHighlighted2, 1, startTerm - 1) & highlightTag & Mid(sourceInBrowserHighlighted2, startTerm, stopTerm - startTerm) & "</span>" & Mid(sourceInBrowserHighlighted2, stopTerm)
                    Else
                        SourceInBrowserHighlighted = highlightTag & Mid(SourceInBrowserHighlighted, startTerm, stopTerm - startTerm) & "</span>" & Mid(SourceInBrowserHighlighted, stopTerm)
                        sourceInBrowserHighlighted2 = highlightTag & Mid(sourceInBrowserHighlighted2, startTerm, stopTerm - startTerm) & "</span>" & Mid(sourceInBrowserHighlighted2, stopTerm)
                    End If
                    ' Re-blanking the copy hides the inserted span, so later terms cannot match
                    ' inside it.
                    blankOutAllTags(sourceInBrowserHighlighted2)
                    entryIdx = entryIdx + 1
                End If
            End If
            ' At most 99 zh entries are read, and the loop also stops once l passes 98.
            If numericValue > 98 Or l > 98 Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Each zh entry is split at tabs into source and target. A source already contained, ignoring
    ''' case and starting from the second character, in any foundEntries slot before the first empty
    ''' one is skipped. Otherwise the source is stored in that empty slot with the prefix ChrW(4)
    ''' &amp; "3", appended to gloCandidates(whichGlo) in the same separator layout, and highlighted
    ''' in the passed string.
    ''' </summary>
    Public Sub addRemoteTermsToSourceAndHighlight(ByRef sourceInBrowserHighlighted As String)
        Dim numericValue As Integer, startTerm As Integer, stopTerm As Integer, n As Integer
        n = 0
        For numericValue = 0 To zh.Length - 1
            If zh(numericValue).Length > 3 Then
                'get the longest term which is not a subterm into the source table
                zg = Split(zh(numericValue), vbTab)
                If zg.Length > 1 Then
                    For stopTerm = 0 To foundEntries.Length - 1
                        If Len(foundEntries(stopTerm)) < 1 Then
                            Exit For
                        Else
                            If InStr(2, foundEntries(stopTerm), zg(0), vbTextCompare) > 0 Then
                                ' -1 marks a duplicate; otherwise the For leaves stopTerm at the
                                ' first empty slot.
                                stopTerm = -1
                                Exit For
                            End If
                        End If
                    Next
                End If
                startTerm = 0
                If stopTerm >= 0 And zg.Length > 1 Then
                    foundEntries(stopTerm) = ChrW(4) & "3" & zg(0) & ChrW(3) & zg(0)
                    gloCandidates(whichGlo) = gloCandidates(whichGlo) & zg(0) & ChrW(3) & zg(1) & ChrW(7) & zh(numericValue) & ChrW(5) & ChrW(4)
                    ' This takes the first case-insensitive occurrence anywhere, not a whole-term
                    ' match, and ends the span at the next LeftWordBorder character. Sources of 1
                    ' or 2 characters are stored but not highlighted.
                    startTerm = InStr(1, sourceInBrowserHighlighted, zg(0), vbTextCompare)
                    For stopTerm = startTerm + zg(0).Length - 1 To sourceInBrowserHighlighted.Length
                        If InStr(LeftWordBorder, Mid(sourceInBrowserHighlighted, stopTerm, 1)) > 0 Then Exit For
                    Next
                End If
                If startTerm > 0 And stopTerm > startTerm And zg(0).Length > 2 Then
                    If startTerm > 1 Then
                        sourceInBrowserHighlighted = Mid(sourceInBrowserHighlighted, 1, startTerm - 1) & "<span id=wf style=" & ChrW(34) & "background-color: {hColor}" & ";" & ChrW(34) & ">" & Mid(sourceInBrowserHighlighted, startTerm, stopTerm - startTerm) & "</span>" & Mid(sourceInBrowserHighlighted, stopTerm)
                    Else
                        sourceInBrowserHighlighted = "<span id=wf style=" & ChrW(34) & "background-color: {hColor}" & ";" & ChrW(34) & ">" & Mid(sourceInBrowserHighlighted, startTerm, stopTerm - startTerm) & "</span>" & Mid(sourceInBrowserHighlighted, stopTerm)
                    End If
                    n = n + 1
                End If
            End If
            If numericValue > 98 Then
                Exit For
            End If
        Next
        ' n counts highlights, and an empty string is written at entriesToHighlight(n).
        entriesToHighlight(n) = ""
    End Sub

    ''' <summary>
    ''' Blanks columns 0 and 1 of dgvGlo from the top and stops at the first row whose column 1 is
    ''' already empty, so rows after a gap keep their values.
    ''' </summary>
    Public Sub clearPostIt()
        Dim rowIdx As Integer
        For rowIdx = 0 To QAform.dgvGlo.Rows.Count - 1
            If Len(QAform.dgvGlo.Rows(rowIdx).Cells(1).Value) <= 0 Then Exit For
            QAform.dgvGlo.Rows(rowIdx).Cells(0).Value = "" : QAform.dgvGlo.Rows(rowIdx).Cells(1).Value = ""
        Next
    End Sub
End Module
