Partial Public Module catTool

    Public Sub addTU2DataGridView2(ByVal theAC As String, ByVal iIdx As Integer)

        ' Columns 0 and 1 are both written below.
        If Solnorix.DataGridView2.Columns.Count < 2 Then Exit Sub
        blockEvents = True
        Dim ACitem1 As String
        ReDim zg(1)
        Dim p As Integer = 0
        p = InStr(theAC, Chr(3))
        If p > 0 Then
            Dim e As Integer = InStr(theAC, Chr(2))
            If e = 0 Then e = Len(theAC) + 1
            ' Padding with twelve tabs guarantees zh(6) exists even when the text between Chr(3)
            ' and Chr(2) has fewer fields. Without Chr(2) the text runs to the end.
            zh = Split(Mid(theAC, p + 1, e - p - 1) & StrDup(12, vbTab), vbTab)
            zg(1) = zh(6)
            If InStr(zg(1), "&t") > 0 Then zg(1) = convertWFCtagsToXLIFF(zg(1))
        Else
            zg(1) = theAC
        End If

        zg(0) = Mid(theAC, 4, 3)
        Dim iv As String
        '=========================================================
        If catModels > 0 Then
            p = InStr(mtProperties(iIdx).mtDef, "[id=")
            If p > 0 Then
                ' The character read is the one after the first character following "[id=". For
                ' "[id=t3]" that is "3", which maps to tButton11.
                iv = Mid(mtProperties(iIdx).mtDef, p + 5, 1)
                p = safeIntVal(iv)
            End If
            ' Only ids 1 to 5 map to buttons, tButton9 to tButton13.
            If p > 0 And p < 6 Then
                p = p + 8 '  9=t1, 10=t2 etc for buttons
                With Solnorix.Panel1.Controls("tButton" & p)
                    If .Visible Then
                        zg(0) = .Text
                        If .Width + 2 > catWidestModel Then catWidestModel = .Width + 2  '  relevant for screen resolutions (smaller fonts)
                    End If
                End With
            End If
        End If
        If Len(zg(1)) < 1 Then Exit Sub

        If charsPerLineInPopup > 10 Then
            ' Text is cut to two popup lines plus an ellipsis, e.g. 40 chars per line and 100
            ' chars of text keeps the first 80.
            If charsPerLineInPopup * 2 < zg(1).Length Then
                zg(1) = Mid(zg(1), 1, charsPerLineInPopup * 2) & "…"
            End If

        End If

        If InStr(theAC, "RT") = 1 Then
            If InStr(theAC, "RT 100") = 1 Then
                zg(0) = "R💯" & ChrW(&H200A)
            Else
                zg(0) = "R" & Mid(theAC, 5, 2)
            End If
        End If
        Dim i As Integer
        For i = 0 To Solnorix.DataGridView2.Rows.Count - 1
            If Solnorix.DataGridView2.Rows(i).Cells(0).Tag IsNot Nothing Then
                ACitem1 = Solnorix.DataGridView2.Rows(i).Cells(0).Tag.ToString
            Else
                ' This sentinel cannot equal a real entry, so untagged rows are never matched.
                ACitem1 = "!:,?"
            End If
            p = 0
            If InStr(theAC, "MT ") = 1 Then
                ' An MT entry replaces any row whose tag shares its first five characters, so a
                ' newer result from the same engine overwrites its row rather than adding one.
                If InStr(theAC, Mid(ACitem1, 1, 5)) = 1 Then p = 1
            End If
            If ACitem1 = theAC Or p = 1 Then
                If dictationMode Then zg(1) = i + 1 & ChrW(160) & zg(1)
                Solnorix.DataGridView2.Rows(i).Cells(1).Value = zg(1)
                Solnorix.DataGridView2.Rows(i).Cells(0).Tag = theAC
                Solnorix.DataGridView2.Rows(i).Cells(0).Value = zg(0)
                ' -1 marks the row as replaced. A loop that runs out ends with i equal to
                ' Rows.Count, which is never -1.
                i = -1
                Exit For
            End If
        Next
        ' The popup list holds at most 10 rows. Further entries are dropped.
        If i <> -1 And Solnorix.DataGridView2.Rows.Count < 10 Then
            i = Solnorix.DataGridView2.Rows.Count
            If dictationMode Then zg(1) = i + 1 & ChrW(160) & zg(1)
            Solnorix.DataGridView2.Rows.Add(zg)
            Solnorix.DataGridView2.Rows(i).Cells(0).Tag = theAC
        End If
    End Sub

    Public Function getHighestMatch() As String
        Dim y As Integer = 0
        ' After sortTMresults the first TM entry is the best one. Without it, the first non-empty
        ' result among MT channels 0 to 9 is used.
        If Len(tmTUs(0)) > 2 Then
            getHighestMatch = getTargetFromMtedTU(tmTUs(0))
        Else
            For y = 0 To 9
                If Len(mtTUs(y)) > 0 Then
                    getHighestMatch = getTargetFromMtedTU(mtTUs(y))
                    Exit Function
                End If
            Next
            getHighestMatch = ""
        End If

    End Function

    Public Function getTUparams(ByVal theTU As String, ByVal withHeader As Boolean) As String

        Dim p3 As Integer = InStr(1, theTU, "<ph ", vbTextCompare)
        If InStr(theTU, vbTab) = 0 And p3 > 0 And p3 < 10 Then
            theTU = grabPairedTag(theTU, "<ph", 1, 1, True)
            ListReplace(theTU, "&lt;:<,&gt;:>,&quot;:""", vbTextCompare)

            getTUparams = theTU
            Exit Function
        End If
        If InStr(theTU, vbTab) = 0 Then
            getTUparams = ""
            Exit Function
        End If

        Dim i As Integer

        Dim zg() As String = Split(theTU & StrDup(12, vbTab), vbTab)
        If InStr(theTU, "MT ") = 1 Then
            If withHeader = False Then
                getTUparams = Mid(theTU, 4)
            Else
                For i = 0 To 14
                    If mtProperties(i).mtVisibleName = Mid(theTU, 4, 2) Then
                        theTU = findIniParam(mtProperties(i).mtDef, "[id=", "]")
                        ' Mid(theTU, 4) below drops the three-character prefix, so this shows as
                        ' "Solnorix".
                        If freeMTname.Length > 0 And InStr(1, mtProperties(i).mtDef, freeMTname, vbTextCompare) > 0 Then theTU = "XXXSolnorix"
                        getTUparams = "Machine Translation by " & Mid(theTU, 4)
                        Exit Function
                    End If
                Next
                getTUparams = theTU
            End If
            Exit Function
        End If
        If zg.Length < 6 Then
            getTUparams = "Malformed Translation Unit!"
            Exit Function
        End If

        getTUparams = "Date: " & zg(0) & " • User: " & zg(1) & " • Cnt: " & zg(2)
        ' Fields 7 to 10 appear as Att1 to Att4, and only when non-empty.
        For i = 7 To 10
            If i < zg.Length Then
                If Len(zg(i)) > 0 Then
                    getTUparams = getTUparams & " • Att" & i - 6 & ": " & zg(i)
                End If
            End If
        Next

        If withHeader Then
            getTUparams = "Translation Memory Unit. " & " " & getTUparams
        Else
            getTUparams = getTUparams
        End If
    End Function

    Public Sub sortTMresults()

        '  sortTMresults
        '  this function sorts the translation memory segments based on cumulative hits and date

        '  no action if fewer than 2 segments
        Dim x As Integer = 0
        Dim z As Integer = 0
        ' Only the leading run of entries at least 10 characters long is counted. The first
        ' shorter one ends the list.
        For z = 0 To 19
            If tmTUs(z).Length < 10 Then Exit For
            x = x + 1
        Next
        If x < 2 Then
            Exit Sub
        End If

        '  copy of procedure sorts array items based on counters
        '  remainder converts date into a unique number
        x = x - 1
        ReDim zh(x)

        x = 0
        '  create composite score and date code
        Dim y As Integer
        For z = 0 To 19
            If tmTUs(z).Length < 10 Then Exit For
            y = InStr(tmTUs(z), Chr(3))
            If y > 0 Then
                '  assign a number to the module that would become Y10K compliant
                '  but that will still sort correctly as a string even by then 
                '  This is done by subtracting dates from this value
                Dim db As String = Replace(Mid(tmTUs(z), y + 1, 15), "~", "")
                Dim mod_yr_string As String = Mid(tmTUs(z), 4, 3)
                Dim myYr As Integer = safeIntVal(mod_yr_string)
                ' Subtracting the three-character score from 2000 makes better matches sort first
                ' as strings, e.g. 95 gives 1905 and 100 gives 1900. Any score from 0 to 999 stays
                ' four digits, so ties fall through to the date part.
                myYr = 2000 - myYr

                Dim myDate As Double = safeIntVal(db)
                ' Date digits are subtracted from fourteen nines so newer dates give smaller keys
                ' and sort first, e.g. 20240101120000 becomes 79759898879999. Together with the
                ' four-digit score this makes the 18-character prefix stripped below.
                myDate = 99999999999999 - myDate

                zh(x) = myYr & myDate & tmTUs(z)
                x = x + 1
            End If
        Next

        '  sort the temporary array
        Array.Sort(zh)

        '  reassign the key variable in the new sort order
        '  strip off 18 characters at beginning to allow text to breathe
        For z = 0 To zh.Length - 1
            ' Mid from position 19 drops exactly the 18-character score and date key added above.
            tmTUs(z) = Mid(zh(z), 19)
        Next

    End Sub

    Public Sub showTUsinPopup(ByVal onlyMT As Boolean)

        If Not Solnorix.WebBrowserTarget.Visible Or autoMode <> 0 Then Exit Sub

        Dim TMusedTag As String = vbTab
        Dim counter As Integer = 0
        '  20101106 Deleting rows for shorter results list 
        If Solnorix.DataGridView2.Visible = False Then Solnorix.DataGridView2.Rows.Clear()

        ' The selected row is read before rows are changed and is passed to showPopup.
        dgv2RowIdx = Solnorix.getSelectedCellRowIndex(Solnorix.DataGridView2)

        If onlyMT = False Then
            For RT As Integer = 0 To 19
                If tmTUs(RT).Length < 10 Then Exit For
                ' TMusedTag starts with a tab and every entry ends with one, so each TM entry is
                ' matched whole and case-insensitively. A duplicate TM entry is skipped. MT
                ' entries are not checked.
                If InStr(1, TMusedTag, tmTUs(RT) & vbTab, vbTextCompare) = 0 Then
                    addTU2DataGridView2(tmTUs(RT), RT)
                    TMusedTag = TMusedTag & tmTUs(RT) & vbTab
                    counter = counter + 1
                End If
            Next RT
        End If

        For RT As Integer = 0 To 19
            If Len(mtTUs(RT)) > 0 Then
                addTU2DataGridView2(mtTUs(RT), RT)
                TMusedTag = TMusedTag & mtTUs(RT) & vbTab
                counter = counter + 1
            End If
        Next RT
        ' counter counts attempted adds, including ones dropped by the 10-row cap.
        If counter > 0 Then
            acListType = 1
            showPopup(dgv2RowIdx)
            If Solnorix.DataGridView2.Rows.Count > 0 Then Solnorix.DataGridView2.Rows(0).Selected = True
        End If
    End Sub

    Public Sub getWordsFromString(ByVal theString As String)

        '  going through the source segment and looking for additional terms
        '  for completion. Tags are to include for those searches.
        SimpleQuotesDashesApostrophes(theString)
        separatePtxTags(theString)
        '  need to remove PlusTools tags except accelerator keys for replacements
        If InStr(theString, lessThan) > 0 Then
            theString = removePlusToolsTags(theString, False)
        End If

        '  need to remove WFC tags other than numerical ones for replacements
        If InStr(theString, "&t") + InStr(theString, "&f") > 0 Then
            theString = removeWFCtags(theString)
        End If

        '  strip multiple spaces
        If InStr(theString, "  ") > 0 Then StripMultipleSpaces(theString)
        srcRawWords = Split(theString, " ")

        '  get gloCandidate automatically for terms with @ and urls
        '  preserve '-'
        Dim i As Integer
        For i = 0 To srcRawWords.Length - 1
            ' Words with "@" are added as glossary candidates in the word, Chr(3), word, Chr(7),
            ' word, tab, word, Chr(5), Chr(4) layout. A word that also looks like a URL is
            ' appended twice.
            If InStr(srcRawWords(i), "@") > 0 Then gloCandidates(0) &= srcRawWords(i) & Chr(3) & srcRawWords(i) _
              & Chr(7) & srcRawWords(i) & vbTab & srcRawWords(i) & Chr(5) & Chr(4)
            If InStr(1, srcRawWords(i), "http://", vbTextCompare) + InStr(1, srcRawWords(i), "https://", vbTextCompare) _
              + InStr(1, srcRawWords(i), "www.", vbTextCompare) > 0 Then gloCandidates(0) &= srcRawWords(i) & Chr(3) _
                & srcRawWords(i) & Chr(7) & srcRawWords(i) & vbTab & srcRawWords(i) & Chr(5) & Chr(4)
        Next

        '  remove non-words
        For Each myC As Char In listOfNonLetters
            If InStr(theString, myC) > 0 Then
                ' Apostrophes and hyphens survive so contractions and compounds stay whole words.
                If InStr("'-", myC) = 0 Then theString = Replace(theString, myC, "")
            End If
        Next

        '  build array with actual source words
        srcWords = Split(theString & "            ", " ")

        If zh.Length < 10 Then ReDim zh(10)
        Dim empty As Integer
        For empty = 0 To srcWords.Length - 1
            If Len(srcWords(empty)) < 1 Then Exit For
        Next

        '  clean up array for conflicts
        '  should be done elsewhere but better then than never
        For i = 0 To empty
            If InStr(srcWords(i), "'") > 0 Then
                srcWords(empty) = Mid(srcWords(i), InStr(srcWords(i), "'") + 1)
                empty = empty + 1
            End If
            If empty > srcWords.Length - 1 Then Exit For
        Next

        For empty = 0 To srcWords.Length - 1
            If srcWords(empty) Is Nothing Then srcWords(empty) = ""
        Next
    End Sub

    Public Sub resetMTparams()

        '  store and reset key central variable
        Dim holdMTchannel = mtChannel

        catListOfTMmatches = ""
        newTargetAsSeenInBrowser = ""
        targetAsSeenInBrowser = ""
        webBrowserSourceHTML = ""
        webSourceAsInBrowser = ""
        docSourceRawNoTagsNoNumbers = ""
        docSourceRawWithTags = ""
        docSourceXLIFF = ""
        docSourceNoTags = ""
        docSourceRaw = ""
        docTargetRaw = ""
        docTargetWFC = ""
        docTargetXLIFF = ""
        webBrowserTargetHTML = ""
        webBrowserTargetSegmentHTML = ""
        catListOfTMmatches = ""
        mtChannel = 0

        Do
            If Len(mtTUs(mtChannel)) > 0 Then
                mtTUs(mtChannel) = ""
            End If

            '  disassociate all MT variables that are running
            '  except failed translations that need to be resubmitted

            If isMTactive(mtChannel) Then
                '  track the real time it took to complete the translation
                MTtimer(mtChannel) = 0

                '  break the connection with the previous transaction
                exhaustMTsubmission()

                mtTUs(mtChannel) = ""
                MTstatus(mtChannel) = 0
                If MTstatus(mtChannel) <> -2 Then MTstatus(mtChannel) = 1

                '  everything pending is reset
            End If
            mtChannel = mtChannel + 1
        Loop While mtChannel < 23
        mtChannel = holdMTchannel

    End Sub


    Public Sub endTranslation()

        '  ending the translation session, returning from cell editing mode to view mode
        '  GUI reversal scripts
        '  many to be added/removed

        If autoMode = 6 Then Exit Sub

        vbBusy = False
        isGridKeyDown = False
        isGridBusy = False
        blockEvents = False

        '  just in case these bad boys have turned up anywhere
        '  these are fine and add space on either side, but that space is undesirable on
        '  export or when the segment is not being edited
        '  unpack back to the WFC tag utilized in the HTML document

        Dim currentCell As Integer
        Dim thisSeg As String
        If dictationMode Then
            Solnorix.repairHTMLsegment("")
        End If

        currentCell = fnPtr(fileChannel, 0)
        thisSeg = Solnorix.DGV.Rows(currentCell).Cells(1).Value.ToString()
        If InStr(thisSeg, textBlankLine) > 0 Then
            thisSeg = Replace(thisSeg, textBlankLine, "")
            Solnorix.DGV.Rows(currentCell).Cells(1).Value = thisSeg
        End If

        thisSeg = Solnorix.DGV.Rows(currentCell).Cells(2).Value.ToString()
        If InStr(thisSeg, textBlankLine) > 0 Then
            thisSeg = Replace(thisSeg, textBlankLine, "")
            Solnorix.DGV.Rows(currentCell).Cells(2).Value = thisSeg
        End If

        If segmentIsClosing = 0 Then segmentIsClosing = 1

        '  edit segment preempted by action governed by form
        busformReturn = MsgBoxResult.Ignore
        ' Key code 27 is Escape, which skips afterEditEntry.
        If timedKeyCode <> 27 Then afterEditEntry(True)
        If busformReturn = MsgBoxResult.Yes Then Exit Sub
        '  close out the editing process before continuing
        '  and call the form again later if the process is taken away
        '    and redone

        If qaFullIPostIt = True Then
            clearPostIt()
            closeForm(QAform)
        End If
        segmentIsClosing = 0

        '  reset MT parameters
        resetMTparams()

        suspendDisplay = False
        vbBusy = False
        isGridKeyDown = False
        isGridBusy = False
        ' Events stay blocked after the teardown, unlike the reset at the top.
        blockEvents = True

        Solnorix.makeGridView2Visible(False)
        Solnorix.selectCell(False)
        Solnorix.WebBrowserSource.Visible = False
        Solnorix.WebBrowserTarget.Visible = False
        dgvCellEditing = 0
        Solnorix.removeWebBrowserHandlers("A")
        Solnorix.myScrollCursor.Visible = True
        Solnorix.catShowHideUI()


        Solnorix.setToolStrip()
        translationInProgress = False

        If thisTMindex(1).Length > 2 Then updateTMIndex()

        updateXlfCounters(dataBlock)
        '  10072015
        timerFunctionNumber = -37
        Solnorix.Timer1.Start()
        timerIsStarted = True
        repaintProgressBar1 = True
        '  20200303
        Solnorix.addressBox.Visible = True
        Solnorix.addressBox.BringToFront()
        sourceAsSeenInBrowser = ""

        '  close popup
        '  20190208

        If catShowPreviewCompanion Then closeForm(previewCompanion)

        '  adjust form size
        '  20161221
        '  So the resize event registers and activates CAT UI
        '  because the cell space shortfall triggers it
        Solnorix.MaximumSize = New Size(12000, 8000)
        Solnorix.MinimumSize = New Size(490, 390)

        Solnorix.updateStatusBar()
    End Sub

    Public Sub waitUntilWebbrowserLoaded(ByVal thisBrowser As Windows.Forms.WebBrowser)

        Dim waitCounter As Integer = 0

        waitMilliSeconds(1, False)

        If osType > 0 Then
            waitMilliSeconds(1, False)
        End If

        Try
            ' At most two extra polls, so this returns whether or not the page has loaded. A
            ' missing Document throws and ends the wait through the Catch.
            Do While thisBrowser.Document.Body Is Nothing And waitCounter < 2
                waitMilliSeconds(1, False)
                waitCounter = waitCounter + 1
            Loop
        Catch ex As Exception
        End Try
        waitMilliSeconds(1, False)

    End Sub

    Public Sub writeIntoWebBrowser(ByVal theText As String, ByVal theBrowser As Windows.Forms.WebBrowser)

        '  20220222
        '  I wish I were smart enough to handle this, but I have no idea why identical segments written
        '  into the top editor sometimes do not register inline replacement tags, even if the characters
        '  are identical in every way, the syntax is the same.  Therefore, the automatic XLIFF mode
        '  cannot be used, but that should not be a problem either
        If autoMode <> 0 Then Exit Sub

        Dim retval As String = ""
        Dim rewriteWholePage As Boolean = True

        ' The non-breaking space is written as an entity so the HTML keeps it.
        If InStr(theText, ChrW(160)) > 0 Then theText = theText.Replace(Chr(160), "&nbsp;")

        blockEvents = True
        ' Spaces next to button tags become &nbsp; so the browser does not collapse them around
        ' inline tags.
        If InStr(1, theText, " <button", vbTextCompare) > 0 Then
            theText = Replace(theText, " <button", "&nbsp;<button", 1, -1, vbTextCompare)
        End If
        If InStr(1, theText, "</button> ", vbTextCompare) > 0 Then
            theText = Replace(theText, "</button> ", "</button>&nbsp;", 1, -1, vbTextCompare)
        End If

        Try
            With theBrowser
                If isDebugger Then .ScriptErrorsSuppressed = False
                Try
                    ' If the page already has docTable, it is updated in place. Otherwise the
                    ' whole document is rewritten.
                    If theBrowser.Document IsNot Nothing Then
                        If Not (theBrowser.Document.GetElementById("docTable") Is Nothing) Then
                            rewriteWholePage = False
                        End If
                    End If
                Catch ex As Exception
                End Try

                If rewriteWholePage = False Then
                    Try
                        '  see if changing the outer HTML responds any better
                        If InStr(theText, "docTable") > 0 Then
                            retval = grabPairedTag(theText, "<table", 1, 1, False)
                            theBrowser.Document.GetElementById("docTable").OuterHtml = retval
                        Else
                            theBrowser.Document.GetElementById("docTable").InnerHtml = theText
                        End If

                        Solnorix.myInvokeScript("getCaretXY", False, "")

                    Catch ex As Exception
                        ' Any failure of the in-place update falls back to the full rewrite.
                        rewriteWholePage = True
                    End Try
                End If
                If rewriteWholePage Then

                    ' The document is blanked and waited on before OpenNew and Write, since Write
                    ' needs a loaded Document.
                    .Navigate("about:blank")
                    waitUntilWebbrowserLoaded(theBrowser)
                    .Document.OpenNew(False)
                    .Document.Write(theText)
                    theBrowser.Visible = True
                    waitUntilWebbrowserLoaded(theBrowser)

                    ' final decision was to include isHandleTarget and to activate this only when the user has written stuff
                    ' into the target window.
                    If Not isHandleTarget Then theBrowser.BringToFront()
                End If
                blockEvents = False
                If Not isHandleTarget Then
                    isPcom = False
                    ' Handlers are only attached to the target browser.
                    If .Name = "WebBrowserTarget" Then Solnorix.createWebBrowserHandlers("T")
                End If
            End With

        Catch ex As Exception
            debugReport("Error navigating webBrowser", theBrowser.Name)
        End Try
    End Sub

    Public Function prepareTagsForMT(ByVal theSeg As String) As String

        If autoMode = -2 Then
            '  plaintext - chunking does not take advantage of this
            Dim mySeg() As String = Split(theSeg, vbCrLf)
            theSeg = ""
            strBuild3 = New System.Text.StringBuilder("")
            ' Each line is converted on its own and rejoined. The result always ends with vbCrLf,
            ' even when the input did not.
            For i As Integer = 0 To mySeg.Length - 1
                prepTagsForMT(mySeg(i))
                strBuild3.Append(mySeg(i) & vbCrLf)
            Next
            prepareTagsForMT = strBuild3.ToString
        Else
            prepTagsForMT(theSeg)
            prepareTagsForMT = theSeg
        End If
    End Function

    Public Sub prepTagsForMT(ByRef theSeg As String)

        ' may eventually wish to implement numeric connector that changes 
        ' for now, testing with string environments

        '  unique connector to string
        '  must always remain the same as playing around with it caused mt_placeHolderXLIFF error
        '  this parameter should be stored in the property file
        Dim eachTag As Integer = 1

        Dim x2 As Integer = InStr(theSeg, lessThan)
        If x2 = 0 Then Exit Sub
        Dim x3 As Integer
        '  spaceCounter added 20240828
        If InStr(mtProperties(mtChannel).mtTagPlaceHolder, "#") = 0 Then
            theSeg = removePlusToolsTags(theSeg, False)
            Exit Sub
        End If

        Dim spaceCounter As Integer
        Do
            x3 = InStr(x2, theSeg, moreThan)
            spaceCounter = 0
            ' A short tag, whose closing bracket is within three characters of the opening one,
            ' records its surrounding spaces: 1 for a space before, 2 for a space after, 3 for
            ' both.
            If x3 > x2 And x3 < x2 + 4 Then
                If x2 > 1 AndAlso Mid(theSeg, x2 - 1, 1) = " " Then spaceCounter = 1
                If x2 < theSeg.Length AndAlso Mid(theSeg, x3 + 1, 1) = " " Then
                    If spaceCounter = 1 Then
                        spaceCounter = 3
                    Else
                        spaceCounter = 2
                    End If
                End If
            End If
            If x3 > x2 Then
                Dim eachTagString As String
                ' Tag numbers are padded to two digits, so the third tag is "03". From the
                ' hundredth tag on they grow to three digits.
                eachTagString = eachTag.ToString.PadLeft(2, "0"c)

                ' The space code becomes the leading digit of the placeholder as Chr(49 +
                ' spaceCounter), i.e. "1" to "4". With a template of "#", the second tag with a
                ' space only after it becomes "302".
                eachTagString = Replace(mtProperties(mtChannel).mtTagPlaceHolder, "#", Chr(49 + spaceCounter) & eachTagString)
                ' Chr(6) brackets the placeholder so it can be turned into spaces in one pass
                ' after the loop, and the doubled spaces are then collapsed.
                theSeg = Mid(theSeg, 1, x2 - 1) & Chr(6) & eachTagString & Chr(6) & Mid(theSeg, x3 + 1)
                eachTag = eachTag + 1
            End If
            x2 = InStr(x2 + 2, theSeg, lessThan)
        Loop While x2 > 0
        theSeg = Replace(theSeg, Chr(6), " ")
        If InStr(theSeg, "  ") > 0 Then
            theSeg = Replace(theSeg, "  ", " ")
        End If
    End Sub

End Module
