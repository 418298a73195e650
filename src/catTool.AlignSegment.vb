Partial Public Module catTool

    Public Sub findMatchesInAlignedTM(ByVal srcSeg As String)
        Dim trgtSeg As String = ""
        Dim x As Integer
        Dim docSourceRawWithTags As String = ""

        ' Cleared first so that a failed lookup leaves an empty entry for this channel.
        mtTUs(mtChannel) = ""

        If InStr(srcSeg, "&f") > 0 Then
            'Exempting equations from leading spaces...
            ReplaceIfFound(srcSeg, " ;", ";", CompareMethod.Binary)
        End If

        SimpleQuotesDashesApostrophes(srcSeg)
        'This one is possibly important: we DO NOT NEED spaces on the opposite side of equations to match... Weird...
        noWhiteSpaceInAround(srcSeg)

        If InStr(srcSeg, "  ") > 0 Then StripMultipleSpaces(srcSeg)

        ' This copy is taken before the "&f" overwrite, so restoreTagsFromDoc gets the real tag
        ' text.
        docSourceRawWithTags = srcSeg
        'Simplified matching of segment with tags to matching segments with or without tags (tags are always an area with same amount of letters anyway)
        x = InStr(srcSeg, "&f")
        Do While x > 0
            'Need to check if the pattern is {&f......&f}. In that case, an X is irrelevant in the maching. Weirdest way I'll find it there are two of these within the same segment. 
            'Ok, fine, careful parsing... 
            x = InStr(x + 2, srcSeg, "&f")
            If x = 0 Then Exit Do
            ' Only the character right after the closing "&f" of each pair is overwritten.
            ' Segments whose tags differ only there still match, and the length does not change.
            Mid(srcSeg, x + 2, 1) = "A"    'No sense at all here but to have the same number of characters... well *almost* same number of characters... ±1...
            x = InStr(x + 2, srcSeg, "&f")
        Loop

        'Note the \n for finding '\n<segment><tab>'
        '... MT has the "alignment" also at top: we search for the string segment + tab, starting from pos 2 (marking the presence of the initial \n)
        x = InStr(1, cacheAliMT(mtChannel), vbLf & srcSeg & vbTab, CompareMethod.Text)

        'If x>0 the segment could be found. Let's copy the translation to trgtseg:
        Dim numTab As Integer = 0
        Dim numCR As Integer = 0

        If x > 0 Then
            numTab = InStr(x, cacheAliMT(mtChannel), vbTab)
            If numTab > 0 Then
                numCR = InStr(numTab, cacheAliMT(mtChannel), vbCr)
            End If
        End If

        ' At least one source character must come before the tab and at least two target
        ' characters before the CR. With the tab at 10 and the CR at 13, the target is the
        ' characters at 11 and 12.
        If x > 0 And numTab > x + 1 And numCR > numTab + 2 Then 'I leave at least one character of source or target to avoid inclusion of tan and CR...
            trgtSeg = Mid(cacheAliMT(mtChannel), numTab + 1, numCR - numTab - 1) 'Cutting back the tab and the CR, as needed.
            trimWhiteSpaces(trgtSeg, "", 0)
            restoreTagsFromDoc(docSourceRawWithTags, trgtSeg)

            If Len(srcSeg) > 0 And Len(trgtSeg) > 0 Then

                If mtProperties(mtChannel).mtVisibleName Is Nothing Then
                    'Reading the edits and changes to the table, if any.
                    getMTparameters()
                End If
                ' The visible name is forced to exactly two characters, falling back to "xx".
                If mtProperties(mtChannel).mtVisibleName.Length <> 2 Then
                    mtProperties(mtChannel).mtVisibleName = "xx"
                    mtProperties(mtChannel).mtName = "xx"
                End If
                ' Non-breaking spaces appear as "⚬" in the stored entry.
                If InStr(trgtSeg, ChrW(160)) > 0 Then trgtSeg = Replace(trgtSeg, ChrW(160), "⚬")
                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtVisibleName & " " & trgtSeg & ChrW(3) & makeGenericTu(trgtSeg)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The fields are tab-separated: time stamp, user initials, "0", source language, docSourceRaw,
    ''' target language and the given target, ending with a tab. The source text comes from the
    ''' module-level docSourceRaw, not from a parameter.
    ''' </summary>
    Public Function makeGenericTu(ByVal theTarget As String) As String
        '\t\t0\t<srcLang>\t<srcSeg>\t<trgtLang>\t<Trgtseg>\t

        makeGenericTu = Now.ToString("yyyyMMdd~HHmmss") & vbTab & fileUserInitials & vbTab & "0" & vbTab & flObject(fileChannel).bSourceLang & vbTab & docSourceRaw & vbTab & flObject(fileChannel).bTargetLang & vbTab & theTarget & vbTab
    End Function
    Public Sub singleParagraphs(ByRef strT As String, Optional ByVal noParagraphs As Boolean = False, Optional ByVal reduceToJustCR As Boolean = False)
        ' noRet1 is built once and then reused. After § becomes CR, it lists CR LF, LF, CR space
        ' CR, CR CR and a double space, each paired with a CR or a single space.
        If Len(noRet1) < 10 Then
            noRet1 = "§" & vbLf & ":§," & vbLf & ":§,§ §:§,§§:§,  : "
            noRet1 = noRet1.Replace("§", vbCr)
        End If

        'Taking care of composed exceptions...
        ListReplace(strT, noRet1, CompareMethod.Binary)

        ' Removing every CR first leaves nothing for the CR LF step below, so noParagraphs gives
        ' one unbroken line.
        If noParagraphs = True Then strT = strT.Replace(vbCr, "")

        'SINGLE  PARAGRAPH
        If reduceToJustCR = False Then strT = strT.Replace(vbCr, vbCrLf)
        StripMultipleSpaces(strT)
        strT = strT.Trim()
    End Sub
    Public Sub removeMTParagraphs(ByRef strT As String)
        ' Paragraph breaks are first reduced to bare CR so the CR entries of the list below can
        ' match.
        singleParagraphs(strT, False, True)
        'IMPORTANT: this task has a risky component: endings of numbers could be parameters, not necessarily indications to have a specific line ending...
        Dim strN As String = Replace("{§] :{§],{§].:{^p},{§]:{^p}, ]§{:]§{,]§{ :]§{,.]§{.:{^p},.]§{:.{^p},]§{.:{^p},]§{:{^p},{^p}  {^p}:{^p},{^p},{^p} {^p}:{^p}", "{§]", "<hr>")
        strN = Replace(strN, "]§{", "<wbr>")
        strN = Replace(strN, "{^p}", vbCr)

        ListReplace(strT, strN, CompareMethod.Binary)

        ' Digits are handled from 1 upward, and the loop stops at the first digit with no " . {"
        ' occurrence. So " . {3" stays when no " . {2" is present.
        For i As Integer = 1 To 9
            If InStr(strT, " . {" & i) <= 0 Then Exit For
            strT = Replace(strT, " . {" & i, " {" & i)
        Next

    End Sub
    Public Sub sameEndingPunctuation(ByVal modelString As String, ByRef theString As String)
        Dim y As Integer
        Dim lenM As Integer = Len(modelString)
        If lenM < 3 Or Len(theString) < 3 Then Exit Sub
        ' Trailing characters from ".?!: " are removed only when the model does not end in one of
        ' ".?!:". Model "Hello" turns "Hola. " into "Hola", while model "Hi!" leaves it as it is.
        ' The first character is never touched, and any ChrW(5) already in theString is removed
        ' too.
        For y = Len(theString) To 2 Step -1
            If InStr(".?!: ", Mid(theString, y, 1)) <= 0 Then
                Exit For
            ElseIf InStr(".?!:", Mid(modelString, lenM, 1)) = 0 Then
                Mid(theString, y, 1) = ChrW(5)
            End If
        Next
        If InStr(theString, ChrW(5)) > 0 Then theString = Replace(theString, ChrW(5), "")
    End Sub

    Public Sub align2docs(ByVal strSource As String, ByVal strTarget As String)
        'This routine align trasing back the docParId, coming forward until it gets an aligniment. Once it gets it, continues until the last one without gaps.
        'This covers cases where alignment gets hard...
        Dim docId As Integer = 0
        Dim a As Integer
        Dim b As Integer
        Dim numero0000 As Integer = 0
        Dim z As Integer
        Dim cont As Integer = 0
        Dim retRead1 As String = ""
        Dim aliText As String = ""
        strBuildAlign.Clear()
        If InStr(strTarget, "MT ") = 1 Then strTarget = getTargetFromMtedTU(strTarget)
        removeMTParagraphs(strSource)
        convertJsonHTML(strSource)
        convertXml2Text(strSource, True)
        SimpleQuotesDashesApostrophes(strSource)
        removeMTParagraphs(strTarget)
        'docId is the index used to scan source and target

        '1a. Seek first occurrence with same document id (as between parentheses) - and with only 4 digits.
        Do While numero0000 < 9999
            ' Only a "{" followed by four digits starting 1 to 9, with a "}" within the next seven
            ' characters, counts. The first such marker below 9999 sets docParId to its value
            ' minus 1000, so {1005} gives 5.
            docId = InStr(docId + 1, strTarget, "{")
            If docId = 0 Then Exit Do

            a = InStr(docId + 1, strTarget, "}")
            If a > docId And a < docId + 8 Then
                If Mid(strTarget, docId + 1, 4) Like "[1-9][0-9][0-9][0-9]" Then
                    numero0000 += 1
                    z = safeIntVal(Mid(strTarget, docId + 1, 4))
                    If z > 999 And z < 9999 Then docParId = z - 1000 : Exit Do
                End If
            End If
        Loop

        ' With no marker at all, alignment starts from id 1.
        If numero0000 = 0 Then docParId = 1     '...No paragraphs marks at all...

        ' a starts past the previous marker and the two characters after it, so a marker at
        ' position 10 gives a = 18. When that marker is missing, 2 and 3 still pass the check
        ' further down so alignment can start from the top. A 0 from a failed search below skips
        ' the pair.
        a = InStr(strSource, "{" & docParId + 1000 - 1 & "}")
        If a = 0 Then
            a = 2 '1 is where the translation comes from, cero where a translation cannot be found.
        Else
            a = a + 8
        End If
        numero0000 = InStr(strTarget, "{" & docParId + 1000 - 1 & "}")
        If numero0000 = 0 Then
            numero0000 = 3 '1 is where the translation comes from, cero where a translation cannot be found.
        Else
            numero0000 = numero0000 + 8
        End If

        '2: establish from where to where we can align freely.
        While True
            If a > 1 Then
                b = InStr(a, strSource, "{" & docParId + 1000 & "}")
            Else
                b = 0
            End If
            If numero0000 > 1 Then
                z = InStr(numero0000, strTarget, "{" & docParId + 1000 & "}")
            Else
                z = 0
            End If
            ' The text between two consecutive markers is split on CR and paired line by line.
            ' Surplus lines on the longer side are dropped, and pairs where either side has one
            ' character or fewer are skipped.
            If b > 0 And z > 0 And a > 1 And numero0000 > 2 Then

                retRead1 = Mid(strSource, a - 1, b - a + 1)

                trimWhiteSpaces(retRead1, "", 0)
                docId = retRead1.IndexOf(".")
                If docId > -1 And docId < 2 Then retRead1 = retRead1.Substring(docId + 1)
                zh = Split(retRead1, vbCr)
                If numero0000 > 4 Then 'We make sure it is not a tag how is splitted in some different way in the target.
                    If InStr(Mid(strTarget, numero0000 - 4, 2), lessThan) > 0 Then
                        numero0000 = numero0000 - 1
                    End If
                End If
                retRead1 = Mid(strTarget, numero0000 - 2, z - numero0000 + 1)
                docId = retRead1.IndexOf(".")
                If docId > -1 And docId < 2 Then retRead1 = retRead1.Substring(docId + 1)
                trimWhiteSpaces(retRead1, "", 0)

                zg = Split(retRead1, vbCr)
                For docId = 0 To zh.Length - 1
                    If docId > zg.Length - 1 Then Exit For
                    trimWhiteSpaces(zh(docId), "", 0)
                    trimWhiteSpaces(zg(docId), "", 0)
                    If Len(zh(docId)) > 1 And Len(zg(docId)) > 1 Then
                        sameEndingPunctuation(zh(docId), zg(docId))
                        ' Each pair is stored as source, tab, target, CR LF.
                        ' findMatchesInAlignedTM looks for exactly this shape: LF + source + tab,
                        ' with the target cut at the CR.
                        strBuildAlign.Append(zh(docId) & vbTab & zg(docId) & vbCrLf)
                    End If
                Next

                a = b + 8
                numero0000 = z + 8
                docParId += 1
            Else
                'we cannot match through {id}
                If a = 0 Then cont = cont + 1
                If cont > 25 Then Exit While
                a = InStr(strSource, "{" & docParId + 1000 & "}")
                If a > 0 Then a = a + 8
                numero0000 = InStr(strTarget, "{" & docParId + 1000 & "}")
                If numero0000 > 0 Then numero0000 = numero0000 + 8
                docParId += 1
            End If


        End While

        'Post MT:
        retRead1 = makeAliFileName(fileName(fileChannel, 0))
        readFileIntoString(retRead1, aliText, "")
        ' An empty or one-character file restarts with a header naming the first two letters of
        ' freeMTname, so freeMTname needs at least two characters.
        If aliText.Length < 2 Then
            aliText = "+Tools post-MT alignment. " & freeMTname.Substring(0, 2).ToUpper & vbCrLf & strBuildAlign.ToString
        Else
            aliText = aliText & vbCrLf & strBuildAlign.ToString
        End If
        ' Past 1,000,000 characters, only the text from character 500,000 onward is kept, under a
        ' fresh header line.
        If aliText.Length > 1000000 Then
            aliText = "+Tools post-MT alignment. " & freeMTname.Substring(0, 2).ToUpper & vbCrLf & Mid(aliText, 500000)
        End If
        writeStringIntoFile(retRead1, aliText)
        ' The new text goes into both channel caches as well as the file, so later lookups see it
        ' without rereading.
        cacheAliMT(mtChannel) &= vbCrLf & strBuildAlign.ToString
        cacheAliMT(oMtChannel) &= vbCrLf & strBuildAlign.ToString

    End Sub
    Public Sub blankOutPairedTags(ByRef parCopy As String, ByVal blankCar As Char)
        'Normal method fo blanking out interior of paired tags from segmentation: will convert some special, paired tags into items within a couple of dies. A lot of code, but fairly impeccable.
        'exceptions: those were empty tags where some content is to be protected until opening, but an empty tag is to remain available in the segment.

        Dim limiter As Integer = 0
        Dim a As Integer = 0
        Dim tmpS As String = ""

        If pairedTagsArray(0) Is Nothing Then pairedTagsArray(0) = ""

        If pairedTagsArray(0).Length < 2 Then
            pairedTagsArray(0) = "<wp:positionH"
            pairedTagsArray(1) = "<wp:positionV"
            pairedTagsArray(2) = "<a:custGeom"

        End If

        ' Each paired element found is overwritten with blankCar characters of the same length, so
        ' character positions in parCopy do not move. limiter is shared by all three tag names, so
        ' one call makes at most 32000 replacements.
        For a = 0 To 2
            If InStr(parCopy, pairedTagsArray(a)) > 0 Then
                tmpS = grabPairedTag(parCopy, pairedTagsArray(a), 0, 1, False)
                Do Until tmpS.Length = 0 Or limiter >= 32000
                    If InStr(parCopy, tmpS) > 0 Then
                        parCopy = Replace(parCopy, tmpS, StrDup(tmpS.Length, blankCar))
                    End If
                    tmpS = grabPairedTag(parCopy, pairedTagsArray(a), 0, 1, False)
                    limiter += 1
                Loop
            End If
        Next

    End Sub
    Public Sub replaceField(ByRef thePar As String, ByVal strT As String, ByVal startFrom As Integer)
        'given the full text raw says the instruction field starting at startFrom is of size strT.
        If InStr(strT, "᚜") > 0 Then
            If InStr(strT, "<!--᚜") > 0 And isDebugger Then WfMessageBox("replaceField() problem", MsgBoxStyle.OkOnly, "+Tools")
        End If

        Dim strY As String = Replace(strT, "<", "ᚙ")
        If InStr(strY, softBreak) > 0 Then strY = Replace(strY, softBreak, "ᚘ")
        strY = Replace(strY, ">", "ᚚ")
        strY = Replace(strY, "=", "᚛")
        strY = Replace(strY, ":", ChrW(&H169E))

        ' The field replaces Len(strT) characters of thePar starting at startFrom. Its "<", soft
        ' breaks, ">", "=" and ":" become other characters inside a comment, so they are no longer
        ' read as markup.
        If startFrom < 2 Then
            thePar = "<!--᚜" & strY & ChrW(&H169D) & "-->" & Mid(thePar, startFrom + Len(strT))
        Else
            thePar = Mid(thePar, 1, startFrom - 1) & "<!--᚜" & strY & ChrW(&H169D) & "-->" & Mid(thePar, startFrom + Len(strT))
        End If
    End Sub
    Public Sub blankOutAllTags(ByRef parCopy As String)
        'Normal method fo blanking out interior of all tags from segmentation, to avoid translating functions' names, etc.

        Dim a As Integer = InStr(parCopy, "<", CompareMethod.Binary)
        Dim x As Integer
        Do While a > 0
            x = InStr(a, parCopy, ">", CompareMethod.Binary)
            If x <= a + 1 Then Exit Do
            ' The tag, brackets included, becomes ChrW(6) characters of the same length. The scan
            ' stops at an empty "<>" or at a "<" with no later ">".
            Mid(parCopy, a, x - a + 1) = StrDup(x - a + 1, ChrW(6))
            a = InStr(x, parCopy, "<", CompareMethod.Binary)
        Loop

    End Sub
    Public Sub segmentOpenXml(ByVal thePar As String, ByRef segmentedPar As String)
        Dim a As Integer = 0
        Dim b As Integer = 0
        Dim x As Integer
        Dim y As Integer = 0
        Dim mbOrig As String = ""
        Dim txtInHead As Integer = 1
        Dim segmentedSegment As String = ""
        Dim alreadyProcessedPar As String = ""
        Dim headTag As String = ""
        Dim tailTag As String = ""
        Dim parTailTag As String = ""

        'CLEANING UP BEGINNINGS AND ENDS OF PARAGRAPHS
        'IMPORTANT: the presence of edits, revision marks, comments, etc., use to inject paragrah containers in the body of the paragraph. This will not fit in the system.
        thePar = thePar.Trim(allWhite)
        If InStr(thePar, vbCr) + InStr(thePar, vbLf) > 0 Then singleParagraphs(thePar, True, False)
        segmentedSegment = thePar
        segmentedPar = ""
        Dim isNotTranslatable As Boolean = False
        isLineBreakInParagraph = False
        If InStr(thePar, softBreak) > 0 Then isLineBreakInParagraph = True
        If InStr(thePar, "<w:br/>") > 0 Then isLineBreakInParagraph = True
        If InStr(thePar, vbVerticalTab) > 0 Then isLineBreakInParagraph = True
        If InStr(thePar, "<w:tab/>") > 0 Then isLineBreakInParagraph = True
        Try
            'removing conflicting beginnings and endings tags...
            removeRedundantAttributes(thePar, isNotTranslatable)

            '1. identify the start and end of a segment that could include some text: how depends on the type of document... Dealing with an openXML
            b = instrTag(1, thePar, "<w:r", CompareMethod.Text, False)
            y = 0
            If b > 0 Then  '1a. Grab all code from <w:r to text start if possible, depending on document type; neutralize the attributes inside: <w: t>, <w:delText...
                y = instrTag(1, thePar, "<w:t", CompareMethod.Text, False)
            End If

            ' A paragraph with no run or no text element passes through as a single skeleton
            ' comment with no trans-unit.
            If y = 0 Then
                segmentedPar = "<!--WFX" & thePar & "XFW-->" & vbCrLf
                Exit Sub
            Else
                headTag = Mid(thePar, 1, b - 1)
                thePar = Mid(thePar, b)
            End If

            a = 1
            b = InStr(3, thePar, "</w:p>")
            If b > 1 Then
                y = InStrRev(thePar, "</w:r>", b)
                ' Adding 6, the length of "</w:r>", keeps the last run close in thePar and moves
                ' only what follows it into parTailTag.
                If y > 0 Then b = y + 6
                parTailTag = Mid(thePar, b)
                thePar = Mid(thePar, 1, b - 1)
            End If

            ReplaceIfFound(thePar, " >", ">", CompareMethod.Binary)

            If isTranslatable(thePar) = False Then
                isNotTranslatable = True
            Else
                ' mbOrig keeps the length of thePar with every tag overwritten by ChrW(6), so the
                ' positions a and b found through mbOrig index straight into thePar.
                mbOrig = thePar
                blankOutPairedTags(mbOrig, ChrW(6))
                blankOutAllTags(mbOrig)
            End If
            Dim hasCreatedTarget As Boolean = False
            Do While Not docId >= 10000
                'segment level

                b = thePar.Length + 1
                segmentedSegment = ""
                Dim eorRaw As Boolean = False
                If isNotTranslatable = False Then
                    findSegmentInOpenXmlParagraph(thePar, mbOrig, a, b)
                    If b <= a Or b < 2 Then Exit Do
                    segmentedSegment = Mid(thePar, a, b - a + 1)

                    If InStr(segmentedSegment, "{pAr}") > 0 Then segmentedSegment = segmentedSegment.Replace("{pAr}", "")
                    If InStr(segmentedSegment, softBreak) > 0 Then
                        segmentedSegment = Replace(segmentedSegment, softBreak, "<br>")
                    End If
                    If InStr(segmentedSegment, userSegmentBreak) > 0 Then
                        segmentedSegment = Replace(segmentedSegment, userSegmentBreak, "")
                        tailTag = "<userSegmentBreak>" & tailTag
                    End If

                    If isTranslatable(segmentedSegment) Then
                        'If we cannot add a segment conatiner in the run, we'll leave everything inside, separated by _EoR_...._EoR_, breaking existing runs (tag <w:r....<w:t...) where this separators are to be found.
                        'Nevertheless, checking the Run initial tag to close it and reopening before doing a new segmentation.
                        x = instrRevTag(alreadyProcessedPar, "<w:r", 0)
                        y = instrRevTag(alreadyProcessedPar, "</w:r>", 0)
                        If x > 0 And x > y Then
                            y = instrTag(x, alreadyProcessedPar, "<w:t", CompareMethod.Text, False)
                            If y > 0 Then y = InStr(y, alreadyProcessedPar, ">")
                            If y - x > 12 Then
                                'If smaller than 12 characters, I am seeing a simple <w:r><w:t>_EoR_... where there is no need to do that.
                                headTag = headTag & "</w:t></w:r>" & Mid(alreadyProcessedPar, x, y - x + 1)
                                ReplaceIfFound(segmentedSegment, "_EoR_SoR_", "</w:t></w:r><w:r><w:t>", CompareMethod.Binary)
                            End If
                        End If
                        x = InStr(segmentedSegment, "_EoR_SoR_")
                        While x > 0
                            y = InStrRev(segmentedSegment, "<w:t ", x)
                            If y = 0 Then y = InStrRev(segmentedSegment, "<w:r ", x)
                            If y > 0 And y < x Then 'Another check. If the <w:r ourside the separator is already close </w:r> by, we cannot do this.
                                If InStr(Mid(segmentedSegment, y, x - y), "</w:t>") = 0 Then
                                    ' 9 is the length of "_EoR_SoR_". The separator is replaced
                                    ' only when no "</w:t>" lies between it and the nearest
                                    ' preceding text or run start tag.
                                    segmentedSegment = Mid(segmentedSegment, 1, x - 1) & "</w:t></w:r><w:r><w:t>" & Mid(segmentedSegment, x + 9)
                                End If
                            End If
                            x = x + 5
                            x = InStr(x, segmentedSegment, "_EoR_SoR_")
                        End While
                        ReplaceIfFound(segmentedSegment, "_EoR_SoR_", "", CompareMethod.Binary)
                        y = 0
                        If instrTag(5, segmentedSegment, "<w:r", CompareMethod.Text, False) = 0 Then
                            'Simplest case, we do not have any condundrum here...
                            'Extract head tags into headTag. Remove ending fragment for translation.
                            y = instrTag(1, segmentedSegment, "<w:t", CompareMethod.Text, False)
                            If y > 0 Then y = InStr(y, segmentedSegment, ">")
                            If y > 0 Then
                                headTag = headTag & Mid(segmentedSegment, 1, y) & vbCrLf
                                segmentedSegment = Mid(segmentedSegment, y + 1)
                                x = InStrRev(segmentedSegment, "</w:t></w:r>", -1)
                                If x > 0 Then
                                    'Extract tail tags
                                    segmentedSegment = Mid(segmentedSegment, 1, x - 1)
                                    eorRaw = True
                                End If
                            End If
                        End If

                        extractXmlHeadTailtags(segmentedSegment)

                        alreadyProcessedPar = segmentedSegment

                        segmentedSegment = tagOpenXMLSegment_To_XLIFF(segmentedSegment)


                        If catSourceHeadTag.Length > 0 Then
                            headTag = headTag & vbCrLf & catSourceHeadTag    'Prepennding the previous element tags to whatever we have been catching since there were not segmenetable...

                        End If
                        If catSourceTailTag.Length > 0 Then
                            tailTag = tailTag & vbCrLf & catSourceTailTag
                        End If

                    Else
                        isNotTranslatable = True

                    End If
                Else
                    segmentedSegment = thePar
                    a = 1
                    b = segmentedSegment.Length
                    ReplaceIfFound(segmentedSegment, "_EoR_SoR_", "", CompareMethod.Binary)
                    alreadyProcessedPar = segmentedSegment
                End If

                If headTag.Length > 0 Then headTag = "<!--WFX" & headTag & "XFW-->"
                If tailTag.Length > 0 Then tailTag = "<!--WFX" & tailTag & "XFW-->"

                ' Untranslatable units get ids such as "7-1" and "7-2" from a per-paragraph
                ' counter and do not advance docId. Only translatable units use up docId, which
                ' ends the loop at 10000.
                If isNotTranslatable = True Then
                    headTag = headTag & "<trans-unit id=""" & docId & "-" & txtInHead & """>" & vbCrLf
                    txtInHead = txtInHead + 1
                Else
                    headTag = headTag & "<trans-unit id=""" & docId & """>" & vbCrLf
                    docId = docId + 1 'this is the crucial counter...
                    catSourceChars = catSourceChars + Len(convertHTML2Text(segmentedSegment))
                End If
                If isNotTranslatable = True Then headTag = headTag.Replace("<trans-unit id=", "<trans-unit type=""untranslatable"" id=")

                segmentedPar = segmentedPar & headTag & "<source>" & segmentedSegment & "</source>" & vbCrLf & "<target></target>" & vbCrLf & tailTag

                If catPretranslateOnOpen = True Then
                    If Not isNotTranslatable = True And Len(segmentedSegment.Trim) > 1 Then
                        addToDocumentToTranslate(segmentedSegment)
                        hasCreatedTarget = True
                    End If
                End If

                ' The "</w:t></w:r>" cut from the segment above is put back after the trans-unit.
                If eorRaw = True Then
                    'In the tail tag we've got the enconter that has to see nom target again and disrupt the trans-unit tag.
                    'I will configure PlusTools to addapt the translated target to avoid the Trans-unit closing...
                    segmentedPar = segmentedPar & "</trans-unit>" & vbCrLf & "<!--WFX</w:t></w:r>XFW-->" & vbCrLf
                Else
                    segmentedPar = segmentedPar & "</trans-unit>" & vbCrLf
                End If


                'ok, so we have our segment. Now I have to check wether the next segment begins just after some white spaces...
                b = b + 1
                x = b
                ' Whitespace right after a segment goes into a skeleton comment, so it stays in
                ' the file but is not offered for translation.
                While InStr(listOfWhiteSpaces, Mid(thePar, x, 1)) > 0 And x < mbOrig.Length - 1
                    x = x + 1
                End While
                'By here, x is either pointing to a white or to the same character than b
                segmentedSegment = ""
                If x > b Then
                    'the next segment begins just after a white space.
                    segmentedPar = segmentedPar & "<!--WFX" & Mid(thePar, b, x - b) & "XFW-->" & vbCrLf
                    b = x
                End If

                ' An untranslatable paragraph is emitted as a single unit, so the loop ends after
                ' it.
                If isNotTranslatable = True Or b > mbOrig.Length - 2 Then Exit Do

                a = b

                headTag = ""
                tailTag = ""
            Loop

            If catPretranslateOnOpen = True Then
                If hasCreatedTarget Then
                    x = InStrRev(originalDocToMT, vbCr)
                    If x > 4 Then
                        If InStr(originalDocToMT, "{" & docParId + 1000 & "}") = 0 Then
                            ' The marker is written as " {NNNN}. ", where NNNN is docParId plus
                            ' 1000. align2docs searches for this form, and its "+ 8" skips the six
                            ' marker characters and the ". " after them.
                            originalDocToMT = originalDocToMT & " {" & docParId + 1000 & "}. "
                        End If
                    End If
                    docParId += 1
                End If
            End If

            If parTailTag.Length > 0 Then segmentedPar = segmentedPar & "<!--WFX" & parTailTag & "XFW-->" & vbCrLf


        Catch ex As Exception
            debugReport("Error in Sub segmentOpenXml()", "")
        End Try

    End Sub


End Module
