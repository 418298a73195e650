' Classifies the file open on fileChannel by probing its first data block, then sets the form-wide
' parsing and grid-layout state that later reading code relies on. It clears selections and caches
' and rereads the first block. For local files it may switch BOM-less text to UTF-8. It then tests
' markup in a fixed order: an XML declaration with trans-unit/source, tu/tuv/seg or
' term/termEntry/conceptEntry tags, and failing those it samples tab-separated lines to pick a
' plain text type. The chosen code lands in fnPtr(fileChannel, 3), from which setLayout derives
' columns, source/target indexes, tooltip and log flags.
Partial Public Class Solnorix
    Inherits Form

    Sub guessFileType()
        Dim foundIt As Integer
        Dim i As Integer, j As Integer, fld1 As Integer, tmpFilter As Integer
        Dim pp As Integer, cc As Integer
        Dim tmpDataBlock As String = "", tmpSingleBlockPtr As String = ""

        ' function intended to guess the type of segmented file given as a Data Block
        If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Then
            ' Returns before any shared state is touched, so delimiters and grid settings from the
            ' previous file stay in place; bStatus -1 and positive values go on.
            Exit Sub
        End If

        ' Line-feed delimiters mean one entry per line; the markup branches below overwrite them.
        startEntryTag = vbLf
        endEntryTag = vbLf
        regExp(0) = ""     ' CallOut Filter regexp
        regExp(2) = ""     ' CallOut Filter regexp
        gridHeaderSize = 0
        fileUTF8Header = False

        ' The filter state is parked and zeroed so the reset and reread below run unfiltered; it
        ' is put back once singleBlock has been restored.
        tmpFilter = FilterIsApplied(fileChannel)
        FilterIsApplied(fileChannel) = 0

        ' Only the tail of the name is searched: for "project.ptxlf" (13 chars) pp is 5, so the
        ' search starts at "ect.ptxlf"; names of 8 chars or fewer are searched whole.
        pp = Len(fileName(fileChannel, 0)) - 8
        If pp < 1 Then pp = 1
        If InStr(pp, fileName(fileChannel, 0), ".ptxlf", CompareMethod.Text) > 0 Then
            fnPtr(fileChannel, 3) = 5
        End If

        ' FilterIsApplied was just zeroed, so in effect dataBlock is kept only for the ".ptxlf"
        ' preset and cleared otherwise.
        If FilterIsApplied(fileChannel) < 1 And fnPtr(fileChannel, 3) <> 5 Then dataBlock = ""

        ' Clear cells before any Open operation occurs
        For i = 0 To 3
            propSel(i) = ""
            descSel(i) = ""
        Next i
        For i = 0 To 20
            nCol(fileChannel, i) = ""
        Next
        For i = 0 To 5
            dataBlockCache(i) = ""
        Next i
        ' The first block is read, and the resulting singleBlock and singleBlockPtr are saved and
        ' written back around resetsingleBlock, so that reset does not discard them.
        readBinaryText(0, False)
        tmpDataBlock = singleBlock
        tmpSingleBlockPtr = singleBlockPtr

        resetsingleBlock()

        singleBlock = tmpDataBlock
        singleBlockPtr = tmpSingleBlockPtr
        FilterIsApplied(fileChannel) = tmpFilter

        ' Remote sources keep type 6 or 7 only and return early, skipping language setup.
        ' Type 7 gets 6 columns and ToolTips, anything else 11.
        If InStr(fileName(fileChannel, 0), "://") > 0 Then

            ' Type 5 from the ".ptxlf" preset, like any value outside 6..7, is forced to 6 just
            ' below.
            fileBlockSize = 10001     ' reading filename as "fileName"
            fnPtr(fileChannel, 5) = 0   ' avoid logging
            If fnPtr(fileChannel, 3) < 6 Or fnPtr(fileChannel, 3) > 7 Then fnPtr(fileChannel, 3) = 6
            If fnPtr(fileChannel, 3) = 7 Then
                ' Type 7 reads source and target from columns 0 and 1; type 6 uses 4 and 6.
                fnPtr(fileChannel, 6) = 1 : tuSourceIdx = 0 : tuTargetIdx = 1
            Else
                fnPtr(fileChannel, 6) = 0 : tuSourceIdx = 4 : tuTargetIdx = 6
            End If
            If fnPtr(fileChannel, 6) = 1 Then
                dgvColumnCount(fileChannel) = 6
            Else
                dgvColumnCount(fileChannel) = 11
            End If
            startEntryTag = vbLf : endEntryTag = vbLf
            ' Leaves before setLayout, so the two-letter language fields and the log flag are not
            ' recomputed for remote names.
            Exit Sub

        Else
            ' Probe if it's just a non-BOM UTF-8 file
            fnPtr(fileChannel, 6) = 0
            ' The log flag is cleared here and decided again in setLayout from the final type.
            fnPtr(fileChannel, 5) = 0
            fileBlockSize = 180000  ' reading 180 kBytes per "block"

            ' Discards the ".ptxlf" preset for local files; a type must now be rediscovered from
            ' content, and 0 routes to the plain-text guess below.
            fnPtr(fileChannel, 3) = 0
            ' Only a no-BOM file with bUnicode 1 is probed; when isFileUTF8 reports utf8 in
            ' fileDetails(1), bUnicode becomes 3 and the block is reread with that decoding.
            If flObject(fileChannel).bUnicode = 1 And flObject(fileChannel).bBomSize = 0 Then
                isFileUTF8()
                If InStr(1, fileDetails(1), "utf8", CompareMethod.Text) > 0 Then
                    flObject(fileChannel).bUnicode = 3
                    readBinaryText(0, False)
                    fileDetails(1) = "UTF-8 (BOM-less)"
                End If
            End If
        End If

        tmpDataBlock = dataBlock
        ' "ml versio" matches "<?xml version" whatever precedes it; i then moves to the "?>" after
        ' that match, so i > 0 only when both a declaration and its end are present.
        i = InStr(tmpDataBlock, "ml versio", CompareMethod.Binary)
        If i = 0 Then i = InStr(tmpDataBlock, "<xml ", CompareMethod.Binary)
        If i > 0 Then i = InStr(i + 1, tmpDataBlock, "?>", CompareMethod.Binary)
        If i > 0 Then
            fnPtr(fileChannel, 3) = 3
            startEntryTag = "<tu" : endEntryTag = "</tu>"
            startOfSeg = "<seg"
            dgvColumnCount(fileChannel) = 11
            ' When tuv, tu and seg closings all appear, i is reset to 1 so the "<source" search
            ' below starts at the top; otherwise it starts at the "?>" position.
            If InStr(dataBlock, "</tuv>") > 0 Then
                If InStr(dataBlock, "</tu>") > 0 And InStr(dataBlock, "</seg>") > 0 Then
                    i = 1
                End If
            End If
            ' Adding the two positions is non-zero when either tag exists; conceptEntry wins
            ' whenever it is present.
            If InStr(dataBlock, "</conceptEntry>") + InStr(dataBlock, "</termEntry>") > 0 Then
                If InStr(dataBlock, "</term>") > 0 Then
                    i = 1 : fnPtr(fileChannel, 3) = 4
                    startEntryTag = "<conceptEntry"
                    endEntryTag = "</conceptEntry>"
                    If InStr(1, dataBlock, "<termEntry", CompareMethod.Text) > 0 And InStr(1, dataBlock, "<conceptEntry", CompareMethod.Text) = 0 Then
                        startEntryTag = "<termEntry"
                        endEntryTag = "</termEntry>"
                    End If
                    startOfSeg = "<term"
                    dgvColumnCount(fileChannel) = 6
                End If
            End If
            ' trans-unit with a source element takes priority over the tu and term results above,
            ' overwriting type, tags and columns.
            If InStr(dataBlock, "</trans-unit") > 0 And InStr(i, dataBlock, "<source") > 0 Then
                fnPtr(fileChannel, 3) = 5  ' type = XLIFF
                fnPtr(fileChannel, 5) = 1  ' indicates that log file will be used
                startEntryTag = "<trans-unit"
                endEntryTag = "</trans-unit>"
                startOfSeg = "<source"
                dgvColumnCount(fileChannel) = 3  ' Number of columns in the grid panel
                ' A 20,000,000-byte block size lets the reread below take much larger blocks than
                ' the 180,000 used for other local files.
                fileBlockSize = 20000000 ' bytes per file-blocks
                '
                ' In case the language is specified in the file, update variable
                ' read language from the <file> Header
                tmpSingleBlockPtr = grabTag(dataBlock, "<file", 1, 1, CompareMethod.Binary)
                '
                tmpDataBlock = findIniParam(tmpSingleBlockPtr, "source-language=", Chr(34))
                userSourceLang = tmpDataBlock
                tmpDataBlock = findIniParam(tmpSingleBlockPtr, "target-language=", Chr(34))
                userTargetLang = tmpDataBlock
                flObject(fileChannel).bSourceLang = userSourceLang
                flObject(fileChannel).bTargetLang = userTargetLang
                ' A code shorter than two characters, or a target containing "xx", sends the user
                ' to getLanguages; the resulting flObject values are then copied back to the user
                ' variables.
                If flObject(fileChannel).bSourceLang.Length < 2 Or InStr(flObject(fileChannel).bTargetLang, "xx") > 0 Or flObject(fileChannel).bTargetLang.Length < 2 Then
                    Call getLanguages()
                End If
                userSourceLang = flObject(fileChannel).bSourceLang
                userTargetLang = flObject(fileChannel).bTargetLang
                For i = 0 To 5
                    dataBlockCache(i) = ""
                Next
                ' FilterIsApplied holds the restored filter here, so a filtered file keeps its
                ' dataBlock while the cache is emptied before the reread.
                If FilterIsApplied(fileChannel) < 1 Then dataBlock = ""
                readBinaryText(0, 1)
                ' Jumps past the encoding check and the tu, term and plain-text detection,
                ' straight to layout.
                GoTo setLayout
            End If

        End If
        '
        If i > 0 Then
            ' foundIt bounds the header region at the first structural marker found, in the order
            ' listed, or 1000 characters when none appears; only that prefix is checked for an
            ' encoding claim.
            foundIt = InStr(dataBlock, "</tuv>")
            If foundIt = 0 Then foundIt = InStr(dataBlock, "<martif")
            If foundIt = 0 Then foundIt = InStr(dataBlock, "<tbx")
            If foundIt = 0 Then foundIt = InStr(dataBlock, "<termEntry")
            If foundIt = 0 Then foundIt = InStr(dataBlock, "<conceptEntry")
            If foundIt = 0 Then foundIt = InStr(dataBlock, "<body")
            If foundIt = 0 Then foundIt = InStr(dataBlock, "</header")
            If foundIt = 0 Then foundIt = 1000
            tmpDataBlock = Mid(dataBlock, 1, foundIt)
            ListReplace(tmpDataBlock, "':" & Chr(34) & ", =:=,= :=," & Chr(34) & " :" & Chr(34) & ", " & Chr(34) & ":" & Chr(34), CompareMethod.Binary)
            '
            fileUTF8Header = False
            ' j is the position of a case-insensitive datatype="utf-8 or, failing that,
            ' encoding="utf-8 in the header copy.
            j = InStr(1, tmpDataBlock, "datatype=" & Chr(34) & "utf-8", CompareMethod.Text)
            If j = 0 Then j = InStr(1, tmpDataBlock, "encoding=" & Chr(34) & "utf-8", CompareMethod.Text)
            If j > 0 And flObject(fileChannel).bUnicode = 1 Then
                flObject(fileChannel).bUnicode = 3
                fileUTF8Header = True
            End If
            ' After the upgrade above bUnicode is 3, so this test only fires for an even bUnicode,
            ' which the message treats as UTF-16 despite the UTF-8 claim.
            If j > 0 And flObject(fileChannel).bUnicode Mod 2 = 0 Then
                ' Shows up to 200 characters from the claim, cut at the first CR and at the first
                ' quote-space so only the attribute appears.
                tmpSingleBlockPtr = Mid(tmpDataBlock, j, 200)
                truncateStr(tmpSingleBlockPtr, vbCr, CompareMethod.Binary, 0)
                truncateStr(tmpSingleBlockPtr, Chr(34) & " ", CompareMethod.Binary, 0)
                tmpDataBlock = fileName(fileChannel, 0) & vbCrLf & vbCrLf
                tmpDataBlock = tmpDataBlock & "specifies UTF-8 as encoding in its header, however, its encoding is UTF-16. See the header's extract here:"
                tmpDataBlock = tmpDataBlock & vbCrLf & vbCrLf & Space(8) & "(...) " & tmpSingleBlockPtr & " (...)"
                tmpDataBlock = tmpDataBlock & vbCrLf & vbCrLf & "Click 'Yes' to continue treating the file as UTF-16 (recommended), 'No' to abort, quit the application, and fix the problem."
                ' Answering No closes the file and ends the whole process through End.
                If WfMessageBox(tmpDataBlock, MsgBoxStyle.YesNo, "Encoding problem detected") = MsgBoxResult.No Then
                    closeBinaryFile()
                    startEntryTag = ""
                    End
                Else
                    If j > 0 And flObject(fileChannel).bUnicode = 1 Then flObject(fileChannel).bUnicode = 3

                End If
            End If
        End If

        ' A "<tu" tag alone is not enough; a "</tu>" closing must also exist in the block.
        i = instrTag(1, dataBlock, "<tu", CompareMethod.Text, False)
        If i > 0 Then
            i = InStr(dataBlock, "</tu>")
        End If
        If i > 0 Then
            ' Grid header ends 6 characters past "<body"; with no body tag InStr gives 0 and the
            ' size is 6.
            gridHeaderSize = InStr(1, dataBlock, "<body", 1) + 6
            fnPtr(fileChannel, 3) = 3
            startEntryTag = "<tu" : endEntryTag = "</tu>"
            startOfSeg = "<seg"
            dgvColumnCount(fileChannel) = 11 ' Number of columns in the grid panel
            fnPtr(fileChannel, 5) = 1  ' indicates that log file will be used
            ' Stored property selections are tab-separated; "!EMPTY!" anywhere discards them, and
            ' copying stops at the first empty field or after four entries (indexes 0 to 3).
            tmpDataBlock = propSelected(fileChannel)
            If InStr(tmpDataBlock, "!EMPTY!") > 0 Then tmpDataBlock = ""
            If InStr(tmpDataBlock, vbTab) > 0 Then
                zh = Split(tmpDataBlock, vbTab)
                For i = 0 To zh.Length - 1
                    If zh(i).Length < 1 Or i > 3 Then Exit For
                    propSel(i) = zh(i)
                Next i
            End If
            ' Nothing becomes an empty string so the Length tests below cannot fail on a missing
            ' value.
            If flObject(fileChannel).bSourceLang Is Nothing Then
                flObject(fileChannel).bSourceLang = ""
            End If
            If flObject(fileChannel).bTargetLang Is Nothing Then
                flObject(fileChannel).bTargetLang = ""
            End If
            ' A source code starting with "xx", or either code shorter than two characters, counts
            ' as unset and triggers getLanguages.
            If InStr(1, flObject(fileChannel).bSourceLang, "xx", CompareMethod.Text) = 1 Or flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length < 2 Then
                Call getLanguages()
            End If

        Else
            ' Term markup needs "<term", a "</term" closing, and a termEntry or conceptEntry tag;
            ' the last test sums both positions so either suffices.
            i = InStr(dataBlock, "<term")
            If i > 0 Then i = InStr(dataBlock, "</term")
            If i > 0 Then i = InStr(1, dataBlock, "<termEntry", CompareMethod.Text) + InStr(1, dataBlock, "<conceptEntry", CompareMethod.Text)
            If InStr(fileName(fileChannel, 0), "://") > 0 Then i = 0

            If i > 0 Then
                dgvColumnCount(fileChannel) = 5 ' Number of columns in the grid panel
                '
                i = InStr(1, dataBlock, "<martif", CompareMethod.Text)
                ' Header size is taken from the first of martif, tbxHeader or term tags, 6 past
                ' its start.
                If i = 0 Then i = InStr(1, dataBlock, "<tbxHeader", CompareMethod.Text)
                If i = 0 Then i = InStr(1, dataBlock, "<term", CompareMethod.Text)
                If i > 0 Then gridHeaderSize = i + 6
                '
                fnPtr(fileChannel, 3) = 4
                fnPtr(fileChannel, 6) = 1
                startEntryTag = "<conceptEntry"
                endEntryTag = "</conceptEntry>"
                If InStr(1, dataBlock, "<termEntry", CompareMethod.Text) > 0 And InStr(1, dataBlock, "<conceptEntry", CompareMethod.Text) = 0 Then
                    startEntryTag = "<termEntry"
                    endEntryTag = "</termEntry>"
                End If
                startOfSeg = "<term"
                tmpDataBlock = descSelected(fileChannel)
                If InStr(tmpDataBlock, "!EMPTY!") > 0 Then tmpDataBlock = ""
                If InStr(tmpDataBlock, vbTab) > 0 Then
                    zh = Split(tmpDataBlock, vbTab)
                    For i = 0 To zh.Length - 1
                        If zh(i).Length < 1 Or i > 3 Then Exit For
                        descSel(i) = zh(i)
                    Next i
                End If
                '
            ElseIf fnPtr(fileChannel, 3) = 0 Then
                ' determine if file is of <UNKNOWN> type via guess routine...
                startEntryTag = vbLf : endEntryTag = vbLf
                ' treat it as UNKNOWN file type by default
                i = 1
                ' i skips leading white space so the header line found below is the first
                ' non-blank one, with its line feed at least 8 characters on.
                moveCursorOverWhiteSpaces(i, 1)
                gridHeaderSize = InStr(i + 8, dataBlock, vbLf)
                tmpDataBlock = Replace(dataBlock, vbCr, vbLf)
                If tmpDataBlock Is Nothing Then tmpDataBlock = ""
                If tmpDataBlock.Length > 50000 Then
                    ' Large blocks keep only about 25,000 characters from each end: for 120,000
                    ' characters, text up to the first LF after offset 25,000 is joined to text
                    ' from the first LF after offset 95,000.
                    i = InStr(25000, tmpDataBlock, vbLf) + 1
                    j = InStr(tmpDataBlock.Length - 25000, tmpDataBlock, vbLf) + 1
                    tmpDataBlock = Mid(tmpDataBlock, 1, i) & vbCrLf & Mid(tmpDataBlock, j)
                End If
                singleParagraphs(tmpDataBlock, False, False)
                ' Lines split on CR after singleParagraphs; pp starts at 1, so the first element
                ' is never sampled.
                zh = Split(tmpDataBlock & vbCr, vbCr)
                tmpDataBlock = "" : tmpSingleBlockPtr = ""
                i = 0 : j = 0 : fld1 = 0 : cc = 0
                For pp = 1 To zh.Length - 1
                    If zh(pp) Is Nothing Then zh(pp) = ""
                    tmpDataBlock = zh(pp)
                    trimWhiteSpaces(tmpDataBlock, "", 0)
                    If Len(tmpDataBlock) > 2 Then
                        If zh(pp).Length > 6 Then
                            ' j counts sampled lines over 6 characters; shorter lines get a
                            ' trailing tab so they still split into at least two fields.
                            j = j + 1
                            trimWhiteSpaces(zh(pp), "", 0)
                            tuFields = Split(zh(pp), vbTab)
                        Else
                            ' case for tbx UTF16 invalid tabbed files...
                            tuFields = Split(zh(pp) & vbTab, vbTab)
                        End If

                        ' Lines with 2 to 6 fields feed the column tally (fld1 for two fields, cc
                        ' for three to six), except those whose first field contains "20".
                        If tuFields.Length > 1 And tuFields.Length < 7 Then
                            If InStr(tuFields(0), "20") = 0 Then
                                If tuFields.Length > 2 Then
                                    cc = cc + 1
                                Else
                                    fld1 = fld1 + 1
                                End If
                            End If
                        End If

                        If tuFields.Length > 6 Then
                            ' Within the first 24 lines, fields 3 and 5 of 2 to 6 characters
                            ' without "%" are taken as language codes, keeping their first two
                            ' letters.
                            If InStr(tuFields(3), "%") = 0 And (tmpDataBlock.Length < 2 Or tmpSingleBlockPtr.Length < 2) _
                                        And (pp < 25) _
                                        Then
                                If tuFields(3).Length > 1 And tuFields(3).Length < 7 And (tuFields(5).Length > 1 And tuFields(5).Length < 7) Then
                                    tmpDataBlock = Mid(tuFields(3), 1, 2)
                                    tmpSingleBlockPtr = Mid(tuFields(5), 1, 2)
                                End If
                            End If
                            foundIt = 0
                            If tuFields(0).Length > 7 And tuFields(0).Length < 18 Then
                                ' A first field of 8 to 17 characters marks a line as source-like
                                ' when it contains = or ~, x0 or xx, or starts with 19 or 20 while
                                ' not containing the other pair.
                                If tuFields(0) Like "*[=~]*" Or (InStr(tuFields(0), "x0") + InStr(tuFields(0), "xx")) > 0 Then
                                    foundIt = 1
                                ElseIf (InStr(tuFields(0), "19") + InStr(tuFields(0), "20")) = 1 Then
                                    foundIt = 1
                                End If

                            End If
                            ' additional checking for two-column UNKNOWN file types
                            If tuFields(3).Length < 7 And tuFields(5).Length < 7 And tmpDataBlock.Length > 0 Then
                                ' Field 3 or 5 beginning with either captured two-letter code also
                                ' marks the line.
                                If InStr(1, tuFields(3), tmpDataBlock, CompareMethod.Text) = 1 _
                                            Or InStr(1, tuFields(5), tmpDataBlock, CompareMethod.Text) = 1 _
                                            Then
                                    foundIt = 1
                                End If
                                If InStr(1, tuFields(3), tmpSingleBlockPtr, CompareMethod.Text) = 1 _
                                            Or InStr(1, tuFields(5), tmpSingleBlockPtr, CompareMethod.Text) = 1 _
                                            Then
                                    foundIt = 1
                                End If
                            End If
                            '
                            i = i + foundIt
                        End If
                    End If
                    ' After 25 counted lines a file of over 65 lines jumps to its last 40; j is
                    ' bumped to 26 so the jump happens once, and sampling stops past 50 counted
                    ' lines.
                    If j = 25 Then
                        ' optimization for speed = do not check entire file
                        If zh.Length > 65 Then pp = zh.Length - 40
                        j = j + 1
                    End If
                    If j > 50 Then Exit For
                Next pp
                ' Short samples get a lower bar: with j = 6 and i = 2, i reaches j/3 and becomes
                ' 10, which passes the 70% test below.
                If j < 10 And i >= j / 3 Then i = 10 ' case for extremely short files
                If j < 5 And i > 0 Then i = 10 ' case for extremely short files
                fnPtr(fileChannel, 6) = 0
                ' Over 70% source-like lines gives type 1: with j = 50, i must be at least 36.
                If i > j * 0.7 Then
                    ' most of those lines have source data
                    ' this is MLIS, text or glossary or compendium
                    fnPtr(fileChannel, 3) = 1
                    dgvColumnCount(fileChannel) = 11 ' Number of columns in the grid panel
                Else
                    fnPtr(fileChannel, 3) = 2
                    fnPtr(fileChannel, 6) = 1
                    dgvColumnCount(fileChannel) = 6 ' Number of columns in the grid panel
                    ' Only the first two lines are scanned, bounded by the first LF after position
                    ' 10 and the next LF at least 4 characters later.
                    i = InStr(10, dataBlock, vbLf)
                    If i > 0 Then
                        i = InStr(i + 4, dataBlock, vbLf)
                    End If
                    If i > 0 Then
                        tmpDataBlock = Mid(dataBlock, 1, i)
                        ' Each marker is tried after tab plus "%" on the first pass and after tab
                        ' plus "!" on the second; finding one ends the loop with i > 0.
                        tmpSingleBlockPtr = vbTab & "%"
                        For pp = 1 To 2
                            i = InStr(tmpDataBlock, tmpSingleBlockPtr & "L=")
                            If i = 0 Then i = InStr(tmpDataBlock, tmpSingleBlockPtr & "S=")
                            If i = 0 Then i = InStr(1, tmpDataBlock, tmpSingleBlockPtr & "Wordf", 1)
                            If i = 0 Then i = InStr(1, tmpDataBlock, tmpSingleBlockPtr & "WFC", CompareMethod.Text)
                            tmpSingleBlockPtr = vbTab & "!"
                            If i > 0 Then Exit For
                        Next pp
                    End If
                    ' No marker found in the first lines; the type stays 2 with a narrower grid.
                    If i = 0 Then
                        ' does not seem to be mlis
                        fnPtr(fileChannel, 3) = 2
                        dgvColumnCount(fileChannel) = 5 ' Number of columns in the grid panel
                        fnPtr(fileChannel, 6) = 1
                        If fld1 > j * 0.75 And cc < j * 0.4 Then dgvColumnCount(fileChannel) = 2 ' Number of columns in the grid panel 
                    End If
                    ' "xx" marks the languages as unknown, the same placeholder the language
                    ' checks above treat as unset.
                    flObject(fileChannel).bSourceLang = "xx"
                    flObject(fileChannel).bTargetLang = "xx"
                End If

            End If
        End If
        '
setLayout:
        ' The two-letter forms are the first two characters of each stored language code.
        flObject(fileChannel).b2SrcLng = Mid(flObject(fileChannel).bSourceLang, 1, 2)
        flObject(fileChannel).b2TrgLng = Mid(flObject(fileChannel).bTargetLang, 1, 2)
        '
        If fnPtr(fileChannel, 3) = 3 Or fnPtr(fileChannel, 3) = 4 Or fnPtr(fileChannel, 3) = 5 Then
            ' Log use follows the final type, so 3, 4 and 5 always log whatever was set earlier.
            fnPtr(fileChannel, 5) = 1  ' indicates that log file will be used
        Else
            fnPtr(fileChannel, 5) = 0  ' indicates that log file will be skipped
        End If
        '
        If fnPtr(fileChannel, 3) = 1 Then
            ' A "%L=" value (and "!L=" for type 2) goes to fnPtr(fileChannel, 7) only when it is
            ' longer than 7 characters and contains a "0".
            tmpDataBlock = findIniParam(dataBlock, "%L=", vbTab)
            If InStr(tmpDataBlock, "0") > 0 And Len(tmpDataBlock) > 7 Then fnPtr(fileChannel, 7) = safeIntVal(tmpDataBlock)
        End If
        If fnPtr(fileChannel, 3) = 2 Then
            tmpDataBlock = findIniParam(dataBlock, "!L=", vbTab)
            If InStr(tmpDataBlock, "0") > 0 And Len(tmpDataBlock) > 7 Then fnPtr(fileChannel, 7) = safeIntVal(tmpDataBlock)
        End If
        '
        If fnPtr(fileChannel, 3) = 2 Or fnPtr(fileChannel, 3) = 7 Or fnPtr(fileChannel, 3) = 4 Then
            ' Two (or more) columns (tab / <at> separated)
            dgvColumnCount(fileChannel) = 6 ' Number of columns in the grid panel
            ' Types 2, 4 and 7 share a 6-column layout with source and target in columns 0 and 1.
            fnPtr(fileChannel, 6) = 1  ' means "use ToolTips"
            tuSourceIdx = 0 : tuTargetIdx = 1
        Else
            fnPtr(fileChannel, 6) = 0  ' means "No ToolTips needed"
            ' Type 5 uses 3 columns with source and target at 1 and 2.
            If fnPtr(fileChannel, 3) = 5 Then
                ' XLIFF/PTXLF format
                dgvColumnCount(fileChannel) = 3 ' Number of columns in the grid panel
                tuSourceIdx = 1 : tuTargetIdx = 2
            End If
            ' Types 1, 3 and 6 use 12 columns with source and target at 4 and 6.
            If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 3 Then
                tuSourceIdx = 4 : tuTargetIdx = 6
                dgvColumnCount(fileChannel) = 12
            End If

        End If

    End Sub
End Class
