Partial Public Module M1
    ' File, block and entry I/O: entry parsing (WFC text lines, TMX/TBX entries, XLIFF units), file
    ' names, channel state push/pop, remote WFS updates, and small safe helpers.

    ' Offsets (0-based, inside the entry) and lengths of the fields found by the last split, so a
    ' changed field can be put back in place (insertFieldIntoTU).
    Private ioFieldPos(40) As Integer
    Private ioFieldLen(40) As Integer

    ' What pushFileVariables keeps per slot beside the channel tables.
    Private Structure ioSavedState
        Public channel As Integer
        Public dataBlock As String
        Public singleBlock As String
        Public singleBlockPtr As String
        Public thisEntry As String
        Public thisLinePtr As Long
        Public tuFields() As String
        Public utf8Delta As Integer
        Public isLastBlock As Boolean
        Public startEntryTag As String
        Public endEntryTag As String
        Public startOfSeg As String
        Public fileBlockSize As Long
        Public tuSourceIdx As Integer
        Public tuTargetIdx As Integer
        Public dgvRowCount As Integer
        Public linePtr(,) As Long
    End Structure
    Private ioSaved(22) As ioSavedState

#Region "entries"

    ''' <summary>
    ''' Decides whether an entry is shown and, with splitFields, splits it into tuFields.
    ''' 0 = nothing to show (blank, header, malformed), 1 = valid line, 2 = valid entry whose
    ''' languages are not the file's pair (kept by reorganize/delete, not shown),
    ''' 3 = entry of a filtered single block (Chr(3) pointer marker) read while no filter is on.
    ''' </summary>
    Function lineStatusAndSplit(ByVal theEntry As String, ByVal splitFields As Boolean) As Integer
        Dim k As Integer
        Dim hasMarker As Boolean
        If theEntry Is Nothing Then Return 0
        k = InStr(theEntry, ChrW(3))
        If k > 0 Then
            hasMarker = True
            theEntry = Mid(theEntry, 1, k - 1)
        End If
        If theEntry.Trim(allWhite).Length < 1 Then Return 0

        If fnPtr(fileChannel, 5) <> 0 Or fnPtr(fileChannel, 3) = 5 Then
            k = ioSplitXmlEntry(theEntry, splitFields)
        Else
            k = ioSplitTextLine(theEntry, splitFields)
        End If
        If k = 1 And hasMarker And FilterIsApplied(fileChannel) = 0 Then k = 3
        ' The fetch of a filter (processFile job 6) keeps the lines given status 3.
        If k = 1 And FilterIsApplied(fileChannel) = 2 And theJob = 6 AndAlso filterPicksEntry() Then k = 3
        Return k
    End Function

    ''' <summary>Splits any entry (tab line or XML entry) into tuFields, without status checks.</summary>
    Sub simpleSplitAnyLineToFields(ByVal theLine As String)
        If theLine Is Nothing Then theLine = ""
        If InStr(theLine, "<") > 0 And InStr(theLine, "</") > 0 And theLine.TrimStart(allWhite).StartsWith("<") Then
            ioSplitXmlEntry(theLine, True)
        Else
            ioSplitTextLine(theLine, True)
        End If
    End Sub

    ' WFC text line: tab-separated fields. TM (types 1, 6): date, user, usage, source language,
    ' source, target language, target, properties. Glossary (2, 7): source, target, descriptions.
    Private Function ioSplitTextLine(ByVal theLine As String, ByVal splitFields As Boolean) As Integer
        Dim f() As String
        Dim i, p As Integer
        Dim isGlossary As Boolean = fnPtr(fileChannel, 3) = 2 Or fnPtr(fileChannel, 3) = 7 Or fnPtr(fileChannel, 3) = 4

        ' Line ends are not part of the last field.
        Do While theLine.Length > 0 AndAlso (theLine.EndsWith(vbCr) Or theLine.EndsWith(vbLf))
            theLine = Mid(theLine, 1, theLine.Length - 1)
        Loop
        p = 0
        Do While p < theLine.Length AndAlso (theLine.Chars(p) = vbCr Or theLine.Chars(p) = vbLf)
            p += 1
        Loop
        f = Split(Mid(theLine, p + 1), vbTab)

        If splitFields Then
            resetStringArray(tuFields, Math.Max(f.Length - 1, Math.Max(13, dgvColumnCount(fileChannel))), False)
            For i = 0 To f.Length - 1
                tuFields(i) = f(i)
                If i <= UBound(ioFieldPos) Then
                    ioFieldPos(i) = p : ioFieldLen(i) = f(i).Length
                    If i <= 21 Then xCol(10, i) = p
                End If
                p += f(i).Length + 1
            Next
            For i = f.Length To UBound(ioFieldPos)
                ioFieldPos(i) = -1 : ioFieldLen(i) = 0
            Next
        End If

        ' The header line has "%" (TM) or "!" (glossary) fields.
        If (InStr(f(0), "%") = 1 Or InStr(f(0), "!") = 1) And f.Length > 2 Then
            If InStr(f(1), "%") = 1 Or InStr(f(1), "!") = 1 Or InStr(theLine, vbTab & "%L=") > 0 Or InStr(theLine, vbTab & "!L=") > 0 Then Return 0
        End If

        If isGlossary Then
            If f(0).Trim(allWhite).Length < 1 And (f.Length < 2 OrElse f(1).Trim(allWhite).Length < 1) Then Return 0
            Return 1
        End If

        If f.Length < 5 Then Return 0
        If f(4).Trim(allWhite).Length < 1 And (f.Length < 7 OrElse f(6).Trim(allWhite).Length < 1) Then Return 0
        If Not ioLanguageFits(f(3), flObject(fileChannel).bSourceLang) Then Return 2
        If f.Length > 5 AndAlso Not ioLanguageFits(f(5), flObject(fileChannel).bTargetLang) Then Return 2
        Return 1
    End Function

    ' A language code fits the file's when either is unknown or the first languageTolerance
    ' characters (2 at least) match, case-insensitively.
    Private Function ioLanguageFits(ByVal entryLang As String, ByVal fileLang As String) As Boolean
        Dim n As Integer = languageTolerance
        If entryLang Is Nothing Then entryLang = ""
        If fileLang Is Nothing Then fileLang = ""
        entryLang = entryLang.Trim(allWhite)
        If entryLang.Length < 2 Or fileLang.Length < 2 Or InStr(1, fileLang, "xx", CompareMethod.Text) = 1 Then Return True
        If n < 2 Then n = 2
        Return StrComp(Mid(entryLang, 1, n), Mid(fileLang, 1, n), CompareMethod.Text) = 0
    End Function

    ' XML entries: XLIFF trans-unit (type 5: id, source, target), TMX tu (WFC layout: date,
    ' user, usage, source language, source, target language, target, properties) or TBX entry
    ' (source term, target term, description, entry id, source language, target language).
    Private Function ioSplitXmlEntry(ByVal theEntry As String, ByVal splitFields As Boolean) As Integer
        Dim i As Integer
        Dim status As Integer = 1

        If splitFields Then
            resetStringArray(tuFields, Math.Max(13, dgvColumnCount(fileChannel)), False)
            For i = 0 To UBound(ioFieldPos)
                ioFieldPos(i) = -1 : ioFieldLen(i) = 0
            Next
            For i = 0 To 21
                xCol(10, i) = 0
            Next
        End If

        If InStr(1, theEntry, "<trans-unit", CompareMethod.Text) > 0 Then
            If InStr(1, theEntry, "<source", CompareMethod.Text) = 0 Then Return 0
            ioXmlField(theEntry, "<trans-unit", " id=", 0, splitFields)
            ioXmlField(theEntry, "<source", "", 1, splitFields)
            ioXmlField(theEntry, "<target", "", 2, splitFields)
            ' Untranslatable units stay in the file but are not shown.
            If InStr(1, Mid(theEntry, 1, InStr(theEntry, ">")), "untranslatable", CompareMethod.Text) > 0 Then Return 0
            Return 1
        End If

        If InStr(1, theEntry, "<tu", CompareMethod.Text) > 0 And InStr(1, theEntry, "<tuv", CompareMethod.Text) > 0 Then
            Dim tuHead As String = ioOpenTag(theEntry, 1, "<tu")
            Dim tuvPos() As Integer = ioLangBlocks(theEntry, "<tuv")
            Dim src, trg As Integer
            If tuvPos.Length < 1 Then Return 0
            ioPickPair(theEntry, tuvPos, src, trg, status)
            If splitFields Then
                Dim d As String = ioAttribute(tuHead, "changedate")
                If d.Length < 8 Then d = ioAttribute(tuHead, "creationdate")
                If d.Length >= 15 Then d = Mid(d, 1, 8) & "~" & Mid(d, 10, 6)
                tuFields(0) = d
                tuFields(1) = ioAttribute(tuHead, "changeid")
                If tuFields(1).Length < 1 Then tuFields(1) = ioAttribute(tuHead, "creationid")
                tuFields(2) = ioAttribute(tuHead, "usagecount")
                tuFields(3) = ioAttribute(ioOpenTag(theEntry, src, "<tuv"), "lang")
                ioXmlFieldFrom(theEntry, src, "<seg", 4)
                If trg > 0 Then
                    tuFields(5) = ioAttribute(ioOpenTag(theEntry, trg, "<tuv"), "lang")
                    ioXmlFieldFrom(theEntry, trg, "<seg", 6)
                End If
                ' The chosen properties go to the fields after the target, each to its column (nCol).
                For n As Integer = 7 To 10
                    i = InStr(1, theEntry, nCol(fileChannel, n), CompareMethod.Text)
                    If Len(nCol(fileChannel, n)) > 0 And i > 0 Then ioXmlFieldFrom(theEntry, i, "<prop", n)
                Next
            End If
            If trg = 0 Then status = 0
            Return status
        End If

        If InStr(1, theEntry, "<termEntry", CompareMethod.Text) + InStr(1, theEntry, "<conceptEntry", CompareMethod.Text) > 0 Then
            Dim langTag As String = "<langSet"
            If InStr(1, theEntry, "<langSec", CompareMethod.Text) > 0 Then langTag = "<langSec"
            Dim lsPos() As Integer = ioLangBlocks(theEntry, langTag)
            Dim src, trg As Integer
            If lsPos.Length < 1 Then Return 0
            ioPickPair(theEntry, lsPos, src, trg, status)
            If splitFields Then
                ioXmlFieldFrom(theEntry, src, "<term", 0)
                If trg > 0 Then ioXmlFieldFrom(theEntry, trg, "<term", 1)
                tuFields(3) = ioAttribute(ioOpenTag(theEntry, 1, "<termEntry") & ioOpenTag(theEntry, 1, "<conceptEntry"), "id")
                tuFields(4) = ioAttribute(ioOpenTag(theEntry, src, langTag), "lang")
                If trg > 0 Then tuFields(5) = ioAttribute(ioOpenTag(theEntry, trg, langTag), "lang")
                ' The chosen descriptions go to their columns (nCol), from 2 on.
                For n As Integer = 2 To 5
                    i = InStr(1, theEntry, nCol(fileChannel, n), CompareMethod.Text)
                    If Len(nCol(fileChannel, n)) > 0 And i > 0 Then ioXmlFieldFrom(theEntry, i, "<descrip", n)
                Next
            End If
            If trg = 0 Then status = 0
            Return status
        End If
        Return 0
    End Function

    ' Opening tag theTag (e.g. "<tu", not "<tuv") at or after fromPos, "" when there is none.
    Private Function ioOpenTag(ByVal theText As String, ByVal fromPos As Integer, ByVal theTag As String) As String
        Dim p, e As Integer
        If fromPos < 1 Then fromPos = 1
        p = InStr(fromPos, theText, theTag, CompareMethod.Text)
        Do While p > 0 AndAlso " >/".IndexOf(Mid(theText, p + theTag.Length, 1)) < 0
            p = InStr(p + 1, theText, theTag, CompareMethod.Text)
        Loop
        If p < 1 Then Return ""
        e = InStr(p, theText, ">")
        If e < 1 Then Return ""
        Return Mid(theText, p, e - p + 1)
    End Function

    ' Start positions of the language blocks (tuv, langSet, langSec) of an entry.
    Private Function ioLangBlocks(ByVal theEntry As String, ByVal theTag As String) As Integer()
        Dim l As New System.Collections.Generic.List(Of Integer)
        Dim p As Integer = InStr(1, theEntry, theTag, CompareMethod.Text)
        Do While p > 0
            l.Add(p)
            p = InStr(p + theTag.Length, theEntry, theTag, CompareMethod.Text)
        Loop
        Return l.ToArray
    End Function

    ' Source block = the one in the file's source language (else the first), target = the one in
    ' the target language (else the next one). status 2 when the languages are not the file's.
    Private Sub ioPickPair(ByVal theEntry As String, ByVal blocks() As Integer, ByRef src As Integer, ByRef trg As Integer, ByRef status As Integer)
        Dim i As Integer
        Dim lng As String
        src = 0 : trg = 0
        For i = 0 To blocks.Length - 1
            lng = ioAttribute(Mid(theEntry, blocks(i), InStr(blocks(i), theEntry, ">") - blocks(i) + 1), "lang")
            If src = 0 AndAlso Len(flObject(fileChannel).bSourceLang) > 1 AndAlso ioLanguageFits(lng, flObject(fileChannel).bSourceLang) AndAlso
                StrComp(Mid(lng, 1, 2), Mid(flObject(fileChannel).bSourceLang, 1, 2), CompareMethod.Text) = 0 Then
                src = blocks(i)
            ElseIf trg = 0 AndAlso Len(flObject(fileChannel).bTargetLang) > 1 AndAlso
                StrComp(Mid(lng, 1, 2), Mid(flObject(fileChannel).bTargetLang, 1, 2), CompareMethod.Text) = 0 Then
                trg = blocks(i)
            End If
        Next
        status = 1
        If src = 0 Or trg = 0 Then
            ' Languages unknown, or not the pair of the file: first two blocks in their order.
            If Len(flObject(fileChannel).bSourceLang) > 1 And InStr(1, flObject(fileChannel).bSourceLang, "xx", CompareMethod.Text) = 0 Then status = 2
            src = blocks(0)
            trg = 0
            If blocks.Length > 1 Then trg = blocks(1)
        End If
    End Sub

    ' Value of an attribute (any namespace prefix, e.g. xml:lang) in an opening tag.
    Private Function ioAttribute(ByVal theTag As String, ByVal attrName As String) As String
        Dim p As Integer
        Dim v As String
        If theTag Is Nothing Then Return ""
        p = InStr(1, theTag, attrName & "=", CompareMethod.Text)
        Do While p > 1 AndAlso " :".IndexOf(Mid(theTag, p - 1, 1)) < 0
            p = InStr(p + 1, theTag, attrName & "=", CompareMethod.Text)
        Loop
        If p < 1 Then Return ""
        v = Mid(theTag, p + attrName.Length + 1)
        If v.Length < 1 Then Return ""
        If v.StartsWith("""") Or v.StartsWith("'") Then
            Dim q As String = Mid(v, 1, 1)
            v = Mid(v, 2)
            truncateStr(v, q)
        Else
            truncateStr(v, " ")
            truncateStr(v, ">")
        End If
        Return v
    End Function

    ' Inner text of the first element theTag of the entry into tuFields(idx) (or its attribute
    ' attr for an opening tag), with its place kept for insertFieldIntoTU.
    Private Sub ioXmlField(ByVal theEntry As String, ByVal theTag As String, ByVal attr As String, ByVal idx As Integer, ByVal splitFields As Boolean)
        Dim p As Integer = InStr(1, theEntry, theTag, CompareMethod.Text)
        If p < 1 Or Not splitFields Then Exit Sub
        If attr.Length > 0 Then
            tuFields(idx) = ioAttribute(Mid(theEntry, p, InStr(p, theEntry, ">") - p + 1), attr.Trim.TrimEnd("="c))
            Exit Sub
        End If
        ioXmlFieldFrom(theEntry, p, theTag, idx)
    End Sub

    Private Sub ioXmlFieldFrom(ByVal theEntry As String, ByVal fromPos As Integer, ByVal theTag As String, ByVal idx As Integer)
        Dim p, q, e As Integer
        p = InStr(fromPos, theEntry, theTag, CompareMethod.Text)
        ' "<term" must not match "<termEntry" and "<seg" not "<segment".
        Do While p > 0 AndAlso " >/".IndexOf(Mid(theEntry, p + theTag.Length, 1)) < 0
            p = InStr(p + 1, theEntry, theTag, CompareMethod.Text)
        Loop
        If p < 1 Then Exit Sub
        q = InStr(p, theEntry, ">")
        If q < 1 Then Exit Sub
        If Mid(theEntry, q - 1, 1) = "/" Then
            tuFields(idx) = ""
            ioFieldPos(idx) = -1
            Exit Sub
        End If
        e = InStr(q, theEntry, "</" & Mid(theTag, 2) & ">", CompareMethod.Text)
        If e < 1 Then Exit Sub
        tuFields(idx) = Mid(theEntry, q + 1, e - q - 1)
        If idx <= UBound(ioFieldPos) Then
            ioFieldPos(idx) = q : ioFieldLen(idx) = e - q - 1
            If idx <= 21 Then xCol(10, idx) = q
        End If
    End Sub

    ''' <summary>Rebuilds thisEntry after tuFields(fieldIdx) was changed, keeping everything else.</summary>
    Function insertFieldIntoTU(ByVal fieldIdx As Integer) As String
        Dim newText As String = tuFields(fieldIdx)
        If newText Is Nothing Then newText = ""
        If fieldIdx <= UBound(ioFieldPos) AndAlso ioFieldPos(fieldIdx) >= 0 AndAlso ioFieldPos(fieldIdx) + ioFieldLen(fieldIdx) <= thisEntry.Length Then
            Dim p As Integer = ioFieldPos(fieldIdx)
            Dim oldLen As Integer = ioFieldLen(fieldIdx)
            ' The fields after this one move with it, so a second field can be put back too.
            For i As Integer = 0 To UBound(ioFieldPos)
                If ioFieldPos(i) > p Then ioFieldPos(i) += newText.Length - oldLen
            Next
            ioFieldLen(fieldIdx) = newText.Length
            Return Mid(thisEntry, 1, p) & newText & Mid(thisEntry, p + oldLen + 1)
        End If
        If fnPtr(fileChannel, 5) = 0 And fnPtr(fileChannel, 3) <> 5 Then
            ' A text line without that field yet: the line is joined again with its line end.
            Dim eol As String = ""
            Dim t As String = thisEntry
            Do While t.Length > 0 AndAlso (t.EndsWith(vbCr) Or t.EndsWith(vbLf))
                eol = Mid(t, t.Length) & eol
                t = Mid(t, 1, t.Length - 1)
            Loop
            Dim f() As String = Split(t, vbTab)
            If fieldIdx > UBound(f) Then ReDim Preserve f(fieldIdx)
            f(fieldIdx) = newText
            Return Join(f, vbTab) & eol
        End If
        If fnPtr(fileChannel, 3) = 5 And fieldIdx = tuTargetIdx Then
            Dim p As Integer = InStr(1, thisEntry, "</source>", CompareMethod.Text)
            If p > 0 Then Return Mid(thisEntry, 1, p + 8) & vbCrLf & "<target>" & newText & "</target>" & Mid(thisEntry, p + 9)
        End If
        Return thisEntry
    End Function

    ''' <summary>Puts newTargetAsSeenInBrowser into thisEntry as its target.</summary>
    Sub insertTargetIntoThisEntry()
        If newTargetAsSeenInBrowser Is Nothing Then newTargetAsSeenInBrowser = ""
        If thisEntry Is Nothing Then thisEntry = ""
        lineStatusAndSplit(thisEntry, True)
        tuFields(tuTargetIdx) = newTargetAsSeenInBrowser
        thisEntry = insertFieldIntoTU(tuTargetIdx)
    End Sub

    ''' <summary>Writes thisEntry over thisEntryBeforeEdit in dataBlock and in the file.</summary>
    Sub updateLineInBlockAndDisk()
        Dim k As Integer
        Dim oldLen, newLen As Integer
        Dim filePos As Long
        Dim pad As String
        If thisEntry Is Nothing Or thisEntryBeforeEdit Is Nothing Then Exit Sub
        If StrComp(thisEntry, thisEntryBeforeEdit, CompareMethod.Binary) = 0 Then Exit Sub

        k = InStr(dataBlock, thisEntryBeforeEdit)
        If k = 0 Then Exit Sub
        dataBlock = Mid(dataBlock, 1, k - 1) & thisEntry & Mid(dataBlock, k + thisEntryBeforeEdit.Length)

        If fnPtr(fileChannel, 3) = 5 Then
            ' Progress: a unit given its first target counts its source characters as translated
            ' and leaves the untranslated ones; a target emptied again counts back.
            k = Math.Sign(grabPairedTag(thisEntry, "<target", 0, 1, True).Trim.Length) - Math.Sign(grabPairedTag(thisEntryBeforeEdit, "<target", 0, 1, True).Trim.Length)
            catTranslatedChars += k * Len(convertHTML2Text(grabPairedTag(thisEntry, "<source", 0, 1, True)))
            catEmptyTargets -= k
            ' XLIFF is one block: the whole block is written back.
            singleBlock = dataBlock
            catBlockIsDirty = 1
            saveBlockIfneeded(False)
        ElseIf InStr(fileName(fileChannel, 0), "://") > 0 Then
            updateInWFS(thisEntryBeforeEdit, thisEntry, False)
            If entriesToAdd.Length > 0 Then
                If fnPtr(fileChannel, 6) <> 0 Then k = 52 Else k = 10
                postCommandWFR(k, entriesToAdd) : entriesToAdd = ""
            End If
        ElseIf FilterIsApplied(fileChannel) > 0 Then
            singleBlock = dataBlock
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
        Else
            ' Same room or less: written in place, padded with spaces. Longer: the old entry is
            ' blanked and the new one goes to the end of the file, or before </body> in XML.
            oldLen = thisEntryBeforeEdit.Length + diffUTF16toUTF8(thisEntryBeforeEdit)
            newLen = thisEntry.Length + diffUTF16toUTF8(thisEntry)
            filePos = thisLinePtr
            If newLen <= oldLen Then
                pad = thisEntry
                Dim eolPos As Integer = pad.Length
                Do While eolPos > 0 AndAlso (Mid(pad, eolPos, 1) = vbCr Or Mid(pad, eolPos, 1) = vbLf)
                    eolPos -= 1
                Loop
                pad = Mid(pad, 1, eolPos) & Space(oldLen - newLen) & Mid(pad, eolPos + 1)
                writeBinaryText(filePos, pad, False)
            Else
                pad = Space(oldLen)
                writeBinaryText(filePos, pad, False)
                filePos = flObject(fileChannel).bFileLenChars - flObject(fileChannel).bBomSize / (2 - flObject(fileChannel).bUnicode Mod 2)
                pad = thisEntry
                If Not pad.EndsWith(vbLf) Then pad &= fileEOL(fileChannel)
                If fnPtr(fileChannel, 5) = 1 Then
                    ' as an insert goes; insertLineAtPointer leaves the file's tail in thisEntry
                    thisEntryBeforeEdit = thisEntry
                    Solnorix.insertLineAtPointer(pad, filePos)
                    thisEntry = thisEntryBeforeEdit
                Else
                    writeBinaryText(filePos, pad, False)
                End If
            End If
        End If
        thisEntryBeforeEdit = thisEntry
    End Sub

    ''' <summary>Loads the unit of the current grid row (fnPtr(ch, 0)) into thisEntry and tuFields.</summary>
    Function goGetOneTU() As Boolean
        Dim row As Integer = fnPtr(fileChannel, 0)
        Dim dgv As System.Windows.Forms.DataGridView = Solnorix.DGV
        If row < 0 OrElse row >= dgv.Rows.Count OrElse dgv.Rows(row).Tag Is Nothing Then
            thisEntry = ""
            Return False
        End If
        thisEntry = dgv.Rows(row).Tag.ToString
        thisLinePtr = linePtr(row, 0)
        If linePtr(row, 1) > 0 Then fnPtr(fileChannel, 9) = linePtr(row, 1)
        If fnPtr(fileChannel, 3) = 5 Then thisEntryXlfIdx = catTool.getCatIdxMarker(thisEntry)
        If lineStatusAndSplit(thisEntry, True) = 0 Then Return False
        thisEntryBeforeEdit = thisEntry
        Return True
    End Function

    ''' <summary>Reads the XLIFF unit named by a row tag (a unit, or its id marker) into tuFields.</summary>
    Sub getXlfTU(ByVal rowTag As String, ByRef idField As Integer)
        Dim p, e As Integer
        Dim theTU As String = rowTag
        If rowTag Is Nothing Then rowTag = ""
        If InStr(rowTag, "</trans-unit>") = 0 Then
            ' A marker such as <trans-unit id="7" is looked up in the block.
            theTU = ""
            p = InStr(dataBlock, catTool.getCatIdxMarker(rowTag))
            If p = 0 And thisEntryXlfIdx IsNot Nothing Then p = InStr(dataBlock, thisEntryXlfIdx)
            If p > 0 Then
                e = InStr(p, dataBlock, "</trans-unit>")
                If e > 0 Then theTU = Mid(dataBlock, p, e - p + 13)
            End If
        End If
        If theTU Is Nothing OrElse theTU.Length < 1 Then theTU = thisEntry
        lineStatusAndSplit(theTU, True)
        idField = 0
    End Sub

    ''' <summary>
    ''' Segments every Word paragraph of a re-segmented text (from startPos) into units, appending
    ''' the result to strBuild0; text between paragraphs is kept as skeleton comments.
    ''' </summary>
    Sub loopToCollectAllSegments(ByRef theText As String, ByVal startPos As Integer)
        Dim p, s, e As Integer
        Dim onePar As String
        Dim segmented As String = ""
        If strBuild0 Is Nothing Then strBuild0 = New System.Text.StringBuilder("")
        If startPos < 1 Then startPos = 1
        p = startPos
        Do While p <= theText.Length
            s = InStr(p, theText, "<w:p", CompareMethod.Binary)
            ' Only the paragraph tag itself, not <w:pPr> and the like.
            Do While s > 0 AndAlso " >".IndexOf(Mid(theText, s + 4, 1)) < 0
                s = InStr(s + 4, theText, "<w:p", CompareMethod.Binary)
            Loop
            If s > 0 Then e = InStr(s, theText, "</w:p>", CompareMethod.Binary) Else e = 0
            If s = 0 Or e = 0 Then
                If p <= theText.Length Then strBuild0.Append("<!--WFX" & Mid(theText, p) & "XFW-->")
                Exit Do
            End If
            If s > p Then strBuild0.Append("<!--WFX" & Mid(theText, p, s - p) & "XFW-->")
            onePar = Mid(theText, s, e + 6 - s)
            segmented = ""
            catTool.segmentOpenXml(onePar, segmented)
            strBuild0.Append(segmented)
            p = e + 6
        Loop
    End Sub

    ''' <summary>
    ''' Splits a TMX tu (or a WFC line) into tuFields and the column offsets xCol(10, *), and
    ''' returns the unit as a WFC TM line. ignoreLastCol is set to 1 when the unit converted.
    ''' </summary>
    Function splitTMXGetColsAndWfcTxt(ByVal theTU As String, ByRef ignoreLastCol As Integer) As String
        Dim st As Integer
        Dim i As Integer
        ignoreLastCol = 0
        If theTU Is Nothing Then Return ""
        If theTU.TrimStart(allWhite).StartsWith("<") Then
            st = ioSplitXmlEntry(theTU, True)
        Else
            st = ioSplitTextLine(theTU, True)
        End If
        If st = 0 Then
            If InStr(1, theTU, "<tu", CompareMethod.Text) > 0 Then tuMalFormed += 1
            Return ""
        End If
        If st = 2 Then tuLngError += 1
        For i = 0 To 6
            If tuFields(i) Is Nothing Then tuFields(i) = ""
        Next
        ' A text line starts with its date: a <tu> without one gets the time of the conversion.
        If tuFields(0).Length < 1 Then tuFields(0) = Format(Now(), "yyyyMMdd~HHmmss")
        ignoreLastCol = 1
        Dim s As String = tuFields(0)
        For i = 1 To 10
            If i > 6 AndAlso Len(tuFields(i)) = 0 Then Exit For
            s &= vbTab & ioOneLine(tuFields(i))
        Next
        Return s & vbCrLf
    End Function

    ''' <summary>Same for a TBX entry: returns a WFC glossary line (source, target, description).</summary>
    Function splitTBXGetColsAndWfcTxt(ByVal theEntry As String, ByRef ignoreLastCol As Integer) As String
        Dim st As Integer
        ignoreLastCol = 0
        If theEntry Is Nothing Then Return ""
        st = ioSplitXmlEntry(theEntry, True)
        If st = 0 Then
            tuMalFormed += 1
            Return ""
        End If
        If st = 2 Then tuLngError += 1
        ignoreLastCol = 1
        Return ioOneLine(tuFields(0)) & vbTab & ioOneLine(tuFields(1)) & vbTab & ioOneLine(tuFields(2)) & vbCrLf
    End Function

    ' XML text of a field as it goes into a tab line: entities decoded, no tabs or line breaks.
    Private Function ioOneLine(ByVal theText As String) As String
        If theText Is Nothing Then Return ""
        Return unescapeCodes(theText.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " "))
    End Function

    ''' <summary>Trims white space and empty trailing fields of an entry or header line.</summary>
    Sub trimTU(ByRef theTU As String)
        If theTU Is Nothing Then theTU = "" : Exit Sub
        theTU = theTU.Trim(allWhite)
    End Sub

    ''' <summary>
    ''' Redundancy key of the current unit into strBuild3: 9 characters from the MD5 of its source
    ''' (and target with redSourceTarget), case-folded unless redCase, digits dropped unless redNumbers.
    ''' </summary>
    Sub segmentMD5()
        Dim key As String
        Dim i As Integer
        Dim hash() As Byte
        strBuild3.Length = 0
        If tuFields Is Nothing OrElse tuSourceIdx > UBound(tuFields) Then Exit Sub
        key = tuFields(tuSourceIdx)
        If key Is Nothing Then key = ""
        If redSourceTarget And tuTargetIdx <= UBound(tuFields) Then key &= vbTab & tuFields(tuTargetIdx)
        key = key.Trim(allWhite)
        If Not redCase Then key = key.ToLower
        If Not redNumbers Then key = System.Text.RegularExpressions.Regex.Replace(key, "[0-9]", "")
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            hash = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
        End Using
        ' Characters from 256 on: never a space, a control character or a marker.
        For i = 0 To 8
            strBuild3.Append(ChrW(256 + hash(i)))
        Next
    End Sub

    ''' <summary>
    ''' Passes a TM index hit on to WeHaveAHit, records where it is in the TM file and adds a unit
    ''' that scored to catListOfTMmatches: 111 - score on three digits (best first once sorted),
    ''' the target, vbEtx, the unit line, vbEot.
    ''' </summary>
    Sub wrapWeHaveAHit(ByVal tmUnit As String, ByVal filePos As Long)
        findPosInFile = filePos
        catTool.WeHaveAHit(tmUnit)
        If catScore < 1 Or Len(catProposedTarget) < 1 Then Exit Sub
        catListOfTMmatches &= Format(111 - catScore, "000") & catProposedTarget & vbEtx & tmUnit & vbEot
        catFoundTUs += 1
        If catScore > catTopRatedTU Then catTopRatedTU = catScore
    End Sub

#End Region

#Region "files and blocks"

    ''' <summary>
    ''' Normalizes a path for fileName(ch, 0) and fills the parts of fileChannel: 1 name with
    ''' extension, 2 folder, 3 name, 4 extension (with its dot). Less than 2 characters: no document.
    ''' </summary>
    Function makeFileName(ByVal pathFile As String) As String
        Dim i, p As Integer
        If pathFile Is Nothing Then pathFile = ""
        pathFile = pathFile.Trim(allWhite).Trim(""""c)
        For i = 1 To 4
            fileName(fileChannel, i) = ""
        Next
        If pathFile.Length < 2 Then Return ""
        p = Math.Max(InStrRev(pathFile, "\"), InStrRev(pathFile, "/"))
        fileName(fileChannel, 2) = Mid(pathFile, 1, p)
        fileName(fileChannel, 1) = Mid(pathFile, p + 1)
        i = InStrRev(fileName(fileChannel, 1), ".")
        If i > 1 Then
            fileName(fileChannel, 3) = Mid(fileName(fileChannel, 1), 1, i - 1)
            fileName(fileChannel, 4) = Mid(fileName(fileChannel, 1), i)
        Else
            fileName(fileChannel, 3) = fileName(fileChannel, 1)
        End If
        Return pathFile
    End Function

    ''' <summary>Filter cache file of a data file: beside it (.flt), or in applicationDir for a remote file (.wfstm).</summary>
    Function makeFltFileName(ByVal pathFile As String) As String
        If pathFile Is Nothing Then Return ""
        If pathFile.Length < 2 Then Return ""
        If InStr(pathFile, "://") > 0 Then
            Dim n As String = pathFile
            Dim k As Integer = InStr(n, "@")
            If k > 0 Then n = Mid(n, k + 1) Else n = Mid(n, InStr(n, "://") + 3)
            Return applicationDir & makeValidFileName(n) & ".wfstm"
        End If
        Return pathFile & ".flt"
    End Function

    ''' <summary>Shortens a path to maxLen characters for display, with "..." in the middle.</summary>
    Function shortPathFile(ByVal pathFile As String, ByVal maxLen As Integer) As String
        Dim k As Integer
        If pathFile Is Nothing Then Return ""
        ' A password in a server address is never shown.
        k = InStr(pathFile, "@")
        If k > 0 And InStr(pathFile, "://") > 0 Then
            Dim c As Integer = InStr(InStr(pathFile, "://") + 3, pathFile, ":")
            If c > 0 And c < k Then pathFile = Mid(pathFile, 1, c - 1) & Mid(pathFile, k)
        End If
        If maxLen < 5 Or pathFile.Length <= maxLen Then Return pathFile
        k = (maxLen - 3) \ 2
        Return Mid(pathFile, 1, k) & "..." & Mid(pathFile, pathFile.Length - (maxLen - 3 - k) + 1)
    End Function

    ''' <summary>
    ''' Creates the output file of a job on channel 9. The arguments are a file extension and the
    ''' kind of output, in either order: ".tmp" = a temporary copy beside the file, replacing it at
    ''' the end; ".clip" = the clipboard file (or an export file when no extension is given);
    ''' ".txt" = the text conversion of an XML file; "" with ".txt" as the other argument = the XML
    ''' conversion (.tmx/.tbx) of a text file. False when the file cannot be created.
    ''' </summary>
    Function createTMPfile(ByVal nameOrExt As String, ByVal extOrName As String) As Boolean
        Dim ext, kind, target As String
        Dim keepChannel As Integer = fileChannel
        Dim srcPath As String = fileName(fileChannel, 0)
        If nameOrExt Is Nothing Then nameOrExt = ""
        If extOrName Is Nothing Then extOrName = ""
        kind = extOrName.ToLower : ext = nameOrExt.ToLower
        If kind <> ".tmp" And kind <> ".clip" And kind <> ".txt" And kind <> "" Then
            kind = nameOrExt.ToLower : ext = extOrName.ToLower
        End If
        If srcPath Is Nothing Or Len(srcPath) < 2 Then Return False

        Select Case kind
            Case ".tmp"
                target = fileName(fileChannel, 2) & fileName(fileChannel, 3) & ".tmp"
            Case ".clip"
                If ext.Length > 0 Then
                    target = applicationDir & "Clipboard.tmp"
                Else
                    If exportCSV Then ext = ".csv" Else ext = ".txt"
                    target = fileName(fileChannel, 2) & fileName(fileChannel, 3) & "_export" & ext
                End If
            Case ".txt"
                ' x.tmx gives x.tmx.txt
                target = srcPath & ".txt"
                ext = ".txt"
            Case Else
                ' text to XML: x.tmx.txt gives x.tmx, x.txt gives x.tmx (x.tbx for a glossary)
                If fnPtr(fileChannel, 6) <> 0 Then ext = ".tbx" Else ext = ".tmx"
                target = srcPath
                If InStr(1, Right(target, 8), ext & ".txt", CompareMethod.Text) > 0 Then
                    target = Mid(target, 1, target.Length - 4)
                Else
                    target = fileName(fileChannel, 2) & fileName(fileChannel, 3) & ext
                End If
        End Select
        If StrComp(target, srcPath, CompareMethod.Text) = 0 Then Return False

        ' Channel 9 takes the output file; its type flags follow the output extension.
        fileChannel = 9
        closeBinaryFile()
        ' An earlier output is deleted; only one that could not be deleted refuses the job.
        fileExists(target, True)
        If fileExists(target, False) Then
            fileChannel = keepChannel
            WfMessageBox("Cannot write~~" & target, MsgBoxStyle.OkOnly, "+Tools")
            Return False
        End If
        fileName(9, 0) = makeFileName(target)
        If ext = ".tmx" Or ext = ".tbx" Then
            fnPtr(9, 5) = 1
            If ext = ".tbx" Then fnPtr(9, 6) = 1 : fnPtr(9, 3) = 4 Else fnPtr(9, 6) = 0 : fnPtr(9, 3) = 3
        ElseIf ext = ".txt" Or ext = ".csv" Then
            fnPtr(9, 5) = 0
            fnPtr(9, 6) = fnPtr(keepChannel, 6)
            If fnPtr(keepChannel, 6) <> 0 Then fnPtr(9, 3) = 2 Else fnPtr(9, 3) = 1
        End If
        fnPtr(9, 7) = 0
        fileEOL(9) = vbCrLf
        flObject(9).bSourceLang = flObject(keepChannel).bSourceLang
        flObject(9).bTargetLang = flObject(keepChannel).bTargetLang
        flObject(9).b2SrcLng = flObject(keepChannel).b2SrcLng
        flObject(9).b2TrgLng = flObject(keepChannel).b2TrgLng
        flObject(9).bUnicode = 3
        flObject(9).bBomSize = 3
        flObject(9).bBlockPointer = 0
        flObject(9).bStatus = 0
        openBinaryFile(True)
        createTMPfile = flObject(9).bStatus > 0
        fileChannel = keepChannel
    End Function

    ''' <summary>Writes the changed block back when catBlockIsDirty is set, then clears the flag.</summary>
    Sub saveBlockIfneeded(ByVal askUser As Boolean)
        If catBlockIsDirty < 1 Then Exit Sub
        If Len(fileName(fileChannel, 0)) < 2 Or dataBlock Is Nothing Then catBlockIsDirty = 0 : Exit Sub
        If fnPtr(fileChannel, 3) = 5 Then
            If dataBlock.Length < 10 Then dataBlock = singleBlock
            If dataBlock Is Nothing OrElse dataBlock.Length < 10 Then catBlockIsDirty = 0 : Exit Sub
            singleBlock = dataBlock
            updateXlfCounters(dataBlock)
            reWriteBinaryFile()
        ElseIf FilterIsApplied(fileChannel) > 0 Then
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
        Else
            Dim p As Long = flObject(fileChannel).bBlockPointer
            writeBinaryText(p, dataBlock, False)
        End If
        ' The user is told when the file could not be written.
        If askUser And flObject(fileChannel).bStatus = 0 And InStr(fileName(fileChannel, 0), "://") = 0 Then
            WfMessageBox("The file could not be saved:~~" & shortPathFile(fileName(fileChannel, 0), 80), MsgBoxStyle.OkOnly, "+Tools")
        End If
        catLastSave = Now.Minute
        catBlockIsDirty = 0
    End Sub

    ''' <summary>Parses the header line of a WFC .txt TM/glossary (date, user, languages, entries).</summary>
    Sub getTXTheaderDetails()
        Dim firstLine As String = dataBlock
        Dim f() As String
        If firstLine Is Nothing Then Exit Sub
        trimWhiteSpaces(firstLine, "", 0)
        truncateStr(firstLine, vbLf)
        truncateStr(firstLine, vbCr)
        If InStr(firstLine, "%") <> 1 And InStr(firstLine, "!") <> 1 Then
            ' No header: the file's user is the current user.
            fileDetails(2) = ""
            fileName(fileChannel, 5) = fileUserInitials
            Exit Sub
        End If
        ' Fields as updateTxtHeader writes them: date, user, S=, source, L=, target, M=, title.
        listReplaceChars(firstLine, "%!", "")
        f = Split(firstLine, vbTab)
        ReDim Preserve f(7)
        For i As Integer = 0 To 7
            If f(i) Is Nothing Then f(i) = ""
            f(i) = f(i).Trim(allWhite)
        Next
        fileDetails(2) = f(0)
        fileDetails(3) = f(7)
        If f(1).Length > 0 Then fileName(fileChannel, 5) = f(1) Else fileName(fileChannel, 5) = fileUserInitials
        If f(3).Length > 1 And InStr(f(3), "=") = 0 Then flObject(fileChannel).bSourceLang = f(3)
        If f(5).Length > 1 And InStr(f(5), "=") = 0 Then flObject(fileChannel).bTargetLang = f(5)
        If InStr(f(4), "L=") = 1 And fnPtr(fileChannel, 7) < 1 Then fnPtr(fileChannel, 7) = safeIntVal(Mid(f(4), 3))
        If InStr(f(6), "M=") = 1 Then fnPtr(fileChannel, 8) = safeIntVal(Mid(f(6), 3))
        flObject(fileChannel).b2SrcLng = Mid(flObject(fileChannel).bSourceLang, 1, 2)
        flObject(fileChannel).b2TrgLng = Mid(flObject(fileChannel).bTargetLang, 1, 2)
    End Sub

#End Region

#Region "channel state"

    ''' <summary>
    ''' Saves the state of the current channel into slot (a spare channel index): the per-channel
    ''' tables are copied to the slot's row; with fullCopy the block, entry and page as well.
    ''' popFileVariables(slot) restores it.
    ''' </summary>
    Sub pushFileVariables(ByVal slot As Integer, Optional ByVal fullCopy As Boolean = True)
        Dim ch As Integer = fileChannel
        If slot < 0 Or slot > 22 Then Exit Sub
        ioSaved(slot).channel = ch
        If slot <> ch Then ioCopyChannel(ch, slot, True)
        If fullCopy Then
            With ioSaved(slot)
                .dataBlock = dataBlock
                .singleBlock = singleBlock
                .singleBlockPtr = singleBlockPtr
                .thisEntry = thisEntry
                .thisLinePtr = thisLinePtr
                If tuFields IsNot Nothing Then .tuFields = CType(tuFields.Clone, String()) Else .tuFields = Nothing
                .utf8Delta = utf8Delta
                .isLastBlock = isLastBlock
                .startEntryTag = startEntryTag
                .endEntryTag = endEntryTag
                .startOfSeg = startOfSeg
                .fileBlockSize = fileBlockSize
                .tuSourceIdx = tuSourceIdx
                .tuTargetIdx = tuTargetIdx
                .dgvRowCount = dgvRowCount
                .linePtr = CType(linePtr.Clone, Long(,))
            End With
        Else
            ioSaved(slot).linePtr = Nothing
        End If
    End Sub

    ''' <summary>Restores what pushFileVariables(slot) saved, into the current channel.</summary>
    Sub popFileVariables(ByVal slot As Integer, Optional ByVal fullCopy As Boolean = True)
        Dim ch As Integer = fileChannel
        If slot < 0 Or slot > 22 Then Exit Sub
        If slot <> ch Then ioCopyChannel(slot, ch, False)
        If fullCopy And ioSaved(slot).linePtr IsNot Nothing Then
            With ioSaved(slot)
                dataBlock = .dataBlock
                singleBlock = .singleBlock
                singleBlockPtr = .singleBlockPtr
                thisEntry = .thisEntry
                thisLinePtr = .thisLinePtr
                If .tuFields IsNot Nothing Then tuFields = CType(.tuFields.Clone, String())
                utf8Delta = .utf8Delta
                isLastBlock = .isLastBlock
                startEntryTag = .startEntryTag
                endEntryTag = .endEntryTag
                startOfSeg = .startOfSeg
                fileBlockSize = .fileBlockSize
                tuSourceIdx = .tuSourceIdx
                tuTargetIdx = .tuTargetIdx
                dgvRowCount = .dgvRowCount
                linePtr = CType(.linePtr.Clone, Long(,))
            End With
        End If
    End Sub

    ' Copies one channel's rows of the per-channel tables. The open streams stay with their
    ' channel: on a restore only the block pointers come back.
    Private Sub ioCopyChannel(ByVal fromCh As Integer, ByVal toCh As Integer, ByVal wholeObject As Boolean)
        Dim i As Integer
        For i = 0 To 11 : fnPtr(toCh, i) = fnPtr(fromCh, i) : Next
        For i = 0 To 6 : fileName(toCh, i) = fileName(fromCh, i) : Next
        For i = 0 To 21 : xCol(toCh, i) = xCol(fromCh, i) : nCol(toCh, i) = nCol(fromCh, i) : Next
        For i = 0 To 5 : findFilter(toCh, i) = findFilter(fromCh, i) : Next
        If wholeObject Then
            flObject(toCh) = flObject(fromCh)
        Else
            flObject(toCh).bBlockPointer = flObject(fromCh).bBlockPointer
            flObject(toCh).bNextBlockPointer = flObject(fromCh).bNextBlockPointer
        End If
        findText(toCh) = findText(fromCh)
        findConc(toCh) = findConc(fromCh)
        findCase(toCh) = findCase(fromCh)
        findWW(toCh) = findWW(fromCh)
        findConcExact(toCh) = findConcExact(fromCh)
        findSelected(toCh) = findSelected(fromCh)
        replaceRegex(toCh) = replaceRegex(fromCh)
        typeOfFilter(toCh) = typeOfFilter(fromCh)
        FilterIsApplied(toCh) = FilterIsApplied(fromCh)
        doReplaceIdx(toCh) = doReplaceIdx(fromCh)
        concordanceIndex(toCh) = concordanceIndex(fromCh)
        FR_FindText(toCh) = FR_FindText(fromCh)
        FR_ReplaceText(toCh) = FR_ReplaceText(fromCh)
        propSelected(toCh) = propSelected(fromCh)
        descSelected(toCh) = descSelected(fromCh)
        dgvColumnCount(toCh) = dgvColumnCount(fromCh)
        fileEOL(toCh) = fileEOL(fromCh)
        isOnlyLF(toCh) = isOnlyLF(fromCh)
        redStart(toCh) = redStart(fromCh)
    End Sub

#End Region

#Region "remote WFS"

    ''' <summary>
    ''' Deletes an entry of the remote (WFS) file on the server.
    ''' Command 11 (new code, chosen for this client; the server must implement it):
    ''' para = the entry text as stored (line ends removed). Reply ignored; the status is read as for
    ''' the other write commands.
    ''' </summary>
    Sub deleteWFSEntry(ByVal theEntry As String)
        If theEntry Is Nothing Then Exit Sub
        theEntry = theEntry.Trim(allWhite)
        If theEntry.Length < 3 Then Exit Sub
        postCommandWFR(11, theEntry)
    End Sub

    ''' <summary>
    ''' Sends one changed entry of a remote WFS file: the old line is deleted on the server
    ''' (command 11, see deleteWFSEntry) and, unless isDelete, the new entry is queued in
    ''' entriesToAdd, which the caller appends with command 10 (TM) or 52 (glossary/TMX/TBX).
    ''' </summary>
    Sub updateInWFS(ByVal lineId As String, ByVal newEntry As String, ByVal isDelete As Boolean)
        deleteWFSEntry(lineId)
        If isDelete Or newEntry Is Nothing Then Exit Sub
        newEntry = newEntry.Trim(allWhite)
        If newEntry.Length < 3 Then Exit Sub
        If entriesToAdd Is Nothing Then entriesToAdd = ""
        entriesToAdd &= newEntry & vbCr
    End Sub

#End Region

#Region "helpers"

    ''' <summary>
    ''' ReDim (Preserve) theArray to newUpperBound and turn Nothing elements into "";
    ''' -1 keeps the size and only clears.
    ''' </summary>
    Sub resetStringArray(ByRef theArray() As String, ByVal newUpperBound As Integer, ByVal preserve As Boolean)
        Dim i As Integer
        If newUpperBound < 0 Then
            If theArray Is Nothing Then Exit Sub
            For i = 0 To UBound(theArray)
                theArray(i) = ""
            Next
            Exit Sub
        End If
        If preserve And theArray IsNot Nothing Then
            ReDim Preserve theArray(newUpperBound)
        Else
            ReDim theArray(newUpperBound)
        End If
        For i = 0 To newUpperBound
            If theArray(i) Is Nothing Then theArray(i) = ""
        Next
    End Sub

    ''' <summary>
    ''' Empties the 100 rows of a 2-D array from firstRow on (tagList keeps the source's tags from
    ''' row 0, the target's from row 100); the array keeps its size.
    ''' </summary>
    Sub resetTwoDimStringArray(ByRef theArray(,) As String, ByVal firstRow As Integer)
        Dim i, j As Integer
        For i = firstRow To Math.Min(firstRow + 99, UBound(theArray, 1))
            For j = 0 To UBound(theArray, 2)
                theArray(i, j) = ""
            Next
        Next
    End Sub

    ''' <summary>Leading integer of a text; 0 for empty, invalid or overflowing values.</summary>
    Function safeIntVal(ByVal theText As String) As Integer
        Dim d As Double = safeVal(theText)
        If d > Integer.MaxValue Or d < Integer.MinValue Then Return 0
        Return CInt(Math.Truncate(d))
    End Function

    ''' <summary>Val() that never throws.</summary>
    Function safeVal(ByVal theText As String) As Double
        If theText Is Nothing Then Return 0
        Try
            Return Val(theText)
        Catch ex As Exception
            Return 0
        End Try
    End Function

#End Region

End Module
