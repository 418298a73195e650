Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Threading
Imports System.Diagnostics

Partial Public Module catTool

    Sub openTranslationUnit() 'oldNextSegment

        Dim ctrIdx = 0

        dgv2ColIdx = 1
        prevWebCursor.X = 0
        prevWebCursor.Y = 0
        If tmpCatPrefill Then
            catPrefill = True
            tmpCatPrefill = False
        End If
        manualMTquery = False
        catWasPrefilled = False
        ' 50 means no MT channel has given a match yet; leverageUnit replaces it with the first
        ' channel whose aligned cache yields text.
        firstMTindex = 50
        tmTUs(50) = ""
        catListOfTMmatches = ""
        catListOfTargets = Chr(5)
        catFoundTUs = 0
        acDoubleHeight = 0 'need this for the positioning of dgv0, I hope, ment to be in case table is taken up by unthorough display of MT results
        catTopRatedTU = 0
        previewHTML = ""
        previewOldTarget = ""
        previewHasSource = False
        previewTmpHide = False 'should always be set back to false when a new segment is opened
        catTopOfAC = 0 'needed to prefill given other MT than first active one
        mtProperties(22).mtUrl = ""
        mtProperties(22).mtHeader = ""
        mtProperties(22).mtPost = ""

        ctrIdx = 0
        ' The -1 flag records that earlier QA results existed before ReDim wipes them, so the
        ' post-it is cleared only in that case.
        If QAreturns IsNot Nothing AndAlso QAreturns.Length > 1 Then ctrIdx = -1
        ReDim QAreturns(5000)
        QAreturns(0) = ""
        QAreturns(1) = ""
        If ctrIdx = -1 And qaFullPopupWarnings Then clearPostIt()
        qaTimerInSeconds = DateTime.Now.TimeOfDay.TotalSeconds
        ' No real target will equal this value, so the first QA comparison for this segment never
        ' counts as unchanged.
        oldQAtarget = "*!%:?"

        catModels = 0 'default to automatic model selection

        preFetchSource = ""
        If fileName(mtFnnb, 0).Length > 0 And flObject(mtFnnb).bStatus < 1 Then
            ' openBinaryFile works on the global fileChannel, so it is pointed at mtFnnb for the
            ' call and restored afterwards.
            ctrIdx = fileChannel
            fileChannel = mtFnnb
            openBinaryFile(True)  'this means a new TM was opened after loading original from disk, blow out all the old index and cache
            fileChannel = ctrIdx
        End If

        mtSourcePreppedForMT = ""
        sourceAsSeenInBrowser = ""
        If autoMode = 0 Then sourceChunkToMT = ""

        mtChannel = 0 'always begin with decent translation (formatting and tags) from first MT, or from constrained by TM
        oMtChannel = 0 'always begin with decent translation (formatting and tags) from first MT, or from constrained by TM
        resetTwoDimStringArray(tagList, 0)
        resetTwoDimStringArray(tagList, 100)
        resetTwoDimStringArray(regularTags, 0)
        resetStringArray(tmTUs, -1, False) 'this is causing some visible slowdown
        resetStringArray(mtTUs, -1, False)

        tmTUs(21) = ""
        mtTUs(21) = ""
        tmTUs(22) = ""
        mtTUs(22) = ""

        If autoMode = 2 Then
            goGetOneTU()
            ' In autoMode 2, a segment that already has a target is skipped before any display,
            ' glossary or leverage work.
            If tuFields(tuTargetIdx).Trim(allWhite).Length > 0 Then Exit Sub
        End If
        ' Stays True until leverageUnit has shown the matches and sets it back to False.
        blockEvents = True 'I don't like this at all. But it may keep the tagging event from firing with a null segment.

        docSourceXLIFF = tuFields(tuSourceIdx).Trim(allWhite)
        docTargetXLIFF = tuFields(tuTargetIdx).Trim(allWhite)
        webBrowserSourceHTML = ""
        deletedTarget = ""
        deletedCopyTarget = ""

        sourceAsSeenInBrowser = tagXLIFFSegment_To_Display(docSourceXLIFF, 0, 1, False) 'converts "\x1\" into "&t\" so displayed can be easily manipulated
        srcHasTags = (InStr(sourceAsSeenInBrowser, lessThan) > 0)
        gloCandidates(0) = Chr(4)
        gloCandidates(1) = Chr(4)
        qagloCandidates = ""

        sourceInBrowserHighlighted = ""
        resetStringArray(foundEntries, -1, False)

        If autoMode = 0 Then getWordsFromString(sourceAsSeenInBrowser)
        'get plausible terms in source and highlight them in sourceAsSeenInBrowser
        getAndHighlightSourceTerminology() 'this is causing some visible slowdown

        targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docTargetXLIFF, 100, 1, False) 'converts "\t\" into "&t\;" so WordHTML2XLIFF can find tag positions in convert target XLIFF to HTML
        oldTargetAsSeenInBrowser = targetAsSeenInBrowser 'keep old target because we know is part of >>target<< text, and forgetTag() menu needs to operate on old text
        docTargetWFC = convertXLIFFtagsToWFC(targetAsSeenInBrowser)
        docTargetRaw = docTargetWFC
        stripDownSegmentNoTagsNoNumbers(docTargetRaw, False, 2) ' removes target tags, and converts tags that span segments
        ' Read before the target browser is rewritten further down.
        originalWebTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)

        docSourceRaw = removePlusToolsTags(sourceAsSeenInBrowser, False)
        docSourceWFCTags = convertXLIFFtagsToWFC(sourceAsSeenInBrowser)
        docSourceRawWithTags = docSourceWFCTags
        stripDownSegmentNoTagsNoNumbers(docSourceRawWithTags, True, 0) 'removes tags, but leaves numbers... will remove smart tags, but leave calendar tags
        If srcHasTags Then
            docSourceRawNoTags = removePlusToolsTags(docSourceRawWithTags, True)
        Else
            docSourceRawNoTags = docSourceRawWithTags
        End If
        If (InStr(docSourceRawNoTags, "&t") + InStr(docSourceRawNoTags, "&f")) > 0 Then docSourceRawNoTags = removeWFCTags(docSourceRawNoTags)
        'get numbers, etc from source, after cleanup of terminology terms
        getSourcePlaceables(docSourceRawNoTags)

        'paint source placeables, terminologies, etc. in sourceAsSeenInBrowser this is where placeables are marked with hColor1 for later identification by tagger
        webBrowserSourceHTML = tagXLIFFSegment_To_HTML(sourceInBrowserHighlighted, 0, editorHTMLforecolor, webSourceBackHTMLColor, True) ' converts "\x\" into standard tags, then the result of that into HTML
        writeIntoWebBrowser(webBrowserSourceHTML, Solnorix.WebBrowserSource)
        originalSourceRepairSegment = getBrowserSegmentInnerHTML(Solnorix.WebBrowserSource)

        whichBrowser = "Source"
        Solnorix.myInvokeScript("collapseSrc", False, "") 'restore the default to not showing side by side source and target text in HTML browsers
        whichBrowser = "Target"

        tmWasQueried = False
        ' Must run before the next line, which reads the best match it leaves in tmTUs(0).
        leverageUnit() '"Leverage" means get all the leverage from TMs and MT, in background

        thisCurrentPasteTU = tmTUs(0)  '&tA" will need replacement, while "&tB;" will be left in text
        If Len(thisCurrentPasteTU) < 1 And Len(mtTUs(firstMTindex)) > 0 Then thisCurrentPasteTU = mtTUs(firstMTindex)

        If (catMinimalSetup = False And userUsesTM = True) Or (catMinimalSetup = True And catMinimalUsesTM = True) Then 'changing net yellow (webTargetBackHTMLcolor) into red (from ontop of website)
            setSegmentColor(thisCurrentPasteTU)
        Else
            webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
            webEditorTargetBackColor = editorTarget0ColorBack
        End If
        If Solnorix.WebBrowserTarget.Visible Then
            targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docTargetXLIFF, 100, 1, False)

            webBrowserTargetHTML = tagXLIFFSegment_To_HTML(targetAsSeenInBrowser, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False) 'converts "\t\" into standard tags, and the result of that into HTML
            writeIntoWebBrowser(webBrowserTargetHTML, Solnorix.WebBrowserTarget)
            webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
        End If
        ' Display is released only while the toolbar and companion windows are set up.
        suspendDisplay = False
        If autoMode = 0 And showModels = 0 Then
            ctrIdx = 0
            For j As Integer = 0 To 19
                If isMTactive(j) Then
                    ' autoMode is borrowed here as a scratch position and is set back to 0 after
                    ' the loop, before the companion check reads it.
                    autoMode = InStr(mtProperties(j).mtDef, "[id=")
                    If InStr("12345", Mid(mtProperties(j).mtDef, autoMode + 5, 1)) > 0 Then ctrIdx += 1
                End If
            Next
            autoMode = 0
            ' Fewer than two active channels with a model digit 1 to 5 hide the model buttons.
            ' Once showModels is no longer 0, this count does not run again.
            If ctrIdx < 2 Then
                showModels = 2
                Solnorix.tButton9.Visible = 0
                Solnorix.tButton10.Visible = 0
                Solnorix.tButton11.Visible = 0
                Solnorix.tButton12.Visible = 0
                Solnorix.tButton13.Visible = 0
            Else
                showModels = 1
            End If

        End If
        Solnorix.setToolStrip()
        If autoMode = 0 Then
            If catShowTMcompanion Then openCompanion(tmCompanion, "tmCompanion")
            If catShowGlossaryCompanion Then openCompanion(gloCompanion, "gloCompanion")
            If catShowPreviewCompanion Then XLIFF2HTML()
        End If
        suspendDisplay = True 'pause output to cat user interface until caller of this method is ready to release flowchart ("noDisplayAfterThis")
    End Sub

    Sub openCompanion(ByVal companionForm As Form, ByVal dialogName As String) 'this routine is an ordeal all by itself, given all the different attribuets of the window!
        ' TM and glossary companions are not opened over a maximized main window.
        If (InStr(",tmCompanion,gloCompanion,", dialogName, vbTextCompare) > 0 And Solnorix.WindowState = FormWindowState.Maximized) Then Exit Sub
        busFormDialogName = dialogName
        Try
            ' Only a form without a handle is shown; an open one just gets the layout toggle
            ' below. Errors while showing are swallowed.
            If companionForm.IsHandleCreated = False Then
                'I really need to find a better way to attach the reSegment dialog to the Solnorix form, now it lands on the 2nd monitor
                If Len(busFormDialogName) > 2 And (InStr("reSegment,testMT,", busFormDialogName) > 0) Then
                    ' ShowDialog is modal, so this does not return until the dialog closes. The
                    ' name match here is case-sensitive.
                    companionForm.ShowDialog()
                    companionForm.BringToFront()
                    Exit Sub
                End If
                companionForm.Show()
                companionForm.BringToFront()
            End If

        Catch ex As Exception

        End Try
        If companionForm.BackgroundImageLayout = ImageLayout.Center Then 'but it is just a refresh, it doesn't close the form
            companionForm.BackgroundImageLayout = ImageLayout.None
        Else
            companionForm.BackgroundImageLayout = ImageLayout.Center
        End If
        needsFocusToTarget = True
    End Sub

    'This routine gathers up the terms found in sourceAsSeenInBrowser and appends them to the translation units, as well as highlights them so they can be identified and handled as repetitive processing in regular pasting in catTool
    Sub getAndHighlightSourceTerminology()
        Dim c As Integer
        Dim j = 0
        If autoMode = 0 And (Len(CatGloIndex(0)) > 4 Or Len(CatGloIndex(1)) > 4) Then
            sourceInBrowserHighlighted = sourceAsSeenInBrowser
            Dim i = 0
            whichGlo = 0
            ' Glossary 0 runs first, then glossary 1. The minimal setup only ever uses glossary 0;
            ' otherwise an unused glossary 0 is skipped by starting at 1.
            Do
                If catMinimalSetup Then
                    If Not catMinimalUsesGlo And (whichGlo = 0) Then Exit Do
                    If whichGlo = 1 Then Exit Do
                Else
                    If Not userUsesGlo1 And (whichGlo = 0) Then whichGlo = 1
                    If Not userUsesGlo2 And (whichGlo = 1) Then Exit Do
                End If
                For c = 0 To srcWords.Length - 1
                    If srcWords(c).Length > 0 Then findWordInGlossary(c) 'I'm betting that the call to findWordInGlossary is what is slowing down the display of the TU
                Next
                ' Doubled Chr(5) separators are collapsed before the split so empty entries are
                ' not handed on.
                ReplaceIfFound(gloCandidates(whichGlo), Chr(5) & Chr(5), Chr(5), vbBinaryCompare)
                ' Fewer than five characters means nothing usable was found in this glossary.
                If Len(gloCandidates(whichGlo)) > 4 Then
                    zh = Split(gloCandidates(whichGlo), Chr(5), -1)
                    c = 0
                    addTermsToSourceAndHighlight(j, i)
                    If j > 0 Then 'only change colors of source terminology if I found terminology for this segment
                        ' The {hColor0} and {hColor1} placeholders become inline style text with
                        ' the glossary background and the editor text color.
                        ReplaceIfFound(sourceInBrowserHighlighted, "{hColor0}", webSourceTerminology1 & "; color:" & editorHTMLforecolor, vbBinaryCompare)
                        ReplaceIfFound(sourceInBrowserHighlighted, "{hColor1}", webSourceTerminology2 & "; color:" & editorHTMLforecolor, vbBinaryCompare)
                    End If
                End If
                whichGlo += 1
            Loop Until whichGlo > 1
            ' whichGlo is a global and is reset here for later readers.
            whichGlo = 0
        Else
            sourceInBrowserHighlighted = sourceAsSeenInBrowser
        End If

    End Sub

    Sub exhaustMTsubmission()
        'this is an entry point for manual requests for MT, so it needs to find an inactive channel to send new data to MT engine
        Dim ctrIdx As Integer = 0
        Dim ctrBase = mtChannel
        ' Statuses 2 and 4 mark an unfinished reply. The timer is zeroed and the status rechecked
        ' for at most two 1 ms waits; the old client is dropped either way.
        If (MTstatus(mtChannel) = 2) Or (MTstatus(mtChannel) = 4) Then 'incomplete response from MT engine
            Do
                MTtimer(mtChannel) = 0 'get out of waiting for result from another, perhaps unresponsive, MT engine
                waitMilliSeconds(1, True)
                If (MTstatus(mtChannel) <> 2) And (MTstatus(mtChannel) <> 4) Then Exit Do 'get on with business
                ctrIdx = ctrIdx + 1
            Loop Until ctrIdx > 1
        End If
        flObject(mtChannel).bHttpClient = Nothing
        MTstatus(mtChannel) = 1 'get on with business after releasing old call and starting an new call
        mtChannel = ctrBase ' restore auto increment channel for next segment
    End Sub

    Sub leverageUnit()
        Dim ctrBase = mtChannel
        Dim ctrExh As Integer = 0
        Dim ctrIdx = 0
        cacheTUs = ControlChars.Tab
        ' Each usable channel gets its slots emptied and its status reset. Status 4 becomes 2 only
        ' with automatic model selection (catModels = 0).
        Do While nextUsableMT(ctrIdx)
            mtChannel = ctrIdx
            If autoMode = 3 Then Exit Do 'don't MT until after OK is clicked in TMX resegmentation
            MTtimer(mtChannel) = 0
            If mtProperties(mtChannel).mtVisibleName Is Nothing Then mtProperties(mtChannel).mtVisibleName = ""
            If Len(mtProperties(mtChannel).mtVisibleName) < 1 Then getMTparameters()
            If MTstatus(mtChannel) = 4 And catModels = 0 Then  ' if there was no completion on this MT thread previously, reinitiate
                MTstatus(mtChannel) = 2
                ctrExh = 1
            Else
                MTstatus(mtChannel) = 1
            End If
            If mtTUs(mtChannel).Length > 0 Then mtTUs(mtChannel) = ""
            If tmTUs(mtChannel).Length > 0 Then tmTUs(mtChannel) = ""
            ctrIdx = ctrIdx + 1
        Loop

        mtSourcePreppedForMT = ""
        If thisTMindex(1) Is Nothing Then openTMloadIndex() 'this is needed to load the indexes to memory
        If (catMinimalSetup = False And userUsesTM = True) Or (catMinimalSetup = True And catMinimalUsesTM = True) Then
            ' A non-empty mtTUs(22) skips both the local and the remote TM query for this segment.
            If sourceAsSeenInBrowser.Length > 0 And Len(mtTUs(22)) = 0 Then
                ' getTMmatches uses the global fileChannel, so it is swapped to mtFnnb here and
                ' restored at the end of this block.
                ctrExh = fileChannel
                fileChannel = mtFnnb  'the checks for proper TM conducted above
                resetStringArray(tmTUs, -1, False) 'the first TU may not necessarily be empty, it can be exact MT, or TM hit, in next line we make sure the originating segment's TU is also empty
                tmWasQueried = True
                'get the trace of the first TU for this segment to seed the search for the next TUs in openTMstartQA()
                ctrIdx = InStr(sourceAsSeenInBrowser, lessThan)
                If ctrIdx = 0 Then
                    ctrIdx = InStr(tmTUs(0), "&tA;")
                End If
                scanTMcache = Space(10000)
                scanTMidx = 2
                getTMmatches(False)
                ctrIdx = Val(Mid(tmTUs(0), 4, 3))
                fileChannel = ctrExh
            End If
        End If

        If (catMinimalSetup = False And catRemoteTMactive = True) Then
            If sourceAsSeenInBrowser.Length > 0 And Len(mtTUs(22)) = 0 Then 'note that fileChannel is not in play here - there is no issue regarding queries against a bilingual file
                catRemoteInitialTU = ""
                Dim tmp As String = ""
                getRemoteTMmatches(tmp)
                If Len(tmp) > 8 Then
                    tmp = Replace(tmp, vbLf, "")
                    zh = Split(tmp, vbCr, -1)
                    ctrIdx = 0
                    addRemoteTermsToSourceAndHighlight(sourceInBrowserHighlighted)
                    remoteTMwasQueried = True

                End If
            End If
        End If

        If Not Solnorix.DataGridView2 Is Nothing Then Solnorix.DataGridView2.Rows.Clear()   'the second tab of the datagrid is showing the previous set in grayed matches
        ' From here on, ctrExh = 1 means "send to MT"; each rule below can only clear it.
        ctrExh = 1
        If autoMode = 1 Or autoMode = 3 Then ctrExh = 0
        If autoMode = 2 Then
            ' A 💯 mark near the start counts as 100. Otherwise the score is read from characters 4
            ' to 6, so "085" there gives 85, and a score at or above mtThreshold suppresses MT.
            ctrIdx = InStr(tmTUs(0), "💯")
            If ctrIdx > 0 And ctrIdx < 6 Then
                ctrIdx = 100
            Else
                ctrIdx = safeIntVal(Mid(tmTUs(0), 4, 3))
            End If
            If ctrIdx >= mtThreshold Then ctrExh = 0
            If mtIsActive = False Then ctrExh = 0
            If catPretranslateToolWithMT = False Then ctrExh = 0 'overriding global user settings 'this only catches a segment being reverted again after being pretranslated
        End If
        If autoMode = 0 Then
            If catMinimalSetup And catMinimalUsesMT = False Then ctrExh = 0
            If catMinimalSetup = False And catUsesMT = False Then ctrExh = 0
        End If
        ' An existing target longer than one character blocks MT unless the request is manual.
        If docTargetRaw.Length > 1 And manualMTquery = False Then ctrExh = 0
        mtChannel = 0
        If isPretranslatedCache Then
            Solnorix.catShowHideUI()
            ctrIdx = -1
            mtChannel = 0
            Do
                oMtChannel = mtChannel
                If makeMTsynchronous Then Exit Do
                If Len(cacheAliMT(mtChannel)) > 10 Then
                    findMatchesInAlignedTM(sourceAsSeenInBrowser)
                    If Len(mtTUs(mtChannel)) > 4 Then
                        ctrIdx = mtChannel
                        If firstMTindex = 50 Then firstMTindex = mtChannel
                    End If
                    ' Outside autoMode 0, the scan stops at the first channel that yields a match;
                    ' ctrIdx stays -1 when none did.
                    If ctrIdx <> -1 And autoMode <> 0 Then Exit Do
                    tmWasQueried = True
                End If
                mtChannel = mtChannel + 1
            Loop Until mtChannel > 19
            If autoMode = 2 Then
                If ctrIdx <> -1 Then ctrExh = 0 'do not call MT when value is found in APT
                If catPretranslateToolWithMT = False Then ctrExh = 0
                If mtIsActive = False Then ctrExh = 0
            End If
        End If
        If ctrExh = 1 And (targetAsSeenInBrowser.Length < 2 Or manualMTquery) Then
            ctrExh = 0
            Do While nextUsableMT(ctrExh)
                mtChannel = ctrExh
                ctrIdx = 0
                mtSourcePreppedForMT = prepareTagsForMT(sourceAsSeenInBrowser.Trim)
                MTstatus(mtChannel) = 1
                sendMachineTranslate(mtSourcePreppedForMT)
                ' Manual requests and pretranslation wait for each engine in turn, up to 60 seconds each.
                If manualMTquery Or autoMode = 2 Then waitForMTgetResult(mtChannel)
                ctrExh = ctrExh + 1
            Loop
        End If

        blockEvents = True 'I don't like this at all. But it may keep the tagging event from firing with a null segment.
        showTUsinPopup(False)
        blockEvents = False
        mtChannel = ctrBase 'set the mt engine back to the one previously pointed at (as opposed to the one at the biggest spread of MT engines down the globals) for the processing of the next segment
    End Sub

    Sub waitForMTgetResult(thisChannel As Integer)
        mtChannel = thisChannel
        Dim counter As Integer
        ' A zero timer returns at once, leaving the progress bar and the status untouched.
        If MTtimer(mtChannel) = 0 Then Exit Sub
        ' MTtimer holds a start time in Unix seconds. Polling every 250 ms ends after 60 seconds
        ' or as soon as a result arrives.
        Do Until ((DateTimeOffset.Now.ToUnixTimeSeconds - MTtimer(mtChannel)) >= 60)  'the amount of time to let pass -- 59.9999 seconds -- will determine how many seconds you will have to click Cancel

            waitMilliSeconds(250, False)
            ' Re-pinned around the poll so the check below always reads thisChannel's slot,
            ' whatever mtChannel was left at.
            mtChannel = thisChannel
            getMachineTranslate()
            mtChannel = thisChannel
            ' A reply counts only when it is longer than two characters and free of the U+2006,
            ' space, no-break space sequence.
            If mtTUs(mtChannel).Length > 2 And InStr(mtTUs(mtChannel), ChrW(&H2006) & " " & ChrW(160)) = 0 Then
                Exit Do
            End If
            If progressBarShown Then
                Dim pbValue = counter + 5
                ' The bar shows counter + 5 and wraps: at counter 96 it shows 99 and restarts, so
                ' the next pass shows 6.
                If pbValue > 100 Then
                    pbValue = 99
                    counter = 0
                End If
                refreshProgressBar(pbValue, "")
            End If
            counter = counter + 1
        Loop

        ' The bar of a pretranslation stays up for its next segments.
        If progressBarShown And autoMode <> 2 Then closeForm(progressBar) : progressBarShown = False
        MTstatus(mtChannel) = 1

    End Sub

    Function isMTfromAI(ByVal thisChannel As Integer) As Boolean ' high latency
        ' Each name is matched as a substring anywhere in mtDef, ignoring case.
        If InStr(1, mtProperties(thisChannel).mtDef, "openai.com", vbTextCompare) > 0 Then
            isMTfromAI = True 'has to be high latency MT
        ElseIf InStr(1, mtProperties(thisChannel).mtDef, "anthropic", vbTextCompare) > 0 Then
            isMTfromAI = True 'has to be high latency MT
        ElseIf InStr(1, mtProperties(thisChannel).mtDef, ".x.ai", vbTextCompare) > 0 Then
            isMTfromAI = True 'has to be high latency MT
        ElseIf InStr(1, mtProperties(thisChannel).mtDef, "deepseek", vbTextCompare) > 0 Then
            isMTfromAI = True 'has to be high latency MT
        Else
            isMTfromAI = False
        End If

    End Function

    ''' <summary>
    ''' iChannel is ByRef. On success it holds the usable channel, which also goes into mtChannel
    ''' and oMtChannel, and the caller must add 1 before the next call. Past channel 19 it is reset
    ''' to 0 and False comes back.
    ''' </summary>
    Function nextUsableMT(ByRef iChannel As Integer) As Boolean
        Dim spacer As Integer
        Dim activeMT = True
        If iChannel > 19 Then
            iChannel = 0
            oMtChannel = 0
            Return False 'all MT's in computation... force caller to abandon look for another MT and define one as Nothing
        End If
        ' With MT switched off, only autoMode 0 is refused here; the other modes still walk the
        ' channels.
        If catMinimalSetup = False And catUsesMT = False Then
            If autoMode = 0 Then Return False
        ElseIf catMinimalSetup = True And catMinimalUsesMT = False Then
            If autoMode = 0 Then Return False
        End If
        Do
            activeMT = isMTactive(iChannel)
            If activeMT Then
                spacer = InStr(mtProperties(iChannel).mtDef, "[id=") 'how do I specify multiple codes at once?  [id=2]    [id=23]
                ' The character tested sits at spacer + 5, the second character after "[id="; for
                ' "[id=23]" that is 3.
                If InStr("123456", Mid(mtProperties(iChannel).mtDef, spacer + 5, 1)) > 0 Then 'this MT has a model designation so navigate it accordingly
                    ' With catModels from 1 to 5, a channel stays only if its model character
                    ' appears among the digits of catModels. With 0, only model 1 stays. Channels
                    ' without a model are dropped whenever catModels is above 0.
                    If (catModels > 0) And (catModels < 6) Then 'we have a specific direction
                        If (InStr(catModels, Mid(mtProperties(iChannel).mtDef, spacer + 5, 1)) = 0) Then activeMT = False 'and this MT is rejected
                    ElseIf catModels = 0 Then 'we are going into automode to fetch MT results, so we must fetch everything
                        If (InStr("1", Mid(mtProperties(iChannel).mtDef, spacer + 5, 1)) = 0) Then activeMT = False
                    End If
                ElseIf catModels > 0 Then
                    activeMT = False 'this MT can't be controlled for the model, but we are reviewing one specific set of results for a segment
                End If
            End If
            If activeMT Then
                Exit Do
            Else
                iChannel = iChannel + 1
                activeMT = False
            End If
        Loop Until iChannel > 19
        If (iChannel < 20) And (activeMT = True) Then
            mtChannel = iChannel
            oMtChannel = iChannel
            Return True
        Else
            'this channel number is already over the hill
            Return False  'keep looking for an inactive channel
        End If
    End Function

    Function makeAliFileName(ByVal theFileName As String) As String  'This function needs to convert the mid part from filename.docx_MT2.ali to filename_MT2.ali
        If theFileName Is Nothing Then Return ""
        If theFileName.Length < 2 Then Return ""
        ReplaceIfFound(theFileName, ".ptxlf", "", vbTextCompare)
        Dim ctr = InStr(1, theFileName, ".docx", vbTextCompare)
        If ctr = 0 Then ctr = InStrRev(theFileName, ".")
        If ctr = 0 Then ctr = theFileName.Length + 1
        ' For example, "C:\docs\report.docx.ptxlf" with engine name "MT2" becomes "report_MT2.ali"
        ' inside applicationDir. The engine name comes from the global mtChannel, which must point
        ' at the right engine first. A name without a dot is kept whole.
        theFileName = Mid(theFileName, 1, ctr - 1) & "_" & mtProperties(mtChannel).mtVisibleName & ".ali"
        ctr = InStrRev(theFileName, folderSeparator)
        If ctr > 0 Then theFileName = applicationDir & Mid(theFileName, ctr + 1)
        Return theFileName
    End Function

    'when dealing with a Solnorix Classic tag, be it a pure text tag, a smart tag, or a calendar tag, be it in XLIFF (from browser) or solnorixXML (from tmxs), be it saved in tmxs as regular or reduced... these tags can still spread in more than one segment... resolve using "2"
    Function convertXLIFFtagsToWFC(ByVal theSeg As String) As String 'This function takes the docTargetXLIFF, permanently converts all instances of "\x1\" to "&t1;" for all detected text tags in the segment (regular, smart, calendar)
        If InStr(theSeg, "&nbsp;") > 0 Then theSeg = Replace(theSeg, "&nbsp;", ChrW(160))
        ' A segment with no digit 1 anywhere in its text gets only the &nbsp; change and is
        ' returned.
        If InStr(theSeg, "1") = 0 Then Return theSeg 'there is no possible tag here
        Dim k = 0
        ' Tag number i becomes "&t" plus Chr(64 + i), so <1> gives "&tA;" and <3> gives "&tC;".
        ' The miss counter k is never reset, so the scan stops at the third absent number overall:
        ' with tags 1, 2 and 5, numbers 3 and 4 are misses, 5 is converted, and 6 ends the loop.
        For i As Integer = 1 To 99
            If InStr(theSeg, lessThan & i & moreThan) > 0 Then
                theSeg = Replace(theSeg, lessThan & i & moreThan, "&t" & Chr(64 + i) & ";")
            Else
                k = k + 1
                If k > 2 Then Exit For
            End If
        Next
        Return theSeg
    End Function

    Function convertWFCtagsToXLIFF(ByVal theSeg As String) As String
        ' Letters are taken in order from A, and the loop ends at the first letter not found. So
        ' "&tA;" and "&tC;" without "&tB;" converts only the first. The compare ignores case.
        For i As Integer = 1 To 99
            If Len(theSeg) < 2 Then Exit For
            If InStr(1, theSeg, "&t" & Chr(64 + i) & ";", vbTextCompare) > 0 Then
                theSeg = Replace(theSeg, "&t" & Chr(64 + i) & ";", lessThan & i & moreThan, 1, -1, vbTextCompare)
            Else
                Exit For
            End If
        Next
        Return theSeg
    End Function

    Function paintTagsInRed(ByVal theSeg As String) As String
        ' Every opening and closing mark is wrapped, whether it belongs to a tag or not.
        theSeg = Replace(theSeg, lessThan, "<font color=red>" & lessThan)
        theSeg = Replace(theSeg, moreThan, moreThan & "</font>")
        Return theSeg
    End Function

    Sub qaCollectTagsInRun()
        Dim ctrIdx = 1
        Dim ctrBase = InStr(sourceAsSeenInBrowser, lessThan)
        Dim ctr As Integer
        ' At most 297 tags are kept, starting at tagList(1, 1).
        Do While ctrBase > 0 And ctrIdx < 298
            ctr = InStr(ctrBase, sourceAsSeenInBrowser, moreThan)
            ' Only a closing mark within four characters of the opening one counts as a tag, as in
            ' "<12>". Other hits are skipped but still use up an index.
            If ctr > ctrBase And ctr < ctrBase + 5 Then
                tagList(ctrIdx, 1) = Mid(sourceAsSeenInBrowser, ctrBase, ctr - ctrBase + 1)
            End If
            ctrIdx = ctrIdx + 1
            ctrBase = InStr(ctrBase + 2, sourceAsSeenInBrowser, lessThan)
        Loop
        ' Two empty entries close the list so the next reader finds its end.
        tagList(ctrIdx, 1) = ""
        tagList(ctrIdx + 1, 1) = "" 'I always need to make sure that the next n = 0 for the next step
    End Sub

End Module
