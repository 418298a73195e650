Imports System.Math
Imports Microsoft.VisualBasic.FileIO
Imports PlusTools.g
Imports PlusTools.LanguageClassification

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub grabPageBackward(thisPercent As Integer)
        Dim savedLastLine As Integer
        Dim savedLastLinePtr As Integer
        Dim savedStartBlock As Integer
        Dim savedEndBlock As Integer
        Dim sourceColumnWidth As Integer
        Dim targetColumnWidth As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        savedEndBlock = 0

        ' The test label is limited to the column width and 1000 pixels high, so its Height gives
        ' the row height for the wrapped text.
        gridLabelTestSize.MaximumSize = New Size(DGV.Columns(1).Width, 1000)
        gridHeight = gridColumnHeaderHeight

        ' always set the file pointer to DGV.Rows(0) when coming out of Backward 
        fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
        sourceColumnWidth = DGV.Columns(gridSourceIdx).Width
        targetColumnWidth = DGV.Columns(gridTargetIdx).Width

        k = 0

        ' k caps the backward walk at 256 entries even if few rows are counted, because entries
        ' that lineStatusAndSplit rejects do not raise j.
        Do Until j >= gridMaxVisibleLines Or k >= 256


            If k > 0 Then
                ' Loop through going backwards one entry at a time
                savedLastLinePtr = fnPtr(fileChannel, 9)
                moveBackInFileNbrOfLines(1)
                ' If moving back one line did not move the pointer, step back 10 characters before
                ' the previous start tag and search from there.
                If fnPtr(fileChannel, 9) >= savedLastLinePtr Then
                    ' The search for a previous line failed. A backup is attempted to create one. 
                    fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9) - 10) - 10
                End If

                If fnPtr(fileChannel, 9) < 1 Then
                    ' reaching the BOF. Exit the Do loop that fills DGV
                    Exit Do
                End If
            End If

            ' Find the entire entry in the TM file
            setStartEndOfEntry(savedStartBlock, thisEntry)

            If savedStartBlock < fnPtr(fileChannel, 9) And
               fnPtr(fileChannel, 9) > 10 And
               k < 2 Then
                ' backup was not enough. Back up to the start of an entry.
                fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9))
                ' In this case, when backing up, don't display the incomplete.
                ' No need to test Return for Nothing
                If fnPtr(fileChannel, 9) > 0 Then fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9) - 4)

                setStartEndOfEntry(savedStartBlock, thisEntry)
                fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
            End If

            ' Special case when positioning is at line index 0, try to stay there every time. 
            If k = 0 Then
                ' On the first pass, the starting position is stored in row 321 of linePtr.
                linePtr(321, 1) = fnPtr(fileChannel, 9)
                linePtr(321, 0) = 0
            End If

            ' Fill in savedEndBlock on the first iteration
            If savedEndBlock = 0 Then
                savedEndBlock = fnPtr(fileChannel, 9)
            End If

            ' Beginning of file test
            If fnPtr(fileChannel, 9) < 3 Or savedStartBlock < fnPtr(fileChannel, 9) Then
                ' This is the beginning of the TM file...but make sure this beginning was not the result of a filtering action. 
                If flObject(fileChannel).bBlockPointer < 10 Then
                    savedStartBlock = 1

                    ' In this case, setting the pointer to first display in DGV is equal to 1
                    ' No need to call calcScrollbarPosition() here
                    fnPtr(fileChannel, 2) = 1
                End If
                Exit Do
            End If

            If lineStatusAndSplit(thisEntry, True) = 1 Then
                If fnPtr(fileChannel, 4) = 1 Then
                    ' When Displaying a "TU" view
                    getTUfieldsReadyForDisplay()
                    ' Only the longer of source and target, by character count, sets the row
                    ' height.
                    If tuFields(tuSourceIdx).Length > tuFields(tuTargetIdx).Length Then
                        gridLabelTestSize.Text = tuFields(tuSourceIdx)
                    Else
                        gridLabelTestSize.Text = tuFields(tuTargetIdx)
                    End If
                    gridHeight += gridLabelTestSize.Height
                Else
                    ' When Displaying a "Line" view
                    gridHeight += dgvRowHeight
                End If

                ' Stops once the accumulated height exceeds the given share of the grid. With
                ' thisPercent 50 and gridMaxHeight 800 that is 400 pixels. The pointer goes back
                ' to the last entry that still fitted, so the overflowing entry is not shown.
                If gridHeight > gridMaxHeight * (thisPercent / 100) Then
                    fnPtr(fileChannel, 9) = savedEndBlock
                    Exit Do
                End If

                savedEndBlock = fnPtr(fileChannel, 9)
                j += 1

            End If

            savedStartBlock = fnPtr(fileChannel, 9)
            k += 1

        Loop

        ' The first-row pointer must never lie after the position the walk reached.
        If fnPtr(fileChannel, 2) > fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
        Exit Sub

    End Sub

    Public Sub centerLine()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim savedLinePtr As Long
        Dim savedBlock As Long
        Dim initialCursorPos As String
        initialCursorPos = ""

        Dim savedR0 As Integer
        Dim savedR9 As Integer
        Dim savedBlockPtr As Long
        Dim savedCursorPosBeforeCenterLine As Integer


        ' Centring is skipped unless autoMode is 0.
        If autoMode <> 0 Then Exit Sub

        ' These values are restored if the selected row cannot be found after recentring.
        savedR0 = fnPtr(fileChannel, 2)
        savedR9 = fnPtr(fileChannel, 9)
        savedBlockPtr = flObject(fileChannel).bBlockPointer
        savedCursorPosBeforeCenterLine = fnPtr(fileChannel, 0)

        ' The TU identifier is the line# of the source text. Store the line# value in LinePtr(DGV.SelectedCells.Item(0).RowIndex, 1)
        m = linePtr(fnPtr(fileChannel, 0), 1)
        savedLinePtr = CInt(linePtr(fnPtr(fileChannel, 0), 0))


        initialCursorPos = DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString

        ' Special cases where pointer is set to top of file but we're not at the top, trigger a move to the top. 
        If fnPtr(fileChannel, 0) < 3 And fnPtr(fileChannel, 2) > 500 Then

            ' need to do this twice in a call to watch out for an infinite loop...most likely an error elsewhere
            For j = 0 To 3
                suspendDisplay = False

                savedBlock = linePtr(0, 0)
                k = fnPtr(fileChannel, 0)

                ' The TU identifier is the line# of the source text. Store the line# value in LinePtr(DGV.SelectedCells.Item(0).RowIndex, 1)


                scrollSmallUp(True)

                ' linePtr(0, 1) will never be equal to 0. This test is safe.
                If linePtr(0, 1) = m Or
                   linePtr(0, 0) = savedBlock Then
                    fnPtr(fileChannel, 0) = k
                    Exit For
                End If

                ' Add top column and margin height
                i = gridColumnHeaderHeight

                ' Only the first five rows are checked. The first row whose linePtr height passes
                ' 30% of the grid becomes the cursor row.
                For k = 0 To DGV.Rows.Count - 1
                    If k > 4 Then Exit For
                    i += DGV.Rows(k).Height
                    If linePtr(k, 2) > gridMaxHeight * 0.3 Then
                        fnPtr(fileChannel, 0) = k
                        Exit For
                    End If
                Next

                suspendDisplay = True
            Next
        End If

        suspendDisplay = True

        ' Locate the approximate original location in the file
        For k = 0 To DGV.Rows.Count - 1
            ' Match by Tag first, or by the stored line position when the Tag differs.
            If DGV.Rows(k).Tag.ToString = initialCursorPos Or
               linePtr(k, 0) = savedLinePtr Then

                fnPtr(fileChannel, 0) = k
                selectCell(False)

                ' If this sub was called by the file splitting routine and it found that 
                ' a TU has a length of 0, then jump to previous valid TU.

                If InStr(statusPrefix, "Beginning ") > 0 And Len(singleBlock) > 10 Then

                    ' Return value was not tested for Nothing
                    j = linePtr(k, 1)
                    j = findPreviousTransUnit(j)
                    If j > 0 Then
                        statusPrefix = ""
                        fileLastTU = 0
                    End If
                End If

                Exit For
            End If
        Next

        ' Put the selected row in the center of the grid
        m = linePtr(fnPtr(fileChannel, 0), 1)
        initialCursorPos = DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString
        If initialCursorPos Is Nothing Then initialCursorPos = ""

        ' Add column header height
        gridHeight = gridColumnHeaderHeight

        ' Walk up from the selected row until the rows above it fill 40% of the grid, and make
        ' that row the top. If the rows never fill 40%, the page is not redrawn.
        For j = fnPtr(fileChannel, 0) To 0 Step -1
            gridHeight += DGV.Rows(j).Height
            If gridHeight > gridMaxHeight * 0.4 Then

                ' Position the screen in the center again 
                fnPtr(fileChannel, 2) = linePtr(j, 1)
                fnPtr(fileChannel, 9) = 1

                ' **************************************************
                suspendDisplay = False
                allowGoToLastLine = False
                displayEditorPage(False, False)
                ' **************************************************

                suspendDisplay = True
                Exit For
            End If
        Next

        ' Locate the cell index on the new view.
        k = 0
        ' Row indexes change after the redraw, so the selected row is found again by its Tag.
        For j = 0 To dgvRowCount - 1
            If Not DGV.Rows(j).Tag Is Nothing Then
                If DGV.Rows(j).Tag.ToString = initialCursorPos Then
                    fnPtr(fileChannel, 0) = j
                    selectCell(True)
                    k = 1

                    Exit For

                End If
            End If
        Next

        ' Fail safe. When the view is changed, the cursor sometimes ends up at 0,0. 
        If k = 0 Then
            ' try setting the original file pointer 
            flObject(fileChannel).bBlockPointer = savedBlockPtr

            ' Relocation failed, so the state saved on entry is restored before redrawing.
            fnPtr(fileChannel, 2) = savedR0
            fnPtr(fileChannel, 9) = savedR9
            fnPtr(fileChannel, 0) = savedCursorPosBeforeCenterLine

            ' then refresh the view
            displayEditorPage(False, False)


            ' Show an alert if in Debugger
            If dgvRowCount < 2 Then
                If isDebugger Then
                    WfMessageBox("Error in centerLine()", vbOKOnly, "+Tools")
                End If
            End If

            ' Try selecting the original Cell a second time.
            fnPtr(fileChannel, 0) = savedCursorPosBeforeCenterLine
            selectCell(True)

        End If

        goGetOneTU()

    End Sub

    ' compress the fileIndex as much as possible to save memory space in case of a huge TM. 
    Public Sub compressRedundantIndex()
        Dim m As Integer
        Dim i As Integer
        Dim s As String
        Dim strLen As Integer
        Dim percentDone As Integer

        percentDone = 0
        s = ""
        strLen = redundantIndex.Length
        ' Fewer than 10 characters is at most one record, which can have no later copy, so the
        ' index stays as is.
        If strLen < 10 Then Exit Sub

        For m = 1 To strLen - 1 Step 9
            percentDone += 1

            If percentDone = 300 Then
                ' percentDone first counts records and is then reused as the percentage. At m =
                ' 45001 of 90000 it shows 50%.
                percentDone = CInt((m / strLen) * 100)
                s = "Pointer: " & Format(m, "###,##0") & "      " & Str(percentDone) & "%"
                refreshProgressBar((percentDone), s)
                If processFailedOrCancelled Then
                    Exit For
                End If
                percentDone = 0
            End If

            '  Search for a pointer widow and prepare deleting it.
            If InStr(m + 8, redundantIndex, Mid(redundantIndex, m, 9)) = 0 Then
                If m < strLen - 7 Then
                    ' StringBuilder indexes start at 0 while Mid and InStr start at 1, so m - 1 to
                    ' m + 7 covers the same 9 characters. This requires strBuild1 to hold the same
                    ' text as redundantIndex.
                    For i = m - 1 To m + 7
                        strBuild1(i) = " "c
                    Next
                End If
            End If

        Next
        ' Blanked records become runs of nine spaces, and removing those runs closes the gaps.
        redundantIndex = Replace(strBuild1.ToString, StrDup(9, " "), "")
    End Sub

    Public Sub getTUfieldsReadyForDisplay()
        Dim i As Integer
        Dim j As Integer
        Dim isRTF_Tagged_Text As Boolean
        j = -1

        ' Exits unless the target index is below the last field.
        If tuTargetIdx >= tuFields.Length - 1 Then Exit Sub

        ' Trim white spaces is a time eater. Let's do it only when needed. 

        isRTF_Tagged_Text = InStr(thisEntry, vbVerticalTab) > 0
        ' j stays -1 when tags are hidden and becomes 0 when they are shown. It is passed on to
        ' the tag conversion below.
        If catShowTags Then j = 0

        If InStr(tuFields(tuTargetIdx), "  ") > 0 Then trimWhiteSpaces(tuFields(tuTargetIdx), "", 0)

        If fnPtr(fileChannel, 3) = 5 Then
            ' Not a "good idea" to do this when editing. So don't do this in Edit Display Mode. 
            If j = -1 Then
                ' When a view has only text lines and no tags
                ' Looking for an intentional XLIFF text representation of < > & "
                ' in the form of a tag. That's not ok ... replace tag by text. 
                If InStr(tuFields(tuSourceIdx), lessThan) > 0 Then tuFields(tuSourceIdx) = removePlusToolsTags(tuFields(tuSourceIdx), False)
                If InStr(tuFields(tuTargetIdx), lessThan) > 0 Then tuFields(tuTargetIdx) = removePlusToolsTags(tuFields(tuTargetIdx), False)
            End If

            If InStr(tuFields(tuSourceIdx), "<") > 0 Then tuFields(tuSourceIdx) = tagXLIFFSegment_To_Display(tuFields(tuSourceIdx), 0, j, False)
            If InStr(tuFields(tuTargetIdx), "<") > 0 Then tuFields(tuTargetIdx) = tagXLIFFSegment_To_Display(tuFields(tuTargetIdx), 0, j, False)

            ' Non-breaking spaces are shown as "⚬" so they stand out from ordinary spaces.
            If InStr(tuFields(tuSourceIdx), ChrW(160)) > 0 Then tuFields(tuSourceIdx) = Replace(tuFields(tuSourceIdx), ChrW(160), "⚬")
            If InStr(tuFields(tuTargetIdx), ChrW(160)) > 0 Then tuFields(tuTargetIdx) = Replace(tuFields(tuTargetIdx), ChrW(160), "⚬")

            If InStr(tuFields(tuSourceIdx), "&") > 0 Or InStr(tuFields(tuTargetIdx), "&") > 0 Then
                ' if the display mode is XLIFF, we map any &...; by the characters.
                ListReplace(tuFields(tuSourceIdx), "&nbsp;: ,&lt;:<,&gt;:>,&amp;:&", CompareMethod.Binary)
                ListReplace(tuFields(tuTargetIdx), "&nbsp;: ,&lt;:<,&gt;:>,&amp;:&", CompareMethod.Binary)
            End If

        End If

        For i = 0 To tuFields.Length - 1
            If tuFields(i) IsNot vbNullString Then
                ' A carriage return, or a vertical tab anywhere in the entry, causes unprintable
                ' characters to be encoded.
                If InStr(tuFields(i), vbCr) > 0 Or isRTF_Tagged_Text Then encodeUnprintables(tuFields(i))

                ' this test is very useful. There is an effet of reducing the screen flicker (or even cut down on the affect 
                ' of at least two tasks being at cross-purpose without the need for using an idle timer to stabilize the view)
                If tuFields(i).Length > 16000 Then
                    ' Long fields are cut to 16000 characters plus "…".
                    tuFields(i) = Mid(tuFields(i), 1, 16000) + "…"
                End If
            Else
                ' Null fields become empty strings so that callers can read Length.
                tuFields(i) = ""
            End If
        Next
        Exit Sub

    End Sub
    Public Sub addOneBlock()
        ' This routine adds a little text to the buffer. 
        ' it is called from everywhere in WF


        ' When the system is idle and no user disturbance is detected, look for more blocks
        ' by adding 2000 characters to the Block, then re-process ADDBLOCK. 

        If dataBlock.Length > 2000000 Then Exit Sub

        Dim localDataBlockPtr As Integer
        Dim localSavedBlockPtr As Long

        localSavedBlockPtr = 0

        fnPtr(fileChannel, 9) = dataBlock.Length ' maybe needed for grabpage view or just for sanity?

        'AFAIK, flObject(fileChannel).bBlockPointer is used only in two functions.  It should be used only in one bufer
        ' This variable is synchronized with the dataBlock.Length
        ' dataBlock.Length + flObject(fileChannel).bBlockPointer should equal a constant usnig file buffer. 
        localDataBlockPtr = InStrRev(dataBlock, endEntryTag)

        ' Avoid seeding "Double endEntry tag" right before the last character in the TM, (Catscan file).  
        ' This line used to be in the specific CATSCAN LOADING routine. 
        If localDataBlockPtr > 0 And localDataBlockPtr + endEntryTag.Length < dataBlock.Length - 1 Then dataBlock = Mid(dataBlock, 1, localDataBlockPtr + endEntryTag.Length)

        ' calculate the length of the original 
        localSavedBlockPtr = flObject(fileChannel).bBlockPointer + dataBlock.Length + utf8Delta
        utf8Delta = 0

        ' save the original dataBlock
        Dim savedDataBlock As String
        savedDataBlock = dataBlock

        If InStr(fileName(fileChannel, 0), "://") > 0 Then
            DGV.Refresh()
        End If
        Call readBinaryText(localSavedBlockPtr, True)

        ' Restore the position to the end of the NEW dataBlock so ADDBLOCK starts processing from that offset.
        flObject(fileChannel).bBlockPointer = localSavedBlockPtr
        ' After the read, dataBlock holds only the new text, so the saved text is put in front of
        ' it.
        dataBlock = savedDataBlock & dataBlock
        savedDataBlock = ""

    End Sub

    Public Sub runFilterOnFile()
        '  Original  function name was called: performSourceSegmentFiltering
        '  Master filter was applied to a file after a previous file filtering has been done. 
        '  From the original file, two intermediate strings are built:
        ' 1)  for catscan must be sorted. Result in strBuild1. This element is a string, it can be appended to 'WorkingBlock. 
        ' 2)  only the line number pointers are retained. No need to append them with the line index. 

        singleBlock = ""
        singleBlockPtr = ""
        lastFilterInspectedBlock = -1
        FilterIsApplied(fileChannel) = 2
        linesInsingleBlock = 0
        fnPtr(fileChannel, 2) = 1
        ' The grid line count is set aside during the fetch and restored afterwards.
        savedGridCntLines = fnPtr(fileChannel, 7)
        fnPtr(fileChannel, 7) = 0

        ' Patch for this to work with catscan. 
        If typeOfFilter(fileChannel) = 3 Then
            typeOfFilter(fileChannel) = 0
            FilterIsApplied(fileChannel) = 0
            theJob = 14
            processEntireFile("Indexing the TM")
            busFormClose()
            typeOfFilter(fileChannel) = 3
            FilterIsApplied(fileChannel) = 2
        End If

        ' The fetch must start at the beginning of the file.
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 9) = 1
        FilterIsApplied(fileChannel) = 2
        filterPointerBlock = -1
        theJob = 6
        Call processEntireFile("Fetching data")


        ' fnPtr(fileChannel, 1) & fnPtr(fileChannel, 8) hold the start and end block to process. 

        theJob = 0
        ' These values of 0 & 1 (Cells 1 or 0) are of no importance. Simply make them diff. 
        ' Synchronization must be done by the linePtr(R0, channel) = fnPtr(FileChannel, 2)
        ' File Filtering is way behind (before April 2022). an awful lot of bugs in a pretty flaky sub show up
        ' if fnPtr(0,filechannel) <> fnPtr(1,filechannel)).  Fix - synch the variables. 

        fnPtr(fileChannel, 7) = savedGridCntLines
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 9) = 1

        FilterIsApplied(fileChannel) = 0


        If strBuild1 Is Nothing Then strBuild1 = New Text.StringBuilder("")
        If strBuildFilter Is Nothing Then strBuildFilter = New Text.StringBuilder(StrDup(4, ChrW(2)))

        singleBlock = strBuild1.ToString

        Dim k As Integer
        Dim entryLen As Integer
        Dim n As Integer

        If typeOfFilter(fileChannel) = 3 Then

            strBuildFilter = New Text.StringBuilder(StrDup(4, ChrW(2)))

            busformReturn = vbIgnore
            modelessFormRunning = 811
            showProgressBar("Sorting redundant entries")

            ' Each fetched unit is its 9-character key, the entry and its pointer, ended by Chr(7).
            ' Sorted on the key, then on the pointer, a group's units follow each other in file
            ' order; the empty piece after the last Chr(7) sorts first, so zh(0) is never used.
            zh = Split(strBuild1.ToString, Chr(7))
            Array.Sort(Of String)(zh, Function(a As String, b As String) If(String.CompareOrdinal(Strings.Left(a, 9), Strings.Left(b, 9)) <> 0, String.CompareOrdinal(Strings.Left(a, 9), Strings.Left(b, 9)), String.CompareOrdinal(Strings.Right(a, 2), Strings.Right(b, 2))))
            ' The first unit of each group (the youngest one with redYoungest) is unselected (Chr(5)).
            Dim g As Integer = 1
            For k = 2 To zh.Length
                If k = zh.Length OrElse Strings.Left(zh(k), 9) <> Strings.Left(zh(g), 9) Then
                    n = g
                    If redYoungest Then
                        For entryLen = g + 1 To k - 1
                            simpleSplitAnyLineToFields(Mid(zh(entryLen), 10)) : thisEntry = tuFields(0)
                            simpleSplitAnyLineToFields(Mid(zh(n), 10))
                            If String.CompareOrdinal(thisEntry, tuFields(0)) > 0 Then n = entryLen
                        Next
                    End If
                    If Len(zh(n)) > 12 Then zh(n) = Strings.Left(zh(n), Len(zh(n)) - 3) & Chr(5) & Strings.Right(zh(n), 2)
                    g = k
                End If
            Next
            strBuild1 = New Text.StringBuilder("")
            n = 0

            For k = 1 To zh.Length - 1 Step 1
                strBuild1.Append(Mid(zh(k), 10) & vbCrLf)

                entryLen = Len(zh(k))
                ' Keeps the last three characters of each entry longer than 4 characters. For
                ' "abcdef", Mid(…, 4, 3) gives "def".
                If entryLen > 4 Then strBuildFilter.Append(Mid(zh(k), entryLen - 2, 3))
                If n > 1010 Then strBuildFilter.Append(vbCrLf) : n = 0
                n += 3

            Next

            strBuildFilter.Append(vbCrLf)
            singleBlock = strBuild1.ToString
            ' The 811 bar only shows; left open, it would make the next processEntireFile skip its job.
            closeForm(My.Forms.progressBar) : progressBarShown = False : modelessFormRunning = 0
        End If

        singleBlockPtr = strBuildFilter.ToString
        dataBlock = singleBlock

        Exit Sub

    End Sub
End Class
