' Routes editor keystrokes for the current translation unit to actions, and holds the text helpers
' those actions need. processSpecialKeys is the hub. It stops Timer1, remaps Ctrl+M and Ctrl+G to
' internal codes, and dispatches on the key and its Alt/Control/Shift flags. Every path that
' reaches its end restarts Timer1 and clears the vbBusy, blockEvents, suspendDisplay and
' isGridKeyDown flags in m1. Its Boolean result tells the caller whether the key was consumed and
' must not reach the page. fixTags reuses it by sending a synthetic Alt+S, removeTextKeepTags
' serves the Ctrl+Alt+X branch, and addTermsToGlossary writes the row that Ctrl+Alt+T puts into
' m1.tuFields.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Interfacing"

    Function processSpecialKeys(ByVal theKey As Integer, theAlt As Boolean, theControl As Boolean, theShift As Boolean) As Boolean
        'some key commands are handled for current TU from here.
        If m1.vbBusy And m1.blockEvents And m1.isPcom Then
            Return False
        End If

        Dim theSrcWord As String = "", theTrgWord As String = ""
        Dim ix As Integer
        Dim kb As String = ""


        ' Starts as not consumed; each branch that swallows its key sets this to True.
        processSpecialKeys = False

        ' Timer1 stays stopped while the key is handled and is restarted unconditionally at the
        ' end of the method.
        If m1.timerIsStarted Then Timer1.Stop() : m1.timerIsStarted = False 'disable timer1, so we shut off the backround checks

        ' Captures the selected popup-grid row before any branch hides or clears DataGridView2;
        ' Alt combinations skip this.
        If DataGridView2.Visible And Not theAlt Then m1.dgv2RowIdx = getSelectedCellRowIndex(DataGridView2)

        ' Ctrl+M becomes 117 with theControl cleared, so it runs the same MT refresh branch as key
        ' 117. Example: 77 with Control set gives theKey = 117 and theControl = False.
        If theKey = 77 Then 'ctrl-M
            If theControl Then theKey = &H75 : theControl = False
        End If

        ' Ctrl+G becomes the internal code 500, which only Case 500 matches; a plain G keeps 71
        ' and matches no case.
        If theKey = 71 Then 'ctrl-G
            If theControl Then theKey = 500
        End If
        Select Case theKey
            ' Up (38) and Down (40). Ctrl+Alt is only swallowed in manual mode (autoMode 0), while
            ' Alt alone commits the segment and moves.
            Case 38, 40
                If theAlt And theControl And m1.autoMode = 0 Then processSpecialKeys = True
                If theAlt And Not theControl Then 'alt-up
                    If m1.dictationMode Then Call repairHTMLsegment("")
                    processSpecialKeys = True
                    m1.qaTotalWarnings = ""
                    ' fnPtr(fileChannel, 9) holds the current position. afterEditEntry and
                    ' selectCell can move it, so the saved value is written back after each of
                    ' those calls.
                    ix = m1.fnPtr(m1.fileChannel, 9) 'stash ix so it doesn't get screwed up
                    If m1.docSourceXLIFF.Length > 0 Then
                        ' The edit is committed and the grid refreshed only when source XLIFF is
                        ' loaded.
                        m1.afterEditEntry(True)
                        DGV.Refresh()
                        m1.fnPtr(m1.fileChannel, 9) = ix
                    End If
                    ' The move happens only when QA left no warning text (length under 2) or in
                    ' automatic mode; otherwise the user stays on the segment, and the warnings
                    ' are cleared afterwards either way.
                    If Len(m1.qaTotalWarnings) < 2 Or m1.autoMode <> 0 Then
                        ' In automatic modes other than 2 and 3, the current grid row is refreshed
                        ' before moving.
                        If m1.docSourceXLIFF.Length > 0 And m1.autoMode <> 0 AndAlso (Not m1.autoMode = 3 And Not m1.autoMode = 2) Then Call updateOneRow()

                        m1.fnPtr(m1.fileChannel, 9) = ix
                        ' blockEvents keeps grid events raised by the move from re-entering; it is
                        ' cleared again at the end of the method.
                        m1.wasDisplayed = False : m1.isGridKeyDown = True : m1.blockEvents = True
                        If m1.autoMode = 0 Then
                            makeGridView2Visible(False)
                            selectCell(False)
                        End If
                        m1.fnPtr(m1.fileChannel, 9) = ix 'Select cell can change this
                        warnIfStartEndOfDocument(theKey)

                        m1.fileLastTU = 0
                        ' A non-zero Integer converts to True, and here theKey is always 38 or 40.
                        If theKey Then
                            If theKey = 38 Then Call resetMTparams() : scrollSmallUp(False) 'if alt_up
                            If theKey = 40 Then scrollSmallDown()
                        End If
                        ' Mirrors the current position into row 20 of fnPtr.
                        m1.fnPtr(20, 9) = m1.fnPtr(m1.fileChannel, 9)
                        If theKey Then enterCellEdit()
                    End If
                    m1.qaTotalWarnings = ""
                    m1.wasDisplayed = False
                    processSpecialKeys = True 'Don't let the keypress into the page.
                End If

            ' Alt+End ends translation, hides the popup grid, and detaches the browser handlers
            ' when the target has them.
            Case 35 'alt-end
                If theAlt Then
                    processSpecialKeys = True
                    m1.blockEvents = True
                    makeGridView2Visible(False)
                    endTranslation()
                    If m1.isHandleTarget Then
                        removeWebBrowserHandlers("A")
                    End If
                    m1.fileLastTU = 0
                End If

            ' Home without modifiers resets the autocomplete root and requests a fresh suggestion
            ' test. It is not consumed, so the caret still moves.
            Case 36 'home
                If Not theAlt And Not theControl Then
                    m1.autoCompleteRootWord = " "
                    m1.needToTestAutoSuggest = True
                End If

            Case 33 'alt-page up
                If theAlt Then
                    processSpecialKeys = True
                    reSegmentXLIFF()
                End If

            ' Ctrl+G work is deferred to the timer through timerFunctionNumber -16. theKey is
            ' zeroed even when other modifiers stop it from being consumed.
            Case 500
                If theControl And Not theShift And Not theAlt Then  'ctrl-G
                    m1.autoCompleteRootWord = " "
                    m1.timerFunctionNumber = -16
                    processSpecialKeys = True
                End If
                theKey = 0


            ' Key 80 toggles the Preview companion whatever the modifier flags. timedKeyCode is
            ' -23 only while the toggle runs.
            Case 80 ' Web browser preview
                m1.timedKeyCode = -23
                toggleCompanion("Preview")
                theKey = 0 : processSpecialKeys = True : m1.timedKeyCode = 0

            ' whichBrowser decides which browser myInvokeScript talks to. It is switched to
            ' Source, then Target, to read each selection, and then restored from kb. Fields 0 and
            ' 1 become the first two columns that addTermsToGlossary writes.
            Case 84 ' control-alt-t sets tuFields[] from selection
                If theAlt And theControl Then
                    m1.blockEvents = False
                    resetStringArray(m1.tuFields, 6, False)
                    kb = m1.whichBrowser
                    m1.whichBrowser = "Source"
                    theSrcWord = myInvokeScript("getSelSrc", True, "")
                    m1.tuFields(0) = theSrcWord
                    m1.whichBrowser = "Target"
                    theTrgWord = myInvokeScript("getSelTrg", True, "")
                    m1.tuFields(1) = theTrgWord
                    m1.whichBrowser = kb

                    m1.showFilterTest("newEntry")
                    theKey = 0
                    processSpecialKeys = True
                End If


            ' F3 cycles the case of the selection through isCase 0, 1, 2 and back to 0. When
            ' setCase returns text, Shift+Left is sent once per character to reselect it, so the
            ' next F3 acts on the same text. Example: a 4-character result sends "+({LEFT 4})".
            Case 114 'F3
                theKey = 0 '  So that F3 is never passed to showhelp
                processSpecialKeys = True
                If theShift Then ToolStripStatusLabel1.Text = "To change selection case, use just F3, Not Shift+F3."
                If Not theShift And Not theControl And Not theAlt Then
                    Timer1.Stop()
                    m1.timerFunctionNumber = 0
                    ' dgvCellEditing is 1 while the script runs and 2 afterwards.
                    m1.dgvCellEditing = 1
                    m1.autoCompleteRootWord = ""
                    theTrgWord = myInvokeScript("setCase", True, CStr(m1.isCase))
                    If Len(theTrgWord) > 0 Then
                        SendKeys.Send("+({LEFT " & Len(theTrgWord) & "})") : waitMilliSeconds(1, True) : m1.isCase += 1
                        If m1.isCase > 2 Then m1.isCase = 0
                    End If
                    m1.dgvCellEditing = 2
                    Timer1.Start()
                End If

            ' Reached by key 117 and by Ctrl+M. manualMTquery stays True for the whole branch, and
            ' the browser segment becomes the baseline in docTargetRaw and oldQAtarget.
            Case 117 'Use only current DGV target raw as basis of MT; no need to read the webBrowserTarget.document
                processSpecialKeys = True
                m1.manualMTquery = True 'reset to false later in this Select block.
                m1.firstMTindex = 50
                m1.webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(WebBrowserTarget) 'work with just the segment
                m1.targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(m1.webBrowserTargetSegmentHTML) 'to spot changed tags
                m1.docTargetRaw = m1.targetAsSeenInBrowser
                m1.oldQAtarget = m1.targetAsSeenInBrowser

                ' Slots 0–19 hold per-provider MT/TM results. While tButton14 is visible, only the
                ' timers are reset, so the popup's current results survive.
                For ix = 0 To 19 'clear all saved mt providers translations
                    m1.MTtimer(ix) = 0
                    If Not tButton14.Visible Then 'if preview popup is active, dont delete dgv1 mt stuff
                        m1.MTtimer(ix) = 0
                        m1.mtTUs(ix) = ""
                        m1.tmTUs(ix) = ""
                        m1.MTstatus(ix) = 1
                    End If
                Next

                ' mtTUs(22) acts as a mode marker. With "All" and the popup visible, slots 0–19
                ' are moved to 23–42 (ix + 22 + 1, so 0 goes to 23 and 19 to 42). This frees 0–19
                ' for the new queries that leverageUnit starts.
                If m1.mtTUs(22) = "All" And tButton14.Visible Then  '"All" and preview are visible, 
                    'Leave the displayed mt in place but save it and create space for more mt providers. 
                    For ix = 0 To 19
                        m1.mtTUs(ix + 22 + 1) = m1.mtTUs(ix)
                        m1.mtTUs(ix) = ""
                        m1.tmTUs(ix + 22 + 1) = m1.tmTUs(ix)
                        m1.tmTUs(ix) = ""
                        m1.MTstatus(ix + 22 + 1) = m1.MTstatus(ix)
                        m1.MTstatus(ix + 22 + 1) = -1 'To ignore each ix for existing mt results
                    Next
                    DataGridView2.Rows.Clear()
                    leverageUnit()
                End If
                ' With "X", the parked results in 23–42 are moved back to 0–19 and redisplayed,
                ' and the marker returns to "All".
                If m1.mtTUs(22) = "X" And tButton14.Visible Then  '"X" and preview are visible
                    For ix = 0 To 19
                        m1.mtTUs(ix) = m1.mtTUs(ix + 22 + 1)
                        m1.mtTUs(ix + 22 + 1) = ""
                        m1.tmTUs(ix) = m1.tmTUs(ix + 22 + 1)
                        m1.tmTUs(ix + 22 + 1) = ""
                        m1.MTstatus(ix) = m1.MTstatus(ix + 22 + 1)
                        m1.MTstatus(ix + 22 + 1) = 0
                    Next
                    DataGridView2.Rows.Clear()
                    Call showTUsinPopup(False)
                    tButton14.Text = "All" : m1.mtTUs(22) = "All"
                End If

                ' An empty marker means a full reset: every slot is cleared and its pooled
                ' HttpClient disposed before querying again.
                If Len(m1.mtTUs(22)) < 1 Then
                    For ix = 0 To 19
                        m1.MTtimer(ix) = 0
                        m1.mtTUs(ix) = ""
                        m1.tmTUs(ix) = ""
                        m1.MTstatus(ix) = 1
                        'Dispose the HttpClients currently in HttpClientPool
                        httpClientDispose(ix)
                    Next
                    If tButton14.Visible Then tButton14.Text = "All" : m1.mtTUs(22) = "All" Else m1.mtTUs(22) = ""
                    Dim mtD As Boolean
                    Dim tmD As Boolean

                    ' MT use is forced on for leverageUnit. Both the MT and TM flags of the active
                    ' setup are then restored from mtD and tmD, so the user's settings are
                    ' unchanged afterwards.
                    If m1.catMinimalSetup Then
                        mtD = m1.catMinimalUsesMT
                        tmD = m1.catMinimalUsesTM
                        m1.catMinimalUsesMT = True
                    Else
                        mtD = m1.catUsesMT
                        tmD = m1.userUsesTM
                        m1.catUsesMT = True
                    End If
                    DataGridView2.Rows.Clear()
                    leverageUnit()

                    ' The target is prefilled only when it is empty and the popup is hidden.
                    If Len(m1.targetAsSeenInBrowser) < 1 And Not tButton14.Visible Then
                        preFillTarget(m1.targetAsSeenInBrowser, m1.firstMTindex)
                    End If
                    If m1.catMinimalSetup Then
                        m1.catMinimalUsesMT = mtD
                        m1.catMinimalUsesTM = tmD
                    Else
                        m1.catUsesMT = mtD
                        m1.userUsesTM = tmD
                    End If
                End If
                m1.manualMTquery = False ' gets set to true at start of this region

            ' F2 is forwarded to the grid as a synthetic key event after a 1 ms wait.
            Case 113 'F2
                If Not theAlt And Not theControl Then
                    processSpecialKeys = True
                    waitMilliSeconds(1, True)
                    DGV_KeyDown(DGV, New System.Windows.Forms.KeyEventArgs(Keys.F2))
                End If

            ' F9 is not consumed; translation is ended before the grid handles F9.
            Case 120 'F9
                If Not theControl And Not theAlt Then
                    endTranslation()
                    DGV_KeyDown(DGV, New System.Windows.Forms.KeyEventArgs(Keys.F9))
                End If

            Case 65 'A
                ' Ctrl+A selects everything in the editor through script but is not consumed.
                If theControl And Not theAlt And Not theShift Then myInvokeScript("selAll", False, "")
                If eControl And eAlt Then runAIterminology()

            ' Alt+S toggles between a copy of the source and the user's target. The first press
            ' saves the target as plain text and loads the source display text. The second press
            ' restores the saved text and empties deletedCopyTarget, so a third press copies the
            ' source again. fixTags empties deletedCopyTarget first to force the copy.
            Case 83 'S
                If theAlt And Not theControl Then
                    processSpecialKeys = True
                    If Len(m1.deletedCopyTarget) < 1 Then   'Save old Target, load the source.
                        kb = getBrowserSegmentInnerHTML(WebBrowserTarget)
                        m1.deletedCopyTarget = convertHTML2Text(kb)
                        m1.targetAsSeenInBrowser = tagXLIFFSegment_To_Display(m1.docSourceXLIFF, 100, 1, False)
                    Else    'User pressed alt-s to switch back later:  load saved trg
                        m1.targetAsSeenInBrowser = m1.deletedCopyTarget
                        m1.deletedCopyTarget = ""
                    End If
                    m1.webBrowserTargetSegmentHTML = ""
                    m1.oldQAtarget = m1.targetAsSeenInBrowser
                    kb = tagXLIFFSegment_To_HTML(m1.targetAsSeenInBrowser, 100, m1.editorHTMLforecolor, m1.webTargetBackHTMLcolor, False)
                    Call removeTagById(kb, "<span", "wf")
                    writeIntoWebBrowser(kb, WebBrowserTarget)
                    ' Reread after writing so the cached segment HTML matches what the browser now
                    ' holds.
                    m1.webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(WebBrowserTarget) 'work with just the segment
                    m1.catWasPrefilled = True
                End If
                ' Ctrl+S is forwarded to the grid as S combined with Control, and justPreview is
                ' cleared.
                If theControl And Not theAlt Then
                    processSpecialKeys = True
                    DGV_KeyDown(DGV, New System.Windows.Forms.KeyEventArgs(Keys.S Or Keys.Control))
                    m1.justPreview = False
                End If

            ' Ctrl+Alt+Q flips the live-QA flag of whichever setup is active and always turns
            ' popup warnings off. The status text swaps "on." for kb, so the same sentence reads
            ' "turned off." when QA is disabled.
            Case 81 'Q
                If theAlt And theControl Then
                    If m1.catMinimalSetup Then
                        m1.catMinimalQAinTape = Not (m1.catMinimalQAinTape)
                        If m1.catMinimalQAinTape Then kb = "on." Else kb = "off."
                        m1.qaFullPopupWarnings = False
                    Else
                        m1.qaFullInTape = Not (m1.qaFullInTape)
                        If m1.qaFullInTape = False Then kb = "off." Else kb = "on."
                        m1.qaFullPopupWarnings = False
                    End If
                    ToolStripStatusLabel1.Text = Replace("In-segment live QA has been turned on. The effect will take place in the next segment.", "on.", kb)
                End If

            Case 88 'X
                If theControl And Not theAlt Then
                    ' Ctrl+X: the target selection goes to the clipboard and is deleted only when
                    ' it is non-empty, but the key is consumed either way.
                    kb = myInvokeScript("getSelTrg", True, "")
                    If Len(kb) > 0 Then My.Computer.Clipboard.SetText(kb) : myInvokeScript("delSel", False, "")
                    processSpecialKeys = True
                End If

                ' Ctrl+Alt+X is a staged delete and restore that uses m1.deletedTarget as its
                ' memory between presses. The segment HTML is first passed through ListReplace for
                ' CR, LF and tab, then trimmed.
                If theAlt And theControl Then
                    processSpecialKeys = True
                    kb = getBrowserSegmentInnerHTML(WebBrowserTarget)
                    ListReplace(kb, vbCr & ":," & vbLf & ":," & vbTab & ":", CompareMethod.Binary)
                    kb = Trim(kb)
                    If Len(kb) > 0 Then
                        theTrgWord = kb
                    Else
                        theTrgWord = ""
                    End If
                    ' When the segment has <button tags and dictation is off, the first press
                    ' saves the whole HTML and keeps only the tags. A later press strips each
                    ' paired tag from the current text, capped at 256 tags. If no text remains and
                    ' a tag was found, the result is empty; otherwise the saved HTML is restored
                    ' and forgotten.
                    If InStr(1, theTrgWord & m1.deletedTarget, "<button", CompareMethod.Text) > 0 And Not m1.dictationMode Then
                        If Len(m1.deletedTarget) < 1 Then
                            m1.deletedTarget = kb
                            kb = removeTextKeepTags(kb)
                        Else
                            Dim tst As String = "<button"
                            Dim abc As Integer = 1
                            kb = m1.grabPairedTag(theTrgWord, tst, abc, 1, False)
                            ix = 0 'tag counter
                            While Len(kb) > 0 And ix < 256 : ix += 1
                                theTrgWord = Replace(theTrgWord, kb, "")
                                tst = "<button"
                                abc = 1
                                kb = m1.grabPairedTag(theTrgWord, tst, abc, 1, False)
                            End While
                            theTrgWord = Trim(theTrgWord)

                            If Len(theTrgWord) < 1 And ix > 0 Then
                                kb = "" 'If the final text has been removed, leave the final tags in place.
                            Else 'Otherwise the tags will be restored.
                                kb = m1.deletedTarget
                                m1.deletedTarget = ""
                            End If
                        End If

                        showHelp(15, "Delete Target", "Press " & m1.ctrlKey & "+" & m1.altKey & "+X a second time to remove tags, if needed.", MsgBoxStyle.OkOnly, "")
                    Else
                        ' Without tags, the first press stores the plain text and empties the
                        ' target. A later press restores the stored text if the target is shorter
                        ' than 2 characters, and otherwise empties it again.
                        kb = m1.convertHTML2Text(kb)

                        If m1.deletedTarget.Length = 0 Then '  1st pass copies text and deletes it.
                            m1.deletedTarget = kb : kb = ""
                        Else
                            If Len(kb) < 2 Then
                                kb = m1.deletedTarget '  If the target is empty, the deleted text is restored.
                            Else
                                kb = "" '  If new text was added since first deletion, the text is removed.
                            End If
                        End If
                    End If

                    If kb Is Nothing Then kb = ""
                    ' The script always receives a non-empty argument; an empty result is sent as
                    ' the literal marker.
                    If Len(kb) < 1 Then kb = "emptYString" 'Prevent exception: Object reference not set to an instance of an object.
                    myInvokeScript("updateSegmentDivInnerHTML", False, kb)

                End If ' alt-control-X

            Case 86 'V
                If theControl And Not theAlt Then
                    ' The autocomplete list type is saved in ix, zeroed during the paste, and
                    ' restored afterwards.
                    ix = m1.acListType : m1.acListType = 0  'Always turn off auto complete when pasting
                    kb = My.Computer.Clipboard.GetText
                    m1.blockEvents = False
                    If Len(kb) > 0 Then
                        getTextLeftOfCaret()
                        'TEST TO SEE IF THE USER IS TERMINATING A < OR << OPENING CHAR
                        If InStr(kb, lessThan) = 1 And Len(kb) < 6 Then
                            m1.autoCompleteRootWord = kb
                        Else
                            m1.autoCompleteRootWord = ChrW(255) 'disable search for match when typing last char ">".
                        End If
                        pasteTextAtCursor(kb)
                        myInvokeScript("saveEdit", False, "")
                        ' needSegmentRepair is set to "XXX" so the current segment's target is
                        ' updated.
                        needSegmentRepair = "XXX" ' Used to force update of the current segment's target.

                    End If
                    m1.acListType = ix
                End If


            Case 67 'C
                ' Ctrl+Alt+C runs the concordance and clears theControl, so the Ctrl-only copy
                ' test that follows does not also fire. Neither action consumes the key.
                If theAlt And theControl Then
                    runCatConcordance()
                    theControl = False
                End If
                If theControl And Not theAlt Then
                    kb = myInvokeScript("getSelTrg", True, "")
                    If Len(kb) > 0 Then My.Computer.Clipboard.SetText(kb)
                End If

        End Select

        ' Reached by every path except the early return. Flags set inside branches, such as
        ' blockEvents, therefore last only for this call.
        Timer1.Start() : m1.timerIsStarted = True
        m1.suspendDisplay = False : m1.vbBusy = False : m1.blockEvents = False : m1.isGridKeyDown = False
        Return processSpecialKeys
    End Function

    ''' <summary>
    ''' Collects every paired &lt;button tag of theSeg, in the order grabPairedTag finds them. Each
    ''' found tag is removed from the working copy so the next search finds the next one. The loop
    ''' stops on an empty result or after 99 tags, and returns "" when there are none.
    ''' </summary>
    Function removeTextKeepTags(theSeg As String) As String
        Dim mc As Integer
        Dim useThis As String
        removeTextKeepTags = ""
        Dim abc As Integer = 1
        useThis = m1.grabPairedTag(theSeg, "<button", abc, 1, False)
        While Len(useThis) > 0 And mc < 99
            removeTextKeepTags &= useThis
            mc += 1
            theSeg = Replace(theSeg, useThis, "")
            abc = 1
            useThis = m1.grabPairedTag(theSeg, "<button", abc, 1, False)
        End While
    End Function

    ''' <summary>
    ''' Tries to re-place tags in the target with MT help: the current target is compared with up to
    ''' three providers' translations of the segment, and the result is written back into the target
    ''' browser.
    ''' </summary>
    Sub fixTags()
        Dim worldlingoIdx As Integer = -1
        Dim googleIdx As Integer = -1
        Dim microsoftIdx As Integer = -1
        Dim pos, n As Integer
        Dim savedSingleQuery As Boolean
        Dim targetPlain As String
        Dim apiKey As String = ""
        Dim mtTarget As String = ""
        Dim newTarget As String = ""
        Dim qads As String = ""

        ' The notice is skipped in dictation mode.
        If Not m1.dictationMode Then
            showHelp(12, "WARNING", "This feature uses the internet, confidentiality preserved, your translation is not shared.~~This is an attempt at placing tags in the target segment.~~Success may vary based on content.~Carefully review the target segment.", MsgBoxStyle.OkOnly, "")
        End If
        ' The target is read from the browser and converted to display form. Its plain text is
        ' compared with the source's plain text.
        m1.webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(WebBrowserTarget)
        m1.targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(m1.webBrowserTargetSegmentHTML)
        m1.targetAsSeenInBrowser = tagXLIFFSegment_To_Display(m1.targetAsSeenInBrowser, 0, 0, False)
        m1.oldQAtarget = m1.targetAsSeenInBrowser
        targetPlain = m1.removePlusToolsTags(m1.targetAsSeenInBrowser, True)
        qads = m1.removePlusToolsTags(m1.sourceAsSeenInBrowser, True)
        ' A target identical to the source is replaced by a tagged source copy through the Alt+S
        ' branch. deletedCopyTarget is emptied first so that branch copies rather than restores.
        If targetPlain = qads Then 'target is a copy of the source: just copy the source with its tags
            m1.deletedCopyTarget = ""
            processSpecialKeys(83, True, False, False)
            Exit Sub
        End If
        qads = ""
        ' An empty target returns here, before Timer1 is stopped, so there is no timer to restart.
        If Len(m1.targetAsSeenInBrowser) < 1 Then Exit Sub

        ' Provider definitions 0–10 are searched by name, and a later match overwrites an earlier
        ' one. A provider that is not found keeps -1 and is skipped.
        For n = 0 To 10
            If InStr(1, m1.mtProperties(n).mtDef, "worldlingo", CompareMethod.Text) > 0 Then worldlingoIdx = n
            If InStr(1, m1.mtProperties(n).mtDef, "microsoft", CompareMethod.Text) > 0 Then microsoftIdx = n
            If InStr(1, m1.mtProperties(n).mtDef, "google", CompareMethod.Text) > 0 Then googleIdx = n
        Next
        Timer1.Stop()
        ' The single-query setting is forced on and restored in both final branches.
        savedSingleQuery = m1.catSingleMTquery
        m1.catSingleMTquery = True
        ' Each provider found is loaded with its parameters. After the "{apiKey}" placeholder is
        ' removed, a configured key shorter than 2 characters is replaced by the fallback. A query
        ' runs only when that provider's slot is still empty.
        For n = 1 To 3
            m1.mtChannel = -1
            Select Case n
                Case 1
                    m1.mtChannel = googleIdx
                    apiKey = "YOUR_GOOGLE_API_KEY"
                Case 2
                    m1.mtChannel = microsoftIdx
                    apiKey = m1.freeMTkey
                Case 3
                    m1.mtChannel = worldlingoIdx
                    apiKey = "secret"
            End Select
            If m1.mtChannel > -1 Then
                getMTparameters()
                ReplaceIfFound(m1.mtProperties(m1.mtChannel).mtApiKey, "{apiKey}", "", CompareMethod.Text)
                If Len(m1.mtProperties(m1.mtChannel).mtApiKey) < 2 Then m1.mtProperties(m1.mtChannel).mtApiKey = apiKey
                If Len(m1.mtTUs(m1.mtChannel)) < 1 Then
                    m1.autoMode = 7
                    m1.mtTUs(m1.mtChannel) = ""
                    m1.MTstatus(m1.mtChannel) = 1
                    m1.MTtimer(m1.mtChannel) = 0
                    m1.mtSourcePreppedForMT = ""
                    doMachineTranslate(False)
                End If
            End If
        Next
        ' A fixed 100 ms pause follows before the results are read.
        waitMilliSeconds(100, False)
        newTarget = m1.removePlusToolsTags(m1.targetAsSeenInBrowser, True)
        ' A plain target shorter than 4 characters ends the process: nothing is written back and
        ' the settings are restored.
        If Len(newTarget) >= 4 Then
            ' The loop near the end puts qads characters back, in order, at each ChrW(6) in
            ' newTarget.
            m1.anodizeQADs(newTarget, qads, True)
            ' Spaces before lessThan and after moreThan are removed, in the target here and in
            ' each MT result below, so tag markers line up.
            ReplaceIfFound(newTarget, " " & m1.lessThan, m1.lessThan, CompareMethod.Binary)
            ReplaceIfFound(newTarget, m1.moreThan & " ", m1.moreThan, CompareMethod.Binary)
            ' Results are read in the reverse of the query order, waiting for any slot still
            ' shorter than 2 characters. Each result longer than 2 characters goes to
            ' tryToFixAllTags together with newTarget.
            For n = 1 To 3
                m1.mtChannel = -1
                Select Case n
                    Case 1 : m1.mtChannel = worldlingoIdx
                    Case 2 : m1.mtChannel = microsoftIdx
                    Case 3 : m1.mtChannel = googleIdx
                End Select
                If m1.mtChannel > -1 Then
                    If Len(m1.mtTUs(m1.mtChannel)) < 2 Then
                        m1.mtTUs(m1.mtChannel) = ""
                        m1.autoMode = 7
                        waitForMTgetResult(m1.mtChannel)
                    End If
                    mtTarget = getTargetFromMtedTU(m1.mtTUs(m1.mtChannel))
                    ReplaceIfFound(mtTarget, " " & m1.lessThan, m1.lessThan, CompareMethod.Binary)
                    ReplaceIfFound(mtTarget, m1.moreThan & " ", m1.moreThan, CompareMethod.Binary)
                    If Len(mtTarget) > 2 Then
                        m1.anodizeQADs(mtTarget, qads, False)
                        m1.autoMode = 0
                        m1.tryToFixAllTags(mtTarget, newTarget)
                    End If
                End If
            Next
            ' mtTarget holds the last provider result read in the loop, or an earlier one when
            ' later providers are missing.
            m1.finalizeFixTags(mtTarget, newTarget)
            m1.catSingleMTquery = savedSingleQuery
            n = 1
            ' Example: newTarget "a" & ChrW(6) & "b" & ChrW(6) with qads "xy" becomes "axby".
            For pos = 1 To newTarget.Length
                If Mid(newTarget, pos, 1) = ChrW(6) Then
                    Mid(newTarget, pos, 1) = Mid(qads, n, 1)
                    n += 1
                End If
            Next
            ' When the browser target contains non-breaking spaces, one is added inside « and
            ' before », and doubled ones are collapsed. Example: «x» becomes « x » with
            ' non-breaking spaces.
            If InStr(m1.targetAsSeenInBrowser, Chr(160)) > 0 Then
                ReplaceIfFound(newTarget, "«", "«" & Chr(160), CompareMethod.Binary)
                ReplaceIfFound(newTarget, "»", ChrW(160) & Chr(187), CompareMethod.Binary)
                ReplaceIfFound(newTarget, ChrW(160) & ChrW(160), Chr(160), CompareMethod.Binary)
            End If
            newTarget = tagXLIFFSegment_To_HTML(newTarget, 100, m1.editorHTMLforecolor, m1.webTargetBackHTMLcolor, False)
            writeIntoWebBrowser(newTarget, WebBrowserTarget)
            ' The Google and Microsoft channels get an empty mtUrl, and getMTparameters runs again
            ' for each.
            m1.mtChannel = googleIdx
            If m1.mtChannel > -1 Then
                m1.mtProperties(m1.mtChannel).mtUrl = ""
                getMTparameters()
            End If
            m1.mtChannel = microsoftIdx
            If m1.mtChannel > -1 Then
                m1.mtProperties(m1.mtChannel).mtUrl = ""
                getMTparameters()
            End If
            m1.preTranslationRunning = 0
            m1.autoMode = 0
            m1.qaTotalWarnings = ""
            Timer1.Start()
        Else
            m1.catSingleMTquery = savedSingleQuery
            m1.autoMode = 0
            Timer1.Start()
        End If
    End Sub

    ''' <summary>
    ''' The row is tuFields 0–5 joined by tabs plus two trailing tabs. It is built only when field 0
    ''' has no CR; otherwise newRow stays empty.
    ''' </summary>
    Sub addTermsToGlossary()
        Dim newRow As String = ""
        If InStr(m1.tuFields(0), vbCr) = 0 Then newRow = m1.tuFields(0) & vbTab & m1.tuFields(1) & vbTab & m1.tuFields(2) & vbTab & m1.tuFields(3) & vbTab & m1.tuFields(4) & vbTab & m1.tuFields(5) & vbTab & vbTab

        ' The critical glossary (index 0) is updated only when enabled and when its path is longer
        ' than 4 characters. Doubled CRLFs are collapsed, both indexes get the row framed by
        ' double CRs (lower-case in one), and the whole content is rewritten to the file.
        If m1.gloAddToCritical And Len(m1.catGlossaryFile(0)) > 4 Then
            m1.CatGloContent(0) += vbCrLf & newRow & vbCrLf
            ReplaceIfFound(m1.CatGloContent(0), vbCrLf & vbCrLf, vbCrLf, CompareMethod.Binary)
            m1.CatGloIndex(0) += vbCr & vbCr & newRow.ToLower & vbCr & vbCr
            m1.CatGloIndexCase(0) += vbCr & vbCr & newRow & vbCr & vbCr
            writeStringIntoFile(m1.catGlossaryFile(0), m1.CatGloContent(0))

        End If

        ' Same update for the auxiliary glossary at index 1.
        If m1.gloAddToAuxiliary And Len(m1.catGlossaryFile(1)) > 4 Then
            m1.CatGloContent(1) += vbCrLf & newRow & vbCrLf
            ReplaceIfFound(m1.CatGloContent(1), vbCrLf & vbCrLf, vbCrLf, CompareMethod.Binary)
            m1.CatGloIndex(1) += vbCr & vbCr & newRow.ToLower & vbCr & vbCr
            m1.CatGloIndexCase(1) += vbCr & vbCr & newRow & vbCr & vbCr
            writeStringIntoFile(m1.catGlossaryFile(1), m1.CatGloContent(1))
        End If

        ' The remote glossary gets the row through command 52, followed by a 10 ms wait.
        If m1.gloAddToRemote And m1.userUsesRemoteGlossary Then
            postCommandWFR(52, newRow)
            waitMilliSeconds(10, False)
        End If

        ' Source terminology is recomputed and the source browser rewritten so the new term shows
        ' as highlighted.
        getAndHighlightSourceTerminology()
        m1.webBrowserSourceHTML = tagXLIFFSegment_To_HTML(m1.sourceInBrowserHighlighted, 0, m1.editorHTMLforecolor, m1.webSourceBackHTMLColor, True)
        writeIntoWebBrowser(m1.webBrowserSourceHTML, WebBrowserSource)
    End Sub
#End Region

End Class
