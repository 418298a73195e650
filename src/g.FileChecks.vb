' Marks source-segment words that are missing from a target segment, writes a string to a file
' through a borrowed file channel, opens a server connection and reads its encoding, detects UTF-8
' in an open stream, and builds a short signature string for a segment. Much of the work reads and
' changes module-wide state such as fileChannel, mtChannel, flObject, fnPtr, fileDetails and
' strBuild3. Routines that use fileChannel expect the caller to have set it first. The connection
' routine chooses its channel through getFileNumberToDisk.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Http
Imports System.Windows


Partial Public Module g

    ''' <summary>
    ''' Walks the space-separated words of srcSeg and searches for each, padded with spaces, in
    ''' trgSeg from a moving offset. Words not found are wrapped in ChrW(6)/ChrW(7) inside srcSeg,
    ''' which is ByRef. Index 0 is skipped: Split(" the dog", " ") gives "", "the", "dog". Offsets
    ''' start at TMP's position, or 1 when TMP is absent.
    ''' </summary>
    Public Sub htmlFuzzyMark(ByRef srcSeg As String, ByVal trgSeg As String)
        Dim i As Integer, iq As Integer
        Dim wordOffsetTarget As Integer, wordOffsetSource As Integer
        Dim sourceHitWord As Integer, wordOffsetTargetSave As Integer, wordOffsetSourceSave As Integer
        Dim markupWord As String, at As String = "", htmlWord As String, missedWord As String
        Dim wordPos As Integer

        ' Existing markers are stripped from the target so they cannot stop a word from matching.
        ' ChrW(7) is removed only when ChrW(6) is present.
        If InStr(trgSeg, ChrW(6)) > 0 Then
            trgSeg = Replace(trgSeg, ChrW(6), "")
            trgSeg = Replace(trgSeg, ChrW(7), "")
        End If

        Dim sourceWord() As String = Split(srcSeg, " ")
        wordOffsetTarget = InStr(trgSeg, TMP)
        If wordOffsetTarget = 0 Then wordOffsetTarget = 1
        wordOffsetSource = InStr(srcSeg, TMP)
        If wordOffsetSource = 0 Then wordOffsetSource = 1

        wordOffsetTargetSave = wordOffsetTarget
        wordOffsetSourceSave = wordOffsetSource

        For i = 1 To sourceWord.Length - 1

            wordPos = sourceWord(i).Length

            ' An empty element ends the whole loop rather than being skipped. Two adjacent spaces
            ' or a trailing space produce one.
            If wordPos < 1 Then Exit For

            ' Both surrounding spaces are required, so the target's last word matches only if the
            ' target ends with a space.
            sourceHitWord = InStr(wordOffsetTarget, trgSeg, " " & sourceWord(i) & " ")

            htmlWord = "" : at = ""
            If sourceHitWord = 0 Then

                ' When the word ends in a character from listOfNonLetters, the stem is tried
                ' without that character. For "dog," with " dog " in the target, at becomes "dog"
                ' and htmlWord becomes ",", so only the comma gets marked.
                If Not InStr(listOfNonLetters, sourceWord(i).Substring(wordPos - 1, 1)) > 0 Then GoTo searchFurther

                sourceHitWord = InStr(wordOffsetTarget, trgSeg, " " & Mid(sourceWord(i), 1, wordPos - 1) & " ")
                If sourceHitWord > 0 Then
                    at = Mid(sourceWord(i), 1, wordPos - 1)
                    htmlWord = Right(sourceWord(i), 1)
                End If
searchFurther:
                sourceHitWord = InStr(wordOffsetSource, srcSeg, " " & sourceWord(i) & " ")
                If sourceHitWord = 0 Then sourceHitWord = wordOffsetSource + 8
                ' Sets the end of the srcSeg slice to edit. With wordOffsetSource 1 and " dog "
                ' found at 5, the end is 5+3+16+4=28, so missedWord = Mid(srcSeg, 1, 27). If the
                ' word is not found, the slice is based on wordOffsetSource+8 instead.
                sourceHitWord = sourceHitWord + sourceWord(i).Length + 16 + (sourceHitWord - wordOffsetSource)
                iq = 0

                missedWord = Mid(srcSeg, wordOffsetSource, sourceHitWord - wordOffsetSource)
                If at.Length < 1 Then
                    ' Binary-compare search anywhere in the target. If " word" is followed by one
                    ' non-letter and then a space (as in "dog, "), iq becomes -16 and the word is
                    ' left unmarked.
                    iq = InStr(trgSeg, " " & sourceWord(i), vbBinaryCompare)
                    If iq > 0 Then
                        iq = iq + sourceWord(i).Length
                        If InStr(listOfNonLetters, Mid(trgSeg, iq + 1, 1)) > 0 And Mid(trgSeg, iq + 2, 1) = " " Then
                            iq = -16
                        End If
                    End If
                    ' Start 1 and count 1 mark only the first space-delimited occurrence inside
                    ' the slice.
                    markupWord = Replace(missedWord, " " & sourceWord(i) & " ", " " & ChrW(6) & sourceWord(i) & ChrW(7) & " ", 1, 1)
                Else
                    markupWord = Replace(missedWord, " " & sourceWord(i) & " ", " " & at & ChrW(6) & htmlWord & ChrW(7) & " ", 1, 1)
                End If

                If iq <> -16 Then
                    ' Replace without a count substitutes every occurrence of the slice text in
                    ' srcSeg. It then steps the source offset by the two inserted marker
                    ' characters.
                    srcSeg = Replace(srcSeg, missedWord, markupWord)
                    wordOffsetSource = wordOffsetSource + 2

                    wordOffsetSourceSave = wordOffsetSourceSave + 2

                    If at.Length < 1 Then
                        ' When a marked word had no stem match, the target offset is pulled back
                        ' by the word two places earlier. This cancels the advance at the end of
                        ' the iteration, so unmatched words do not push the target search start
                        ' forward. In the stem case the offset moves back by one.
                        If i > 2 Then wordOffsetTarget = wordOffsetTarget - (sourceWord(i - 2).Length + 1)
                        wordOffsetTargetSave = wordOffsetTargetSave - (sourceWord(i).Length + 1)
                    Else

                        If i > 2 Then wordOffsetTarget = wordOffsetTarget - 1
                        wordOffsetTargetSave = wordOffsetTargetSave - 1

                    End If

                End If

            End If

            ' From the third word on, both offsets advance by the word two positions back plus its
            ' space, so the search start trails the current word by about two words.
            If i > 2 Then
                wordOffsetTarget = wordOffsetTarget + (sourceWord(i - 2).Length + 1)
                wordOffsetSource = wordOffsetSource + (sourceWord(i - 2).Length + 1)
            End If

            wordOffsetTargetSave = wordOffsetTargetSave + (sourceWord(i).Length + 1)
            wordOffsetSourceSave = wordOffsetSourceSave + (sourceWord(i).Length + 1)

        Next

    End Sub


    ''' <summary>
    ''' Saves fileChannel and the file variables in slot 6, then writes through channel 10. The
    ''' restore order mirrors the save: fileChannel is put back before popFileVariables. The text is
    ''' written from position 0 with bUnicode 2.
    ''' </summary>
    Public Sub writeStringIntoFile(theFileName As String, ByRef theString As String)
        Dim cha As Integer = fileChannel

        pushFileVariables(6, False)

        fileChannel = 10
        fnPtr(fileChannel, 3) = 0

        closeBinaryFile()

        fileExists(theFileName, True)

        fileName(fileChannel, 0) = theFileName
        flObject(fileChannel).bUnicode = 2
        flObject(fileChannel).bStatus = 0

        openBinaryFile(True)
        ' bUnicode is reassigned after openBinaryFile so the write uses 2 whatever the open left
        ' there.
        flObject(fileChannel).bUnicode = 2
        Dim lineStart As Long = 0
        writeBinaryText(lineStart, theString, False)
        closeBinaryFile()
        ' Clears the name so channel 10 does not keep this path after the write.
        fileName(fileChannel, 0) = ""
        fileChannel = cha

        popFileVariables(6, False)

    End Sub


    ''' <summary>
    ''' Also resets the shared fileChannel to 0 when it exceeds 22. It returns 21 when the channel's
    ''' fnPtr slot 3 holds 5, otherwise the channel itself.
    ''' </summary>
    Public Function getFileNumberToDisk() As Integer
        If fileChannel > 22 Then fileChannel = 0

        If fnPtr(fileChannel, 3) = 5 Then
            getFileNumberToDisk = 21
        Else
            getFileNumberToDisk = fileChannel
        End If

    End Function


    ''' <summary>
    ''' blockEvents and isGridBusy are set for the duration and restored at the end. The early exit
    ''' happens before they change. savedEOF and savedGridCntLines are recorded even when connectWFR
    ''' fails.
    ''' </summary>
    Public Sub openWFSconnection()
        Dim i As Integer
        Dim cfTest As String = ""
        Dim blockEventState As Boolean = blockEvents, isGridBusyState As Boolean = isGridBusy

        If isEscape Or isQuit Then Exit Sub
        blockEvents = True : isGridBusy = True

        mtChannel = getFileNumberToDisk()

        If connectWFR() Then

            fileDetails(mtChannel) = ""
            fileBlockSize = 10001
            flObject(mtChannel).bFileLenChars = 0 : flObject(mtChannel).bUnicode = 2

            getServerCounters(cfTest)
            ' With no length reported, httpHelp runs and cfTest becomes "A". Its length of 1 then
            ' always takes the failure branch below without the message box. The box appears only
            ' when cfTest is empty.
            If flObject(mtChannel).bFileLenChars < 1 Then
                httpHelp(fileURL, mtChannel)
                cfTest = "A"
            End If

            If cfTest.Length < 3 Then
                If cfTest.Length < 1 Then WfMessageBox("The connection failed", MsgBoxStyle.OkOnly, "+Tools")
                httpClientDispose(mtChannel)
                flObject(mtChannel).bStatus = -2
            Else

                ' Normalising "UTF-8" to "UTF8" lets the later checks find either spelling.
                If InStr(1, cfTest, "UTF-8", vbTextCompare) > 0 Then cfTest = Replace(cfTest, "UTF-8", "UTF8", 1, -1, vbTextCompare)

                ' Both format keys are tried. The order of preference depends on whether fnPtr
                ' slot 3 is 7.
                If fnPtr(mtChannel, 3) = 7 Then
                    i = InStr(1, cfTest, "loFileFormat=", vbTextCompare)
                    If i = 0 Then i = InStr(1, cfTest, "TMFileFormat=", vbTextCompare)
                Else
                    i = InStr(1, cfTest, "TMFileFormat=", vbTextCompare)
                    If i = 0 Then i = InStr(1, cfTest, "loFileFormat=", vbTextCompare)
                End If
                ' Both keys are 13 characters long, so i+12 points at the "=" and the 19-character
                ' window starts there.
                If i > 0 Then i = i + 12

                If i = 0 Then
                    ' Without a format key, the first characters of cfTest are overwritten with an
                    ' encoding name so the window from position 1 finds it. "IsUnicode=3" writes
                    ' "UNICODEBE", which then matches "Unicode" and gives bUnicode 2.
                    If InStr(1, cfTest, "IsUnicode=1", vbTextCompare) > 0 Then Mid(cfTest, 1, 9) = "ANSI" : i = 1
                    If InStr(1, cfTest, "IsUnicode=2", vbTextCompare) > 0 Then Mid(cfTest, 1, 9) = "UNICODE" : i = 1
                    If InStr(1, cfTest, "IsUnicode=3", vbTextCompare) > 0 Then Mid(cfTest, 1, 9) = "UNICODEBE" : i = 1
                    If InStr(1, cfTest, "IsUnicode=4", vbTextCompare) > 0 Then Mid(cfTest, 1, 9) = "UTF8" : i = 1
                End If

                ' With neither key present, UNICODE is assumed.
                If i = 0 Then i = 1 : Mid(cfTest, 1, 9) = "UNICODE"

                If i > 0 Then
                    ' The tests run in sequence, so a later match wins: UTF8 over Unicode over
                    ' ANSI.
                    If InStr(1, Mid(cfTest, i, 19), "ANSI", vbTextCompare) > 0 Then flObject(mtChannel).bUnicode = 1
                    If InStr(1, Mid(cfTest, i, 19), "Unicode", vbTextCompare) + InStr(1, Mid(cfTest, i, 9), "16", vbTextCompare) > 0 Then flObject(mtChannel).bUnicode = 2
                    If InStr(1, Mid(cfTest, i, 19), "UTF8", vbTextCompare) + InStr(1, Mid(cfTest, i, 9), "UTF-8", vbTextCompare) > 0 Then flObject(mtChannel).bUnicode = 3
                End If
                fileDetails(mtChannel) = cfTest

                ' The reported length is halved for the two-byte encoding.
                If flObject(mtChannel).bUnicode = 2 Then flObject(mtChannel).bFileLenChars /= 2

                ' Column setup is skipped for channel type 5. Type 7 gets 6 columns, the rest get
                ' 11, and nCol entries 0 to 6 are cleared.
                If Not fnPtr(mtChannel, 3) = 5 Then
                    If fnPtr(mtChannel, 3) = 7 Then
                        dgvColumnCount(mtChannel) = 6
                    Else
                        dgvColumnCount(mtChannel) = 11
                    End If
                    For i = 0 To 6
                        nCol(mtChannel, i) = ""
                    Next
                End If

            End If

        End If

        blockEvents = blockEventState : isGridBusy = isGridBusyState

        savedEOF = flObject(mtChannel).bFileLenChars
        savedGridCntLines = fnPtr(mtChannel, 7)

    End Sub


    ''' <summary>
    ''' Decides between ANSI and UTF-8 for the stream on fileChannel, recording the name in
    ''' fileDetails(1). Streams under 20 bytes are set to bUnicode 1. If no UTF-8 evidence is found,
    ''' bUnicode is left unchanged.
    ''' </summary>
    Public Sub isFileUTF8()
        Dim max_scan As Integer = 120000, str As String = "", ptr As Long, ptr2 As Integer, scanSize As Integer, scanCount As Integer
        Dim lastChunk As Boolean

        ptr = flObject(fileChannel).bStream.Length
        fileDetails(1) = "ANSI"
        If ptr < 20 Then flObject(fileChannel).bUnicode = 1 : Exit Sub

        scanCount = 0
        ' Scanning begins at byte 3, so the first three bytes are never examined. At most 50
        ' chunks of 120000 bytes are read.
        ptr = 3
        scanSize = max_scan

        While (scanCount < 50)

            flObject(fileChannel).bRead.BaseStream.Seek(ptr, SeekOrigin.Begin)

            ' The final chunk stops two bytes short of the end. For a 100-byte stream, scanSize
            ' becomes 95 and bytes 3 to 97 are read.
            If ptr + scanSize > flObject(fileChannel).bStream.Length Then scanSize = flObject(fileChannel).bStream.Length - ptr - 2 : lastChunk = True
            If scanSize < 1 Then scanSize = 1

            str = (System.Text.Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(scanSize)))

            ' An XML declaration counts as UTF-8 when "UTF-8" or "UTF8" appears within 15
            ' characters after "encoding". Otherwise isStringUTF8 judges the chunk.
            Dim i = InStr(str, "ml versio") : ptr2 = 0
            If i = 0 Then i = InStr(str, "<xml ")
            If i > 0 Then i = InStr(i, str, "encoding", vbTextCompare)
            If i > 0 Then
                ptr2 = InStr(i, str, "UTF-8", vbTextCompare)
            Else
                ptr2 = 0
            End If
            If ptr2 = 0 And i > 0 Then ptr2 = InStr(i, str, "UTF8", vbTextCompare)
            If ptr2 > 0 And ptr2 > i And ptr2 < i + 15 Then
                flObject(fileChannel).bUnicode = 3
                fileDetails(1) = "UTF-8"
                Exit Sub
            End If

            If isStringUTF8(str) Then flObject(fileChannel).bUnicode = 3 : fileDetails(1) = "UTF-8" : Exit Sub

            If lastChunk Or ptr + scanSize > flObject(fileChannel).bStream.Length Then Exit While
            ptr += scanSize

            scanCount += 1

        End While

    End Sub


    ''' <summary>
    ''' Closes the current channel if it is open, then tries an exclusive read/write open. Only an
    ''' IOException yields True and sets bStatus to -2. Other exceptions fall through to False.
    ''' </summary>
    Private Function IsFileOpen(file As FileInfo) As Boolean

        Dim stream As FileStream = Nothing

        If flObject(fileChannel).bStatus > 0 Then closeBinaryFile()

        Try
            stream = file.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            stream.Close()
        Catch ex As Exception
            If TypeOf ex Is IOException Then
                flObject(fileChannel).bStatus = -2
                If Not stream Is Nothing Then
                    stream.Close() : stream = Nothing
                End If
                Return True
            End If
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Builds a signature of up to about 30 code characters in strBuild3, which is cleared first. A
    ''' line-pointer suffix is appended when linePtr is positive. An empty segment leaves strBuild3
    ''' empty.
    ''' </summary>
    Public Sub SegmentSignatureTM(theSeg As String, linePtr As Long)
        Dim value As Double, limit As Integer, i As Integer

        Try
            strBuild3.Length = 0

            If Len(theSeg) < 1 Then Exit Sub

            If languageFamily(0) = 3 Then
                Dim lenseg_lm = Len(theSeg)
                ' Both nested conditions test the same length, so limit is 1 for up to 29
                ' characters and 3 otherwise.
                limit = 1 : If lenseg_lm > 29 Then limit = 2 : If lenseg_lm > 29 Then limit = 3

                For i = 1 To lenseg_lm Step limit
                    value = 0
                    If segHasNumbers Then
                        If InStr(listOfNumbers, Mid(theSeg, i, 1)) > 0 Then value = 800
                    End If
                    If value = 800 Then
                        While InStr(listOfNonLetters & listOfNumbers, Mid(theSeg, i, 1)) > 0
                            i = i + 1 : If i >= lenseg_lm Then Exit While
                        End While
                    Else
                        value = AscW(Mid(theSeg, i, 1))
                        ' Characters below code 13056 are skipped, so in this branch only higher
                        ' code points and digit runs produce codes.
                        While (value < 13056 And value > -24577)
                            i = i + 1 : If i >= lenseg_lm Then Exit While
                            value = AscW(Mid(theSeg, i, 1))
                        End While
                        While InStr(listOfLetters, Mid(theSeg, i, 1), vbTextCompare) > 0
                            i = i + 1 : If i >= lenseg_lm Then Exit While
                        End While
                    End If
                    ' Codes are folded into the 36..32699 range before the offset of 14 is added.
                    If value < 0 Then value = Math.Abs(value) Mod 32700
                    If value > 32700 Then value = value Mod 32700
                    If value < 36 Then value += 36
                    strBuild3.Append(ChrW(value + 14))
                    If strBuild3.Length > 29 Then Exit For
                Next
            Else
                Dim wordArray() As String = Split(theSeg, " ")
                For Each word As String In wordArray
                    limit = word.Length
                    If limit > 0 Then
                        If segHasNumbers Then
                            ' When segHasNumbers is set, a word starting with a digit adds nothing
                            ' to the signature.
                            If (listOfNumbers.IndexOf(word.Chars(0))) > -1 Then value = 800 Else value = 0
                        Else
                            value = 0
                        End If
                        If value = 0 Then
                            ' Hashes up to three leading characters into 1..26. For "ab", 97 Mod
                            ' 26 + 1 = 20, then (20*98) Mod 26 + 1 = 11, and ChrW(25) is appended.
                            value = (AscW(word) Mod 26) + 1
                            If limit < 3 Then
                                If limit > 1 Then value = (value * AscW(word.Chars(1)) Mod 26) + 1
                            Else
                                value = (value * AscW(word.Chars(1)) Mod 26) + 1
                                value = (value * AscW(word.Chars(2)) Mod 26) + 1
                            End If
                            strBuild3.Append(ChrW(value Mod 32700 + 14))
                        End If
                    End If
                    ' i counts words, so at most 30 words are hashed.
                    i += 1 : If i > 29 Then Exit For
                Next
            End If

            ' Signatures shorter than two characters get one extra code built from up to four
            ' leading characters.
            If strBuild3.Length < 2 Then
                value = (AscW((Mid(theSeg, 1, 1))) Mod 26) + 1
                If Len(theSeg) > 1 Then value = (value * (AscW(Mid(theSeg, 2, 1)) Mod 26)) + 1
                If Len(theSeg) > 3 Then
                    value = value * (AscW(Mid(theSeg, 3, 1)) Mod 26) + 1
                    value = value * (AscW(Mid(theSeg, 4, 1)) Mod 26) + 1
                ElseIf Len(theSeg) > 2 Then
                    value = value * (AscW(Mid(theSeg, 3, 1)) Mod 26) + 1
                End If
                strBuild3.Append(ChrW(value Mod 32700 + 14))
            End If
            If (linePtr) < 1 Then Exit Sub

            ' Very large pointers get a fixed ChrW(1) suffix instead of encoded digits.
            If linePtr > 2070929933L Then strBuild3.Append(ChrW(1) & "āā") : Exit Sub

            If strBuild3.Length > 100 Then limit = (strBuild3.Length * 256) + 100 Else limit = (strBuild3.Length * 256) + theSeg.Length

            ' The pointer is split base 65501. For 70000, hi is 1 and lo is 4499, giving ChrW(34)
            ' and ChrW(4532).
            Dim hi_lp As Double = linePtr \ 65501, lo_lp As Double = linePtr Mod 65501

            strBuild3.Append(ChrW(1) & ChrW(hi_lp + 33) & ChrW(lo_lp + 33) & ChrW(limit))

        Catch ex As Exception
            ' An error is only reported, so strBuild3 may hold a partial signature.
            debugReport("segmentSignature()", "")
        End Try

    End Sub


End Module
