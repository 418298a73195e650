Imports System.IO
Imports System.Text


Partial Public Module g


    Function grabXMLheader() As String
        grabXMLheader = ""
        Dim pointTmp As Integer
        Dim pb As Integer
        Dim headerEnds As String = ""
        Dim startAt As Long = 0
        readBinaryText(startAt, True)

        '  find the first trans-unit, or else empty file (header valid for list)
        pointTmp = posRevEndTag(dataBlock, 0)
        If (pointTmp > 0) Then dataBlock = Mid$(dataBlock, 1, pointTmp + endEntryTag.Length - 1)
        grabXMLheader = dataBlock

        ' try to detect the body tag
        pointTmp = InStr(1, dataBlock, "<body ", CompareMethod.Text)
        pb = InStr(1, dataBlock, "<body>", CompareMethod.Text)

        ' Use whichever body tag comes first. When "<body " is missing, "<body>" is used.
        If ((pb > 0 And pb < pointTmp) Or (pointTmp = 0)) Then pointTmp = pb

        ' A body tag past position 10 makes everything before it the header.
        If (pointTmp > 10) Then
            grabXMLheader = Mid$(dataBlock, 1, pointTmp - 1)
        Else ' no body tag found, grab the header
            headerEnds = "</header>"
            ' Later checks win: tbxHeader over martifHeader over header.
            If InStr(dataBlock, "<martifHeader>") > 0 Then headerEnds = "</martifHeader>"
            If InStr(dataBlock, "</tbxHeader>") > 0 Then headerEnds = "</tbxHeader>"
            pointTmp = InStr(grabXMLheader, headerEnds)
            If (pointTmp > 10) Then
                ' The length includes one character past the closing tag. A tag at 50 with length
                ' 9 keeps characters 1 to 59.
                grabXMLheader = Mid$(dataBlock, 1, pointTmp + headerEnds.Length)
            End If
        End If

    End Function

    '  DEV21  LIB2 update the xml/tmx header in cache and disk
    Public Sub updateXMLheader()
        ' Type 5 rewrites the whole file. Types 6 and 7, or a channel with bStatus 0 or below,
        ' write nothing.
        If fnPtr(fileChannel, 3) = 5 Then
            If fileName(fileChannel, 0).Length > 0 Then
                reWriteBinaryFile()
            End If
        ElseIf fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 7 Or flObject(fileChannel).bStatus <= 0 Then
        ElseIf FilterIsApplied(fileChannel) > 0 Then
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
        End If

    End Sub

    Function makeValidFileName(ByVal fileName As String) As String

        Dim lines As String = "#" & "%" & "&" & "{" & "}" & "\" & "<" & ">" & "*" & "?" & "/" & "$" & "!" & "'" & """" & ":" & "@" & "+" & "`" & "|" & "=" & " "
        fileName = shortPathFile(fileName, 70)
        ' "..." is replaced before the per-character pass.
        ReplaceIfFound(fileName, "...", "___", CompareMethod.Binary)

        For c = 1 To lines.Length
            If InStr(fileName, Mid$(lines, c, 1)) > 0 Then
                fileName = Replace(fileName, Mid$(lines, c, 1), "_")
            End If
        Next c

        ' An empty result becomes "xx", so callers always get a name.
        If fileName.Length < 1 Then fileName = "xx"

        Return fileName
    End Function
    '  do not delete the file when reading the header - just adjust the pointer to read remainder from disk
    Public Sub updateTxtHeader()  '  LIB2
        ' XLIFF cache data is flushed to disk first. The next line then exits for XLIFF, so the
        ' flush is all it gets here.
        If fileName(fileChannel, 0).Length > 0 And fnPtr(fileChannel, 3) = 5 Then
            '  DEV3  write the last data in cache before editing the file header
            reWriteBinaryFile()  '  need to update binary pointers 
        End If
        If fnPtr(fileChannel, 3) = 5 Or fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 7 Or flObject(fileChannel).bStatus = 0 Then Exit Sub
        ' A filtered view writes its block to the filter file and leaves the original file's
        ' header untouched.
        If FilterIsApplied(fileChannel) > 0 Then
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
            Exit Sub
        Else
            If flObject(fileChannel).bStatus <= 0 Then Exit Sub
        End If

        '  changed this sub 8/28/07
        '		docs used to have only one line header with lots of tabs which
        '		are not persistant when listing the file in Tribos or Trados
        '		workbench, and writing out the first entry.  We now edit just one
        '		line.  

        Dim pointTmp = 1
        Dim charCount As Integer = 0
        Dim lineStart As Integer
        Dim fileChars As Long
        Dim keyWord As String = ""
        Dim vPref As String = ""
        Dim line1 As String = ""
        Dim startAt As Long = 0
        readBinaryText(startAt, False)
        vPref = dataBlock  '  dataBlock now contains the first l k b locate the first line (ignore second, use first)
        trimWhiteSpaces(vPref, "", 0)
        truncateStr(vPref, vbLf, CompareMethod.Binary, 0)
        truncateStr(vPref, vbCr, CompareMethod.Binary, 0)
        ' lineStart is the 1-based position of the last character of the first non-blank line. It
        ' is the room the rewritten header must fit into, so the entries after it do not move on
        ' disk. A 120-character first line gives lineStart = 120.
        lineStart = InStr(dataBlock, vPref) + vPref.Length - 1 '  failed to detect on al->es

        '		Remove the cr/lf if reading the header as lines  
        If fnPtr(fileChannel, 3) = 1 Then
            pointTmp = InStr(dataBlock, Chr(10) & "20")
            charCount = 0
            If pointTmp = 0 Then
                pointTmp = InStr(dataBlock, Chr(13) & "20")
            End If
            If pointTmp > 0 Then
                charCount = InStr(pointTmp, dataBlock, Chr(10) & "19")
                If charCount = 0 Then
                    charCount = InStr(pointTmp, dataBlock, Chr(13) & "19")
                End If
            End If
            If charCount > 0 And charCount < pointTmp Then
                pointTmp = charCount
            End If

            ' Only a break found within the first 1000 characters moves lineStart. When no break
            ' is found, pointTmp is 0 and lineStart turns negative, so the sub exits at the next
            ' check.
            If pointTmp < 1000 Then
                lineStart = pointTmp - fileEOL(fileChannel).Length
            End If
        End If

        ' Headers shorter than 20 characters are never rewritten.
        If lineStart < 20 Then Exit Sub
        listReplaceChars(vPref, "%!", "")
        zh = Split(vPref, Chr(9))
        ' ReDim Preserve to 7 keeps at least fields 0 to 7 (the title last). It also cuts off any
        ' extra fields, which the classic branch then extends to 12 (0 to 11).
        ReDim Preserve zh(7)
        If fnPtr(fileChannel, 6) = 0 Then  '  classic 
            keyWord = "%"
            If UBound(zh) < 11 Then ReDim Preserve zh(11)
            ' A date field outside 13 to 18 characters, or one failing dateHasNumbers, is replaced
            ' by the current time in the 15-character yyyyMMdd~HHmmss form.
            If Len(zh(0)) < 13 Or Len(zh(0)) > 18 Or Not dateHasNumbers(zh(0)) Then zh(0) = Date.Now.ToString("yyyyMMdd~HHmmss")
            If Len(zh(1)) < 1 Then zh(1) = fileName(fileChannel, 5)
            If Len(zh(1)) < 1 Then zh(1) = fileUserInitials
            If Len(zh(1)) < 1 Then zh(1) = "X"
            zh(3) = flObject(fileChannel).bSourceLang
            zh(5) = flObject(fileChannel).bTargetLang
            zh(7) = "Solnorix Classic TM"
        Else    '  DEV12  glossary
            keyWord = "!"
            zh(7) = "Solnorix Glossary"
        End If
        zh(0) = keyWord & zh(0)  '  add !/% to first entries when present originally
        zh(1) = keyWord & zh(1)
        zh(3) = keyWord & zh(3)
        zh(5) = keyWord & zh(5)
        ' S= is written in bytes for UTF-16 files (even bUnicode), so the character count is
        ' doubled. 5000 characters give "S=0000010000".
        fileChars = flObject(fileChannel).bFileLenChars
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then
            fileChars = fileChars * 2
        End If
        zh(2) = keyWord & "S=" & CStr(fileChars).PadLeft(10, "0")
        zh(4) = keyWord & "L=" & CStr(fnPtr(fileChannel, 7)).PadLeft(10, "0")
        zh(6) = keyWord & "M=" & CStr(fnPtr(fileChannel, 8)).PadLeft(10, "0")
        '  If the header info is bigger than the tu's pointTmp will be negative
        line1 = Join(zh, vbTab)
        trimTU(line1)
        ' The slack left after the new header. Below zero, the next steps shorten the header
        ' until it fits the old space.
        pointTmp = lineStart - line1.Length
        If pointTmp < 0 Then
            listReplaceSpecial(line1, "^009 ^009, ^009:^009," & StrDup(3, Chr(9)) & ":^009,Solnorix:,Classic:,Glossary:,=0000:=,=000:=,=00:=,=0:=,,", CompareMethod.Text)
            zh = Split(line1, vbTab)
            pointTmp = lineStart - line1.Length
        End If
        If pointTmp < 0 Then '  remove leading zeroes on Len= and Mem=
            ' Shortens every zero-padded count by three characters, for example "S=0000001234" to
            ' "S=0001234".
            line1 = Replace(line1, "=000", "=")
            pointTmp = lineStart - line1.Length
        End If
        If pointTmp < 0 Then '  remove leading zeroes on Len= and Mem=
            ' Second pass on the same fields: "S=0001234" becomes "S=01234".
            line1 = Replace(line1, "=00", "=")
            pointTmp = lineStart - line1.Length
        End If

        ' Last resort when even short counts do not fit. Type 2 keeps only the S= and L= fields.
        ' Other types drop everything from field 7 on and reduce the user field to its marker.
        If pointTmp < 0 Then
            If fnPtr(fileChannel, 3) = 2 Then
                zh(0) = "!W"
                zh(1) = "!X"
                zh(3) = ""
                zh(5) = ""
                For i = 6 To zh.Length - 1
                    zh(i) = ""
                Next i
            Else
                For i = 7 To zh.Length - 1
                    zh(i) = ""
                Next i
                zh(1) = "%"
            End If
            line1 = Join(zh, vbTab)
        End If

        ' The header must stay on one line, so any end-of-line inside it becomes a tab.
        listReplaceChars(line1, fileEOL(fileChannel), vbTab)
        trimTU(line1)  '  make sure we save $ after source document name
        '	 if no padding spaces were specified, add as many tabs as needed (cr/lf are already removed, but vbTab separates header from first entry!
        pointTmp = lineStart - line1.Length
        ' Write when the header fits the room it had, or when the old first line lacks the current
        ' L= count.
        If (pointTmp >= 0) Or (InStr(vPref,
             CStr(fnPtr(fileChannel, 7)), CompareMethod.Binary) = 0) Then  ' always need to write the first line if the document is CSV else  recover LenChars from first header
            If (pointTmp < 0) Then pointTmp = 0  ' if the document is CSV we need to write the first line, but the header may be shorter than before
            ' The slack is padded with tabs on the header line, so the total equals lineStart.
            ' For lineStart 120 and a 100-character line1, this appends 20 tabs.
            If pointTmp > 0 Then
                line1 = line1 & StrDup(pointTmp, vbTab)
            End If

            startAt = 0
            writeBinaryText(startAt, line1, False)
            ' Mirror the disk write into the cached block so the cache and the file agree.
            Mid$(dataBlock, 1, line1.Length) = line1
        End If

    End Sub

    '  if bStatus is equal or less than -1 the document is not ready to load - locked
    Public Sub readBinaryText(ByRef startingAt As Long, Optional noCache As Boolean = False)

        Dim charCount As Long = 11
        Dim pointTmp As Integer = 0
        Dim lastTmp As Integer
        Dim minBlockReserved As Integer = 26  ' 0 for tbx binary
        If fnPtr(fileChannel, 3) = 5 Then  '  XLIFF - single block (limit TUs 100000
            fileBlockSize = 20000000  '  MOD10  limits xliff file size to 20 megs
            ' XLIFF is held as one block of up to 20,000,000 characters. A block that already
            ' holds a trans-unit past position 9 is reused without a disk read.
            If (dataBlock.Length < 100) Or (InStr(10, dataBlock, "<trans-unit") = 0) Then dataBlock = singleBlock '  recover the existing block
            If InStr(10, dataBlock, "<trans-unit") > 0 Then Exit Sub
        End If

        Dim nBytes As Integer = fileBlockSize
        charCount = 0
        ' Block sizes under 32000 are raised: 10001 for server paths, 180000 for local files,
        ' 20,000,000 for XLIFF.
        If nBytes < 32000 Then
            If InStr(fileName(fileChannel, 0), "//") > 0 Then
                nBytes = 10001 '  update all targets, not just the next 64 K
            Else
                nBytes = 180000 '  update all targets, not just the next 64 K - increased to 180K so END() has the full document
            End If
            If fnPtr(fileChannel, 3) = 5 Then
                nBytes = 20000000
            End If
        End If
        ' bStatus -1 still reads. 0 and values below -1 do not.
        If (flObject(fileChannel).bStatus = 0) Or (flObject(fileChannel).bStatus < -1) Then Exit Sub

        If startingAt < 0 Then startingAt = 0
        isLastBlock = False
        ' A filtered channel serves singleBlock as the whole file. When the lengths already match,
        ' nothing is read at all.
        If FilterIsApplied(fileChannel) = 1 Then
            If dataBlock.Length <> singleBlock.Length Then
                dataBlock = singleBlock
                flObject(fileChannel).bFileLenChars = dataBlock.Length
                isLastBlock = True
                Exit Sub
            End If
        Else

            Dim s As String = ""
            Dim p As Long = 0
            Dim i As Integer
            If (readBuilder) Then  '  to be used by proc readBlock only, similar to dataBlock, but is a mutable string
                strBuild0 = Nothing
                strBuild0 = New StringBuilder("")
            End If

            If (InStr(fileName(fileChannel, 0), "//") > 0) Then  ' reading from the server

                mtChannel = getFileNumberToDisk()
                ' Without an HTTP client, or with the disk channel locked, the block is emptied.
                If (flObject(mtChannel).bHttpClient Is Nothing) Or (flObject(mtChannel).bStatus < -1) Then dataBlock = "" : Exit Sub

                Dim i2 As Integer = 0
                If fnPtr(fileChannel, 3) = 7 Then  '  WebSocket read
                    minBlockReserved = 77
                Else  '  WebRequest read
                    minBlockReserved = 26
                End If

                i2 = 0
                ' Near the end, start 15000 characters before the end so the last block is full.
                If (startingAt > flObject(fileChannel).bFileLenChars - 1000) Then
                    startingAt = flObject(fileChannel).bFileLenChars - 15000
                    i2 = 1
                End If
                For i = 0 To 4  '  try to load a good cache every time
                    If (startingAt < 0) Then startingAt = 0
                    If Not noCache Then   '  LIB1001  When returning to a saved position, we don't want to save the same cache over 
                        If (checkCache()) Then Exit Sub
                    End If
                    '  here we save the first cache as through it was the first block, until the last cache is computed
                    '  we use this to look for the header data, by reading from disk until the buffer already cached
                    s = CStr(fileBlockSize) & "," & CStr(startingAt)
                    dataBlock = postCommandWFR(minBlockReserved, s)  ' was 26

                    ' DEV3  avoid ending with 0.5 empty lines for a sliced file with too many txt separators
                    If (startingAt > flObject(fileChannel).bFileLenChars - 15000) Then  '  LIB2 avoid ghost lines when file size aproaches cache size
                        If (countLinesIn(dataBlock, 11) < 1) Then dataBlock = StrDup(22, "c")
                    End If

                    ' A reply is accepted when it has a line break or starts within the first 500
                    ' characters. Otherwise step back 8000 characters and retry, up to 5 times.
                    If Not (InStr(dataBlock, Chr(10)) + InStr(dataBlock, Chr(13)) = 0 And (startingAt > 500)) Then
                        GoTo skipClientRead
                    End If
                    If (dataBlock.Length < 10) And (InStr(1, dataBlock, "Not connected", CompareMethod.Text) > 0) Then
                        If (WfMessageBox("WFS replied 'not connected'", MsgBoxStyle.OkCancel, "debugging") = MsgBoxResult.Ok) Then
                            Exit For
                        Else
                            mtChannel = getFileNumberToDisk()
                            httpClientDispose(mtChannel)
                            Exit For
                        End If
                    End If
                    ' AndAlso binds tighter than OrElse: stop on a short reply containing "000",
                    ' or on any file under 10000 characters.
                    If (dataBlock.Length < 10) AndAlso (InStr(1, dataBlock, "000", CompareMethod.Text) > 0) OrElse
                         (flObject(fileChannel).bFileLenChars < 10000) Then Exit For
                    startingAt = startingAt - 8000  '  look for more text
                Next i
                GoTo endRead

skipClientRead:
                If (readBuilder) Then strBuild0 = New StringBuilder(dataBlock)


            Else  ' 2 or 4-255 char for delimited tsv text

                If (flObject(fileChannel).bRead Is Nothing) Then Exit Sub
                charCount = 0
                Try
                    ' A failed length read marks the channel closed and clears the block unless a
                    ' filter is applied.
                    charCount = flObject(fileChannel).bStream.Length
                Catch ex As Exception
                    debugReport("readBinaryText", ex.ToString)
                    flObject(fileChannel).bStatus = 0
                    If (FilterIsApplied(fileChannel) < 1) Then dataBlock = ""
                    Exit Sub
                End Try

                If startingAt + nBytes > flObject(fileChannel).bFileLenChars - 2 Then isLastBlock = True : If (nBytes < 1) Then nBytes = 1000
                If (flObject(fileChannel).bUnicode Mod 2 = 0) Then
                    nBytes = nBytes * 2
                    ' The +1 skips the 2-byte BOM. startingAt 100 seeks to byte 202.
                    p = startingAt + 1  '  reading utf-16 files which include the reserved bites
                    flObject(fileChannel).bRead.BaseStream.Seek(p * 2, SeekOrigin.Begin)
                ElseIf flObject(fileChannel).bUnicode <> 3 Then
                    p = startingAt
                    flObject(fileChannel).bRead.BaseStream.Seek(p, SeekOrigin.Begin)
                End If

                If (flObject(fileChannel).bUnicode = 3) Then
                    '	read the size of the bom = 3
                    p = startingAt + flObject(fileChannel).bBomSize
                    flObject(fileChannel).bRead.BaseStream.Seek(p, SeekOrigin.Begin)
                    If (theJob <> 0 And theJob <> 6) And fileBlockSize < 1000000 Then   '  do not waste time for cross platform checks on large mt tasks
                        dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(128))
                        If dataBlock.Length < 2 Then dataBlock = "" : Exit Sub
                        '		read a sample of the block to detect if the cursor is positioned inside a multybyte char
                        lastTmp = 1
                        ' Skip bytes above 127 so reading does not start inside a multibyte
                        ' sequence. Each skipped byte moves both the seek position and startingAt.
                        Do While Asc(Mid(dataBlock, lastTmp, 1)) > 127 And (lastTmp < dataBlock.Length - 1)
                            lastTmp = lastTmp + 1
                            p = p + 1  ' reposition the pointer
                            startingAt = startingAt + 1
                        Loop
                        If lastTmp > 1024 Then
                            flObject(fileChannel).bRead.BaseStream.Seek(startingAt, SeekOrigin.Begin)
                            dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(32000))
                            lastTmp = 1
                            Do While Asc(Mid(dataBlock, lastTmp, 1)) > 127 And (lastTmp < dataBlock.Length - 1)
                                lastTmp = lastTmp + 1
                                p = p + 1  ' reposition the pointer
                                startingAt = startingAt + 1
                            Loop
                        End If
                        If lastTmp > 1 Then
                            flObject(fileChannel).bRead.BaseStream.Seek(p, SeekOrigin.Begin)
                        End If
                    End If
                End If

                If Not noCache Then
                    If (checkCache()) Then Exit Sub  '  check if the requested data was cached
                End If

                If (readBuilder) Then
                    If flObject(fileChannel).bUnicode Mod 2 = 0 Then
                        strBuild0 = New StringBuilder(Encoding.Unicode.GetString(flObject(fileChannel).bRead.ReadBytes(nBytes)))
                    Else
                        strBuild0 = New StringBuilder(Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(nBytes)))
                    End If
                    If (flObject(fileChannel).bUnicode = 3) Then
                        ' UTF-8 files are decoded again from p, replacing the Default-encoding
                        ' decode just made.
                        flObject(fileChannel).bRead.BaseStream.Seek(p, SeekOrigin.Begin)
                        strBuild0 = New StringBuilder(Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(nBytes)))
                    End If
                    dataBlock = strBuild0.ToString
                Else
                    If flObject(fileChannel).bUnicode Mod 2 = 0 Then
                        dataBlock = Encoding.Unicode.GetString(flObject(fileChannel).bRead.ReadBytes(nBytes))
                    Else
                        If (flObject(fileChannel).bUnicode = 3) Then  '  UTF-8 read
                            ' Reseek to p because the 128-byte probe above has already advanced
                            ' the stream.
                            flObject(fileChannel).bRead.BaseStream.Seek(p, SeekOrigin.Begin)
                            dataBlock = Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(nBytes))
                        Else
                            dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(nBytes))
                        End If
                    End If
                End If

                ' End-of-line detection and the XLIFF single block are set only from blocks read
                ' near the start of the file.
                If (p < 100) Then  '  ie. only read the eol in the beginning of the file after the BOM
                    If (fnPtr(fileChannel, 3) = 5) Then  '  xlifft
                        If (InStr(dataBlock, "-00000000B-") > 0) Then updateXlfCounters(dataBlock)
                        singleBlock = dataBlock
                    End If
                    fileEOL(fileChannel) = vbCrLf
                    isOnlyLF(fileChannel) = False
                    pointTmp = 1 : lastTmp = 0
                    For i = 0 To 19
                        ' The search restarts four characters past each hit, so CRs closer
                        ' together than that are not counted.
                        pointTmp = InStr(pointTmp + 4, dataBlock, vbCr)
                        If pointTmp = 0 Then Exit For
                        If (Mid(dataBlock, pointTmp + 1, 1) = vbLf) Then lastTmp = lastTmp + 1
                    Next
                    ' With more than 16 CRs found and fewer than half followed by LF, the file is
                    ' treated as CR-only.
                    If (i > 16 AndAlso lastTmp < i / 2) Then fileEOL(fileChannel) = vbCr
                    '  DEV13  accept wf5 and other lf only files with esc chars ue xxhh terminated lines
                    If (i < 2) And (lastTmp < 2) And (dataBlock.Length > 1000) Then
                        pointTmp = 1 : lastTmp = 0
                        For i = 0 To 19
                            pointTmp = InStr(pointTmp + 4, dataBlock, vbLf)
                            If (pointTmp < 4) Then Exit For
                            If (Mid(dataBlock, pointTmp - 1, 1) <> vbCr) Then lastTmp = lastTmp + 1
                        Next
                        ' LF-only is chosen only when fewer than 2 CRs were seen and more than 10
                        ' LFs lack a preceding CR.
                        If (i > 10 And lastTmp > 10) Then fileEOL(fileChannel) = vbLf : isOnlyLF(fileChannel) = True
                    End If
                End If

                If (dataBlock.Length > 10) And (fnPtr(fileChannel, 3) <> 5) Then  '  we only want complete TUs
                    lastTmp = 0
                    If fnPtr(fileChannel, 5) <> 0 Then  '  !wfp=1252 for xml a stream of entries
                        pointTmp = InStrRev(dataBlock, endEntryTag)
                        If (pointTmp > 0) Then
                            pointTmp = pointTmp + endEntryTag.Length
                        Else
                            pointTmp = dataBlock.Length
                        End If
                    Else  '  !WFI2 for text files
                        pointTmp = InStrRev(dataBlock, vbLf)
                        lastTmp = InStrRev(dataBlock, vbCr)
                        If ((lastTmp <> pointTmp - 1) And (lastTmp > 0) And (lastTmp < pointTmp)) Or (pointTmp = 0) Then pointTmp = lastTmp
                    End If
                    '  we only want to truncate if a full entry is available - at least one third or 512 bites into the text
                    If pointTmp <= dataBlock.Length / 2 Or dataBlock.Length - pointTmp > 90000 Then pointTmp = dataBlock.Length
                    If flObject(fileChannel).bUnicode = 3 Then '  because vs2005 StreamReader is incompatible with spanish, pointing to unicode char
                        Dim line1 As String = Mid(dataBlock, pointTmp)
                        Dim tmpChar As Integer = diffUTF16toUTF8(line1)  '  distance between utf-16 and utf-8 (in case non-wester-languages are in the block)
                        Dim tmpDif As Integer = dataBlock.Length - pointTmp
                        ' For UTF-8 the next pointer is in bytes: the block's byte count minus the
                        ' characters after the cut and the extra UTF-8 bytes in that tail. With
                        ' nBytes 180000, a 300-character tail and a difference of 40, the next
                        ' block starts at startingAt + 179660.
                        flObject(fileChannel).bNextBlockPointer = startingAt + (nBytes - tmpDif - tmpChar)
                    Else
                        flObject(fileChannel).bNextBlockPointer = startingAt + pointTmp
                    End If
                    '  delete everything after pointTmp (keeping it in cache)
                    '  The pointer to the next block should not include the TUs already temporarily cached but not dipslayed
                    '  the previous change implies this one:
                    If pointTmp > 1 And pointTmp < dataBlock.Length - 1 Then
                        dataBlock = Mid$(dataBlock, 1, pointTmp)  '  dataBlock replaces dataBlock[parentWindow[currentArray]]
                        If (readBuilder) Then strBuild0.Length = pointTmp
                    End If
                End If
            End If

endRead:
            If dataBlock Is Nothing Then dataBlock = ""
            ' Only blocks over 1000 characters on channels below 8 are cached, and never on a
            ' no-cache read.
            If (Not noCache) And (dataBlock.Length > 1000) And (fileChannel < 8) Then  '  LIB1001 ///
                recordCache()
            End If

            If fnPtr(fileChannel, 3) = 5 Then   '  make sure the block has well formed crlf end-of-lines
                changeVbLfOnlyToVbCrLf(dataBlock)  '  avoid corrupting TMX files with no crlf: familiar.tmx,li318zh.tmx
            End If

            If InStr(fileName(fileChannel, 0), "://") > 0 Then
                If (dataBlock.Length > 8) Then
                    pointTmp = InStrRev(dataBlock, vbCr)
                    If (dataBlock.Length > 10) And (pointTmp > dataBlock.Length - 20) And (pointTmp > 0) Then
                        s = Mid$(dataBlock, pointTmp + 1)
                        charCount = safeVal(s)   '  extract the next pointer notation
                        dataBlock = Mid(dataBlock, 1, pointTmp - 1) + vbCrLf
                        If (flObject(fileChannel).bUnicode = 3) Then charCount = charCount - (System.Text.Encoding.UTF8.GetBytes(dataBlock).Length - dataBlock.Length)
                        ' The server appends a CR and the next pointer in the last 20 characters.
                        ' It is stripped, and the block's own start is derived from it, adjusted
                        ' for UTF-8 extra bytes.
                        flObject(fileChannel).bBlockPointer = charCount - (pointTmp - 1)
                    End If
                    flObject(fileChannel).bNextBlockPointer = flObject(fileChannel).bBlockPointer + dataBlock.Length  '  restore the right pointer to the top of the next cache
                Else
                    ' A reply of 8 characters or fewer puts the next pointer 1000 past the file
                    ' length.
                    flObject(fileChannel).bNextBlockPointer = flObject(fileChannel).bFileLenChars + 1000  '  in case no cache was obtained, mark the end of the file as blockpointer
                End If
            End If
            If fnPtr(fileChannel, 3) = 5 AndAlso singleBlock.Length <> dataBlock.Length Then
                singleBlock = dataBlock  '  persist the current translation block in cache 
            End If
        End If

    End Sub

    Sub changeVbLfOnlyToVbCrLf(ByRef theBlock As String)
        '  accept wf5 and other lf only files with esc chars ue xxhh terminated lines
        Dim p As Integer = 2
        Dim cc As Integer = 0
        Dim lc As Integer = 1
        Do
            If (p > theBlock.Length - 1) Then Exit Do
            ' p points at the character before each LF. A missing LF gives -2 and ends the scan.
            p = theBlock.IndexOf(vbLf, p) - 1
            If p < 2 Then Exit Do
            If theBlock.IndexOf(vbCr, p) = p Then cc = cc + 1  '  count cr/lf
            p = p + 2
            If (p > theBlock.Length) Then Exit Do
            lc = lc + 1
            '  only count the first 10 lines
        Loop While lc <= 10
        ' The check samples about the first ten lines only.
        If (cc < lc / 2) Then  ' most lines are lf and need to be replaced by crlf
            ReplaceIfFound(theBlock, vbLf, vbCrLf, CompareMethod.Binary)
            ReplaceIfFound(theBlock, vbLf + vbLf, vbLf, CompareMethod.Binary)
        End If

    End Sub

End Module
