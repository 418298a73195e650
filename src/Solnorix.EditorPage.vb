' Builds one page of the editor grid from the open file's text block and keeps the pointers the
' rest of the form navigates by. displayEditorPage reads or reuses dataBlock and walks entries
' from the scan position fnPtr(fileChannel, 9). It adds displayable entries as rows tagged with
' their raw entry text, stops at 100 rows or when summed row heights exceed gridMaxHeight, and
' backs off to earlier blocks when nothing could be shown. weHitTheLastLine, with
' getNextValidTransUnit, scans ahead from that same position and puts it back before returning.
' findShowWFSunit moves the block pointer to a server-reported offset and redraws the page, then
' findTextInPage matches row Tags to pick the cell to select; sanityMainWidthHeight separately
' derives screen bounds and a default main window size.
Option Infer Off

Imports System
Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Init"

#End Region

#Region "Declarations"

#End Region

#Region "Global Variables"
#End Region

#Region "Subs and functions"

    ' ----------------------[  grid and status bar procedures   ]----------------------


    Public Sub displayEditorPage(selectThatCell As Boolean, Optional keepDataBlock As Boolean = False)
        Dim loopCounter, thisEntPtr, loopCtr As Integer
        Dim addedBlocks, passCounter As Integer
        Dim loopCtr9 As Long, setColWidth As Integer
        Dim filtVal As String
        Dim pageFilled As Boolean
        ' The procedure is skipped only when vbBusy, blockEvents and isPcom are all set at once;
        ' any one of them false lets it run.
        If Not (vbBusy And blockEvents And isPcom) Then ' supress excessive calls to this procedure
            If suspendDisplay Or isGridBusy Or isQuit Then Exit Sub
            LineAfterEndText = ""
            ' For this file kind the cached tag list is emptied and, if either language code is
            ' shorter than two characters, getLanguages is asked for them.
            If fnPtr(fileChannel, 5) > 0 Then ' this is a binary file
                If Len(tagList(0, 0)) > 0 Then
                    resetTwoDimStringArray(tagList, 0)
                    resetTwoDimStringArray(tagList, 100)
                End If
                If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length < 2 Then
                    getLanguages()
                    ' setColWidth serves only as a pass/fail flag here: 1 when both codes are 2 to
                    ' 5 characters long, 0 triggers the warning, and the page is built either way.
                    setColWidth = 1 ' sanity checking
                    If Len(flObject(fileChannel).bSourceLang) < 2 Or Len(flObject(fileChannel).bSourceLang) > 5 Then setColWidth = 0
                    If Len(flObject(fileChannel).bTargetLang) < 2 Or Len(flObject(fileChannel).bTargetLang) > 5 Then setColWidth = 0
                    If setColWidth = 0 Then
                        WfMessageBox("Two languages are needed to open this file! Results may be random.", MsgBoxStyle.OkOnly, "+Tools")
                    End If
                End If
            End If
            lastPageDisplayed = False
            If dgvRowHeight < 20 Then dgvRowHeight = 24

            If flObject(fileChannel).bStatus = 0 Then ' No file open => clear the grid of all data
                blockEvents = True
                DGV.Rows.Clear()
                dgvRowCount = 0
                Exit Sub
            End If

            ' A URL-like file name or an active filter type shows a progress text; at the end the
            ' text is cleared only for URL-like names.
            If InStr(fileName(fileChannel, 0), "://") > 0 Or typeOfFilter(fileChannel) <> 0 Then ' network
                ToolStripStatusLabel1.Text = "Fetching data"
            End If
            ' Filter state 2 means a filter is requested but its result not yet built: the filter
            ' runs over the file and the result replaces dataBlock. Network files and calls that
            ' keep the current block skip this.
            If Len(singleBlock) < 10 And Not keepDataBlock And FilterIsApplied(fileChannel) = 2 And InStr(fileName(fileChannel, 0), "://") = 0 Then
                If theJob = 0 Or theJob = 6 Then
                    resetsingleBlock()
                    runFilterOnFile()
                    ' Type 7 filters get a default name so the header line below carries one.
                    If Len(findFilter(fileChannel, 2)) < 1 And typeOfFilter(fileChannel) = 7 Then findFilter(fileChannel, 2) = "Suspicious TUs"
                    ' The header records the unfiltered file length before bFileLenChars is
                    ' overwritten below with the filtered block's length.
                    Dim prependToSingleBlock As String = "  FileCharacters=" & CStr(flObject(fileChannel).bFileLenChars) & "; Filter=" & findFilter(fileChannel, 2)
                    ' The name is cleared after it has been written into the header.
                    If InStr(findFilter(fileChannel, 2), "Suspicious TU filter") > 0 Then
                        findFilter(fileChannel, 2) = ""
                    End If
                    prependToSingleBlock &= "    (" & Format(linesInsingleBlock, "#,##0") & " lines);" & vbTab & "%S=00" & vbCrLf
                    If singleBlock.Length > 10 Then singleBlock = prependToSingleBlock & singleBlock
                    strBuild1 = New StringBuilder("")
                    If singleBlock.Length > 10 Then
                        ' The end marker and singleBlockPtr follow the filtered lines; the result
                        ' becomes dataBlock, its length becomes the file length used by the paging
                        ' checks below, and it is saved to a side file when makeFltFileName gives
                        ' a usable name.
                        singleBlock = singleBlock & vbCrLf & "§END!OF!FLT§" & vbCrLf & singleBlockPtr & vbCrLf
                        dataBlock = singleBlock
                        flObject(fileChannel).bFileLenChars = dataBlock.Length
                        filtVal = makeFltFileName(fileName(fileChannel, 0))
                        If Len(filtVal) > 2 Then
                            writeStringIntoFile(filtVal, dataBlock)
                        End If
                        Button1.Visible = True
                        ' State 1 marks the filter result as built, so the block above is not
                        ' rebuilt on the next call; an empty result sets the state to 0 instead.
                        FilterIsApplied(fileChannel) = 1
                    Else
                        Button1.Visible = False
                        FilterIsApplied(fileChannel) = 0
                        dataBlock = ""
                    End If
                End If
            End If
            addedBlocks = 0
            thisEntPtr = 0
            If flObject(fileChannel).bBlockPointer < 0 Then flObject(fileChannel).bBlockPointer = 0
            ' When the read position is within 100 characters of the file end, the kept block is
            ' discarded so it is read again, and outside automatic mode the jump to the last line
            ' is switched off.
            If fnPtr(fileChannel, 2) + flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - 100 Then
                If autoMode = 0 Then allowGoToLastLine = False
                keepDataBlock = False
            End If
            ' loopCtr9 keeps the block pointer at entry; the back-off passes below compute new
            ' pointers from it.
            loopCtr9 = flObject(fileChannel).bBlockPointer
            Do
                If Not keepDataBlock Or dataBlock.Length < 10 Then
                    readBinaryText(flObject(fileChannel).bBlockPointer, True)
                    ' When allowed and at the last block, the scan is set to the block end, moved
                    ' back one line, and a page is gathered backward from there.
                    If allowGoToLastLine And thisIsTheLastBlock() Then
                        fnPtr(fileChannel, 9) = dataBlock.Length
                        moveBackInFileNbrOfLines(1)
                        grabPageBackward(60)
                    End If
                    If fnPtr(fileChannel, 2) < 1 Then
                        fnPtr(fileChannel, 2) = 1
                    End If
                End If
                ' A start position within the last 100 characters of the block is reset to the
                ' block start.
                If fnPtr(fileChannel, 2) > dataBlock.Length - 100 Then
                    fnPtr(fileChannel, 2) = 1
                End If
                loopCounter = 0
                ' A start on a run of CR/LF characters is moved back to the last non-break
                ' character and then one forward, ending on the run's first break; e.g. in "abc" &
                ' vbCrLf & "X" a start at the LF (5) ends at the CR (4). Starts of 1 or 2 are left
                ' as they are.
                If fnPtr(fileChannel, 2) > 2 Then
                    Do While InStr(vbCrLf, Mid(dataBlock, fnPtr(fileChannel, 2), 1)) > 0 And fnPtr(fileChannel, 2) > 2
                        fnPtr(fileChannel, 2) -= 1
                        loopCounter = 1
                    Loop
                    If loopCounter = 1 Then fnPtr(fileChannel, 2) += 1
                End If
                ' fnPtr(fileChannel, 9) is the scan position the entry loop below advances;
                ' fnPtr(fileChannel, 2) stays as the page's start position.
                fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
                If fnPtr(fileChannel, 9) < 1 Then fnPtr(fileChannel, 9) = 1 : fnPtr(fileChannel, 2) = 1
                blockEvents = True
                DGV.Rows.Clear()
                dgvRowCount = 0
                ' A block shorter than 10 characters is treated as empty: the cleared grid stays
                ' empty and only the status bar is refreshed.
                If dataBlock.Length < 10 Then
                    updateStatusBar()
                    Exit Sub
                End If

                gridHeight = gridColumnHeaderHeight
                isDisplaying = True
                ' The scan moves to the entry start found from two characters before it; if none
                ' is found and the scan is past position 100, moveBackInFileNbrOfLines(4) is
                ' called.
                loopCtr = posStartTag(dataBlock, fnPtr(fileChannel, 9) - 2)
                If loopCtr = 0 And fnPtr(fileChannel, 9) > 100 Then
                    moveBackInFileNbrOfLines(4)
                End If
                If loopCtr > 1 Then fnPtr(fileChannel, 9) = loopCtr
                utf8Delta = 0
                ' For UTF-8 files utf8Delta is the extra byte count of the text before the scan
                ' position; it is added to the block length in the end-of-file test below. Mode 5
                ' skips this.
                If fnPtr(fileChannel, 3) <> 5 AndAlso flObject(fileChannel).bUnicode = 3 And fnPtr(fileChannel, 9) > 2 Then
                    filtVal = Mid(dataBlock, 1, fnPtr(fileChannel, 9) - 1)
                    utf8Delta = diffUTF16toUTF8(filtVal)
                End If
                ' Each pass takes one entry at or after the scan position, fetching more blocks
                ' while the entry is incomplete, and adds it as a row if it is displayable.
                Do
                    ' ------------------------------[  Start of Adding lines from a TU   ]-----------------------------
                    ' Everything above only as needed at the beginning of a page to be displayed
                    setStartEndOfEntry(thisEntPtr, thisEntry)
                    If Len(thisEntryXlfIdx) < 2 Then thisEntryXlfIdx = catTool.getCatIdxMarker(thisEntry)
                    ' A scan position outside the block, or in its last four characters, leaves no
                    ' current entry, which forces the fetch loop below.
                    If fnPtr(fileChannel, 9) < 1 Or fnPtr(fileChannel, 9) > dataBlock.Length - 4 Then thisEntPtr = 0 : thisEntry = ""
                    Do While fnPtr(fileChannel, 9) < 1 Or thisEntPtr < 1 Or thisEntPtr < fnPtr(fileChannel, 9)
                        ' Fetching stops at the file end or last page, when the block is too
                        ' short, or once more than 16 blocks (more than 2 for URL-like names) have
                        ' been appended.
                        If (InStr(fileName(fileChannel, 0), "://") > 0 And addedBlocks > 2) OrElse (isLastBlock Or lastPageDisplayed Or flObject(fileChannel).bBlockPointer + dataBlock.Length + utf8Delta > flObject(fileChannel).bFileLenChars - 9) OrElse (dataBlock.Length < 10 Or addedBlocks > 16) Then Exit Do
                        addOneBlock()
                        ' A block grown beyond 2,000,000 characters ends the fetch with the scan
                        ' position zeroed, which also ends the page at the check after this loop.
                        If dataBlock.Length > 2000000 Then
                            fnPtr(fileChannel, 9) = 0
                            Exit Do
                        End If
                        recordCache()
                        addedBlocks += 1
                        setStartEndOfEntry(thisEntPtr, thisEntry)
                        If thisEntPtr > fnPtr(fileChannel, 9) Or dataBlock.Length < 10 Or dgvRowCount > 99 Then Exit Do
                    Loop
                    ' ------------------------------[  End of Adding lines from a TU   ]-----------------------------

                    blockEvents = True ' supress excessive calls of this procedure when adding lines to the grid
                    ' The page ends when no entry lies at or after the scan position or 100 rows
                    ' are present.
                    If fnPtr(fileChannel, 9) < 1 Or thisEntPtr < 1 Or thisEntPtr < fnPtr(fileChannel, 9) Or dgvRowCount > 99 Then Exit Do

                    ' ------------------------------[  Adding line(s) from a TU into the grid   ]-----------------------------

                    loopCtr = gridHeight ' now that the entry is in memory skip if it is too long to be displayed
                    ' A return of 1 means the entry is shown; other entries only move the scan
                    ' position on.
                    If lineStatusAndSplit(thisEntry, True) = 1 Then
                        ' The previous row's height is counted only now, when another row is about
                        ' to follow: its real height in wrap mode, the fixed dgvRowHeight
                        ' otherwise.
                        If dgvRowCount > 0 Then
                            If fnPtr(fileChannel, 4) = 1 Then
                                gridHeight += DGV.Rows(dgvRowCount - 1).Height
                            Else
                                gridHeight += dgvRowHeight
                            End If
                            ' If that row overflows gridMaxHeight, the height is restored, loopCtr
                            ' is set to -16 so it is not added again after the loop, its entry
                            ' text goes to LineAfterEndText and the row is removed; dgvRowCount is
                            ' resynchronised after the loop.
                            If gridHeight > gridMaxHeight Then
                                gridHeight = loopCtr
                                loopCtr = -16
                                If DGV.Rows(dgvRowCount - 1).Tag IsNot Nothing Then
                                    LineAfterEndText = DGV.Rows(dgvRowCount - 1).Tag.ToString()
                                End If
                                DGV.Rows.Remove(DGV.Rows(dgvRowCount - 1)) ' it had already been added...
                                Exit Do
                            End If
                        End If
                        ' linePtr holds per row thisLinePtr in column 0, the entry's scan position
                        ' in column 1 and, set further down, the row's top offset in column 2.
                        linePtr(dgvRowCount, 0) = thisLinePtr
                        linePtr(dgvRowCount, 1) = fnPtr(fileChannel, 9)
                        ' tuFields is grown to at least dgvColumnCount - 1 elements before being
                        ' filled and capped at 14 elements (indices 0 to 13) afterwards.
                        If tuFields.Length < dgvColumnCount(fileChannel) - 1 Then
                            resetStringArray(tuFields, dgvColumnCount(fileChannel) - 1, True)
                        End If
                        getTUfieldsReadyForDisplay()
                        If tuFields.Length > 13 Then ReDim Preserve tuFields(13)
                        ' Wrapped rows are sized as they are added: Mono re-measures rows already in the grid too low for their text.
                        If dgvRowCount = 0 And fnPtr(fileChannel, 4) = 1 Then DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                        DGV.Rows.Add(tuFields) ' this adds the row
                        ' colorNumberInDgv reads tuFields and thisEntry, so it must run here while
                        ' they still describe this row.
                        If fnPtr(fileChannel, 3) = 5 And catShowNumbers And autoMode = 0 Then colorNumberInDgv(dgvRowCount)
                        If thisLineIsSelected Then
                            DGV.Rows(dgvRowCount).DefaultCellStyle.BackColor = gridSelectedBackground
                        End If
                        ' The Tag holds the raw entry text; findTextInPage, LineAfterEndText and
                        ' the end pointer after the loop read it.
                        DGV.Rows(dgvRowCount).Tag = thisEntry
                        dgvRowCount += 1
                        ' The first row fixes the wrap mode; without wrapping its measured height
                        ' replaces dgvRowHeight and capacity is recomputed, e.g. a 600-pixel grid
                        ' with a 24-pixel header and 24-pixel rows gives 576 / 24 = 24 lines and
                        ' gridMaxHeight 576.
                        If dgvRowCount = 1 Then ' the first time
                            If fnPtr(fileChannel, 4) = 1 Then
                                DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                            Else
                                DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
                                DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                                If dgvRowHeight <> DGV.Rows(0).Height Then
                                    dgvRowHeight = DGV.Rows(0).Height
                                    loopCtr = DGV.Height - DGV.ColumnHeadersHeight
                                    If dgvRowHeight > 0 Then
                                        gridMaxVisibleLines = loopCtr / dgvRowHeight
                                    End If
                                    gridMaxHeight = dgvRowHeight * gridMaxVisibleLines
                                End If
                            End If
                        End If

                    End If ' if lineStatusAndSplit = 1

                    ' ------------------------------[  End of adding line(s) into the grid   ]-----------------------------
                    If dgvRowCount > 0 Then
                        ' Since gridHeight starts at the header height and a row's height is added
                        ' only when the next arrives, this stores the last row's top offset.
                        linePtr(dgvRowCount - 1, 2) = gridHeight
                    End If
                    ' The scan moves one past the entry start, or one on if the entry started
                    ' earlier, then skips up to 16 whitespace characters.
                    If thisEntPtr > 0 Then
                        If thisEntPtr >= fnPtr(fileChannel, 9) Then
                            fnPtr(fileChannel, 9) = thisEntPtr + 1
                        Else
                            fnPtr(fileChannel, 9) += 1
                        End If
                    Else
                        fnPtr(fileChannel, 9) += 1
                    End If
                    loopCtr = 0
                    Do While fnPtr(fileChannel, 9) < dataBlock.Length - 1 And listOfWhiteSpaces.IndexOf(Mid(dataBlock, fnPtr(fileChannel, 9), 1)) > -1 And loopCtr < 16
                        fnPtr(fileChannel, 9) += 1
                        loopCtr += 1
                    Loop
                Loop
                ' Unless the last row was removed for overflow, its height completes gridHeight.
                If Not loopCtr = -16 And dgvRowCount > 0 Then gridHeight += DGV.Rows(dgvRowCount - 1).Height
                ' Taking the count from the grid accounts for a row removed on overflow.
                dgvRowCount = DGV.Rows.Count ' instead of manipulating dgvRowCount
                If dgvRowCount > 0 Then
                    ' An extra linePtr slot after the last row gets its pointers advanced by the
                    ' entry's UTF-8 length; e.g. 10 characters with a difference of 4 give 14, so
                    ' 5000 becomes 5014.
                    filtVal = DGV.Rows(dgvRowCount - 1).Tag.ToString
                    loopCtr = Len(filtVal) + diffUTF16toUTF8(filtVal)
                    ' loopCtr length of this last TU  counted in UTF-8 bytes
                    linePtr(dgvRowCount, 0) = linePtr(dgvRowCount - 1, 0) + loopCtr
                    linePtr(dgvRowCount, 1) = linePtr(dgvRowCount - 1, 1) + loopCtr
                    ' Row sizing is set back to match the wrap setting now that the page is
                    ' complete.
                    If fnPtr(fileChannel, 4) = 1 Then
                        DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                    Else
                        DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                    End If
                    pageFilled = True
                    Exit Do
                ElseIf fnPtr(fileChannel, 3) <> 5 Then
                    ' No row could be shown from this block outside mode 5: the block is
                    ' discarded, last-block flags are set, and the next pass reads from an earlier
                    ' pointer.
                    keepDataBlock = False
                    dataBlock = ""
                    allowGoToLastLine = True
                    isLastBlock = True
                    If passCounter < 2 Then
                        ' The new pointer is always counted from loopCtr9, the pointer at entry,
                        ' not from the previous pass. With fileBlockSize 65536 and loopCtr9
                        ' 200000, the first two passes start at 167232 and each later pass starts
                        ' a further 64512 back (135488, 70976, ...).
                        flObject(fileChannel).bBlockPointer = loopCtr9 - CInt(fileBlockSize / 2)
                    Else
                        flObject(fileChannel).bBlockPointer = loopCtr9 - (passCounter - 1) * (fileBlockSize - 1024)
                    End If
                    ' The next pass reads afresh and scans from the block start; a start of 0 is
                    ' raised to 1 after reading.
                    fnPtr(fileChannel, 2) = 0
                    fnPtr(fileChannel, 9) = 1
                    ' Back-off ends when the block pointer is 10 or below or after 256 passes.
                    passCounter += 1
                Else
                    Exit Do
                End If
            Loop Until flObject(fileChannel).bBlockPointer <= 10 Or passCounter >= 256
            ' When nothing filled the page at the last block, weHitTheLastLine decides whether the
            ' last page was reached.
            If Not pageFilled Then
                If isLastBlock And Not lastPageDisplayed Then lastPageDisplayed = weHitTheLastLine()
            End If
            blockEvents = False
            vbBusy = False

            ' loopCounter is reused as a flag: 1 means selectCell ran, and the status bar and
            ' active control update below is then skipped.
            loopCounter = 0
            If dgvRowCount > 0 Then
                DGV.FirstDisplayedScrollingRowIndex = 0
                ' Selection and scrolling are adjusted only when the call is not from a grid key
                ' press and did not keep the data block.
                If Not isGridKeyDown And Not keepDataBlock Then
                    If selectThatCell Then
                        selectCell(False)
                        loopCounter = 1
                    Else
                        dgvVerifySelectedLineColumn(False)
                        setScroll()
                    End If
                End If
            End If
            If Not isGridKeyDown And Not keepDataBlock And loopCounter = 0 Then
                updateStatusBar()
                setActiveControl(False)
            End If
            ' A securityWarning longer than two characters is shown after the page is drawn; it is
            ' not cleared here.
            If Len(securityWarning) > 2 Then
                WfMessageBox(securityWarning, MsgBoxStyle.OkOnly, "+Tools")
            End If
            If InStr(fileName(fileChannel, 0), "://") > 0 Then ToolStripStatusLabel1.Text = ""
            ' The jump to the last line is reset after a completed display, and wrap mode restores
            ' automatic row sizing.
            allowGoToLastLine = False
            wasDisplayed = True
            If DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True Then
                DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            End If
            isDisplaying = False
        End If
    End Sub

    ''' <summary>
    ''' Colors column 0 of a grid row by the current entry: a target under two characters, approved,
    ''' or otherwise fuzzy. Out-of-range rows are ignored.
    ''' </summary>
    Public Sub colorNumberInDgv(ByVal gridRow As Integer)
        If gridRow < 0 Or gridRow > DGV.Rows.Count - 1 Then Exit Sub
        If tuFields(tuTargetIdx).Length < 2 Then
            DGV(0, gridRow).Style.BackColor = editorTarget0ColorBack
        Else
            ' Approval is detected by the text approved="yes anywhere in the raw entry.
            If InStr(thisEntry, "approved=""yes") > 0 Then
                DGV(0, gridRow).Style.BackColor = editorTarget100ColorBack
            Else
                DGV(0, gridRow).Style.BackColor = editorTargetFuzzyColorBack
            End If
        End If
        ' In the dark theme the colored cell's text is forced to black.
        If currentTheme = Themes.dark Then
            DGV(0, gridRow).Style.ForeColor = System.Drawing.Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Returns the start of the next entry whose first 100 characters lack "untranslatable",
    ''' searching from iPos + 10, or 0 when none is found; a skipped entry at 500 makes the next
    ''' search start at 510.
    ''' </summary>
    Public Function getNextValidTransUnit(iPos As Integer) As Integer
        Dim loopCounter As Integer
        Do
            loopCounter = posStartTag(dataBlock, iPos + 10)
            If loopCounter <= 0 Then
                Exit Do
            ElseIf InStr(Mid(dataBlock, loopCounter, 100), "untranslatable") = 0 Then
                Return loopCounter
            Else
                iPos = loopCounter
            End If
        Loop
        Return 0
    End Function

    ''' <summary>
    ''' Examines entries forward from 10 past the saved scan position; the saved fnPtr(fileChannel,
    ''' 9) is put back on every return.
    ''' </summary>
    Public Function weHitTheLastLine() As Boolean
        Dim loopCounter, loopCtr, loopCtrPrev, loopCtrSave As Integer
        Dim thisTU As String
        loopCtrSave = fnPtr(fileChannel, 9)
        fnPtr(fileChannel, 9) += 10 ' just to get a value > 0
        ' At most 256 entries are examined; running out returns False.
        Do While fnPtr(fileChannel, 9) > 0 And loopCounter < 256
            thisTU = ""
            setStartEndOfEntry(loopCtrPrev, thisTU) ' loopCtrPrev ends up having the value of the start of this TU
            ' With no further entry in the block, True requires that no valid entry follows 10
            ' past the saved position and that this is the last block.
            If loopCtrPrev = 0 Or fnPtr(fileChannel, 9) = 0 Then
                If getNextValidTransUnit(loopCtrSave + 10) = 0 AndAlso thisIsTheLastBlock() Then
                    fnPtr(fileChannel, 9) = loopCtrSave
                    Return True ' if there is no more <trans-unit> then the end of the file is reached
                Else
                    fnPtr(fileChannel, 9) = loopCtrSave
                    Return False
                End If
            End If
            ' A displayable entry returns False only from the third examined entry on; the first
            ' two are counted whatever their status.
            If lineStatusAndSplit(thisTU, True) = 1 And loopCounter > 1 Then
                fnPtr(fileChannel, 9) = loopCtrSave
                Return False
            ElseIf loopCtr = 1 Then
                fnPtr(fileChannel, 9) = loopCtrSave
                Return False
            Else
                loopCounter += 1
            End If
            ' The scan moves 4 past the found entry start, or 4 further if that start was not
            ' ahead.
            If loopCtrPrev > fnPtr(fileChannel, 9) Then
                fnPtr(fileChannel, 9) = loopCtrPrev + 4
            Else
                fnPtr(fileChannel, 9) += 4
            End If
            loopCtrPrev = fnPtr(fileChannel, 9)
        Loop
        fnPtr(fileChannel, 9) = loopCtrSave
        Return False
    End Function

    '--------[ WFR server/client search and replace procedures 2023 ]------------------------------------------

    Public Sub findShowWFSunit(theTU As String, thePtr As Integer)
        Dim loopCounter As Integer
        Dim stringCmdWFR, tuVal As String
        stringCmdWFR = ""

        ' Jumping is refused while a filter is applied, since dataBlock then holds filtered text.
        If FilterIsApplied(fileChannel) > 0 Then
            WfMessageBox("This is not available in filtered mode.", MsgBoxStyle.OkOnly, "+Tools")
            Exit Sub
        End If
        ' Ten extra tabs are appended before splitting, so zh has at least 11 fields and indexes
        ' up to 10 can be read from short entries.
        zh = Split(theTU & StrDup(10, vbTab), vbTab)
        tuVal = zh(tuSourceIdx) ' trying the source text first
        ' The target text is searched for when the source has fewer than two characters.
        If Len(tuVal) < 2 Then tuVal = zh(tuTargetIdx)
        ' A negative pointer is requested from the WFR server with command 8; the number after the
        ' reply's first CR becomes the pointer, provided that CR is beyond position 4.
        If thePtr < 0 Then
            If fnPtr(fileChannel, 6) <> 0 Then
                stringCmdWFR = postCommandWFR(8, theTU)
            Else
                stringCmdWFR = postCommandWFR(8, theTU)
            End If
            loopCounter = InStr(stringCmdWFR, vbCr)
            If loopCounter > 4 Then
                thePtr = safeIntVal(Mid(stringCmdWFR, loopCounter + 1))
            End If
        End If
        ' With no pointer, the view scrolls to the file end instead.
        If thePtr < 0 Then
            scrollToEnd(False)
            Exit Sub
        End If
        ' The block is read from 100 characters before the unit and moved back 4 lines, then the
        ' page is drawn and the unit's text located in it.
        flObject(fileChannel).bBlockPointer = thePtr - 100
        fnPtr(fileChannel, 2) = 1

        moveBackInFileNbrOfLines(4)
        displayEditorPage(False)
        findTextInPage(tuVal)
    End Sub

    ''' <summary>
    ''' Selects the first grid row whose entry matches cellToFind, and its first matching column,
    ''' using a temporary case-insensitive, not whole-word search whose settings and icon visibility
    ''' are saved and put back.
    ''' </summary>
    Public Sub findTextInPage(cellToFind As String)
        Dim loopCounter, loopCtr As Integer
        Dim savCase As CompareMethod = findCase(fileChannel)
        Dim savWW As Boolean = findWW(fileChannel)
        Dim savFT As String = findText(fileChannel)
        Dim savVis As Boolean = findNextIcon.Visible
        findCase(fileChannel) = CompareMethod.Text
        findWW(fileChannel) = False
        findText(fileChannel) = cellToFind
        blockEvents = False
        For loopCounter = 0 To dgvRowCount - 1
            ' Rows are matched on their Tag text; column 0 is selected when the entry matches but
            ' no single cell does.
            If FoundText(DGV.Rows(loopCounter).Tag.ToString, 1, False) > 0 Then
                loopCtr = 0
                Do While loopCtr <= DGV.ColumnCount - 1
                    If FoundText(DGV.Rows(loopCounter).Cells(loopCtr).Value.ToString, 1, False) > 0 Then
                        fnPtr(fileChannel, 1) = loopCtr
                        Exit Do
                    End If
                    loopCtr += 1
                Loop
                If loopCtr <= DGV.ColumnCount - 1 Then Exit For
                fnPtr(fileChannel, 1) = 0
                Exit For
            End If
        Next loopCounter
        ' With no matching row the loop ends with loopCounter equal to dgvRowCount, so the
        ' selected row stays unchanged, though selectCell still runs.
        If loopCounter <= dgvRowCount - 1 Then fnPtr(fileChannel, 0) = loopCounter
        findText(fileChannel) = savFT
        findWW(fileChannel) = savWW
        findNextIcon.Visible = savVis
        findCase(fileChannel) = savCase
        selectCell(False) ' not efficient.  Alternative: apply search to loaded grid rows..
    End Sub

#Region "SplitContainer"
#End Region

    ''' <summary>
    ''' Derives screen bounds for the main window and a default size when none is stored; skipped
    ''' while maximized.
    ''' </summary>
    Public Sub sanityMainWidthHeight()
        If windowIsMaximized Then Exit Sub
        Dim loopCounter As Integer

        Dim ctScreens As Integer = System.Windows.Forms.Screen.AllScreens.Count
        ' E.g. two screens with 1920 x 1040 working areas give 3840 x 2080; totals below 1000 x
        ' 700 are raised to those minimums.
        screenMaxWidth = 0 : screenMaxHeight = 0
        For loopCounter = 0 To ctScreens - 1
            ' This adds up the working areas of every screen, whether the screens are side by
            ' side or stacked.
            screenMaxWidth += System.Windows.Forms.Screen.AllScreens(loopCounter).WorkingArea.Width
            screenMaxHeight += System.Windows.Forms.Screen.AllScreens(loopCounter).WorkingArea.Height
        Next
        If screenMaxWidth < 1000 Then screenMaxWidth = 1000
        If screenMaxHeight < 700 Then screenMaxHeight = 700

        ' With no stored size the window takes 80% of the primary screen, e.g. 1536 x 864 on 1920
        ' x 1080, at offset 25, 25.
        If formWidth = 0 And formHeight = 0 Then
            formWidth = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.8
            formHeight = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.8
            formLeft = 25
            formTop = 25

        End If
        sanitizeSizes(formLeft, formTop, formWidth, formHeight, "Main")
    End Sub

#End Region


End Class
