' Edits one grid cell or translation unit and supports resegmenting, locating and measuring
' segments. enterCellEdit takes the CAT path when the channel's fnPtr slot 3 equals 5: it loads
' the translation UI and pre-fills the target. Otherwise it opens an overlay text box sized to the
' cell's text. reSegmentXLIFF shields everything but the source text inside comment markers, lets
' the user set breaks in a companion form, collects the segments again, splices them into
' dataBlock and renumbers the trans-unit ids. gotoSegment and selectCellBySegmentID find a segment
' by id, and the last two methods measure wrapped text in the hidden DGVshadow grid.
Imports System.Text
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub enterCellEdit()
        ' The method leaves only when all three flags are set together, because the operator is
        ' And rather than Or.
        If vbBusy And blockEvents And isPcom Then Exit Sub
        Dim pauseRequired As Integer
        Dim notifyInfo As String = ""
        If TrackBar1.Visible Then TrackBar1.Visible = False
        If autoMode <> 0 AndAlso autoMode = 6 Then Exit Sub
        If Not dgvVerifySelectedLineColumn(True) Then Exit Sub
        ' When no further unit can be fetched and the browser target is showing, the translation
        ' session is ended and fileLastTU is reset before leaving.
        If Not goGetOneTU() Then
            'no more TU
            If WebBrowserTarget.Visible Then
                catTool.endTranslation()
                fileLastTU = 0
            End If
            Exit Sub
        End If
        ' If the overlay box is already open, changed text is committed through finalizeCell and
        ' editing stops there. Unchanged text only hides the box and editing starts again. The
        ' comparison is CompareMethod.Text, so a difference in case alone counts as unchanged.
        If gridEditBox.Visible And Not WebBrowserTarget.Visible Then
            If StrComp(thisRawCellText, thisCellText, CompareMethod.Text) <> 0 Then
                finalizeCell(True)
                Exit Sub
            Else
                gridEditBox.Visible = False
            End If
        End If
        setScrollersVisible(False)
        If autoMode <> 0 AndAlso catProgress AndAlso Not ProgressBar1.Visible Then refreshTranslationProgress()
        ' In CAT mode, slot 1 is pointed at the source column and the timer is stopped.
        ' isGridKeyDown is cleared only for the centerLine call and then restored through
        ' pauseRequired.
        If fnPtr(fileChannel, 3) = 5 Then
            fnPtr(fileChannel, 1) = tuSourceIdx
            Timer1.Stop()
            timerIsStarted = False
            If isGridKeyDown Then pauseRequired = 1 Else pauseRequired = 0
            isGridKeyDown = False
            centerLine()
            isGridKeyDown = (pauseRequired = 1)
        End If
        suspendDisplay = True
        modelessFormRunning = 1
        trimWhiteSpaces(thisEntry, "", 0)
        ' These lines snapshot the line pointer and the trimmed entry before any change, so later
        ' code can compare the edited entry with its original.
        fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 1)
        thisPointerBeforeEdit = linePtr(fnPtr(fileChannel, 0), 0)
        thisEntryBeforeEdit = thisEntry
        If fnPtr(fileChannel, 3) = 5 Then
            suspendDisplay = True
            dgvCellEditing = 2
            thisEntryXlfIdx = catTool.getCatIdxMarker(thisEntry)
            docSourceXLIFF = ""
            repaintProgressBar1 = True
            tButton14.Text = "All"
            If Not WebBrowserTarget.Visible Then refreshTranslationProgress()
            ' Every DataGridView2 column from index 2 onward is hidden before the CAT UI loads.
            For cl = 2 To DataGridView2.ColumnCount - 1
                DataGridView2.Columns(cl).Visible = False
            Next
            catTool.CATLoad()
            catShowHideUI()
            setActiveControl(True)
            selectCell(False)
            blockEvents = False
            suspendDisplay = True
            isGridKeyDown = False
            vbBusy = False
            ' In manual mode the target is pre-filled only when it is empty, the guidance hint is
            ' offered once per userInformed cycle, and the first-segment button colour is reset.
            ' The timer is also started, and needsFocusToTarget makes sure the cursor lands in the
            ' target. In automatic mode the target is always pre-filled.
            If autoMode = 0 Then
                'manual translation
                If Len(targetAsSeenInBrowser) < 1 Then preFillTarget(targetAsSeenInBrowser, firstMTindex)
                Untick = True
                If Not userInformed Then informUser()
                If isFirstSegment > 0 Then
                    isFirstSegment = 0
                    tButton1.BackColor = tButton2.BackColor
                End If
                needsFocusToTarget = True   'makes sure cursor in TargetEdit, not grid
                Timer1.Start()
                timerIsStarted = True
            Else preFillTarget(targetAsSeenInBrowser, firstMTindex)
            End If
            timerFunctionNumber = 0 'is needed for translation timer
            currentFormFocus = "Solnorix"
            If autoMode = 0 Then myInvokeScript("primeUndo", False, "")
        Else
            blockEvents = True
            ' The simple-edit branch reads the raw text from the field at the column index in
            ' fnPtr slot 1. It keeps thisRawCellText as the original, and the check at the top of
            ' this method compares it with the edited thisCellText.
            thisRawCellText = tuFields(fnPtr(fileChannel, 1))
            thisCellText = thisRawCellText
            editHadUnicodeArrows = False
            ' Non-breaking spaces are turned into a visible circle glyph so the user can see them
            ' in the box.
            ReplaceIfFound(thisCellText, Chr(160), "⚬", CompareMethod.Binary)
            ' encodeUnprintables returns True when it encoded something. The help text then
            ' depends on editHadUnicodeArrows, which tells whether the text already held the arrow
            ' glyphs before encoding.
            If encodeUnprintables(thisCellText) Then
                If editHadUnicodeArrows Then
                    notifyInfo = "entities:§&&t#CR;§&&t#13;§&&t#10;§&&t#11;"
                    userEducation(1) = 0
                Else notifyInfo = "characters:§🡇§🡄§⮨"
                End If
                notifyInfo = "The following " & notifyInfo.Replace("§", "    ") & "~~encode and preserve carriage returns, and/or line feeds."
                If editHadUnicodeArrows Then notifyInfo = notifyInfo & "~~Warning! The text already contains 🡇 🡄 ⮨, but those are part of the text."
                If Not editHadUnicodeArrows Then notifyInfo = notifyInfo & " Do not delete them, unless necessary.~~Copy-paste them if you need to move them."
                showHelp(1, "Editing a cell", notifyInfo, MsgBoxStyle.OkOnly, "")
            End If
            trimWhiteSpaces(thisRawCellText, "", 0)

            'simple translation edit here
            gridEditBox.Multiline = True
            Dim gridBoxXY As Size
            ' The box width depends on the column width. Columns wider than 250 are measured at
            ' width minus 4. Columns under 200 are measured at 250, and the rest at 1.2 times
            ' their width. For example, 300 gives 296, 220 gives 264 and 150 gives 250. The
            ' measured height is asked to stay within 600.
            If DGV.Columns(fnPtr(fileChannel, 1)).Width > 250 Then
                gridBoxXY = getTestSize(thisCellText, DGV.Columns(fnPtr(fileChannel, 1)).Width - 4, 600)
            Else
                Dim boxWidth As Integer = DGV.Columns(fnPtr(fileChannel, 1)).Width
                If boxWidth < 200 Then boxWidth = 250 Else boxWidth = CInt(boxWidth * 1.2)
                gridBoxXY = getTestSize(thisCellText, boxWidth, 600)
            End If
            gridEditBox.Font = New Font(gridFontName, CSng(gridFontSize + 0.2), FontStyle.Regular)
            ' The box is never shorter than one grid row.
            If gridBoxXY.Height < dgvRowHeight Then gridBoxXY.Height = dgvRowHeight
            positionObject(gridEditBox, gridBoxXY.Width, gridBoxXY.Height) '20170309
            gridEditBox.Text = thisCellText
            modelessFormRunning = 1
            suspendDisplay = True
            gridEditBox.Visible = True
            catShowHideUI()
            gridEditBox.BackColor = gridEditBackColor
            gridEditBox.BringToFront()
            Me.ActiveControl = gridEditBox
        End If
    End Sub
    ''' <summary>
    ''' Shows onboarding hints about the target segment. The sum of the lengths of the first TM
    ''' suggestion and the first MT suggestion picks the case. A sum below 4 with the suggestion
    ''' grid hidden gives the no-suggestion hint, and a sum above 4 with the grid visible gives the
    ''' suggestion hint. A sum of exactly 4 matches neither, and then userInformed stays False.
    ''' </summary>
    Sub informUser()
        Dim message As String
        If Len(tmTUs(0)) + Len(mtTUs(firstMTindex)) < 4 And Not DataGridView2.Visible Then
            ' no suggestion
            If userEducation(14) = 0 Then
                ' A target of 0 or 1 characters gives the "Type" wording, and 2 or more characters
                ' gives the "Edit" wording.
                If Len(targetAsSeenInBrowser) > 1 Then message = "Edit the target segment"
                If Len(targetAsSeenInBrowser) < 2 Then message = "Type your translation in the target segment"
                message = message & ", then press " & altKey & "+Down."
                showHelp(14, "The target segment is ready", message, MsgBoxStyle.OkOnly, "")
            End If
            userInformed = True
        End If
        If Len(tmTUs(0)) + Len(mtTUs(firstMTindex)) > 4 And DataGridView2.Visible Then
            If userEducation(29) = 0 And Not catPrefill Then
                If DataGridView2.Rows.Count > 1 Then
                    message = "Suggestions are listed under the target segment."
                    message = message & "~~Use Up/Down to select a suggestion, then press Enter."
                Else
                    message = "There is a suggestion under the target segment."
                    message = message & "~~Press Enter to transfer it in the target segment."
                End If
                message = message & "~~At any time, take the cursor back to the beginning of the segment to show the suggestion list again."
                message = message & "~~MT suggestions begin with two letters: GT for Google Translate, MS for Microsoft Translator, etc."
                message = message & "~~TM suggestions begin with their match score, from 50 to 100."
                showHelp(31, "TM or MT suggestions are available", message, MsgBoxStyle.OkOnly, "")
            End If
            userInformed = True
        End If
    End Sub
    Sub reSegmentXLIFF()
        ' resegment the paragraph including entities
        Dim breakPtr, segLength As Integer
        Dim entBuffer As String
        Dim s As String = ""
        Dim data As String = ""
        Dim ptrAtSegment As Integer = 0
        Dim breaks As Boolean
        Dim paragraph As Boolean
        Dim listOflistOfSegmentBreaks As String
        Dim thisMotherXLIFFsegment As String = ""
        Dim numSegs As Integer
        Dim cacheReturn As Integer = 0
        ' An index marker matching a digit followed by a hyphen means the associated document is
        ' missing. The method leaves before pushFileVariables, so no pop is needed here.
        If thisEntryXlfIdx Like "*[1-9]-*" Then
            ' missing doc
            WfMessageBox("The document associated with the XLIFF file cannot be found!", MsgBoxStyle.OkOnly, "Operation cannot be completed")
            Exit Sub
        End If
        ' File variables pushed here are popped on every exit below.
        pushFileVariables(5, False)
        If WebBrowserTarget.Visible Then catTool.endTranslation()
        ' Targets are removed from a copy of the current paragraph, which is kept as
        ' thisMotherXLIFFsegment. That copy is later looked up in dataBlock and replaced. An empty
        ' result restores the file variables and redisplays the page.
        thisMotherXLIFFsegment = getCurrentParagraph(1, -1)
        docSourceRawNoTags = thisMotherXLIFFsegment
        removeSourcesOrTargetsFromXLF(docSourceRawNoTags, "<target")
        If Len(docSourceRawNoTags) < 1 Then
            popFileVariables(5, False)
            displayEditorPage(True, False)
            Exit Sub
        End If
        Timer1.Stop()
        timerIsStarted = False

        ' set almost all tags aside so they can be preserved during segmentation
        breakPtr = InStr(docSourceRawNoTags, "<!--")
        If breakPtr > 0 Then
            segLength = InStr(breakPtr, docSourceRawNoTags, "-->")
            Do While breakPtr > 0 And segLength > breakPtr + 4
                s = Mid(docSourceRawNoTags, breakPtr + 3, segLength - breakPtr - 2)
                s = Replace(s, "<", ChrW(1))
                s = Replace(s, ">", ChrW(2))
                Mid(docSourceRawNoTags, breakPtr + 3, segLength - breakPtr - 2) = s
                breakPtr = InStr(breakPtr + 3, docSourceRawNoTags, "<!--")
                If breakPtr > 0 Then segLength = InStr(breakPtr, docSourceRawNoTags, "-->") Else segLength = 0
            Loop
        End If
        ' Existing comment markers are renamed to placeholders and restored later. This frees
        ' "<!--" and "-->" to act as set-aside wrappers in the steps that follow.
        docSourceRawNoTags = Replace(docSourceRawNoTags, "<!--", "zzapQyy--")
        docSourceRawNoTags = Replace(docSourceRawNoTags, "-->", "--yyQpazz")
        ' The whole paragraph is wrapped in one comment, and a {pAr} break marker is placed before
        ' each </source>.
        docSourceRawNoTags = "<!--" & Replace(docSourceRawNoTags, "</source>", "{pAr}</source>") & "-->"
        ptrAtSegment = 1
        ' After each <source...> opening tag a "-->" is inserted, so only source text stays
        ' outside the wrapper. segLength receives the tag's start position, and the search resumes
        ' just past the insertion.
        s = grabTag(docSourceRawNoTags, "<source", segLength, ptrAtSegment, CompareMethod.Binary)
        Do While s.Length > 2
            ' we want everything to be set aside except this one matter
            docSourceRawNoTags = Mid(docSourceRawNoTags, 1, segLength + s.Length - 1) & "-->" & Mid(docSourceRawNoTags, segLength + s.Length)
            ptrAtSegment = segLength + 4
            s = grabTag(docSourceRawNoTags, "<source", segLength, ptrAtSegment, CompareMethod.Binary)
        Loop
        ' Each comma-separated from:to pair reopens the wrapper before every </source> and
        ' collapses the doubled markers the insertions created.
        ListReplace(docSourceRawNoTags, "</source>:<!--</source>,<!--<!--<!--:<!--,<!--<!--:<!--,-->-->-->:-->,-->-->:-->", CompareMethod.Binary)

        busFormDialogName = "reSegment"
        docSourceRawNoTags = tagXLIFFSegment_To_Display(docSourceRawNoTags, 0, 1, False)
        docSourceRawNoTags = tagXLIFFSegment_To_HTML(docSourceRawNoTags, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)
        blockEvents = False ' 20114/02/25
        Timer1.Stop()
        timerIsStarted = False
        If tmCompanion.IsHandleCreated Then closeForm(tmCompanion)
        ' The companion form returns the user's resegmented text in docSourceRawNoTags. The
        ' sentinel "canCelled" means the user cancelled, so state is restored and nothing changes.
        catTool.openCompanion(tmCompanion, "reSegment")
        If docSourceRawNoTags = "canCelled" Then
            docSourceRawNoTags = ""
            blockEvents = False
            popFileVariables(5, False)
            displayEditorPage(True, False)
            blockEvents = False
            Exit Sub
        End If
        ' The segmentation settings are saved, then forced to soft breaks, no paragraph breaks and
        ' the user break list for singleParagraphs. They are restored once the segments have been
        ' collected.
        breaks = segmentAtSoftBreaks
        segmentAtSoftBreaks = True
        paragraph = segmentAtParagraphs
        segmentAtParagraphs = False
        listOflistOfSegmentBreaks = ListOfSegmentBreaks
        ListOfSegmentBreaks = userSegmentBreak
        catTool.singleParagraphs(docSourceRawNoTags, True, False)

        ReplaceIfFound(docSourceRawNoTags, "&nbsp;", " ", CompareMethod.Text)
        trimWhiteSpaces(docSourceRawNoTags, "", 0)
        ' Leading <P> tags are stripped, and trailing </P> tags are removed only while one sits at
        ' the very end of the text.
        Do While InStr(1, docSourceRawNoTags, "<P>", CompareMethod.Text) = 1 And docSourceRawNoTags.Length > 4
            docSourceRawNoTags = Mid(docSourceRawNoTags, 4)
        Loop
        breakPtr = InStrRev(docSourceRawNoTags, "</P>", -1, CompareMethod.Text)
        Do While breakPtr > 0 And docSourceRawNoTags.Length > 4
            If breakPtr <= docSourceRawNoTags.Length - 4 Then Exit Do
            docSourceRawNoTags = Mid(docSourceRawNoTags, 1, breakPtr - 1)
            breakPtr = InStrRev(docSourceRawNoTags, "</P>", -1, CompareMethod.Text)
        Loop
        ' HTML paragraph and line breaks are normalised to one {pAr} each, and every {pAr} then
        ' becomes userSegmentBreak. A trailing break is kept before each </source>.
        ListReplace(docSourceRawNoTags, "<!--:,-->:,<br>:<p>,<br/>:<p>,</p>:<p>,<p><p>:<p>,<p>:{pAr}," & "{pAr}{pAr}:{pAr}," & "{pAr}</source>:</source>,<source>{pAr}:<source>", CompareMethod.Text)
        docSourceRawNoTags = Replace(docSourceRawNoTags, "</source>", "{pAr}</source>")
        docSourceRawNoTags = Replace(docSourceRawNoTags, "{pAr}{pAr}", "{pAr}")
        docSourceRawNoTags = Replace(docSourceRawNoTags, "{pAr}", userSegmentBreak)   '20131212

        docSourceRawNoTags = untagHTMLtoXLIFF(docSourceRawNoTags, 0)

        docSourceRawNoTags = untagXLIFF_to_XML(docSourceRawNoTags, False)
        ' The wrapper markers are dropped and the original comments and their angle brackets are
        ' restored, undoing the shielding done earlier.
        ListReplace(docSourceRawNoTags, "<!--:,-->:,", CompareMethod.Binary) ' the set-aside parts come back from their tags
        docSourceRawNoTags = Replace(docSourceRawNoTags, "zzapQyy--", "<!--")
        docSourceRawNoTags = Replace(docSourceRawNoTags, "--yyQpazz", "-->")
        If InStr(docSourceRawNoTags, ChrW(1)) > 0 Then
            docSourceRawNoTags = Replace(docSourceRawNoTags, ChrW(1), "<")
            docSourceRawNoTags = Replace(docSourceRawNoTags, ChrW(2), ">")
        End If
        XLIFF_to_XML(docSourceRawNoTags)
        ' strBuild0 collects the output of loopToCollectAllSegments. Minimal setup, MT and
        ' one-by-one MT are switched off for the collection and restored afterwards through
        ' integer copies.
        strBuild0 = New StringBuilder("")
        Dim setup As Integer
        Dim mtState As Integer
        Dim mtr As Integer
        If catMinimalSetup Then setup = 1 Else setup = 0
        catMinimalSetup = False
        If mtIsActive Then mtState = 1 Else mtState = 0
        mtIsActive = False
        If catMTOneByOne Then mtr = 1 Else mtr = 0
        catMTOneByOne = False
        loopToCollectAllSegments(docSourceRawNoTags, 1)
        data = strBuild0.ToString
        catMinimalSetup = setup = 1
        mtIsActive = mtState = 1
        catMTOneByOne = mtr = 1
        segmentAtSoftBreaks = breaks
        segmentAtParagraphs = paragraph
        ListOfSegmentBreaks = listOflistOfSegmentBreaks
        numSegs = 1
        ' The new segmentation is spliced in only if the original paragraph text still appears in
        ' dataBlock. data is trimmed to run from the first <w:p to the end of the last </w:p>,
        ' since position plus 5 is the closing ">".
        If InStr(dataBlock, thisMotherXLIFFsegment) > 0 Then
            segLength = instrTag(1, data, "<w:p", CompareMethod.Text, False)
            If segLength > 1 Then data = Mid(data, segLength)
            segLength = InStrRev(data, "</w:p>")
            If segLength > 1 Then data = Mid(data, 1, segLength + 5)
            data = Replace(data, userSegmentBreak, "")
            dataBlock = Replace(dataBlock, thisMotherXLIFFsegment, data)  'rebuild dataBlock with new segmentation
            ' These replacements collapse the doubled wrapper markers left by the splice.
            ReplaceIfFound(dataBlock, "<!--WFX<!--WFX", "<!--WFX", CompareMethod.Binary)
            ReplaceIfFound(dataBlock, "XFW-->XFW-->", "XFW-->", CompareMethod.Binary)
            ' Trans-unit ids are renumbered from 1 in document order, so ids 1, 2 and 5 become 1,
            ' 2 and 3. The loop stops at the first trans-unit whose quoted id cannot be read.
            breakPtr = InStr(dataBlock, "<trans-unit") ' doesn't use instrTag! 
            Do While breakPtr > 0
                segLength = InStr(breakPtr, dataBlock, " id=""")
                If segLength > 0 Then cacheReturn = InStr(segLength + 5, dataBlock, """") Else cacheReturn = 0
                If cacheReturn > segLength + 4 Then
                    entBuffer = Mid(dataBlock, segLength + 5, cacheReturn - segLength - 5)
                    If entBuffer <> CStr(numSegs) Then
                        'change segment id to maintain consistency
                        dataBlock = Mid(dataBlock, 1, segLength + 4) & CStr(numSegs) & Mid(dataBlock, cacheReturn)
                    End If
                    numSegs = numSegs + 1
                    breakPtr = InStr(breakPtr + 10, dataBlock, "<trans-unit")
                Else : Exit Do
                End If
            Loop
            singleBlock = dataBlock     'allow for child research in parent file
            catBlockIsDirty = 99
            saveBlockIfneeded(False)
        Else : WfMessageBox("Re-segmenting failed", MsgBoxStyle.OkOnly, "Debugging")
        End If
        busFormDialogName = ""
        blockEvents = False ' 20114/02/25
        ' This pop matches the earlier pushFileVariables on the success path.
        popFileVariables(5, False)
        displayEditorPage(True, False)
    End Sub
    ''' <summary>
    ''' Edits the whole entry in the bus form, sized to at most 80% of the grid width and maximum
    ''' height. Cancel only clears suspendDisplay. Otherwise the edited text replaces thisEntry and
    ''' goes through afterEditEntry.
    ''' </summary>
    Sub editCellFreehand()
        If Not dgvVerifySelectedLineColumn(True) Then Exit Sub
        If Not goGetOneTU() Then
            ' no more TU - this is handled in goGetOneTU
            Exit Sub
        End If
        thisPointerBeforeEdit = linePtr(fnPtr(fileChannel, 0), 0)
        trimWhiteSpaces(thisEntry, "", 0)
        thisEntryBeforeEdit = thisEntry
        boxXY = getTestSize(thisEntry, DGV.Width * 0.8, gridMaxHeight * 0.8)
        suspendDisplay = True
        editFreehand = thisEntry
        showBusForm("http")
        If busformReturn = MsgBoxResult.Cancel Then
            suspendDisplay = False
            Exit Sub
        End If
        thisEntry = editFreehand
        afterEditEntry(False)
        displayEditorPage(True, False)
    End Sub
    ''' <summary>
    ''' Scans dataBlock's trans-units for the given id. Only the three characters after ' id="' are
    ''' read, so the id "1234" is compared as "123". When no unit matches, the method ends without
    ''' doing anything.
    ''' </summary>
    Sub gotoSegment(ByVal segID As Integer)
        Dim oneTUseg As Integer
        Dim numPtr As Integer = 1
        Dim idPtr As Integer
        Dim s As String
        Do
            oneTUseg = instrTag(numPtr, dataBlock, "<trans-unit", CompareMethod.Text, False)
            If oneTUseg = 0 Then Exit Do
            idPtr = InStr(oneTUseg, dataBlock, " id=")
            If idPtr > 0 Then
                s = Mid(dataBlock, idPtr + 5, 3)
                If safeIntVal(s) = segID Then
                    ' now, go to this line
                    fnPtr(fileChannel, 9) = oneTUseg
                    ' The page start is set 100 characters before the unit and then moved back
                    ' four more lines, so the target row appears below some context.
                    fnPtr(fileChannel, 2) = oneTUseg - 100
                    moveBackInFileNbrOfLines(4)
                    fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
                    displayEditorPage(False, True)
                    selectCellBySegmentID(segID)
                    BringToFront()
                    Exit Sub
                End If
            End If
            ' Skipping four characters past the tag start prevents the same trans-unit from being
            ' found again.
            numPtr = oneTUseg + 4
        Loop
    End Sub
    ''' <summary>
    ''' Selects the first grid row whose column 0 text equals the id. If no row matches, the pointer
    ''' and the selection are left unchanged.
    ''' </summary>
    Public Sub selectCellBySegmentID(ByVal segID As Integer)
        For idx As Integer = 0 To dgvRowCount - 1
            If DGV.Rows(idx).Cells(0).Value.ToString = CStr(segID) Then
                fnPtr(fileChannel, 0) = idx
                selectCell(False)
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Measures the row height the text needs at WebBrowserTarget's width. DGVshadow must already
    ''' have a row, and it is shown briefly so the autosized height can be read.
    ''' </summary>
    Function verticalSizeOfCell(ByVal theText As String) As Integer
        Dim yPos As Integer = 100
        With DGVshadow
            .Rows(0).Cells(0).Value = theText
            .Columns(0).Width = WebBrowserTarget.Width
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .AutoResizeRows()
            .Visible = True
            yPos = .Rows(0).Height
            .Visible = False
        End With
        Return yPos
    End Function

    ''' <summary>
    ''' Splits the cell text into visual lines. It grows a prefix word by word, or by 40 characters
    ''' for CJK text, and records a line break whenever the shadow row's height changes. At most 10
    ''' breaks are recorded. After the loop the remaining text becomes the last line, and two empty
    ''' entries follow it.
    ''' </summary>
    Sub createArrayOfLines(ByVal thisCellT As String, ByVal whichColumn As Integer, isCJK As Boolean)
        Dim numLines, startHere, upTo, lineCount As Integer
        lineCount = 0
        startHere = 1
        With DGVshadow
            .Visible = True
            .SendToBack()
            ' An empty shadow grid gets one row of four empty cells, from splitting "|||".
            If .Rows.Count < 1 Then
                .Rows.Add(Split("|||", "|"))
                .RowsDefaultCellStyle.Font = gridFont
            End If
            .Width = DGV.Columns(whichColumn).Width + 4
            .Columns(0).Width = DGV.Columns(whichColumn).Width
            .Rows(0).Cells(0).Value = ""
            Dim origHeight As Integer
            startHere = 1
            upTo = 1
            numLines = 1
            Do
                If isCJK Then
                    upTo = numLines + 40
                Else
                    upTo = InStr(numLines, thisCellT, " ")
                    If upTo = 0 Then upTo = Len(thisCellT)
                End If
                origHeight = .Rows(0).Height
                .Rows(0).Cells(0).Value = Mid(thisCellT, 1, upTo)
                .AutoResizeRows()
                ' For example, with "aa bb cc" wrapping when "cc" is added, numLines is 7 and
                ' startHere is 1. The stored line is the 5 characters "aa bb", with the trailing
                ' space dropped, and the last line becomes "cc".
                If Not origHeight = .Rows(0).Height And numLines > 1 Then
                    If numLines - startHere > 1 Then
                        gridCellLines(lineCount, 0) = Mid(thisCellT, startHere, numLines - startHere - 1)
                        gridCellLines(lineCount, 1) = gridCellLines(lineCount, 0)
                    End If
                    startHere = numLines
                    lineCount = lineCount + 1
                    If lineCount > 9 Then Exit Do
                End If
                If upTo >= Len(thisCellT) Then Exit Do
                numLines = upTo + 1
            Loop
            .Visible = False
        End With
        gridCellLines(lineCount, 0) = Mid(thisCellT, startHere, upTo)
        If gridCellLines(lineCount, 0) Is Nothing Then gridCellLines(lineCount, 0) = ""
        gridCellLines(lineCount, 1) = gridCellLines(lineCount, 0)
        If gridCellLines(lineCount, 1) Is Nothing Then gridCellLines(lineCount, 1) = ""
        gridCellLines(lineCount + 1, 0) = ""
        gridCellLines(lineCount + 1, 1) = ""
        gridCellLines(lineCount + 2, 0) = ""
        gridCellLines(lineCount + 2, 1) = ""
    End Sub
End Class
