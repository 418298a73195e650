Imports System.IO.Compression
Imports System.Net

Partial Public Module g

    ''' <summary>
    ''' Builds the source or target cell of previewHTML from the browser segment. Returns False
    ''' without inserting a new cell when the segment is empty or the target text equals the last
    ''' one converted; otherwise returns True.
    ''' </summary>
    Function doXLIFF2HTML(ByVal isSource As Boolean) As Boolean
        Dim thisSeg As String
        Dim thisTag As String
        Dim allTagsInRun As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim tempStr As String


        ' Get the total document in XLIFF
        If isSource Then
            thisSeg = getBrowserSegmentInnerHTML(Solnorix.WebBrowserSource)
        Else
            thisSeg = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
        End If
        removeNonPlusToolsTags(thisSeg, True, ",<button,")
        thisSeg = untagHTMLtoXLIFF(thisSeg, 0)         ' this also removes PlusTools buttons

        ' and unprotect all the PcM content
        thisSeg = untagXLIFF_to_XML(thisSeg, False)
        ' and remove PcM Opera tags
        removeProtections(thisSeg)
        preserveSpacesInRuns(thisSeg)

        'check for an empty target segment
        If Len(thisSeg) < 1 Then
            ' A preview shorter than 10 characters becomes "!". Having no "</html>", it is rebuilt
            ' on the next call that gets past these checks.
            If Len(previewHTML) < 10 Then previewHTML = "!"
            ' as a precaution, make sure the CSS for the empty target segment includes &nbsp;
            previewHTML = Replace(previewHTML, "sEgTaRgET><td>", "sEgTaRgET>&nbsp;<td>")
            doXLIFF2HTML = False
            Exit Function
        End If

        ' if there is no change to the target segment we should exit -- this is to avoid an endless loop
        If Not isSource Then
            If thisSeg = previewOldTarget Then
                doXLIFF2HTML = False
                Exit Function
            End If
            ' Stored only after the comparison, so the same target text is converted once until it
            ' changes.
            previewOldTarget = thisSeg
        End If
        ' Gives a trailing run that was never closed a "</w:r>", so the run loop below can still
        ' find its end.
        thisSeg = thisSeg + "</w:r></w:t>"

        'Add the preview's 2 default formats to the current formats.
        'IMPORTANT: the current formats array contains also the CSS, which is not
        'present in the preview format list. So, we need to remember not to process it!
        If prevFormats(0, 0) = "" Then initializeOpenXmlFormats()

        'we need to resolve any multiple tags because it will introduce tags that 
        'split into two span elements !!!!       Example: <strong><u>text in bold and underlined</u></strong>
        'temporarily replace ALL pointy brackets from the ENTIRE segment
        i = 1
        Do
            i = InStr(i, thisSeg, "<")
            If i <= 0 Then Exit Do
            j = InStr(i, thisSeg, ">")
            If j <= i Then Exit Do
            If InStr("<w:", Mid(thisSeg, i, 3)) = 0 Then  ' do not touch Word codes
                If InStr("</", Mid(thisSeg, i, 2)) = 0 Then  ' do not touch closing tags
                    thisTag = Mid(thisSeg, i, j - i + 1)
                    ' (if there is an ending tag for the current tag, temporarily replace all characters with 005)
                    k = InStr(i, thisSeg, "</" + Mid(thisTag, 2))
                    If k > 0 Then j = InStr(k, thisSeg, ">")
                    If j < 1 Then Exit Do
                    ' Everything from the opening tag through the end of its closing tag, enclosed
                    ' text included, is overwritten with Chr(5) rather than deleted. This keeps
                    ' the string length and scan positions valid; all Chr(5) are removed after the
                    ' loop.
                    Mid(thisSeg, i, j - i + 1) = StrDup(j - i + 1, Chr(5))
                End If
            End If
            ' Scanning resumes at the end of the blanked area, so tags nested inside it are not
            ' visited again.
            i = j
        Loop
        If InStr(thisSeg, Chr(5)) > 0 Then thisSeg = Replace(thisSeg, Chr(5), "")

        'build a new paragraph css if necessary
        thisTag = getCurrentParagraph(1, 0)
        ' The paragraph CSS is rebuilt only when the header text differs from the cached
        ' oldParagraphHeader.
        If oldParagraphHeader <> thisTag Then
            oldParagraphHeader = thisTag
            paragraphStyle = ""
            getParagraphStyles(thisTag)
        End If

        'get each run
        '  process each run
        i = 1
        ' allTagsInRun starts False and is passed ByRef, so whether the previous run left a
        ' character-style span open carries from run to run.
        Do
            i = instrTag(i, thisSeg, "<w:r", CompareMethod.Text, False)
            If i = 0 Then Exit Do
            j = InStr(i, thisSeg, "</w:r>")
            If j <= i Then Exit Do
            ' collectTagsInRun rewrites thisSeg in place, replacing the run with its HTML. j - i +
            ' 6 takes the run through its 6-character "</w:r>".
            collectTagsInRun(thisSeg, Mid(thisSeg, i, j - i + 6), allTagsInRun)
            ' Since the run was already replaced, searching again from i + 1 finds the next
            ' remaining run.
            i = i + 1
        Loop

        'we are done with most of the formatting, so let's clean up a bit
        'titles and links DON'T like to be "spanified", so if they *include* runs with formatting
        'we might need to fix it
        i = InStr(thisSeg, Chr(6))
        If i > 0 Then
            j = InStrRev(thisSeg, "<span ", i, CompareMethod.Text)
            If j > 0 Then
                'get the style to reset it
                k = InStr(j, thisSeg, "</span>", CompareMethod.Text)
                If k = 0 Or k > i Then
                    k = InStr(j, thisSeg, ">")
                    If k > j Then
                        tempStr = Mid(thisSeg, j, k - j + 1)
                    Else : tempStr = ""
                    End If
                    thisSeg = Replace(thisSeg, Chr(6), "</span>" + Chr(6) + tempStr)
                End If
            End If
        End If

        'If the default preview is not yet loaded then load it
        If InStr(1, previewHTML, "</html>", CompareMethod.Text) = 0 Then
            ' the first table property is the cell spacing and collapse, followed by the paragraph style
            thisTag = "border-spacing: 0; border-collapse: collapse; "
            ' The page skeleton is built once and kept in previewHTML; later calls only replace
            ' the contents of the source and target cells.
            previewHTML = "<html style=""height:100%; width:100%;""><head>" +
                        "<script type='text/javascript'>" +
                        "function getTableHeight() {var rect=document.getElementById('docTable').getClientRects(); var i=rect[0].bottom - rect[0].top; return i;}</script></head>"
            ' CSS calculation doesn't work well with Japanese fonts but this fix, however imperfect, is better than nothing
            tempStr = "zoom: 88%;"
            If ptFontSize = 1 Then tempStr = "zoom: 92%;"
            If ptFontSize = 2 Then tempStr = "zoom: 100%;"
            If ptFontSize = 3 Then tempStr = "zoom: 105%;"
            If ptFontSize = 4 Then tempStr = "zoom: 110%;"
            previewHTML = previewHTML + "<body style=""margin:0px; padding:0px; " + tempStr + docCSS + """>"
            previewHTML = previewHTML + "<table id=""docTable"" style=""" + paragraphStyle + " width:100%; "">"
            ' The source row exists only if catShowPreviewCompanion was 2 when the page was built.
            ' Otherwise the source lookup below finds nothing and the source is not shown.
            If catShowPreviewCompanion = 2 Then previewHTML = previewHTML + "<tr><td style=""" + thisTag + "; width:100%; padding: 8px 15px 0px 8px;"" id=sEgSoUrCe><HR></td></tr>"
            previewHTML = previewHTML + "<tr><td style=""" + thisTag + "width:100%; padding:0px 8px 8px 8px;"" id=sEgTaRgET>&nbsp;</td></tr></table></body></html>"
            ' Only CSS values written as " black;" are swapped, including any in docCSS or
            ' paragraphStyle.
            If currentTheme = Themes.dark Then previewHTML = Replace(previewHTML, " black;", " white;")
        End If

        'insert the new preview into the HTML preview page and be done
        If isSource Then
            thisTag = "sEgSoUrCe"
        Else
            thisTag = "sEgTaRgET"
        End If
        ' Both ids are 9 characters long, so i + 9 ends on the ">" after the id. The new content
        ' replaces everything from there up to the cell's "</td>".
        i = InStr(previewHTML, thisTag)
        ' j keeps its earlier value when the id is missing; the i > 0 test below stops it from
        ' being used.
        If i > 0 Then j = InStr(i, previewHTML, "</td>", CompareMethod.Text)      ' OK not all browsers may include the </td> ;-)
        If j > i And i > 0 Then
            ' if this is the source, append a separator bar to the content
            If isSource Then thisSeg = thisSeg + "<hr>"
            previewHTML = Mid(previewHTML, 1, i + 9) + thisSeg + Mid(previewHTML, j)
        End If
        doXLIFF2HTML = True
    End Function
    ''' <summary>
    ''' Wraps numbered tags 1 to 99 in non-editable buttons with id "t" plus the number. Numbering
    ''' must run without gaps: the loop stops at the first number that is absent or already followed
    ''' by "&lt;/button&gt;". So with tags 1, 2 and 4, only 1 and 2 are wrapped. Replace wraps every
    ''' copy of the same number.
    ''' </summary>
    Function convertXLIFFtagsToInputs(ByVal theSeg As String) As String
        'This function converts the XLIFF tags into temporary INPUT buttons that then are permanently converted to XLIFF buttons
        Dim i As Integer
        Dim oneTag As String
        For i = 1 To 99
            oneTag = lessThan + CStr(i) + moreThan
            If InStr(theSeg, oneTag) > 0 And InStr(theSeg, oneTag + "</button>", CompareMethod.Text) = 0 Then
                theSeg = Replace(theSeg, oneTag, "<button id=""t" + CStr(i) + """ contenteditable=""false"">" + oneTag + "</button>")
            Else : Exit For
            End If
        Next
        convertXLIFFtagsToInputs = theSeg
    End Function

    ''' <summary>
    ''' Same matching as collectTagsInRun, but span CSS is added to the module-level paragraphStyle.
    ''' </summary>
    Sub collectTagsParagraph(ByVal thisPreview As String, ByVal thisRun As String)

        Dim prevStyle As String
        Dim temp As Integer
        Dim stat As String
        Dim i As Integer
        Dim j As Integer

        prevStyle = ""
        stat = ""
        For i = 0 To endOfHTMLtags
            If InStr(1, thisRun, prevFormats(i, 0), CompareMethod.Text) > 0 Then
                If InStr(prevStyle, prevFormats(i, 1)) = 0 Then
                    prevStyle = prevStyle + prevFormats(i, 1)
                    stat = stat + prevFormats(i, 2)
                End If
            End If
        Next

        'Check for character formatting (spans)
        For i = endOfHTMLtags + 1 To 20
            ' process only if we are handling tags and they are not just default values
            '(when a tag is not specified, we use a space as a delimiter)
            If Len(prevFormats(i, 0)) <= 2 Then Exit For
            temp = InStr(thisRun, prevFormats(i, 0))
            If temp > 0 Then j = InStr(temp, thisRun, ">")
            If temp > 0 And j > temp Then processComplexTagsInRun(Mid(thisRun, temp, j - temp + 1), i, paragraphStyle)
        Next

    End Sub
    ''' <summary>
    ''' Replaces thisRun inside thisPreview with its text plus HTML formatting. prevRunHadStyle
    ''' tells whether the previous run left a character-style span open, and is updated for the next
    ''' run.
    ''' </summary>
    Sub collectTagsInRun(ByRef thisPreview As String, ByVal thisRun As String, ByRef prevRunHadStyle As Boolean)
        Dim prevStyle As String
        Dim temp As Integer
        Dim stat As String
        Dim i As Integer
        Dim j As Integer

        Dim text As String
        Dim namespan As String
        Dim endspan As String = ""


        ' If the run has a character style already defined convert it first to a "span" style
        ' Character styles defined as <w:rStyle w:val="..."/> have been converted by takeAStyleSnapshot
        ' and the conversion has been temporarily stored in the project's caption
        namespan = grabTagIfHasAttribute(thisRun, "<w:rStyle", " w:val=""", True, CompareMethod.Binary)
        If Len(namespan) > 0 Then
            ' catDocumentStyles holds entries like <name ... html="css">. i + 7 skips ' html="',
            ' so ' html="color:red"' yields "color:red".
            i = InStr(catDocumentStyles, "<" + namespan)
            If i > 0 Then
                i = InStr(i, catDocumentStyles, " html=")
                If i > 0 Then
                    i = i + 7
                    j = InStr(i + 1, catDocumentStyles, """")
                    namespan = Mid(catDocumentStyles, i, j - i)
                End If
            End If
            If Len(namespan) > 0 Then
                endspan = namespan
            End If
        End If

        prevStyle = ""
        stat = ""
        ' For entries 0 to endOfHTMLtags, column 1 is written before the run text and column 2
        ' after it. A column-1 value already present is not added twice.
        For i = 0 To endOfHTMLtags
            If InStr(1, thisRun, prevFormats(i, 0), CompareMethod.Text) > 0 Then
                If InStr(prevStyle, prevFormats(i, 1)) = 0 Then
                    prevStyle = prevStyle + prevFormats(i, 1)
                    stat = stat + prevFormats(i, 2)
                End If
            End If
        Next

        'Check for character formatting (spans)
        For i = endOfHTMLtags + 1 To 20
            ' process only if we are handling tags and they are not just default values
            '(when a tag is not specified, we use a space as a delimiter)
            If Len(prevFormats(i, 0)) <= 2 Then Exit For
            temp = InStr(thisRun, prevFormats(i, 0))
            If temp > 0 Then j = InStr(temp, thisRun, ">")
            ' endspan also collects CSS from processComplexTagsInRun, so a run with only colour,
            ' font or size formatting still opens a span below.
            If temp > 0 And j > 0 Then processComplexTagsInRun(Mid(thisRun, temp, j - temp + 1), i, endspan)
        Next

        'remove the tags from the preview segment
        text = thisRun
        ' temp ends on the ">" of the opening <w:t or <w:r tag, and i on the start of its closing
        ' tag. If the closing tag is not after that, text stays the whole run.
        temp = instrTag(1, thisRun, "<w:t", CompareMethod.Text, False)     'this finds w:t type character tags only
        If temp = 0 Then temp = instrTag(1, thisRun, "<w:r", CompareMethod.Text, False)     'if temp = 0, there are no character formatting tags
        If temp > 0 Then temp = InStr(temp, thisRun, ">")
        i = InStr(thisRun, "</w:t>")
        If i = 0 Then i = InStr(thisRun, "</w:r>")

        If i > temp Then text = Mid(text, temp + 1, i - temp - 1)

        'now, text has all the text without the tags
        If (Len(endspan) > 0 Or Len(prevStyle) > 0) Then
            'If there is style information and if theres is another style in the span, then close it 
            If (Len(endspan) > 0) Then
                'If there is currently a format on the paragraph, then open a new span with the current style
                endspan = "<span style=""" + endspan + """>" + prevStyle
                'Check whether the previous run also had a character style and needs to be closed
                If (prevRunHadStyle = True) Then endspan = "</span>" + endspan
                ' Only a run that opens a span leaves prevRunHadStyle True; the next run closes
                ' that span first.
                prevRunHadStyle = True
            Else
                endspan = prevStyle
                If (prevRunHadStyle = True) Then endspan = "</span>" + endspan
                prevRunHadStyle = False
            End If

            'redo thisPreview with the current formatting applied to the text
            thisPreview = Replace(thisPreview, thisRun, endspan + text + stat)
        Else
            If (prevRunHadStyle = True) Then
                ' if the previous run or sub-run was formatted with a character style, close it in the preview HTML
                thisPreview = Replace(thisPreview, thisRun, "</span>" & text)
            Else
                thisPreview = Replace(thisPreview, thisRun, text)
            End If
            ' This run or sub-run is not formatted with a character style
            prevRunHadStyle = False
        End If
    End Sub
    ''' <summary>
    ''' Turns one tag for prevFormats entry i into "property value; " and appends it to theStyle.
    ''' Column 1 names the attribute to read; when it is empty, the first quoted value in the tag is
    ''' used.
    ''' </summary>
    Sub processComplexTagsInRun(ByVal thisCSS As String, ByVal i As Integer, ByRef theStyle As String)

        Dim temp As String
        Dim y As Integer
        Dim j As Integer

        'we assume that this is a valid CSS i.e. is between "<" and ">"
        temp = ""
        If Len(prevFormats(i, 1)) > 0 Then
            y = InStr(thisCSS, prevFormats(i, 0).Trim)
            If y = 0 Then y = 1
            j = InStr(y, thisCSS, ">")   ' note, if we go past the share this is not a valid CSS
            If j = 0 Then j = Len(thisCSS)
            temp = getAttributeByName(Mid(thisCSS, y, j - y + 1), prevFormats(i, 1).Trim)
        Else
            y = InStr(thisCSS, """")
            If y > 0 Then j = InStr(y + 1, thisCSS, """")
            If y > 0 And j > y Then temp = Mid(thisCSS, y + 1, j - y - 1)
        End If

        ' The case number is the offset past endOfHTMLtags, so these cases depend on the order of
        ' prevFormats.
        Select Case i - (endOfHTMLtags + 1)
            Case 0   'underline=12
                temp = "underline"
            Case 1   'hightlighting defined by <mark style="background-color:#XXXXXX">
                If Len(temp) < 2 Then temp = "yellow"
                ' Values containing a digit are treated as hex colours, so "FFFF00" becomes
                ' "#FFFF00", while names such as "red" pass unchanged. Highlight values shorter
                ' than 2 characters fall back to yellow.
                If temp Like "*[0123456789]*" Then temp = "#" & temp
            Case 2   'font color defined by <font color="#XXXXXX">
                If temp Like "*[0123456789]*" Then temp = "#" & temp
            Case 3   'font face
                temp = fontFamilyCSS(temp)
            Case 4   'font size. In PTX <font size="3"> is 12 pt
                ' Scaled by 0.88 with CInt rounding: "12" gives 11 (10.56), and a non-numeric
                ' value gives 0, which the length test below then drops.
                j = CInt(Val(temp) * 0.88)
                temp = CStr(j)
            Case 6  ' superscript and subscript
                'if this is a class definition, assume that the class define points for super- and sub- scripts
                If temp = "superscript" Then temp = "super"
                If temp = "subscript" Then temp = "sub"
        End Select

        'check for fonts with spaces in their name
        If InStr(temp, " ") > 0 And InStr(temp, "'") = 0 Then temp = Chr(39) + temp + Chr(39)

        ' Nothing is added when column 2's property text already occurs anywhere in theStyle, or
        ' when the value is shorter than 2 characters.
        If InStr(1, theStyle, prevFormats(i, 2), CompareMethod.Text) = 0 And Len(temp) > 1 Then
            theStyle = theStyle + prevFormats(i, 2) + " " + temp + "; "
        End If

    End Sub

    Sub resetMT(ByVal whichOne As String)

        Dim apiKey As String = ""

        ' Lowercased so that matching against the lowercase service names ignores case.
        whichOne = whichOne.ToLower

        'take note of the first channel that gets configured if there are more than one 
        Dim tempChannel As Integer

        'Google Translate API Key configuration
        If InStr("google", whichOne) > 0 Then
            ' The stored key is read before the definition is overwritten, so a reset restores the
            ' defaults but keeps the user's key.
            apiKey = findIniParam(mtProperties(0).mtDef, "[key=", "]")
            tempChannel = 0
            mtProperties(0).mtDef = "[id=GT:Google]" + "[active=no]" +
                "[url=https://www.googleapis.com/language/translate/v2?key={apiKey}]" +
                "[json=translatedText]" +
                "[header=Content-Type: application/json\r\n]" +
                "[post={ ""source"": ""{sl}"", ""target"": ""{tl}"", ""format"": ""text"", ""q"": ""{ss}""}]" +
                "[key=" + apiKey + "]" +
                "[tags=(Q#Q)]" +
                "[timeout=10s]"
        End If

        'Microsoft API Key configuration
        If InStr("microsoft", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(1).mtDef, "[key=", "]")
            tempChannel = 1
            mtProperties(1).mtDef = "[id=MS:Microsoft]" + "[active=no]" +
                "[url=https://api.cognitive.microsofttranslator.com/translate?api-version=3.0&from={sl}&to={tl}]" +
                "[json=text]" +
                "[header=Ocp-Apim-Subscription-Key:{apiKey}\r\nContent-Type: application/json\r\n]" +
                "[session=]" +
                "[post=&#91;{""textType"":""text"",""Text"":""{ss}""}&#93;]" +
                "[key=" + apiKey + "]" +
                "[tags=(Q#Q)]" +
                "[timeout=10s]"
        End If

        'DeepL API Key configuration
        If InStr("deepl", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(2).mtDef, "[key=", "]")
            tempChannel = 2
            mtProperties(2).mtDef = "[id=DL:deepL]" +
                "[url=https://api.deepl.com/v2/translate]" +
                "[post={""text"": &#91;""{ss}""&#93;, ""source_lang"": ""{SL}"", ""target_lang"": ""{TL}"", ""split_sentences"":""0"",""tag_handling"":""xml"",""tag_handling_version"":""v2""}]" +
                "[header=Authorization: DeepL-Auth-Key {apiKey}\r\n" +
                "Content-Type: application/json]" +
                "[json=text]" +
                "[key=" + apiKey + "]" +
                "[tags=<img src='#'>]" +
                "[timeout=10s]"
        End If

        'Worldlingo API Key configuration
        If InStr("worldlingo", whichOne) > 0 Then
            ' This definition has no [key=] entry, so no key is read or kept for this channel.
            tempChannel = 3
            mtProperties(3).mtDef = "[id=WL:WorldLingo]" + "[active=no]" +
                "[url=https://www.worldlingo.com/api?wl_srclang={sl}&wl_trglang={tl}&wl_password=&wl_mimetype=text%2Fhtml&wl_data={ss}]" +
                "[tags=<img src='#'>]" +
                "[timeout=10s]"
        End If

        'MyMemory API Key configuration
        If InStr("mymemory", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(4).mtDef, "[key=", "]")
            tempChannel = 4
            mtProperties(4).mtDef = "[id=MY:MyMemory]" + "[active=no]" +
                "[url=https://mymemory.translated.net/api/get?de=" +
                "your@address.com" +
                "&mt=1&langpair={sl}|{tl}&of=json&q={ss}" + "]" +
                "[json=translatedText]" +
                "[key=" + apiKey + "]" +
                "[timeout=10s]" +
                "[tags=(Q#Q)]"
        End If

        'ModernMT API Key configuration
        If InStr("modernmt", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(5).mtDef, "[key=", "]")
            tempChannel = 5
            mtProperties(5).mtDef = "[id=MM:Modern MT]" + "[active=no]" +
                "[url=https://api.modernmt.eu/translate?source={sl}&target={tl}&q={ss}]" +
                "[header=MMT-ApiKey:{apiKey}]" +
                "[json=translation]" +
                "[key=" + apiKey + "]" +
                "[timeout=10s]" +
                "[tags=(Q#Q)]"
        End If

        'Yandex API Key configuration
        If InStr("yandex", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(6).mtDef, "[key=", "]")
            tempChannel = 6
            mtProperties(6).mtDef = "[id=YA:Yandex]" + "[active=no]" +
               "[url=https://translate.yandex.net/api/v1.5/tr/translate?lang={sl}-{tl}&key={apiKey}&text={ss}]" +
               "[json=text]" +
                "[key=" + apiKey + "]" +
                "[timeout=10s]" +
                "[tags=(Q#Q)]"
        End If

        'OpenAI API Key configuration
        If InStr("openai", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(7).mtDef, "[key=", "]")
            tempChannel = 7
            mtProperties(7).mtDef = "[id=A1:Formal]" + "[active=no]" +  ' AI #1
                                    "[json=message,content]" +
                                    "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}]" +
                                    "[url=https://api.openai.com/v1/chat/completions]" +
                                    "[post={""model"": ""gpt-4o"",\n" +
                                    """messages"": &#91;{\n" +
                                    """role"": ""user"", ""content"" :  ""Translate the following text to {tl}; input is in HTML, output must be json and HTML: {ss}""\n" +
                                    "}&#93;,""temperature"": 0.2}]" +
                                    "[key=" + apiKey + "]" +
                                    "[timeout=10s]" +
                                    "[tags=<img src='#'>]"
        End If

        ' No key is read here. Channels 8 and 9 reuse the apiKey read from channel 7, and "openai"
        ' resets all three channels.
        If InStr("openai", whichOne) > 0 Then
            tempChannel = 8
            mtProperties(8).mtDef = "[id=A2:GenderX]" + "[active=no]" +      ' AI #2
                                    "[json=message,content]" +
                                    "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}]" +
                                    "[url=https://api.openai.com/v1/chat/completions]" +
                                    "[post={""model"": ""gpt-4o"",\n" +
                                    """messages"": &#91;{\n" +
                                    """role"": ""user"", ""content"" :  ""Translate the following text to {tl}; input is in HTML, output must be json and HTML, using a gender-neutral speech for diversity, equity, inclusiveness: {ss}""\n" +
                                    "}&#93;,""temperature"": 0.2}]" +
                                    "[key=" + apiKey + "]" +
                                    "[timeout=10s]" +
                                    "[tags=<img src='#'>]"
        End If

        If InStr("openai", whichOne) > 0 Then
            tempChannel = 9
            mtProperties(9).mtDef = "[id=A3:Casual]" + "[active=no]" +      ' AI #3
                                    "[json=message,content]" +
                                    "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}]" +
                                    "[url=https://api.openai.com/v1/chat/completions]" +
                                    "[post={""model"": ""gpt-4o"",\n" +
                                    """messages"": &#91;{\n" +
                                    """role"": ""user"", ""content"" :  ""Translate the following text to {tl}; input is in HTML, output must be json and HTML, use casual speech: {ss}""\n" +
                                    "}&#93;,""temperature"": 0.2}]" +
                                    "[key=" + apiKey + "]" +
                                    "[timeout=10s]" +
                                    "[tags=<img src='#'>]"
        End If

        'Anthropic Claude API Key configuration
        If InStr("claude", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(10).mtDef, "[key=", "]")
            tempChannel = 10
            mtProperties(10).mtDef = "[id=CL:Claude]" + "[active=no]" +
                                     "[json=text,text]" +
                                    "[header=x-api-key:{apiKey}\nContent-Type: application/json\nanthropic-version: 2023-06-01]" +
                                    "[url=https://api.anthropic.com/v1/messages]" +
                                    "[post={""model"": ""claude-3-haiku-20240307"",\n" +
                                    """messages"": &#91;{\n" +
                                    """role"": ""user"", ""content"" :  ""Translate the following HTML text from {sl} to {tl}: {ss}""\n" +
                                    "}&#93;,""temperature"": 0.2,""max_tokens"":1024}]" +
                                    "[key=" + apiKey + "]" +
                                    "[timeout=10s]" +
                                    "[tags=<img src='#'>]"
        End If

        'xAI Grok API Key configuration
        If InStr("grok", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(11).mtDef, "[key=", "]")
            tempChannel = 11
            mtProperties(11).mtDef = "[id=GR:Grok]" + "[active=no]" +
                                     "[json=message,content]" +
                                    "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}\naccept: application/json]" +
                                    "[url=https://api.x.ai/v1/chat/completions]" +
                                    "[post={\n" +
                                    " ""messages"": &#91;{\n" +
                                    "   ""role"": ""user"", ""content"": ""Translate the following HTML text from {sl} to {tl}: {ss}""\n" +
                                    "   }&#93;,\n" +
                                    " ""model"": ""grok-3"",\n" +
                                    " ""temperature"": 0.2,\n" +
                                    " ""max_tokens"": -1\n" +
                                    "}\n]" +
                                    "[key=" + apiKey + "]" +
                                    "[timeout=10s]" +
                                    "[tags=<img src='#'>]"
        End If

        'DeepSeek API Key configuration
        If InStr("deepseek", whichOne) > 0 Then
            apiKey = findIniParam(mtProperties(12).mtDef, "[key=", "]")
            tempChannel = 12
            mtProperties(12).mtDef = "[id=DS:DeepSeek]" + "[active=no]" +
                                     "[json=message,content]" +
                                    "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}\naccept: application/json]" +
                                    "[url=https://api.deepseek.com/chat/completions]" +
                                    "[post={\n" +
                                    " ""messages"": &#91;{\n" +
                                    "   ""role"": ""user"", ""content"": ""Translate the following HTML text from {sl} to {tl}: {ss}""\n" +
                                    "   }&#93;,\n" +
                                    " ""model"": ""deepseek-chat"",\n" +
                                    " ""temperature"": 0.2,\n" +
                                    " ""max_tokens"": -1\n" +
                                    "}\n]" +
                                    "[key=" + apiKey + "]" +
                                    "[timeout=10s]" +
                                    "[tags=<img src='#'>]"
        End If

        'if asked to init all channels, wipe out the channels not yet configured
        If Len(whichOne) < 1 Then
            ' Channels 13 up to mtChannels have no default definition, so a full reset empties
            ' them.
            For tempChannel = 13 To mtChannels
                mtProperties(tempChannel).mtDef = ""
            Next tempChannel

            ' mtChannel is the module-level channel index. Each getMTparameters call runs with
            ' mtChannel on one channel, after that channel's parsed fields have been cleared.
            For mtChannel = 0 To mtChannels - 1
                mtProperties(mtChannel).mtName = ""
                mtProperties(mtChannel).mtUrl = ""
                mtProperties(mtChannel).mtTimeOut = ""
                mtProperties(mtChannel).mtHeader = ""
                mtProperties(mtChannel).mtPost = ""
                mtProperties(mtChannel).mtSession = ""

                getMTparameters()
            Next mtChannel
            Exit Sub
        End If

        ' A single-service reset clears only mtUrl. The last matching block set tempChannel, so
        ' for "openai" this is channel 9. If no name matched, tempChannel is still 0 and channel 0
        ' is reloaded.
        mtProperties(tempChannel).mtUrl = ""

        If InStr("openai", whichOne) > 0 Then
            For mtChannel = 7 To 8
                mtProperties(mtChannel).mtUrl = ""
                getMTparameters()
            Next mtChannel
        End If

        mtChannel = tempChannel
        getMTparameters()

    End Sub
End Module
