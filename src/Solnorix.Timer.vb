Option Explicit On

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows the active filter in the status bar. A field filter (type 0 or 1) takes its
    ''' description from the expression set up in the filter dialog, findFilter(ch, 0). A remote
    ''' file is filtered by the server (cmd 15, checkFilterConcordance), which is given the value.
    ''' </summary>
    Public Sub explainFilter()
        Dim filterNote As String
        If InStr(fileName(fileChannel, 0), "://") > 0 Then findConc(fileChannel) = filterOperande(fileChannel)
        If typeOfFilter(fileChannel) <= 1 And Len(findFilter(fileChannel, 0)) > 0 Then
            findFilter(fileChannel, 2) = findFilter(fileChannel, 0)
            filterNote = "FILTER:  " & findFilter(fileChannel, 2)
        Else
            filterNote = getFilterNote()
        End If
        If Len(filterNote) > 0 Then flashMessage(filterNote)
    End Sub

    ''' <summary>
    ''' Every way out (quit keys, the close icon) flushes the files and saves the configuration
    ''' once; closeAll skips the saving on a second call.
    ''' </summary>
    Private Sub Solnorix_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        closeAll()
    End Sub

    ''' <summary>
    ''' Runs, once the event that started Timer1 is over, the follow-up chosen by
    ''' timerFunctionNumber. Code 0 is the translation timer: it handles the keys queued in
    ''' timedKeyCode and the pending refreshes, and keeps ticking while a segment is open.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim functionNumber As Integer = timerFunctionNumber
        Dim theKey As Integer

        Timer1.Stop()
        timerIsStarted = False
        timerFunctionNumber = 0
        If applicationIsClosing Then Exit Sub

        Select Case functionNumber
            Case 91
                ' Mouse-up or key in the source: its selection is kept for the tools (new
                ' glossary entry, concordance); with none, the cursor goes back to the target.
                catClipText = myInvokeScript("getSelSrc", True, "")
                If Len(catClipText) < 1 Then
                    whichBrowser = "Target"
                    setActiveControl(True)
                End If
            Case 88
                ' After the non-breaking space, the auto-complete list is checked again.
                whichBrowser = "Target"
                processAutoComplete()
            Case -16
                ' Ctrl+G: tag assistance.
                fixTags()
            Case -17
                ' Welcome text "click here to align two documents". The aligner works on the spare
                ' channel 11, so the tab's channel comes back after it and 11 keeps no file name.
                Dim tabChannel As Integer = fileChannel
                showFilterTest("align")
                fileChannel = tabChannel : fileName(11, 0) = ""
            Case -20
                ' Click right of the text: the caret goes to the end of that line.
                mySendKeys("{END}", True)
            Case -22
                ' Click below the text: the caret goes to the end of the segment.
                mySendKeys("^{END}", True)
            Case -21
                ' After a special key, status bar and focus follow the new position.
                updateStatusBar()
                setActiveControl(True)
            Case -23
                ' Delete or Backspace hit a tag, or the segment was repaired: the caret is put
                ' back where it was.
                whichBrowser = "Target"
                myInvokeScript("setCaret", False, CStr(sCaret))
                setActiveControl(True)
            Case -27
                ' Create TM / glossary, asked for in the settings dialog.
                createNewFile()
            Case -37
                ' A segment was closed: progress bar and focus go back to the grid.
                If repaintProgressBar1 And catProgress Then refreshTranslationProgress()
                repaintProgressBar1 = False
                setActiveControl(False)
            Case -43
                ' Only holds setActiveControl off while set; clearing it is the follow-up.
            Case -121
                ' A file was dropped on the window (zh(0)).
                processDragDrop()
            Case -313
                ' The command chosen in DataGridView2.
                processDGVcellMouseUp()
            Case Else
                Dim mtSaved As Integer = mtChannel
                ' Pre-MT of an imported document (channel 20) runs in the background: the next
                ' chunk is sent, or the answer aligned into the .ali cache.
                If (Len(sourceChunkToMT) > 2 Or MTstatus(20) = 2) And Not isDoingEvents Then
                    catTool.preMachineTranslate(False)
                    mtChannel = mtSaved
                    Timer1.Start()
                    timerIsStarted = True
                End If
                If Not WebBrowserTarget.Visible Then Exit Sub
                theKey = timedKeyCode
                timedKeyCode = 0
                If theKey > 1000 Then
                    ' Keys for the suggestion list, queued with 1000 added.
                    processMutedKeys(theKey - 1000)
                ElseIf theKey = Keys.Escape Then
                    ' Escape closes the segment; timedKeyCode 27 drops the changes.
                    timedKeyCode = 27
                    catTool.endTranslation()
                    timedKeyCode = 0
                    Exit Sub
                ElseIf theKey = Keys.Up Or theKey = Keys.Down Then
                    ' Alt+Up / Alt+Down, queued by previewTargetKeys.
                    processSpecialKeys(theKey, eAlt, eControl, eShift)
                End If
                If Not WebBrowserTarget.Visible Then Exit Sub
                ' An MT answer asked for when the segment opened (status 2) is read, and shown once
                ' it has arrived, as F6 does (the status bar counts the seconds meanwhile).
                For ch As Integer = 0 To 19
                    If MTstatus(ch) = 2 And Not isDoingEvents Then
                        mtChannel = ch
                        getMachineTranslate()
                        ' the list's rows set blockEvents, which would drop every key of the editor afterwards
                        If Len(mtTUs(ch)) > 0 Then catTool.showTUsinPopup(True) : blockEvents = False
                    End If
                Next
                mtChannel = mtSaved
                If repaintProgressBar1 Then
                    repaintProgressBar1 = False
                    If catProgress Then refreshTranslationProgress()
                End If
                If needToTestAutoSuggest Then
                    needToTestAutoSuggest = False
                    processAutoComplete()
                End If
                ' Dictation: commands spoken into the target are looked for at each tick.
                If dictationMode Then catTool.dictationProcess()
                ' QA in the tape runs when the target changed, at most every 2 seconds.
                If (qaFullInTape Or (catMinimalSetup And catMinimalQAinTape)) And Now.TimeOfDay.TotalSeconds > qaTimerInSeconds + 2 Then
                    webBrowserTargetSegmentHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
                    targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(webBrowserTargetSegmentHTML)
                    If targetAsSeenInBrowser <> oldQAtarget Then
                        oldQAtarget = targetAsSeenInBrowser
                        qaTimerInSeconds = Now.TimeOfDay.TotalSeconds
                        catTool.runAllQA(False)
                        QAformRefresh()
                    End If
                End If
                If needsFocusToTarget Then
                    needsFocusToTarget = False
                    setActiveControl(True)
                End If
                Timer1.Interval = 150
                Timer1.Start()
                timerIsStarted = True
        End Select
    End Sub

End Class
