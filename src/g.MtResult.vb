' Turns the raw HTTP reply of a machine-translation service into one plain-text entry per channel,
' and sets the per-file language flags and the MT on/off check used around that step.
' getMachineTranslate takes the reply from flObject(mtChannel).bDataReturn and passes it through
' several stages: entity and escape clean-up, a segment-ID match, JSON key extraction via
' instrJsonKey, HTML unwrapping and tag restoration. It reports through the shared MTstatus, mtTUs
' and firstMTindex. getLanguageModel reads flObject(fileChannel) and fills languageFamily,
' isAgglutinative and languageRuleNoCaps, where index 0 is the source side and 1 the target side.
' getJsonKey stands apart and only reports which key spelling a JSON text uses.
Imports System.Xml
Partial Public Module g

    Public Sub getLanguageModel()
        'identifies the language-PAIR and assigns indicators for language-specific treatments
        'and a language-pair family grouping based on certain linguistic phenomena
        Dim p As String
        ' Only the first two characters of each language code are kept, so "de-AT" becomes "de".
        ' Every later lookup in this method matches on those two letters.
        flObject(fileChannel).b2SrcLng = Mid(flObject(fileChannel).bSourceLang, 1, 2)
        flObject(fileChannel).b2TrgLng = Mid(flObject(fileChannel).bTargetLang, 1, 2)
        Dim p1, r1 As Integer

        p = getLanguageList()

        languageFamily(0) = 2

        ' The family digit is the single character just before the first comma found from two
        ' characters after the match. For an entry written as ",de5," the match is at 1, the comma
        ' is at 5 and "5" is read. If no comma follows, the default of 2 stays.
        p1 = InStr(1, p, "," & flObject(fileChannel).b2SrcLng, vbTextCompare)
        If p1 > 0 Then
            r1 = InStr(p1 + 2, p, ",")
            If r1 > 2 Then languageFamily(0) = safeIntVal(Mid(p, r1 - 1, 1))
        End If

        p1 = InStr(1, p, "," & flObject(fileChannel).b2TrgLng, vbTextCompare)
        languageFamily(1) = 2
        If p1 > 0 Then
            r1 = InStr(p1 + 2, p, ",")
            If r1 > 2 Then languageFamily(1) = safeIntVal(Mid(p, r1 - 1, 1))
        End If

        isAgglutinative = False
        ' The commas on both sides make only whole two-letter codes match. The flag is set if
        ' either the source or the target is de or fi.
        If InStr(1, ",de,fi,", "," & flObject(fileChannel).b2SrcLng & ",", vbTextCompare) > 0 Or
           InStr(1, ",de,fi,", "," & flObject(fileChannel).b2TrgLng & ",", vbTextCompare) > 0 Then isAgglutinative = True

        ' A file name containing "://" sets the block size to 64000. Otherwise fileBlockSize keeps
        ' whatever value it already had.
        If InStr(fileName(fileChannel, 0), "://") > 0 Then
            fileBlockSize = 64000
        End If

        languageRuleNoCaps(0) = False
        ' The flag is set for ja, ko, zh, ar and fa, whose scripts have no letter case.
        If InStr(1, ",ja,ko,zh,ar,fa,", "," & flObject(fileChannel).b2SrcLng & ",", vbTextCompare) > 0 Then languageRuleNoCaps(0) = True
        languageRuleNoCaps(1) = False
        If InStr(1, ",ja,ko,zh,ar,fa,", "," & flObject(fileChannel).b2TrgLng & ",", vbTextCompare) > 0 Then languageRuleNoCaps(1) = True

    End Sub
 
    Public Function isMTactive(theChannel As Integer) As Boolean
        'ensures both the system as well as the user have chosen an MT connection
        If catMinimalSetup Then
            ' Under catMinimalSetup, only freeMTname decides: it must be non-empty and appear in
            ' mtDef. The "[active=yes" flag is not consulted in this case.
            isMTactive = InStr(1, mtProperties(theChannel).mtDef, freeMTname, vbTextCompare) > 0 And Len(freeMTname) > 0
            Return isMTactive
        End If

        ' The two positions are added, so the channel is off if either the placeholder id "id=XX:"
        ' or the unfilled URL prompt is present.
        If (InStr(mtProperties(theChannel).mtDef, "id=XX:") +
            InStr(mtProperties(theChannel).mtUrl, "Please provide the URL") > 0) Then
            isMTactive = False
            Return isMTactive
        End If

        If InStr(mtProperties(theChannel).mtDef, "[active=yes") > 0 Then
            isMTactive = True
        Else
            isMTactive = False
        End If

    End Function


    Public Sub getMachineTranslate()
        'simplifies (i.e., decodes) the returned xml js, Html etc. coding of the response string
        Dim fPath As String
        Dim p0, p1 As Integer
        Dim depth As Integer = 0
        Dim p2 As Integer
        Dim i As Integer
        Dim responseXlfIdx As String = ""
        Dim testGetID As String = ""
        ' Slots that never receive a key stay empty, and an empty slot ends the key loop further
        ' down.
        Dim jsonLogicString(0 To 6) As String

        For i = 0 To 5
            jsonLogicString(i) = ""
        Next i

        ' With no reply at all, the timeout warning runs and the channel's entry is cleared.
        If flObject(mtChannel).bDataReturn Is Nothing Then
            catTool.warnIfTimeout()
            mtTUs(mtChannel) = ""
            Exit Sub
        End If

        fPath = flObject(mtChannel).bDataReturn
        ' The reply is taken and the field cleared, so the same reply is not processed again on a
        ' later call.
        flObject(mtChannel).bDataReturn = Nothing
        If fPath.Length < 1 Then
            If isDebugger Then debugReport("The HTTP response was empty.", "")
            MTstatus(mtChannel) = 91
            mtTUs(mtChannel) = ""
            Exit Sub

        Else
            If isDebugger Then debugReport("The HTTP response was: " & fPath, "")
        End If

        ' This rejoins entities split by a space before the semicolon, such as "&lt ;". The next
        ' line does the same for a non-breaking space, Chr(160).
        If InStr(fPath, " ;") > 0 Then ListReplace(fPath, "&lt ;:&lt;,&gt ;:&gt;,&amp ;:&amp;,&quot ;:&quot;", vbBinaryCompare)
        If InStr(fPath, Chr(160) & ";") > 0 Then listReplaceSpecial(fPath, "&lt^160;:&lt;,&gt^160;:&gt;,&amp^160;:&amp;,&quot^160;:&quot;", vbBinaryCompare)

        mtProperties(22).mtName = fPath
        StripMultipleSpaces(fPath)
        convertJsonHTML(fPath)

        ' Read as from:to pairs, this removes literal \t, line breaks and stray "html\n" text,
        ' turns tabs into spaces and closes up spaces inside brackets.
        ListReplace(fPath, """html\"":,html\n:,`:',''':,'':',\t:," & vbTab & ": ," & vbLf & vbCr & ":," & vbLf & ":," & vbCr & ":,[ :[,{ :{, ]:], }:}", vbBinaryCompare)
        If InStr(1, fPath, "\u", vbTextCompare) > 0 Then catTool.decodeU_encoded(fPath)

        ' The segment-ID check runs only when the tag placeholder starts with one of < ( { [ and
        ' autoMode is 0, or 2 (pretranslation waits for the answer of its segment).
        If InStr("<({[", Mid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 1)) > 0 And (autoMode = 0 Or autoMode = 2) Then

            If InStr(fPath, " = ") > 0 Then ListReplace(fPath, "ml id = :ml id=,dy id = :dy id=,", vbBinaryCompare)

            ' The expected ID is the text after the first double or single quote, cut at the next
            ' quote, '>' or space. For `<x id="17">` this gives "17".
            p0 = InStr(thisEntryXlfIdx, Chr(34))
            If p0 = 0 Then p0 = InStr(thisEntryXlfIdx, "'")
            If p0 > 0 Then
                testGetID = Mid(thisEntryXlfIdx, p0 + 1)
                truncateStrList(testGetID, """,',> ", vbBinaryCompare)
            End If

            p0 = InStr(1, fPath, "<html id=", vbTextCompare)
            If p0 = 0 Then p0 = InStr(1, fPath, "<body id=", vbTextCompare)
            If p0 = 0 Then p0 = InStr(1, fPath, "<?xml id=")
            If p0 > 0 Then
                ' Each of the three markers is 9 characters long, so p0+9 is the first character
                ' of the ID. A quote there shifts the start by one.
                If InStr(Chr(39) & " " & Chr(34), Mid(fPath, p0 + 9, 1)) > 0 Then p0 = p0 + 1
                responseXlfIdx = Mid(fPath, p0 + 9, 12)
                truncateStrList(responseXlfIdx, """,',> ", vbBinaryCompare)
            Else
                p0 = InStr(1, fPath, "(Z0", vbTextCompare)
                If p0 > 0 Then
                    depth = InStr(p0, fPath, ")")
                Else
                    depth = 0
                End If
                ' For "(Z0ab9)" at position 1 with ')' at 7, the ID is Mid(4, 2) = "ab". Every
                ' copy of the whole marker is then removed from the reply.
                If p0 > 0 And depth > p0 + 4 Then
                    responseXlfIdx = Mid(fPath, p0 + 3, depth - p0 - 4)
                    fPath = Replace(fPath, Mid(fPath, p0, depth - p0 + 1), "")
                End If
            End If

            ' The check needs both IDs. If the expected ID is not inside the reply's ID, status 1
            ' is set and no entry is written.
            If Len(testGetID) > 0 And Len(responseXlfIdx) > 0 Then
                If InStr(responseXlfIdx, testGetID) = 0 Then
                    MTstatus(mtChannel) = 1
                    mtTUs(mtChannel) = ""
                    Exit Sub
                End If

            End If

        End If

        If mtProperties(mtChannel).mtJson.Length > 0 Then
            If InStr(fPath, ": """) > 0 Then
                fPath = Replace(fPath, ": """, ":""")
            End If
            If InStr(fPath, " :""") > 0 Then
                fPath = Replace(fPath, " :""", ":""")
            End If

            p1 = InStr(fPath, """ :")
            depth = 0
            p2 = 0
            ' Each `" :` not preceded by a backslash gets its space marked with Chr(6), and all
            ' marks are removed afterwards. At most 32 occurrences are visited.
            While p1 > 2 And depth < 32
                If Mid(fPath, p1 - 1, 1) <> "\" Then
                    Mid$(fPath, p1 + 1, 1) = Chr(6)
                    p2 = p2 + 1
                End If
                p1 = InStr(p1 + 2, fPath, """ :")
                depth = depth + 1
            End While
            If p2 > 0 Then fPath = Replace(fPath, Chr(6), "")
        End If

        ' Without a JSON key the first character is dropped. With one, runs of four or three
        ' backslashes collapse to one.
        If mtProperties(mtChannel).mtJson.Length < 1 Then
            fPath = Mid(fPath, 2)

        Else
            If InStr(fPath, "\\\\") > 0 Then
                fPath = Replace(fPath, "\\\\", "\")
            End If
            If InStr(fPath, "\\\") > 0 Then
                fPath = Replace(fPath, "\\\", "\")
            End If

        End If

        If keepInlineHTMLinHTTPreply = False Then
            ListReplace(fPath, "\r:,\n:,<p>:,</p>:,<br>:,<br/>:", vbTextCompare)

            If InStr(1, fPath, "\u00A0", vbTextCompare) > 0 Then fPath = Replace(fPath, "\u00A0", " ", 1, -1, vbTextCompare)
        Else
            ReplaceIfFound(fPath, "\u00A0", "<br>", vbTextCompare)
        End If

        ' mtJson holds one key, or two keys separated by a comma, and three fallback keys follow.
        ' "data, text" gives data, text, translatedText, translated_text, translation.
        If Len(mtProperties(mtChannel).mtJson) > 0 Then
            p0 = InStr(mtProperties(mtChannel).mtJson, ",")
            If p0 > 0 Then
                jsonLogicString(0) = Mid(mtProperties(mtChannel).mtJson, 1, p0 - 1).Trim
                jsonLogicString(1) = Mid(mtProperties(mtChannel).mtJson, p0 + 1).Trim
                depth = 2
            Else
                jsonLogicString(0) = mtProperties(mtChannel).mtJson.Trim
                depth = 1
            End If
            jsonLogicString(depth) = "translatedText"
            jsonLogicString(depth + 1) = "translated_text"
            jsonLogicString(depth + 2) = "translation"
        Else
            jsonLogicString(0) = ""
        End If

        p2 = 0
        ' Keys apply in order, each narrowing the previous result. For `{"text":"Hallo"}` the key
        ' is at 2, so Mid(2+4+2) leaves `:"Hallo"}`, whose colon and quotes are trimmed below.
        While Len(jsonLogicString(p2)) > 1
            p0 = instrJsonKey(fPath, jsonLogicString(p2))
            If p0 > 0 Then
                fPath = Trim(Mid(fPath, p0 + jsonLogicString(p2).Length + 2))
            End If
            p2 = p2 + 1
        End While

        If Len(jsonLogicString(0)) > 0 Then
            trimWhiteSpaces(fPath, Chr(58) & Chr(39) & "[]\{}""", 0)
            p0 = InStr(fPath, "json")
            If p0 > 0 And p0 < 12 Then
                ReplaceIfFound(fPath, "json {", "", vbBinaryCompare)
                ReplaceIfFound(fPath, "json{", "", vbBinaryCompare)
            End If

            ' Everything from the first `"}` onward is dropped, but only when that `"}` lies past
            ' position 4.
            p0 = InStr(fPath, """}")
            If p0 > 4 Then
                fPath = Mid(fPath, 1, p0 - 1)
            End If

            p0 = InStr(1, fPath, """html", vbTextCompare)
            If p0 > 0 And p0 < 12 Then
                fPath = Mid(fPath, p0 + 5)
            End If
            trimWhiteSpaces(fPath, Chr(58) & Chr(39) & "[]{}\""", 0)
            p0 = InStr(fPath, """")
            depth = 0
            ' The value ends at the first quote not preceded by a backslash. A quote at position 1
            ' stops the search without cutting.
            While p0 > 0
                If p0 > 1 Then
                    If Mid(fPath, p0 - 1, 1) <> "\" Then
                        depth = p0
                        Exit While
                    Else
                        depth = 0
                        p0 = InStr(p0 + 1, fPath, """")
                    End If
                Else
                    Exit While
                End If
            End While

            If depth > 1 Then fPath = Mid(fPath, 1, depth - 1)
            fPath = Replace(fPath, "\""", """")
            trimWhiteSpaces(fPath, Chr(58) & Chr(39) & "[]{}\""", 0)
        End If

        p0 = 0
        ' The text after the <html tag is kept only when that tag closes within the first third
        ' and the next tag closes before three quarters of the length. The end is then cut before
        ' the tag preceding the last "</html".
        If InStr(1, fPath, "<body", vbTextCompare) + InStr(1, fPath, "<html", vbTextCompare) > 0 Then
            depth = InStr(1, fPath, "<html", vbTextCompare)
            p1 = 0
            If depth > 0 Then
                p2 = InStr(depth, fPath, ">")
                If p2 > depth And p2 < fPath.Length / 3 Then p1 = InStr(p2, fPath, "<")
                If p1 > 0 Then p1 = InStr(p1, fPath, ">")
                If p1 > fPath.Length * 0.75 Then p1 = 0
                If p1 > 0 Then
                    fPath = Mid(fPath, p1 + 1)
                    depth = InStrRev(fPath, "</html", -1, vbTextCompare)
                    If depth > 1 Then depth = InStrRev(fPath, "<", depth - 1)
                    If depth > 0 Then fPath = Mid(fPath, 1, depth - 1)
                End If
            End If
            responseXlfIdx = grabPairedTag(fPath, "<body", 1, 1, True)
            If Len(responseXlfIdx) = 0 Then
                responseXlfIdx = grabPairedTag(fPath, "<html", 1, 1, True)
                If Len(responseXlfIdx) > 0 Then fPath = responseXlfIdx
                ' p0 = 1 records that no body element was found, which forces the paragraph
                ' clean-up below.
                p0 = 1
            Else
                fPath = responseXlfIdx
            End If
        End If

        If p0 = 1 Or InStr(1, mtProperties(mtChannel).mtDef, "html", vbTextCompare) > 0 Then
            p1 = 0
            ' Up to 256 <p tags are removed, stopping once grabTag returns fewer than 3
            ' characters.
            While p1 < 256 And keepInlineHTMLinHTTPreply = False
                responseXlfIdx = grabTag(fPath, "<p", 1, 1, vbTextCompare)
                If responseXlfIdx.Length < 3 Then Exit While
                fPath = Replace(fPath, responseXlfIdx, "")
                p1 = p1 + 1
            End While

            ListReplace(fPath, "&quot;:"",&amp;:&,&lt;:<,&gt;:>", vbBinaryCompare)
        End If

        If keepInlineHTMLinHTTPreply = False Then
            p0 = InStr(fPath, "\nNote")
            ' For a reply of 100 characters, a literal "\nNote" is cut off only when it starts
            ' after position 52 and mtDef names anthropic.com.
            If p0 > fPath.Length / 2 + 2 And InStr(1, mtProperties(mtChannel).mtDef, "anthropic.com", vbTextCompare) > 0 Then
                fPath = Mid(fPath, 1, p0 - 1)
            End If

            If InStr(fPath, "\n") > 0 Then
                fPath = Replace(fPath, "\n", "")
            End If

            fPath = catTool.restoreTagsAfterMT(fPath)
            trimWhiteSpaces(fPath, "", 0)

            convertXml2Text(fPath, True)

            If InStr(1, fPath, ">", vbTextCompare) > 0 Then
                If InStr(1, fPath, Mid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 3), vbTextCompare) + InStr(1, fPath, "<b", vbTextCompare) > 0 Then
                    fPath = convertHTML2Text(fPath)
                End If
            End If
        End If

        ' A single space is too short for the length check below, so no entry is written in this
        ' case.
        If fPath.Length < 1 Then
            fPath = " "
        End If
        If autoMode = 0 Then
            MTstatus(mtChannel) = 3
        End If

        If isDebugger Then debugReport("After analysis, the HTTP response was reduced to: " & fPath, "")

        ' Status codes 90 to 92 replace the text with a readable message.
        If MTstatus(mtChannel) > 89 Then
            If MTstatus(mtChannel) = 91 Then fPath = "The server's response was empty." & ChrW(8198) & " " & ChrW(160)
            If MTstatus(mtChannel) = 90 Then fPath = "The server timed out." & ChrW(8198) & " " & ChrW(160)
            If MTstatus(mtChannel) = 92 Then fPath = "There was an HTTP error." & ChrW(8198) & " " & ChrW(160)
        End If

        If fPath.Length > 1 Then
            ' A firstMTindex of 50 counts as unset, so the first channel that produces a result is
            ' recorded there.
            If firstMTindex = 50 Then firstMTindex = mtChannel
            ' The entry reads "MT", the visible name, the text, then Chr(3) and the generic TU
            ' built from the same text.
            mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtVisibleName & " " & fPath & Chr(3) & catTool.makeGenericTu(fPath)
        End If

    End Sub

    ''' <summary>
    ''' Returns the position of `"key"` or `"key\"`. When only `&lt;key&gt;` exists, it rewrites
    ''' theMTedSeg to that element's inner text and returns 0, so the caller does not cut the text
    ''' again.
    ''' </summary>
    Public Function instrJsonKey(ByRef theMTedSeg As String, ByVal theKey As String) As Integer
        instrJsonKey = InStr(1, theMTedSeg, Chr(34) & theKey & Chr(34), vbTextCompare)
        If instrJsonKey = 0 Then instrJsonKey = InStr(1, theMTedSeg, Chr(34) & theKey & Chr(92) & Chr(34), vbTextCompare)
        If instrJsonKey = 0 Then
            instrJsonKey = InStr(theMTedSeg, "<" & theKey & ">")
            If instrJsonKey > 0 Then
                theMTedSeg = Mid(theMTedSeg, instrJsonKey + theKey.Length + 2)
                truncateStr(theMTedSeg, "</" & theKey & ">", vbBinaryCompare, 0)
            End If
            instrJsonKey = 0
        End If
    End Function

    ''' <summary>
    ''' Returns the matched key as the text spells it, not its value. For keys "translated_text" and
    ''' `{"translatedText":"x"}`, the underscore-free retry matches and the result is
    ''' "translatedText". It returns an empty string when no key matches.
    ''' </summary>
    Public Function getJsonKey(ByVal theText As String, ByVal possibleKeys As String) As String
        ' The split list lands in the shared zh, which this call overwrites. The underscore-free
        ' retry below also writes the stripped names back into zh.
        zh = Split(possibleKeys, ",")    'zh is public too
        If InStr(theText, "\""") > 0 Then
            theText = Replace(theText, "\""", Chr(34))
        End If
        If InStr(theText, """ :") > 0 Then
            theText = Replace(theText, """ :", Chr(34) & ":")
        End If

        Dim p1, p2 As Integer
        For p2 = 0 To zh.Length - 1
            p1 = 0
            p1 = InStr(1, theText, Chr(34) & zh(p2) & Chr(34) & ":", vbTextCompare)
            If p1 = 0 Then
                zh(p2) = Replace(zh(p2), "_", "")
                p1 = InStr(1, theText, Chr(34) & zh(p2) & Chr(34) & ":", vbTextCompare)
            End If
            If p1 > 0 Then
                possibleKeys = Mid(theText, p1 + 1)
                truncateStr(possibleKeys, """", vbBinaryCompare, 0)
                Return possibleKeys
            End If
        Next p2
        getJsonKey = ""
    End Function


End Module
