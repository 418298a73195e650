' Keeps the file tabs, the recent-file list and the grid column widths in order, and moves the
' editor view through a large file that is held one text block at a time in dataBlock. For each
' tab, fnPtr(fileChannel, n) holds the selected grid row (0), the cell column (1), two positions
' in the block (2 and 9) and several mode flags (3 to 6), while linePtr maps each displayed row to
' positions in the block. Page and line scrolling first try to move inside dataBlock through
' moveInBlockForward and moveLinesBackInBlock. Only when that fails do they shift
' flObject(fileChannel).bBlockPointer, reread a block and call displayEditorPage. Routines that
' rewrite grid rows or widths set blockEvents and isGridBusy first and restore them afterwards.
Partial Public Class Solnorix
    Inherits Form

    ''' <summary>
    ''' Sets the translation keys and the free channel id and name: WF and Microsoft when
    ''' catMinimalSetup is set, otherwise XX for both. It then fills in any channel parameters that
    ''' are missing.
    ''' </summary>
    Public Sub setCatMinimalMT()

        freeMTkey = "YOUR_TRANSLATOR_KEY" ' Microsoft free MT
        openAIkey = "YOUR_OPENAI_API_KEY"
        claudeKey = "YOUR_CLAUDE_API_KEY"

        If catMinimalSetup Then
            freeMTid = "WF"
            freeMTname = "Microsoft"
        Else
            freeMTid = "XX"
            freeMTname = "XX"
        End If

        ' If channel 0 already has both a URL and a name, the routine ends here; the channel scan
        ' runs only when either of them is empty.
        If Not (mtProperties(0).mtUrl.Length < 1 Or mtProperties(0).mtName.Length < 1) Then Exit Sub
        mtChannel = 0
        Do
            ' Channels 0 to 19 are checked. A channel whose definition is longer than 10
            ' characters but whose name or URL is shorter than 2 gets getMTparameters. The loop
            ' counter is the shared field mtChannel, which is left at 20.
            If mtProperties(mtChannel).mtDef.Length > 10 And (mtProperties(mtChannel).mtName.Length < 2 Or mtProperties(mtChannel).mtUrl.Length < 2) Then
                getMTparameters()
            End If
            mtChannel += 1
        Loop While mtChannel <= 19
    End Sub

    ''' <summary>
    ''' Keeps a 21-slot most-recent-first list. An empty path or one already present, compared
    ''' without case, leaves the list unchanged.
    ''' </summary>
    Sub addToRecentFiles(ByVal flPath As String)
        ' check not already entered...
        Dim i As Integer = 0
        ' An empty path is never added; otherwise a case-insensitive equality test against every entry.
        If Len(flPath) < 1 Then Exit Sub
        For i = 0 To 20
            If String.Compare(recentFiles(i), flPath, True) = 0 Then Exit Sub
        Next
        ' empty last item in the list - start at bottom of list:
        For i = 20 To 1 Step -1
            ' Each entry moves one slot down and the entry in slot 20 is lost. For example, [a, b,
            ' ...] plus c gives [c, a, b, ...].
            recentFiles(i) = recentFiles(i - 1)
        Next
        recentFiles(0) = flPath
    End Sub
    Sub countReorganizeTabs()
        ' reorganize file tabs [buttons in XLTB.C1] to re-order the file names
        ' First this routine will find the highest number N containing a file name:
        If fileChannel < 0 Then fileChannel = 0
        ' Slot 10 acts as the blank template: its name is cleared and it is copied into slot 5,
        ' which the shifting below reads when it pulls slot 5 into slot 4.
        fileName(10, 0) = ""
        resetFileSpecs(5, 10) ' 5 represents all the other ones...

        nbrTabs = 0
        Do
            ' Every open tab name (slots 0 to 4) is offered to the recent list; empty names are
            ' skipped by addToRecentFiles.
            addToRecentFiles(fileName(nbrTabs, 0))
            nbrTabs += 1
        Loop While nbrTabs <= 4

        nbrTabs = 4
        Dim i As Integer
        Do While nbrTabs >= 0
            ' Empty slots are closed from the bottom up. With names [a, "", c, "", ""], slots 4
            ' and 3 copy in blanks, then slot 1 takes c from slot 2 and slot 2 takes the blank
            ' from slot 3, giving [a, c, "", "", ""].
            If Len(fileName(nbrTabs, 0)) < 2 Then
                ' shift everyone from nbrTabs+1 to 4, down one slot:
                For i = nbrTabs To 4
                    resetFileSpecs(i, i + 1)
                    ' The shift stops as soon as the slot just pulled down came from an empty
                    ' slot, because everything below it is already blank.
                    If Len(fileName(i + 1, 0)) < 1 Then Exit For
                Next
            End If
            nbrTabs -= 1
        Loop

        nbrTabs = 0
        Do
            If fileName(nbrTabs, 0) Is Nothing Then fileName(nbrTabs, 0) = ""
            ' nbrTabs becomes the index of the first slot with no usable name, which is 2 in the
            ' example above, or 5 when all five slots are filled.
            If fileName(nbrTabs, 0).Trim.Length < 2 Then Exit Do
            nbrTabs += 1
        Loop While nbrTabs <= 4
        If nbrTabs > 5 Then nbrTabs = 5
        ' The first free slot, or slot 5 when every tab is used, is reset from the blank template
        ' in slot 10.
        resetFileSpecs(nbrTabs, 10)
        ' check that the fileChannel has a readable file name in its record
        i = 0
        If fileName(fileChannel, 0) Is Nothing Then fileName(fileChannel, 0) = ""
        ' When the active tab lost its name in the shift, the highest slot that still has a name
        ' longer than 2 characters becomes active.
        If fileName(fileChannel, 0).Trim.Length < 2 Then
            For i = 4 To 0 Step -1
                If fileName(i, 0) Is Nothing Then fileName(i, 0) = ""
                If fileName(i, 0).Trim.Length > 2 Then
                    fileChannel = i
                    Exit For
                End If
            Next
        End If
        ' i ends at -1 only when the scan above found no named slot, so the active tab falls back
        ' to 0. If the active tab was valid, i stays at 0 and nothing changes.
        If i < 0 Then fileChannel = 0
    End Sub
    ''' <summary>
    ''' Copies every per-tab setting from slot resetToWhich into slot j. The filter operand, field
    ''' and operator arrays keep a second set at index + 10, so they must hold at least resetToWhich
    ''' + 11 entries; for slot 10 that means index 20.
    ''' </summary>
    Sub resetFileSpecs(ByVal j As Integer, ByVal resetToWhich As Integer)
        flObject(j) = flObject(resetToWhich)
        Dim i As Integer
        For i = 0 To 5
            fileName(j, i) = fileName(resetToWhich, i)
        Next
        findCase(j) = findCase(resetToWhich)
        findWW(j) = findWW(resetToWhich)
        concordanceIndex(j) = concordanceIndex(resetToWhich)
        findSelected(j) = findSelected(resetToWhich)
        findConc(j) = findConc(resetToWhich)
        findConcExact(j) = findConcExact(resetToWhich)
        typeOfFilter(j) = typeOfFilter(resetToWhich)
        filterOperande(j) = filterOperande(resetToWhich)
        filterOperande(j + 10) = filterOperande(resetToWhich + 10)
        filterField(j) = filterField(resetToWhich)
        filterField(j + 10) = filterField(resetToWhich + 10)
        filterOperator(j) = filterOperator(resetToWhich)
        filterOperator(j + 10) = filterOperator(resetToWhich + 10)
        findText(j) = findText(resetToWhich)
        FR_FindText(j) = FR_FindText(resetToWhich)
        For i = 0 To UBound(fnPtr, 2) - 1
            fnPtr(j, i) = fnPtr(resetToWhich, i)
        Next
        For i = 0 To UBound(xCol, 2) - 1
            xCol(j, i) = xCol(resetToWhich, i)
        Next
        For i = 0 To UBound(findFilter, 2) - 1
            findFilter(j, i) = findFilter(resetToWhich, i)
        Next
    End Sub
    Sub equalizeColumns(ByVal forceSize As Integer, ByVal colIdx As Integer)
        ' Saves both busy flags so they can be restored exactly on each exit path below.
        If isQuit Or DGV.Columns.Count < 1 Then Exit Sub
        Dim sw As Boolean = blockEvents
        blockEvents = True
        Dim gridBusy As Boolean = isGridBusy
        isGridBusy = True
        ' If this is the start of a session then there may be no rows:
        Dim addedRow As Boolean
        If dgvRowCount < 1 Then
            addedRow = True
            ' A row is added only when the grid is empty, and it is removed again at the end, so
            ' the row count the caller sees does not change.
            DGV.Rows.Add(Split("AA,AA", ",")) 'add empty row...
        End If
        Dim w As Integer = DGV.Width
        ' In dual-row or parallel mode (flag 4 = 1, flag 3 not 5), source and target split the
        ' grid width. A width of 1000 gives 499 and 500, and no other column is touched.
        If fnPtr(fileChannel, 4) = 1 And fnPtr(fileChannel, 3) <> 5 Then
            ' PARALLEL, or Dual Rows:
            Dim wx As Integer = DGV.Width
            DGV.Columns(gridSourceIdx).Width = wx * 0.499
            DGV.Columns(gridTargetIdx).Width = wx * 0.5
            If addedRow Then ' we had added a blank row...
                DGV.Rows.Clear()
                dgvRowCount = 0
            End If
            blockEvents = sw
            isGridBusy = gridBusy
            Exit Sub
        End If
        If fnPtr(fileChannel, 3) = 3 Then
            Dim i As Integer = 0
            For i = 0 To 3
                ' In mode 3, columns 7 to 10 take their header text from propSel; an empty entry
                ' keeps the existing header.
                If propSel(i).Length > 0 Then DGV.Columns(7 + i).HeaderText = propSel(i)
            Next
        End If
        Dim adw(21) As Integer
        Dim newWidth As Single
        Dim Rsdl As Integer
        adw(21) = 0
        Dim i2 As Integer
        ' Adds up the current widths of all tab columns, leaving out the column held at forceSize.
        ' adw(21) is kept apart as the running total, so at most 21 columns fit.
        For i2 = 0 To dgvColumnCount(fileChannel) - 1
            adw(i2) = DGV.Columns(i2).Width
            If forceSize > 0 And i2 = colIdx Then Continue For
            newWidth = newWidth + adw(i2)
        Next
        If newWidth > 0 Then
            ' The scale factor spreads the width left after the fixed column and a 2-pixel margin.
            ' For example, w=1000 and two columns of 300 give 998/600, so each column becomes 499.
            newWidth = (w - forceSize - 2) / newWidth
        End If
        For i2 = 0 To dgvColumnCount(fileChannel) - 1
            If forceSize > 0 And i2 = colIdx Then
                ' do not resize desired column
            Else
                If DGV.Columns(i2).Visible Then DGV.Columns(i2).Width = adw(i2) * newWidth
            End If
            ' Widths are stored per tab in xCol with a minimum of 1; hidden and fixed columns keep
            ' their width but still count toward the total.
            xCol(fileChannel, i2) = DGV.Columns(i2).Width
            If xCol(fileChannel, i2) < 1 Then xCol(fileChannel, i2) = 1
            adw(21) += xCol(fileChannel, i2)
        Next
        ' Any rounding leftover, including a negative one, goes into column 0. In the example,
        ' 1000 - 998 - 1 = 1 makes column 0 500 wide.
        Rsdl = w - adw(21) - 1
        If Rsdl <> 0 Then
            xCol(fileChannel, 0) += Rsdl
            DGV.Columns(0).Width = xCol(fileChannel, 0)
        End If
        If addedRow Then ' we had added a blank row...
            blockEvents = True
            DGV.Rows.Clear()
            dgvRowCount = 0
        End If
        blockEvents = sw
        isGridBusy = gridBusy
    End Sub
    Function linePtrFromDecimal(ByVal decPtr As Long) As String
        ' Encodes a position as two characters, each offset by 33 so neither falls in the control
        ' range used for the 4, 5 and 13 markers. For example, 70000 gives 70000\65501+33 = 34 and
        ' 70000 mod 65501+33 = 4532.
        Dim int1 As Integer = decPtr \ 65501 + 33
        Dim int2 As Integer = decPtr Mod 65501 + 33
        Return ChrW(int1) & ChrW(int2)
    End Function
    Sub selectLine()
        ' select this line (text or header)
        Dim cvalue As Integer
        Dim line As Integer = 0
        Dim linePtrTag As String = ""
        ' Selection is not toggled in modes 5, 6 or 7, while vbBusy is set, or when the grid has
        ' no current cell.
        If fnPtr(fileChannel, 3) = 5 Or fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 7 Or vbBusy Then Exit Sub
        If DGV.CurrentCell Is Nothing Then Exit Sub
        line = fnPtr(fileChannel, 0)
        ' In dataBlock each line is marked by a character 4 (selected) or 5 (not selected),
        ' followed by its two-character position and a carriage return.
        linePtrTag = linePtrFromDecimal(linePtr(line, 0)) & ChrW(13)
        cvalue = InStr(dataBlock, ChrW(4) & linePtrTag, CompareMethod.Binary)
        If cvalue > 0 Then ' set unselected...
            ' Every occurrence of this marker is switched in dataBlock. In singleBlockPtr, which
            ' stores only the two position characters, just the first match is switched, in place.
            dataBlock = dataBlock.Replace(ChrW(4) & linePtrTag, ChrW(5) & linePtrTag)
            DGV.Rows(line).DefaultCellStyle.BackColor = gridBackColor
            cvalue = InStr(singleBlockPtr, ChrW(4) & Mid(linePtrTag, 1, 2), CompareMethod.Binary)
            If cvalue > 0 Then Mid(singleBlockPtr, cvalue, 1) = ChrW(5)
        Else
            cvalue = InStr(dataBlock, ChrW(5) & linePtrTag, CompareMethod.Binary)
            If cvalue > 0 Then
                ' The same toggle in the other direction. If neither marker is found, nothing
                ' changes except that singleBlock and strBuildFilter are copied again from the
                ' current values.
                dataBlock = dataBlock.Replace(ChrW(5) & linePtrTag, ChrW(4) & linePtrTag)
                DGV.Rows(line).DefaultCellStyle.BackColor = gridSelectedBackground
                cvalue = InStr(singleBlockPtr, ChrW(5) & Mid(linePtrTag, 1, 2), CompareMethod.Binary)
                If cvalue > 0 Then Mid(singleBlockPtr, cvalue, 1) = ChrW(4)
            End If
        End If
        singleBlock = dataBlock
        strBuildFilter = New Text.StringBuilder(singleBlockPtr)
    End Sub
    Function thisIsTheLastBlock() As Boolean
        Dim maxLenFinal As Integer
        Dim maxLen As Integer = 250
        ' The end margin is 250 characters, or 50 when flag 6 is 1.
        If fnPtr(fileChannel, 6) = 1 Then maxLen = 50
        maxLenFinal = dataBlock.Length
        If maxLenFinal < fileBlockSize Then maxLenFinal = fileBlockSize
        ' The block counts as last when its start plus its length, or fileBlockSize if that is
        ' larger, reaches into the margin. For example, pointer 900000 + 100000 against a
        ' 1000200-character file with a 250 margin: 1000000 > 999950, so the result is True.
        If flObject(fileChannel).bBlockPointer + maxLenFinal > flObject(fileChannel).bFileLenChars - maxLen Then
            thisIsTheLastBlock = True
        Else
            thisIsTheLastBlock = False
        End If
    End Function
    Sub scrollLargeDown()
        Dim i As Integer
        ' scroll down by a window's length on a PgDn
        If isPcom Then Exit Sub
        If flObject(fileChannel).bStatus = 0 Then Exit Sub ' no file opened
        suspendDisplay = False ' may have been disturbed...
        If Not dgvVerifySelectedLineColumn(False) Then Exit Sub

        If Not WebBrowserTarget.Visible Then fileLastTU = 0
        ' In manual mode, a page-down on the last page only moves the selection to the last row.
        If lastPageDisplayed And autoMode = 0 Then
            fnPtr(fileChannel, 0) = dgvRowCount - 1
            selectCell(False)
            Exit Sub
        End If
        ' FIRST DISPLAY THE PAGE FORWARD FROM THE END OF CURRENT PAGE, ...
        fnPtr(fileChannel, 2) = linePtr(dgvRowCount - 1, 1)
        fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
        ' The text after the old page's end is captured before redisplay, so that in auto mode the
        ' matching row can be found again among the new rows.
        Dim endOfLastPgText As String = LineAfterEndText
        If autoMode <> 0 Then allowGoToLastLine = False
        displayEditorPage(True, False)

        If autoMode <> 0 Then
            For i = 0 To 4
                If i > dgvRowCount - 1 Then Exit For
                fnPtr(fileChannel, 0) = 0
                ' The scan covers at most the first five new rows. i stops at the row whose Tag
                ' contains that text, or at 5 or at dgvRowCount when no row matches.
                If InStr(DGV.Rows(i).Tag.ToString, endOfLastPgText, CompareMethod.Binary) > 0 Then Exit For
            Next
            ' A match selects its row. Otherwise row 0 is used, with a message when running under
            ' the debugger.
            If i < 5 And i < dgvRowCount Then
                fnPtr(fileChannel, 0) = i
            Else
                If isDebugger Then WfMessageBox("Sync problem after a ScrollLargeDown", MsgBoxStyle.OkOnly, "+Tools")
                fnPtr(fileChannel, 0) = 0
            End If
            selectCell(False)
            DGV.Refresh()
            waitMilliSeconds(1, True)
        End If

        If thisIsTheLastBlock() And autoMode = 0 Then
            fnPtr(fileChannel, 0) = dgvRowCount - 1
            selectCell(False)
        End If

        ' Position 9 is set to the selected row's start so that later line moves begin from the
        ' visible selection.
        fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 0)
    End Sub
    Sub scrollLargeUp()
        ' scroll backwards by a window's length on a PgUp
        If isPcom Then Exit Sub
        If flObject(fileChannel).bStatus = 0 Then Exit Sub ' no file opened
        suspendDisplay = False ' may have been disturbed...
        If Not WebBrowserTarget.Visible Then fileLastTU = 0
        If Not dgvVerifySelectedLineColumn(False) Then Exit Sub
        ' Position 9 starts at the selected row and position 2 is kept no later than it.
        fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 1)
        If fnPtr(fileChannel, 2) > fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
        ' -2 is a marker meaning no earlier page start was found in the current block.
        Dim result As Integer = -2
        blockEvents = True
        If fnPtr(fileChannel, 2) > 100 Then
            ' Walks back one page's worth of lines, dgvRowCount - 1, from the first displayed row.
            ' A result that does not lie before position 2 counts as a failure.
            result = moveLinesBackInBlock(dgvRowCount - 1, linePtr(0, 1))
            If result >= fnPtr(fileChannel, 2) Then
                result = -2
            Else
                fnPtr(fileChannel, 2) = result
            End If
        End If
        ' When both the block and position 2 are near the start of the file, the view simply jumps
        ' to the start.
        If flObject(fileChannel).bBlockPointer < 100 And fnPtr(fileChannel, 2) < 100 Then
            scrollToStart()
            Exit Sub
        End If
        ' Within the last 12000 characters of the file, weHitTheLastLine can also force the
        ' whole-block path.
        If fnPtr(fileChannel, 2) > flObject(fileChannel).bFileLenChars - 12000 Then
            If weHitTheLastLine() Then result = -2
        End If
        ' The previous block is needed when nothing was found in this block, or when position 2 is
        ' almost at the block's start and no filter is applied.
        If result = -2 Or (fnPtr(fileChannel, 2) < 10 And FilterIsApplied(fileChannel) = 0) Then

            ' PART II: A previous line is not in this block... open previous block, go back this many lines...

            moveBackInFileNbrOfLines(dgvRowCount - 1)
            displayEditorPage(True, True)
            isGridBusy = False
            blockEvents = False
            Exit Sub
        End If
        ' When scrolling reaches the top of the file, the selection goes to row 0.
        If flObject(fileChannel).bBlockPointer < 100 And fnPtr(fileChannel, 2) < 100 Then fnPtr(fileChannel, 0) = 0
        displayEditorPage(False, True)
        allowGoToLastLine = False
        blockEvents = False
        selectCell(False)
    End Sub
    ''' <summary>
    ''' Advances position 9 by howManyLines counted entries inside dataBlock, loading another block
    ''' when this one runs out. It returns False at an empty block or at the end of the file.
    ''' </summary>
    Function moveInBlockForward(ByVal howManyLines As Integer) As Boolean
        Dim i As Integer
        Dim startPos As Integer
        Dim ln As Integer = 0
        Dim rg As Integer
        Dim Iter As Integer = 0
        Dim recoverPt As Integer
        Dim currentTagLine As String = ""
        If dataBlock.Length < 1 Then
            Return False
        End If
        If Not WebBrowserTarget.Visible Then fileLastTU = 0
        utf8Delta = 0
        ' For the bUnicode 3 encoding, utf8Delta takes the diffUTF16toUTF8 result for the block
        ' text before position 9.
        If fnPtr(fileChannel, 3) <> 5 AndAlso flObject(fileChannel).bUnicode = 3 And fnPtr(fileChannel, 9) > 1 Then
            utf8Delta = diffUTF16toUTF8(Mid(dataBlock, 1, fnPtr(fileChannel, 9)))
        End If
        startPos = fnPtr(fileChannel, 0)
        startPos = linePtr(startPos, 1)
        setStartEndOfEntry(startPos, currentTagLine)
        ' recoverPt keeps the starting position so that a pass that gets no further than it is
        ' treated as the end of the file.
        recoverPt = fnPtr(fileChannel, 9)
        For rg = 1 To howManyLines
            Iter = 0
            ln = startPos
            ' Up to 20 tries: while setStartEndOfEntry returns the same entry text, position 9 is
            ' moved on by 4 to get past it.
            Do While Iter < 20
                setStartEndOfEntry(startPos, thisEntry)
                Iter += 1
                If currentTagLine <> thisEntry Or fnPtr(fileChannel, 9) = 0 Then Exit Do
                fnPtr(fileChannel, 9) += 4
            Loop

            currentTagLine = thisEntry
            If fnPtr(fileChannel, 9) < 1 Or startPos < 1 Then
                ' A new block is appended only when singleBlock is empty and more than 20
                ' characters of the file lie beyond the current block; otherwise both positions
                ' are zeroed.
                If singleBlock.Length = 0 And flObject(fileChannel).bBlockPointer + dataBlock.Length < flObject(fileChannel).bFileLenChars - 20 Then

                    addOneBlock()

                    ln = startPos
                    setStartEndOfEntry(startPos, thisEntry)

                    currentTagLine = thisEntry
                Else
                    fnPtr(fileChannel, 9) = 0
                    startPos = 0
                End If
            End If
            ' The end of the file is reported when startPos did not move past ln, when either
            ' position is zero, or when position 9 has not passed recoverPt.
            If ln >= startPos Or fnPtr(fileChannel, 9) < 1 Or startPos < 1 Or fnPtr(fileChannel, 9) <= recoverPt Then
                statusPrefix = "End of file!  "
                fileLastTU = 2
                Return False
            End If
            ' An entry for which lineStatusAndSplit does not return 1 does not count toward
            ' howManyLines. At most 257 entries are examined, so the loop always stops.
            If lineStatusAndSplit(thisEntry, True) <> 1 Then rg -= 1
            i += 1
            If rg >= howManyLines Or i > 256 Then
                Exit For
            End If
            fnPtr(fileChannel, 9) = startPos
        Next
        Return True
    End Function
    ''' <summary>
    ''' Walks backwards from startFrom, or from the end of the block when startFrom is out of range,
    ''' and returns the start of the earliest entry counted. howManyLines is passed by reference and
    ''' reduced for each entry, so the caller sees how many lines remain. It returns 0 whenever the
    ''' scan reaches the start of the block.
    ''' </summary>
    Function moveLinesBackInBlock(ByRef howManyLines As Integer, Optional ByVal startFrom As Integer = 0) As Integer
        Dim startPos As Integer
        Dim loopCount As Integer
        Dim closePos As Integer
        Dim prevPos As Integer = 0
        If dataBlock.Length < 1 Then
            Return 0
        End If
        If startFrom > 0 And startFrom <= dataBlock.Length Then
            startPos = startFrom
        Else
            startPos = dataBlock.Length
        End If
        If startPos < 1 Then Return 0

        ' SUB PART I: Find the pay tag just before this line:
        ' scan backwards until find begin of current line:
        startPos = posRevEndTag(dataBlock, startPos)
        ' Steps 16 characters back from the end tag and then past any CR or LF, so that the next
        ' start-tag search finds the entry before this one.
        startPos -= 16
        If startPos < 1 Then Return 0
        Do While InStr(vbCrLf, Mid(dataBlock, startPos, 1)) > 0
            startPos -= 1
            If startPos < 1 Then Return 0
        Loop
        Do While startPos > 0
            ' closePos is where the pay tag starts:
            closePos = posRevStartTag(dataBlock, startPos)
            If closePos < 1 Then Return 0 ' either no start tag, or begin of block, etc...
            ' When flag 5 is 0, the entry starts one character after the start tag found.
            If fnPtr(fileChannel, 5) = 0 Then
                ' true "begin" is not only at the start of the current line but also includes a CRLF sequence:
                prevPos = closePos + 1
            Else
                prevPos = closePos
            End If
            ' Prepare startPos pointer to change to prev pay tag:
            If startPos > prevPos + endEntryTag.Length Then
                closePos = posEndTag(dataBlock, prevPos + 1)
                If closePos > 0 Then
                    ' connect like: [pay tag] <tu ...> [text data] [/tu]...
                    If fnPtr(fileChannel, 5) <> 0 Then closePos += (endEntryTag.Length + 1)
                    thisEntry = Mid(dataBlock, prevPos, closePos - prevPos + 1)
                    ' Assume this is a full TU:
                    If lineStatusAndSplit(thisEntry, False) = 1 Then
                        howManyLines -= 1
                    End If
                End If
            End If
            Do While InStr(vbCrLf, Mid(dataBlock, prevPos, 1)) > 0
                prevPos -= 1
                If prevPos < 1 Then Return 0
            Loop
            loopCount += 1
            ' The loop has a fixed cap of 99999 entries.
            If loopCount > 99999 Then Return 0
            startPos = prevPos - 1
            If howManyLines < 1 Then Exit Do
            If startPos > 2 Then
                ' Skips the characters in listOfWhiteSpaces so that the next search starts from
                ' the text of the previous entry.
                Do While listOfWhiteSpaces.IndexOf(Mid(dataBlock, startPos, 1)) > -1
                    ' skip all the CR's and blanks till we find the previous sentence to the pay tag...
                    startPos -= 1
                    If startPos < 2 Then Return 0
                Loop
            End If
        Loop
        Return prevPos
    End Function
    Sub scrollSmallDown()
        ' This scrolls the view of the datagridview in the DGV based on the current textpointer and textblock.
        ' Check that the selected TU in datagridview is near the end; in which case we'd add one more TU to
        ' the datagridview and remove the first one, to keep a kind of window on the file.
        Dim storeSuspend As Boolean = suspendDisplay
        If isPcom Then Exit Sub
        If flObject(fileChannel).bStatus = 0 Then Exit Sub
        suspendDisplay = False ' done in case EnableRow...
        If Not WebBrowserTarget.Visible And autoMode = 0 Then fileLastTU = 0
        ' Being on the last row either reports the end of the file, when the last page is shown,
        ' or drops the first row and adds one at the bottom.
        If fnPtr(fileChannel, 0) >= dgvRowCount - 1 Then ' we're on the last (or one-before-the-last line)
            If lastPageDisplayed Then
                ' we are currently displaying the last line in the pointer value: do not move
                fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 1)
                statusPrefix = "End of file!  "
                fileLastTU = 2
            Else
                ' remove the first line of the display, and set display pointer to one
                ' line forward:
                scrollPageOneLineDown()
            End If
        Else
            fnPtr(fileChannel, 0) += 1
        End If
        blockEvents = True
        isGridBusy = True
        ' Any exception from cell selection or setToolStrip is ignored, so the flags below are
        ' still restored.
        Try
            If fnPtr(fileChannel, 0) > -1 And fnPtr(fileChannel, 0) < dgvRowCount Then
                DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected = True
            End If
            If Not WebBrowserTarget.Visible And autoMode = 0 Then setToolStrip()
        Catch ex As Exception
        End Try
        blockEvents = False
        isGridBusy = False
        suspendDisplay = storeSuspend
    End Sub
    Function moveBackInFileNbrOfLines(ByVal howManyLines As Integer) As Boolean
        ' Attempt to move back one block backwards...
        Dim startFrom As Integer = 0
        Dim startOfBlock As Integer = 0
        Dim lastSrcEntry As String = ""
        ' startFrom is read before the fallback to position 2. So when position 9 was below 1, no
        ' in-block result can be accepted and the previous block is always loaded.
        startFrom = fnPtr(fileChannel, 9)
        If fnPtr(fileChannel, 9) < 1 Then fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
        If fnPtr(fileChannel, 9) > 1 Then startOfBlock = moveLinesBackInBlock(howManyLines, fnPtr(fileChannel, 9))
        ' If nothing was found and the block already starts at the file start, there is nowhere
        ' further back to go.
        If startOfBlock = 0 AndAlso flObject(fileChannel).bBlockPointer < 10 Then Return False
        If startOfBlock < startFrom And startOfBlock > 0 Then
            fnPtr(fileChannel, 9) = startOfBlock
            If fnPtr(fileChannel, 2) > fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9) - 2
            If fnPtr(fileChannel, 2) < 1 Then fnPtr(fileChannel, 2) = 1
            Return True
        End If

        ' end of subpart I;
        '     2: no way of finding a hit within the current block.  Open the previous block and find
        '        a start point in the new block:

        If fnPtr(fileChannel, 2) > fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9) - 2
        If fnPtr(fileChannel, 2) < 1 Then fnPtr(fileChannel, 2) = 1
        startOfBlock = 0
        Do While startOfBlock < 32 And howManyLines > 0
            startFrom = fnPtr(fileChannel, 2)
            If startFrom < 1 Then startFrom = 1
            ' Up to 4096 characters from position 2, minus their last 10, serve as an anchor for
            ' finding the same place in the block that is read next.
            lastSrcEntry = Mid(dataBlock, startFrom, 4096)
            If Len(lastSrcEntry) > 10 Then lastSrcEntry = Mid(lastSrcEntry, 1, Len(lastSrcEntry) - 10)
            ' The block start moves back by half a block, and by at least 16000 characters. For
            ' example, fileBlockSize 20000 gives 10000, which is raised to 16000. The block start
            ' is not allowed to go below 0.
            startFrom = fileBlockSize / 2
            If startFrom < 16000 Then startFrom = 16000
            flObject(fileChannel).bBlockPointer -= startFrom
            If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - 100 Then Return False
            If flObject(fileChannel).bBlockPointer < 0 Then flObject(fileChannel).bBlockPointer = 0
            readBinaryText(flObject(fileChannel).bBlockPointer, False)
            If dataBlock.Length < 10 Then Return False
            ' The anchor's last occurrence in the new block becomes position 2; if it is missing,
            ' the end of the block is used. Position 9 is raised to at least that point.
            fnPtr(fileChannel, 2) = InStrRev(dataBlock, lastSrcEntry, , CompareMethod.Binary)
            If fnPtr(fileChannel, 2) < 1 Then fnPtr(fileChannel, 2) = dataBlock.Length
            If fnPtr(fileChannel, 9) < fnPtr(fileChannel, 2) Then fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
            If fnPtr(fileChannel, 9) > 1 Then
                startFrom = fnPtr(fileChannel, 9)
                ' howManyLines is reduced by reference here, so lines already counted in later
                ' blocks are not counted again on the next pass.
                startOfBlock = moveLinesBackInBlock(howManyLines, fnPtr(fileChannel, 9))
            End If
            If startOfBlock < fnPtr(fileChannel, 9) And startOfBlock > 1 Then
                fnPtr(fileChannel, 9) = startOfBlock
                If fnPtr(fileChannel, 2) > fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
                Return True
            End If
            If flObject(fileChannel).bBlockPointer < 10 Then Return False
            ' startOfBlock also serves as the attempt counter, so an unaccepted result of 32 or
            ' more ends the loop.
            startOfBlock += 1
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the nearest "&lt;trans-unit" at or before fromPos whose
    ''' opening tag, up to its first "&gt;", does not contain "untranslatable". It returns 0 when
    ''' there is none.
    ''' </summary>
    Function findPreviousTransUnit(ByVal fromPos As Integer) As Integer
        Dim posBeg As Integer = InStrRev(dataBlock, "<trans-unit", fromPos, CompareMethod.Binary)
        Dim posUnt As Integer
        While posBeg > 0
            posUnt = InStr(posBeg, dataBlock, "untranslatable", CompareMethod.Binary)
            If posUnt = 0 Or posUnt > InStr(posBeg, dataBlock, ">", CompareMethod.Binary) Then
                Return posBeg
            End If
            posBeg = InStrRev(dataBlock, "<trans-unit", posBeg - 2, CompareMethod.Binary)
        End While
        Return 0
    End Function
End Class
