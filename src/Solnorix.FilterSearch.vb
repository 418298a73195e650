' Handles focus, grid input, filtering and text search for the main editor form. Focus goes to the
' main form, a companion window or a grid. Filtering either sends the concordance text to a
' server, for file names containing "://", and rebuilds the returned lines into singleBlock, or
' builds search words for a local file. Forward and backward searches scan dataBlock one block at
' a time and redisplay the page around a hit. All of this shares the per-channel arrays fnPtr,
' flObject, linePtr and xCol, plus dataBlock and findPosInFile. Each search first saves file state
' with pushFileVariables(5) so that searchFailed can restore it with popFileVariables(5).
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Text.Encoding
Imports System.Text.RegularExpressions

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Decides which window or control gets focus. When DataGridView2 is shown without the target
    ''' browser, that grid always wins; otherwise currentFormFocus picks the companion window to
    ''' raise, and the main form falls back to the browser, the edit box or DGV.
    ''' </summary>
    Sub setActiveControl(Optional ByVal cursorIntarget As Boolean = False)
        ' A value of 1 skips focus changes entirely; other nonzero values still reach the browser
        ' branch below, which tests dgvCellEditing <> 0.
        If dgvCellEditing = 1 Then
            Exit Sub
        End If
        If DataGridView2.Visible And Not WebBrowserTarget.Visible Then
            DataGridView2.Select()
            Me.ActiveControl = DataGridView2
            Exit Sub
        End If

        ' isCursorMouseDown is set below for the duration of this method, so a nested call made by
        ' BringToFront or Select exits here instead of recursing; an existing filterTest handle or
        ' timer function -43 also blocks the change.
        If isCursorMouseDown Or timerFunctionNumber = -43 OrElse filterTest.IsHandleCreated Then
            Exit Sub
        End If

        isCursorMouseDown = True
        Try

            Select Case currentFormFocus
                Case "Concordance"
                    Concordance.BringToFront()
                Case "tmCompanion"
                    tmCompanion.BringToFront()
                Case "gloCompanion"
                    gloCompanion.BringToFront()
                Case "filterTest"
                    filterTest.BringToFront()
                Case "WfDialog"
                    WfDialog.BringToFront()
                Case "busForm"
                    busForm.BringToFront()
                Case "QAform"
                    QAform.BringToFront()
                Case Else
                    If WebBrowserTarget.Visible Then
                        Me.BringToFront()
                        ' The browser only takes focus while a cell edit flag is set and the
                        ' browser is not showing the source side.
                        If dgvCellEditing <> 0 And whichBrowser <> "Source" Then
                            ' DGV2isFront makes this happen once; on that pass cursorIntarget is
                            ' forced False, so the focus script is not run in the same call.
                            If DataGridView2.Visible And Not DGV2isFront Then
                                cursorIntarget = False
                                DGV2isFront = True
                                DataGridView2.BringToFront()
                            End If
                            WebBrowserTarget.Select()
                            If cursorIntarget Then
                                If WebBrowserTarget.Document IsNot Nothing Then
                                    ' Scripts can only be invoked once the browser has a loaded
                                    ' document, hence the Nothing check.
                                    myInvokeScript("sFocus2", False, "")
                                End If
                            End If
                            If Panel1.Visible Then
                                Panel1.BringToFront()
                            End If
                        End If
                    ElseIf gridEditBox.Visible Then
                        gridEditBox.Select()
                        Me.ActiveControl = gridEditBox
                    ElseIf DGV.Visible Then
                        ' InStr returns 0 when "DGV" is absent from the active control's name, so
                        ' focus is only moved when another control holds it.
                        If InStr(Me.ActiveControl.Name, "DGV") = 0 Then
                            DGV.Select()
                            Me.ActiveControl = DGV
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Focus errors are swallowed so that the guard flag below is still reset; the message
            ' appears only in debugger mode.
            If isDebugger Then
                WfMessageBox("focus problem", MsgBoxStyle.OkOnly, "+Tools")
            End If
        End Try
        isCursorMouseDown = False

    End Sub

    ''' <summary>
    ''' Arrow keys move the row, so the cell is reselected, and the status and scroll refresh is
    ''' skipped while the edit box is open or events are blocked.
    ''' </summary>
    Private Sub DGV_KeyUp(sender As Object, e As KeyEventArgs) Handles DGV.KeyUp
        isGridKeyDown = False
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Then
            selectCell(False)
        End If
        If Not gridEditBox.Visible And Not blockEvents Then
            dgvVerifySelectedLineColumn(True)
            updateStatusBar()
            setScroll()
        End If
    End Sub

    ''' <summary>
    ''' Each wheel notch moves the current row pointer fnPtr(fileChannel, 0) by one. At the first or
    ''' last row it calls the small scroll routines to bring in more lines instead. blockEvents is
    ''' True for the rest of the handler but is lowered around selectCell and the scroll calls so
    ''' those run normally, and it is always False on exit.
    ''' </summary>
    Private Sub DGV_MouseWheel(sender As Object, e As MouseEventArgs) Handles DGV.MouseWheel
        If WebBrowserTarget.Visible Or gridEditBox.Visible Then
            Exit Sub
        End If
        blockEvents = True
        ' Example: with 20 rows, row 5 becomes row 6, and only at row 19 (dgvRowCount - 1) does
        ' scrollSmallDown take over.
        If e.Delta < 0 Then ' mouse scrolls down.
            If fnPtr(fileChannel, 0) < dgvRowCount - 1 Then
                fnPtr(fileChannel, 0) += 1
                blockEvents = False
                selectCell(False)
                blockEvents = True
                updateStatusBar()
            Else
                blockEvents = False
                scrollSmallDown()
            End If
        Else ' mouse scrolls up
            If fnPtr(fileChannel, 0) > 0 Then
                fnPtr(fileChannel, 0) -= 1
                If fnPtr(fileChannel, 0) < 0 Then
                    fnPtr(fileChannel, 0) = 0
                End If
                blockEvents = False
                selectCell(False)
                blockEvents = True
                updateStatusBar()
            Else
                blockEvents = False
                scrollSmallUp(False)
            End If
        End If
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Ignored while events are blocked, while the grid is hidden or when it has no columns;
    ''' otherwise the new width and column index are passed on so the other columns can be adjusted.
    ''' </summary>
    Private Sub DGV_ColumnWidthChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs) Handles DGV.ColumnWidthChanged
        If blockEvents Or Not DGV.Visible OrElse DGV.ColumnCount < 1 Then
            Exit Sub
        End If
        showHelp(2, "Column resizing", "To reset column widths, right-click a column header.", MsgBoxStyle.OkOnly, "")
        equalizeColumns(e.Column.Width, e.Column.Index)
    End Sub


    Sub checkFilterConcordance()
        ' The concordance text is trimmed in place, so later uses, including the server command in
        ' applyFilterOnFile, see the trimmed value.
        findConc(fileChannel) = Trim(findConc(fileChannel))
        If typeOfFilter(fileChannel) = 1 And Len(filterOperande(fileChannel)) > 0 Then
            explainFilter()
        End If
    End Sub


    ''' <summary>
    ''' Clears the grid and resets the block pointer to 0 before filtering; the grid is then redrawn
    ''' from the result. A remote file is filtered by server command 15 and the reply becomes
    ''' singleBlock, which is also written to the filter file. A local file only gets search words
    ''' built here. An empty result resets all filter state.
    ''' </summary>
    Sub applyFilterOnFile()
        Dim blockHead As String = ""
        Dim x, nSentence As Integer
        Dim filterNote As String = ""
        filterNote = getFilterNote()
        blockEvents = True
        DGV.Rows.Clear()
        dgvRowCount = 0
        blockEvents = True
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 2) = 1
        showSearchBar(False)
        resetsingleBlock()
        If InStr(fileName(fileChannel, 0), "://") > 0 Then
            checkFilterConcordance()
            ' The reply text replaces dataBlock; any reply of 10 characters or fewer counts as no
            ' result.
            dataBlock = postCommandWFR(15, findConc(fileChannel))
            ' The server has run the filter: its job ends here, as runFilterOnFile ends a local one.
            theJob = 0
            If dataBlock.Length > 10 Then
                ' Line ends are normalised to single CRs (LF to CR, then CR CR to CR) so each line
                ' is separated by exactly one marker in the next step.
                ReplaceIfFound(dataBlock, vbLf, vbCr, vbBinaryCompare)
                ReplaceIfFound(dataBlock, vbCr & vbCr, vbCr, vbBinaryCompare)

                blockHead = StrDup(6, Chr(2)) & vbCrLf
                ' Each CR becomes Chr(3) Chr(4) followed by a six-character Chr(2) header and
                ' CRLF; the header is a placeholder that the loop fills with a line number.
                ReplaceIfFound(dataBlock, vbCr, Chr(3) & Chr(4) & blockHead, vbBinaryCompare)
                x = InStr(dataBlock, blockHead)
                nSentence = -1
                linesInsingleBlock = 0
                Do Until x = 0
                    ' The Mid statement writes the number's text over only as many characters as
                    ' it has. For example, -1 overwrites 2 of the 6 Chr(2) and -12 overwrites 3;
                    ' the leftovers are stripped by the Replace below, leaving "-1" or "-12"
                    ' before the CRLF.
                    Mid(dataBlock, x, 6) = nSentence
                    nSentence -= 1
                    ' Resuming at x + 5 skips past the header just written, and linesInsingleBlock
                    ' ends up counting the headers, i.e. the CRs in the reply.
                    x = InStr(x + 5, dataBlock, blockHead, vbBinaryCompare)
                    linesInsingleBlock += 1
                Loop
                dataBlock = dataBlock.Replace(Chr(2), "") ' this is the unknown char. NOT the EOT ASCII.
                ' Called for its side effect of refreshing findFilter(fileChannel, 2), which the
                ' header line below uses.
                getFilterNote()
                ' Builds a header line with savedEOF, the filter description and the line count
                ' with thousands separators (e.g. 1234 becomes "1,234"), then puts it in front of
                ' the block.
                blockHead = "  FileCharacters=" & savedEOF & "; Filter=" & findFilter(fileChannel, 2)
                blockHead = blockHead & "    (" & Format(linesInsingleBlock, "#,##0") & " lines);" & vbTab & "%S=00" & vbCrLf
                dataBlock = blockHead & dataBlock
                singleBlock = dataBlock
                writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
                FilterIsApplied(fileChannel) = 1
            Else
                FilterIsApplied(fileChannel) = 0
            End If
        Else
            ' Local files are filtered while the editor pages are redrawn, so only the search
            ' words are prepared here.
            FilterIsApplied(fileChannel) = 2
            createSearchWords()
        End If
        flObject(fileChannel).bBlockPointer = 1
        fnPtr(fileChannel, 2) = 1

        allowGoToLastLine = False
        setGridColor()
        redrawEditor()
        ' Treated as failure when nothing is displayed, the filter flag is 0 or no filter type is
        ' set. The user is told unless the process already failed or was cancelled, then the
        ' filter state is reset and the grid redrawn unfiltered.
        If dgvRowCount < 1 Or FilterIsApplied(fileChannel) = 0 Or typeOfFilter(fileChannel) = 0 Then
            If Not processFailedOrCancelled Then
                WfMessageBox("¯\_(ツ)_/¯    Sorry," & "~~" & filterNote & "~~did not find any qualifying data. It has been cancelled.~~Try again!", MsgBoxStyle.OkOnly, "Filtering")
            End If
            blockEvents = False
            typeOfFilter(fileChannel) = 0
            singleBlockPtr = ""
            ' The filter builder is reset to its initial four Chr(2) characters rather than to an
            ' empty string.
            strBuildFilter = New System.Text.StringBuilder(StrDup(4, Chr(2)))
            FilterIsApplied(fileChannel) = 0
            setGridColor()
            redrawEditor()
        Else
            FilterIsApplied(fileChannel) = 1
            ' The redundancy help shows only for a redundancy filter whose block contains a Chr(3)
            ' Chr(4) marker at or beyond position 100, and only while userEducation(6) is 0.
            If InStr(1, filterNote, "redundan", CompareMethod.Text) > 0 Then
                Me.Refresh()
                If InStr(100, singleBlock, Chr(3) & Chr(4)) > 0 And userEducation(6) = 0 Then
                    blockHead = "Redundant TUs are now grouped, and ""selected"" (they have a blue background).~~"
                    blockHead = blockHead & "In every group, the first TU, which passes the conditions you set, is not selected, to preserve it.~~"
                    blockHead = blockHead & "You can select or unselect TUs with the spacebar (caution: " & ctrlKey & "+A selects all, " & ctrlKey & "+B unselects all).~~"
                    blockHead = blockHead & "When done, " & ctrlKey & "+Delete deletes all the selected (redundant) TUs.~~"
                    showHelp(6, "Redundant TU filter", blockHead, MsgBoxStyle.OkOnly, "")
                End If
            ElseIf userEducation(2) = 0 Then
                blockHead = "The blue background on selected lines means that a filter is currently applied.~~Press F8 to disengage the filter."
                showHelp(2, "A filter is now applied", blockHead, MsgBoxStyle.OkOnly, "")
            End If

            flObject(fileChannel).bBlockPointer = 1
            fnPtr(fileChannel, 2) = 1

            allowGoToLastLine = False
            displayEditorPage(True, False)
        End If
        setScroll()

    End Sub


    ''' <summary>
    ''' Returns a label for the current filter type. Types 2, 3 and 7 also store that label in
    ''' findFilter(fileChannel, 2). Type 1 reads the label already stored there, and other types
    ''' return an empty string.
    ''' </summary>
    Function getFilterNote() As String
        Dim filterNote As String
        Select Case typeOfFilter(fileChannel)
            Case 1 ' filter applied.
                filterNote = "FILTER:  " & findFilter(fileChannel, 2)
            Case 2
                If findConcExact(fileChannel) Then
                    findFilter(fileChannel, 2) = "CONCORDANCE:   " & findConc(fileChannel) & "  (exact)"
                    filterNote = "CONCORDANCE:   " & findConc(fileChannel) & "  (exact)"
                Else
                    findFilter(fileChannel, 2) = "CONCORDANCE:   " & findConc(fileChannel)
                    filterNote = "CONCORDANCE:   " & findConc(fileChannel)
                End If
            Case 3 ' redundancy filter applied
                findFilter(fileChannel, 2) = "REDUNDANCY FILTER"
                filterNote = "REDUNDANCY FILTER"
            Case 7 ' filter for likely tgt errors, applied
                findFilter(fileChannel, 2) = "SUSPICIOUS TU FILTER"
                filterNote = "SUSPICIOUS TU FILTER"
            Case Else
                filterNote = ""
        End Select
        Return filterNote
    End Function

#Region "find"

    ''' <summary>
    ''' Searches backwards from the current row and column. A remote file asks the server for the
    ''' previous hit. A local file scans dataBlock backwards and then earlier blocks, stopping at
    ''' the file start, on Escape or when the block pointer stops moving.
    ''' </summary>
    Sub searchBack(ByVal againText As String)
        Dim startBlockPosition, foundPos, searchRound As Integer
        Dim newPointer, savePointer As Long
        Dim findSTR As String
        findSTR = ""
        gridLabelTestSize.Visible = False
        If dgvRowCount < 2 Or flObject(fileChannel).bStatus = 0 Then
            Exit Sub
        End If
        ' Saves the file variables so searchFailed can restore the view to where the search
        ' started.
        pushFileVariables(5, False) ' called also by searchInFile
        If InStr(fileName(fileChannel, 0), "://") > 0 Then
            ' The current page is tried first; the server is only asked when the page holds no
            ' earlier hit.
            If Not revFoundInPage(-1, -1) Then
                If fnPtr(fileChannel, 6) <> 0 Then '  we search a yet unfiltered file.
                    startBlockPosition = 81 ' without filtering, to send back the block size which allows performing the search.
                Else
                    startBlockPosition = 80
                End If
                ' Command prefix: "-idr;" for a case-insensitive backward search, "-r;" for a
                ' case-sensitive one, followed by a start pointer and the search text.
                If findCase(fileChannel) = CompareMethod.Text Then
                    findSTR = "-idr;" ' search backwards.
                Else
                    findSTR = "-r;" ' search backwards.
                End If

                ' The server search starts 20 characters before the current line, clamped to 1;
                ' for a line at 15 the start is 1.
                savePointer = linePtr(fnPtr(fileChannel, 0), 0) - 20
                If savePointer < 1 Then
                    savePointer = 1
                End If
                findSTR = findSTR & savePointer & ";" & findText(fileChannel)
                findSTR = postCommandWFR(startBlockPosition, findSTR)
                foundPos = InStr(findSTR, vbCr)
                If foundPos > 0 Then
                    ' The reply's position follows its first CR, and the block is loaded 20
                    ' characters earlier; a reply ending in "\r5000" sets the block pointer to
                    ' 4980.
                    flObject(fileChannel).bBlockPointer = CInt(Val(Mid(findSTR, foundPos + 1)) - 20)
                    fnPtr(fileChannel, 2) = 1
                    displayEditorPage(True, False)
                    ' Column offsets are cleared and findPosInFile is put past the end of the file
                    ' so revFoundInPage scans the whole new page from its end.
                    For x As Integer = 0 To dgvColumnCount(fileChannel) - 1
                        xCol(10, x) = 0
                    Next
                    findPosInFile = flObject(fileChannel).bFileLenChars + 10
                    If Not revFoundInPage(-1, -1) Then
                        foundPos = 0
                    End If
                End If
                If foundPos = 0 Then
                    searchFailed(againText)
                    Exit Sub
                End If
            End If
        Else
            ' Switching from a forward search moves the start back 2 characters, mirroring the +2
            ' that searchInFile applies after a backward search.
            If lastSearchDirection = 1 Then
                findPosInFile -= 2
            End If
            lastSearchDirection = -1
            If fnPtr(fileChannel, 5) = 0 Then
                findPosInFile = linePtr(fnPtr(fileChannel, 0), 0) + xCol(10, fnPtr(fileChannel, 1)) - 2
            Else
                findPosInFile = linePtr(fnPtr(fileChannel, 0), 0)
            End If
            ' With againText the search continues from the column left of the current one in the
            ' same row; otherwise the whole page is tried.
            If againText.Length > 0 Then
                If revFoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) - 1) Then
                    Exit Sub
                End If
            Else
                If revFoundInPage(-1, -1) Then
                    Exit Sub
                End If
            End If
            ' A block pointer under 3 with an offset under 10 means the start of the file, so
            ' nothing earlier remains.
            If flObject(fileChannel).bBlockPointer < 3 And fnPtr(fileChannel, 2) < 10 Then
                searchFailed(againText)
                Exit Sub
            End If
            fnPtr(fileChannel, 0) -= 1
            If fnPtr(fileChannel, 0) < 0 Then
                startBlockPosition = 0
                fnPtr(fileChannel, 1) = 0
                fnPtr(fileChannel, 0) = 0
            End If
            ' startBlockPosition is still 0 here, so the scan starts from row 0's block offset
            ' plus the column offset, minus 2.
            startBlockPosition = linePtr(startBlockPosition, 1) + xCol(10, fnPtr(fileChannel, 1)) - 2
            Do ' allow search cross-pages.
                startBlockPosition = revFoundText(dataBlock, startBlockPosition, False)
                If startBlockPosition > 0 Then
                    ' A hit is backed up 4 characters (when past position 5). The page is then
                    ' shown from 4 lines earlier, and findPosInFile is set very large so
                    ' revFoundInPage scans the whole page.
                    If startBlockPosition > 5 Then
                        startBlockPosition -= 4
                    End If
                    fnPtr(fileChannel, 2) = startBlockPosition
                    fnPtr(fileChannel, 9) = startBlockPosition  ' keep a copy for a pos. for comparisons
                    moveBackInFileNbrOfLines(4)
                    fnPtr(fileChannel, 9) = posStartTag(dataBlock, fnPtr(fileChannel, 2)) ' keep a copy for a comparison
                    allowGoToLastLine = False
                    newPointer = flObject(fileChannel).bBlockPointer + startBlockPosition
                    displayEditorPage(True, False)
                    findPosInFile = 9999999999
                    If dgvRowCount < 2 Then
                        Exit Sub
                    End If

                    If revFoundInPage(-1, -1) Then
                        Exit Do
                    End If
                    ' When the page shows no hit, the block pointer moves back half a block before
                    ' the next read.
                    flObject(fileChannel).bBlockPointer -= CInt(fileBlockSize / 2)
                    fnPtr(fileChannel, 9) = 1
                    fnPtr(fileChannel, 2) = 1
                End If

                If flObject(fileChannel).bBlockPointer < 100 Then ' no need to go on searching
                    Exit Do
                End If
                newPointer = flObject(fileChannel).bBlockPointer
                ' Steps back by the last block length; the first 2048 characters of the old block
                ' serve as an anchor. The new block is cut where that anchor last appears, so the
                ' two blocks do not overlap: an anchor at 60001 keeps 60000 characters.
                flObject(fileChannel).bBlockPointer -= (fileBlockSize - 4096) ' block length last read.

                findSTR = Mid(dataBlock, 1, 2048)
                readBinaryText(flObject(fileChannel).bBlockPointer, False)
                startBlockPosition = InStrRev(dataBlock, findSTR, , CompareMethod.Binary)
                If startBlockPosition > 2 Then
                    dataBlock = Mid(dataBlock, 1, startBlockPosition - 1)
                End If

                If flObject(fileChannel).bBlockPointer < 1 Then
                    If revFoundText(dataBlock, -2, False) = 0 Then
                        findPosInFile = 0
                        Exit Do
                    End If
                End If

                ' Stops when the pointer did not decrease, which would otherwise repeat the same
                ' block forever.
                If flObject(fileChannel).bBlockPointer >= newPointer Then ' no progress.
                    Exit Do
                End If

                ' Row 99 and a huge line pointer, with a start of -2 as in the file-start check
                ' above, make the next pass scan the new block from its end.
                fnPtr(fileChannel, 0) = 99
                findPosInFile = 9999999999
                linePtr(fnPtr(fileChannel, 0), 1) = 9999999999
                startBlockPosition = -2
                searchRound += 1
                ' Every tenth round updates the status bar and yields so Escape can be read. The
                ' counter restarts at 1, so later updates come every 9 rounds.
                If searchRound Mod 10 = 0 Then
                    ToolStripStatusLabel1.Text = "Searching for " & findText(fileChannel) & " at block " & flObject(fileChannel).bBlockPointer & ". Press Escape to cancel"
                    ToolStripStatusLabel1.Refresh()
                    waitMilliSeconds(1, True)
                    searchRound = 1
                End If
            Loop While flObject(fileChannel).bStatus <> 0 And flObject(fileChannel).bStatus >= -1 And Not isEscape
            ' No hit was kept when findPosInFile is not past the block pointer; a hit in a hidden
            ' column is reported unless fnPtr(fileChannel, 3) is 5.
            If (findPosInFile - flObject(fileChannel).bBlockPointer < 1) Or isEscape Then
                searchFailed(againText)
            ElseIf warnIfHitHidden And fnPtr(fileChannel, 3) <> 5 Then
                warnIfSearchHitNotDisplayed()
            End If
            isEscape = False
        End If
    End Sub


    ''' <summary>
    ''' Restores the state saved by pushFileVariables(5), redraws that page and, unless Escape ended
    ''' the search, reports the miss with againText appended.
    ''' </summary>
    Sub searchFailed(ByVal againText As String)
        popFileVariables(5, False)
        displayEditorPage(True, False)
        If Not isEscape Then
            With ToolStripStatusLabel1
                .Text = "[" & findText(fileChannel) & "] was not found" & againText & "."
                .Refresh()
            End With
        End If
        isEscape = False
    End Sub


    ''' <summary>
    ''' Searches forwards from the next column or row. A remote file asks the server for the next
    ''' hit. A local file scans the current block and then reads following blocks until a hit is
    ''' shown, the last block is reached, progress stops or Escape is pressed.
    ''' </summary>
    Sub searchInFile(ByVal againText As String)
        Dim newPtr As Long
        Dim startBlockPosition, foundPos, searchRound As Integer
        Dim newPointer As Long
        Dim findSTR As String = ""
        If dgvRowCount < 2 Or flObject(fileChannel).bStatus = 0 Then
            Exit Sub
        End If
        pushFileVariables(5, False)
        gridLabelTestSize.Visible = False
        If InStr(fileName(fileChannel, 0), "://") > 0 Then
            If FoundInPage(0, 0) Then
                Exit Sub
            End If
            ' Command 80 searches the filtered file and 81 the unfiltered one; the prefix "-id;"
            ' makes the search case-insensitive.
            If fnPtr(fileChannel, 6) = 0 Then '  we search a filtered file.
                startBlockPosition = 80
            Else
                startBlockPosition = 81 ' without filtering, to send back the block size which allows performing the search.
            End If
            If findCase(fileChannel) = CompareMethod.Text Then
                findSTR = "-id;"
            Else
                findSTR = ""
            End If
            findSTR = findSTR & linePtr(fnPtr(fileChannel, 0) + 1, 0) & ";" & findText(fileChannel)
            findSTR = postCommandWFR(startBlockPosition, findSTR)

            ' InStr gives 0 without a CR, so the +1 makes 1 the "no reply" value. For "ok\r1200"
            ' the position is 1200 and the block loads from 1180.
            startBlockPosition = InStr(findSTR, vbCr) + 1 ' to skip this cr
            If startBlockPosition > 1 Then
                flObject(fileChannel).bBlockPointer = safeIntVal(Mid(findSTR, startBlockPosition)) - 20
                fnPtr(fileChannel, 2) = 1
                displayEditorPage(True, False)
                findPosInFile = flObject(fileChannel).bBlockPointer + 1
                FoundInPage(0, 0)
            Else
                searchFailed(againText)
            End If
            Exit Sub
        End If

        ' The current row's tag is split to refresh the xCol column offsets, so the search can
        ' start right after the current column.
        splitTMXGetColsAndWfcTxt(DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString(), 0)
        findPosInFile = linePtr(fnPtr(fileChannel, 0), 0) + xCol(10, fnPtr(fileChannel, 1) + 1)
        If againText.Length > 0 Then
            If Not FoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) + 1) Then
                GoTo zzz
            End If
            GoTo checkResult
        End If
        If FoundInPage(0, 0) Then
            GoTo checkResult
        End If

zzz:
        ' Switching from a backward search moves the start forward 2 characters, mirroring the -2
        ' in searchBack.
        If lastSearchDirection = -1 Then
            findPosInFile += 2
        End If
        lastSearchDirection = 1
        startBlockPosition = linePtr(fnPtr(fileChannel, 0) + 1, 1)
        ' newPointer is the file position of the block's last character, where the next block read
        ' will start.
        newPointer = flObject(fileChannel).bBlockPointer + dataBlock.Length - 1
        Do

            If showFoundCell(startBlockPosition) Then
                Exit Do
            End If

            ' At the last block, or with a filter applied, no further blocks are read: the last
            ' page is shown once and tried, then findPosInFile equals the block pointer, which
            ' checkResult treats as not found.
            If thisIsTheLastBlock() Or FilterIsApplied(fileChannel) > 0 Then
                If Not lastPageDisplayed Then ' read the last section of the file.
                    scrollLargeDown()
                    fnPtr(fileChannel, 0) = 0
                    If FoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) + 1) Then
                        Exit Do
                    End If
                End If
                findPosInFile = flObject(fileChannel).bBlockPointer
                Exit Do
            End If

            ' manages the search continuation if it is not already found in the same page:
            flObject(fileChannel).bBlockPointer = newPointer
            readBinaryText(flObject(fileChannel).bBlockPointer, True)
            findPosInFile = flObject(fileChannel).bBlockPointer

            fnPtr(fileChannel, 0) = 0
            fnPtr(fileChannel, 9) = 1
            linePtr(fnPtr(fileChannel, 0) + 1, 1) = 1
            newPtr = newPointer
            ' The block is cut just after its last end tag, keeping foundPos + endEntryTag.Length
            ' characters (65006 for a tag at 65000 of length 6), so a partial entry is read whole
            ' with the next block.
            foundPos = posRevEndTag(dataBlock, 0)
            If foundPos > 0 And foundPos < dataBlock.Length - endEntryTag.Length Then
                dataBlock = Mid(dataBlock, 1, foundPos + endEntryTag.Length)
            End If
            newPointer = flObject(fileChannel).bBlockPointer + dataBlock.Length - 1
            ' An advance of 10 characters or less means no progress, so the loop stops instead of
            ' rereading.
            If newPointer <= newPtr + 10 Then
                Exit Do
            End If

            findPosInFile = flObject(fileChannel).bBlockPointer + 1

            searchRound += 1
            If searchRound Mod 10 = 0 Then
                ToolStripStatusLabel1.Text = "Searching for " & findText(fileChannel) & " at block " & flObject(fileChannel).bBlockPointer & ". Press Escape to cancel"
                ToolStripStatusLabel1.Refresh()
                waitMilliSeconds(1, True)
                searchRound = 1
            End If
            If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Or isEscape Then
                Exit Do
            End If
            ' Blocks after the first are scanned from their start.
            startBlockPosition = 1
        Loop

checkResult:
        ' A zero distance between findPosInFile and the block pointer means no hit was kept.
        If findPosInFile - flObject(fileChannel).bBlockPointer = 0 Or isEscape Then
            searchFailed(againText)
        ElseIf warnIfHitHidden And fnPtr(fileChannel, 3) <> 5 Then
            warnIfSearchHitNotDisplayed()
        End If
        isEscape = False
    End Sub


    ''' <summary>
    ''' Looks for the search text in dataBlock from position i and, if found, shows the page from 4
    ''' lines before the hit and selects the cell. If the page does not show it, the hit's block
    ''' pointer and offsets are restored with row 0 so the caller's loop can go on. Returns whether
    ''' the hit is shown.
    ''' </summary>
    Function showFoundCell(ByVal i As Integer) As Boolean
        Dim newPtr As Long
        Dim isShown As Boolean = False
        i = FoundText(dataBlock, i, False)
        findPosInFile = flObject(fileChannel).bBlockPointer + i
        If i > 0 Then
            newPtr = flObject(fileChannel).bBlockPointer
            fnPtr(fileChannel, 2) = findPosInFile - flObject(fileChannel).bBlockPointer
            i = fnPtr(fileChannel, 2)
            fnPtr(fileChannel, 9) = i
            moveBackInFileNbrOfLines(4)
            fnPtr(fileChannel, 2) = posStartTag(dataBlock, fnPtr(fileChannel, 2))
            displayEditorPage(False, False)
            If dgvRowCount > 0 Then
                isShown = FoundInPage(0, 0)
            End If
            If Not isShown Then
                flObject(fileChannel).bBlockPointer = newPtr
                fnPtr(fileChannel, 9) = i
                fnPtr(fileChannel, 2) = i
                fnPtr(fileChannel, 0) = 0
            End If
        End If
        Return isShown
    End Function

    ''' <summary>
    ''' Shows a label over the grid header naming the search text and the hidden column it was found
    ''' in. Text over 16 characters is cut to 16 plus "...", and the label is at most 80% of the
    ''' grid width; both searches hide it again when they start.
    ''' </summary>
    Sub warnIfSearchHitNotDisplayed()
        Dim warnMessage As String
        If dgvRowCount < 1 Then
            Exit Sub
        End If
        If findText(fileChannel).Length > 16 Then
            warnMessage = "[" & Mid(findText(fileChannel), 1, 16) & "..."
        Else
            warnMessage = "[" & findText(fileChannel)
        End If
        warnMessage = warnMessage & "] found in hidden column " & DGV.Columns.Item(thisCol).HeaderText
        isGridKeyDown = True
        With gridLabelTestSize
            .MaximumSize = New Drawing.Size(DGV.Width * 0.8, 100)
            .BorderStyle = BorderStyle.None
            .Height = gridColumnHeaderHeight - 2
            .Text = warnMessage
            .Refresh()
            .BackColor = highlightedTextBackground
            .ForeColor = UItextColor
            .Top = DGV.Top + 1
            .Left = DGV.Left + 6
            .Visible = True
            .BringToFront()
        End With
        isGridKeyDown = False
    End Sub

    ''' <summary>
    ''' Selects the first row whose start pointer is greater than thePointer - 4, so a row starting
    ''' up to 3 characters before the pointer still matches. For 1000 that is the first row starting
    ''' at 997 or later; if no row qualifies it returns False and nothing is selected.
    ''' </summary>
    Function FindInPageByPointer(ByVal thePointer As Long) As Boolean
        For thisLine = 0 To dgvRowCount - 1
            If linePtr(thisLine, 0) > thePointer - 4 Then
                fnPtr(fileChannel, 0) = thisLine
                selectCell(False)
                Return True
            End If
        Next
        Return False

    End Function
#End Region

End Class
