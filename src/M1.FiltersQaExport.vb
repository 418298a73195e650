Imports System.Text.RegularExpressions

Partial Public Module M1
    ' Filters and search, MT and prompts, QA/placeables/TM helpers, export header and entry builders.

    ' Parsed values of list operands (",dog,my cat,bird"): the first condition keeps its values from
    ' slot 0, the second from slot 100 (the valueOffset passed to passFilter).
    Private lgFilterValues(199) As String
    Private lgFilterListSource(1) As String
    ' Source segments already counted in the current analysis, to find repetitions.
    Private lgAnalysisSeen As New System.Collections.Generic.HashSet(Of String)

#Region "filters and search"

    ''' <summary>
    ''' Evaluates one filter condition on a text. The condition is at fileChannel + fieldOffset
    ''' (0 = first condition, 10 = second). Operators: 0 Contains, 1 Contains not, 2 Equals,
    ''' 3 Begins with, 4 Ends with, 5 Like, 6 Regex, 7 Longer than, 8 Shorter than (characters).
    ''' A list operand (isList, or beginning with a comma) passes on any of its values (none of them
    ''' for "Contains not"). fieldIdx is the number of occurrences "Contains" needs (callers pass 1).
    ''' A bad formula sets filterError and returns False.
    ''' </summary>
    Function passFilter(ByVal theText As String, ByVal fieldOffset As Integer, ByVal valueOffset As Integer, ByVal isList As Boolean, ByVal fieldIdx As Integer) As Boolean
        Dim k As Integer = fileChannel + fieldOffset
        Dim operand As String = filterOperande(k)
        Dim i, n, p As Integer
        Dim isCase As CompareMethod = findCase(fileChannel)
        If theText Is Nothing Then theText = ""
        If operand Is Nothing Then operand = ""
        If fieldIdx < 1 Then fieldIdx = 1
        If InStr(operand, ",") = 1 Then isList = True
        ' the values of a list are parsed once and kept from valueOffset on
        n = 0
        If isList Then
            Dim slot As Integer = If(valueOffset >= 100, 1, 0)
            If lgFilterListSource(slot) <> operand Then
                For i = valueOffset To valueOffset + 99
                    lgFilterValues(i) = ""
                Next
                i = valueOffset
                For Each v As String In Split(Mid(operand, 2), ",")
                    If v.Length > 0 And i < valueOffset + 100 Then lgFilterValues(i) = v : i += 1
                Next
                lgFilterListSource(slot) = operand
            End If
            Do While n < 100 AndAlso Len(lgFilterValues(valueOffset + n)) > 0
                n += 1
            Loop
            If n = 0 Then filterError = True : Return False
        End If

        Try
            Select Case filterOperator(k)
                Case 0, 1
                    Dim found As Boolean = False
                    If isList Then
                        For i = 0 To n - 1
                            If InStr(1, theText, lgFilterValues(valueOffset + i), isCase) > 0 Then found = True : Exit For
                        Next
                    Else
                        If operand.Length < 1 Then filterError = True : Return False
                        p = InStr(1, theText, operand, isCase)
                        i = 0
                        Do While p > 0
                            i += 1
                            If i >= fieldIdx Then found = True : Exit Do
                            p = InStr(p + operand.Length, theText, operand, isCase)
                        Loop
                    End If
                    If filterOperator(k) = 1 Then Return Not found
                    Return found
                Case 2
                    If isList Then
                        For i = 0 To n - 1
                            If StrComp(theText.Trim(allWhite), lgFilterValues(valueOffset + i), isCase) = 0 Then Return True
                        Next
                        Return False
                    End If
                    Return StrComp(theText.Trim(allWhite), operand, isCase) = 0
                Case 3
                    If operand.Length < 1 Then filterError = True : Return False
                    Return InStr(1, theText.TrimStart(allWhite), operand, isCase) = 1
                Case 4
                    If operand.Length < 1 Then filterError = True : Return False
                    theText = theText.TrimEnd(allWhite)
                    Return theText.Length >= operand.Length AndAlso StrComp(Right(theText, operand.Length), operand, isCase) = 0
                Case 5
                    If isCase = CompareMethod.Text Then Return LCase(theText) Like LCase(operand)
                    Return theText Like operand
                Case 6
                    If isCase = CompareMethod.Text Then Return Regex.IsMatch(theText, operand, RegexOptions.IgnoreCase)
                    Return Regex.IsMatch(theText, operand)
                Case 7, 8
                    If Not IsNumeric(operand) Then filterError = True : Return False
                    If filterOperator(k) = 7 Then Return theText.Length > Val(operand)
                    Return theText.Length < Val(operand)
                Case Else
                    filterError = True
                    Return False
            End Select
        Catch ex As Exception
            ' a Like or Regex pattern that cannot be evaluated
            filterError = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Quick look for the text of a "Contains" filter in a block, from startPos forward (or back).
    ''' filterFoundPointer gets the position found (0 when none).
    ''' </summary>
    Function foundFilter(ByVal theBlock As String, ByVal startPos As Integer, ByVal forward As Boolean) As Boolean
        Dim operand As String = filterOperande(fileChannel)
        Dim p As Integer
        filterFoundPointer = 0
        If theBlock Is Nothing OrElse operand Is Nothing OrElse operand.Length < 1 Then Return False
        If startPos < 1 Then startPos = 1
        If startPos > theBlock.Length Then startPos = theBlock.Length
        Dim values() As String
        If InStr(operand, ",") = 1 Then values = Split(Mid(operand, 2), ",") Else values = {operand}
        For Each v As String In values
            If v.Length < 1 Then Continue For
            If forward Then
                p = InStr(startPos, theBlock, v, findCase(fileChannel))
                If p > 0 And (p < filterFoundPointer Or filterFoundPointer = 0) Then filterFoundPointer = p
            Else
                p = InStrRev(theBlock, v, startPos, findCase(fileChannel))
                If p > filterFoundPointer Then filterFoundPointer = p
            End If
        Next
        Return filterFoundPointer > 0
    End Function

    ''' <summary>
    ''' Checks the TU in tuFields against the suspicious-TU conditions. reason is "" when the TU
    ''' passes them all, else the names of the failed conditions; details gives the figures.
    ''' </summary>
    Sub isSuspiciousTU(ByRef reason As String, ByRef details As String)
        Dim src As String = "", trg As String = ""
        Dim v() As String
        Dim x, y As Double
        reason = "" : details = ""
        If tuFields Is Nothing Then Exit Sub
        If tuSourceIdx < tuFields.Length Then src = tuFields(tuSourceIdx)
        If tuTargetIdx < tuFields.Length Then trg = tuFields(tuTargetIdx)
        If src Is Nothing Then src = ""
        If trg Is Nothing Then trg = ""
        src = lgPlainText(src).Trim(allWhite)
        trg = lgPlainText(trg).Trim(allWhite)

        If suspiciousLength Then
            ' "maximum,minimum" in characters
            v = Split(suspiciousMinimax & ",,", ",")
            x = Val(v(0)) : y = Val(v(1))
            If (x > 0 And (src.Length > x Or trg.Length > x)) Or (src.Length < y Or trg.Length < y) Then
                reason &= "Length, "
                details &= "source " & src.Length & ", target " & trg.Length & " chars (min " & y & ", max " & x & "); "
            End If
        End If

        If suspiciousLengthRatio Then
            x = Val(Replace(suspiciousLengthRatioValue, ",", "."))
            If x > 1 Then
                If src.Length = 0 Or trg.Length = 0 Then
                    y = x + 1
                Else
                    y = Math.Max(src.Length / trg.Length, trg.Length / src.Length)
                End If
                If y > x Then
                    reason &= "Length ratio, "
                    details &= "ratio " & Format(y, "0.0") & " > " & x & "; "
                End If
            End If
        End If

        If suspiciousStopWords Then
            ' source-language stop words left in the target (percent of its words)
            x = Val(suspiciousStopWordRatio)
            Dim words() As String = Split(LCase(trg), " ")
            Dim n As Integer = 0, total As Integer = 0
            Dim srcList As String = "," & LCase(iniSourceStopWords) & ","
            Dim trgList As String = "," & LCase(iniTargetStopWords) & ","
            For Each w As String In words
                w = w.Trim(".,;:!?()""'".ToCharArray)
                If w.Length < 1 Then Continue For
                total += 1
                If InStr(srcList, "," & w & ",") > 0 And InStr(trgList, "," & w & ",") = 0 Then n += 1
            Next
            If total > 0 AndAlso n * 100 / total > x Then
                reason &= "Stop words, "
                details &= n & " of " & total & " target words are source stop words; "
            End If
        End If

        If suspiciousSymbolRatio Then
            x = Val(suspiciousSymbolRatioValue)
            Dim n As Integer = 0
            For Each c As Char In trg
                If Not Char.IsLetter(c) And Not Char.IsWhiteSpace(c) Then n += 1
            Next
            If trg.Length > 0 AndAlso n * 100 / trg.Length > x Then
                reason &= "Symbols, "
                details &= Format(n * 100 / trg.Length, "0") & "% symbols in target; "
            End If
        End If

        If suspiciousIdentical Then
            If src.Length > 0 And StrComp(src, trg, CompareMethod.Text) = 0 And src.Any(AddressOf Char.IsLetter) Then
                reason &= "Identical, "
                details &= "target = source; "
            End If
        End If

        ' with "run filter", only TUs that also pass the filter expression are kept
        If suspiciousRunFilter And reason.Length > 0 And Len(filterOperande(fileChannel)) > 0 Then
            If Not lgExpressionPasses() Then reason = "" : details = ""
        End If

        If reason.Length > 0 Then
            reason = "Suspicious: " & Mid(reason, 1, reason.Length - 2)
            details = details.TrimEnd("; ".ToCharArray)
        End If
    End Sub

    ''' <summary>
    ''' Compiles the find text of the channel into myRegex for a regex find-replace; a bad pattern
    ''' is reported and vbBusy is lowered so the replace stops.
    ''' </summary>
    Sub setupRegex()
        myRegex = Nothing
        Try
            If findCase(fileChannel) = CompareMethod.Binary Then
                myRegex = New Regex(FR_FindText(fileChannel))
            Else
                myRegex = New Regex(FR_FindText(fileChannel), RegexOptions.IgnoreCase)
            End If
        Catch ex As Exception
            WfMessageBox("There is an error in the Regex find expression: it cannot be executed.", MsgBoxStyle.OkOnly, "+Tools")
            vbBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' True when the unit just split into tuFields is picked by the active filter of fileChannel
    ''' (typeOfFilter 1 expression, 2 concordance, 3 redundant, 7 suspicious), for the fetch of a
    ''' filter (processFile job 6 keeps the lines given status 3).
    ''' </summary>
    Function filterPicksEntry() As Boolean
        Dim r As String = "", d As String = ""
        Dim p As Integer
        If tuFields Is Nothing Then Return False
        Select Case typeOfFilter(fileChannel)
            Case 1
                Return lgExpressionPasses()
            Case 2
                Dim t As String = ""
                If concordanceIndex(fileChannel) <> 1 And tuSourceIdx <= UBound(tuFields) Then t = tuFields(tuSourceIdx)
                If concordanceIndex(fileChannel) > 0 And tuTargetIdx <= UBound(tuFields) Then t &= vbTab & tuFields(tuTargetIdx)
                If conc Is Nothing Then conc = Split(findConc(fileChannel), " ")
                concOccurs = 0
                For Each w As String In conc
                    w = w.Trim(""""c)
                    If w.Length < 1 Then Continue For
                    p = InStr(1, t, w, CompareMethod.Text)
                    If p = 0 Then Return False
                    Do While p > 0
                        concOccurs += 1
                        p = InStr(p + w.Length, t, w, CompareMethod.Text)
                    Loop
                Next
                If concOccurs > 8 Then concOccurs = 8
                Return concOccurs > 0
            Case 3
                ' its key is still in the compressed index: the unit has a duplicate
                segmentMD5()
                If strBuild3.Length < 1 Or Len(redundantIndex) < 9 Then Return False
                p = InStr(redundantIndex, strBuild3.ToString)
                Do While p > 0 AndAlso (p - 1) Mod 9 <> 0
                    p = InStr(p + 1, redundantIndex, strBuild3.ToString)
                Loop
                If p = 0 Then Return False
                If redPassFilter And Len(filterOperande(fileChannel)) > 0 Then Return lgExpressionPasses()
                Return True
            Case 7
                isSuspiciousTU(r, d)
                Return r.Length > 0
        End Select
        Return False
    End Function

    ' The filter expression on tuFields: condition 1 on field filterField(ch), and when the
    ' connector filterOperator(ch + 7) is 1 (And) or 2 (Or), condition 2 on field filterField(ch + 10).
    Private Function lgExpressionPasses() As Boolean
        Dim ch As Integer = fileChannel
        Dim ok As Boolean = passFilter(lgFilterFieldText(filterField(ch)), 0, 0, filterIsList1, 1)
        If filterOperator(ch + 7) > 0 And Len(filterOperande(ch + 10)) > 0 Then
            Dim ok2 As Boolean = passFilter(lgFilterFieldText(filterField(ch + 10)), 10, 100, filterIsList2, 1)
            If filterOperator(ch + 7) = 1 Then ok = ok And ok2 Else ok = ok Or ok2
        End If
        Return ok And Not filterError
    End Function

    ' field of tuFields for a filter; an index out of the unit means the source
    Private Function lgFilterFieldText(ByVal idx As Integer) As String
        If idx < 0 Or idx > UBound(tuFields) Then idx = tuSourceIdx
        If idx > UBound(tuFields) OrElse tuFields(idx) Is Nothing Then Return ""
        Return tuFields(idx)
    End Function

    ' text of a field without tags and common entities
    Private Function lgPlainText(ByVal theText As String) As String
        theText = Regex.Replace(theText, "<[^>]*>", "")
        If InStr(theText, "&") > 0 Then ListReplace(theText, "&nbsp;: ,&lt;:<,&gt;:>,&quot;:"",&amp;:&", CompareMethod.Binary)
        Return theText
    End Function

#End Region

#Region "MT and prompts"

    ''' <summary>
    ''' Sends catTestMtSentence to the engine of mtChannel (as just edited in filterTest) and shows
    ''' the request and the answer in the TM companion.
    ''' </summary>
    Sub testMT()
        Dim answer As String = ""
        If Len(catTestMtSentence) < 2 Then catTestMtSentence = "This is a test sentence."
        If Len(flObject(fileChannel).bSourceLang) < 2 Or Len(flObject(fileChannel).bTargetLang) < 2 Then
            If Len(userSourceLang) < 2 Or Len(userTargetLang) < 2 Then
                WfMessageBox("Language codes are needed to test an MT engine.", MsgBoxStyle.OkOnly, "+Tools")
                Exit Sub
            End If
            flObject(fileChannel).bSourceLang = userSourceLang
            flObject(fileChannel).bTargetLang = userTargetLang
            flObject(fileChannel).b2SrcLng = Mid(userSourceLang, 1, 2)
            flObject(fileChannel).b2TrgLng = Mid(userTargetLang, 1, 2)
        End If
        mtProperties(mtChannel).mtUrl = ""
        mtProperties(mtChannel).mtName = ""
        getMTparameters()
        If Len(mtProperties(mtChannel).mtUrl) < 2 Then
            WfMessageBox("This MT definition has no URL.", MsgBoxStyle.OkOnly, "+Tools")
            Exit Sub
        End If
        httpClientDispose(mtChannel)
        MTstatus(mtChannel) = 1
        mtTUs(mtChannel) = ""
        flObject(mtChannel).bDataReturn = Nothing
        mtSourcePreppedForMT = catTool.prepareTagsForMT(catTestMtSentence)
        sendMachineTranslate(mtSourcePreppedForMT)
        modelessFormRunning = 810
        showProgressBar("Testing " & mtProperties(mtChannel).mtVisibleName)
        If progressBarShown Then
            closeForm(progressBar)
            progressBarShown = False
        End If
        If Len(mtTUs(mtChannel)) > 0 Then answer = catTool.getTargetFromMtedTU(mtTUs(mtChannel))
        thisEntry = "<p><b>" & escapeXML_HTML(mtProperties(mtChannel).mtVisibleName) & "</b> " &
            flObject(fileChannel).bSourceLang & " &gt; " & flObject(fileChannel).bTargetLang & "</p>"
        thisEntry &= "<p>Source: " & escapeXML_HTML(catTestMtSentence) & "</p>"
        If answer.Length > 0 Then
            thisEntry &= "<p>Translation: <b>" & answer & "</b></p>"
        Else
            thisEntry &= "<p>No translation was returned.</p>"
            If Len(flObject(mtChannel).bDataReturn) > 0 Then thisEntry &= "<p>Reply: " & escapeXML_HTML(flObject(mtChannel).bDataReturn) & "</p>"
        End If
        thisEntry &= "<p><small>URL: " & escapeXML_HTML(mtProperties(22).mtUrl) & "<br>POST: " & escapeXML_HTML(mtProperties(22).mtPost) & "</small></p>"
        catTool.openCompanion(tmCompanion, "testMT")
        mtProperties(mtChannel).mtUrl = ""
    End Sub

    ''' <summary>
    ''' True when a prepared segment has text worth translating: letters outside tags, entities
    ''' and tag placeholders.
    ''' </summary>
    Function isMTable(ByVal theSeg As String) As Boolean
        If theSeg Is Nothing Then Return False
        theSeg = Regex.Replace(theSeg, "<[^>]*>|&[#a-zA-Z0-9]+;|\(Q\d*Q\)", " ")
        For Each c As Char In theSeg
            If Char.IsLetter(c) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds thisPrompt for the AI terminology search: the user's prompt, the context, the language
    ''' pair and the selected source expression.
    ''' </summary>
    Sub setThisPrompt()
        Dim p As String = thisPrompt
        ' the expression as the dialog's box holds it: the user may have changed the selection
        catClipText = busForm.TextBox1.Text.Trim
        If Len(p) < 2 Then p = theGeneralPrompt
        If Len(p) < 2 Then p = "Give the best translations of the following expression, with a short explanation for each."
        p = Replace(p, "{sl}", flObject(fileChannel).bSourceLang)
        p = Replace(p, "{tl}", flObject(fileChannel).bTargetLang)
        p &= " Source language: " & flObject(fileChannel).bSourceLang & ". Target language: " & flObject(fileChannel).bTargetLang & "."
        If Len(theContext) > 0 Then p &= " Context: " & theContext & "."
        thisPrompt = p & " Expression: """ & catClipText & """"
    End Sub

    ''' <summary>
    ''' Puts the prompt in place of the text of the JSON string that carries {ss} in a POST body
    ''' (the usual "Translate the following text...: {ss}" of the AI definitions).
    ''' </summary>
    Sub updatePromptInPost(ByRef postTemplate As String, ByVal thePrompt As String)
        Dim p, a, b As Integer
        If postTemplate Is Nothing Then Exit Sub
        p = InStr(postTemplate, "{ss}")
        If p = 0 Then Exit Sub
        a = p
        Do
            a = InStrRev(postTemplate, """", a - 1)
        Loop While a > 1 AndAlso Mid(postTemplate, a - 1, 1) = "\"
        b = p
        Do
            b = InStr(b + 1, postTemplate, """")
        Loop While b > 1 AndAlso Mid(postTemplate, b - 1, 1) = "\"
        If a < 1 Or b < 1 Then Exit Sub
        jsonEncode(thePrompt)
        postTemplate = Mid(postTemplate, 1, a) & thePrompt & Mid(postTemplate, b)
    End Sub

    ''' <summary>
    ''' Asks the WFS server for the counters of the remote file: command 1, answered with
    ''' "key=value;" pairs, e.g. "[1.0] TMFileFormat=UTF8; FileSize=123456; Entries=789;".
    ''' FileSize (bytes, halved later for UTF-16) goes to bFileLenChars, Entries to fnPtr(,7).
    ''' </summary>
    Sub getServerCounters(ByRef cfTest As String)
        cfTest = postCommandWFR(1, "")
        If cfTest Is Nothing Then cfTest = ""
        trimWhiteSpaces(cfTest, "", 0)
        flObject(mtChannel).bFileLenChars = CLng(Val(findIniParam(cfTest, "FileSize=", ";")))
        If InStr(cfTest, "Entries=") > 0 Then fnPtr(mtChannel, 7) = CInt(Val(findIniParam(cfTest, "Entries=", ";")))
    End Sub

    ''' <summary>
    ''' Masks what the anonymization settings ask for, outside tags: names of listOfAnonymous become
    ''' "XXX", e-mail addresses "xxx@xxx.xx", figures "0".
    ''' </summary>
    Sub anonymize(ByRef theText As String)
        If theText Is Nothing OrElse theText.Length < 1 Then Exit Sub
        If anonymousEmails Then
            theText = Regex.Replace(theText, "<[^>]*>|[\w.+-]+@[\w-]+(\.[\w-]+)+", Function(m) If(m.Value.StartsWith("<"), m.Value, "xxx@xxx.xx"))
        End If
        If anonymousInList And Len(listOfAnonymous) > 0 Then
            For Each name As String In Split(listOfAnonymous, ",")
                name = name.Trim(allWhite)
                If name.Length < 2 Then Continue For
                theText = Regex.Replace(theText, "<[^>]*>|\b" & Regex.Escape(name) & "\b", Function(m) If(m.Value.StartsWith("<"), m.Value, "XXX"), RegexOptions.IgnoreCase)
            Next
        End If
        If anonymousFigures Then
            theText = Regex.Replace(theText, "<[^>]*>|&[#a-zA-Z0-9]+;|\d", Function(m) If(m.Value.Length > 1, m.Value, "0"))
        End If
    End Sub

#End Region

#Region "QA, placeables, TM and glossary"

    ''' <summary>
    ''' Adds one source segment to analysisCounters: row = match band (7 repetition, 5 100%,
    ''' 1 95-99%, 2 85-94%, 3 75-84%, 4 50-74%, 0 no match), columns 0 chars, 1 words, 2 tags,
    ''' 6 segments.
    ''' </summary>
    Sub addToAnalysis(ByVal sourceText As String)
        Dim row As Integer = 0, score As Integer = 0, i As Integer
        Dim plain As String, tags As Integer
        If sourceText Is Nothing Then Exit Sub
        ' counters at zero: a new analysis begins
        For i = 0 To 9
            score += analysisCounters(i, 6)
        Next
        If score = 0 Then lgAnalysisSeen.Clear()
        score = 0
        ' a tag's content (the document's own markup) is neither text nor a second tag
        sourceText = Regex.Replace(sourceText, "<(ph|bpt|ept|it)\b[^>]*>.*?</\1>", "<$1/>")
        tags = Regex.Matches(sourceText, "<[^>]*>").Count
        plain = lgPlainText(sourceText).Trim(allWhite)
        If plain.Length < 1 Then Exit Sub
        If InStr(plain, "  ") > 0 Then StripMultipleSpaces(plain)

        If Not lgAnalysisSeen.Add(plain.ToLower) Then
            row = 7
        ElseIf thisTMindex(1) IsNot Nothing AndAlso thisTMindex(1).Length > 2 AndAlso flObject(mtFnnb).bStatus > 0 Then
            ' best score of the TM for this segment
            Dim ch As Integer = fileChannel
            fileChannel = mtFnnb
            docSourceRawNoTags = plain
            stripDownSegmentNoTagsNoNumbers(docSourceRawNoTags)
            cacheTUs = vbTab
            catListOfTMmatches = ""
            scanTMcache = Space(10000) : scanTMidx = 2
            For i = 0 To UBound(tmTUs)
                tmTUs(i) = ""
            Next
            catTool.getTMmatches(False)
            fileChannel = ch
            For i = 0 To 9
                If Len(tmTUs(i)) > 6 AndAlso Mid(tmTUs(i), 1, 3) = "TM " Then score = Math.Max(score, CInt(Val(Mid(tmTUs(i), 4, 3))))
            Next
            Select Case score
                Case Is >= 100 : row = 5
                Case Is >= 95 : row = 1
                Case Is >= 85 : row = 2
                Case Is >= 75 : row = 3
                Case Is >= 50 : row = 4
                Case Else : row = 0
            End Select
        End If
        analysisCounters(row, 0) += plain.Length
        analysisCounters(row, 1) += Split(plain, " ").Length
        analysisCounters(row, 2) += tags
        analysisCounters(row, 6) += 1
    End Sub

    ''' <summary>
    ''' Aligns the two texts of the aligner (sourceAsSeenInBrowser / targetAsSeenInBrowser) into a
    ''' new WFC TM at fileName(fileChannel, 0). Parallel content is paired paragraph by paragraph,
    ''' and sentence by sentence where a paragraph pair has as many sentences on both sides;
    ''' otherwise paragraphs are paired by their length ratio, merging the shorter side.
    ''' </summary>
    Sub alignTwoFiles()
        Dim src() As String = lgParagraphs(sourceAsSeenInBrowser)
        Dim trg() As String = lgParagraphs(targetAsSeenInBrowser)
        Dim out As New System.Text.StringBuilder
        Dim i, j, pairs As Integer
        Dim eol As String = vbCrLf
        Dim fileDate As String = Format(Now(), "yyyyMMdd~HHmmss")
        If Len(fileUserInitials) < 1 Then fileUserInitials = "XX"
        fnPtr(fileChannel, 3) = 1 : fnPtr(fileChannel, 5) = 0 : fnPtr(fileChannel, 6) = 0
        out.Append(makeTXTheader() & StrDup(8, vbTab) & eol)

        Dim addPair = Sub(s As String, t As String)
                          s = s.Trim(allWhite) : t = t.Trim(allWhite)
                          If s.Length < 2 Or t.Length < 2 Then Return
                          out.Append(fileDate & vbTab & fileUserInitials & vbTab & "0" & vbTab & flObject(fileChannel).bSourceLang & vbTab & s & vbTab &
                                     flObject(fileChannel).bTargetLang & vbTab & t & vbTab & vbTab & vbTab & vbTab & vbTab & eol)
                          pairs += 1
                      End Sub

        If alignIsParallel And src.Length = trg.Length Then
            For i = 0 To src.Length - 1
                Dim ss() As String = lgSentences(src(i)), ts() As String = lgSentences(trg(i))
                If ss.Length = ts.Length Then
                    For j = 0 To ss.Length - 1
                        addPair(ss(j), ts(j))
                    Next
                Else
                    addPair(src(i), trg(i))
                End If
            Next
        Else
            ' the texts' length ratio is the expected ratio of every pair
            Dim ratio As Double = Math.Max(1, targetAsSeenInBrowser.Length) / Math.Max(1, sourceAsSeenInBrowser.Length)
            i = 0 : j = 0
            Do While i < src.Length And j < trg.Length
                Dim s As String = src(i), t As String = trg(j)
                ' merge the next paragraph on the short side while it brings the ratio closer
                Do
                    Dim d0 As Double = Math.Abs(Math.Log((t.Length + 1) / ((s.Length + 1) * ratio)))
                    If i + 1 < src.Length AndAlso Math.Abs(Math.Log((t.Length + 1) / ((s.Length + src(i + 1).Length + 2) * ratio))) < d0 Then
                        i += 1 : s &= " " & src(i)
                    ElseIf j + 1 < trg.Length AndAlso Math.Abs(Math.Log((t.Length + trg(j + 1).Length + 2) / ((s.Length + 1) * ratio))) < d0 Then
                        j += 1 : t &= " " & trg(j)
                    Else
                        Exit Do
                    End If
                Loop
                addPair(s, t)
                i += 1 : j += 1
            Loop
        End If
        writeStringIntoFile(fileName(fileChannel, 0), out.ToString)
        WfMessageBox(Format(pairs, "#,##0") & " translation units were aligned into~~" & fileName(fileChannel, 0), MsgBoxStyle.OkOnly, "+Tools Aligner")
    End Sub

    Private Function lgParagraphs(ByVal theText As String) As String()
        Dim l As New System.Collections.Generic.List(Of String)
        If theText Is Nothing Then theText = ""
        For Each p As String In Split(Replace(Replace(theText, vbCrLf, vbLf), vbCr, vbLf), vbLf)
            p = p.Trim(allWhite)
            If p.Length > 0 Then l.Add(p)
        Next
        Return l.ToArray
    End Function

    Private Function lgSentences(ByVal theText As String) As String()
        Return Regex.Split(theText, "(?<=[.!?。！？])\s+(?=\S)")
    End Function

    ''' <summary>True when a header date reads yyyyMMdd~HHmmss (digits around the separator).</summary>
    Function dateHasNumbers(ByVal theDate As String) As Boolean
        If theDate Is Nothing Then Return False
        theDate = theDate.Trim("%!".ToCharArray)
        Return Mid(theDate, 1, 8) Like "########" And Mid(theDate, 10, 6) Like "######"
    End Function

    ''' <summary>
    ''' Glossary in use: catGlossaryFile(whichGlo), or in the minimal setup (or when none is set) the
    ''' default glossary of the user's languages in applicationDir.
    ''' </summary>
    Function getGlossaryFileName() As String
        Dim i As Integer = whichGlo
        If i < 0 Or i > 1 Then i = 0
        If Not catMinimalSetup AndAlso Len(catGlossaryFile(i)) > 4 Then Return catGlossaryFile(i)
        Return applicationDir & "GLO_" & LCase(Mid(userSourceLang, 1, 2)) & "2" & LCase(Mid(userTargetLang, 1, 2)) & ".txt"
    End Function

    ''' <summary>
    ''' Makes sure the channel has both language codes: the user's codes fill empty ones, then the
    ''' languages dialog is shown when one is still missing. False when cancelled or incomplete.
    ''' </summary>
    Function getLanguages() As Boolean
        With flObject(fileChannel)
            If .bSourceLang Is Nothing Then .bSourceLang = ""
            If .bTargetLang Is Nothing Then .bTargetLang = ""
            If .bSourceLang.Length < 2 Or InStr(1, .bSourceLang, "xx", CompareMethod.Text) = 1 Then .bSourceLang = userSourceLang
            If .bTargetLang.Length < 2 Or InStr(1, .bTargetLang, "xx", CompareMethod.Text) = 1 Then .bTargetLang = userTargetLang
            If .bSourceLang Is Nothing Then .bSourceLang = ""
            If .bTargetLang Is Nothing Then .bTargetLang = ""
        End With
        If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length < 2 Then
            busformReturn = MsgBoxResult.Ok
            If fnPtr(fileChannel, 3) = 3 Or fnPtr(fileChannel, 3) = 4 Then
                showBusForm("languagesTMX")
            Else
                showBusForm("languages")
            End If
            If busformReturn = MsgBoxResult.Cancel Then Return False
        End If
        flObject(fileChannel).b2SrcLng = Mid(flObject(fileChannel).bSourceLang, 1, 2)
        flObject(fileChannel).b2TrgLng = Mid(flObject(fileChannel).bTargetLang, 1, 2)
        Return flObject(fileChannel).bSourceLang.Length > 1 And flObject(fileChannel).bTargetLang.Length > 1
    End Function

    ''' <summary>TM of the minimal setup: the default TM of the user's languages in applicationDir.</summary>
    Function getMinimalTM() As String
        Return applicationDir & "TM_" & LCase(Mid(userSourceLang, 1, 2)) & "2" & LCase(Mid(userTargetLang, 1, 2)) & ".txt"
    End Function

    ''' <summary>
    ''' Takes the idx-th glossary candidate of the segment (gloCandidates) whose source or target
    ''' term starts with the root word in theWord, and returns it in theWord as "source >> target".
    ''' False when there is no such candidate.
    ''' </summary>
    Function isGlossaryPlaceable(ByRef theWord As String, ByVal idx As Integer) As Boolean
        Dim n As Integer = 0, a, b As Integer
        Dim srcTerm, trgTerm As String
        If theWord Is Nothing Then Return False
        For g As Integer = 0 To 1
            If gloCandidates(g) Is Nothing Then Continue For
            For Each entry As String In Split(gloCandidates(g), Chr(4))
                ' entry: phrase Chr(3) term Chr(7) source Tab target [Tab ...] Chr(5)
                a = InStr(entry, Chr(7))
                If a = 0 Then Continue For
                entry = Mid(entry, a + 1)
                truncateStr(entry, Chr(5))
                b = InStr(entry, vbTab)
                If b = 0 Then Continue For
                srcTerm = Mid(entry, 1, b - 1).Trim(allWhite)
                trgTerm = Mid(entry, b + 1)
                truncateStr(trgTerm, vbTab)
                trgTerm = trgTerm.Trim(allWhite)
                If trgTerm.Length < 1 Then Continue For
                If InStr(1, trgTerm, theWord, CompareMethod.Text) = 1 Or InStr(1, srcTerm, theWord, CompareMethod.Text) = 1 Then
                    If n = idx Then
                        theWord = srcTerm & gloArrow & trgTerm
                        Return True
                    End If
                    n += 1
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when a word is a placeable, copied unchanged into the target: a tag, a number or a word
    ''' with figures, a URL, an e-mail, an acronym or a code in mixed case. Mode 0 (typing) also
    ''' takes a path or code with "_", "/" or "\".
    ''' </summary>
    Function isPlaceable(ByVal theWord As String, ByVal mode As Integer) As Boolean
        Dim upper As Integer = 0, lower As Integer = 0, i As Integer
        If theWord Is Nothing Then Return False
        theWord = theWord.Trim(" .,;:!?()[]{}""'".ToCharArray)
        If theWord.Length < 1 Then Return False
        If InStr(theWord, "<") > 0 Or (Len(lessThan) > 0 AndAlso InStr(theWord, lessThan) > 0) Then Return True
        If InStr(1, theWord, "http", CompareMethod.Text) = 1 Or InStr(1, theWord, "www.", CompareMethod.Text) = 1 Then Return True
        If Regex.IsMatch(theWord, "^[\w.+-]+@[\w-]+(\.[\w-]+)+$") Then Return True
        If theWord.IndexOfAny("0123456789".ToCharArray) > -1 Then Return True
        If mode = 0 And theWord.IndexOfAny("_/\".ToCharArray) > -1 Then Return True
        For i = 0 To theWord.Length - 1
            If Char.IsUpper(theWord(i)) Then upper += 1
            If Char.IsLower(theWord(i)) Then lower += 1
            ' an upper-case letter after a lower-case one: "iPhone", "PlusTools"
            If i > 0 AndAlso Char.IsUpper(theWord(i)) AndAlso Char.IsLower(theWord(i - 1)) Then Return True
        Next
        Return upper > 1 And lower = 0
    End Function

    ''' <summary>True when a DOCX text fragment has letters outside its tags and entities.</summary>
    Function isTranslatable(ByVal theText As String) As Boolean
        Return isMTable(theText)
    End Function

    ''' <summary>
    ''' Stop words or abbreviations (comma lists) of a language: the user's own lists when saved,
    ''' else the defaults; the one asked for is the argument the caller passes as a variable.
    ''' </summary>
    Sub langResources(ByVal langCode As String, ByRef stopWords As String, ByRef abbreviations As String)
        Dim sw As String = "", ab As String = "", own As String = ""
        Select Case LCase(Mid(langCode & "  ", 1, 2))
            Case "en"
                sw = "a,an,the,and,or,of,to,in,on,at,for,with,by,from,is,are,was,were,be,been,it,this,that,these,those,as,not,but,if,then,which,who,will,can,has,have,had,do,does"
                ab = "Mr.,Mrs.,Ms.,Dr.,Prof.,St.,No.,etc.,e.g.,i.e.,vs.,Inc.,Ltd.,Co.,Jan.,Feb.,Mar.,Apr.,Jun.,Jul.,Aug.,Sep.,Sept.,Oct.,Nov.,Dec.,Fig.,approx."
            Case "fr"
                sw = "le,la,les,un,une,des,du,de,et,ou,à,au,aux,en,dans,sur,pour,par,avec,est,sont,ce,cette,ces,qui,que,ne,pas,il,elle,ils,elles,nous,vous,se,sa,son,ses"
                ab = "M.,MM.,Mme,Mlle,Dr,Pr,p.,pp.,etc.,cf.,env.,n°,av.,bd,chap.,fig.,ex.,janv.,févr.,avr.,juil.,sept.,oct.,nov.,déc."
            Case "de"
                sw = "der,die,das,den,dem,des,ein,eine,einer,eines,und,oder,zu,in,im,an,am,auf,für,mit,von,vom,ist,sind,war,nicht,es,sie,er,wir,ihr,sich,dass,wie,auch"
                ab = "z.B.,bzw.,ca.,d.h.,usw.,Nr.,Dr.,Prof.,S.,Abs.,Art.,vgl.,ggf.,inkl.,u.a.,Jan.,Feb.,Apr.,Aug.,Sept.,Okt.,Nov.,Dez."
            Case "es"
                sw = "el,la,los,las,un,una,unos,unas,y,o,de,del,a,al,en,con,por,para,es,son,que,se,no,lo,su,sus,este,esta,estos,como,pero"
                ab = "Sr.,Sra.,Srta.,Dr.,Dra.,etc.,p.ej.,pág.,núm.,Ud.,Uds.,aprox.,art.,cap.,ene.,feb.,abr.,ago.,sept.,oct.,nov.,dic."
            Case "it"
                sw = "il,lo,la,i,gli,le,un,uno,una,e,o,di,del,della,a,al,da,in,con,per,su,è,sono,che,non,si,questo,questa,come,ma"
                ab = "Sig.,Sig.ra,Dott.,Prof.,ecc.,pag.,n.,art.,cap.,es.,gen.,feb.,apr.,ago.,sett.,ott.,nov.,dic."
            Case "pt"
                sw = "o,a,os,as,um,uma,e,ou,de,do,da,dos,das,em,no,na,com,por,para,é,são,que,se,não,este,esta,como,mas"
                ab = "Sr.,Sra.,Dr.,Dra.,etc.,p.ex.,pág.,n.º,art.,cap.,jan.,fev.,abr.,ago.,set.,out.,nov.,dez."
            Case "nl"
                sw = "de,het,een,en,of,van,in,op,aan,met,voor,door,is,zijn,was,niet,dat,die,dit,deze,als,maar,ook,er,te"
                ab = "bijv.,d.w.z.,enz.,nr.,blz.,dhr.,mevr.,dr.,prof.,art.,ca.,jan.,feb.,apr.,aug.,sept.,okt.,nov.,dec."
        End Select
        ' the lists edited in the settings (Stop words, Abbreviations) replace the defaults
        readFileIntoString(applicationDir & "StopWords_" & LCase(Mid(langCode & "  ", 1, 2)) & ".txt", own)
        If own.Trim(allWhite).Length > 1 Then sw = own.Trim(allWhite)
        readFileIntoString(applicationDir & "Abbreviations_" & LCase(Mid(langCode & "  ", 1, 2)) & ".txt", own)
        If own.Trim(allWhite).Length > 1 Then ab = own.Trim(allWhite)
        If stopWords IsNot Nothing AndAlso stopWords.Length < 2 Then stopWords = sw
        If abbreviations IsNot Nothing AndAlso abbreviations.Length < 2 Then abbreviations = ab
    End Sub

    ''' <summary>
    ''' At the end of a translation, re-indexes the TM when it grew since its index was built and
    ''' writes the index to disk.
    ''' </summary>
    Sub updateTMIndex()
        catTool.saveTMindexIfChanged()
    End Sub

    ''' <summary>
    ''' Commit all (autoMode 3): the segment with the target the document holds is added at the end
    ''' of the TM on mtFnnb, when the TM was queried for it and none of its matches holds that pair.
    ''' </summary>
    Sub commitSegmentToTM()
        Dim target As String = removePlusToolsTags(oldTargetAsSeenInBrowser, False)
        If target.Length < 1 Or Not tmWasQueried Or flObject(mtFnnb).bStatus < 1 Then Exit Sub
        For Each t As String In tmTUs
            Dim f() As String = Split(Mid(t, InStr(t, vbEtx) + 1), vbTab)
            If Mid(t, 1, 3) = "TM " AndAlso f.Length > 6 AndAlso f(4) = docSourceRaw AndAlso f(6).TrimEnd(allWhite) = target Then Exit Sub
        Next
        Dim unit As String = catTool.makeGenericTu(target) & fileEOL(mtFnnb)
        Dim ch As Integer = fileChannel
        fileChannel = mtFnnb
        writeBinaryText(flObject(mtFnnb).bFileLenChars - flObject(mtFnnb).bBomSize / (2 - flObject(mtFnnb).bUnicode Mod 2), unit, False)
        fileChannel = ch
    End Sub

#End Region

#Region "export builders"

    ''' <summary>Closing part of a TMX or TBX file on fileChannel; "" for other types.</summary>
    Function addFooter() As String
        Select Case fnPtr(fileChannel, 3)
            Case 3
                Return "</body>" & vbCrLf & "</tmx>" & vbCrLf
            Case 4
                Return "</body>" & vbCrLf & "</text>" & vbCrLf & "</martif>" & vbCrLf
        End Select
        If fnPtr(fileChannel, 5) > 0 Then
            If fnPtr(fileChannel, 6) = 1 Then Return "</body>" & vbCrLf & "</text>" & vbCrLf & "</martif>" & vbCrLf
            Return "</body>" & vbCrLf & "</tmx>" & vbCrLf
        End If
        Return ""
    End Function

    ''' <summary>
    ''' WFC glossary line (source Tab target Tab descriptions...) to a TBX termEntry. entryNbr is set
    ''' to 1 when converted, 0 for a header or an empty line.
    ''' </summary>
    Function makeTBXentry(ByVal theEntry As String, ByVal fromFile As Boolean, ByRef entryNbr As Integer) As String
        Dim f() As String, i As Integer
        Dim src As String = "", trg As String = ""
        entryNbr = 0
        If theEntry Is Nothing Then Return ""
        theEntry = theEntry.Trim(ChrW(13), ChrW(10))
        lgSourceTargetLanguages(src, trg)
        f = Split(theEntry, vbTab)
        If f.Length < 2 Then Return ""
        If InStr(f(0), "!") = 1 Or f(0).Trim(allWhite).Length < 1 Or f(1).Trim(allWhite).Length < 1 Then Return ""
        tbxEntryNbr += 1
        Dim s As New System.Text.StringBuilder
        s.Append("<termEntry id=""c" & tbxEntryNbr & """>" & vbCrLf)
        For i = 2 To f.Length - 1
            If f(i).Trim(allWhite).Length > 0 Then
                Dim t As String = "definition"
                If i - 2 <= UBound(descSel) AndAlso Len(descSel(i - 2)) > 0 Then t = descSel(i - 2)
                s.Append("<descrip type=""" & t & """>" & lgXmlText(f(i).Trim(allWhite)) & "</descrip>" & vbCrLf)
            End If
        Next
        s.Append("<langSet xml:lang=""" & src & """><tig><term>" & lgXmlText(f(0).Trim(allWhite)) & "</term></tig></langSet>" & vbCrLf)
        s.Append("<langSet xml:lang=""" & trg & """><tig><term>" & lgXmlText(f(1).Trim(allWhite)) & "</term></tig></langSet>" & vbCrLf)
        s.Append("</termEntry>" & vbCrLf)
        entryNbr = 1
        Return s.ToString
    End Function

    ''' <summary>TBX (martif) header, up to the opening body tag.</summary>
    Function makeTBXheader() As String
        Dim src As String = "", trg As String = ""
        lgSourceTargetLanguages(src, trg)
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf &
            "<martif type=""TBX"" xml:lang=""" & src & """>" & vbCrLf &
            "<martifHeader><fileDesc><sourceDesc><p>+Tools glossary " & src & " &gt; " & trg & ", " & Format(Now(), "yyyy-MM-dd") &
            "</p></sourceDesc></fileDesc></martifHeader>" & vbCrLf &
            "<text>" & vbCrLf & "<body>" & vbCrLf
    End Function

    ''' <summary>TMX header, up to the opening body tag, for the languages of fileChannel.</summary>
    Function makeTMXheader() As String
        Dim src As String = "", trg As String = ""
        Dim user As String = fileUserInitials
        lgSourceTargetLanguages(src, trg)
        If Len(user) < 1 Then user = "XX"
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf &
            "<tmx version=""1.4"">" & vbCrLf &
            "<header creationtool=""PlusTools"" creationtoolversion=""1"" datatype=""plaintext"" segtype=""sentence"" o-tmf=""WFC"" adminlang=""" & src &
            """ srclang=""" & src & """ creationdate=""" & Format(Now(), "yyyyMMdd\THHmmss\Z") & """ creationid=""" & lgXmlText(user) & """>" & vbCrLf &
            "</header>" & vbCrLf & "<body>" & vbCrLf
    End Function

    ''' <summary>
    ''' WFC TM line (date Tab user Tab usage Tab srcLang Tab source Tab trgLang Tab target [Tab props])
    ''' to a TMX tu. entryNbr is set to 1 when converted, 0 for a header or an incomplete line.
    ''' </summary>
    Function makeTMXtuFromWFC(ByVal theEntry As String, ByVal fromFile As Boolean, ByRef entryNbr As Integer) As String
        Dim f() As String, i As Integer
        Dim src As String = "", trg As String = ""
        entryNbr = 0
        If theEntry Is Nothing Then Return ""
        theEntry = theEntry.Trim(ChrW(13), ChrW(10))
        f = Split(theEntry, vbTab)
        If f.Length < 7 Then Return ""
        If InStr(f(0), "%") = 1 Or InStr(f(0), "!") = 1 Or f(4).Trim(allWhite).Length < 1 Then Return ""
        lgSourceTargetLanguages(src, trg)
        If f(3).Trim.Length > 1 Then src = f(3).Trim
        If f(5).Trim.Length > 1 Then trg = f(5).Trim
        Dim tuDate As String = f(0).Trim
        If dateHasNumbers(tuDate) Then tuDate = Mid(tuDate, 1, 8) & "T" & Mid(tuDate, 10, 6) & "Z" Else tuDate = Format(Now(), "yyyyMMdd\THHmmss\Z")
        Dim usage As String = f(2).Trim
        If Not IsNumeric(usage) Then usage = "0"
        tbxEntryNbr += 1
        Dim s As New System.Text.StringBuilder
        s.Append("<tu creationdate=""" & tuDate & """ creationid=""" & lgXmlText(f(1).Trim) & """ usagecount=""" & usage & """>" & vbCrLf)
        For i = 7 To Math.Min(10, f.Length - 1)
            If f(i).Trim(allWhite).Length > 0 Then
                Dim t As String = "x-field" & i
                If Len(propSel(i - 7)) > 0 Then t = propSel(i - 7)
                s.Append("<prop type=""" & t & """>" & lgXmlText(f(i).Trim(allWhite)) & "</prop>" & vbCrLf)
            End If
        Next
        s.Append("<tuv xml:lang=""" & src & """><seg>" & lgXmlText(f(4)) & "</seg></tuv>" & vbCrLf)
        s.Append("<tuv xml:lang=""" & trg & """><seg>" & lgXmlText(f(6)) & "</seg></tuv>" & vbCrLf)
        s.Append("</tu>" & vbCrLf)
        entryNbr = 1
        Return s.ToString
    End Function

    ''' <summary>
    ''' Header line of a WFC .txt TM (%) or glossary (!) for fileChannel: date, user, size, source
    ''' language, entries, target language, last entry, title (the fields updateTxtHeader rewrites).
    ''' </summary>
    Function makeTXTheader() As String
        Dim src As String = "", trg As String = ""
        Dim user As String = fileUserInitials
        Dim k As String = "%"
        Dim title As String = "Solnorix Classic TM"
        ' a reversed file (reorganize) gets its languages swapped, here and on its channel
        If theJob = 3 And reorganizeReverseFile Then src = flObject(fileChannel).bSourceLang : flObject(fileChannel).bSourceLang = flObject(fileChannel).bTargetLang : flObject(fileChannel).bTargetLang = src
        lgSourceTargetLanguages(src, trg)
        If Len(user) < 1 Then user = fileName(fileChannel, 5)
        If Len(user) < 1 Then user = "X"
        If fnPtr(fileChannel, 6) = 1 Or fnPtr(fileChannel, 3) = 2 Then k = "!" : title = "Solnorix Glossary"
        Return k & Format(Now(), "yyyyMMdd~HHmmss") & vbTab & k & user & vbTab & k & "S=0000000000" & vbTab & k & src & vbTab &
            k & "L=" & CStr(fnPtr(fileChannel, 7)).PadLeft(10, "0"c) & vbTab & k & trg & vbTab & k & "M=0000000000" & vbTab & title
    End Function

    ' languages of fileChannel, or those of fileAllLanguages ("src|trg"), or the user's
    Private Sub lgSourceTargetLanguages(ByRef src As String, ByRef trg As String)
        src = flObject(fileChannel).bSourceLang
        trg = flObject(fileChannel).bTargetLang
        If Len(src) < 2 Or Len(trg) < 2 Then
            Dim l() As String = Split(fileAllLanguages & "|", "|")
            If Len(src) < 2 Then src = l(0)
            If Len(trg) < 2 Then trg = l(1)
        End If
        If Len(src) < 2 Then src = userSourceLang
        If Len(trg) < 2 Then trg = userTargetLang
        If src Is Nothing Then src = ""
        If trg Is Nothing Then trg = ""
    End Sub

    Private Function lgXmlText(ByVal theText As String) As String
        If theText Is Nothing Then Return ""
        Return theText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

#End Region

End Module
