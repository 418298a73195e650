' Extracts one entry at a time from the in-memory text block, writes new entries into the open
' file, and keeps the grid's rows in step with positions in that file. setStartEndOfEntry moves
' the per-channel cursor fnPtr(fileChannel, 9) to the start of the next entry, returns where that
' entry ends, and adds to the running utf8Delta. addOneRowToDGV and scrollPageOneLineDown use
' those positions to fill linePtr for each grid row. insertNewLine builds an entry with
' createNewEntry and either hands it to insertLineAtPointer or posts it to a web source, then
' redraws the page. linePtr, gridHeight and dgvRowCount describe the rows together, so
' removeOneRowFromDGV and addOneRowToDGV must update all three in the same step.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    '' end of WFC entry
    Sub setStartEndOfEntry(ByRef endPosInBlock As Integer, ByRef theEntry As String)
        ' q is the number of line-end characters (0, 1 or 2) kept at the end of the entry once its
        ' end is known.
        Dim q As Integer = 0
        Dim endLinePtr As Integer, tst As Integer
        Dim utfMods As Integer
        Dim savPosLine As Integer
        Dim tempTxt As String

        ' The cursor is 1-based like Mid and InStr, so a value below 1 is raised to 1 before any
        ' lookup.
        If fnPtr(fileChannel, 9) < 1 Then
            fnPtr(fileChannel, 9) = 1
        End If

        ' A cursor at or past the block length leaves no room for an entry, so the caller gets an
        ' empty entry with end 0.
        If fnPtr(fileChannel, 9) >= dataBlock.Length Then
            theEntry = ""
            endPosInBlock = 0
            Exit Sub
        End If
        ' savPosLine records where this call started, so the UTF-8 counter later adds the byte
        ' difference of exactly the text that was skipped or consumed.
        savPosLine = fnPtr(fileChannel, 9)

#Region "going to next entry if filtering"
        ' filterPointerBlock is used to skip entries that failed the filter only when filter mode
        ' is 2 and the filter type is 1 or 2.
        If FilterIsApplied(fileChannel) = 2 And
            typeOfFilter(fileChannel) > 0 And
            typeOfFilter(fileChannel) < 3 Then
            '' I'm looking for one which passed its filtering requirements
            If Not dataBlockPassesFilter() Then
                ' Setting both endPosInBlock and filterPointerBlock to -1 signals that no
                ' remaining entry passes, which differs from the 0 returned at the block end.
                endPosInBlock = -1
                filterPointerBlock = -1
                theEntry = ""
                Exit Sub
            Else
                If fnPtr(fileChannel, 5) = 0 Then
                    Call moveCursorOverWhiteSpaces(filterPointerBlock, 1)
                End If
                ' Jumping the cursor forward skips text, so for UTF-8 files the skipped span's
                ' byte difference is added to utf8Delta to keep the computed file position
                ' correct.
                If filterPointerBlock > fnPtr(fileChannel, 9) Then
                    fnPtr(fileChannel, 9) = filterPointerBlock
                    If (flObject(fileChannel).bUnicode = 3) And (fnPtr(fileChannel, 3) <> 5) Then
                        '' utf8 correction
                        If filterPointerBlock > savPosLine Then
                            utfMods = utf8Delta
                            tempTxt = Mid(dataBlock, savPosLine, filterPointerBlock - savPosLine)
                            utf8Delta += diffUTF16toUTF8(tempTxt)
                        End If
                        ' Moving savPosLine to the new cursor keeps the update at the end of the
                        ' method from counting the skipped span a second time.
                        savPosLine = fnPtr(fileChannel, 9)
                    End If
                End If
                ' The search starts 6 characters past the current start so that posStartTag finds
                ' the following entry rather than this one; with none left, the filter pointer is
                ' parked two characters before the block end.
                tst = posStartTag(dataBlock, filterPointerBlock + 6)
                If tst > 0 Then
                    filterPointerBlock = tst
                Else
                    filterPointerBlock = dataBlock.Length - 2
                End If
            End If
        End If

#End Region

        ' White space is skipped only when the cursor actually sits on a white-space character.
        If listOfWhiteSpaces.IndexOf(Mid(dataBlock, fnPtr(fileChannel, 9), 1)) > -1 Then
            Call moveCursorOverWhiteSpaces(fnPtr(fileChannel, 9), 1)
        End If
        If (fnPtr(fileChannel, 9) < 1 Or fnPtr(fileChannel, 9) > dataBlock.Length) Then
            endPosInBlock = 0
            Exit Sub
        End If

        theEntry = ""
        ' A nonzero fnPtr(fileChannel, 5) selects the XML path, which bounds the entry by its
        ' start and end tags instead of by line ends.
        If fnPtr(fileChannel, 5) <> 0 Then
            '' XML type
            If fnPtr(fileChannel, 9) > 2 Then
                ' Backing up two characters lets posStartTag find a tag whose first characters the
                ' cursor had already passed.
                fnPtr(fileChannel, 9) -= 2
            End If
            tst = posStartTag(dataBlock, fnPtr(fileChannel, 9))
            If tst < 1 Then
                endPosInBlock = 0
                Exit Sub
            Else
                fnPtr(fileChannel, 9) = tst
            End If
            endPosInBlock = InStr(fnPtr(fileChannel, 9), dataBlock, endEntryTag, CompareMethod.Binary)
            ' An end tag found before position 10 counts as not found, because no entry could fit
            ' ahead of it.
            If endPosInBlock < 10 Then
                endPosInBlock = 0
                Exit Sub
            Else
                endPosInBlock += endEntryTag.Length
            End If
            If fnPtr(fileChannel, 9) > dataBlock.Length Then
                fnPtr(fileChannel, 9) = dataBlock.Length
            End If
            ' The first line-end character to look for depends on the file's EOL: a one-character
            ' EOL uses isOnlyLF to choose LF or CR, and a longer EOL looks for LF first; either
            ' way the other character is the fallback.
            If Len(fileEOL(fileChannel)) = 1 Then

                If isOnlyLF(fileChannel) = True Then
                    endLinePtr = InStr(endPosInBlock, dataBlock, vbLf, CompareMethod.Binary)
                    If endLinePtr = 0 Then
                        endLinePtr = InStr(endPosInBlock, dataBlock, vbCr, CompareMethod.Binary)
                    End If
                Else
                    endLinePtr = InStr(endPosInBlock, dataBlock, vbCr, CompareMethod.Binary)
                    If endLinePtr = 0 Then
                        endLinePtr = InStr(endPosInBlock, dataBlock, vbLf, CompareMethod.Binary)
                    End If
                End If
            Else
                endLinePtr = InStr(endPosInBlock, dataBlock, vbLf, CompareMethod.Binary)
                If endLinePtr = 0 Then
                    endLinePtr = InStr(endPosInBlock, dataBlock, vbCr, CompareMethod.Binary)
                End If
            End If
            ' When no line end follows the tag, the line is taken to run to the end of the block.
            If endLinePtr = 0 Then
                endLinePtr = dataBlock.Length
            End If
            ' The entry ends at the first '<' or line end after the end tag, whichever comes
            ' first. For example, with the end tag finishing at 120, a '<' at 125 and an LF at
            ' 130, endPosInBlock becomes 125.
            tst = InStr(endPosInBlock, dataBlock, "<", CompareMethod.Binary)
            If (tst > 0 And tst < endLinePtr) Or endLinePtr = 0 Then
                endPosInBlock = tst
            Else
                endPosInBlock = endLinePtr
            End If
            If endPosInBlock < 1 Then
                endPosInBlock = 0
                Exit Sub
            End If
        Else
            ' The line end is searched from two characters before the cursor, so a cursor already
            ' at a line start stays there and a cursor in mid-line moves to the start of the next
            ' line.
            If fnPtr(fileChannel, 9) > 4 Then
                '' non-XML type
                endLinePtr = InStr(fnPtr(fileChannel, 9) - 2, dataBlock, vbLf, CompareMethod.Binary)
                tst = InStr(fnPtr(fileChannel, 9) - 2, dataBlock, vbCr, CompareMethod.Binary)
                ' CR wins when it comes more than one character before LF, or when there is no LF,
                ' which covers CR-only files; the CR of a CRLF pair sits exactly one before the
                ' LF, so LF is kept.
                If (tst > 0 And tst < endLinePtr - 1) Or (endLinePtr < 1) Then
                    '' Mac CR
                    endLinePtr = tst
                End If

                fnPtr(fileChannel, 9) = endLinePtr + 1
            End If
            If fnPtr(fileChannel, 9) > dataBlock.Length Then
                fnPtr(fileChannel, 9) = dataBlock.Length
            End If
            endPosInBlock = InStr(fnPtr(fileChannel, 9), dataBlock, vbLf, CompareMethod.Binary)
            tst = InStr(fnPtr(fileChannel, 9), dataBlock, vbCr, CompareMethod.Binary)
            ' Here any earlier CR wins, so for CRLF the end points at the CR and the q logic below
            ' decides whether to take one or both characters.
            If (tst > 0 And tst < endPosInBlock) Or (endPosInBlock < 1) Then
                '' Mac CR
                endPosInBlock = tst
            End If
        End If

        ' end of WFC entry
        If (endPosInBlock < 1 Or
            endPosInBlock < fnPtr(fileChannel, 9) - 2 Or
            endPosInBlock > dataBlock.Length) Then endPosInBlock = 0
        ' An end more than 2 past the start yields an entry, and q extends it over one line-end
        ' character, or two when the EOL has two characters, is not LF-only and the next character
        ' is also CR or LF. For example, start 100 with CR at 150 and LF at 151 gives q = 2 and
        ' Mid(dataBlock, 100, 52), which covers 100 to 151.
        If endPosInBlock > fnPtr(fileChannel, 9) + 2 Then
            If InStr(vbCrLf, Mid(dataBlock, endPosInBlock, 1)) > 0 Then
                q = 1
                If Len(fileEOL(fileChannel)) > 1 Then
                    If Not isOnlyLF(fileChannel) Then
                        If InStr(vbCrLf, Mid(dataBlock, endPosInBlock + 1, 1)) > 0 Then q = 2
                    End If
                End If
            End If
            theEntry = Mid(dataBlock, fnPtr(fileChannel, 9), endPosInBlock - fnPtr(fileChannel, 9) + q)
        Else
            ' Otherwise the entry is empty and the cursor advances by 2 so the next call does not
            ' stop at the same spot; any end that was found is moved past the cursor.
            theEntry = ""
            fnPtr(fileChannel, 9) += 2
            If endPosInBlock > 0 Then
                endPosInBlock = endPosInBlock + 2
                If endPosInBlock < fnPtr(fileChannel, 9) Then endPosInBlock = fnPtr(fileChannel, 9) + 1
            End If
        End If
        ' An entry holding ChrW(3) carries its own pointer: ChrW(3) followed by ChrW(4) marks it
        ' selected, and the characters at tst+2 and tst+3 combine as (first-33)*65501 +
        ' (second-33) when the first part is under 32700. For example, codes 34 and 43 give
        ' 1*65501 + 10 = 65511.
        tst = InStr(theEntry, ChrW(3))
        If tst > 1 And theEntry.Length > tst + 2 Then
            thisLineIsSelected = InStr(theEntry, ChrW(3) & ChrW(4)) > 0
            thisLinePtr = AscW(Mid(theEntry, tst + 2, 1)) - 33
            If thisLinePtr < 32700 Then
                thisLinePtr *= 65501
            End If
            thisLinePtr += AscW(Mid(theEntry, tst + 3, 1)) - 33
        Else
            ' Without that marker, the position is the block's file offset plus the UTF-8
            ' correction so far plus the 0-based offset of the cursor.
            thisLinePtr = flObject(fileChannel).bBlockPointer + utf8Delta + fnPtr(fileChannel, 9) - 1
            thisLineIsSelected = False
        End If

        ' This guarantees the returned end lies beyond the cursor, so the caller always moves
        ' forward.
        If endPosInBlock > 0 AndAlso endPosInBlock <= fnPtr(fileChannel, 9) Then
            endPosInBlock = fnPtr(fileChannel, 9) + 2
        End If
        ' An XML entry longer than 12 characters that ends with '>' gets a tab and CRLF appended,
        ' and its end moves 2 further to match.
        If fnPtr(fileChannel, 5) <> 0 And theEntry.Length > 12 Then
            If InStr(">", Mid(theEntry, theEntry.Length)) > 0 Then
                theEntry = theEntry & vbTab & vbCrLf
                endPosInBlock += 2
            End If
        End If

        ' Unless fnPtr(fileChannel, 3) is 5, a UTF-8 file adds the byte difference of everything
        ' from savPosLine to the entry end, so the next call's thisLinePtr stays a byte position.
        If fnPtr(fileChannel, 3) <> 5 Then
            '' one line update utf8 counter
            If (flObject(fileChannel).bUnicode = 3) And endPosInBlock - savPosLine > 0 Then
                utfMods = utf8Delta
                tempTxt = Mid(dataBlock, savPosLine, endPosInBlock - savPosLine)
                utf8Delta += diffUTF16toUTF8(tempTxt)
            End If
        End If
    End Sub

    '' insert a single line in the target file without opening file
    '' file is never opened with this and dgv is not updated
    Sub insertLineAtPointer(ByVal newEntry As String, ByRef thePtr As Long)
        Dim posInBinaryFile As Integer, bytesRest As Integer
        Dim endPosOfAddNew As Long, cTag As String = ""

        ' The XML path ignores thePtr: it rereads the last 4096 characters, cuts them before the
        ' last </body>, appends the new entry and the footer, and rewrites the file from that
        ' point.
        If fnPtr(fileChannel, 5) = 1 Then
            '' insert new xml ht
            endPosOfAddNew = flObject(fileChannel).bFileLenChars - 4096
            If endPosOfAddNew < 2 Then endPosOfAddNew = 2
            ' endEntryTag is swapped for the file's line-end character during the read and
            ' restored right after, so later entry parsing still sees the real tag.
            Dim savTag As String = endEntryTag
            If isOnlyLF(fileChannel) = True Then
                endEntryTag = vbLf
            Else
                endEntryTag = vbCr
            End If

            For posInBinaryFile = 0 To 5
                dataBlockCache(posInBinaryFile) = ""
            Next
            Call readBinaryText(endPosOfAddNew, True)
            endEntryTag = savTag
            ' The case-insensitive search from the end finds the last </body>; a match at position
            ' 1 or 2 is ignored and the whole block is kept.
            posInBinaryFile = InStrRev(dataBlock, "</body>", , CompareMethod.Text)
            If posInBinaryFile > 2 Then
                dataBlock = Mid(dataBlock, 1, posInBinaryFile - 1)
            End If
            thisEntry = dataBlock & newEntry & addFooter()
            ' Doubled line ends, which can appear where the pieces join, are passed to
            ' ReplaceIfFound with a single line end as the replacement.
            ReplaceIfFound(thisEntry, fileEOL(fileChannel) & fileEOL(fileChannel), fileEOL(fileChannel), CompareMethod.Binary)

            Call writeBinaryText(endPosOfAddNew, thisEntry, False)
            Exit Sub
        End If

        ReplaceIfFound(newEntry, fileEOL(fileChannel) & fileEOL(fileChannel), fileEOL(fileChannel), CompareMethod.Binary)
        ' Files over 20,000,000 characters, or a pointer below 10, get the entry appended at the
        ' end, and thePtr reports the position that was used.
        If flObject(fileChannel).bFileLenChars > 20000000 Or thePtr < 10 Then
            thePtr = flObject(fileChannel).bFileLenChars + 1
            endPosOfAddNew = thePtr
            Call writeBinaryText(endPosOfAddNew, newEntry, False)
            Exit Sub
        End If

        ' The tail from thePtr to the end is read, rewritten shifted by the entry's length, and
        ' the entry is then written into the gap. For example, in a 1000-character file with
        ' thePtr 400 and a 50-character entry, 600 characters move to 450 and the entry goes at
        ' 400.
        bytesRest = flObject(fileChannel).bFileLenChars - thePtr
        '' read to end of file all byte amount bytesRest
        Call readBinaryTextRaw(thePtr, bytesRest, cTag)
        '' write last block
        Call writeBinaryText(thePtr + newEntry.Length, cTag, False)
        '' write new block
        endPosOfAddNew = thePtr
        Call writeBinaryText(thePtr, newEntry, False)
        thePtr = endPosOfAddNew
        ' The in-memory block no longer matches the file, so it is discarded unless a filter is in
        ' use.
        If FilterIsApplied(fileChannel) < 1 Then
            dataBlock = ""
        End If
    End Sub

    '' add text entry to EOF - called from SRX editor or other editors
    '' if new line is empty, called with two vbCrLf to add one empty line

    Sub insertNewLine(ByVal srcTxt As String)
        Dim posInBinaryFile As Integer, endPosOfAddNew As Long
        Dim entryTxt As String = ""
        Dim newUser As String = ""
        Dim tuDelta As Integer

        ' Nothing is inserted when fnPtr(fileChannel, 3) is 5, while busy, without a current grid
        ' cell, or when the file's bStatus is 0.
        If fnPtr(fileChannel, 3) = 5 Or vbBusy Or DGV.CurrentCell Is Nothing Then
            Exit Sub
        End If
        If flObject(fileChannel).bStatus = 0 Then
            Exit Sub
        End If
        ' The insertion point is the file position of the current row; a position of 0, or one
        ' within 5 characters of the end, becomes the end of the file.
        endPosOfAddNew = linePtr(fnPtr(fileChannel, 0), 0)
        If endPosOfAddNew = 0 OrElse endPosOfAddNew > flObject(fileChannel).bFileLenChars - 5 Then
            endPosOfAddNew = flObject(fileChannel).bFileLenChars
        End If

        ' An empty grid gets a placeholder row of empty strings, so row 0 exists for the initials
        ' fallback.
        If dgvRowCount < 1 Then
            DGV.Rows.Add(Split(StrDup(10, "-"), "-"))
            dgvRowCount = DGV.Rows.Count
        End If
        ' The user initials fall back to cell 1 of the first row (posInBinaryFile is still 0 here)
        ' and then to "XX".
        newUser = fileUserInitials.Trim
        If newUser.Length < 1 Then
            newUser = DGV.Rows(posInBinaryFile).Cells(1).Value.ToString
        End If
        If newUser.Trim.Length < 1 Then
            newUser = "XX"
        End If
        ' The placeholder target gets one asterisk per unit of Len plus diffUTF16toUTF8 of the
        ' source, with at least 4; for example, "abc" with no difference gives 3, which is raised
        ' to 4.
        tuDelta = Len(srcTxt) + diffUTF16toUTF8(srcTxt)

        If tuDelta < 4 Then
            tuDelta = 4
        End If

        entryTxt = createNewEntry(newUser, srcTxt, "Target text here " & StrDup(tuDelta, "*"))

        If fnPtr(fileChannel, 6) = 0 Then
            '' wfc file
            posInBinaryFile = dgvRowCount
            If posInBinaryFile > 1 Then posInBinaryFile = 1
            If posInBinaryFile = 1 Then posInBinaryFile = 0
            entryTxt = fileEOL(fileChannel) & entryTxt
            ' A file name containing "://" is remote: the entry is posted with command 10, and
            ' after a 500 ms wait the file is reopened, its type detected again and the new unit
            ' shown.
            If InStr(fileName(fileChannel, 0), "://") > 0 Then
                '' source file on WEB
                Call postCommandWFR(10, entryTxt)
                Call waitMilliSeconds(500, False)
                Call closeBinaryFile()
                Call openBinaryFile(False)
                startEntryTag = ""
                Call guessFileType()
                Call grabFileDetails()
                Call findShowWFSunit(entryTxt, -1)
            Else
                ' Plain-text files get the entry padded with one space per unit of its own Len
                ' plus diffUTF16toUTF8, then six tabs, then the line end; XML files get only the
                ' line end.
                tuDelta = Len(entryTxt) + diffUTF16toUTF8(entryTxt)
                If fnPtr(fileChannel, 5) = 0 Then
                    entryTxt &= StrDup(tuDelta, " "c) & StrDup(6, vbTab) & fileEOL(fileChannel)
                Else
                    entryTxt = entryTxt & fileEOL(fileChannel)
                End If
                Call insertLineAtPointer(entryTxt, endPosOfAddNew)
                ' The block pointer is set 100 characters before the insert point and the block is
                ' emptied, so the page redrawn by displayEditorPage starts just before the new
                ' entry, which findSelectTextInScreen then selects by its source text.
                flObject(fileChannel).bBlockPointer = endPosOfAddNew - 100
                fnPtr(fileChannel, 2) = 0
                isLastBlock = False
                dataBlock = ""
                fnPtr(fileChannel, 7) += 1
                Call displayEditorPage(True, False)
                Call findSelectTextInScreen(srcTxt)
            End If

        End If
        If fnPtr(fileChannel, 6) <> 0 Then
            '' tmx or tbx file
            If InStr(fileName(fileChannel, 0), "://") > 0 Then
                '' source file on WEB
                Call postCommandWFR(52, entryTxt)
                ' The remote TMX or TBX path posts command 52 and, after the wait, reopens the
                ' file and shows the new unit the same way.
                Call waitMilliSeconds(500, False)
                Call openBinaryFile(False)
                startEntryTag = ""
                Call guessFileType()
                Call grabFileDetails()
                Call findShowWFSunit(entryTxt, -1)
            Else
                Call insertLineAtPointer(entryTxt, endPosOfAddNew)

                Call waitMilliSeconds(100, False)
                dataBlock = ""
                flObject(fileChannel).bBlockPointer = endPosOfAddNew - 100
                fnPtr(fileChannel, 2) = 0

                fnPtr(fileChannel, 7) += 1
                Call displayEditorPage(True, False)
                Call findSelectTextInScreen(srcTxt)
            End If
        End If
        Call updateXlfCounters(dataBlock)

    End Sub

    '' create new rows for the arrays depending on fileChannel
    Function createNewEntry(ByVal userID As String, ByVal srcTxt As String, ByVal trgTxt As String) As String
        ' The XML flag is cleared while the tab-separated line is built and split, and it is
        ' restored before any XML conversion.
        Dim savXmlStatus As Integer = fnPtr(fileChannel, 5)
        fnPtr(fileChannel, 5) = 0
        If Len(fileUserInitials) < 1 Then fileUserInitials = "XX"

        ' A zero fnPtr(fileChannel, 6) selects the long layout: a yyyyMMdd~HHmmss stamp, the
        ' stored initials, "0", source language, source, target language, target, then empty
        ' fields. Otherwise only source and target are written, followed by empty fields.
        If fnPtr(fileChannel, 6) = 0 Then
            createNewEntry = Format(Now(), "yyyyMMdd~HHmmss") & vbTab & fileUserInitials & vbTab & "0" & vbTab
            createNewEntry &= flObject(fileChannel).bSourceLang & vbTab & srcTxt & vbTab
            createNewEntry &= flObject(fileChannel).bTargetLang & vbTab & trgTxt & vbTab & vbTab & vbTab & vbTab & vbTab & fileEOL(fileChannel)
            ' An unset file kind (0) becomes 1 for the long layout, or 2 for the short one.
            If fnPtr(fileChannel, 3) = 0 Then fnPtr(fileChannel, 3) = 1
        Else
            createNewEntry = srcTxt & vbTab & trgTxt & vbTab & vbTab & vbTab & vbTab & vbTab & fileEOL(fileChannel)
            If fnPtr(fileChannel, 3) = 0 Then fnPtr(fileChannel, 3) = 2
        End If
        Call simpleSplitAnyLineToFields(createNewEntry)
        fnPtr(fileChannel, 5) = savXmlStatus
        ' For XML files whose kind is not 5, the tab line is converted to a TMX unit (kind 3) or a
        ' TBX entry (kind 4).
        If fnPtr(fileChannel, 5) = 1 And fnPtr(fileChannel, 3) <> 5 Then
            If fnPtr(fileChannel, 6) = 0 Then
                fnPtr(fileChannel, 3) = 3
                createNewEntry = makeTMXtuFromWFC(createNewEntry, False, 0)
            Else
                fnPtr(fileChannel, 3) = 4
                createNewEntry = makeTBXentry(createNewEntry, False, 0)
            End If
        Else
            ' When a ';' is present, the pair list maps &quot;, &gt;, &lt; and &amp; back to their
            ' plain characters.
            If InStr(createNewEntry, ";", CompareMethod.Binary) > 0 Then
                ListReplace(createNewEntry, "&quot;:"",&gt;:>,&lt;:<,&amp;:&", CompareMethod.Binary)
            End If
        End If
    End Function

    '' in autoMode: 0 or 2 fnPtr(fileChannel, 0) and fnPtr(fileChannel, 1) are -1
    '' returns true if obviously user made selection - or false to force one selection to occur
    Function dgvVerifySelectedLineColumn(Optional ByVal setThem As Boolean = False) As Boolean
        ' An empty grid returns false; any autoMode other than 0, 2 or 3 returns true without
        ' checking.
        If dgvRowCount < 1 Then Return False
        If autoMode <> 0 And autoMode <> 2 And autoMode <> 3 Then Return True
        ' A current cell with a negative row or column index, such as a header cell, counts as no
        ' selection.
        If DGV.CurrentCell IsNot Nothing AndAlso (DGV.CurrentCell.RowIndex < 0 Or DGV.CurrentCell.ColumnIndex < 0) Then Return False

        Try
            ' With no current cell, the remembered row and column are selected when they are in
            ' range and visible; blockEvents is raised around the change, so handlers see it set.
            If DGV.CurrentCell Is Nothing AndAlso
                fnPtr(fileChannel, 0) > -1 And
                fnPtr(fileChannel, 0) < dgvRowCount AndAlso
                fnPtr(fileChannel, 1) > -1 And
                fnPtr(fileChannel, 1) < DGV.Columns.Count AndAlso
                DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Visible = True Then
                Dim bStatus As Boolean = blockEvents
                blockEvents = True
                DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected = True
                blockEvents = bStatus
            End If
            ' setThem copies the current cell into the remembered pointers; if there is still no
            ' current cell, the exception is caught and the method returns false.
            If setThem Then
                fnPtr(fileChannel, 0) = DGV.CurrentCell.RowIndex
                fnPtr(fileChannel, 1) = DGV.CurrentCell.ColumnIndex
            End If


            ' The remembered row and column are clamped into the grid's range.
            If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
            If fnPtr(fileChannel, 0) > dgvRowCount - 1 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
            If fnPtr(fileChannel, 1) < 0 Then fnPtr(fileChannel, 1) = 0
            If fnPtr(fileChannel, 1) > DGV.Columns.Count - 1 Then fnPtr(fileChannel, 1) = DGV.Columns.Count - 1
        Catch ex As Exception
            Return False
        End Try
        If DGV.CurrentCell Is Nothing Then Return False
        Return True
    End Function

    '' cursor is set on last entry of screen
    Sub scrollPageOneLineDown()
        Dim tu2 As String
        Dim m As Integer, q As Integer, ctlHeight As Integer

        ' In any automatic mode the page is scrolled by scrollLargeDown instead.
        If autoMode <> 0 Then
            scrollLargeDown() : Exit Sub
        End If
        If dgvRowCount < 1 Then Exit Sub

        ' The cursor is placed at the block position of the last row and utf8Delta is reset, so
        ' moveInBlockForward reads the entry after it.
        fnPtr(fileChannel, 9) = linePtr(dgvRowCount - 1, 1)
        utf8Delta = 0
        If moveInBlockForward(1) = True Then
            m = 0
            ' The new row's height is estimated from the longer of source and target, measured as
            ' plain text in its column's width less 4 with a limit of 600.
            If Len(tuFields(tuSourceIdx)) > Len(tuFields(tuTargetIdx)) Then
                tu2 = convertHTML2Text(tuFields(tuSourceIdx))
                ctlHeight = getTestSize(tu2, DGV.Columns.Item(gridSourceIdx).Width - 4, 600).Height
            Else
                tu2 = convertHTML2Text(tuFields(tuTargetIdx))
                ctlHeight = getTestSize(tu2, DGV.Columns.Item(gridTargetIdx).Width - 4, 600).Height
            End If
            q = gridHeight + ctlHeight
            ' Top rows are removed until the grid plus the new row fits under the maximum height
            ' less 2, always keeping one row and stopping after 50 removals; if none had to go,
            ' one row is still removed so the page scrolls by a line.
            Do Until q < gridMaxHeight - 2 Or dgvRowCount < 2 Or m >= 50
                Call removeOneRowFromDGV(0)
                q = gridHeight + ctlHeight
                m += 1
            Loop
            If m = 0 Then Call removeOneRowFromDGV(0)
            Call addOneRowToDGV()
            ' When fewer than 10 rows fill under two thirds of the maximum height, the page is
            ' rebuilt from the first row and the previously current row is found again by its
            ' pointer.
            If dgvRowCount < 10 And gridHeight < CType(gridMaxHeight * 0.66, Integer) Then
                allowGoToLastLine = False
                fnPtr(fileChannel, 2) = linePtr(0, 1) - 10
                fnPtr(fileChannel, 9) = linePtr(0, 1)
                m = fnPtr(fileChannel, 0)
                Call displayEditorPage(True, False)
                If m <> fnPtr(fileChannel, 0) Then
                    If Not FindInPageByPointer(linePtr(m, 0)) Then
                        If fnPtr(fileChannel, 0) > dgvRowCount - 1 Then
                            fnPtr(fileChannel, 0) = dgvRowCount - 1
                        End If
                        Call selectCell(False)
                        Exit Sub
                    End If
                End If
                Exit Sub
            End If
            ' Otherwise the last row, the one just added, becomes the current row.
            fnPtr(fileChannel, 0) = dgvRowCount - 1
            If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0

        End If

    End Sub

    Sub removeOneRowFromDGV(ByVal iIdx As Integer)
        Dim i As Integer, m As Integer
        ' gridHeight loses the removed row's height, which m keeps for shifting the offsets.
        gridHeight -= DGV.Rows(iIdx).Height
        m = DGV.Rows(iIdx).Height
        DGV.Rows.Remove(DGV.Rows.Item(iIdx))
        i = iIdx
        ' linePtr entries above iIdx move down one place, and their vertical offsets in column 2
        ' drop by the removed height. dgvRowCount still holds the count from before the removal,
        ' so the end entry at that index moves too.
        Do Until i >= dgvRowCount
            linePtr(i, 0) = linePtr(i + 1, 0)
            linePtr(i, 1) = linePtr(i + 1, 1)
            linePtr(i, 2) = linePtr(i + 1, 2) - m
            i += 1
        Loop
        linePtr(i, 2) = linePtr(i + 1, 2) - m
        ' fnPtr(fileChannel, 2) follows the block position of the new first row.
        fnPtr(fileChannel, 2) = linePtr(0, 1)
        dgvRowCount = DGV.Rows.Count
    End Sub

    Sub addOneRowToDGV()
        ' tuFields is grown to at least 12 elements before it is prepared and added as the row's
        ' cells.
        If tuFields.Length < 12 Then ReDim Preserve tuFields(11)
        getTUfieldsReadyForDisplay()

        DGV.Rows.Add(tuFields)
        If fnPtr(fileChannel, 4) = 1 Then
            DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        Else
            DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        End If
        dgvRowCount = DGV.Rows.Count
        ' With a single row, linePtr is left unchanged.
        If dgvRowCount < 2 Then Exit Sub

        Dim m As Integer = dgvRowCount - 1

        ' The new row takes as its start the end pointer that the previous row left at m+1. Its
        ' new end adds the UTF-8 length of thisEntry in column 0 but only the character length in
        ' column 1. For example, a start of 5000 and 40 characters with 6 extra bytes give 5046 in
        ' column 0 but +40 in column 1.
        linePtr(m, 0) = linePtr(m + 1, 0)
        ' Column 2 holds each row's top offset, and m+1 receives the running bottom.
        If m > 0 Then
            linePtr(m, 2) = gridHeight
            gridHeight += DGV.Rows.Item(m).Height
            linePtr(m + 1, 2) = gridHeight
        End If

        '' this should be the utf8 positioning
        linePtr(m, 1) = fnPtr(fileChannel, 9)
        fnPtr(fileChannel, 0) = m
        '' end or usual pointers
        linePtr(m + 1, 0) = linePtr(m, 0) + Len(thisEntry) + diffUTF16toUTF8(thisEntry)

        '' this should be the utf8 positioning
        linePtr(m + 1, 1) = linePtr(m, 1) + Len(thisEntry)

        ' The row's Tag keeps the raw entry text.
        DGV.Rows.Item(m).Tag = thisEntry
        ' Kind 5 with catShowNumbers colours column 0 by whether the target is under 2 characters;
        ' otherwise a ChrW(3) followed by ChrW(4) gives the whole row the selected background.
        If fnPtr(fileChannel, 3) = 5 And catShowNumbers Then
            If tuFields(tuTargetIdx).Length < 2 Then
                DGV(0, m).Style.BackColor = editorTarget0ColorBack
            Else
                DGV(0, m).Style.BackColor = editorTarget100ColorBack
            End If
        Else
            If InStr(thisEntry, ChrW(3) & ChrW(4)) > 0 Then
                DGV.Rows(m).DefaultCellStyle.BackColor = gridSelectedBackground
            Else
                DGV.Rows(m).DefaultCellStyle.BackColor = gridBackColor
            End If
        End If
    End Sub

End Class
