Imports System.Drawing.Printing
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Forms
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Sub updateEOLsInEntry(ByRef thisEntry As String, ByVal fromFn As Integer, ByVal toFn As Integer)
        If fileEOL(fromFn) <> fileEOL(toFn) Then
            thisEntry = Replace(thisEntry, vbCr, ChrW(3))
            thisEntry = Replace(thisEntry, vbLf, ChrW(3))
            thisEntry = Replace(thisEntry, ChrW(3) & ChrW(3), ChrW(3))
            thisEntry = Replace(thisEntry, ChrW(3), fileEOL(toFn))
        End If
    End Sub

    ' shift cells up or down
    Sub shiftCellUpDown(ByVal shiftOneCell As Integer, ByVal isSource As Boolean)
        ' work in the root file
        pushFileVariables(7, False)
        goGetOneTU()
        trimWhiteSpaces(thisEntry, "", 0)
        If flObject(fileChannel).bFileLenChars > 1000000000 Then
            WfMessageBox("Sorry, file too large for this operation.", vbOKOnly, "+Tools")
            Exit Sub
        End If

        ' this would reload the root file
        Const tempMark As String = ChrW(&H200A) & ChrW(&H200F) ' hair space + right-to-left mark

        Dim readableLine As String = "", tabCol As String

        closeBinaryFile()
        readFileIntoString(fileName(fileChannel, 0), dataBlock, "")

        zg = Split(dataBlock, vbLf)
        Dim len0 As Integer = linePtr(fnPtr(fileChannel, 0), 0)
        Dim chrPtr As Long

        Dim ptr As Integer, v As Integer, k As Integer

        For ptr = 0 To zg.Length - 1 ' find the selected line
            chrPtr += Len(zg(ptr)) + 1
            ' chrPtr counts each line plus its LF. The match needs both the offset and the entry
            ' text.
            If chrPtr >= len0 - 1 And InStr(zg(ptr), thisEntry) > 0 Then Exit For
        Next

        If (ptr < 1 Or ptr >= zg.Length) Then
            WfMessageBox("Line not found!", vbOKOnly, "+Tools")
            GoTo reopen
        End If

        If Len(zg(ptr)) < 3 Then GoTo reopen ' null source or target line

        ' flag it so we can find it after reorg
        tabCol = Mid(zg(ptr), 1, 2)
        Mid(zg(ptr), 1, 2) = tempMark ' flag with different character

        If fnPtr(fileChannel, 6) = 1 Then
            ' default layout: simple 3 columns
            If isSource Then v = 0 Else v = 1
        Else
            ' full column layout: NSP id [TID Note Match Date SRC TL]
            If isSource Then v = 4 Else v = 6
        End If

        dataBlock = Join(zg, vbLf)
        If InStr(dataBlock, "  ") > 0 Then StripMultipleSpaces(dataBlock)
        listReplaceSpecial(dataBlock, " ^009:^009,^009 :^009,^011 :^011, ^011:^011,^013 :^013, ^013:^013,^009^009^009:^009", CompareMethod.Text)
        ' Only line breaks go at the end: the Tab of an empty last cell stays.
        dataBlock = dataBlock.TrimStart(allWhite).TrimEnd(vbCrLf.ToCharArray)
        zg = Split(dataBlock, vbLf)
        ' This is the minimum trimmed length of a row that is kept. For example, v = 4 keeps only
        ' rows of at least 10 characters.
        len0 = ((v + 1) * 2)
        For k = 1 To zg.Length - 1 ' trim & delete short lines
            srcWords = Split(zg(k), vbTab)
            If fnPtr(fileChannel, 6) <> 0 Then ' check for separator lines
                If srcWords.Length < 6 Then zg(k) = ""
            ElseIf srcWords.Length < 3 Then
                zg(k) = ""
            End If

            If Len(zg(k)) > 0 Then
                readableLine = zg(k)
                trimWhiteSpaces(readableLine, "", 0)
                If Len(readableLine) < len0 Then zg(k) = ""
            End If
        Next
        dataBlock = Join(zg, vbLf)
        ' These remove the empty rows left by blanked lines, collapsing triples before pairs.
        ReplaceIfFound(dataBlock, vbCrLf & vbCrLf & vbCrLf, vbCrLf, CompareMethod.Binary)
        ReplaceIfFound(dataBlock, vbCrLf & vbCrLf, vbCrLf, CompareMethod.Binary)
        ReplaceIfFound(dataBlock, vbLf & vbLf & vbLf, vbLf, CompareMethod.Binary)
        ReplaceIfFound(dataBlock, vbLf & vbLf, vbLf, CompareMethod.Binary)
        dataBlock = dataBlock.TrimStart(allWhite).TrimEnd(vbCrLf.ToCharArray)
        zg = Split(dataBlock, fileEOL(fileChannel))
        For ptr = 0 To zg.Length - 1 ' find the flagged line
            If InStr(zg(ptr), tempMark) > 0 Then
                Mid(zg(ptr), 1, 2) = tabCol
                Exit For
            End If
        Next
        If (ptr < 1 Or ptr >= zg.Length) Then
            WfMessageBox("Line not found!", vbOKOnly, "+Tools")
            GoTo reopen
        End If
        ' The trim took the final line break: the last line is an entry too.
        If shiftOneCell = 1 Then len0 = zg.Length - 2 Else len0 = 1
        ' Each row takes column v from its neighbour in the step direction, so the bound keeps k +
        ' shiftOneCell inside zg.
        For k = ptr To len0 Step shiftOneCell
            zh = Split(zg(k + shiftOneCell), vbTab)
            srcWords = Split(zg(k), vbTab)
            If zh.Length > v And srcWords.Length > v Then
                srcWords(v) = zh(v)
                zg(k) = Join(srcWords, vbTab)
            End If
        Next

        ' The line past the loop gets an empty cell.
        srcWords = Split(zg(k), vbTab)
        If srcWords.Length > v Then srcWords(v) = "" : zg(k) = Join(srcWords, vbTab)

        dataBlock = Join(zg, fileEOL(fileChannel)) & fileEOL(fileChannel)
        writeStringIntoFile(fileName(fileChannel, 0), dataBlock)

        ' A refused shift comes here too: the file closed above is reopened.
reopen:
        ' The cached blocks still hold the content from before the rewrite.
        For k = 0 To 5
            dataBlockCache(k) = ""
        Next
        dataBlock = ""
        OpenAnyFile()
        popFileVariables(7, False)
        displayEditorPage(True, False)
    End Sub

    Sub processEntireFile(ByVal jobDescription As String)
        ' found no reason to use multi-threading for up, down job - it only confused the issue

        If Not progressBarShown Then showProgressBar(jobDescription)

        theJob = 0
        modelessFormRunning = 0

        busFormShown = False
        progressBarShown = False
    End Sub

End Class
