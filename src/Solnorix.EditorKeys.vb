' Turns keyboard and mouse events from the source and target browser editors, and from the
' suggestion grid DataGridView2, into shared form state that Timer1 acts on later. The preview
' handlers copy the key and its modifiers into eKeyboardCode, eControl, eAlt and eShift, then
' previewTargetKeys either handles the key directly, passes it to processSpecialKeys, or saves it
' in timedKeyCode for later. When the grid is visible, processMutedKeys handles Enter and the
' arrow keys by moving the row or column selection and pasting the chosen item. blockEvents,
' vbBusy and isPcom are raised while work runs and cleared at the end of each path. mySendKeys,
' CleanupToTM and loopAllSegments are helpers for sending keys and for batch runs over all
' segments.
Option Explicit On
Imports System.Net.NetworkInformation
Imports System.IO.Compression
Imports System.Security.Cryptography

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub WebBrowserTarget_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.HtmlElementEventArgs)
        ' 149 ms is kept when the click lands inside the measured text. Below or to the right of
        ' the text, the interval drops to 80 and a different timerFunctionNumber is queued.
        Dim newInterval As Integer = 149
        whichBrowser = "Target"
        If isRepairing Then
            isRepairing = False
            qaTimerInSeconds = Now.TimeOfDay.TotalSeconds
        End If

        ' When more than one character is selected, the selection is left as is and the timer is
        ' not restarted.
        If (Me.myInvokeScript("getSelTrg", True, "").Length > 1) Then Exit Sub
        If DataGridView2.Visible Then makeGridView2Visible(False)

        autoCompleteRootWord = Me.myInvokeScript("getLastTwoChars", True, "").Trim
        ' If the caret is among placeables, or there is no root word, the auto-suggest check is
        ' flagged. Otherwise the root word is cleared.
        If Me.amongPlaceables() Or autoCompleteRootWord.Length < 1 Then
            If Not DataGridView2.Visible Or acListType = 1 Then
                needToTestAutoSuggest = True
            End If
        Else
            autoCompleteRootWord = ""
        End If

        Call updateStatusBar()
        ' A click within 5 pixels of the left edge counts as going to the start of the line. Home
        ' is sent, and Up as well when the click is within the first 1.3 line heights. The handler
        ' then returns without restarting Timer1.
        If e.MousePosition.X < 5 Then
            mySendKeys("{HOME}", True)
            If e.MousePosition.Y < dgvLineHeightPixels * 1.3 Then mySendKeys("{UP}", True)
            setActiveControl(True)
            Exit Sub
        End If

        Timer1.Stop()
        timerIsStarted = False
        ' The visible-tag form of the segment is also saved in oldQAtarget, so later steps have a
        ' baseline to compare against.
        webBrowserTargetSegmentHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
        targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(webBrowserTargetSegmentHTML)
        oldQAtarget = targetAsSeenInBrowser

        Dim theTranslation As String
        ' Tagged segments are converted to their display form first, so the measured size matches
        ' what the user sees.
        If srcHasTags Then
            theTranslation = tagXLIFFSegment_To_Display(targetAsSeenInBrowser, 100, 0, False)
        Else
            theTranslation = targetAsSeenInBrowser
        End If
        ' When fnPtr(fileChannel, 10) returns 1, a line break is put in front of the text, which
        ' adds one line to the measured height.
        If fnPtr(fileChannel, 10) = 1 Then theTranslation = vbCrLf + theTranslation
        Me.gridLabelTestSize.MaximumSize = New Size(WebBrowserTarget.Width, 256)
        Dim teSize As Size = getTestSize(theTranslation, WebBrowserTarget.Width, 256)

        ' Example: text measured 40 px high, click at Y=50. Since 50 > 46, the interval becomes 80
        ' and function -22 is queued. A click at Y=30, X=200 on text 180 px wide gives 190 > 180,
        ' so function -20 is queued instead.
        If e.MousePosition.Y > teSize.Height + 6 Then
            newInterval = 80
            timerFunctionNumber = -22

        ElseIf e.MousePosition.X * 0.95 > teSize.Width Or newInterval = -1 Then
            newInterval = 80
            timerFunctionNumber = -20
        End If

        ' The root word is set to a single space before the timer restarts.
        autoCompleteRootWord = " "
        Timer1.Interval = newInterval
        Timer1.Start()
        timerIsStarted = True
    End Sub

    Public Sub WebBrowserSource_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Dim wasProcessed As Boolean
        If isProcessCmdKey Then Exit Sub
        whichBrowser = "Source"
        ' Nothing happens while a deferred key is waiting in timedKeyCode or while the busy or
        ' blocking flags are set.
        If timedKeyCode <> 0 Or vbBusy Or blockEvents Then Exit Sub

        Timer1.Stop()
        timerIsStarted = False

        ' The key state is copied into shared fields because previewTargetKeys and
        ' processSpecialKeys read these fields, not the event arguments.
        eControl = e.Control
        eAlt = e.Alt
        eShift = e.Shift
        eKeyboardCode = e.KeyCode


        ' Ctrl+Alt+T without Shift goes straight to processSpecialKeys.
        If eKeyboardCode = 84 And (eControl And eAlt) And Not eShift Then
            processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
            wasProcessed = True
        End If


        ' Ctrl+C without Alt copies the source selection to the clipboard, but only when the
        ' script returns text.
        If eKeyboardCode = 67 And eControl And Not eAlt Then
            Dim sel As String = Me.myInvokeScript("getSelSrc", True, "")
            If sel IsNot Nothing AndAlso Len(sel) > 0 Then My.Computer.Clipboard.SetText(sel)
            If e.Control And e.Alt Then
                runCatConcordance()
            End If
            wasProcessed = True
        End If


        ' Ctrl+Alt+A calls runAIterminology.
        If eKeyboardCode = 65 AndAlso e.Control And e.Alt Then
            runAIterminology()
            wasProcessed = True
        End If

        ' Ctrl+Alt+C calls runCatConcordance.
        If eKeyboardCode = 67 Then
            If e.Control And Not e.Alt Then
                Dim sel As String = Me.myInvokeScript("getSelSrc", True, "")
                If sel IsNot Nothing AndAlso Len(sel) > 0 Then My.Computer.Clipboard.SetText(sel)
            End If
            If e.Control And e.Alt Then
                runCatConcordance()
                wasProcessed = True
            End If
        End If

        ' Escape is stored as a deferred key and kept from reaching the browser as an input key.
        If eKeyboardCode = Keys.Escape Then
            timedKeyCode = Keys.Escape
            e.IsInputKey = False
            wasKeyProcessed = True
        End If

        ' Function 91 is queued at most once per two seconds, measured by the seconds since
        ' midnight.
        If Now.TimeOfDay.TotalSeconds > keyTimerInSeconds + 2 Then
            keyTimerInSeconds = Now.TimeOfDay.TotalSeconds
            timerFunctionNumber = 91
        End If

        ' Other Ctrl or Alt combinations go to previewTargetKeys, which sets whichBrowser to
        ' "Target".
        If (eControl Or eAlt) AndAlso Not wasProcessed Then previewTargetKeys()
        ' A 15 ms interval lets the queued timer work run almost at once.
        Timer1.Interval = 15
        Timer1.Start()
        timerIsStarted = True

        blockEvents = False
        vbBusy = False
        isPcom = False
    End Sub


    Public Sub WebBrowserTarget_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        ' isPreviewKeyDown guards against re-entry. A nested call drops its key and only puts
        ' focus back on the control.
        If isPreviewKeyDown Then
            eKeyboardCode = 0
            setActiveControl(True)
            Exit Sub
        End If

        isPreviewKeyDown = True

        If isRepairing Then
            isRepairing = False
            qaTimerInSeconds = Now.TimeOfDay.TotalSeconds
        End If

        eControl = e.Control
        eAlt = e.Alt
        eShift = e.Shift
        eKeyboardCode = e.KeyCode
        ' Codes 16 to 18 are the Shift, Control and Alt keys pressed on their own, so they are
        ' ignored.
        If eKeyboardCode > 15 And eKeyboardCode < 19 Then
            eKeyboardCode = 0
            isPreviewKeyDown = False
            Exit Sub
        End If
        ' Delete: if the script reports no defined selection ("X"), Left is sent first to set a
        ' caret. The caret position goes into sCaret, and the script deletes. A "TAG" result
        ' queues function -23.
        If eKeyboardCode = 46 Then
            Dim sel = Me.myInvokeScript("isSelUndefined", True, "")
            If sel = "X" Then
                mySendKeys("{LEFT}")
                waitMilliSeconds(10, False)
            End If

            Dim caretText As String = Me.myInvokeScript("getCaret", True, "")
            sCaret = safeIntVal(caretText)

            Dim delres As String = Me.myInvokeScript("deleteKey", True, "")
            If delres = "TAG" Then
                timerFunctionNumber = -23
            End If

            blockEvents = False
            eKeyboardCode = 0
            e.IsInputKey = False
        End If


        ' Backspace works like Delete above but sends Right instead of Left, and calls the
        ' backspace script.
        If eKeyboardCode = 8 Then
            eKeyboardCode = 0
            e.IsInputKey = False
            Dim sel = Me.myInvokeScript("isSelUndefined", True, "")
            If sel = "X" Then
                mySendKeys("{RIGHT}")
                waitMilliSeconds(10, False)
            End If

            Dim caretText As String = Me.myInvokeScript("getCaret", True, "")
            sCaret = safeIntVal(caretText)

            Dim backres As String = Me.myInvokeScript("backspaceKey", True, "")
            If backres = "TAG" Then
                timerFunctionNumber = -23
            End If
            eKeyboardCode = 0
            e.IsInputKey = False
        End If

        ' When a key is already deferred or the form is busy, this key is dropped and focus goes
        ' back to the control.
        If timedKeyCode <> 0 Or vbBusy Or blockEvents Then
            eKeyboardCode = 0
            isPreviewKeyDown = False
            setActiveControl(True)
            Exit Sub
        End If

        Timer1.Interval = 15
        Timer1.Stop()
        timerIsStarted = False
        isPreviewKeyDown = True
        Call previewTargetKeys()
        If wasKeyProcessed Then e.IsInputKey = False
        If Timer1.Interval <> 148 Then Timer1.Interval = 15
        Timer1.Start()
        timerIsStarted = True
        needsFocusToTarget = True
        isPreviewKeyDown = False
    End Sub

    ''' <summary>
    ''' Reached for Ctrl without Alt. Z calls the undoEdit script and Y calls redoEdit. A, C, V and
    ''' X go to processSpecialKeys, whose result becomes wasKeyProcessed.
    ''' </summary>
    Public Sub processBrowserShortcuts()
        If eKeyboardCode = 90 Then
            Me.myInvokeScript("undoEdit", False, "")
            wasKeyProcessed = True
            autoCompleteRootWord = ""
            eKeyboardCode = 0
            needsFocusToTarget = True
        End If
        If eKeyboardCode = 89 Then
            Me.myInvokeScript("redoEdit", False, "")
            wasKeyProcessed = True
            autoCompleteRootWord = ""
            eKeyboardCode = 0
            needsFocusToTarget = True
        End If
        ' Checks membership by padding the code with spaces: 86 becomes " 86 " and is found. The
        ' padding stops a code such as 6 from matching inside 86.
        If InStr(" 65 67 86 88 ", " " & eKeyboardCode & " ") > 0 Then
            wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
        End If
    End Sub

    Public Sub previewTargetKeys()
        whichBrowser = "Target"
        ' Ctrl without Alt tries the editor shortcuts first and skips the rest when one of them
        ' handled the key.
        If Not eAlt And eControl Then
            processBrowserShortcuts()
            If wasKeyProcessed Then
                needsFocusToTarget = True
                GoTo finish
            End If
        End If

        If eAlt Or eControl Then
            ' Ctrl+Shift+Space asks through showHelp. On OK it pastes the shown character, sets
            ' list type 2, queues function 88 and sets the 148 ms interval that the caller keeps.
            If (eShift And eKeyboardCode = Keys.Space And (eControl And Not eAlt) = True) AndAlso _
            showHelp(35, "Special characters", "Insert a non-breaking space?", MsgBoxStyle.OkCancel, "") = MsgBoxResult.Ok Then
                acListType = 2
                wasKeyProcessed = True
                autoCompleteRootWord = "⚬"
                catTool.pasteTextAtCursor("⚬")
                timerFunctionNumber = 88
                Timer1.Interval = 148

            ElseIf Not eAlt And InStr(" 71 77 ", " " & eKeyboardCode & " ") > 0 Then
                timedKeyCode = 0
                wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)

            ElseIf Not eControl Then
                ' Alt+Space turns on autocomplete in the script, clears the grid, sets list type 1
                ' and opens the popup with no translation units shown.
                If eAlt And eKeyboardCode = Keys.Space Then
                    Me.myInvokeScript("turnOnAC", False, "")
                    DataGridView2.Rows.Clear()
                    acListType = 1
                    catTool.showTUsinPopup(False)
                    catTool.showPopup(0)
                    wasKeyProcessed = True
                    GoTo finish

                ElseIf InStr(" 38 40 ", " " & eKeyboardCode & " ") > 0 Then
                    timedKeyCode = eKeyboardCode
                    wasKeyProcessed = True
                    GoTo finish

                ElseIf InStr(" 33 35 38 40 83 ", " " & eKeyboardCode & " ") > 0 Then
                    timedKeyCode = eKeyboardCode
                    wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                    GoTo finish

                End If


            ElseIf (eAlt And eControl) AndAlso (InStr(" 65 67 80 81 84 88 ", " " & eKeyboardCode & " ") > 0) Then
                processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
            End If

        Else 'neither alt nor control pressed
            ' In debug mode with tagged source, the character on the side the caret moves toward
            ' is recorded.
            If isDebugger And srcHasTags Then
                If eKeyboardCode = Keys.Right Then
                    prevChar = ""
                    thisChar = Me.myInvokeScript("thisChar", True, "")
                End If
                If eKeyboardCode = Keys.Left Then
                    thisChar = ""
                    prevChar = Me.myInvokeScript("prevChar", True, "")
                End If
            End If


            ' While the grid is visible, Tab acts as Enter. Enter and the arrow keys are deferred
            ' with 1000 added, so Down (40) becomes 1040, which keeps grid moves apart from editor
            ' keys.
            If DataGridView2.Visible Then 'Check if the Grid is visible
                If eKeyboardCode = Keys.Tab Then eKeyboardCode = Keys.Enter
                If InStr(" 13 37 38 39 40 ", " " & eKeyboardCode & " ") > 0 Then
                    timedKeyCode = eKeyboardCode + 1000
                    wasKeyProcessed = True
                    GoTo finish
                End If
            End If

            If eKeyboardCode = Keys.Escape Then
                timedKeyCode = Keys.Escape
                wasKeyProcessed = True
            End If

            If Not wasKeyProcessed Then
                autoCompleteRootWord = ""
                ' The list covers Up, Down, End, Home, PageUp, PageDown, Delete, F1–F4, F6 and F9.
                ' If processSpecialKeys queues no timer function, -21 is queued, except for F3,
                ' which also keeps isCase.
                If InStr(" 38 40 35 36 33 34 46 112 113 114 115 117 120 ", " " & eKeyboardCode & " ") > 0 Then
                    timerFunctionNumber = 0
                    If eKeyboardCode <> Keys.F3 Then isCase = 0
                    wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                    If timerFunctionNumber = 0 And eKeyboardCode <> Keys.F3 Then timerFunctionNumber = -21
                End If
                If acListType = 2 And DataGridView2.Visible And Not dictationMode Then makeGridView2Visible(False)
            End If
            If Not wasKeyProcessed Then
                isCase = 0
                needToTestAutoSuggest = True
            End If

            ' Typing and editing keys (space, backspace, delete and common punctuation) mark undo
            ' state to be saved and reset isCase.
            If InStr(" 32 8 46 186 187 188 190 222 223 224 ", " " & eKeyboardCode & " ") > 0 Then
                needToSaveUndos = True
                isCase = 0
            End If
        End If

' Every path ends here, so the busy and blocking flags are always cleared.
finish:
        If wasKeyProcessed Then needsFocusToTarget = True
        blockEvents = False
        vbBusy = False
        isPcom = False
    End Sub

    ''' <summary>
    ''' Keeps the first script block out of the formatting step by swapping it for a placeholder. A
    ''' line break is put before each "function " in it, and it is restored after the replacement
    ''' list has run on the markup.
    ''' </summary>
    Public Sub showBrowserDocument()
        Dim start, last As Integer
        Dim scriptBlocks, hidden As String
        editFreehand = WebBrowserTarget.DocumentText
        hidden = "iôî"
        scriptBlocks = grabPairedTag(editFreehand, "<script", 1, 1, False)
        editFreehand = Replace(editFreehand, scriptBlocks, hidden)
        scriptBlocks = Replace(scriptBlocks, "function ", vbNewLine + "function ")
        ' The replacement list is built by turning its marker sequence into line breaks before
        ' listReplaceSpecial applies it.
        listReplaceSpecial(editFreehand, Replace("<: $ùµ<,>:>$ùµ,$ùµ$ùµ:$ùµ,$ùµ$ùµ:$ùµ", "$ùµ", vbNewLine), CompareMethod.Binary)
        editFreehand = Replace(editFreehand, hidden, scriptBlocks)
        StripMultipleSpaces(editFreehand)
        Call trimWhiteSpaces(editFreehand, "", 0)

        ' Unless the form is cancelled, the text from the first div whose id starts with "segment"
        ' to the next "</div>" is written back to the target browser. Example: start 100, last 300
        ' gives length 206, which takes in the 6-character closing tag.
        showBusForm("http")
        If busformReturn <> MsgBoxResult.Cancel Then
            scriptBlocks = grabTagIfHasAttribute(editFreehand, "<div", " id=" + Chr(34) + "segment", False, CompareMethod.Text)
            start = InStr(1, editFreehand, scriptBlocks, CompareMethod.Text)
            If start > 0 Then
                last = InStr(start, editFreehand, "</div>", CompareMethod.Text)
                If last > start Then
                    scriptBlocks = Mid(editFreehand, start, last - start + 6)
                    catTool.writeIntoWebBrowser(scriptBlocks, WebBrowserTarget)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the row of the first selected cell. With no selection, or on any exception, it
    ''' returns 0, which cannot be told apart from the first row.
    ''' </summary>
    Public Function getSelectedCellRowIndex(theGrid As DataGridView) As Integer
        Try
            If theGrid.SelectedCells.Count > 0 Then
                getSelectedCellRowIndex = theGrid.SelectedCells(0).RowIndex
            Else
                getSelectedCellRowIndex = 0
            End If
        Catch ex As Exception
            getSelectedCellRowIndex = 0
        End Try

    End Function

    ''' <summary>
    ''' An index out of range returns "". An empty tag gets one retry in another column: column 0 if
    ''' colIdx &gt; 0, otherwise column 1. For example, (3, 2) empty retries (3, 0). The range
    ''' checks run again on the retry, and x stops a second retry.
    ''' </summary>
    Public Function getDgv2Tag(rowIdx As Integer, colIdx As Integer) As String
        Dim x As Integer
        getDgv2Tag = ""
        Do

            If rowIdx < 0 Or rowIdx >= DataGridView2.Rows.Count Then
                Return ""
            End If
            If colIdx < 0 Or colIdx >= DataGridView2.Columns.Count Then
                Return ""
            End If

            If DataGridView2.Rows(rowIdx).Cells(colIdx).Tag Is Nothing Then
                getDgv2Tag = ""
            Else
                getDgv2Tag = DataGridView2.Rows(rowIdx).Cells(colIdx).Tag.ToString()
            End If
            If Len(getDgv2Tag) < 1 And x = 0 Then
                If colIdx > 0 Then colIdx = 0 Else colIdx = 1
                x = 1
            Else
                Exit Do
            End If
        Loop
    End Function

    Public Function processMutedKeys(ByVal theKey As Integer) As Boolean
        processMutedKeys = False
        Dim t, itemPos As Integer, theTU, theItem As String
        theItem = ""

        ' The row index is refreshed from the grid's selection before any key is handled.
        If DataGridView2.Visible Then dgv2RowIdx = getSelectedCellRowIndex(DataGridView2)

        Select Case theKey

            Case 13
                If DataGridView2.Visible Then
                    blockEvents = False
                    If DataGridView2.CurrentCell IsNot Nothing Then
                        dgvCell.Y = DataGridView2.CurrentCell.RowIndex
                        dgvCell.X = DataGridView2.CurrentCell.ColumnIndex
                    End If
                    thisCurrentPasteTU = getDgv2Tag(dgvCell.Y, dgvCell.X)
                    theItem = thisCurrentPasteTU

                    ' For a tag with Chr(3) after position 1, the text before it is kept and its
                    ' first six characters are dropped. Anything up to and including gloArrow is
                    ' then removed. Example: "abcdefWord" plus Chr(3) and more becomes "Word".
                    t = InStr(theItem, Chr(3))
                    If t > 1 Then
                        theItem = Mid(theItem, 1, t - 1)
                        theItem = Mid(theItem, 7)
                    End If
                    t = InStr(theItem, gloArrow)
                    If t > 0 Then theItem = Mid(theItem, t + gloArrow.Length)
                    If InStr(theItem, lessThan) > 0 Then autoCompleteRootWord = "<"
                    catTool.pasteTextAtCursor(theItem)
                    ' blockEvents stays raised only until the shared reset at the end of this
                    ' function.
                    blockEvents = True
                    ' List type 2 closes the grid after a paste. Other lists select the row again,
                    ' clamped to the last row.
                    If acListType = 2 Then
                        makeGridView2Visible(False)
                    Else
                        t = dgv2RowIdx
                        If t > DataGridView2.Rows.Count - 1 Then t = DataGridView2.Rows.Count - 1
                        If t > -1 Then dgv2RowIdx = t : DataGridView2.Rows(dgv2RowIdx).Selected = True
                    End If
                    autoCompleteRootWord = ""
                    processMutedKeys = True
                End If

            ' Up and Down wrap around: -1 goes to the last row and one past the end goes to 0.
            ' Items fill columns of 10, so itemPos = (column-1)*10 + row. With column 3, row 4 and
            ' 23 items, itemPos is 24 ≥ 23, so the row becomes 23 Mod 10 - 1 = 2.
            Case 38, 40
                If dgv2Column = 0 Or dgv2ItemCount < 10 Then dgv2Column = 1

                If theKey = 40 Then
                    dgv2RowIdx = dgv2RowIdx + 1
                Else
                    dgv2RowIdx = dgv2RowIdx - 1
                End If
                If dgv2RowIdx < 0 Then dgv2RowIdx = DataGridView2.Rows.Count - 1
                If dgv2RowIdx > DataGridView2.Rows.Count - 1 Then dgv2RowIdx = 0

                t = dgv2Column - 1
                itemPos = t * 10 + dgv2RowIdx
                If itemPos >= dgv2ItemCount And dgv2ItemCount > 0 Then
                    dgv2RowIdx = dgv2ItemCount Mod 10 - 1
                    If dgv2RowIdx < 0 Then dgv2RowIdx = 0
                End If

                ' For list type 1, the column is set to 0 after the position check.
                If acListType = 1 Then dgv2Column = 0
                isGridBusy = True
                blockEvents = True
                vbBusy = True
                If dgv2RowIdx < DataGridView2.Rows.Count Then
                    ' A grid with a single row is closed instead of being moved through.
                    If DataGridView2.Rows.Count = 1 Then
                        makeGridView2Visible(False)

                    Else
                        selectDGV2cell()
                        theTU = getDgv2Tag(dgv2RowIdx, dgv2Column)
                        ' When Chr(3) sits after position 7, the text between Chr(3) and the next
                        ' Chr(2), or the end, goes through getTUparams and is shown in the status
                        ' bar.
                        t = InStr(theTU, Chr(3))
                        Dim secondPos As Integer = 0
                        If t > 0 Then
                            secondPos = InStr(theTU, Chr(2))
                            If secondPos = 0 Then secondPos = Len(theTU) + 1
                            If t > 7 Then
                                theTU = Mid(theTU, t + 1, secondPos - t - 1)
                            End If
                            theTU = catTool.getTUparams(theTU, False)
                            ToolStripStatusLabel1.Text() = theTU
                        End If
                    End If
                End If
                processMutedKeys = True

            Case 37, 39
                ' Left and Right work only for list type 2 with at least 10 items. The column
                ' wraps between 1 and dgv2ColIdx, and the row is clamped when the new column is
                ' shorter.
                If acListType = 2 And dgv2ItemCount > 9 Then
                    If dgv2Column = 0 Then dgv2Column = 1
                    If theKey = 39 Then
                        dgv2Column = dgv2Column + 1
                    Else
                        dgv2Column = dgv2Column - 1
                    End If
                    If dgv2Column < 1 Then dgv2Column = dgv2ColIdx
                    If dgv2Column > dgv2ColIdx Then dgv2Column = 1

                    t = dgv2Column - 1
                    itemPos = t * 10 + dgv2RowIdx
                    If itemPos >= dgv2ItemCount Then
                        dgv2RowIdx = dgv2ItemCount Mod 10 - 1
                        If dgv2RowIdx < 0 Then dgv2RowIdx = 0
                    End If
                    isGridBusy = True
                    blockEvents = True
                    vbBusy = True
                    theTU = getDgv2Tag(dgv2RowIdx, dgv2Column)
                    If Len(theTU) > 0 Then
                        t = InStr(theTU, Chr(3))
                        Dim secondPos As Integer = 0
                        If t > 0 Then secondPos = InStr(theTU, Chr(2))
                        If secondPos = 0 Then secondPos = Len(theTU) + 1
                        If t > 7 Then
                            theTU = Mid(theTU, t + 1, secondPos - t - 1)
                            theTU = catTool.getTUparams(theTU, False)
                            ToolStripStatusLabel1.Text() = theTU
                        End If

                        selectDGV2cell()
                    End If

                End If
                ' Returns True for the arrow keys even when the column did not change.
                processMutedKeys = True
        End Select
        ' All busy and blocking flags are cleared at the end, whichever key was handled.
        isGridBusy = False
        blockEvents = False
        vbBusy = False
        isPcom = False
        Return processMutedKeys
    End Function

    ''' <summary>
    ''' Selects either the cell or the whole row, depending on the grid's selection mode.
    ''' blockEvents is raised while the selection changes.
    ''' </summary>
    Public Sub selectDGV2cell()

        Dim oldBlockEvents As Boolean
        oldBlockEvents = blockEvents
        blockEvents = True
        If dgv2RowIdx <= DataGridView2.Rows.Count - 1 Then
            If DataGridView2.SelectionMode = DataGridViewSelectionMode.CellSelect Then
                If DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Visible Then
                    DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Selected = True
                End If
            Else
                If DataGridView2.Rows(dgv2RowIdx).Visible Then
                    DataGridView2.Rows(dgv2RowIdx).Selected = True
                    DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Selected = True
                End If
            End If
            blockEvents = oldBlockEvents
        End If
    End Sub

    ''' <summary>
    ''' Clears any deferred key, then saves the busy, blocking and grid-key flags and clears them,
    ''' so the keys sent are processed normally. The flags are restored afterwards, and isSendKeys
    ''' is set only while sending.
    ''' </summary>
    Public Sub mySendKeys(ByVal theKeys As String, Optional ByVal cursorInTarget As Boolean = False)
        timedKeyCode = 0
        Dim t, tt, d As Boolean
        t = vbBusy
        tt = blockEvents
        d = dgvKeyPressed
        isSendKeys = True
        vbBusy = False
        blockEvents = False
        dgvKeyPressed = False
        setActiveControl(cursorInTarget)
        waitMilliSeconds(2, False)
        SendKeys.Send(theKeys)
        waitMilliSeconds(2, False)
        ' A sequence of several braced keys, such as "{LEFT}{RIGHT}", gets an extra 10 ms to
        ' settle.
        If InStr(theKeys, "}{") > 0 Then waitMilliSeconds(10, False)
        vbBusy = t
        blockEvents = tt
        dgvKeyPressed = d
        isSendKeys = False
    End Sub

    ''' <summary>
    ''' After finalizing the open cell and going back to the start, a synthetic grid KeyDown with
    ''' combined key flags is sent. processSpecialKeys(38) with Alt is then called repeatedly until
    ''' fnPtr(fileChannel, 0) reaches dgvRowCount - 2 while fileLastTU is 2.
    ''' </summary>
    Sub CleanupToTM()
        Dim safety As Integer
        blockEvents = False
        vbBusy = False

        If WebBrowserTarget.Visible Then
            finalizeCell(True)
        End If

        scrollToStart()
        docSourceXLIFF = ""
        DGV_KeyDown(DGV, New KeyEventArgs(Keys.Down Or Keys.Back Or
                            Keys.Space Or Keys.Alt))

        Do
            If fnPtr(fileChannel, 0) >= dgvRowCount - 2 And fileLastTU = 2 Then
                catTool.endTranslation()
                fileLastTU = 0
                Exit Do
            End If

            ' safety only counts passes. From the second pass on, each pass makes an extra call
            ' with the display suspended, and the form is refreshed every 10 passes.
            If safety > 0 Then
                suspendDisplay = True
                vbBusy = False
                processSpecialKeys(38, True, False, False)
                suspendDisplay = True
                If safety Mod 10 = 0 Then
                    Me.Refresh()
                    waitMilliSeconds(1, True)
                End If
                suspendDisplay = False
            End If
            processSpecialKeys(38, True, False, False)

            safety = safety + 1
        Loop

        ' Once the loop ends, both editors are hidden and autoMode goes back to 0.
        statusPrefix = ""
        WebBrowserSource.Visible = False
        WebBrowserTarget.Visible = False
        catShowHideUI()
        autoMode = 0
    End Sub

    Sub loopAllSegments()
        ' Chooses the batch action from autoMode: 2 pre-translates, 3 commits to the TM, 6 runs
        ' QA, and 1 loops the segments. Only the early exit skips resetting modelessFormRunning
        ' and theJob.
        If autoMode = 2 Then 'Pre-translate
            setCatMinimalMT()
            ' Pre-translation stops with a message when MT is required but not enabled in the
            ' setup that catMinimalSetup selects.
            If catPretranslateToolWithMT AndAlso ((catMinimalSetup And Not catMinimalUsesMT) Or (Not catMinimalSetup And Not catUsesMT)) Then
                WfMessageBox("Machine Translation is not active. See Settings > Setup > MT.", MsgBoxStyle.OkOnly, "+Tools")
                Exit Sub
            End If
            showProgressBar("Translation in progress")
        ElseIf autoMode = 3 Then
            showProgressBar("Committing all segments to TM")
        ElseIf autoMode = 6 Then
            showProgressBar("QA check in progress")
        ElseIf autoMode = 1 Then
            loopSegments()
        End If
        modelessFormRunning = 0
        theJob = 0

    End Sub


End Class
