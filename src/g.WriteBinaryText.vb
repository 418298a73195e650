' Normalizes text before output and writes it to files opened on numbered channels, or to a remote
' service, through the shared flObject, fileChannel and strBuild1 state.
' SimpleQuotesDashesApostrophes, separateTags and separatePtxTags rewrite a ByRef string in place,
' and listReplaceChars does the character replacement for them. writeBinaryText is the single
' write path: a negative channel status sends text to writeTUsIntoWFS, otherwise it seeks to a
' character offset and writes UTF-16 or UTF-8 bytes. closeBinaryFile releases the channel's
' reader, writer and stream, and findIniParam and trimWhiteSpaces are standalone string helpers.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Text
Imports PlusTools.M1

Partial Public Module g

    '-----------------------------------------------------------------------
    '    Simplify quote marks, dashes and non-breaking spaces
    '-----------------------------------------------------------------------
    Public Sub SimpleQuotesDashesApostrophes(ByRef strT As String)
        Dim i, j, k, m As Integer

        ' A non-breaking space becomes a plain space, and the space this leaves just inside a
        ' Chr(171)/Chr(187) quotation mark is then removed.
        If strT.IndexOf(Chr(160)) > -1 Then
            strT = Replace(strT, Chr(160), " ")
            ' trying to avoid a space following a quotation mark...
            If InStr(strT, Chr(171) & " ") > 0 Then strT = Replace(strT, Chr(171) & " ", Chr(171))
            If InStr(strT, " " & Chr(187)) > 0 Then strT = Replace(strT, " " & Chr(187), Chr(187))
        End If

        If strT.IndexOf(Chr(146)) > -1 Then
            ' separate math 'prime' from apostrophe
            i = InStr(strT, Chr(145))
            k = 0
            Do While i > 0
                ' j is the next closing mark and m the next carriage return, both at or after the
                ' opening mark i.
                j = InStr(i, strT, Chr(146))
                m = InStr(i, strT, vbCr)
                If j < 1 Then Exit Do
                ' When there is no later CR, m is set just past j, so the pair still counts as
                ' being on one line.
                If m = 0 Then m = j + 1
                ' A pair becomes two double quotes only if the closing mark lies after the opening
                ' one and before the next CR. Example: opening at 3, closing at 8, CR at 20
                ' converts both; a CR at 5 gives m < j, so nothing changes and the search moves on
                ' from 4.
                If j > i And m > j Then
                    Mid(strT, i, 1) = Chr(34)
                    Mid(strT, j, 1) = Chr(34)
                    i = j + 1
                Else
                    i = i + 1
                End If
                ' The search for the next opening mark starts after the current one or after the
                ' converted pair, and k caps the loop at 1000 passes.
                i = InStr(i, strT, Chr(145))
                k = k + 1
                If k > 999 Then Exit Do
            Loop

            k = 0
            ' Every closing mark left unpaired is turned into an apostrophe one at a time, at most
            ' 1000 times.
            Do While InStr(strT, Chr(146)) > 0
                ' The Mid statement overwrites only the single character at the found position, so
                ' the string length stays the same.
                Mid(strT, InStr(strT, Chr(146))) = "'"
                k = k + 1
                If k > 999 Then Exit Do
            Loop
        End If

        ' The scan only checks whether any listed quote is present; one listReplaceChars call then
        ' replaces all of them, so the loop stops at the first hit.
        For Each char1 As Char In strT
            If listOfQuotes.IndexOf(char1) > -1 Then
                listReplaceChars(strT, listOfQuotes, Chr(34))
                Exit For
            End If
        Next

        ' Both dash codes become a hyphen, and any closing mark still left after the capped loop,
        ' or a backtick, becomes an apostrophe.
        If strT.IndexOf(Chr(150)) > -1 Or strT.IndexOf(Chr(151)) > -1 Then listReplaceChars(strT, Chr(150) & Chr(151), "-")
        If strT.IndexOf(Chr(146)) > -1 Or strT.IndexOf("`"c) > -1 Then listReplaceChars(strT, Chr(146) & "`", "'")

    End Sub

    '-----------------------------------------------------------------------
    '    Replace
    '-----------------------------------------------------------------------
    Public Sub listReplaceChars(ByRef hayStack As String, allNeedles As String, Optional repChar As String = "")

        ' A Nothing input comes back as an empty string.
        If hayStack Is Nothing Then hayStack = "" : Exit Sub

        ' The whole needle string is first replaced as one unit, then each of its characters on
        ' its own. Example: needles Chr(150)&Chr(151) with "-" turns each dash, alone or paired,
        ' into "-".
        If hayStack.IndexOf(allNeedles) > -1 Then hayStack = hayStack.Replace(allNeedles, repChar)
        For Each char1 As Char In allNeedles
            If hayStack.IndexOf(char1) > -1 Then
                hayStack = hayStack.Replace(CStr(char1), repChar)
            End If
        Next
    End Sub

    '-----------------------------------------------------------------------
    '    Detaching &tA; &tB; ... tags
    '-----------------------------------------------------------------------
    Public Sub separateTags(ByRef strT As String)
        Dim AscN As Integer

        ' Tags are tried in letter order from &tA; onward, and the loop stops at the first letter
        ' that is missing, so &tC; is not padded if &tB; is absent.
        For AscN = 1 To 256
            If strT.IndexOf("&t" & Chr(64 + AscN) & ";") > -1 Then
                ' With a count of 1, only the first occurrence of each tag gets padded with
                ' spaces. Example: "x&tA;y&tB;z" becomes "x &tA; y &tB; z".
                strT = Replace(strT, "&t" & Chr(64 + AscN) & ";", " &t" & Chr(64 + AscN) & "; ", 1)
            Else
                Exit For
            End If
        Next

        ' The padding can create doubled spaces, so they are collapsed through
        ' StripMultipleSpaces, and the ends are trimmed last.
        If strT.IndexOf("  ") > -1 Then StripMultipleSpaces(strT)
        strT = strT.Trim
    End Sub

    '-----------------------------------------------------------------------
    '    Separate text from PTXs
    '-----------------------------------------------------------------------
    Public Sub separatePtxTags(ByRef strT As String)
        ' Only the first lessThan and the first moreThan get a space on their outer side.
        If strT.IndexOf(lessThan) > -1 Then
            strT = Replace(strT, lessThan, " " & lessThan, 1)
            strT = Replace(strT, moreThan, moreThan & " ", 1)
        End If
        If strT.IndexOf("  ") > -1 Then
            ' The count of 1 collapses only the first double space before trimming.
            strT = Replace(strT, "  ", " ", 1).Trim
        Else
            strT = strT.Trim
        End If
    End Sub

    '-----------------------------------------------------------------------
    '    Record 1st cache (head of the file), [2] last cache (foot) and [3] toc-cusses
    '-----------------------------------------------------------------------
    Public Sub recordCache()
        ' Only channels 0 to 7 are cached.
        If fileChannel > 7 Then Exit Sub
        ' Each cache slot pair holds the block text and a key made of Str(pointer) and
        ' Str(channel). Slots 0/1 take the first block, slots 2/3 a block that starts within
        ' fileBlockSize of the end, and slots 4/5 any other block.
        If flObject(fileChannel).bBlockPointer = 0 Then
            dataBlockCache(0) = dataBlock
            dataBlockCache(1) = Str(flObject(fileChannel).bBlockPointer) + Str(fileChannel)
        ElseIf flObject(fileChannel).bBlockPointer > (flObject(fileChannel).bFileLenChars - fileBlockSize) Then
            dataBlockCache(2) = dataBlock
            dataBlockCache(3) = Str(flObject(fileChannel).bBlockPointer) + Str(fileChannel)
        Else
            dataBlockCache(4) = dataBlock
            dataBlockCache(5) = Str(flObject(fileChannel).bBlockPointer) + Str(fileChannel)
        End If
    End Sub

    Public Sub writeTUsIntoWFS(theString As String)
        Dim wfsCommand As Integer = 10

        If strBuild1 Is Nothing Then strBuild1 = New System.Text.StringBuilder("")

        ' Text is sent only for job 11 over a live HTTP client; otherwise any buffered text is
        ' dropped.
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or theJob <> 11 Then
            strBuild1.Length = 0
            Exit Sub
        End If

        ' Command 52 replaces the default 10 only when fnPtr(9, 3) is 7 and more than 10
        ' characters are already buffered.
        If theJob = 11 And strBuild1.Length > 10 And fnPtr(9, 3) >= 6 Then
            If fnPtr(9, 3) = 7 Then wfsCommand = 52 Else wfsCommand = 10
        End If

        ' When the channel writes through the builder, the buffered text replaces the argument.
        ' The builder is then cleared so it can collect the outgoing lines.
        If writeBuilder(fileChannel) Then theString = strBuild1.ToString
        strBuild1.Length = 0

        catTool.singleParagraphs(theString, False, True)
        ' Lines of three characters or fewer are skipped. Kept lines are sent in batches once the
        ' buffer passes 28000 characters, with a 500 ms pause after each post.
        For Each tuLine As String In Split(theString, vbCr)
            If VB.Len(tuLine) > 3 Then
                strBuild1.Append(tuLine & vbCr)
                If strBuild1.Length > 28000 Then
                    postCommandWFR(wfsCommand, strBuild1.ToString)
                    waitMilliSeconds(500, False)
                    strBuild1.Length = 0
                End If
            End If
        Next
        ' The remainder is sent only if it holds more than 10 characters.
        If strBuild1.Length > 10 Then
            postCommandWFR(wfsCommand, strBuild1.ToString)
            waitMilliSeconds(500, False)
            strBuild1.Length = 0
        End If

    End Sub

    '-----------------------------------------------------------------------
    '    Standardized text writing routine for all formats
    '-----------------------------------------------------------------------
    Public Sub writeBinaryText(ByRef theOffset As Long, ByRef theString As String, Optional updateOffsetToEnd As Boolean = False)
        Dim textLen As Long = 0
        Dim newLength As Boolean = False

        If theString Is Nothing Then theString = ""

        ' A negative status marks a remote channel, so the text goes to writeTUsIntoWFS and the
        ' offset is left as it is.
        If flObject(fileChannel).bStatus < 0 Then
            writeTUsIntoWFS(theString)
            Exit Sub
        End If

        If theOffset < 0 Or flObject(fileChannel).bStatus < 1 Then Exit Sub

        Try
            If flObject(fileChannel).bWrite Is Nothing Then
                flObject(fileChannel).bStatus = 0 : Exit Sub
            End If

            ' textLen here is only the character count used to decide whether the write extends
            ' past the recorded file length.
            If writeBuilder(fileChannel) Then
                textLen = strBuild1.Length
            Else
                textLen = theString.Length
            End If

            If theOffset + textLen > flObject(fileChannel).bFileLenChars Then newLength = True

            ' An even bUnicode value selects UTF-16, where the byte position is (offset + BOM
            ' bytes / 2) * 2. Example: offset 10 with a 2-byte BOM seeks to byte 22.
            If flObject(fileChannel).bUnicode Mod 2 = 0 Then
                If theOffset < 0 Then theOffset = 0
                textLen = theOffset + CInt(flObject(fileChannel).bBomSize / 2)
                textLen = textLen * 2
                flObject(fileChannel).bWrite.BaseStream.Seek(textLen, IO.SeekOrigin.Begin)
                If writeBuilder(fileChannel) Then
                    If strBuild1 Is Nothing Then strBuild1 = New System.Text.StringBuilder("")
                    flObject(fileChannel).bWrite.Write(System.Text.Encoding.Unicode.GetBytes(strBuild1.ToString))
                    If updateOffsetToEnd Then theOffset = theOffset + strBuild1.Length
                Else
                    If theString = vbNullString Then theString = ""
                    ' An empty string exits here, before the flush and the length update.
                    If theString.Length < 1 Then Exit Sub
                    flObject(fileChannel).bWrite.Write(System.Text.Encoding.Unicode.GetBytes(theString))
                    ' In UTF-16 the offset advances by characters.
                    If updateOffsetToEnd Then theOffset = theOffset + theString.Length
                End If
            Else
                ' unicode UTF-8
                If theOffset < 0 Then theOffset = 0
                If writeBuilder(fileChannel) Then
                    If strBuild1 Is Nothing Then
                        Exit Sub
                    Else
                        If strBuild1.Length < 1 Then Exit Sub
                        ' UTF16toUTF8 is called for its effect on byteArray1, and those are the
                        ' bytes written below.
                        UTF16toUTF8(strBuild1.ToString)
                    End If
                Else
                    If theString = vbNullString Then theString = ""
                    If theString.Length < 1 Then Exit Sub
                    UTF16toUTF8(theString)
                End If

                ' In UTF-8 the offset is used directly as a byte position after the BOM. Example:
                ' offset 100 with a 3-byte BOM seeks to byte 103, and updateOffsetToEnd then adds
                ' the encoded byte count, not the character count.
                textLen = theOffset + flObject(fileChannel).bBomSize
                flObject(fileChannel).bWrite.BaseStream.Seek(textLen, IO.SeekOrigin.Begin)
                flObject(fileChannel).bWrite.Write(byteArray1)

                If updateOffsetToEnd Then theOffset = theOffset + byteArray1.Length
            End If

            flObject(fileChannel).bWrite.BaseStream.Flush()
            flObject(fileChannel).bWrite.Flush()
        Catch ex As Exception
            debugReport("writeBinaryText", ex.ToString)
            flObject(fileChannel).bStatus = 0
        End Try

        '  block for updating byte count
        If newLength Then
            ' When fnPtr(fileChannel, 3) is 5, the length comes from the in-memory dataBlock;
            ' otherwise it comes from the stream's byte length.
            If fnPtr(fileChannel, 3) = 5 Then
                flObject(fileChannel).bFileLenChars = dataBlock.Length
            Else
                flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length
            End If

            If flObject(fileChannel).bUnicode Mod 2 = 0 Then
                ' For UTF-16 the byte length is halved to keep bFileLenChars in characters.
                flObject(fileChannel).bFileLenChars = CLng(flObject(fileChannel).bFileLenChars / 2)
            End If
        End If
    End Sub

    '-----------------------------------------------------------------------
    '    Stream close
    '-----------------------------------------------------------------------
    Public Sub closeBinaryFile()

        ' For a URI, only the remote connection on the disk channel is closed, and only when its
        ' status is -1; no local streams are touched.
        If InStr(fileName(fileChannel, 0), "://") > 0 Then  ' It's a URI
            mtChannel = getFileNumberToDisk()
            If flObject(mtChannel).bHttpClient IsNot Nothing Then
                If flObject(mtChannel).bStatus = -1 Then
                    DisconnectWFR()
                End If
            End If
            Exit Sub
        End If

        ' The reader, writer and stream each close in their own Try, so a failure on one still
        ' lets the others be released.
        Try
            If flObject(fileChannel).bRead IsNot Nothing Then
                flObject(fileChannel).bRead.Close()
                flObject(fileChannel).bRead.Dispose()
                flObject(fileChannel).bRead = Nothing
            End If
        Catch ex As Exception
            debugReport("closeBinaryFile", ex.ToString)
        End Try

        Try
            If flObject(fileChannel).bWrite IsNot Nothing Then
                flObject(fileChannel).bWrite.Close()
                flObject(fileChannel).bWrite.Dispose()
                flObject(fileChannel).bWrite = Nothing
            End If
        Catch ex As Exception
            debugReport("closeBinaryFile", ex.ToString)
        End Try

        Try
            If flObject(fileChannel).bStream IsNot Nothing Then
                flObject(fileChannel).bStream.Close()
                flObject(fileChannel).bStream.Dispose()
                flObject(fileChannel).bStream = Nothing
            End If
        Catch ex As Exception
            debugReport("closeBinaryFile", ex.ToString)
        End Try

        ' Status 0 marks the channel as closed, and writeBinaryText will then refuse to write to
        ' it.
        flObject(fileChannel).bStatus = 0

    End Sub


    '-----------------------------------------------------------------------
    '    Find an ini parameter and return it value
    '    closingChars => closing char (since "]" does not reckon alone with ":", X
    '   closing chars(specially marker) must be introduced in pairs with "="
    '-----------------------------------------------------------------------
    Public Function findIniParam(theText As String, theParam As String, Optional closingChars As String = "") As String
        Dim pos1, pos2, rightAdj As Integer
        Dim adjText As String = ""

        If theText Is Nothing Then Return ""

        Try
            rightAdj = 1
            ' Only the first occurrence of theParam is used.
            pos1 = InStr(theText, theParam)
            If pos1 < 1 Then
                Return ""
            Else
                ' rightAdj drops to 0 when closingChars is empty or is found within "]})>", so a
                ' bracket right after the name can end the value at once.
                If "]})>".IndexOf(closingChars) > -1 Then rightAdj = 0
                If VB.Len(closingChars) > 0 Then
                    ' The first closing character is tried, then the second and third as
                    ' fallbacks. After that come CR, LF and finally the end of the text.
                    pos2 = InStr(pos1 + VB.Len(theParam) + rightAdj, theText, Mid(closingChars, 1, 1))  ' rackets
                    If pos2 = 0 And VB.Len(closingChars) > 1 Then
                        pos2 = InStr(pos1 + VB.Len(theParam), theText, Mid(closingChars, 2, 1)) ' equal sign
                    End If
                    If pos2 = 0 And VB.Len(closingChars) > 2 Then
                        pos2 = InStr(pos1 + VB.Len(theParam), theText, Mid(closingChars, 3, 1)) ' space
                    End If
                End If
                If pos2 = 0 Then pos2 = InStr(pos1, theText, vbCr)
                If pos2 = 0 Then pos2 = InStr(pos1, theText, vbLf)
                If pos2 < pos1 Then pos2 = VB.Len(theText) + 1

                If pos2 > VB.Len(theParam) Then
                    ' The value runs from just after the name up to the terminator. Example:
                    ' "[size=12]" with "]" gives pos1 2 and pos2 9, so Mid(6, 3) is "=12".
                    adjText = Mid(theText, pos1 + VB.Len(theParam), pos2 - pos1 - VB.Len(theParam))
                    If VB.Len(closingChars) > 0 Then
                        ' Up to two leading characters found in "=" plus closingChars are removed,
                        ' so "=12" becomes "12". With no closingChars, the "=" is kept.
                        If InStr("=" + closingChars, Mid(adjText, 1, 1)) > 0 Then adjText = Mid(adjText, 2)
                        If InStr("=" + closingChars, Mid(adjText, 1, 1)) > 0 Then adjText = Mid(adjText, 2)
                    End If
                    If adjText Is Nothing Then adjText = ""
                    Return adjText
                Else
                    Return ""
                End If
            End If
        Catch
            ' Any exception yields an empty string.
            Return ""
        End Try
    End Function

    '-----------------------------------------------------------------------
    '    Trim white spaces from both sides
    '-----------------------------------------------------------------------
    Public Sub trimWhiteSpaces(ByRef theText As String, Optional addWhiteSpaces As String = "", Optional theDirection As Integer = 0)

        If theText Is Nothing Then theText = ""
        If theText.Length < 1 Then Exit Sub

        ' With direction 0 and at most one extra character, a single Trim over allWhite is done.
        ' The extra character sits in slot 9 only for this call, and the slot is then set back to
        ' ChrW(&H2694).
        If theDirection = 0 And addWhiteSpaces.Length < 2 Then
            If addWhiteSpaces.Length = 1 Then
                allWhite(9) = addWhiteSpaces
                theText = theText.Trim(allWhite)
                allWhite(9) = ChrW(&H2694)
            Else
                theText = theText.Trim(allWhite)
            End If
            Exit Sub
        End If

        ' Direction 0 or positive trims the right side, and direction 0 or negative trims the
        ' left, so direction 0 with two or more extra characters trims both sides.
        If theDirection > -1 Then   'right
            If addWhiteSpaces.Length > 0 Then
                addWhiteSpaces = addWhiteSpaces + listOfWhiteSpaces
                ' Trimming stops while one character is left, so text made only of white space
                ' keeps its first character.
                Do While addWhiteSpaces.IndexOf(theText.Substring(theText.Length - 1)) > -1 And theText.Length > 1
                    theText = theText.Substring(0, theText.Length - 1)
                Loop
            ElseIf theDirection = 0 Then
                If listOfWhiteSpaces.IndexOf(theText.Substring(theText.Length - 1)) > -1 Then
                    theText = theText.Trim(allWhite)
                    Exit Sub
                End If
            Else
                Do While InStr(listOfWhiteSpaces, theText.Substring(theText.Length - 1)) > 0 And theText.Length > 1
                    theText = theText.Substring(0, theText.Length - 1)
                Loop
            End If
        End If

        ' The left trim uses the same rules: the extra characters are added to listOfWhiteSpaces,
        ' and at least one character is kept.
        If theDirection < 1 Then   'left
            If addWhiteSpaces.Length > 0 Then
                Do While InStr(listOfWhiteSpaces + addWhiteSpaces, theText.Substring(0, 1)) > 0 And theText.Length > 1
                    theText = theText.Substring(1)
                Loop
            Else
                Do While InStr(listOfWhiteSpaces, theText.Substring(0, 1)) > 0 And theText.Length > 1
                    theText = theText.Substring(1)
                Loop
            End If
        End If
    End Sub

End Module
