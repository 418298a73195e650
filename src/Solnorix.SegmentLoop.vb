Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Steps through segments according to autoMode (1 assist, 2/3/4 scroll-driven, 6 QA). It
    ''' leaves on cancel, at the end of the file or at the last line, then restores the wrapped
    ''' editor view and saves the block and the file.
    ''' </summary>
    Public Sub loopSegments()

        ' we try to loop the segments in the "normal" condition each time a single
        ' segment is edited, by manipulating the keyboard.

        Dim i, looper, current As Integer
        Dim isScrolling As Integer
        looper = 0

        blockEvents = False
        vbBusy = False
        dgvCellEditing = 0

        busformReturn = MsgBoxResult.Ignore
        If flObject(fileChannel).bStatus = 0 Then
            g.openBinaryFile(False)
        End If
        ' Establish that there is no file name to be added to screen prompts
        docSourceXLIFF = ""
        statusPrefix = ""
        fileLastTU = 0

        ' Hide the progress bar while we edit - not using it
        ProgressBar1.Visible = False
        LabelProgress.Visible = False

        ' shut off any MT
        For mtChannel = 0 To 19
            If g.isMTactive(mtChannel) Then
                MTtimer(mtChannel) = 0
                flObject(mtChannel).bDataReturn = Nothing
                MTstatus(mtChannel) = 1
            End If
            mtTUs(mtChannel) = ""
            tmTUs(mtChannel) = ""
        Next mtChannel

        sourceAsSeenInBrowser = ""
        targetAsSeenInBrowser = ""

        ' In browser view, auto modes 2, 3 and 6 only finalize the cell and return at once. None
        ' of the cleanup, save or rewrite below the loop runs in that case.
        If WebBrowserTarget.Visible = True Then 'its in browser view; its a different process.
            makeGridView2Visible(False)
            If autoMode = 2 Or autoMode = 3 Or autoMode = 6 Then 'we started with auto-pretranslate, commit, or reviewer's letters
                finalizeCell(True)
                autoMode = 0
                Exit Sub
            End If
        Else
            ' fnPtr(fileChannel, 4) and wrap mode are set here for the loop and set back after it;
            ' the two settings stay paired.
            fnPtr(fileChannel, 4) = 0
            DGV.RowTemplate.Height = uiFont.Size * 2.7

            ' jumping source lines - do not wrap - assure this is set
            DGV.RowsDefaultCellStyle.WrapMode = Windows.Forms.DataGridViewTriState.False

            suspendDisplay = False
            displayEditorPage(False, False)
            Dim autoModeFlag As Integer = 0
            If autoMode = 2 Or autoMode = 3 Or autoMode = 6 Then
                ' we started with auto-pretranslate or auto-commit
                blockEvents = False
                vbBusy = False
                scrollToStart()

                autoModeFlag = 1

            End If
            ' In mode 6 the grid is not put into cell edit. autoModeFlag stops a second scroll to
            ' the start after the one already done above.
            If autoMode <> 6 Then enterCellEdit() Else If autoModeFlag = 0 Then scrollToStart()
            Me.Refresh()
        End If

        If autoMode = 1 Then
            DGV.Select()
            DGV.Focus()
            g.waitMilliSeconds(1, True)
        End If

        While True
            suspendDisplay = True
            vbBusy = False
            current = fnPtr(fileChannel, 9)

            If autoMode = 99 Then
                resetTwoDimStringArray(tagList, 0)
                resetTwoDimStringArray(regularTags, 0)
                resetTwoDimStringArray(tagList, 100)

                resetStringArray(tmTUs, -1, False)
                resetStringArray(mtTUs, -1, False)
                tmTUs(21) = ""
                mtTUs(21) = ""
                tmTUs(22) = ""
                mtTUs(22) = ""

                resetStringArray(foundEntries, -1, False)
            End If

            gloCandidates(0) = ChrW(4)
            gloCandidates(1) = ChrW(4)
            qagloCandidates = ""

            catListOfTMmatches = ""
            catListOfTargets = ChrW(5)
            catFoundTUs = 0
            acDoubleHeight = 0
            catTopRatedTU = 0

            If autoMode = 6 Then
                ' current line - we are going to set off a test for QA issues.

                currentSegmentID = DGV.Rows(fnPtr(fileChannel, 0)).Cells(0).Value.ToString
                sourceAsSeenInBrowser = DGV.Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value.ToString
                targetAsSeenInBrowser = DGV.Rows(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value.ToString
                If InStr(sourceAsSeenInBrowser, vbCr) + InStr(targetAsSeenInBrowser, vbCr) > 0 Then
                    g.ListReplace(sourceAsSeenInBrowser, vbCr & "," & vbLf & ":", CompareMethod.Binary)
                    g.ListReplace(targetAsSeenInBrowser, vbCr & "," & vbLf & ":", CompareMethod.Binary)
                End If
                sourceAsSeenInBrowser = sourceAsSeenInBrowser.Trim
                targetAsSeenInBrowser = targetAsSeenInBrowser.Trim
                oldQAtarget = targetAsSeenInBrowser

                qagloCandidates = ""
                ' we need to build up two different lists of words - as many from each glossary (up to ten in this context)
                ' as needed.
                ' we need to do this since the search is most likely to pick up more matches the shorter the list of words is.
                ' add up any good glo results.
                ' there should be either one or two qqq (item separator here) at beginning and end of list.
                If qaVerifyTerminology Or qaVerifyProperNames Then ' we need to scan for any terms 
                    catTool.getWordsFromString(sourceAsSeenInBrowser)
                End If
                If qaVerifyTerminology Then
                    whichGlo = 0
                    ' whichGlo takes only the values 0 and 1. In minimal setup only the first
                    ' glossary is scanned. Otherwise an unused Glo1 is skipped and an unused Glo2
                    ' ends the scan.
                    Do
                        If catMinimalSetup Then ' minimal setup: only the first glossary, and only if it is used
                            If Not catMinimalUsesGlo And whichGlo = 0 Then Exit Do
                            If whichGlo = 1 Then Exit Do
                        Else ' we check for individual use of Glo1 and Glo2
                            If Not userUsesGlo1 And whichGlo = 0 Then whichGlo = 1
                            If Not userUsesGlo2 And whichGlo = 1 Then Exit Do
                        End If


                        ' go through the list of words and add them to qagloCandidates list if found.
                        For i = 0 To srcWords.Length - 1 ' This might well be TOO MUCH
                            ' Words of one or two characters are never looked up.
                            If srcWords(i).Length > 2 Then ' skip short "words"
                                catTool.findWordInGlossary(i)
                            End If
                        Next i
                        ' now, if we are in a situation where both glos are active, we must change glo to the other condition,
                        ' check it
                        whichGlo = whichGlo + 1
                    Loop While whichGlo <= 1

                End If

                catTool.runAllQA(False)

                ' runAllQA resets autoMode to 0, so it is set back to 6 to keep the QA pass going.
                autoMode = 6 ' it was changed to zero by runAllQA
                ' The next line is chosen before scrolling, so pressing ESC leaves the pointer on
                ' a line not yet checked.
                fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 1) ' we're set up to test the next line and scroll down in case the user presses ESC
                ' Not past the last segment: that step pages forward, and a page that would start within
                ' 100 characters of the block's end starts at the top again (displayEditorPage).
                If Not weHitTheLastLine() Then scrollSmallDown()
            End If

            If autoMode = 4 Or autoMode = 2 Or autoMode = 3 Then
                processSpecialKeys(40, True, False, False)
                ' Stop when the down-arrow step left the line pointer unchanged at the end of the
                ' file, or moved it backwards; otherwise pretranslate and commit would loop
                ' forever on the last segment.
                If fnPtr(fileChannel, 9) = current AndAlso (InStr(statusPrefix, "End of file!  ") > 0 Or fileLastTU = 2) OrElse fnPtr(fileChannel, 9) < current Then Exit While
                ' leave the "Translated TU # __ of __" in the ready for translation prefix - in case File is saved, then shown translated.
            End If

            If autoMode = 1 Then ' translation assist
                vbBusy = False
                DGV.Select()
                DGV.Focus()
                g.waitMilliSeconds(1, True)
                ' we should stop before entering new info if the current entry gets a tm less than the amount specified:
                ' global is: autoFuzzyThreshold
                i = safeIntVal(Mid(tmTUs(0), 4, 3))
                ' The three characters from position 4 of the best TM entry are read as the match
                ' score. Assist stops at the first segment scoring below autoFuzzyThreshold, or on
                ' Cancel.
                If i < autoFuzzyThreshold Or busformReturn = MsgBoxResult.Cancel Then Exit While

                ' isScrolling is reused here as an offset into tmTUs(0). With an empty target cell
                ' the fields start after the first ChrW(3); otherwise they start after the first
                ' character.
                If Len(DGV.Rows(fnPtr(fileChannel, 0)).Cells(2).Value.ToString) < 1 Then
                    isScrolling = InStr(tmTUs(0), ChrW(3))
                Else
                    isScrolling = 1
                End If
                zh = Split(Mid(tmTUs(0), isScrolling + 1), vbTab)
                If zh.Length < 7 Or thisEntry Is Nothing Then thisEntry = ""
                ' An entry shorter than 2 characters gives nothing to insert, so this segment is
                ' skipped.
                If thisEntry.Length < 2 Then isScrolling = 0

                If isScrolling > 0 Then
                    thisEntryBeforeEdit = thisEntry
                    newTargetAsSeenInBrowser = catTool.convertWFCtagsToXLIFF(zh(6))
                    ' A "false" return means that the tags were successfully matched.
                    ' A "true" return usually means that glossary tags are the culprit - 
                    ' we will exit the loop, and try it again after "TRG" is fixed, and in browser view.
                    If catTool.verifyTags(False) Then Exit While
                End If

                If isScrolling > 0 Then
                    insertTargetIntoThisEntry()
                    newTargetAsSeenInBrowser = removePlusToolsTags(newTargetAsSeenInBrowser, False)
                    ' isScrolling is reused again, as the target column: hidden segment numbers
                    ' only hide column 0, so it is the same column either way.
                    isScrolling = gridTargetIdx
                    setDGVcellValue(fnPtr(fileChannel, 0), isScrolling, newTargetAsSeenInBrowser)
                    updateLineInBlockAndDisk()
                End If

                ' we want to allow the user to touch the screen or down arrow during auto-translate.
                ' keep going until we press ESC, we reach the bottom of the screen, or
                ' we reach the end of the file.

                ' hide display updates during auto-translate:
                suspendDisplay = True
                blockEvents = True
                vbBusy = True

                i = busformReturn ' save this off - scrollSmallDown triggers a duplicate button press
                scrollSmallDown()
                blockEvents = False
                vbBusy = False

                If InStr(statusPrefix, "End of file!  ") > 0 Or fileLastTU <> 0 Then Exit While

                enterCellEdit()
                busformReturn = i ' restore the saved value
            End If
            suspendDisplay = False
            blockEvents = False
            vbBusy = False
            ' Redraw the grid only every 11th pass (looper 0, 11, 22…) because the display is
            ' suspended in between.
            If looper Mod 11 = 0 Then DGV.Refresh()

            suspendDisplay = False
            blockEvents = False
            vbBusy = False
            If progressBarShown And InStr(timeStpProgress, Date.Now.ToString("mmss")) = 0 Then
                ' "If" stmnt prevents oscillation of progress bars if displayEditorPage was triggered

                If flObject(fileChannel).bFileLenChars > 0 Then
                    isScrolling = CInt(((flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9)) / flObject(fileChannel).bFileLenChars) * 100)
                Else
                    isScrolling = 0
                End If
                refreshProgressBar(isScrolling, "Line " & looper & "      " & Str(isScrolling) & "%")
            End If

            g.waitMilliSeconds(1, True) ' provide a moment of breathing room for the keyboard input to register (also, response to "busy" screen)

            If busformReturn = MsgBoxResult.Cancel Or busformReturn = MsgBoxResult.No Then ' We exit if we have gotten a cancel, no from "busy and wait" call
                If autoMode <> 1 Then WfMessageBox("The operation was cancelled, but changes made before cancellation remain.", MsgBoxStyle.OkOnly, "+Tools")

                ' looper -15 marks a cancel and suppresses the completion messages; -16 marks that
                ' the last line was reached.
                looper = -15
                Exit While
            End If
            ' if we reach the last line of the block the end of translation unit
            ' has been reached -> break out of the loop.
            If weHitTheLastLine() Then
                catTool.endTranslation()
                fileLastTU = 0
                scrollToEnd(False) ' update on the browser...
                DGV.Refresh()

                looper = -16
                Exit While
            End If

            looper += 1

        End While
        If progressBarShown Then
            g.closeForm(My.Forms.progressBar)
            progressBarShown = False
        End If

        fnPtr(fileChannel, 4) = 1
        DGV.RowTemplate.Height = uiFont.Size * 2.7

        ' display wrapped.
        DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True

        displayEditorPage(True, False)
        statusPrefix = ""

        WebBrowserTarget.Visible = False
        WebBrowserSource.Visible = False
        dgvCellEditing = 0

        catShowHideUI()

        If autoMode = 1 Then ' There are no pre-established conditions in this case, but we always want to do it
            autoMode = 0
            If busformReturn <> MsgBoxResult.Cancel Then
                ' A synthetic Back+Space+Alt key event is sent to the grid's KeyDown handler after
                ' assist ends, unless it ended on Cancel.
                Dim assistEndKey As New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Back Or System.Windows.Forms.Keys.Space Or System.Windows.Forms.Keys.Alt)
                DGV_KeyDown(DGV, assistEndKey)
            End If
            busformReturn = MsgBoxResult.Ok
        End If

        If looper <> -15 Then 'no announcements if the operation was cancelled
            If autoMode = 2 Then WfMessageBox("""Pretranslation"" has been completed", MsgBoxStyle.OkOnly, "+Tools")
            If autoMode = 3 Then WfMessageBox("""Commit all"" has been completed", MsgBoxStyle.OkOnly, "+Tools")
        End If

        autoMode = 0
        ' The bar hidden for the loop shows the counters again: the timer's refresh after the last
        ' segment may have come while autoMode held (a message above was open).
        If catProgress Then refreshTranslationProgress()

        ' A dirty level of 20 forces saveBlockIfneeded to write the block. The flag is cleared
        ' only after the binary file has been rewritten.
        catBlockIsDirty = 20 ' force this through
        saveBlockIfneeded(True)
        'LEAVE this as is - no variations.
        g.reWriteBinaryFile()
        catBlockIsDirty = 0

        suspendDisplay = False
        blockEvents = False
        vbBusy = False

    End Sub

    ' sets the value of one cell of the DGV.
    Public Sub setDGVcellValue(iRow As Integer, iCol As Integer, theValue As String)
        ' Exit if the call is invalid - a value of -1 is used in cases where nothing is to be set.
        If iRow > -1 And iRow < dgvRowCount Then
            If iCol > -1 And iCol < DGV.Columns.Count Then
                Try
                    DGV.Rows(iRow).Cells(iCol).Value = theValue
                Catch ex As Exception
                    If isDebugger Then WfMessageBox("Error setting cell value", MsgBoxStyle.OkOnly, "+Tools")
                End Try
            End If
        End If
    End Sub

    ' DGV Refresh
    Public Sub updateOneRow()
        ' update a row - no CELLENTER = a refresh functionality
        ' no CELLENTER is actually slower than this one!
        getTUfieldsReadyForDisplay() ' updates thisEntry
        ' Writes source, target and entry into the current row only. Failures are silent outside
        ' the debugger.
        Try
            DGV.Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value = tuFields(tuSourceIdx)
            DGV.Rows(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value = tuFields(tuTargetIdx)
            DGV.Rows(fnPtr(fileChannel, 0)).Tag = thisEntry
        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error cell value", MsgBoxStyle.OkOnly, "+Tools")
        End Try
    End Sub

    ''' <summary>
    ''' theKey is ByRef. Keys 40 (down) and 38 (up) past the last or first segment end translation,
    ''' and the key is set to 0 so the caller drops it.
    ''' </summary>
    Public Sub warnIfStartEndOfDocument(ByRef theKey As Integer)

        If (InStr(statusPrefix, "of file!  ") > 0 Or fileLastTU <> 0) And (theKey = 40 Or theKey = 38) Then
            Dim fin As Integer = 0
            If fileLastTU = 2 And theKey = 40 Then fin = 1
            If fileLastTU = 1 And theKey = 38 Then fin = 1

            If fin = 1 Then
                catTool.endTranslation()
                ' The save hint is shown only in manual mode, at the end of the file, and when the
                ' segment ID does not contain "1" in quotes.
                If autoMode = 0 And InStr(currentSegmentID, ChrW(34) & "1" & ChrW(34)) = 0 And fileLastTU = 2 And Not theKey = 38 Then
                    statusPrefix = "If translation is complete, review your document; use " & ctrlKey & "+S to save the translated file. "
                End If
                theKey = 0
                fileLastTU = 0
            End If
        End If
    End Sub

    ' 1.7.7 did not work with this type of button; so we modified the routine 
    '       to remove "ByVal button As button" and replace it with label
    ' - any imprint left from the button is removed by the button color grab.
    '   We flash the button when it is checked.  Since "Save" will not show the 
    '   status of a "checked button"
    Public Sub flashButton(theButton As Windows.Forms.Label)
        Dim rightButton As Windows.Forms.Label
        Dim oldColor As Color
        Dim oldLeft As Integer
        Dim oldTop As Integer
        Dim i As Single

        rightButton = theButton
        oldColor = rightButton.BackColor
        oldLeft = rightButton.Width
        oldTop = rightButton.Height
        rightButton.BringToFront()

        ' Single steps of 0.2 grow the label to three times its size and back, e.g. 40 wide goes
        ' to 120. oldLeft and oldTop hold width and height.
        For i = 1 To 3 Step 0.2
            rightButton.Width = (oldLeft * i)
            rightButton.Height = (oldTop * i)
            g.waitMilliSeconds(1, True)
            rightButton.Refresh()
        Next i
        For i = 3 To 1 Step -0.2
            rightButton.Width = (oldLeft * i)
            rightButton.Height = (oldTop * i)
            g.waitMilliSeconds(1, True)
            rightButton.Refresh()
        Next i

        ' The exact size is set again because float steps may not land on exactly 1.
        rightButton.Width = oldLeft
        rightButton.Height = oldTop
        rightButton.BackColor = oldColor

    End Sub

    Public Sub addTermsToGlossaries()

        If Len(tuFields(0)) > 1 And Len(tuFields(1)) > 0 Then
            addTermsToGlossary()
        End If

        Dim tmpPrefill As Integer
        ' tmpPrefill is a fresh local and is always 0 here, so only browser visibility decides.
        If WebBrowserTarget.Visible = True And tmpPrefill = 0 Then
            ' save the settings we are going to disrupt...
            Dim segHTML As String = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
            ' Key code 27 is in effect only during endTranslation, then reset to 0.
            timedKeyCode = 27
            busformReturn = MsgBoxResult.Ignore
            catTool.endTranslation()
            timedKeyCode = 0
            If catPrefill Then
                tmpPrefill = 1
            Else
                tmpPrefill = 0
            End If
            ' Prefill is off while the cell reopens so it does not overwrite the restored HTML.
            catPrefill = False

            enterCellEdit() ' reopen

            ' This is a comparison: tmpCatPrefill becomes True only if prefill was on.
            tmpCatPrefill = tmpPrefill = 1

            WebBrowserTarget.Document.GetElementById("segment").InnerHtml = segHTML

            setActiveControl(True)
        End If

    End Sub

End Class
