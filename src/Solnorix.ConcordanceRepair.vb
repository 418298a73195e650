' Builds the concordance results page and repairs the HTML of the segment being edited, alongside
' a few editor event handlers. runCatConcordance borrows channel mtFnnb, points it at the search
' terms and runs the file filter, can append results from a remote query, then turns the sorted
' tab-separated lines into an HTML table, with highlightTerm marking each term, for the
' Concordance form. After that it puts back the channel, block and tag state it changed.
' repairHTMLsegment cleans links, dictated punctuation, short malformed tags, tables, divs and
' page-level blocks, and pushes the result into the browser through script calls only when
' something changed. The shared state lives in form-level fields such as fileChannel, dataBlock,
' singleBlock and thisEntry, so the order of saving, switching and restoring in runCatConcordance
' matters.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text
Imports System.Threading.Thread
Imports System.Windows.Forms.DataGridView
Imports System.Windows.Forms.HtmlElementEventArgs
Imports System.Guid
Imports System.Windows.Forms.PaintEventArgs
Imports System.Net.WebRequestMethods

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Borrows channel mtFnnb for the search. At the end, most shared fields are set to fixed
    ''' trans-unit values (3 grid columns, "&lt;trans-unit" tags, block size 20000000) rather than
    ''' to what they held on entry. Only the tu indexes, the three block fields and thisEntry come
    ''' back from saved copies.
    ''' </summary>
    Sub runCatConcordance()
        Dim recordKB As Integer
        '-----------------------------------------------------
        Dim saveConc As String = "" 'this is the concordance file
        Dim saveDataBlock As String = ""
        Dim saveSingleBlock As String = ""
        Dim saveSingleBlockPtr As String = ""
        Dim thisData As String = ""
        Dim saveEntry As String = thisEntry 'the open unit; the page is built in thisEntry

        Dim saveTuSourceIdx As Integer = tuSourceIdx
        Dim saveTuTargetIdx As Integer = tuTargetIdx

        ' Each offset closes the previous cell and opens the next row: a gray caption row, a row
        ' in the source color and a row in the 100% match color.
        Dim offset1 As String = "</td></tr><tr><td style="" color:" + htmlColor(concordanceGrayColor) + ";"">"
        catClipText = grabSelectedTerm()
        Dim offset2 As String = "</td></tr><tr><td style=""background-color:" + htmlColor(editorSourceColorBack) + "; color:" + editorHTMLforecolor + ";"">"
        Dim offset3 As String = "</td></tr><tr><td style=""background-color:" + htmlColor(editorTarget100ColorBack) + "; color:" + editorHTMLforecolor + ";"">"

        If busFormShown Then
            ' A stored default shorter than 2 characters is replaced by sample words, and a reply
            ' under 3 characters cancels. Both exits come before any channel state is touched.
            If Len(catTestConcordance) < 2 Then
                catTestConcordance = "the and width"
            End If
            inputBoxDefault = catTestConcordance
            WfMessageBox("Provide a few common words", MsgBoxStyle.OkCancel, "INPUTConcordance search")
            If Len(inputBoxDefault) < 3 Then Exit Sub
            catTestConcordance = inputBoxDefault
            findConc(fileChannel) = catTestConcordance
            ' Terms are split on single spaces, so each word is highlighted on its own.
            conc = Split(findConc(fileChannel), " ")
        Else
            showBusForm("CATconcordance")
        End If
        If busformReturn = MsgBoxResult.Cancel Or Len(findConc(fileChannel)) < 1 Then
            Exit Sub
        End If
        ' The names are offset: saveConc keeps dataBlock, saveDataBlock keeps singleBlock and
        ' saveSingleBlock keeps singleBlockPtr. The restore at the end uses the same pairing.
        saveConc = dataBlock
        saveDataBlock = singleBlock
        saveSingleBlock = singleBlockPtr

        strBuild1 = New StringBuilder("")

        ' The results channel is set up for tab-separated lines: 11 columns, source in field 4,
        ' target in field 6, and entries ending at a line feed. Search settings and languages are
        ' copied from the current channel, so later lookups through fileChannel give the same
        ' answer whichever of the two channels is current.
        dgvColumnCount(mtFnnb) = 11

        fnPtr(mtFnnb, 3) = 1
        fnPtr(mtFnnb, 5) = 0
        fnPtr(mtFnnb, 6) = 0
        tuSourceIdx = 4
        tuTargetIdx = 6
        startEntryTag = vbLf
        endEntryTag = vbLf
        findConc(mtFnnb) = findConc(fileChannel)
        concordanceIndex(mtFnnb) = concordanceIndex(fileChannel)
        findConcExact(mtFnnb) = findConcExact(fileChannel)

        flObject(mtFnnb).bSourceLang = flObject(fileChannel).bSourceLang
        flObject(mtFnnb).b2SrcLng = flObject(fileChannel).b2SrcLng
        flObject(mtFnnb).bTargetLang = flObject(fileChannel).bTargetLang
        flObject(mtFnnb).b2TrgLng = flObject(fileChannel).b2TrgLng

        typeOfFilter(mtFnnb) = 2
        fileBlockSize = 180000
        dataBlock = ""
        singleBlock = ""
        Dim saveChannel As Integer = fileChannel
        ' strBuild1 is emptied just before the searches so that its length afterwards shows
        ' whether the local file or the remote query produced anything.
        strBuild1 = New StringBuilder("")
        ' The local search runs only when mtFnnb has a file name. fileChannel then stays on mtFnnb
        ' unless the remote branch switches it back.
        If fileName(mtFnnb, 0).Length > 0 Then
            fileChannel = mtFnnb
            runFilterOnFile()
        End If
        ' recordKB is reused to hold mtChannel until the remote query is done. A connection is
        ' opened only when the channel has no HTTP client yet, and command 15 carries the search
        ' terms.
        If catRemoteTM.Length > 0 And catRemoteTMactive Then
            fileChannel = saveChannel
            recordKB = mtChannel
            mtChannel = getFileNumberToDisk()
            If flObject(mtChannel).bHttpClient Is Nothing Then
                openWFSconnection()
            End If
            mtChannel = getFileNumberToDisk()
            thisData = postCommandWFR(15, findConc(fileChannel))
            ' Remote lines are joined after local ones with a CRLF only when the local part holds
            ' more than 10 characters; otherwise they replace it.
            If strBuild1.Length > 10 Then
                strBuild1 = New StringBuilder(strBuild1.ToString + vbCrLf + thisData)
            Else
                strBuild1 = New StringBuilder(thisData)
            End If
            mtChannel = recordKB
        End If
        ' A result under 10 characters counts as nothing found.
        If strBuild1.Length < 10 Then
            WfMessageBox("Sorry, nothing found for " + findConc(fileChannel), MsgBoxStyle.OkOnly, "+Tools")
        Else
            ' Line feeds are dropped and records split on carriage returns, then sorted as whole
            ' strings, so rows come out ordered by their leading field.
            thisEntry = Replace(strBuild1.ToString, vbLf, "")
            'get rid of the \n
            zh = Split(thisEntry, vbCr)
            Array.Sort(zh)
            thisEntry = htmlHeader + "</head>"
            thisEntry = thisEntry + bodyHTML + "<table id=""docTable"" style="" width:100%;""><tr><td>"
            ' thisData, which held the remote reply, is reused here as the opening div wrapped
            ' around each source and target cell.
            thisData = "<div style=""overflow: hidden; height:100%; display:inline-block; position:relative;"">"
            For recordKB = 0 To zh.Length - 1
                ' A record needs a tab at position 8 or later. Padding with 11 tabs gives at least
                ' 12 fields, so indexes 0 to 6 stay inside the array even for short records.
                If zh(recordKB) IsNot Nothing AndAlso InStr(8, zh(recordKB), vbTab) > 0 Then
                    tuFields = Split(zh(recordKB) + StrDup(11, vbTab), vbTab)
                    If tuFields(4).Length > 0 And tuFields(6).Length > 0 Then
                        For term = 0 To conc.Length - 1
                            Select Case concordanceIndex(fileChannel)
                                Case 0 'source only
                                    highlightTerm(tuFields(4), conc(term))
                                Case 1 'target only
                                    highlightTerm(tuFields(6), conc(term))
                                Case 2 'both
                                    highlightTerm(tuFields(4), conc(term))
                                    highlightTerm(tuFields(6), conc(term))
                            End Select
                        Next
                        ' Each record becomes four rows: field 0 without its first character plus
                        ' " ~ " and field 1, then the source cell, the target cell and an empty
                        ' spacer row.
                        thisEntry = thisEntry + offset1 + Mid(tuFields(0), 2) + " ~ " + tuFields(1)
                        thisEntry = thisEntry + offset2 + thisData + tuFields(4) + "</div>"
                        thisEntry = thisEntry + offset3 + thisData + tuFields(6) + "</div>"
                        thisEntry = thisEntry + "</td></tr><tr><td>" + "&nbsp;" + "</td></tr>"
                    End If
                End If
            Next
            thisEntry = thisEntry + "</table></div></body></html>"
            thisEntry = convertWFCtagsToXLIFF(thisEntry)
            ' Input conversion runs only when the lessThan marker is still present after tag
            ' conversion.
            If InStr(thisEntry, lessThan) > 0 Then
                thisEntry = convertXLIFFtagsToInputs(thisEntry)
            End If
            blockEvents = False
            Concordance.pageHTML = thisEntry
            ' An existing Concordance window is refreshed and raised; a new one is shown at the
            ' grid's size.
            If Concordance.IsHandleCreated Then
                Concordance.formRefresh()
                Concordance.BringToFront()
            Else
                Concordance.Show()
                Concordance.Height = DGV.Height
                Concordance.Width = DGV.Width
                Concordance.Refresh()
            End If
        End If
        ' typeOfFilter is cleared on whichever channel is current before fileChannel is restored.
        ' savedEOF and strBuildFilter are then rebuilt from the restored channel and block
        ' pointer.
        typeOfFilter(fileChannel) = 0
        fileChannel = saveChannel
        dataBlock = saveConc
        singleBlock = saveDataBlock
        singleBlockPtr = saveSingleBlock
        savedEOF = flObject(fileChannel).bFileLenChars
        strBuildFilter = New StringBuilder(singleBlockPtr)
        dgvColumnCount(fileChannel) = 3
        tuSourceIdx = saveTuSourceIdx
        tuTargetIdx = saveTuTargetIdx
        startEntryTag = "<trans-unit"
        endEntryTag = "</trans-unit>"
        startOfSeg = "<source"
        fileBlockSize = 20000000
        thisEntry = saveEntry
    End Sub

    ''' <summary>
    ''' Wraps each match of theTerm in a span of class hl, stretching the highlight from the match
    ''' start to the next space or '&amp;'. Matching is whole-word when findConcExact is set for the
    ''' current channel, otherwise a case-insensitive substring search. A match counts only at the
    ''' start of theSeg or after a character in RightWordBorder. A rejected match is skipped, and
    ''' the search resumes at the next space.
    ''' </summary>
    Sub highlightTerm(ByRef theSeg As String, theTerm As String)
        Dim highPtr As Integer
        Dim nextPtr As Integer
        Dim spacePtr As Integer

        If findConcExact(fileChannel) = True Then
            highPtr = instrWholeWord(1, theSeg, theTerm, vbTextCompare)
        Else
            highPtr = InStr(1, theSeg, theTerm, vbTextCompare)
        End If
        Do While highPtr > 0
            spacePtr = InStr(highPtr, theSeg, " ")
            nextPtr = InStr(highPtr, theSeg, "&")
            ' And binds tighter than Or, so the '&' ends the word when it comes before the space
            ' or when there is no space. With neither present, the end falls back to the segment
            ' length.
            If nextPtr > 0 And nextPtr < spacePtr Or spacePtr = 0 Then
                spacePtr = nextPtr
            End If
            If highPtr > 1 Then
                If InStr(RightWordBorder, Mid(theSeg, highPtr - 1, 1)) = 0 Then
                    highPtr = 0
                End If
            End If
            If spacePtr = 0 Then
                spacePtr = theSeg.Length
            End If
            ' Example, given a space is listed in RightWordBorder: 'a cat sat' with term 'cat'
            ' gives highPtr 3 and spacePtr 6, so 'cat' is wrapped and ' sat' follows. The markup
            ' adds 22 characters, and adding 20 restarts the search at the last two characters of
            ' the new closing tag, past the highlighted word.
            If highPtr > 0 And spacePtr > highPtr Then
                theSeg = Mid(theSeg, 1, highPtr - 1) + "<span class=hl>" + Mid(theSeg, highPtr, spacePtr - highPtr) + "</span>" + Mid(theSeg, spacePtr)
                spacePtr = spacePtr + 20
            End If
            If findConcExact(fileChannel) = True Then
                highPtr = instrWholeWord(spacePtr, theSeg, theTerm, vbTextCompare)
            Else
                highPtr = InStr(spacePtr, theSeg, theTerm, vbTextCompare)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Does nothing when finalizeCell(False) returns True. Leaving a filter stores the current
    ''' row's line pointer in backFromFilter and its source text in backFromFilterText, then clears
    ''' typeOfFilter. Otherwise FilterIsApplied becomes 1 and backFromFilter becomes 0.
    ''' </summary>
    Private Sub Button1_MouseUp(sender As Object, e As MouseEventArgs) Handles Button1.MouseUp
        If finalizeCell(False) Then Exit Sub
        Dim currentCellAddress As Integer
        HideModeless()
        dgvKeyPressed = False  'definitely do not let pagedown or pageup interfere
        If FilterIsApplied(fileChannel) <> 0 Then
            currentCellAddress = fnPtr(fileChannel, 0)
            backFromFilter = linePtr(currentCellAddress, 0)
            If currentCellAddress < dgvRowCount And tuSourceIdx < DGV.Columns.Count Then
                backFromFilterText = DGV.Rows(currentCellAddress).Cells(gridSourceIdx).Value.ToString
            End If
            resetsingleBlock()
            typeOfFilter(fileChannel) = 0
        Else
            FilterIsApplied(fileChannel) = 1
            ' resetsingleBlock is skipped when isFilteredFile(False) returns 2.
            If isFilteredFile(False) <> 2 Then
                resetsingleBlock()
            End If
            backFromFilter = 0
        End If
        redrawEditor()
        updateStatusBar()
    End Sub

    Private Sub Solnorix_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' With no rows loaded at first show, a file is opened and busFormShown is cleared.
        If dgvRowCount < 1 Then
            OpenAnyFile()
            setActiveControl(False)
            busFormShown = False
        End If
        ' a maximized start that Mono left normal takes the saved size and is laid out for it
        If windowIsMaximized And Not coversWorkingArea() Then Width = formWidth : Height = formHeight : windowIsMaximized = False : drawTabs() : redrawEditor() : updateStatusBar()
    End Sub

    ''' <summary>
    ''' SuppressKeyPress keeps Enter and Escape from reaching the edit box as characters; KeyUp
    ''' still fires and does the commit or cancel.
    ''' </summary>
    Private Sub gridEditBox_KeyDown(sender As Object, e As KeyEventArgs) Handles gridEditBox.KeyDown
        'a cell is being edited - only intercept Return and Esc keys
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
        End If
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub gridEditBox_KeyUp(sender As Object, e As KeyEventArgs) Handles gridEditBox.KeyUp
        ' dgvKeyPressed marks a key whose down event the grid handled. Its key-up is swallowed
        ' once here and the flag is cleared.
        If dgvKeyPressed Then
            dgvKeyPressed = False
            Exit Sub
        End If
        'a cell is being edited - only intercept Return and Esc keys
        If e.KeyCode = Keys.Enter Then
            editedCellText = gridEditBox.Text
            decodeUnprintables(editedCellText)
            ' Character 160 replaces '⚬' in both the new and the original text, so the comparison
            ' below sees the same form on each side. Only a changed, trimmed text is escaped and
            ' committed through afterEditEntry.
            ReplaceIfFound(editedCellText, "⚬", Chr(160), vbBinaryCompare)
            ReplaceIfFound(thisCellText, "⚬", Chr(160), vbBinaryCompare)
            trimWhiteSpaces(editedCellText, "", 0)
            If editedCellText <> thisCellText Then
                editedCellText = escapeXML_HTML(editedCellText)
                afterEditEntry(True)
                displayEditorPage(True, False)
            End If
            DGV.DefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            gridEditBox.Visible = False
            suspendDisplay = False
            catShowHideUI()
            setActiveControl(False)
            dgvCellEditing = 0
        End If
        ' Escape runs the same teardown as Enter but leaves the cell unchanged.
        If e.KeyCode = Keys.Escape Then
            DGV.DefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            gridEditBox.Visible = False
            suspendDisplay = False
            catShowHideUI()
            setActiveControl(False)
            dgvCellEditing = 0
        End If
    End Sub

    ''' <summary>
    ''' With an empty argument, reads the target browser's segment HTML, runs every repair and
    ''' writes the result back to the browser only if something changed. With a non-empty argument
    ''' only links are repaired, and the result returns through the ByRef parameter. isRepairing
    ''' blocks re-entry; within this method it is cleared only on the link-only return. Any
    ''' exception ends the method quietly, with the segment as far as it was repaired.
    ''' </summary>
    Sub repairHTMLsegment(ByRef thisSegment As String)
        Dim startPtr As Integer
        Dim endPtr As Integer
        Dim loopGuard As Integer = 0
        Dim closingTagStartPtr As Integer = 0
        Dim LT As String
        Dim MT As String
        Dim MT2 As Integer
        Dim badTagFound As Boolean

        If isRepairing Then
            Exit Sub
        End If
        isRepairing = True
        Try
            If Len(thisSegment) < 1 Then
                thisSegment = getBrowserSegmentInnerHTML(WebBrowserTarget)
            Else
                ' The value -16 in loopGuard marks link-only mode, which is checked right after
                ' the link pass.
                loopGuard = -16
            End If
            ' look for and fix  <a> links ####
            If InStr(1, thisSegment, "<a ", vbTextCompare) > 0 Then
                LT = grabPairedTag(thisSegment, "<a", endPtr, 1, False)
                ' Each paired link is replaced everywhere in the segment by what
                ' grabTagIfHasAttribute returns for its href, cut to the text after "mailto:" when
                ' that appears. A link of 10 characters or fewer ends the pass.
                While Len(LT) > 10 And endPtr > 0
                    MT = grabTagIfHasAttribute(LT, "<a", " href=", True, vbTextCompare)
                    startPtr = InStr(MT, "mailto:")
                    If startPtr > 0 Then
                        MT = Mid(MT, startPtr + 7)
                    End If
                    thisSegment = Replace(thisSegment, LT, MT)
                    badTagFound = True

                    endPtr = endPtr + 1
                    LT = grabPairedTag(thisSegment, "<a", endPtr, 1, False)
                End While
            End If

            If loopGuard = -16 Then
                isRepairing = False
                Exit Sub
            End If

            ' look for and fix dictation commands #####
            If dictationMode Then
                ' Dictation rows 15 to 50 are scanned up to the first empty replacement. Only a
                ' row whose replacement lies within ",;:.!?" is used, and at most one spoken
                ' command is replaced per call.
                For ptr = 15 To 50
                    If Len(dicCommands(ptr, 1)) > 0 Then
                        If InStr(",;:.!?", dicCommands(ptr, 1)) > 0 Then
                            If InStr(1, thisSegment, dicCommands(ptr, 0), vbTextCompare) > 0 Then
                                thisSegment = Replace(thisSegment, dicCommands(ptr, 0), dicCommands(ptr, 1), , , vbTextCompare)
                                badTagFound = True
                                Exit For
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Next
                If InStr(thisSegment, " ") = 1 Then
                    thisSegment = Mid(thisSegment, 2)
                    badTagFound = True
                End If
                ' detect missing space after comma between words or before letters (fix: turn the following char into lowercase after repair) #####
                startPtr = InStr(thisSegment, ",")
                While startPtr > 0
                    ' A space before a comma is marked with Chr(5) and dropped after the loop, so
                    ' 'yes , no' becomes 'yes, no'.
                    If startPtr > 1 AndAlso Mid(thisSegment, startPtr - 1, 1) = " " Then
                        Mid(thisSegment, startPtr - 1, 1) = Chr(5)
                    End If
                    ' thisSegment(startPtr + 1) is zero-based, so this tests the second character
                    ' after the comma. Example: in 'yes, The house' the comma is at 4 and 'T' at 6
                    ' is tested, giving LT ' The '. Unless the source contains ' The ', the 'T' is
                    ' lowercased.
                    If startPtr < Len(thisSegment) - 4 AndAlso listOfLetters.ToUpper.IndexOf(thisSegment(startPtr + 1)) > -1 Then
                        LT = " " + Mid(thisSegment, startPtr + 2, 4)
                        If InStr(docSourceRaw, LT) = 0 Then
                            Mid(thisSegment, startPtr + 2, 1) = LCase(Mid(thisSegment, startPtr + 2, 1))
                        End If
                        badTagFound = True
                    End If
                    startPtr = InStr(startPtr + 1, thisSegment, ",")
                End While
                If InStr(thisSegment, Chr(5)) > 0 Then
                    thisSegment = Replace(thisSegment, Chr(5), "")
                    badTagFound = True
                End If

            End If


            ' A lessThan marker followed by moreThan within 1 to 3 characters is taken as a short
            ' tag. If the 8 characters starting 4 before the moreThan hold no '>', that span
            ' becomes a non-editable button with id 't' plus the count of markers examined, so the
            ' first marker gives 't0'. At most 99 markers are examined.
            If InStr(thisSegment, lessThan) > 0 Then ' possible badly formed tag ############
                LT = "<button id=""tùù"" contenteditable=""false"">''</button>"
                startPtr = InStr(thisSegment, lessThan)
                closingTagStartPtr = 0
                While startPtr > 0 And closingTagStartPtr < 99
                    endPtr = InStr(startPtr, thisSegment, moreThan)
                    MT = ""
                    If endPtr > startPtr And endPtr < startPtr + 4 Then
                        MT2 = endPtr - 4
                        If MT2 < 1 Then
                            MT2 = 1
                        End If
                        MT = Mid(thisSegment, MT2, 8)
                        ' if instr(8chars, '>') = 0 the closing '>' is missing.
                        If InStr(MT, ">") = 0 Then
                            MT = Replace(LT, "''", Mid(thisSegment, startPtr, endPtr - startPtr + 1), , , vbBinaryCompare)
                            MT = Replace(MT, "ùù", CStr(closingTagStartPtr), , , vbBinaryCompare)
                            thisSegment = Mid(thisSegment, 1, startPtr - 1) + MT + Mid(thisSegment, endPtr + 1)
                            badTagFound = True
                        End If
                        endPtr = 0
                    End If
                    closingTagStartPtr = closingTagStartPtr + 1
                    ' After a replacement the scan skips the button's length. Otherwise it moves
                    ' on by 8 when the 8-character window was taken, or by 2.
                    If MT.Length > 2 Then
                        startPtr = startPtr + MT.Length
                    Else
                        startPtr = startPtr + 2
                    End If
                    startPtr = InStr(startPtr, thisSegment, lessThan)
                End While
            End If

            If InStr(thisSegment, "<!--StartFragment-->") > 0 Then
                thisSegment = Replace(thisSegment, "<!--StartFragment-->", "")
                thisSegment = Replace(thisSegment, "<!--EndFragment-->", "")
                badTagFound = True
            End If

            ' Each table is replaced by the content of its first cell. The pass counter continues
            ' from the tag scan, so its cap of 16 includes those passes. A table with an empty
            ' first cell is found again until the cap is reached.
            If InStr(1, thisSegment, "<table", vbTextCompare) > 0 Then
                LT = grabPairedTag(thisSegment, "<table", 0, 1, False)
                While Len(LT) > 0 And closingTagStartPtr < 16
                    startPtr = instrTag(1, LT, "<td", vbTextCompare, False)
                    endPtr = 0
                    If startPtr > 0 Then
                        startPtr = InStr(startPtr, LT, ">")
                    End If
                    If startPtr > 0 Then
                        endPtr = InStr(startPtr, LT, "</td>", vbTextCompare)
                    End If
                    If endPtr > startPtr + 1 Then
                        thisSegment = Replace(thisSegment, LT, Mid(LT, startPtr + 1, endPtr - startPtr - 1), , , vbTextCompare)
                        badTagFound = True
                    End If
                    LT = grabPairedTag(thisSegment, "<table", 0, 1, False)
                    closingTagStartPtr = closingTagStartPtr + 1
                End While
            End If

            ' Each div is unwrapped up to its first '</div>'. The counter goes 1, 5, 9, 13, so at
            ' most four divs are unwrapped, and the loop stops at the first div without content.
            If InStr(thisSegment, "<div", vbTextCompare) > 0 Then
                closingTagStartPtr = 1
                LT = grabPairedTag(thisSegment, "<div", 0, closingTagStartPtr, False)
                While Len(LT) > 0 And closingTagStartPtr < 16
                    startPtr = InStr(LT, ">")
                    endPtr = InStr(startPtr, LT, "</div>", vbTextCompare)
                    If startPtr > 0 And endPtr > startPtr + 1 Then
                        thisSegment = Replace(thisSegment, LT, Mid(LT, startPtr + 1, endPtr - startPtr - 1))
                        badTagFound = True
                        closingTagStartPtr = closingTagStartPtr + 4
                        LT = grabPairedTag(thisSegment, "<div", 0, closingTagStartPtr, False)
                    Else
                        Exit While
                    End If
                End While
            End If

            ' Whole HTML, STYLE, HEAD and SCRIPT blocks, content included, are deleted, at most 16
            ' per tag name.
            Dim badHTM() As String = Split("<HTML <STYLE <HEAD <SCRIPT", " ")
            For ptr = 0 To badHTM.Length - 1 ' get rid of bad HTML stuff
                MT = badHTM(ptr)
                If InStr(1, thisSegment, MT, vbTextCompare) > 0 Then
                    closingTagStartPtr = 0
                    LT = grabPairedTag(thisSegment, MT, 0, 1, False)
                    While Len(LT) > 0 And closingTagStartPtr < 16
                        thisSegment = Replace(thisSegment, LT, "")
                        badTagFound = True
                        LT = grabPairedTag(thisSegment, MT, 0, 1, False)
                        closingTagStartPtr = closingTagStartPtr + 1
                    End While
                End If
            Next
            ' Button, span and input tags are the ones listed for keeping; removeNonPlusToolsTags
            ' also receives badTagFound.
            removeNonPlusToolsTags(thisSegment, badTagFound, ",<button,</button,<span,</span,<input,")

            If InStr(thisSegment, vbCr) > 0 Then
                ReplaceIfFound(thisSegment, vbCr, "", vbBinaryCompare)
                badTagFound = True
            End If

            If InStr(thisSegment, vbLf) > 0 Then
                ReplaceIfFound(thisSegment, vbLf, "", vbBinaryCompare)
                badTagFound = True
            End If

            ' A trailing space becomes &nbsp;. Trim also removes leading whitespace. A segment
            ' that is a single space is left alone.
            startPtr = InStrRev(thisSegment, " ")
            If startPtr > 1 And startPtr = thisSegment.Length Then
                thisSegment = thisSegment.Trim
                thisSegment = thisSegment + "&nbsp;"
                badTagFound = True
            End If

            ' Both the moreThan marker and a literal '>' as the last character count here.
            If thisSegment.Length > 2 AndAlso (osType > 0 OrElse isDebugger) AndAlso InStr(moreThan + ">", Mid(thisSegment, thisSegment.Length, 1)) > 0 Then ' this is required in Win7
                thisSegment = thisSegment + "&nbsp;"
                badTagFound = True
            End If

            If badTagFound Then
                ' The browser is updated only when a repair happened and a "segment" element
                ' exists. The caret is read first, lowered by one and kept at 0 or above. Then the
                ' inner HTML is replaced and timerFunctionNumber is set to -23.
                If WebBrowserTarget.Document.GetElementById("segment") IsNot Nothing Then
                    MT = myInvokeScript("getCaret", True, "")
                    sCaret = safeIntVal(MT) - 1
                    If sCaret < 1 Then
                        sCaret = 0
                    End If
                    Call myInvokeScript("updateSegmentDivInnerHTML", False, thisSegment)
                    timerFunctionNumber = -23
                End If
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Sends one Backspace only when the last character left of the caret equals theChar, then
    ''' refocuses. A theChar longer than one character never matches.
    ''' </summary>
    Sub webDeleteCharacterBeforeCursorIf(theChar As String)
        getTextLeftOfCaret()
        If textLeftOfCaret.Length > 0 AndAlso textLeftOfCaret(textLeftOfCaret.Length - 1) = theChar Then
            mySendKeys("{BACKSPACE}", False)
            setActiveControl(True)
        End If
    End Sub

    ''' <summary>
    ''' An all-uppercase word (equal to its own upper-case form, such as 'ABC' or '42') qualifies
    ''' when it starts sourceAsSeenInBrowser. It also qualifies when a hit there has a
    ''' LeftWordBorder character just before the same position in docSourceRaw. Words under 3
    ''' characters also qualify when they begin an entry, marked by Chr(4), in either gloCandidates
    ''' list, ignoring case.
    ''' </summary>
    Function amongPlaceables() As Boolean
        Dim startPtr As Integer

        If autoCompleteRootWord.IndexOf(autoCompleteRootWord.ToUpper) = 0 Then
            startPtr = InStr(sourceAsSeenInBrowser, autoCompleteRootWord)
            If startPtr = 1 Then
                Return True
            End If
            Do While startPtr > 1
                If InStr(LeftWordBorder, Mid(docSourceRaw, startPtr - 1, 1)) > 0 Then
                    Return True
                End If
                ' The next search starts two characters after the last hit; the loop ends when
                ' InStr returns 0.
                startPtr = InStr(startPtr + 2, sourceAsSeenInBrowser, autoCompleteRootWord)
            Loop
        End If
        If autoCompleteRootWord.Length < 3 Then
            If gloCandidates(0).IndexOf(Chr(4) + autoCompleteRootWord, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                Return True
            End If
            If gloCandidates(1).IndexOf(Chr(4) + autoCompleteRootWord, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Narrows the browser by one pixel, refreshes and restores the width, so the control goes
    ''' through two size changes and ends at its original width.
    ''' </summary>
    Sub refreshCompanion(theBrowser As WebBrowser)
        Dim tempW As Integer = theBrowser.Width
        theBrowser.Width = tempW - 1
        theBrowser.Refresh()
        theBrowser.Width = tempW
    End Sub

End Class
