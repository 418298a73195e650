' Runs one whole-file job, chosen by the global theJob code, over the file on the current
' fileChannel. A first Select Case prepares buffers, temp files and headers for that job. A While
' loop then reads the file block by block into dataBlock and walks it one entry at a time, and a
' second Select Case turns each kept entry into output in strBuild1 or into counters and indexes.
' Output goes to channel 9, which may then get a footer and replace the original, keeping a .bak
' copy. Everything runs on shared form state, and fileChannel is switched to 9 and back around
' output calls; every early exit jumps to exitProcess, which clears the busy and display flags.
Option Explicit On

Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports PlusTools.WMDC
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Process various functions on the current file
    ''' </summary>
    Public Sub processFile(ByVal jobDescription As String)

        ' tempInt is scratch: depending on the branch it holds a saved fileChannel, a flag
        ' returned by a converter, or an end-of-line position.
        Dim tempInt As Integer
        ' blocksLoaded counts the blocks read by the main loop; while it is 0, no output offset is
        ' advanced and the single-block exit at the top of the loop is not taken.
        Dim blocksLoaded As Integer

        ' Returns at once only when all four flags are set together; any one of them alone does
        ' not stop the job.
        If vbBusy And blockEvents And isPcom _
            And isDoingEvents Then

            Exit Sub
        End If

        Dim blocksCount As Integer
        Dim j As Integer
        ' targetPointer is the offset in the output file (channel 9) where the next write goes;
        ' after each finished block it moves by the length of what was built or read.
        Dim targetPointer As Long
        Dim conversionId As String = ""
        Dim targetPos As Long
        Dim lineStatus As Integer
        Dim entryEnd As Integer
        Dim entryStart As Integer
        Dim foundPos As Integer
        Dim langMatches As Integer
        Dim highChar As Integer
        ' blockPointer holds the file offset of the next block to read; it is taken from
        ' bNextBlockPointer after each read and compared with the file length to end the loop.
        Dim blockPointer As Long

        Dim valueForBar As Integer
        Dim oprogress As Long
        ' Set only for job 1 without a filter; each block is then counted as a whole instead of
        ' entry by entry.
        Dim filterSingleBlock As Boolean

        Dim totalLinesProcessed As Integer = 0
        lastFilterFound = False

        '   ====================================================================
        '   Don't display grid if it is still visible.
        If TrackBar1.Visible Then
            TrackBar1.Visible = False
            Refresh()
        End If
        '   ====================================================================

        If fileChannel < 6 Then pushFileVariables(5, False)

        processFailedOrCancelled = False
        isEscape = False
        xmlOutsideUnitElements = ""

        ' The spaces around both the list and the value make the match exact: theJob 0 finds " 0
        ' ", while 10 would look for " 10 " and fail. Job 0 with a filter applied does nothing.
        If InStr(" 0 ", " " & theJob & " ") > 0 Then
            If FilterIsApplied(fileChannel) > 0 Then GoTo exitProcess
        End If  ' Do everything, even though a filter is applied.

        If InStr(1, fileName(fileChannel, 0), "clipboard.tmp", CompareMethod.Text) > 0 Then
            ' Only jobs 1 and 11 may run on a clipboard temp file: 11 matches " 11 " and 1 matches
            ' " 1 ", while 12 matches neither.
            If InStr(" 1 11 ", " " & theJob & " ") = 0 Then
                WfMessageBox("Not available on the clipboard", vbOKOnly, "+Tools")
                GoTo exitProcess
            End If
        End If

        Dim filterInactive As Integer

        ' filterInactive serves as a go flag here: it starts at 1, and any rule below that sets it
        ' to 0 ends the job before the file is touched. Later the same variable is reused as a
        ' loop counter.
        filterInactive = 1

        ' When fnPtr column 3 is 5, only jobs 13, 7 and 2 go on; an empty file or a type of 6 or 7
        ' stops every job.
        If fnPtr(fileChannel, 3) = 5 And theJob <> 13 And theJob <> 7 And theJob <> 2 Then filterInactive = 0 'Always do findreplace even if a filter is applied.

        If flObject(fileChannel).bFileLenChars < 1 Then filterInactive = 0

        If fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 7 Then filterInactive = 0

        If filterInactive = 0 Then GoTo exitProcess 'done, we can't use these functions

        ' For a name containing "://", only job 11 is allowed. Job 4 is also allowed when a filter
        ' is set and singleBlock holds more than 10 characters; every other job shows
        ' notPossibleYet and stops.
        If InStr(fileName(fileChannel, 0), "://") > 0 Then
            filterInactive = 0
            If theJob = 4 And typeOfFilter(fileChannel) <> 0 _
                And singleBlock.Length > 10 Then filterInactive = 1

            If theJob <> 11 And filterInactive = 0 Then
                notPossibleYet()
                GoTo exitProcess
            End If
        End If


        ' A bStatus of 0 stops the job; only a non-negative status gets the close and reopen
        ' below.
        If flObject(fileChannel).bStatus = 0 Then GoTo exitProcess

        'Empty the cache
        For filterInactive = 0 To 5
            ' The six cached blocks are cleared both before and after the job setup, so no block
            ' read before the job is reused.
            dataBlockCache(filterInactive) = ""
        Next

        ' Jobs 1, 2 and 12 run over the whole file, so the status text tells whether only filtered
        ' lines or all lines were used.
        If InStr(" 1 2 12 ", " " & theJob & " ") > 0 Then   ' This is to run the entire file through the Analysis, QA or Convert, not for the singleBlock
            If FilterIsApplied(fileChannel) = 1 Then
                jobDescription &= " (filtered lines)"
            Else
                jobDescription &= " (all lines)"
            End If
        End If

        If fileChannel < 6 Then pushFileVariables(5, False)

        If flObject(fileChannel).bStatus >= 0 Then
            'free the file locks
            closeBinaryFile()

            openBinaryFile(False)
        End If

        'Clear data block because we want to preserve it for File/Save
        If fnPtr(fileChannel, 3) <> 5 And theJob <> 4 Then dataBlock = ""
        ' With bBlockPointer at 0, the first block read starts at the top of the file.
        flObject(fileChannel).bBlockPointer = 0  'Don't skip the first line when you run QA on the whole file.

        isLastBlock = False
        needToWrite9 = False
        findReplaceAll = False
        replacementsMade = 0

        ' strBuild0 and strBuild1 are created fresh for each run; strBuild1 collects each block's
        ' output and is emptied after each block when writeBuilder(9) is set.
        strBuild0 = New StringBuilder("")
        strBuild1 = New StringBuilder("")
        readBuilder = False
        writeBuilder(fileChannel) = False
        targetPointer = 0

        ' fnPtr column 9 of the channel is the 1-based cursor into dataBlock; it is set to 1 here
        ' and set again before the loop.
        fnPtr(fileChannel, 9) = 1
        tuLngError = 0
        tuMalFormed = 0
        linesInsingleBlock = 0
        busformReturn = MsgBoxResult.Ok
        processedLineCnt = 0
        statusPrefix = ""
        fileLastTU = 0

        ' Prepares each job: its temp output file, its header, and the flags that the loop and the
        ' final write will see. Job 0, and any job with no Case here, goes straight on to the
        ' loop.
        Select Case theJob
            Case 0
            Case 1
                ' fnPtr column 7 counts the entries handled and is copied into channels 5 and 10
                ' after the loop.
                fnPtr(fileChannel, 7) = 0
                If FilterIsApplied(fileChannel) = 0 Then
                    filterSingleBlock = True
                End If

            Case 2
                ' Clears the 11 by 11 counter grid (indexes 0 to 10 in both dimensions) that
                ' addToAnalysis fills.
                For blocksCount = 0 To 10
                    For j = 0 To 10
                        analysisCounters(blocksCount, j) = 0
                    Next j
                Next blocksCount

            Case 3, 4
                fnPtr(fileChannel, 7) = 0
                fnPtr(fileChannel, 8) = 0
                ' The filtered line pointers are kept only when both singleBlock and
                ' singleBlockPtr have more than 2 characters. Job 3 then drops singleBlockPtr,
                ' while job 4 keeps it because isSelectedPtr decides which lines it deletes.
                If Len(singleBlock) > 2 And Len(singleBlockPtr) > 2 Then
                    strBuildFilter = New StringBuilder(singleBlockPtr)  'Preserve the filtered line numbers
                Else
                    strBuildFilter = New StringBuilder("")
                End If
                resetsingleBlock()

                singleBlock = ""
                If theJob = 3 Then singleBlockPtr = "" 'reorganizeMultipleEntries

                If flObject(fileChannel).bStatus = 0 Then openBinaryFile(True)

                readBinaryText(0, True)
                If Not addHeaderToStringBuilder() Then GoTo exitProcess

                ' Channel 9 takes the source's file type, so the temp output is written in the
                ' same format.
                fnPtr(9, 3) = fnPtr(fileChannel, 3)

                readBuilder = True
                writeBuilder(9) = True  'should write to a temp file for change
                Dim f As String = ""

                ' The temp file extension follows the source: .tbx when columns 5 and 6 are both
                ' set, .tmx when only column 5 is set, and .txt otherwise.
                If fnPtr(fileChannel, 5) <> 0 Then  'TMX
                    If fnPtr(fileChannel, 6) <> 0 Then
                        f = ".tbx"
                    Else
                        f = ".tmx"
                    End If
                Else
                    f = ".txt"
                End If

                'XML since the language info is at the top
                If Not createTMPfile(f, ".tmp") Then
                    GoTo exitProcess
                End If

                ' Clearing the filter lets the loop go past the first block, since the flush step
                ' ends the loop after one block while FilterIsApplied is 1.
                FilterIsApplied(fileChannel) = 0

            Case 5
                If InStr(1, fileName(fileChannel, 0), "clipboard.tmp", CompareMethod.Text) > 0 Then
                    GoTo exitProcess
                End If

                ' Copying needs both a filter and more than 9 characters in singleBlock; because
                ' of the Or, either one missing ends the job.
                If singleBlock.Length < 10 _
                    Or FilterIsApplied(fileChannel) = 0 Then

                    'Apply a filter.
                    WfMessageBox("Apply a filter (menu/filter, or " & ctrlKey & "+L) before copying lines.",
                                  MsgBoxStyle.OkOnly,
                                  "+Tools")
                    GoTo exitProcess
                End If

                'switch datablock to the one with filterint lines in the FTM options
                dataBlock = singleBlock

                If flObject(fileChannel).bFileLenChars < 10 Then GoTo exitProcess
                If fnPtr(fileChannel, 3) = 5 Then GoTo exitProcess
                If fnPtr(fileChannel, 3) = 6 Then GoTo exitProcess
                If fnPtr(fileChannel, 3) = 7 Then GoTo exitProcess
                'Push the global filter into the FTM filter so we don't confuse the user.

                pushFileVariables(9, False)
                typeOfFilter(9) = 0  'Let it be "FilterIsApplied=1, and typeOfFilter(9)=0"
                FilterIsApplied(9) = 0

                ' Write a .clip file.

                If Not createTMPfile(fileName(fileChannel, 4), ".clip") Then
                    GoTo exitProcess
                End If

                ' The .clip output carries the source file's languages.
                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang

                targetPointer = 0

                If Not addHeaderToStringBuilder() Then GoTo exitProcess '.clip

                writeBuilder(9) = True  'should write to a temp file for change
                fnPtr(9, 7) = 0

            Case 6
                'We already have the filter, now modify how it works.
                strBuildFilter = New StringBuilder(StrDup(4, Chr(2))) 'turn it back on.
                singleBlockPtr = "" 'Clear this for the next singleBlock
                '   Follow the rest of the procedure.

            Case 7 'Do nothing, compact the stringbuilder.

                strBuild1 = New StringBuilder("")
                flObject(fileChannel).bBlockPointer = 0
                dgvColumnCount(fileChannel) = 10

            Case 9
                tbxEntryNbr = 0 ' tbxEntryNbr will be incremented by the output string functions
                ' Types 1 and 2 use vbLf as both the entry start and end mark and set channel 9
                ' column 5 to 1. Any other source with column 5 set uses XML entry and segment
                ' tags and sets it to 0.
                If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 2 Then
                    'Convert TMX to TMX.TXT or TBX to TBX.TXT (simple text conversion)

                    If Not createTMPfile(".txt", conversionId) Then
                        GoTo exitProcess ' we create a txt file for simple text conversion and convert to the xml file of the file specs after the conversion is complete
                    End If

                    If fnPtr(fileChannel, 6) <> 0 Then
                        conversionId = ".TBX"
                    Else
                        conversionId = ".TMX"
                    End If
                    startEntryTag = vbLf  'We actually use these for ending the line, beginning the line.
                    endEntryTag = vbLf
                    fnPtr(9, 5) = 1 'reading txt
                ElseIf fnPtr(fileChannel, 5) <> 0 Then
                    'TMX.TXT or TBX.TXT to TMX or TBX (simple text conversion)

                    If Not createTMPfile(conversionId, ".txt") Then
                        GoTo exitProcess ' we read the xml file with its specs, converting lines with language switching and on some later version TU-SEG splittng/merging
                    End If
                    If fnPtr(fileChannel, 6) <> 0 Then
                        '   getting data from a tbx text conversion
                        readBinaryText(0, True)

                        startEntryTag = "<conceptEntry"
                        endEntryTag = "</conceptEntry>"
                        ' A TBX file whose first block has "<termEntry" but no "<conceptEntry"
                        ' uses termEntry tags instead.
                        If InStr(1, dataBlock, "<termEntry", CompareMethod.Text) > 0 _
                            And InStr(1, dataBlock, "<conceptEntry", CompareMethod.Text) = 0 Then

                            startEntryTag = "<termEntry"
                            endEntryTag = "</termEntry>"
                        End If
                        startOfSeg = "<term"
                    Else
                        '   getting data from a tmx text conversion
                        startEntryTag = "<tu"
                        endEntryTag = "</tu>"
                        startOfSeg = "<seg"
                    End If

                    conversionId = ".TXT"
                    fnPtr(9, 5) = 0 'reading xml
                End If

                ' conversionId holds an extension with a leading dot, so Mid from 2 drops the dot:
                ' ".TMX" gives "Converting to TMX".
                jobDescription = "Converting to " & Mid(conversionId, 2).ToUpper

                '   Prepare the output file content.
                readBinaryText(0, True)
                ' conversionId is reused as scratch: it now holds the header from makeFileHeader,
                ' which starts strBuild1, followed by a CRLF.
                conversionId = makeFileHeader()

                writeBuilder(9) = True    'should write to a temp file for change
                fnPtr(9, 7) = 0

                strBuild1 = New StringBuilder(conversionId & vbCrLf)

            Case 11
                ' Channel 9 is opened with fileChannel switched to 9, and the source channel is
                ' restored from tempInt afterwards.
                tempInt = fileChannel

                fileChannel = 9
                openBinaryFile(False)
                'Find the last line, if there is one.

                targetPointer = flObject(9).bFileLenChars - flObject(9).bBomSize / (2 - flObject(9).bUnicode Mod 2)

                ' For XML output, the last 1024 characters are read (from 1 if the file is
                ' shorter), and the insert point moves to just before "</body>". For a
                ' 50,000-character file the read starts at 48,976; "</body>" at 1,000 in that text
                ' gives 49,975, plus the UTF-16/UTF-8 difference of the text read.
                If fnPtr(fileChannel, 5) = 1 Then
                    oprogress = targetPointer - 1024
                    If oprogress < 1 Then
                        oprogress = 1
                    End If
                    readBinaryTextRaw(oprogress, 1024, conversionId)

                    targetPos = InStr(conversionId, "</body>")
                    If targetPos > 0 Then
                        targetPointer = oprogress + targetPos - 1 + diffUTF16toUTF8(conversionId)
                    End If
                End If

                writeBuilder(9) = True
                fileChannel = tempInt
                ' Both channel 9 and the source channel use the builder for this job.
                writeBuilder(fileChannel) = True
                singleBlock = ""
                openBinaryFile(False)

            Case 12
                If Not createTMPfile(conversionId, ".clip") Then
                    GoTo exitProcess
                End If

                writeBuilder(9) = True

            Case 13
                ' On non-FTM files, replacement writes every entry to a temp file; FTM files are
                ' edited inside dataBlock instead, in the job 13 case of the loop.
                If fnPtr(fileChannel, 3) <> 5 Then
                    dataBlock = ""
                    readBinaryText(0, True)

                    If Not addHeaderToStringBuilder() Then GoTo exitProcess '.TMX, .TBX or .TXT
                    '   Add file-type specific handling to EditorTabChanged() and DisplayAll()
                    fnPtr(fileChannel, 7) = 0 'Active Fields
                    fnPtr(fileChannel, 8) = 0 'Active bytes

                    readBuilder = True
                    writeBuilder(9) = True    'should write to a temp file for change
                    If fnPtr(fileChannel, 5) <> 0 Then
                        If fnPtr(fileChannel, 6) <> 0 Then
                            conversionId = ".tbx"
                        Else
                            conversionId = ".tmx"
                        End If
                    Else
                        conversionId = ".txt"
                    End If
                    If Not createTMPfile(conversionId, ".tmp") Then
                        GoTo exitProcess
                    End If
                End If

                ' setupRegex runs with vbBusy set; if vbBusy is clear afterwards, the job stops.
                If replaceRegex(fileChannel) Then
                    vbBusy = True
                    setupRegex()
                    If Not vbBusy Then GoTo exitProcess
                End If

            Case 14
                strBuild1 = New StringBuilder("")
                ' Job 14 resumes at the offset saved in redStart when its previous run stopped on
                ' a full buffer.
                flObject(fileChannel).bBlockPointer = redStart(fileChannel)

        End Select

        'Empty the cache
        For filterInactive = 0 To 5
            dataBlockCache(filterInactive) = ""
        Next

        '   --------------------------------------------------------------------
        vbBusy = True

        ' Jobs 6 and 7 on files over 200,000,000 characters ask before going on. The estimate is
        ' one minute per 90,000,000 characters, rounded down with a minimum of 1: 250,000,000
        ' gives "2 minutes". Cancel or No ends the job.
        If flObject(fileChannel).bFileLenChars > 200000000 And InStr(" 6 7 ", " " & theJob & " ") > 0 _
        And flObject(fileChannel).bStatus = 0 Then

            conversionId = "This process requires inspecting every line." & vbCrLf & vbCrLf
            oprogress = flObject(fileChannel).bFileLenChars \ 90000000
            If oprogress < 1 Then oprogress = 1
            conversionId &= "Estimated time: " & oprogress & " minute"
            If oprogress > 1 Then conversionId &= "s"
            conversionId &= " on a slow computer: 1-Ghz processor/mechanical hard disk." _
                & "~~Proceed?"

            busformReturn = MsgBoxResult.Ok
            showHelp(5, "Large file > 20 Megabytes.", conversionId, MsgBoxStyle.OkOnly, "")
            If busformReturn = MsgBoxResult.Cancel _
                Or busformReturn = MsgBoxResult.No Then GoTo exitProcess
            busformReturn = MsgBoxResult.Ok
        End If
        '   --------------------------------------------------------------------

        utf8Delta = 0 'We have to count for this when finding the real change pointer
        If flObject(fileChannel).bUnicode = 3 Then
            If utf8Delta = -16 Then
                If flObject(fileChannel).bBlockPointer < 10 Then
                    tempInt = 12 'skip the first line
                Else
                    tempInt = 1
                End If
                fnPtr(fileChannel, 9) = posStartTag(dataBlock, tempInt)
                If fnPtr(fileChannel, 9) > 1 Then
                    If fnPtr(fileChannel, 3) = 5 Then  ' FTM is not yet ready for unicode problem deletion
                    Else
                        utf8Delta = diffUTF16toUTF8(Mid(dataBlock, 1, fnPtr(fileChannel, 9) - 1))
                    End If
                End If
            End If
        End If

        ' The loop starts with the cursor at the first character of the block.
        fnPtr(fileChannel, 9) = 1

        '   Don't write this progress line value for every transaction unit - the user notices that something is wrong with the progress meter.
        Dim oprogressLine As String = ""

        ' entryEnd doubles as loop state: a value below 1 makes the next pass load a new block,
        ' and after setStartEndOfEntry it is the end of the current entry.
        entryEnd = 0
        isLastBlock = False
        iBars = 1
        blockPointer = flObject(fileChannel).bBlockPointer

        ' Timer1 is stopped for the job; nothing in this method starts it again.
        Timer1.Stop()

        ' Runs while the cursor is positive and isQuit is not set. Most runs end instead through
        ' Exit While: at the end of the file, on a full buffer, on a cancel, or after a filtered
        ' single block.
        While fnPtr(fileChannel, 9) > 0 And Not isQuit

            ' fnPtr(fileChannel, 9) points to the START of the transaction unit
            totalLinesProcessed += 1
            If Not progressBarShown OrElse InStr(timeStpProgress, DateTime.Now.ToString("mmss")) > 0 Then
                GoTo skipMeterByTime
            End If

            oprogress = flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9)

            If flObject(fileChannel).bFileLenChars > 0 Then
                ' The percentage is the absolute position over the file length: a block at 40,000
                ' plus cursor 10,000 in a 200,000-character file gives 25. It is capped at 100 and
                ' is -1 when the length is 0.
                valueForBar = CInt((oprogress / flObject(fileChannel).bFileLenChars) * 100)
            Else
                valueForBar = -1
            End If

            If valueForBar > 100 Then valueForBar = 100
            '   -----------------------------------------
            If theJob = 1 Or theJob = 6 Then
                oprogressLine = "Pointer: " &
                    Format(flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9), "###,##0") & "      " & Str(valueForBar) & "%"

                refreshProgressBar(valueForBar, oprogressLine)
            Else
                oprogressLine = "Line: " & Format(totalLinesProcessed, "###,##0") & "      " & Str(valueForBar) & "%"

                refreshProgressBar(valueForBar, oprogressLine)
            End If  ' Pointer changed.

            If processFailedOrCancelled Then Exit While
skipMeterByTime:

            If entryEnd < 1 Then
                '   ============================== Start a Transaction Unit from the input file(s) ========
                '   load the new transaction unit
                If needToWrite9 Then
                    tempInt = fileChannel
                    fileChannel = 9
                    writeBinaryText(targetPointer, dataBlock, True)
                    fileChannel = tempInt
                    needToWrite9 = False
                Else
                    ' With no pending write, targetPointer still moves by the length of the
                    ' builder or of the block, but only after at least one block has been loaded.
                    If writeBuilder(fileChannel) Then
                        If blocksLoaded > 0 Then
                            targetPointer = targetPointer + strBuild1.Length
                        End If
                    Else
                        If blocksLoaded > 0 Then
                            targetPointer = targetPointer + dataBlock.Length
                        End If
                    End If
                End If

                If blocksLoaded > 0 Then ' Only update the file position if we are done with some change in the display
                    ' Filtered runs and FTM files work only on the one block already loaded, so
                    ' the loop ends after it.
                    If FilterIsApplied(fileChannel) = 1 Or fnPtr(fileChannel, 3) = 5 Then
                        '   Singleblock only was written
                        Exit While
                    End If
                    strBuild0.Length = 0 ' Reset faster (don't create a new object
                    If writeBuilder(9) Then strBuild1.Length = 0  'Clear the output
                End If

                '   last line of processing a filtered file?
                '   the first condition works for filtered output files, which start at no filtered pointer
                '   the second condition checks for the end of a full file. 
                If typeOfFilter(fileChannel) = 3 AndAlso (redStart(fileChannel) > 10 And flObject(fileChannel).bBlockPointer >= redStart(fileChannel)) _
                    OrElse entryEnd < 1 AndAlso blockPointer > flObject(fileChannel).bFileLenChars - 10 Then
                    Exit While
                End If

                'get a new segment
                fnPtr(fileChannel, 9) = 1 'first position in the block
                needToWrite9 = False
                ' The block offset is set before the read; readBinaryText fills dataBlock, and
                ' bNextBlockPointer then becomes the start of the following block.
                flObject(fileChannel).bBlockPointer = blockPointer

                ' FTM files are not read here; their data stays in dataBlock as set earlier.
                If fnPtr(fileChannel, 3) <> 5 Then
                    dataBlock = ""
                    oprogress = flObject(fileChannel).bBlockPointer
                    readBinaryText(oprogress, True)
                End If

                blockPointer = flObject(fileChannel).bNextBlockPointer
                '   ==== a new block of lines is in .dataBlock with the target line being the first line ====

                filterFoundPointer = 1 'start at the first line in the block
                utf8Delta = 0 'We have to count for this when finding the real change pointer
                fnPtr(fileChannel, 9) = 1
                ' entryEnd of 1 marks a loaded block, so the loop walks its entries until entryEnd
                ' drops back to 0.
                entryEnd = 1
                blocksLoaded += 1
            End If

            If fnPtr(fileChannel, 9) < 1 Then Exit While

            ' For job 1 without a filter, the whole block is handled at once. quickCountLines
            ' counts it, and the line counter rises by an estimate of one line per 64 characters
            ' when column 6 is set, or per 256 otherwise (25,600 characters count as 100).
            ' entryEnd 0 then loads the next block.
            If filterSingleBlock Then
                If theJob = 1 Then
                    quickCountLines()
                End If
                If fnPtr(fileChannel, 6) <> 0 Then
                    totalLinesProcessed += CInt(dataBlock.Length / 64)
                Else
                    totalLinesProcessed += CInt(dataBlock.Length / 256)
                End If
                fnPtr(fileChannel, 9) = 1
                entryEnd = 0
            End If

            lineStatus = 0
            processThisLine = True
            If Not filterSingleBlock And entryEnd > -1 Then
                ' setStartEndOfEntry puts the entry at the cursor into thisEntry and moves
                ' entryEnd to its end. entryStart keeps the previous end, so for types 3 and 4 any
                ' gap of more than 2 characters between the last unit and the cursor is passed to
                ' getXmlElements.
                entryStart = entryEnd
                setStartEndOfEntry(entryEnd, thisEntry)
                xmlOutsideUnitElements = ""
                If (fnPtr(fileChannel, 3) = 3 Or fnPtr(fileChannel, 3) = 4) AndAlso (fnPtr(fileChannel, 9) - entryStart > 2 And entryStart > 0) Then
                    xmlOutsideUnitElements = getXmlElements(Mid(dataBlock, entryStart + 1, fnPtr(fileChannel, 9) - entryStart - 1))
                End If

                ' An entry is handled only when the cursor is positive and the entry ends after
                ' it.
                If fnPtr(fileChannel, 9) > 0 And entryEnd > fnPtr(fileChannel, 9) Then
                    ' And binds before Or, so this means job 12 with exportRemoveTags, or job 3
                    ' with reorganizeRemoveTags, and in either case only text files whose entry
                    ' contains "&".
                    If (theJob = 12 And exportRemoveTags Or theJob = 3 And reorganizeRemoveTags) _
                        AndAlso (fnPtr(fileChannel, 5) = 0 And InStr(thisEntry, "&") > 0) Then
                        DeleteTagsFromString(thisEntry, "tf")
                    End If
                    ' Only statuses 1 and 3 reach the job cases below; jobs 3 and 4 treat status 2
                    ' as 1.
                    lineStatus = lineStatusAndSplit(thisEntry, True)
                    If (theJob = 3 Or theJob = 4) AndAlso lineStatus = 2 Then
                        lineStatus = 1
                    End If
                    ' Anything from the first Chr(3) on is dropped; job 6 writes that same
                    ' character after an entry, before its pointer characters.
                    foundPos = InStr(thisEntry, Chr(3))
                    If foundPos > 0 Then
                        thisEntry = Mid(thisEntry, 1, foundPos - 1)
                    End If
                    ' The FTM replace case compares the edited entry with this copy and changes
                    ' dataBlock only if the two differ.
                    If theJob = 13 AndAlso fnPtr(fileChannel, 3) = 5 Then
                        thisEntryBeforeEdit = thisEntry
                    End If
                    If theJob = 13 And lineStatus > 0 And Not findReplaceAll Then
                        ' When doReplacement reports a match, a Cancel result stops the whole job.
                        ' Otherwise the match is shown for confirmation: No skips only this line,
                        ' and Cancel stops the job.
                        If doReplacement(True, foundFindText, foundReplacedText) Then
                            If busformReturn = MsgBoxResult.Cancel Then
                                processThisLine = False
                                processFailedOrCancelled = True
                            End If
                            If Not processFailedOrCancelled Then
                                ' foundPos becomes the line feed before the entry, searched
                                ' backwards from 4 characters before the cursor, or 0 when the
                                ' cursor is within 4 of the block start. showFoundCell uses it
                                ' only while singleBlockPtr is shorter than 10.
                                foundPos = fnPtr(fileChannel, 9)
                                If foundPos > 4 Then
                                    foundPos = InStrRev(dataBlock, vbLf, foundPos - 4)
                                Else
                                    foundPos = 0
                                End If
                                tempInt = 1
                                ' With a selection in singleBlockPtr, lines that are not selected
                                ' get no confirmation.
                                If Len(singleBlockPtr) > 2 AndAlso isSelectedPtr(thisLinePtr) = 0 Then
                                    tempInt = 0
                                End If
                                If tempInt = 1 Then
                                    ' Channel 10 holds a copy of the file variables during the
                                    ' dialog and restores them right after; vbBusy is set again
                                    ' after the dialog.
                                    pushFileVariables(10, True)
                                    If Len(singleBlockPtr) < 10 Then
                                        showFoundCell(foundPos)
                                    End If
                                    showFilterTest("confirm")
                                    popFileVariables(10, True)
                                    vbBusy = True
                                    If busformReturn = MsgBoxResult.No Then
                                        processThisLine = False
                                    End If
                                    If busformReturn = MsgBoxResult.Cancel Then
                                        vbBusy = False
                                        processFailedOrCancelled = True
                                    End If
                                End If
                            Else
                                processThisLine = False
                            End If
                        End If
                        ' A cleared vbBusy ends the loop.
                        If Not vbBusy Then Exit While
                    End If
                End If
            End If

            If (lineStatus = 1 Or lineStatus = 3) And processThisLine Then
                Select Case theJob
                    Case 2
                        ' The analysis counts only the source field.
                        addToAnalysis(tuFields(tuSourceIdx))

                    Case 3
                        ' For XML files with unescape checking or tag removal, source and target
                        ' each go through the XML-to-text, unescape and tag-restore steps and are
                        ' put back into the unit. thisEntry ends as the result of the last
                        ' insertFieldIntoTU call.
                        If fnPtr(fileChannel, 5) <> 0 And (askFixUnescaped Or reorganizeRemoveTags) Then
                            ' The cleaned fields go back, escaped, into the unit's own markup; tags
                            ' that stay are set aside meanwhile.
                            For Each idx As Integer In {tuSourceIdx, tuTargetIdx}
                                If Not reorganizeRemoveTags Then escapeTagsInString(tuFields(idx))
                                convertXml2Text(tuFields(idx), True)
                                checkUnescaped(tuFields(idx))
                                restoreTagsInString(tuFields(idx))
                                thisEntry = insertFieldIntoTU(idx)
                            Next
                        ElseIf reorganizeRemoveTags Then
                            DeleteTagsFromString(tuFields(4), "tf")
                            DeleteTagsFromString(tuFields(6), "tf")
                            thisEntry = Join(tuFields, vbTab)
                        End If
                        ' Reversing a text file swaps fields 0 and 1 for type 2; for the other
                        ' types it swaps text fields 4 and 6 and their language fields 3 and 5.
                        ' ReDim Preserve makes indexes up to 6 exist, so a 4-field line gains
                        ' empty fields 4 to 6.
                        If reorganizeReverseFile And fnPtr(fileChannel, 5) = 0 Then
                            If tuFields.Length < 6 Then
                                ReDim Preserve tuFields(6)
                            End If
                            If fnPtr(fileChannel, 3) = 2 Then
                                conversionId = tuFields(0)
                                tuFields(0) = tuFields(1)
                                tuFields(1) = conversionId
                            Else
                                conversionId = tuFields(4)
                                tuFields(4) = tuFields(6)
                                tuFields(6) = conversionId
                                conversionId = tuFields(3)
                                tuFields(3) = tuFields(5)
                                tuFields(5) = conversionId
                            End If
                            thisEntry = Join(tuFields, vbTab)
                        End If
                        ' The trim also drops the empty slots that Join gives after the line's own fields.
                        trimTU(thisEntry)
                        ' Each text field is anonymized on a copy; only when the copy differs is
                        ' the original text replaced inside thisEntry.
                        If anonymizeFile Then
                            conversionId = tuFields(4)
                            anonymize(conversionId)
                            If StrComp(tuFields(4), conversionId) <> 0 Then
                                thisEntry = Replace(thisEntry, tuFields(4), conversionId)
                            End If
                            conversionId = tuFields(6)
                            anonymize(conversionId)
                            If StrComp(tuFields(6), conversionId) <> 0 Then
                                thisEntry = Replace(thisEntry, tuFields(6), conversionId)
                            End If
                        End If
                        ' After the anonymizing, which looks for the fields as they were split.
                        If fnPtr(fileChannel, 5) = 0 Then StripMultipleSpaces(thisEntry)
                        ' An end of line is added only when neither a LF nor a CR lies in the last
                        ' 5 characters. A 20-character entry ending in CRLF has its LF at 20,
                        ' which is not below 16, so nothing is added.
                        foundPos = InStrRev(thisEntry, vbLf)
                        If foundPos = 0 Or foundPos < Len(thisEntry) - 4 Then
                            foundPos = InStrRev(thisEntry, vbCr)
                        End If
                        If foundPos = 0 Or foundPos < Len(thisEntry) - 4 Then
                            thisEntry &= fileEOL(fileChannel)
                        End If
                        If Len(xmlOutsideUnitElements) > 0 Then
                            thisEntry = xmlOutsideUnitElements & thisEntry
                        End If
                        strBuild1.Append(thisEntry)
                        fnPtr(fileChannel, 7) += 1
                        ' needToWrite9 makes the top of the loop, or the code after it, write to
                        ' channel 9.
                        needToWrite9 = True

                    Case 4
                        ' Lines selected in singleBlockPtr are counted as deleted and, when
                        ' bStatus is negative, passed to deleteWFSEntry. Every other line is
                        ' copied, with a CRLF added unless a CR lies in its last 5 characters.
                        If isSelectedPtr(thisLinePtr) > 0 Then
                            processedLineCnt += 1
                            If flObject(fileChannel).bStatus < 0 Then
                                deleteWFSEntry(thisEntry)
                            End If
                        Else
                            tempInt = InStrRev(thisEntry, vbCr)
                            If tempInt = 0 Or tempInt < Len(thisEntry) - 4 Then
                                thisEntry &= vbCrLf
                            End If
                            If xmlOutsideUnitElements.Length > 0 Then
                                thisEntry = xmlOutsideUnitElements & thisEntry
                            End If
                            strBuild1.Append(thisEntry)
                            needToWrite9 = True
                            fnPtr(fileChannel, 7) += 1
                        End If

                    Case 5
                        strBuild1.Append(thisEntry & vbCrLf)
                        needToWrite9 = True
                        processedLineCnt += 1

                    Case 6
                        ' Only status-3 lines enter the filter index. The line pointer is split
                        ' into two characters, the quotient and the remainder by 65501, each plus
                        ' 33: 70,000 gives 34 and 4,532. The same pair goes into strBuildFilter
                        ' after a Chr(4).
                        If lineStatus = 3 Then
                            thisEntry = thisEntry.Trim(allWhite)
                            ' Filter type 2 puts the digit 9 - concOccurs before the entry; type 3
                            ' puts strBuild3's text before it and ends with Chr(7) instead of
                            ' CRLF.
                            If typeOfFilter(fileChannel) = 2 Then
                                thisEntry = CStr(9 - concOccurs) & thisEntry
                            End If
                            highChar = CInt(thisLinePtr \ 65501 + 33)
                            tempInt = CInt(thisLinePtr Mod 65501 + 33)
                            If typeOfFilter(fileChannel) = 3 Then
                                strBuild1.Append(strBuild3.ToString() & thisEntry & Chr(3) & Chr(4) & ChrW(highChar) & ChrW(tempInt) & Chr(7))
                            Else
                                strBuild1.Append(thisEntry & Chr(3) & Chr(4) & ChrW(highChar) & ChrW(tempInt) & vbCrLf)
                            End If
                            strBuildFilter.Append(Chr(4) & ChrW(highChar) & ChrW(tempInt))
                            fnPtr(fileChannel, 7) += 1
                            linesInsingleBlock += 1
                            needToWrite9 = False
                            ' The index stops after 100,000 lines.
                            If linesInsingleBlock > 100000 Then Exit While
                        End If

                    Case 7
                        If myRegexQAD.Match(tuFields(4)).Success Then
                            SimpleQuotesDashesApostrophes(tuFields(4))
                        End If
                        ' The signature position is absolute in the file: block offset plus
                        ' utf8Delta plus cursor minus 1, so block 5,000 with cursor 12 gives
                        ' 5,011.
                        SegmentSignatureTM(tuFields(4).ToLower(), flObject(fileChannel).bBlockPointer + utf8Delta + fnPtr(fileChannel, 9) - 1)
                        ' Each signature from strBuild3 goes into strBuild1 after a Chr(2).
                        strBuild1.Append(Chr(2) & strBuild3.ToString())

                    Case 9
                        ' tempInt is passed to the converter, and the line is counted when it
                        ' comes back above 0. Column 3 picks the converter.
                        tempInt = 0
                        Select Case fnPtr(fileChannel, 3)
                            Case 1
                                strBuild1.Append(makeTMXtuFromWFC(thisEntry, True, tempInt))
                            Case 2
                                strBuild1.Append(makeTBXentry(thisEntry, True, tempInt))
                            Case 3
                                strBuild1.Append(splitTMXGetColsAndWfcTxt(thisEntry, tempInt))
                            Case 4
                                strBuild1.Append(splitTBXGetColsAndWfcTxt(thisEntry, tempInt))
                        End Select
                        If tempInt > 0 Then
                            processedLineCnt += 1
                        End If
                        needToWrite9 = True

                    Case 11
                        thisEntry = thisEntry.Trim(allWhite)
                        tempInt = 1
                        ' Converts only when the source and output types pair up (1 with 3, 2 with
                        ' 4, 3 with 1, 4 with 2); otherwise the entry stays as it is, with tempInt
                        ' at 1.
                        Select Case fnPtr(fileChannel, 3)
                            Case 1
                                If fnPtr(9, 3) = 3 Then
                                    thisEntry = makeTMXtuFromWFC(thisEntry, True, tempInt)
                                End If
                            Case 2
                                If fnPtr(9, 3) = 4 Then
                                    thisEntry = makeTBXentry(thisEntry, True, tempInt)
                                End If
                            Case 3
                                If fnPtr(9, 3) = 1 Then
                                    thisEntry = splitTMXGetColsAndWfcTxt(thisEntry, tempInt)
                                End If
                            Case 4
                                If fnPtr(9, 3) = 2 Then
                                    thisEntry = splitTBXGetColsAndWfcTxt(thisEntry, tempInt)
                                End If
                        End Select
                        ' When column 6 is clear, fields 3 and 5 are matched to channel 9's source
                        ' and target languages by their first languageTolerance characters; with
                        ' 2, "en-US" matches "en-GB". If only the crossed pair matches, the fields
                        ' are swapped.
                        If fnPtr(fileChannel, 6) = 0 Then
                            langMatches = 0
                            If InStr(1, flObject(9).bSourceLang, Mid(tuFields(3), 1, languageTolerance), CompareMethod.Text) = 1 Then
                                langMatches = 1
                            End If
                            If InStr(1, flObject(9).bTargetLang, Mid(tuFields(5), 1, languageTolerance), CompareMethod.Text) = 1 Then
                                langMatches += 1
                            End If
                            If langMatches <> 2 Then
                                langMatches = 0
                                If InStr(1, flObject(9).bSourceLang, Mid(tuFields(5), 1, languageTolerance), CompareMethod.Text) = 1 Then
                                    langMatches = 1
                                End If
                                If InStr(1, flObject(9).bTargetLang, Mid(tuFields(3), 1, languageTolerance), CompareMethod.Text) = 1 Then
                                    langMatches += 1
                                End If
                                If langMatches = 2 Then
                                    conversionId = tuFields(3)
                                    tuFields(3) = tuFields(5)
                                    tuFields(5) = conversionId
                                    conversionId = tuFields(4)
                                    tuFields(4) = tuFields(6)
                                    tuFields(6) = conversionId
                                    ' A tab line (TXT output) is written turned round too.
                                    Dim cols() As String = Split(thisEntry.Trim(allWhite), vbTab)
                                    If fnPtr(9, 3) = 1 And cols.Length > 6 Then
                                        ' Columns 0 to 2 stay, then come 5 and 6, then 3 and 4,
                                        ' then the rest from 7, so a,b,c,d,e,f,g,h becomes
                                        ' a,b,c,f,g,d,e,h.
                                        thisEntry = Join(cols.Take(3).Concat({cols(5), cols(6), cols(3), cols(4)}).Concat(cols.Skip(7)).ToArray(), vbTab)
                                    End If
                                End If
                            End If
                        Else
                            ' Entries with column 6 set skip the language check.
                            langMatches = 2
                        End If
                        ' The first entry written gets an end of line in front, since the output
                        ' starts at the end of the existing file found in the setup. Its line ends
                        ' are set to channel 9's style, with fileChannel switched to 9.
                        If tempInt > 0 And langMatches = 2 Then
                            If processedLineCnt = 0 Then
                                thisEntry = fileEOL(fileChannel) & thisEntry
                            End If
                            tempInt = fileChannel
                            fileChannel = 9
                            updateEOLsInEntry(thisEntry, tempInt, fileChannel)
                            strBuild1.Append(thisEntry & fileEOL(fileChannel))
                            fileChannel = tempInt
                            needToWrite9 = True
                            processedLineCnt += 1
                        End If

                    Case 12
                        ' Tag removal uses XML-to-text for XML files and tag deletion for text
                        ' files.
                        If exportRemoveTags Then
                            If fnPtr(fileChannel, 5) > 0 Then
                                convertXml2Text(tuFields(tuSourceIdx), True)
                                convertXml2Text(tuFields(tuTargetIdx), True)
                            Else
                                DeleteTagsFromString(tuFields(tuSourceIdx), "tf")
                                DeleteTagsFromString(tuFields(tuTargetIdx), "tf")
                            End If
                        End If
                        ' Writes the source only, the target only, or both joined by a comma (each
                        ' CSV-converted) or by a tab. With neither chosen, the whole trimmed entry
                        ' is written.
                        If exportSource And Not exportTarget Then
                            thisEntry = tuFields(tuSourceIdx)
                        End If
                        If Not exportSource And exportTarget Then
                            thisEntry = tuFields(tuTargetIdx)
                        End If
                        If exportSource And exportTarget Then
                            If exportCSV Then
                                csvConvert(tuFields(tuSourceIdx))
                                csvConvert(tuFields(tuTargetIdx))
                                thisEntry = tuFields(tuSourceIdx) & "," & tuFields(tuTargetIdx)
                            Else
                                thisEntry = tuFields(tuSourceIdx) & vbTab & tuFields(tuTargetIdx)
                            End If
                        End If
                        If Not exportSource And Not exportTarget Then trimTU(thisEntry)
                        strBuild1.Append(thisEntry & vbCrLf)
                        needToWrite9 = True
                        processedLineCnt += 1

                    Case 13
                        If Not vbBusy Then
                            processFailedOrCancelled = True
                            Exit While
                        End If
                        ' Without a selection (singleBlockPtr under 4 characters), status-1 lines
                        ' are replaced; with one, status-3 lines are. FTM files always go to
                        ' doReplacement.
                        If Len(singleBlockPtr) < 4 And lineStatus = 1 Then
                            tempInt = 1
                        Else
                            tempInt = 0
                        End If
                        If Len(singleBlockPtr) > 3 And lineStatus = 3 Then
                            tempInt = 1
                        End If
                        If tempInt = 1 Or fnPtr(fileChannel, 3) = 5 Then
                            doReplacement(False, "", "")
                            If InStr(thisEntry, Chr(5)) > 0 Then
                                restoreTagsInString(thisEntry)
                            End If
                        End If
                        ' FTM entries are edited inside dataBlock: "&nbsp;" becomes a non-breaking
                        ' space and the old text is replaced by the new. catBlockIsDirty 111 has
                        ' singleBlock updated after the loop.
                        If fnPtr(fileChannel, 3) = 5 Then
                            If InStr(thisEntry, "&nbsp;") > 0 Then
                                thisEntry = Replace(thisEntry, "&nbsp;", ChrW(160))
                            End If
                            If StrComp(thisEntryBeforeEdit, thisEntry) <> 0 Then
                                dataBlock = Replace(dataBlock, thisEntryBeforeEdit, thisEntry)
                                catBlockIsDirty = 111
                            End If
                        Else
                            If InStrRev(thisEntry, vbCr) < thisEntry.Length - 3 Then
                                thisEntry &= vbCrLf
                            End If
                            strBuild1.Append(thisEntry)
                            needToWrite9 = True
                        End If
                        fnPtr(fileChannel, 7) += 1

                    Case 14
                        segmentMD5()
                        strBuild1.Append(strBuild3.ToString())
                        If strBuild1.Length > 1700000 Then
                            redStart(fileChannel) = flObject(fileChannel).bBlockPointer
                            Exit While
                        End If

                End Select
            ElseIf theJob = 13 AndAlso (lineStatus > 0 And fnPtr(fileChannel, 3) <> 5) Then
                If InStr(thisEntry, Chr(5)) > 0 Then
                    restoreTagsInString(thisEntry)
                End If
                If isOnlyLF(fileChannel) Then
                    If InStrRev(thisEntry, vbLf) < thisEntry.Length - 3 Then
                        thisEntry &= fileEOL(fileChannel)
                    End If
                ElseIf InStrRev(thisEntry, vbCr) < thisEntry.Length - 3 Then
                    thisEntry &= fileEOL(fileChannel)
                End If
                If Len(xmlOutsideUnitElements) > 0 Then
                    thisEntry = xmlOutsideUnitElements & thisEntry
                End If
                strBuild1.Append(thisEntry)
                needToWrite9 = True
            End If

            '   move to the next transaction unit
            If entryEnd > dataBlock.Length - 4 Then
                entryEnd = 0
            End If
            ' If the entry ends more than 8 past the cursor, the cursor jumps to its end and over
            ' white space; a shorter entry moves the cursor one past its end. Otherwise the cursor
            ' steps 2 ahead while more than 10 characters remain, else a new block is loaded. The
            ' loop ends when the absolute position is within 10 characters of the file end.
            If entryEnd > fnPtr(fileChannel, 9) + 1 And fnPtr(fileChannel, 9) > 0 Then
                If entryEnd - fnPtr(fileChannel, 9) > 8 Then
                    moveCursorOverWhiteSpaces(entryEnd, 1)
                    fnPtr(fileChannel, 9) = entryEnd
                Else
                    fnPtr(fileChannel, 9) = entryEnd + 1
                End If
            Else
                If entryEnd > 0 And fnPtr(fileChannel, 9) < dataBlock.Length - 10 Then
                    If fnPtr(fileChannel, 9) > 0 Then
                        fnPtr(fileChannel, 9) += 2
                    End If
                Else
                    entryEnd = 0
                End If
                If blocksLoaded > 0 And flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9) > flObject(fileChannel).bFileLenChars - 10 Then
                    Exit While
                End If
            End If
            If processFailedOrCancelled Then Exit While
        End While

        'create the header info
        fnPtr(5, 7) = fnPtr(fileChannel, 7)
        fnPtr(5, 8) = fnPtr(fileChannel, 8)
        fnPtr(10, 7) = fnPtr(fileChannel, 7)
        fnPtr(10, 8) = fnPtr(fileChannel, 8)

        '   --- ending a Transaction Unit output file write, not necessarily the final write.

        If progressBarShown Then
            closeForm(My.Forms.progressBar)
            progressBarShown = False
        End If
        ' Jobs 6, 7 and 14 build results in memory and write no file, so they reset the flags and
        ' leave here; a cancel empties their buffers.
        If theJob = 7 Or theJob = 6 Or theJob = 14 Then

            isGridKeyDown = False
            vbBusy = False
            blockEvents = False
            isGridBusy = False
            suspendDisplay = False
            ToolStripStatusLabel1.Text = ""
            ToolStripStatusLabel1.Refresh()

            If processFailedOrCancelled Then
                linesInsingleBlock = 0
                strBuild0.Length = 0
                strBuild1.Length = 0
            End If

            ' Job 14 turns on the redundancy filter (type 3) and hands strBuild1's text to
            ' compressRedundantIndex, with theJob set to 0 before that call.
            If theJob = 14 Then
                typeOfFilter(fileChannel) = 3 'If the user had a filter, it will be gone now.  If not, it will activate the redundancy option.
                FilterIsApplied(fileChannel) = 2

                If strBuild1 Is Nothing Then
                    strBuild1 = New StringBuilder("")
                End If
                redundantIndex = strBuild1.ToString()
                theJob = 0 'Turn off the waiting message from displayEditorpages.
                compressRedundantIndex()
            End If
            theJob = 0
            GoTo exitProcess
        End If


        ToolStripStatusLabel1.Text = "Done 100%"

        ' Non-FTM runs close the source unless a filtered single block is kept (replacement always
        ' closes it). Then, on channel 9, they write any pending output and, for XML, a footer
        ' longer than 10 characters.
        If fnPtr(fileChannel, 3) <> 5 Then  'not doing a ftm file.

            If singleBlock.Length < 10 Or theJob = 13 Then
                'close the single block.
                closeBinaryFile()
            End If

            tempInt = fileChannel
            fileChannel = 9

            If needToWrite9 Then
                writeBinaryText(targetPointer, dataBlock, True)
            End If

            If fnPtr(fileChannel, 5) > 0 Then
                'if xml then add footer
                conversionId = addFooter()
                If Len(conversionId) > 10 Then
                    If writeBuilder(9) Then
                        strBuild1 = New StringBuilder(conversionId)
                    End If
                    writeBinaryText(targetPointer, conversionId, True)
                End If

            End If
            closeBinaryFile()
            fileChannel = tempInt
        ElseIf catBlockIsDirty = 111 Then
            'also write to the ftm catblock
            singleBlock = dataBlock
        End If

        ' When output was built in the temp file, a cancelled replacement deletes it and reloads
        ' the original. Otherwise a .tmp output replaces the original, which is kept as .bak:
        ' "x.tmp" gives "x.bak", and a name without ".bak" gets ".bak" added.
        If writeBuilder(9) = True _
        And (singleBlock.Length < 10 Or theJob = 13) Then
            'don't do any replaceall with this

            If processFailedOrCancelled And theJob = 13 Then
                fileExists(fileName(9, 0), True) 'delete the temp file
                processedLineCnt = 0   'none were replaced.
                replacementsMade = 0    'do this because it may influence whether the user asks to output now.

                'reload the original file
                conversionId = fileName(fileChannel, 0)
                fileName(fileChannel, 0) = makeFileName(conversionId)
            End If

            If Not processFailedOrCancelled And InStr(1, fileName(9, 4), ".tmp", CompareMethod.Text) > 0 Then
                conversionId = Replace(fileName(9, 0), ".tmp", ".bak", 1, -1, CompareMethod.Text)
                If InStr(1, conversionId, ".bak", CompareMethod.Text) = 0 Then conversionId &= ".bak"

                fileExists(conversionId, True) 'delete the old bakup file

                'rename the incoming file to the back-up file
                Rename(fileName(fileChannel, 0), conversionId)

                'rename the temp file to the incoming file
                fileExists(fileName(fileChannel, 0), True)
                Rename(fileName(9, 0), fileName(fileChannel, 0))

                conversionId = fileName(fileChannel, 0)
                fileName(fileChannel, 0) = makeFileName(conversionId)
            End If
            openBinaryFile(False)
        End If

        msgResult = MsgBoxResult.Ignore

        ' tempInt of -2 marks that an open tab already has a name starting with the output file's
        ' name; the converted file is then not offered in a new tab.
        tempInt = -1
        For idx As Integer = 0 To nbrTabs
            If InStr(1, fileName(idx, 0), fileName(9, 0), CompareMethod.Text) = 1 Then
                tempInt = -2
            End If
        Next

        ' conversionId now holds the line count, so 12345 shows as "12,345" and starts each result
        ' message.
        conversionId = Format(processedLineCnt, "###,##0")

        If theJob = 13 Then
            If processFailedOrCancelled Then
                conversionId = "The entire operation was cancelled." & "~~" &
                    "No replacements were made."
                ' A cancelled replacement restores dataBlock from dataBlockSaved.
                dataBlock = dataBlockSaved
            Else
                conversionId = conversionId & " lines were examined." & "~~" &
                               "Replacements occurred in " & Format(replacementsMade, "###,##0") & " lines."
            End If
            WfMessageBox(conversionId,
                      MsgBoxStyle.OkOnly,
                      jobDescription & ": done")
        End If

        ' After an import, the source channel takes over channel 9's languages. A name with "://"
        ' is shown as it is; other names are shown as the file name plus its folder.
        If theJob = 11 Then
            flObject(fileChannel).bSourceLang = flObject(9).bSourceLang
            flObject(fileChannel).bTargetLang = flObject(9).bTargetLang

            flObject(fileChannel).b2SrcLng = flObject(9).b2SrcLng
            flObject(fileChannel).b2TrgLng = flObject(9).b2TrgLng
            If InStr(fileName(9, 0), "://") > 0 Then

                fileName(10, 0) = fileName(9, 0)
            Else

                fileName(10, 0) = fileName(9, 3) & fileName(9, 4) &
                    ".~~Folder:~" & fileName(9, 2)
            End If

            conversionId &= " lines were added from~~" &
                fileName(fileChannel, 3) & fileName(fileChannel, 4) & "~~to~~" &
                    fileName(10, 0)
            fileName(10, 0) = ""
            ' XML imports also report the entries refused for language mismatch and for faulty
            ' content.
            If fnPtr(fileChannel, 5) <> 0 Then
                conversionId &= "~~" & tuLngError & " lines failed to import, probably for language code mismatch;" _
                    & "~" & tuMalFormed & " lines failed to import for faulty content."
            End If
            WfMessageBox(conversionId,
                      MsgBoxStyle.OkOnly,
                      jobDescription & ": done")
        End If
        If theJob = 12 Then
            conversionId &= " lines were exported to~~" &
                fileName(9, 3) & fileName(9, 4) & ".~~Folder:~" & fileName(9, 2)

            WfMessageBox(conversionId,
                            MsgBoxStyle.OkOnly,
                             jobDescription & ": done")
        End If

        ' Jobs 5 and 9 offer to open the result in a new tab while fewer than 5 tabs are open;
        ' channel 22 skips the messages.
        If (theJob = 5 Or theJob = 9) And fileChannel <> 22 Then
            ' don't tell the user if doing all-files.
            If Not processFailedOrCancelled Then
                jobDescription &= ": done"

                If theJob = 5 Then
                    conversionId = conversionId & " lines were copied to the clipboard."
                    If nbrTabs < 5 Then
                        conversionId &= "~~" & "Do you want to open it in a new tab?"
                        msgResult = WfMessageBox(conversionId,
                            MsgBoxStyle.YesNo,
                            jobDescription)

                    Else
                        msgResult = WfMessageBox(conversionId,
                             MsgBoxStyle.OkOnly,
                             jobDescription)
                    End If
                Else
                    conversionId &= " lines were converted from~~" &
                                    fileName(fileChannel, 3) & fileName(fileChannel, 4)

                    conversionId &= "~~to:~~" & fileName(9, 3) & fileName(9, 4) &
                    ".~~Folder:~" & fileName(fileChannel, 2)
                    If nbrTabs < 5 And tempInt = -1 Then
                        conversionId &= "~~" & "Do you want to open it in a new tab?"

                        msgResult = WfMessageBox(conversionId,
                        MsgBoxStyle.YesNo,
                        jobDescription)
                    Else
                        msgResult = WfMessageBox(conversionId,
                    MsgBoxStyle.OkOnly,
                    jobDescription)
                        msgResult = vbIgnore
                    End If
                End If

                If nbrTabs > 4 Then msgResult = vbIgnore

            End If
        End If
        ' For channel 22 conversions, the output channel is closed here with fileChannel set to 9.
        If fileChannel = 22 And theJob = 9 Then

            fileChannel = 9
            closeBinaryFile()
            fileChannel = 22
        End If

        If theJob = 13 Then

            ' Replacement also changes the header's source language when doReplaceIdx is 3 and its
            ' target language when it is 5, using a regex or plain text.
            If doReplaceIdx(fileChannel) = 3 Then              ' Source lang
                If replaceRegex(fileChannel) Then
                    flObject(fileChannel).bSourceLang =
                      Regex.Replace(flObject(fileChannel).bSourceLang,
                      FR_FindText(fileChannel), FR_ReplaceText(fileChannel))
                Else
                    flObject(fileChannel).bSourceLang =
                      Replace(flObject(fileChannel).bSourceLang,
                      FR_FindText(fileChannel), FR_ReplaceText(fileChannel))
                End If
            End If
            If doReplaceIdx(fileChannel) = 5 Then              ' Target lang
                If replaceRegex(fileChannel) Then
                    flObject(fileChannel).bTargetLang = _
                      Regex.Replace(flObject(fileChannel).bTargetLang,
                      FR_FindText(fileChannel), FR_ReplaceText(fileChannel))
                Else
                    flObject(fileChannel).bTargetLang =
                      Replace(flObject(fileChannel).bTargetLang,
                      FR_FindText(fileChannel), FR_ReplaceText(fileChannel))
                End If
            End If
        End If
        ' Yes or OK opens the output in a new tab: the next tab index takes channel 9's six file
        ' names, and its 22 column settings are zeroed.
        If (msgResult = vbYes Or msgResult = vbOK) And Not processFailedOrCancelled Then
            closeBinaryFile()
            fileChannel = nbrTabs
            nbrTabs = nbrTabs + 1

            For idx As Integer = 0 To 21  ' reset everything.
                xCol(fileChannel, idx) = 0
            Next

            For idx As Integer = 0 To 5
                fileName(fileChannel, idx) = fileName(9, idx)
            Next
            closeBinaryFile()
            countReorganizeTabs()
            OpenAnyFile()
        End If

        readBuilder = False
        ' All 23 writeBuilder flags, 0 to 22, are cleared.
        For idx As Integer = 0 To 22
            writeBuilder(idx) = False 'Turn these off so that the user can update the current file.
        Next

        ' For text files, the header is rewritten with the new counts after jobs 1, 3 and 4,
        ' unless the job was cancelled.
        If fnPtr(fileChannel, 5) = 0 And InStr(" 1 3 4 ", " " & theJob & " ") > 0 Then
            If processFailedOrCancelled Then GoTo noOptionHeader
            fnPtr(5, 7) = fnPtr(fileChannel, 7)
            fnPtr(5, 8) = fnPtr(fileChannel, 8)

            updateTxtHeader()
        End If
noOptionHeader:
        For idx As Integer = 0 To 5
            dataBlockCache(idx) = ""
        Next

        If fnPtr(fileChannel, 3) <> 5 Then dataBlock = ""   ' We want to save this for FTM for File/save
        If theJob = 4 Then        ' deletePartially()
            conversionId = processedLineCnt & " lines were deleted.~~" & fnPtr(fileChannel, 7) & " lines remaining."
            WfMessageBox(conversionId,
                   MsgBoxStyle.OkOnly,
                    jobDescription)
        End If
        ' Jobs other than 4, 5, 9, 11, 13, 14 and 15 restore the saved channel variables, clear
        ' theJob and dataBlock, and redraw the page.
        If InStr(" 4 5 9 11 13 14 15 ", " " & theJob & " ") = 0 Then
            'if not these jobs, then turn off formatting the grid until it is needed.
            '   Otherwise, leave the previous job type in the EditorTabChanged routine.

            If fileChannel < 6 Then popFileVariables(5, False)
            allowGoToLastLine = False
            theJob = Nothing
            dataBlock = ""
            displayEditorPage(False, False)
        End If
' Every early GoTo and the normal path end here: the busy, grid and display flags are cleared and
' theJob is reset to 0.
exitProcess:
        '   --- ending a file output file write, not necessarily the final write.
        isGridKeyDown = False
        suspendDisplay = False
        vbBusy = False
        blockEvents = False
        isGridBusy = False
        ToolStripStatusLabel1.Text = jobDescription & ": done"
        theJob = 0
        vbBusy = False
    End Sub

End Class
