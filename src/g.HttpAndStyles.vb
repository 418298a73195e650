' Sends HTTP requests over per-channel client state and parses OpenXML paragraph and style markup
' from XLIFF content into HTML/CSS text. requestHTTP and httpHelp read and reset the flObject
' entry for a channel (client, cached headers, content type, returned body, status).
' waitMilliSeconds pumps the message loop while saving and restoring the shared busy flags and
' channel numbers. collectAllStyles must run before getParagraphStyles: it rewrites
' catDocumentStyles into compact entries of the form <id html="..."/> that getParagraphStyles
' looks up. compressStyle relies on prevFormats and allOpenXmlFormatsList, which it fills through
' initializeOpenXmlFormats on first use.
Partial Public Module g

    ''' <summary>
    ''' Sends the request on channel mtChannel. With asynchronousMode it hands off to the async POST
    ''' or GET routine and returns at once. Otherwise it blocks on .Result and leaves the response
    ''' body in bDataReturn.
    ''' </summary>
    Public Sub requestHTTP(theUrl As String, thisHeaders As String, thisPostData As String, asynchronousMode As Boolean)

        Dim ii As Integer, jj As Integer
        Dim theContent As Net.Http.StringContent
        Dim oldValues As System.Collections.Generic.IEnumerable(Of String) = Nothing

        ' The client is created lazily, once per channel, and is reused until httpClientDispose
        ' clears it.
        If flObject(mtChannel).bHttpClient Is Nothing Then openHttpClient()
        ' An invalid URL only shows a message; the request is still attempted and fails into the
        ' Catch below.
        If Not IsURL(theUrl) Then WfMessageBox("Error in URL: " & theUrl, vbOKOnly, "+Tools")

        ' Headers are reapplied only when they differ from the last set sent on this channel,
        ' because they live in DefaultRequestHeaders and persist between calls.
        If Len(thisHeaders) > 2 And flObject(mtChannel).bPreviousHeader <> thisHeaders Then

            ' A literal backslash-n in the caller's text counts as a line break, so "Accept:
            ' application/json\nX-Key: 1" gives two headers split at their first colon.
            thisHeaders = Replace(thisHeaders, "\n", vbLf)
            zh = Split(thisHeaders, vbLf)
            For jj = 0 To zh.Length - 1
                ii = InStr(zh(jj), ":")
                If ii > 0 Then

                    Try
                        ' An existing header of the same name is removed first so the new value
                        ' replaces it rather than being added as a second value.
                        If flObject(mtChannel).bHttpClient.DefaultRequestHeaders.TryGetValues(Trim(Mid(zh(jj), 1, ii - 1)), oldValues) Then flObject(mtChannel).bHttpClient.DefaultRequestHeaders.Remove(Trim(Mid(zh(jj), 1, ii - 1)))
                        flObject(mtChannel).bHttpClient.DefaultRequestHeaders.TryAddWithoutValidation(Trim(Mid(zh(jj), 1, ii - 1)), Trim(Mid(zh(jj), ii + 1)))
                        If isDebugger Then debugReport("Sending header: " & zh(jj), "")

                    Catch ex As Exception
                        debugReport("Error sending header: " & zh(jj), "")
                        ' After the first header that throws, the remaining lines are skipped, but
                        ' the header text is still cached below.
                        Exit For
                    End Try
                End If
            Next jj
            ' What is cached is the text after the \n conversion.
            flObject(mtChannel).bPreviousHeader = thisHeaders

        End If

        ' '''''''''  Set content-type to json if the headers ask for json '''''''''''''''
        If Len(flObject(mtChannel).bContentType) < 2 Then
            ' The content type is chosen only while the channel has none, so the first call's
            ' headers fix it for later calls on the channel.
            If InStr(1, thisHeaders, "application/json", vbTextCompare) > 0 Then
                flObject(mtChannel).bContentType = "application/json"
            Else
                flObject(mtChannel).bContentType = "text/html"
            End If

        End If

        '''''''''' Structure of data is already formatted into JSON string or whatever in another module ''''''''
        theContent = New Net.Http.StringContent(thisPostData, System.Text.Encoding.UTF8, flObject(mtChannel).bContentType)

        ' Post data of more than two characters means POST; anything shorter is treated as a GET.
        If thisPostData.Length > 2 Then
            If isDebugger Then debugReport("POST Data prepared:" & thisPostData, "")
            If asynchronousMode Then requestHttpAsyncPOST(theUrl, theContent) : Exit Sub
        End If
        ' In async mode a body of exactly two characters matches neither branch and falls through
        ' to the synchronous code.
        If asynchronousMode And thisPostData.Length < 2 Then
            requestHttpAsyncGET(theUrl)
            Exit Sub

        End If

        '' Synchronous end
        Try
            ' The request message only carries the content; the actual call goes through PostAsync
            ' or GetAsync on the shared client.
            Using theRequest As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, theUrl)
                If thisPostData.Length > 2 Then
                    theRequest.Content = theContent
                    ' .Result blocks the calling thread until the whole response body has been
                    ' read as a string.
                    Using result As Net.Http.HttpResponseMessage = flObject(mtChannel).bHttpClient.PostAsync(theUrl, theContent).Result
                        flObject(mtChannel).bDataReturn = result.Content.ReadAsStringAsync().Result
                        If isDebugger Then debugReport("POST synchronous HTTP request: " & theUrl, "")
                    End Using
                Else
                    Using result As Net.Http.HttpResponseMessage = flObject(mtChannel).bHttpClient.GetAsync(theUrl).Result
                        If isDebugger Then debugReport("GET synchronous HTTP request: " & theUrl, "")
                        flObject(mtChannel).bDataReturn = result.Content.ReadAsStringAsync().Result
                    End Using
                End If

                If isDebugger Then debugReport("Synchronous HTTP response: " & flObject(mtChannel).bDataReturn, "")
            End Using

        Catch ex As Exception
            ' On any failure the channel's client is discarded so the next request opens a fresh
            ' one, and bStatus -2 marks the failed call.
            httpClientDispose(mtChannel)
            debugReport("Error in synchronous HTTP request: " & theUrl, "")
            flObject(mtChannel).bDataReturn = ""
            flObject(mtChannel).bStatus = -2
            Exit Sub

        End Try


    End Sub
    ''' <summary>
    ''' Reports an HTTP error for a URL unless it is a cmd=43 or cmd=25 request, which are passed
    ''' over silently.
    ''' </summary>
    Public Sub httpHelp(theURL As String, theChannel As Integer)
        Dim i As Integer, j As Integer

        i = InStr(theURL, "now=")

        j = InStr(i + 1, theURL, "&")
        If i > 2 And j > i Then theURL = Mid(theURL, 1, i - 2) & "?" & Mid(theURL, j + 1)

        ' The sum is zero only when neither command appears in the URL.
        If InStr(theURL, "cmd=43") + InStr(theURL, "cmd=25") = 0 Then
            theURL = Mid(theURL, 1, 60) & "~~returned an error."
            ' The dialog is shown only while the status is above -3; the status is then set to -3,
            ' so later errors on the same channel go unreported until something resets it.
            If flObject(theChannel).bStatus > -3 Then
                i = showHelp(-1, "HTTP error on URL", theURL, vbOKOnly, homeDocUrl & "#WFStm")
            End If
            httpClientDispose(theChannel)
            flObject(theChannel).bStatus = -3 '''''' 20220129
        End If

    End Sub

    ''' <summary>
    ''' Waits by pumping Application.DoEvents until the deadline passes. It holds the shared busy
    ''' flags at a fixed value for the whole wait and then restores them and both channel numbers to
    ''' their entry values.
    ''' </summary>
    Public Sub waitMilliSeconds(mSecs As Integer, Optional noBlock As Boolean = False)
        Dim nowMsecsDecimal As Double
        Dim timerStartedLocal As Boolean
        Dim i As Integer = 0
        Dim thechannel As Integer
        Dim savedFileChannel As Integer
        Dim dcPcom As Boolean
        Dim dcBlock As Boolean
        Dim dcGridBusy As Boolean
        Dim dcgK As Boolean
        Dim dcvb As Boolean
        Dim dcPK As Boolean
        Dim dcpV As Boolean

        ''''''''''''''' waitMilliSeconds can be called by subroutines that may get another request possibly leading to recursion
        If isDoingEvents Or isProcessCmdKey Then Exit Sub
        ' Setting isDoingEvents makes any nested call made from a DoEvents handler return at once
        ' instead of recursing.
        isDoingEvents = True
        timerStartedLocal = timerIsStarted   ''''' remember whether timer status entering ''''''''
        ' The channels and flags are saved because event handlers run during DoEvents can change
        ' these globals.
        thechannel = mtChannel : savedFileChannel = fileChannel ''''
        dcPcom = isPcom
        dcBlock = blockEvents
        dcGridBusy = isGridBusy
        dcgK = isGridKeyDown
        dcvb = vbBusy
        dcPK = isProcessCmdKey
        dcpV = isPreviewKeyDown

        ' 10000 ticks is one millisecond, so this is the current time in milliseconds plus the
        ' wait. The count does not restart at midnight.
        nowMsecsDecimal = Now.Ticks / 10000 + mSecs       ' milliseconds now plus the wait
        Do
            ' noBlock clears every busy flag during the wait; the default sets them all, so
            ' handlers see the application as busy.
            If noBlock Then
                isPcom = False : blockEvents = False : isGridKeyDown = False : isGridBusy = False
                vbBusy = False : isProcessCmdKey = False : isPreviewKeyDown = False
            Else
                isPcom = True : blockEvents = True : isGridKeyDown = True : isGridBusy = True
                vbBusy = True : isProcessCmdKey = True : isPreviewKeyDown = True
            End If

            ' The channels are restored before every pump, so each handler starts with the
            ' caller's channel.
            fileChannel = savedFileChannel : mtChannel = thechannel
            System.Windows.Forms.Application.DoEvents()
            i += 1
            ' The first dozen passes spin freely. After that, a 1 ms sleep falls on passes 21, 31,
            ' 41 and so on to limit CPU use.
            If i > 12 Then If i Mod 10 = 1 Then System.Threading.Thread.Sleep(1)
        Loop Until Now.Ticks / 10000 > nowMsecsDecimal OrElse i > 100000 Or mSecs = 1
        isPcom = dcPcom : blockEvents = dcBlock : isGridKeyDown = dcgK : vbBusy = dcvb : isGridBusy = dcGridBusy
        isProcessCmdKey = dcPK : isPreviewKeyDown = dcpV
        fileChannel = savedFileChannel : mtChannel = thechannel
        isDoingEvents = False
        ''''''''''''''' resume the timer ''''''''''
        If timerStartedLocal Then Solnorix.Timer1.Start() : timerIsStarted = True
    End Sub

    ''' <summary>
    ''' Returns the XML of the paragraphs around the selected row's trans-unit in dataBlock.
    ''' iNeighbors must be at least 1; with 0 the range is empty and "" comes back. whichSeg 0 keeps
    ''' only the text before the first run, 1 drops target elements, 2 drops source elements, and
    ''' any other value keeps everything.
    ''' </summary>
    Public Function getCurrentParagraph(ByVal iNeighbors As Integer, whichSeg As Integer) As String
        ''''' Given a paragraph whose ID is given by the user-selected grid position,
        ''''' select the paragraph specified by reps, find the preceding <trans-unit,
        ''''' select it as it will be inserted into PreviewBrowser, and use it to update a cat panel.
        Dim ii As Integer, jj As Integer, currentPos As Integer, iParaEnd As Integer
        Dim thisPar As String, tuId As String

        ' The grid row's Tag holds the trans-unit markup. Only its opening tag, cut at its first
        ' ">", is searched for in dataBlock.
        tuId = Solnorix.DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString
        thisPar = grabTag(tuId, "<trans-unit", jj, 1, vbBinaryCompare)
        truncateStr(thisPar, ">", vbBinaryCompare, 0)
        iParaEnd = InStr(dataBlock, thisPar)
        ' A match before position 10, including no match at all, gives an empty result.
        If iParaEnd < 10 Then Return ""

        currentPos = iParaEnd
        ''''  now widen by iNeighbors paragraphs on each side
        For ii = 1 To iNeighbors
            ' iParaEnd holds the start of the range; each pass moves it back to the previous
            ' "<w:p" tag.
            If iParaEnd > 10 Then
                jj = instrRevTag(dataBlock, "<w:p", iParaEnd - 4)
                If jj > 0 Then iParaEnd = jj
            End If

            If currentPos > 10 Then
                ' Each pass moves currentPos forward to the next "</w:p>", so iNeighbors = 2 spans
                ' two paragraph boundaries on each side.
                jj = InStr(currentPos + 4, dataBlock, "</w:p>")
                If jj > 0 Then currentPos = jj
            End If
        Next
        ' This is reached when the range is shorter than eight characters, which is always the
        ' case for iNeighbors = 0 because neither end moves.
        If currentPos < iParaEnd + 8 Then suspendDisplay = False : Return ""

        ' The added 6 is the length of "</w:p>", so the closing tag is included.
        thisPar = Mid(dataBlock, iParaEnd, currentPos - iParaEnd + 6)
        If whichSeg = 0 Then
            ii = instrTag(1, thisPar, "<w:r", vbBinaryCompare, False)
            If ii > 0 Then thisPar = Mid(thisPar, 1, ii - 1)
        End If
        If whichSeg = 1 Then removeSourcesOrTargetsFromXLF(thisPar, "<target")
        If whichSeg = 2 Then removeSourcesOrTargetsFromXLF(thisPar, "<source")

        Return thisPar

    End Function

    ''' <summary>
    ''' Removes every theTag element, from its opening tag to its closing tag, from thatPar in
    ''' place. Elements without a closing tag are left as they are.
    ''' </summary>
    Public Sub removeSourcesOrTargetsFromXLF(ByRef thatPar As String, theTag As String)
        Dim i As Integer
        i = instrTag(1, thatPar, theTag, vbTextCompare, False)
        While i > 0
            Dim j As Integer = InStr(i, thatPar, "</" & Mid(theTag, 2) & ">")
            ' The 9 covers the closing tag's length for six-letter tag names such as "</target>"
            ' or "</source>". Overwriting with Chr(6) keeps the string length, so the search
            ' positions stay valid during the loop.
            If j > i Then Mid(thatPar, i, j - i + 9) = StrDup(j - i + 9, Chr(6))

            i = instrTag(i + 2, thatPar, theTag, vbTextCompare, False)
        End While
        ' The Chr(6) placeholders are stripped in one step once every element has been found.
        If InStr(thatPar, Chr(6)) > 0 Then thatPar = Replace(thatPar, Chr(6), "")
    End Sub

    ''' <summary>
    ''' Builds previewHTML and opens the preview companion when doXLIFF2HTML reports True.
    ''' </summary>
    Public Sub XLIFF2HTML()
        Dim alreadyExistsFlag As Boolean

        ' In mode 2 an existing preview is reused. If it is still missing after the True build,
        ' nothing is shown.
        If catShowPreviewCompanion = 2 Then
            If Len(previewHTML) < 3 Then alreadyExistsFlag = doXLIFF2HTML(True)
            If Len(previewHTML) < 3 Then Exit Sub
        Else : previewHTML = ""
        End If
        If doXLIFF2HTML(False) Then alreadyExistsFlag = True
        ' Field-code text inside w:instrText elements is deleted so it does not appear in the
        ' preview.
        If InStr(previewHTML, "</w:instrText>") > 0 Then DeleteBetween(previewHTML, "<w:instrText", "</w:instrText>", vbBinaryCompare, 0)
        If alreadyExistsFlag Then
            catTool.openCompanion(previewCompanion, "previewCompanion")
            Solnorix.makePreviewVisible()
            currentFormFocus = "Solnorix" : Solnorix.setActiveControl(True) : needsFocusToTarget = True
        End If
    End Sub

    ''' <summary>
    ''' Replaces catDocumentStyles with compressed entries for only the paragraph and run styles
    ''' that thisContent refers to, each style added once.
    ''' </summary>
    Public Sub collectAllStyles(thisContent As String)
        ' 20240723 3394
        ''' Grab operators in a set, then grab all the styles separately (not counting same style twice).
        Dim ii As Integer, jj As Integer, kk As Integer, iPass As Integer
        Dim styleName As String, thisStyle As String
        Dim listPaStyles As String = ""

        ' Pass 0 collects w:pStyle references and pass 1 collects w:rStyle references.
        For iPass = 0 To 1
            ii = 0
            Do
                If iPass = 0 Then ii = InStr(ii + 3, thisContent, "<w:pStyle ")
                If iPass = 1 Then ii = InStr(ii + 3, thisContent, "<w:rStyle ")

                If ii = 0 Then Exit Do
                jj = InStr(ii, thisContent, " w:val=""")
                kk = InStr(jj + 8, thisContent, """")

                ' A reference without a usable w:val ends the whole pass, not just this reference.
                If Not (kk > jj + 3 And jj > 0) Then Exit Do
                ' The value is taken with its quotes, for example "Heading1" with its quote marks,
                ' so the styleId search below cannot match a longer id such as Heading10.
                thisStyle = Mid(thisContent, jj + 7, kk - jj - 6)
                If kk - jj + 3 > 3 Then
                    jj = InStr(catDocumentStyles, " w:styleId=" & thisStyle)

                    If jj > 0 Then '''''''' documentStyles is a tag set, each starting with <w:style
                        ' From the styleId match, the search goes back to the enclosing <w:style
                        ' and forward to its </w:style> to take the whole definition; the added 10
                        ' is the length of the closing tag.
                        jj = InStrRev(catDocumentStyles, "<w:style", jj)
                        kk = InStr(jj, catDocumentStyles, "</w:style>")
                        If kk > jj Then
                            thisStyle = Mid(catDocumentStyles, jj, kk - jj + 10)
                            styleName = grabTagIfHasAttribute(thisStyle, "<w:style", " w:styleId=", True, vbBinaryCompare)
                            ' compressStyle output begins with "<" plus the style name, so this
                            ' substring test skips a style that is already in the list.
                            If InStr(listPaStyles, "<" & styleName & " ") = 0 Then
                                compressStyle(thisStyle)
                                listPaStyles &= thisStyle & vbCrLf ''''''''' 20240503
                            End If
                        End If
                    End If
                End If

            Loop
        Next iPass
        ' After this, catDocumentStyles holds only the compressed entries that getParagraphStyles
        ' reads.
        catDocumentStyles = listPaStyles
    End Sub
    ''' <summary>
    ''' Rewrites a full w:style definition as one line, &lt;styleId html="css"/&gt;. Tags not in the
    ''' format table are dropped and only the table's chosen attribute is kept on each known tag.
    ''' </summary>
    Public Sub compressStyle(ByRef thisStyle As String)
        ' Light format all attributes and values in thisStyle or the output of the tool with json or html emphasis        ' ''''  20240724 '''
        Dim ii As Integer, jj As Integer, kk As Integer, ll As Integer
        Dim thisTag As String, zTag As String, thatAttribute As String

        ' The table is filled on first use, when row 0 is still empty.
        If prevFormats(0, 0) = "" Then initializeOpenXmlFormats()
        ''' Convert <w:sz /> to font-size: 19; and <w:szCs /> to font-size: 19;

        ii = InStr(4, thisStyle, "<") '''' 1 is simply empty or an html zone
        Do While ii > 0 ''''''''''' chop into individual tags
            ' Scanning starts after the opening <w:style and stops before the last tag, so the
            ' closing </w:style> is never looked up.
            If InStr(ii + 4, thisStyle, "<") = 0 Then Exit Do
            jj = InStr(ii, thisStyle, " ")
            kk = InStr(ii, thisStyle, ">")
            ' jj marks the end of the tag name, either its first space or the ">" when that comes
            ' sooner.
            If kk > 0 And kk < jj Or jj = 0 Then jj = kk
            If jj > ii + 1 And kk > ii + 2 Then
                ' The name is looked up together with the space or ">" after it, so "<w:szCs "
                ' does not match the "<w:sz " entry and is removed.
                ll = InStr(allOpenXmlFormatsList, Mid(thisStyle, ii, jj - ii + 1)) ''' This finds the tag in the list of value pairs  "<w:rFonts w:ascii=""Arial"" w:hAnsi=""Arial"", 12<w:p>
                If ll = 0 Then     ''''''''''''''' Remove entire tag from thisStyle if the tag is not recognized.
                    ' An unknown tag is overwritten with Chr(6) of the same length, so later
                    ' positions in thisStyle do not shift.
                    Mid(thisStyle, ii, kk - ii + 1) = StrDup(kk - ii + 1, Chr(6))
                Else
                    '''''''' Update thisStyle with the html or json attributes '''''''''''''''''''''''
                    thisTag = Mid(thisStyle, ii, kk - ii + 1)
                    ' The two digits before the match are the row index, for example "07" before
                    ' "<w:sz ". For "<w:b/>" the first entry, 00, is found.
                    zTag = Mid(allOpenXmlFormatsList, ll - 2, 2)
                    jj = safeIntVal(zTag)
                    thatAttribute = compressAttribute(thisTag, jj)
                    ' compressAttribute only overwrites characters, so the replacement has the
                    ' same length as thisTag and ii stays valid.
                    thisStyle = Replace(thisStyle, thisTag, thatAttribute)
                End If
            End If
            ii = InStr(ii + 4, thisStyle, "<")
        Loop
        ''''''''' remove leading or trailing non-format materials from thisStyle ''''''''''
        thisStyle = Replace(thisStyle, Chr(6), "")
        ' thisTag is reused here to gather the HTML/CSS text that processComplexTagsInRun adds for
        ' each table entry present in the style.
        thisTag = ""
        ii = 0
        Do While ii < 250 AndAlso Len(prevFormats(ii, 0)) > 1
            If InStr(thisStyle, prevFormats(ii, 0)) > 0 Then processComplexTagsInRun(thisStyle, ii, thisTag)
            ii += 1
        Loop

        ' When fonts are set but no font-family came out, docCSS is appended, and a font-size is
        ' appended too if none is present yet.
        If InStr(thisStyle, "w:rFonts") > 0 Then
            If InStr(thisTag, "font-family") = 0 Then
                thisTag &= " " & docCSS
                If InStr(thisTag, "font-size") = 0 Then
                    '' reduced to 0.88 may 23, 2024
                    thatAttribute = grabTagIfHasAttribute(thisStyle, "<w:sz", " w:val=""", True, vbBinaryCompare)
                    ' For example, a w:sz value that reads as 24 gives CInt(21.12) = 21. A missing
                    ' value or one below 5 falls back to 19.
                    ii = CInt(Val(thatAttribute) * 0.88)
                    If ii < 5 Then ii = 19
                    thisTag &= " font-size: " & ii & "; "
                End If
            End If
        End If


        thatAttribute = grabTagIfHasAttribute(thisStyle, "<w:style", "w:styleId=", True, vbBinaryCompare)
        ' This <id html="..."/> form is what getParagraphStyles searches for.
        thisStyle = "<" & thatAttribute & " html=""" & thisTag & """/>" & vbCrLf
    End Sub

    ''' <summary>
    ''' Returns the tag with every attribute whose name is not contained in prevFormats(i, 1)
    ''' overwritten by Chr(6), so the length never changes. For example, with row 6 (w:hAnsi), '
    ''' w:ascii="Arial"' is blanked and w:hAnsi="Arial" is kept.
    ''' </summary>
    Public Function compressAttribute(theAttribute As String, i As Integer) As String
        Dim ii As Integer, jj As Integer, kk As Integer, zTag As String
        Do '''''' Look for attributes first
            ii = InStr(ii + 1, theAttribute, " ")
            If ii > 0 Then
                ' The end of an attribute is a quote followed by a space; for the last attribute
                ' it is the character before ">".
                jj = InStr(ii + 3, theAttribute, """ ")
                kk = InStr(ii + 3, theAttribute, ">")
                If kk > 0 And kk < jj Or jj = 0 Then jj = kk - 1
                If jj > ii Then
                    ' The text between the space and the end is cut at "=" to leave the bare
                    ' attribute name.
                    zTag = Mid(theAttribute, ii + 1, jj - ii - 1)
                    kk = InStr(zTag, "=")
                    If kk > 0 Then zTag = Mid(zTag, 1, kk - 1)
                    ' Names are matched as substrings of the kept-attribute column, not by exact
                    ' equality.
                    If InStr(prevFormats(i, 1), zTag) = 0 Then
                        Mid(theAttribute, ii, jj - ii + 1) = StrDup(jj - ii + 1, Chr(6))
                    End If
                    ' The next search resumes just before the end of this attribute, skipping its
                    ' value.
                    ii = jj - 1
                Else : ii += 2
                End If
            Else : Exit Do
            End If
        Loop
        Return theAttribute

    End Function
    ''' <summary>
    ''' Builds paragraphStyle for a paragraph. The paragraph style's CSS comes from the compressed
    ''' catDocumentStyles, and properties from the paragraph's own w:rPr override it.
    ''' </summary>
    Public Sub getParagraphStyles(thisContent As String)
        Dim ii As Integer, jj As Integer, kk As Integer
        Dim firstRPr As String, tagRunProperties As String
        Dim zzStyle As String
        tagRunProperties = "<w:rPr"

        ' Despite its name, firstRPr first holds the paragraph's w:pStyle value, which is used as
        ' the key into catDocumentStyles.
        firstRPr = grabTagIfHasAttribute(thisContent, "<w:pStyle", " w:val=""", True, vbBinaryCompare)
        If Len(firstRPr) > 0 Then
            zzStyle = ""
            ii = InStr(catDocumentStyles, "<" & firstRPr)
            If ii > 0 Then
                ii = InStr(ii, catDocumentStyles, " html=")
                If ii > 0 Then
                    ' The 7 skips ' html="' to reach the first character of the CSS value.
                    ii += 7
                    jj = InStr(ii + 1, catDocumentStyles, """")
                    If jj > ii Then zzStyle = Mid(catDocumentStyles, ii, jj - ii)  ''''''''''''''''''''20240503
                End If
            End If
            If Len(zzStyle) > 0 Then paragraphStyle &= zzStyle
        End If
        jj = 0
        ' Without a w:rPr element, paragraphStyle keeps just the style-level CSS appended above.
        zzStyle = grabPairedTag(thisContent, tagRunProperties, jj, 1, False)
        If Len(zzStyle) > 0 Then
            firstRPr = paragraphStyle
            paragraphStyle = ""
            ' paragraphStyle is cleared so collectTagsParagraph can fill it with only the run
            ' properties, while the style-level CSS waits in firstRPr for the merge.
            collectTagsParagraph(thisContent, zzStyle)
            If Len(paragraphStyle) > 0 Then
                zh = Split(paragraphStyle, ";")
                For jj = 0 To zh.Length - 1
                    ' Adding ":" guarantees a second element. Name and value must each be over two
                    ' characters after trimming, so empty or very short parts are skipped.
                    zg = Split(zh(jj) & ":", ":")
                    If Len(zg(0).Trim) > 2 And Len(zg(1).Trim) > 2 Then
                        ii = InStr(1, firstRPr, zg(0).Trim, vbTextCompare)
                        If ii > 0 Then
                            kk = InStr(ii, firstRPr, ";")
                            ' An existing property is replaced up to its ";". For example, "color:
                            ' red; font-size: 19; " merged with "color: blue" gives "color: blue;
                            ' font-size: 19; ".
                            firstRPr = Mid(firstRPr, 1, ii - 1) & zg(0) & ":" & zg(1) & Mid(firstRPr, kk)
                        Else
                            If Len(firstRPr) > 0 AndAlso Not firstRPr.TrimEnd.EndsWith(";") Then firstRPr &= ";"
                            firstRPr &= zg(0) & ":" & zg(1) & ";"
                        End If
                    End If
                Next jj
            End If
            ' The merged text, with run properties taking precedence, becomes the paragraph's
            ' style.
            paragraphStyle = firstRPr
        End If
    End Sub
    ''' <summary>
    ''' Fills prevFormats with the OpenXML formats that are converted and builds
    ''' allOpenXmlFormatsList, the lookup string used by compressStyle.
    ''' </summary>
    Public Sub initializeOpenXmlFormats()
        ''''' seems to insert html properly for these formats   They are the only ones that convert correctly from OpenXml to html
        Dim ii As Integer

        ii = 0
        ' Rows up to endOfHTMLtags map to an HTML open and close tag. Row 2 repeats row 0, so a
        ' name lookup always finds index 00 for <w:b/>.
        prevFormats(0, 0) = "<w:b/>" : prevFormats(0, 1) = "<b>" : prevFormats(0, 2) = "</b>" : ii += 1                     ' {0, html property, html tag}
        prevFormats(ii, 0) = "<w:i/>" : prevFormats(ii, 1) = "<i>" : prevFormats(ii, 2) = "</i>" : ii += 1
        prevFormats(ii, 0) = "<w:b/>" : prevFormats(ii, 1) = "<b>" : prevFormats(ii, 2) = "</b>" : ii += 1
        ' endOfHTMLtags = 2 marks the last tag-style row.
        endOfHTMLtags = ii - 1

        ' From here on, column 1 names the one attribute to keep and column 2 the CSS property it
        ' maps to.
        prevFormats(ii, 0) = "<w:u " : prevFormats(ii, 1) = "w:val" : prevFormats(ii, 2) = "text-decoration:" : ii += 1
        prevFormats(ii, 0) = "<w:highlight " : prevFormats(ii, 1) = "w:val" : prevFormats(ii, 2) = "background-color:" : ii += 1
        prevFormats(ii, 0) = "<w:color " : prevFormats(ii, 1) = "w:val" : prevFormats(ii, 2) = "color:" : ii += 1
        prevFormats(ii, 0) = "<w:rFonts " : prevFormats(ii, 1) = "w:hAnsi" : prevFormats(ii, 2) = "font-family:" : ii += 1
        prevFormats(ii, 0) = "<w:sz " : prevFormats(ii, 1) = "w:val" : prevFormats(ii, 2) = "font-size:" : ii += 1
        prevFormats(ii, 0) = "<w:jc " : prevFormats(ii, 1) = "w:val" : prevFormats(ii, 2) = "text-align:" : ii += 1
        prevFormats(ii, 0) = "<w:vertAlign " : prevFormats(ii, 1) = "w:val" : prevFormats(ii, 2) = "vertical-align:" : ii += 1
        prevFormats(ii, 0) = "<w:shd " : prevFormats(ii, 1) = "w:fill" : prevFormats(ii, 2) = "background-color:" : ii += 1
        '' The index of each entry is stored two digits in allOpenXmlFormatsList
        allOpenXmlFormatsList = ","
        ii = 0
        Do While ii <= 256 AndAlso Len(prevFormats(ii, 0)) > 1
            ' This gives ",00<w:b/>,01<w:i/>,…,10<w:shd ,". The index is padded to two digits
            ' because compressStyle reads exactly two characters before a match. The loop stops at
            ' the first empty row, so the rows must stay contiguous.
            allOpenXmlFormatsList &= CStr(ii).PadLeft(2, "0"c) & prevFormats(ii, 0) & ","
            ii += 1
        Loop
    End Sub

    ''''''''''''''''''''''''''''' End of OpenXml style <-> html attribute conversion '''''''''''''''''''''''''''''
End Module
