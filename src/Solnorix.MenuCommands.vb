Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "menus"
    ''' <summary>
    ''' Returns at once while the grid is busy or a cell is being edited, unless overrideExceptions
    ''' is True. blockEvents is forced to True while the cell is selected. It is put back to the
    ''' value it had on entry on every path out, including the Catch.
    ''' </summary>
    Sub selectCell(Optional overrideExceptions As Boolean = False)
        If overrideExceptions = False AndAlso (isGridBusy Or dgvCellEditing) Then Exit Sub
        Dim inEvents As Boolean = blockEvents
        blockEvents = True
        If dgvVerifySelectedLineColumn(False) Then
            Try
                ' The row and column pointers of the current channel are checked against the
                ' grid's bounds before indexing. A cell in a hidden column is never selected.
                If fnPtr(fileChannel, 0) < dgvRowCount And fnPtr(fileChannel, 1) < DGV.ColumnCount Then
                    If DGV.Columns(fnPtr(fileChannel, 1)).Visible Then DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected = True
                End If
                blockEvents = False
            Catch ex As Exception
                blockEvents = inEvents : Exit Sub
            End Try
            blockEvents = inEvents
            ' inEvents has just been restored, so status bar and scroller updates only happen when
            ' events were not already blocked when selectCell was called and no grid key is held
            ' down.
            If isGridKeyDown = False And Not blockEvents Then
                updateStatusBar()
                setScroll()
                ' In mode 5 with the browser hidden, the browser is shifted down by one pixel
                ' before setToolStrip is called.
                If fnPtr(fileChannel, 3) = 5 And WebBrowserTarget.Visible = False Then
                    WebBrowserTarget.Top += 1
                    setToolStrip()
                End If
            End If
            blockEvents = inEvents
        End If
    End Sub

    ''' <summary>
    ''' Shows the refusal in the help dialog and repeats it in the status bar, with any CRLF turned
    ''' into a space so it fits on one line.
    ''' </summary>
    Sub notPossibleYet()
        Dim strMsg As String = ""
        strMsg = "This is not possible in restricted mode!"
        showHelp(0, "Not possible", strMsg, MsgBoxStyle.OkOnly, "")
        ToolStripStatusLabel1.Text = Replace(strMsg, vbCrLf, " ")
    End Sub

    Sub appendTM(frmClipBoard As Boolean)
        'called from a file menu, if not TMX: converts another file and adds it to the end of the current file.
        'Takes care about compatible language codes.
        Dim warn As String = ""
        Dim yesno As MsgBoxResult
        Dim whichFileToAdd As String
        Dim JDPositionFileToAdd As Integer
        Dim msgCaption As String = "Append a file"
        Dim typeToAdd As Integer
        Dim addWarning As Integer = 0
        Dim iChan As Integer
        Dim i As Integer
        Dim backupCurrentFile As String

        HideModeless()
        ' Mode 5 is refused up front, before any channel state is touched.
        If fnPtr(fileChannel, 3) = 5 Then notPossibleYet() : Exit Sub
        ' The current channel and its file name are saved here so the end of the method can reopen
        ' the original file, whatever happens in between.
        iChan = fileChannel
        backupCurrentFile = fileName(fileChannel, 0)

        If frmClipBoard = False Then
            whichFileToAdd = browseOpenFile("WFC TM files|*.txt|TMX files|*.tmx|TBX files|*.tbx", "txt", "")
            ' A returned name shorter than two characters is taken as a cancelled dialog.
            If Len(whichFileToAdd) < 2 Then Exit Sub
        Else
            whichFileToAdd = applicationDir & "Clipboard.tmp"
            msgCaption = "Copying data from clipboard"
        End If

        ' Because phIndx must equal fileChannel, only the current channel's name is actually
        ' compared, ignoring case.
        For phIndx = 0 To nbrTabs
            If String.Equals(fileName(phIndx, 0), whichFileToAdd, StringComparison.InvariantCultureIgnoreCase) And phIndx = fileChannel Then
                WfMessageBox("Sorry, a file cannot be appended to itself.", vbOKOnly + vbOKOnly, "Appending a file") : Exit Sub
            End If
        Next
        ' A file too small is refused before it is opened, as opening pads a tiny file.
        If fileExists(whichFileToAdd, False) AndAlso FileLen(whichFileToAdd) < 30 Then WfMessageBox("File too small.", vbOKOnly, msgCaption) : Exit Sub
        ' The receiving file's type (fnPtr 6) and format (fnPtr 5) are recorded before the channel
        ' is repointed, because guessFileType and grabFileDetails overwrite them for the file to
        ' add.
        closeBinaryFile()
        typeToAdd = fnPtr(fileChannel, 6)
        JDPositionFileToAdd = fnPtr(fileChannel, 5)
        ' All six cached data blocks are cleared so blocks read from the receiving file are not
        ' reused for the file being added.
        For i = 0 To 5 : dataBlockCache(i) = "" : Next
        ' Slot 9 keeps the receiving file's variables, and its language codes are copied
        ' explicitly, while the current channel is reopened on the file to add.
        pushFileVariables(9, False)
        flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
        flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
        flObject(9).b2SrcLng = flObject(fileChannel).b2SrcLng
        flObject(9).b2TrgLng = flObject(fileChannel).b2TrgLng
        fileName(fileChannel, 0) = makeFileName(whichFileToAdd)
        flObject(fileChannel).bStatus = 0
        openBinaryFile(False)
        dataBlock = ""
        guessFileType()
        grabFileDetails()
        ' A type mismatch sets addWarning to -1. That suppresses every later prompt and skips
        ' processing, but the restore steps at the end still run.
        If fnPtr(fileChannel, 6) <> typeToAdd Then
            WfMessageBox("TM content can only be added to a TM,~~and glossary content to a glossary!", vbOKOnly, msgCaption)
            addWarning = -1
        End If
        If fnPtr(fileChannel, 5) <> JDPositionFileToAdd Then
            warn = "A conversion between TXT And XML will be made. Conversions keep:~" & "~  • Source and target text (segments or terminology)." &
                                     "~  • Date, User ID, language codes, if applicable." &
                                     "~~But they lose:~" & "~  • Tags, as well as metatags (aka ""attributes"")."
            If fnPtr(fileChannel, 5) <> JDPositionFileToAdd Then
                warn += "~~The receiving party will only receive TUs with matching language codes."
            ElseIf InStr(backupCurrentFile, "://", CompareMethod.Binary) > 0 Then
                warn += "~~Note that WFS ignores received units where the first two letters of the language codes (case-insensitive) do not match."
            End If
            warn += "~~"
        End If

        ' The AndAlso addWarning >= 0 part means this fires only for a too-short file with no
        ' earlier refusal, so a type mismatch does not get a second message.
        If (flObject(fileChannel).bFileLenChars < 30 Or addWarning < 0) AndAlso addWarning >= 0 Then WfMessageBox("File too small.", vbOKOnly, msgCaption) : addWarning = -1
        ' Languages are compared only when the added file has type 0, and the comparison ignores
        ' case, so "en-US" and "EN-us" count as matching.
        If addWarning = 0 And fnPtr(fileChannel, 6) = 0 AndAlso (StrComp(flObject(9).bSourceLang, flObject(fileChannel).bSourceLang, CompareMethod.Text) <> 0 Or
                StrComp(flObject(9).bTargetLang, flObject(fileChannel).bTargetLang, CompareMethod.Text) <> 0) Then
            warn &= "Warning: languages may not match!~~Current TM:   <big><b>" & flObject(9).bSourceLang & " &gt; " & flObject(9).bTargetLang & "</b></big>        " &
                                "Selected TM:  " & " <big><b>" & flObject(fileChannel).bSourceLang & " > " & flObject(fileChannel).bTargetLang & "</b></big>~" &
                                "If you click ""Ok"", only TUs with compatible language codes will be added, if they are found.~~"
        End If

        If addWarning = 0 Then
            If frmClipBoard = True Then
                warn &= "Please confirm that the clipboard will be added to the end of this file."
            Else
                warn &= "Please confirm that   [" & fileName(fileChannel, 3) & fileName(fileChannel, 4) & "]~~" &
                              "will be added to the end of the current file."
            End If

            ' Any answer other than OK, including closing the box, cancels the append.
            yesno = WfMessageBox(warn, vbOKCancel, msgCaption)
            If yesno <> vbOK Then addWarning = -1
        End If

        If addWarning = 0 Then
            i = fileChannel
            ' The channel is switched to 9 only to give slot 9 back the receiving file's name,
            ' then switched back at once.
            fileChannel = 9 'used
            fileName(fileChannel, 0) = makeFileName(backupCurrentFile) 'restores the original file name for the output stream
            fileChannel = i
            ' An empty language code on either side is filled from the other side. For example, if
            ' slot 9 has source "" and the added file has "de-DE", both end up with "de-DE". Codes
            ' missing on both sides stay empty.
            If flObject(9).bSourceLang.Length > 0 And flObject(fileChannel).bSourceLang.Length < 1 Then
                flObject(fileChannel).bSourceLang = flObject(9).bSourceLang
            End If
            If flObject(fileChannel).bSourceLang.Length > 0 And flObject(9).bSourceLang.Length < 1 Then
                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
            End If
            If flObject(9).bTargetLang.Length > 0 And flObject(fileChannel).bTargetLang.Length < 1 Then
                flObject(fileChannel).bTargetLang = flObject(9).bTargetLang
            End If
            If flObject(fileChannel).bTargetLang.Length > 0 And flObject(9).bTargetLang.Length < 1 Then
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
            End If
            ' The two-letter codes are rebuilt from the final full codes, so "en-GB" gives "en".
            flObject(9).b2SrcLng = Mid(flObject(9).bSourceLang, 1, 2)
            flObject(9).b2TrgLng = Mid(flObject(9).bTargetLang, 1, 2)
            ' theJob is 11 only for the duration of processEntireFile and is reset to 0 right
            ' after.
            theJob = 11
            processEntireFile(msgCaption)
            theJob = 0
        End If
        ' Runs whether or not the append happened: the original channel and name are restored, the
        ' file is closed, the tab count is refreshed and the original file is reopened through
        ' OpenAnyFile.
        fileChannel = iChan
        fileName(fileChannel, 0) = makeFileName(backupCurrentFile)
        closeBinaryFile()
        flObject(fileChannel).bStatus = 0
        countReorganizeTabs()
        OpenAnyFile()
    End Sub

#End Region

#Region "view, filters and concordance search"

    ''' <summary>
    ''' Shows or hides the up arrow, the down arrow and the cursor of the custom scroller together.
    ''' </summary>
    Public Sub setScrollersVisible(ByVal makeVisible As Boolean)
        myScrollDown.Visible = makeVisible
        myScrollUp.Visible = makeVisible
        myScrollCursor.Visible = makeVisible
    End Sub

    Sub setScroll()
        Dim rz As Integer, bTxt As Single
        Dim lPtr As Long
        ' No repositioning while a translation is running or a grid key is held.
        If translationInProgress = True Or isGridKeyDown = True Then Exit Sub
        ' An empty grid, or one shorter than 10 pixels, hides the scroller entirely.
        If dgvRowCount < 1 Or gridHeight < 10 Then setScrollersVisible(False) : Exit Sub
        If myScrollCursor.Visible = False Then
            ' If the scroller is hidden and the browser is visible, it stays hidden.
            If WebBrowserTarget.Visible Then Exit Sub
            setScrollersVisible(True)
        End If
        If fnPtr(fileChannel, 6) Then
            bTxt = CInt(flObject(fileChannel).bFileLenChars / 40)
        Else
            bTxt = CInt(flObject(fileChannel).bFileLenChars / 500)
        End If
        If bTxt < 1 Then bTxt = 1
        bTxt = Int(dgvRowCount / bTxt * 100)
        bTxt /= 5
        If bTxt < 1 Then bTxt = 1
        ' The track is the grid height minus the two arrow buttons.
        myScrollHeight = DGV.Height - myScrollDown.Height - myScrollUp.Height
        ' Without a filter, the position is column 0 of linePtr less the header size; with a
        ' filter it is column 1. Negative results are clamped to 0.
        lPtr = If(FilterIsApplied(fileChannel) = 0, linePtr(fnPtr(fileChannel, 0), 0) - gridHeaderSize, linePtr(fnPtr(fileChannel, 0), 1))
        If lPtr < 0 Then lPtr = 0

        ' Example for this branch: a 10000-char file, lPtr 2500 and a 400-pixel track give 25% and
        ' rz 100. Past 50% the cursor height is subtracted so the cursor stays on the track.
        ' Within the first 100 chars after the header, the cursor is pinned to the top.
        If FilterIsApplied(fileChannel) = 1 Then
            If flObject(fileChannel).bFileLenChars > 0 Then myScrollPercent = lPtr / flObject(fileChannel).bFileLenChars * 100
            rz = myScrollHeight * myScrollPercent / 100
            If myScrollPercent > 50 Then rz -= myScrollCursor.Height
            If linePtr(fnPtr(fileChannel, 0), 0) < gridHeaderSize + 100 Then rz = 0
        Else
            ' The percentage is rounded to an integer and snapped to 100 above 98, then scaled
            ' over the track less the cursor height. For example, 5000 of 10000 chars on a
            ' 400-pixel track with a 20-pixel cursor gives 50% and rz 190.
            bTxt = If(flObject(fileChannel).bFileLenChars > 0, CInt(lPtr / flObject(fileChannel).bFileLenChars * 100), 1)
            If bTxt > 98 Then bTxt = 100
            rz = (myScrollHeight - myScrollCursor.Height) * bTxt / 100
        End If
        ' rz is clamped between 2 and the track length minus the cursor height plus 2.
        If rz < 2 Then rz = 2
        If rz >= myScrollHeight - myScrollCursor.Height Then rz = myScrollHeight - myScrollCursor.Height + 2
        ' The cursor moves only when the new top falls outside the span it already covers, so
        ' small changes leave it where it is.
        If myScrollTop + rz < myScrollCursor.Top Or myScrollTop + rz > myScrollCursor.Top + myScrollCursor.Height Then myScrollCursor.Top = myScrollTop + rz
        myScrollDown.Top = myScrollTop + myScrollHeight
    End Sub

    ''' <summary>
    ''' Only channels 0 to 7 are checked. Names containing "://" are ignored, the comparison ignores
    ''' case, and exceptThisOne lets the caller exclude its own channel.
    ''' </summary>
    Function fileAlreadyUsed(thisFile As String, showMessage As Boolean, exceptThisOne As Integer) As Boolean
        'prevents locks caused by the app trying to operate on a file that is concurrently held opened:
        For i = 0 To 7
            If InStr(fileName(i, 0), "://", CompareMethod.Binary) = 0 AndAlso String.Compare(fileName(i, 0), thisFile, True) = 0 AndAlso i <> exceptThisOne Then
                If showMessage Then WfMessageBox(fileName(i, 0) & vbCrLf & vbCrLf & "is already used or opened!", MsgBoxStyle.Critical, "+Tools")
                Return True
            End If
        Next
        Return False
    End Function

    Sub wfsSearchReplace()
        ' The value 1026 is set in modelessFormRunning before the bus form is opened.
        modelessFormRunning = 1026
        showBusForm("Search-replace in a remote WFS file")
    End Sub

    Sub wfsReplace()
        'A is replaced with B:
        Dim ln As Long = 0, v As Integer, idx4cr As Integer, k As Integer
        Dim linesFound() As String
        Dim cL As String = "", scrOrig As String = ""
        Dim iDoReplaceIdx As Integer, srcLookFor As String = ""
        Dim lineStatus As Integer

        ' The file is read block by block. Each line holding the find text can be previewed and
        ' confirmed, then is replaced and sent through updateInWFS, while entriesToAdd is posted
        ' in batches with postCommandWFR.
        entriesToAdd = ""
        flObject(fileChannel).bBlockPointer = 0 : findReplaceAll = False : processFailedOrCancelled = False
        ' An empty file exits before any find setting is changed, so there is nothing to restore.
        If flObject(fileChannel).bFileLenChars < 1 Then Exit Sub
        lastPageDisplayed = False
        If replaceRegex(fileChannel) Then setupRegex()
        ' The user's find text, case mode, whole-word flag and doReplaceIdx are saved. The scan
        ' then uses FR_FindText, case-insensitive and not whole-word, and the saved values are
        ' restored after the loop. A doReplaceIdx of 0 becomes 99.
        srcLookFor = findText(fileChannel)
        findText(fileChannel) = FR_FindText(fileChannel)
        Dim iiFindCase As CompareMethod = findCase(fileChannel)
        findCase(fileChannel) = CompareMethod.Text
        Dim iiFindWW As Boolean = findWW(fileChannel)
        findWW(fileChannel) = False
        iDoReplaceIdx = doReplaceIdx(fileChannel)
        doReplaceIdx(fileChannel) = doReplaceIdx(fileChannel)
        If doReplaceIdx(fileChannel) = 0 Then doReplaceIdx(fileChannel) = 99

        Do
            ' ln keeps the block's start offset. The next read starts four characters before the
            ' end of this block, so consecutive blocks overlap by four characters.
            readBinaryText(flObject(fileChannel).bBlockPointer, True)
            scrOrig = dataBlock : ln = flObject(fileChannel).bBlockPointer
            flObject(fileChannel).bBlockPointer += dataBlock.Length - 4
            ' A block shorter than 8 characters ends the scan.
            If Len(dataBlock) < 8 Then Exit Do
            ' The whole block is tested first, so blocks without a match are never split into
            ' lines.
            If FoundText(dataBlock, 1, False) > 0 Then
                'there is something to replace in this data block:
                linesFound = Split(dataBlock, vbCr)
                idx4cr = 0
                For v = 0 To linesFound.Length - 1
                    ' idx4cr adds up line lengths without their CR and is used only for the
                    ' progress percentage.
                    idx4cr += Len(linesFound(v))
                    'at least one of the words to replace is there:
                    If FoundText(linesFound(v), 1, False) > 0 Then
                        ' LF characters are removed so lines ending in CRLF are handled like
                        ' CR-only lines.
                        If InStr(linesFound(v), vbLf, CompareMethod.Binary) > 0 Then linesFound(v) = Replace(linesFound(v), vbLf, "")
                        thisEntry = linesFound(v) : lineStatus = lineStatusAndSplit(thisEntry, True)
                        ' Up to five characters at the start of the located entry are overwritten
                        ' with spaces, so a later identical line in the same block is found at its
                        ' own position rather than this one.
                        k = InStr(dataBlock, thisEntry)
                        If k > 0 Then Mid(dataBlock, k, thisEntry.Length) = "     "
                        ' For bUnicode 3, k is adjusted by diffUTF16toUTF8 over the text before
                        ' the match. thisLinePtr then adds the block start and subtracts one.
                        If flObject(fileChannel).bUnicode = 3 Then k += diffUTF16toUTF8(Mid(scrOrig, 1, k))
                        thisLinePtr = ln + k - 1
                        ' Only lines whose status is 1 stay eligible for replacement.
                        If lineStatus <> 1 Then thisLineIsSelected = False
                        ' The preview and confirmation appear only outside replace-all mode. No
                        ' skips this line. Cancel skips it and sets processFailedOrCancelled,
                        ' which ends both the line loop and the block loop.
                        If lineStatus = 1 And findReplaceAll = 0 And thisLineIsSelected Then
                            'display it before the replacement is done:
                            If doReplacement(True, foundFindText, foundReplacedText) Then
                                showFilterTest("confirm")
                                If busformReturn = vbNo Then thisLineIsSelected = False
                                If busformReturn = vbCancel Then thisLineIsSelected = False : processFailedOrCancelled = True
                            Else
                                thisLineIsSelected = False
                            End If
                            ' vbBusy cleared during the dialog leaves the block loop directly.
                            If vbBusy = False Then cL = "!quit?" : Exit Do
                        End If

                        If thisLineIsSelected Then
                            doReplacement(False, "", "")
                            If vbBusy = False Then cL = "!quit?" : Exit Do
                            cL = thisEntry.Trim(allWhite)
                            ' k is left at 1, which skips updateInWFS, only when the trimmed entry
                            ' starts the line and the entry also starts the trimmed line.
                            k = InStr(linesFound(v), cL)
                            If k = 1 Then
                                cL = linesFound(v).Trim(allWhite) : k = InStr(cL, thisEntry)
                            End If
                            If k <> 1 Then
                                updateInWFS(linesFound(v), thisEntry, False)
                                If findReplaceAll Then waitMilliSeconds(100, False) 'add a short delay, to avoid overflowing the server
                            End If
                        End If
                    End If
                    If processFailedOrCancelled Then Exit For 'allows for cancelling the action in the dialog
                Next
            End If
            If cL = "!quit?" Then Exit Do
            If progressBarShown = True Then
                If flObject(fileChannel).bFileLenChars > 0 Then
                    ' Progress counts from the block start plus the lines consumed. For example,
                    ' ln 40000, idx4cr 10000 and a 200000-char file give 25%.
                    k = (ln + idx4cr) / flObject(fileChannel).bFileLenChars * 100
                Else
                    k = 0
                End If
                cL = "Pointer: " & Format(ln + idx4cr, "###,##0") & "      " & Str(k) & "%"
                refreshProgressBar(k, cL)
            End If
            ' lastPageDisplayed is tested before it is set below. So once the next block would
            ' reach the end of the file, that block is still processed, and the loop stops on the
            ' following pass.
            If processFailedOrCancelled Or lastPageDisplayed Then Exit Do
            If flObject(fileChannel).bBlockPointer + fileBlockSize > flObject(fileChannel).bFileLenChars Then lastPageDisplayed = True
            ' Pending entries are posted once they pass 24000 characters, using command 52 for a
            ' non-zero file type and 10 otherwise.
            If entriesToAdd.Length > 24000 Then
                If fnPtr(fileChannel, 6) <> 0 Then k = 52 Else k = 10
                cL = postCommandWFR(k, entriesToAdd) : entriesToAdd = ""
                waitMilliSeconds(1000, False) 'to make sure the server has put this in the memory cache before more entries are added
            End If

        Loop Until dataBlock.Length < 20 AndAlso InStr(1, dataBlock, "not connected", CompareMethod.Text) > 0
        findText(fileChannel) = srcLookFor
        findWW(fileChannel) = iiFindWW
        findCase(fileChannel) = iiFindCase
        doReplaceIdx(fileChannel) = iDoReplaceIdx
        ' Whatever is still pending after the scan is posted with the same command choice.
        If entriesToAdd.Length > 0 Then
            If fnPtr(fileChannel, 6) <> 0 Then k = 52 Else k = 10
            cL = postCommandWFR(k, entriesToAdd) : entriesToAdd = ""
        End If

        If busFormShown Then busFormClose()
        If progressBarShown Then closeForm(progressBar) : progressBarShown = False
        lastPageDisplayed = False
        ' The final report uses replacementsMade and notes an interruption if the user cancelled.
        cL = replacementsMade & " replacements were made."
        If processFailedOrCancelled Then cL &= "~~The process was interrupted."
        WfMessageBox(cL, vbOKOnly, "+Tools") : vbBusy = False
    End Sub

    Sub refreshPageKeepVariables(textToFind As String)
        ' Slot 5 holds the channel's variables while the page is searched or redisplayed. They are
        ' popped afterwards, and dataBlock and fnPtr(…, 9) are put back by hand, so refreshing the
        ' view leaves the read state as it was.
        pushFileVariables(5, False)
        Dim ddata As String = dataBlock
        Dim lngPtr9 As Integer = fnPtr(fileChannel, 9)
        allowGoToLastLine = False
        If textToFind.Length > 0 Then
            findTextInPage(textToFind)
        Else
            displayEditorPage(False, True)
        End If
        DGV.Refresh()
        popFileVariables(5, False)
        dataBlock = ddata
        fnPtr(fileChannel, 9) = lngPtr9
    End Sub

#End Region

    Sub WFSreorganize()
        'triggers a WFS command to reorganize the file represented by filename.
        Dim strMsg As String = "", v As Integer
        ' Only names containing "://" ask for confirmation. Answering no clears vbBusy and posts
        ' nothing.
        If InStr(fileName(fileChannel, 0), "://", CompareMethod.Binary) > 0 Then
            strMsg = "This command reorganizes the file on the server. This may take some time, depending on that file's size. "
            strMsg &= "During that time, the file may not be available." & vbCrLf & vbCrLf & "Proceed?"
            If WfMessageBox(strMsg, vbYesNo, "+Tools") <> vbYes Then vbBusy = False : Exit Sub
        End If

        ' The first five characters of the name are dropped and the rest is passed through
        ' truncateStr at ":" and then at "@". The command is 58 for a non-zero file type and 4
        ' otherwise.
        strMsg = Mid(fileName(fileChannel, 0), 6)
        truncateStr(strMsg, ":", CompareMethod.Binary, 0)
        truncateStr(strMsg, "@", CompareMethod.Binary, 0)
        If fnPtr(fileChannel, 6) Then
            v = 58
        Else
            v = 4
        End If
        postCommandWFR(v, strMsg)
    End Sub

    ''' <summary>
    ''' Returns True when the file does not exist or the user chooses to overwrite it, and False
    ''' only on Cancel.
    ''' </summary>
    Function warnIfFileExistsProceed(ByRef fileName As String) As Boolean
        If fileExists(fileName, False) Then
            If WfMessageBox(fileName & "~~already exists.~~Click ""OK"" to overwrite it and proceed, ""Cancel"" to cancel this operation.", vbOKCancel, "+Tools") = vbOK Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Function addHeaderToStringBuilder() As Boolean
        Dim hdr As String = ""
        Dim rebuildHeader As Boolean = False
        ' fnPtr(…, 9) takes the position of the first start tag. A position below 2 means there is
        ' no text before it, so the header must be rebuilt. Otherwise everything before that tag
        ' is taken as the header.
        fnPtr(fileChannel, 9) = posStartTag(dataBlock, 1)
        If fnPtr(fileChannel, 9) < 2 Then
            rebuildHeader = True
        Else
            hdr = Mid(dataBlock, 1, fnPtr(fileChannel, 9) - 1)
            trimWhiteSpaces(hdr, "", 0)
        End If
        ' For formats with fnPtr 5 above 0, missing language codes, or a header lacking "<body",
        ' "<tmx" or "<header" in any case, forces a rebuild. Outside jobs 5 and 13 the user must
        ' first agree and supply languages, and Cancel returns False.
        If fnPtr(fileChannel, 5) > 0 Then
            If flObject(fileChannel).bSourceLang.Length < 1 Or flObject(fileChannel).bTargetLang.Length < 1 Then rebuildHeader = True
            If rebuildHeader Or InStr(1, hdr, "<body", CompareMethod.Text) = 0 Or InStr(1, hdr, "<tmx", CompareMethod.Text) = 0 Or InStr(1, hdr, "<header", CompareMethod.Text) = 0 Then
                rebuildHeader = True
                If theJob <> 5 And theJob <> 13 Then
                    If WfMessageBox("Invalid header!.~~The header can be rebuilt if you provide language codes.~~""OK"" to proceed, ""Cancel"" to cancel.", vbOKCancel, "+Tools") <> vbOK Then Return False
                    getLanguages()
                End If
            End If
        Else
            ' A text header needs a tab followed by "%" or "!". Job 3 with reorganizeReverseFile
            ' always rebuilds it.
            If InStr(1, hdr, vbTab & "%", CompareMethod.Binary) + InStr(1, hdr, vbTab & "!", CompareMethod.Binary) = 0 Then rebuildHeader = True
            If theJob = 3 And reorganizeReverseFile Then rebuildHeader = True
        End If
        ' In mode 5 no header is generated. Otherwise a TBX header is built for a non-zero fnPtr
        ' 6, a TMX header for other XML files and a TXT header for text files, and fnPtr(…, 9) is
        ' reset to 1.
        If rebuildHeader And fnPtr(fileChannel, 3) <> 5 Then
            If fnPtr(fileChannel, 5) <> 0 Then
                If fnPtr(fileChannel, 6) <> 0 Then
                    hdr = makeTBXheader()
                Else
                    hdr = makeTMXheader()
                End If
            Else
                hdr = makeTXTheader()
            End If
            fnPtr(fileChannel, 9) = 1
        End If
        trimWhiteSpaces(hdr, "", 0)
        ' A header of 10 characters or fewer leaves strBuild1 unchanged. Text headers get eight
        ' tabs appended before the file's end-of-line sequence.
        If hdr.Length > 10 Then
            If fnPtr(fileChannel, 5) = 0 Then hdr &= StrDup(8, vbTab)
            strBuild1 = New StringBuilder(hdr & fileEOL(fileChannel))
        End If
        Return True
    End Function

    Function dataBlockPassesFilter() As Boolean
        Dim pos As Integer
        Dim startPos As Integer = 1
        ' A filter state of 1 always passes. Otherwise the result is cached per block pointer, but
        ' block 0 is never served from the cache.
        If FilterIsApplied(fileChannel) = 1 Then
            lastFilterFound = True
            Return lastFilterFound
        ElseIf lastFilterInspectedBlock = flObject(fileChannel).bBlockPointer AndAlso lastFilterInspectedBlock > 0 Then
            Return lastFilterFound
        Else
            lastFilterInspectedBlock = flObject(fileChannel).bBlockPointer
            ' A non-zero filterOperator for the channel, or 2 in the slot seven places higher,
            ' lets every block pass.
            If filterOperator(fileChannel) > 0 Or filterOperator(fileChannel + 7) = 2 Then
                lastFilterFound = True
                Return True
            Else
                Select Case typeOfFilter(fileChannel)
                    Case 1
                        ' The search starts at filterPointerBlock. On a hit, filterPointerBlock
                        ' moves back to the start tag before the match, with a minimum of 1.
                        startPos = filterPointerBlock
                        If foundFilter(dataBlock, startPos, True) Then
                            pos = posRevStartTag(dataBlock, filterFoundPointer)
                            If pos < 1 Then pos = 1
                            filterPointerBlock = pos
                            lastFilterFound = True
                            Return True
                        End If
                    Case 2
                        ' The concordance text is split on spaces only once, while conc is
                        ' Nothing. Text starting with a quote, or an exact search, becomes a
                        ' single term.
                        If conc Is Nothing Then
                            conc = Split(findConc(fileChannel), " ")
                            If Len(conc(0)) < 1 And InStr(findConc(fileChannel), " ", CompareMethod.Binary) = 0 Then conc(0) = findConc(fileChannel)
                            If InStr(findConc(fileChannel), """", CompareMethod.Binary) = 1 Or findConcExact(fileChannel) Then
                                If conc.Length < 1 Then ReDim conc(0)
                                conc(0) = findConc(fileChannel)
                            End If
                        End If
                        For w = 0 To UBound(conc)
                            ' The first empty term stops the term list.
                            If Len(conc(w)) < 1 Then Exit For
                            ' Long terms are shortened before the case-insensitive search: more
                            ' than 7 characters loses 3, so "translation" searches "translat"; 4
                            ' to 7 characters loses 1, so "words" searches "word"; shorter terms
                            ' are used whole.
                            If conc(w).Length > 7 Then
                                pos = InStr(startPos, dataBlock, Mid(conc(w), 1, conc(w).Length - 3), CompareMethod.Text)
                            ElseIf conc(w).Length > 3 Then
                                pos = InStr(startPos, dataBlock, Mid(conc(w), 1, conc(w).Length - 1), CompareMethod.Text)
                            Else
                                pos = InStr(startPos, dataBlock, conc(w), CompareMethod.Text)
                            End If
                            If pos > 0 Then
                                pos = posRevStartTag(dataBlock, pos)
                                If pos < 1 Then pos = 1
                                filterPointerBlock = pos
                                lastFilterFound = True
                                Return True
                            End If
                        Next
                        lastFilterFound = True
                        ' When no term matches, filterPointerBlock becomes -1 and the function
                        ' still returns False below. Filter types other than 1 and 2 also fall
                        ' through to False.
                        filterPointerBlock = -1
                End Select
                lastFilterFound = False
                Return False
            End If
        End If
    End Function

    Sub checkUnescaped(ByRef theText As String)
        ' &, > and < become entities. A second list that turns "&&amp;", "&&gt;" and "&&lt;" into
        ' "&amp;", "&gt;" and "&lt;" is applied only when "&&" appears.
        ListReplace(theText, "&:&amp;,>:&gt;,<:&lt;", CompareMethod.Binary)
        If InStr(theText, "&&", CompareMethod.Binary) > 0 Then ListReplace(theText, "&&amp;:&amp;,&&gt;:&gt;,&&lt;:&lt;", CompareMethod.Binary)
    End Sub

    Function isSelectedPtr(lnPtr As Long) As Integer
        Dim pos As Integer
        ' A pointer is matched as a pair of characters: the low character is lnPtr Mod 65501 + 33
        ' and the high character is lnPtr \ 65501 + 33. For example, 100000 gives 34532 and 34.
        ' Both codes stay between 33 and 65533.
        Dim chCode As Integer = CInt(lnPtr Mod 65501 + 33)
        pos = singleBlockPtr.IndexOf(ChrW(chCode))
        ' Each occurrence of the low character beyond index 2 is accepted only if it follows the
        ' high character and a ChrW(4) marker in strBuildFilter. The match index is returned, or 0
        ' when nothing matches.
        Do While pos > 2
            chCode = CInt(lnPtr \ 65501 + 33)
            If strBuildFilter(pos - 1) = ChrW(chCode) AndAlso strBuildFilter(pos - 2) = ChrW(4) Then Return pos
            chCode = CInt(lnPtr Mod 65501 + 33)
            pos = singleBlockPtr.IndexOf(ChrW(chCode), pos + 1)
        Loop
        Return 0
    End Function
End Class
