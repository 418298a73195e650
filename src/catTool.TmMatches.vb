' Looks up translation-memory matches for the current segment, lays out the grid and browser panes
' for editing, moves inline tags between source and translated text, and drives whole-document
' machine translation on channel 20. getTMmatches builds a signature of the source, scans the TM
' index with the whole signature and then with overlapping chunks, and parses catListOfTMmatches
' into the ten tmTUs slots, skipping entries already recorded in cacheTUs. CATLoad checks language
' codes, pads and sizes the active grid row, and places the two web browsers over it before
' calling openTranslationUnit. addToDocumentToTranslate accumulates cleaned paragraphs into
' originalDocToMT, which preMachineTranslate sends in chunks and aligns with the returned text.
' All state is shared through module-level globals, so call order matters.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Threading
Imports W = PlusTools.Solnorix
Imports M1 = PlusTools.Module1
Imports Q1 = PlusTools.QuickHtml
Imports Z1 = PlusTools.ZTranslation
Imports TL = PlusTools.ToolsLaunch
Imports PT = PlusTools.AddToCart
Imports System.Text.RegularExpressions

Partial Public Module catTool
    ''' <summary>
    ''' With onlyExact set, only the first whole-signature scan runs; the chunk scans and the
    ''' parsing of catListOfTMmatches happen only when onlyExact is False.
    ''' </summary>
    Public Sub getTMmatches(onlyExact As Boolean)

        ' Check for Source Segments in the TM and display matches (if any) from "translated" segments.
        ' ## Does not separate matches by domain or by user!

        Dim j As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim i As Integer
        Dim sigFull As String = ""   'signature to check in the first step
        Dim sig2Check As String = ""
        Dim docSig As String = ""
        Dim score As Integer
        Dim callScan As Boolean = True

        docSourceToScore = docSourceRawNoTags

        ' An empty source stops here, before any signature is built or any scan is made.
        If docSourceToScore.Length < 1 Then
            Exit Sub
        End If
        catSegLength = docSourceToScore.Length

        ' Matches parsed below have their non-breaking spaces turned into "⚬", so that marker is
        ' folded back into a plain space before the signature is made.
        If InStr(docSourceToScore, "⚬") > 0 Then
            docSourceToScore = Replace(docSourceToScore, "⚬", " ")
        End If

        ' The signature is made from lowercase text, and its result is read from strBuild3, so
        ' this call must come just before the next line.
        SegmentSignatureTM(docSourceToScore.ToLower, -1)
        sigFull = strBuild3.ToString
        catSignatureLength = sigFull.Length

        'If no signature (e.g., all tags and undeleted unprintables) return
        If catSignatureLength < 2 Then ' includes the Translation-memory separator
            Exit Sub
        End If

        If InStr(docSourceToScore, "&") > 0 Then stripDownSegmentNoTagsNoNumbers(docSourceToScore, False, 2)

        'For short sigs, get less precise info
        If catSignatureLength = 2 Then
            ScanTmIndex(sigFull & vbSoh)
            ScanTmIndex(vbStx & sigFull)
            callScan = False
        Else
            ScanTmIndex(sigFull)
        End If

        'If an exact match found, exit
        If onlyExact And Not tmTUs(0).Length = 0 Then
            Exit Sub
        End If

        ' Chunk scanning is also skipped when the best match already rates above 90 and more than
        ' ten units were found.
        If catTopRatedTU > 90 AndAlso catFoundTUs > 10 Then callScan = False

        'Look for portions corresponding to segments of the subject paragraph
        'from both beginning and end at about 2/5's of the size of the signature each time
        If onlyExact Then
            Exit Sub
        End If
        ' c is the chunk length and d the step between chunk starts; for a 20-character signature
        ' c = 2 + Int(4) = 6 and d = 6 - 3 = 3; for 100 characters c is capped at 12 and d = 6;
        ' for 9 characters c is raised to 4 and d = 2.
        Select Case sigFull.Length
            Case 1, 2 : c = 1 : d = 1
            Case 3 : c = 2 : d = 1
            Case 4, 5 : c = 2 : d = 2
            Case 6, 7 : c = 3 : d = 2
            Case 8 : c = 4 : d = 2
            Case Else : c = CInt(2 + Int(sigFull.Length / 5))
                If c > 12 Then c = 12
                If c < 4 Then c = 4
                d = c - c \ 2
        End Select

        'look at the signature in segments, beginning and end, 2/5's length each time
        i = 1
        ' The condition keeps each chunk inside the signature; with length 20, c = 6, d = 3,
        ' chunks start at 1, 4, 7, 10 and 13, the last covering 13 to 18, so none gets vbSoh.
        While i + c <= sigFull.Length + 1 And callScan
            sig2Check = Mid(sigFull, i, c)
            If i + c > sigFull.Length Then sig2Check = sig2Check & vbSoh
            If i = 1 Then sig2Check = vbStx & sig2Check
            ScanTmIndex(sig2Check)
            If onlyExact And Not tmTUs(0).Length = 0 Then
                Exit Sub
            End If
            i += d
            ' Scanning stops early once many units are found with a high top rating, more than 100
            ' are found, or three quarters of the signature is passed with a score above 95.
            If (catFoundTUs > 12 AndAlso (catTopRatedTU > 94 And catFoundTUs > 49 Or catFoundTUs > 100)) Or (i > sigFull.Length * 0.75 And catScore > 95) Then Exit While
        End While
        ' With a weak result, the tail of the signature is scanned once more; for c = 6 the tail
        ' length is 6 - Int(2.94) = 4, sent with vbSoh appended.
        If catScore < 80 And catFoundTUs < 2 Then
            i = c - Int(c * 0.49)
            If i > 1 Then
                sig2Check = Right(sigFull, i) & vbSoh
                ScanTmIndex(sig2Check)
            End If
        End If

        If InStr(catListOfTMmatches, vbEot) > 0 Then
            ' a becomes the first empty slot of tmTUs(0..9); it stays 0 when none of the ten is
            ' empty.
            a = 0
            For i = 0 To 9
                If Len(tmTUs(i)) < 1 Then
                    a = i
                    Exit For
                End If
            Next
            ' Each entry starts with three digits of 111 minus the score, so an ascending string
            ' sort puts "016" (95) before "031" (80); only the first ten entries are read.
            zh = Split(catListOfTMmatches, vbEot)
            Array.Sort(zh)
            For i = 0 To zh.Length - 1
                If i > 9 Then Exit For
                If Len(zh(i)) > 5 Then
                    ' The source text lies between position 4 and the vbEtx at b, so b must exceed
                    ' 4 for a non-empty source.
                    b = InStr(zh(i), vbEtx)
                    If b > 4 Then
                        'vbEtx specifies the translation and the source is vbNullChar
                        If InStr(zh(i), ChrW(160)) > 0 Then zh(i) = Replace(zh(i), ChrW(160), "⚬")
                        docSig = Mid(zh(i), 4, b - 4)
                        ' The first three characters hold the 111 minus the score, so "016" gives
                        ' 95.
                        score = CInt(Val(Mid(zh(i), 1, 3)) - 111)
                        ' The fields run from vbEtx to the next vbStx, or to the end when vbStx is
                        ' absent or comes earlier; six tabs are appended so zg(6) always exists.
                        j = InStr(zh(i), vbStx)
                        If j < b Then j = zh(i).Length + 1
                        zg = Split(Mid(zh(i), b + 1, j - b - 1) & StrDup(6, vbTab), vbTab)
                        ' The pair of fields 6 and 4 joined by Chr(6) is the duplicate key,
                        ' checked against and then added to cacheTUs.
                        If InStr(cacheTUs, vbTab & zg(6) & Chr(6) & zg(4) & vbTab) > 0 Then Continue For 'dupe! in cache, skip
                        ' A stored unit is "TM", the score right-aligned in three places, the
                        ' converted source, vbEtx, then the rest of the entry unchanged.
                        tmTUs(a) = "TM " & Math.Abs(score).ToString.PadLeft(3, Chr(32)) & convertWFCtagsToXLIFF(docSig) & vbEtx & Mid(zh(i), b + 1)
                        cacheTUs &= zg(6) & Chr(6) & zg(4) & vbTab
                        a += 1
                    End If
                End If
            Next
        End If
        sortTMresults()

    End Sub


    Public Sub CATLoad()

        ' Copy catChatter to the target in the grid and load the first translatable segment 
        ' Resize, fit and display the grid

        Dim i As Integer
        Dim j As Integer = 0
        Dim wasSourceLang As String = ""
        Dim usrLang As String = ""

        translationInProgress = True

        ' Guarantees thisTMindex(1) holds at least two characters.
        If thisTMindex(1) Is Nothing Then thisTMindex(1) = vbSoh & vbSoh
        If thisTMindex(1).Length < 2 Then thisTMindex(1) = vbSoh & vbSoh

        j = 0
        ' j flags a mismatch when the first two letters of the user's language do not start the
        ' document's language code, compared case-insensitively.
        If userSourceLang.Length > 1 And Not InStr(1, flObject(mtFnnb).bSourceLang, Mid(userSourceLang, 1, 2), vbTextCompare) = 1 Then j = 1
        If userTargetLang.Length > 1 And Not InStr(1, flObject(mtFnnb).bTargetLang, Mid(userTargetLang, 1, 2), vbTextCompare) = 1 Then j = 1
        ' wasLngWarned limits this warning to once, and it is shown only when both code pairs
        ' exceed six characters.
        If j = 1 And Not wasLngWarned Then
            wasLngWarned = True
            wasSourceLang = flObject(mtFnnb).bSourceLang & " > " & flObject(mtFnnb).bTargetLang
            wasSourceLang = wasSourceLang.Trim
            usrLang = userSourceLang & " > " & userTargetLang
            usrLang = usrLang.Trim
            If Len(usrLang) > 6 And Len(wasSourceLang) > 6 Then
                WfMessageBox("The current Translation Memory's language codes: " & wasSourceLang & "~~are different from the XLIFF document's language codes: " & usrLang & ".~~This is not a big problem with +Tools. However, you may want to correct that later.", MsgBoxStyle.OkOnly, "+Tools")
            End If
        End If

        ' In automatic mode the grid and browser layout are skipped entirely.
        If autoMode Then
            openTranslationUnit()
            Exit Sub
        End If

        Dim xToGrid As String
        Dim jToGrid As Integer
        Dim t As Integer = 0
        Dim xStr As String

        Dim grd As DataGridView = Solnorix.DGV
        webTUratio = 0

        ' Modify the existing text in the cell, if any
        xToGrid = grd.Rows.Item(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value.ToString
        xStr = grd.Rows.Item(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value.ToString

        jToGrid = gridSourceIdx
        If Len(xStr) > Len(xToGrid) Then xToGrid = xStr : jToGrid = gridTargetIdx

        If InStr(xToGrid, vbCrLf) > 0 Then xToGrid = Replace(xToGrid, vbCrLf, "")
        ' When fnPtr(fileChannel, 10) is 1 the threshold is 70 characters and every text gets an
        ' extra blank line; otherwise only texts over 140 do, and texts over 768 get a second one.
        If fnPtr(fileChannel, 10) = 1 Then j = 70 Else j = 140
        If Len(xToGrid) > j Or fnPtr(fileChannel, 10) = 1 Then
            xToGrid &= textBlankLine
            If Len(xToGrid) > 768 Then xToGrid &= textBlankLine
        End If

        If fnPtr(fileChannel, 10) = 1 Then
            grd.Rows.Item(fnPtr(fileChannel, 0)).Cells(jToGrid).Value = xToGrid & textBlankLine & textBlankLine & textBlankLine
        Else
            grd.Rows.Item(fnPtr(fileChannel, 0)).Cells(jToGrid).Value = xToGrid & textBlankLine & textBlankLine & textBlankLine & textBlankLine
        End If
        grd.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        grd.AutoResizeRows()

        i = 0
        If catShowNumbers Then
            i = grd.Columns(0).Width
        Else
            grd.Columns(0).Visible = False
        End If

        ' In the mode where fnPtr(fileChannel, 10) is 1 the browsers sit side by side, the target
        ' shifted right by column 1; otherwise they share the same left edge.
        Solnorix.WebBrowserSource.Left = grd.Left + i + 1
        If fnPtr(fileChannel, 10) = 1 Then i += grd.Columns(1).Width
        Solnorix.WebBrowserTarget.Left = grd.Left + i + 1

        ' In the other mode each browser gets half the row height so they stack vertically.
        i = grd.Rows.Item(fnPtr(fileChannel, 0)).Height
        If Not fnPtr(fileChannel, 10) = 1 Then i /= 2
        Solnorix.WebBrowserSource.Height = i - 1
        Solnorix.WebBrowserTarget.Height = i - 1

        ' The top is found by adding the header height and the heights of all rows above the
        ' active one.
        j = grd.Top + gridColumnHeaderHeight + 1
        For t = 0 To fnPtr(fileChannel, 0) - 1
            j += grd.Rows.Item(t).Height
        Next
        Solnorix.WebBrowserSource.Top = j
        ' In stacked mode the target is placed one half-row below the source.
        If Not fnPtr(fileChannel, 10) = 1 Then j += i - 1
        Solnorix.WebBrowserTarget.Top = j

        i = grd.Columns(1).Width + grd.Columns(2).Width - 2
        ' Side by side, the width of columns 1 and 2 is split in half between the two browsers.
        If (fnPtr(fileChannel, 10) = 1) Then i /= 2

        Solnorix.WebBrowserSource.Width = i
        Solnorix.WebBrowserTarget.Width = i

        Solnorix.WebBrowserSource.Visible = True
        Solnorix.WebBrowserTarget.Visible = True
        Solnorix.WebBrowserSource.BringToFront()
        Solnorix.WebBrowserTarget.BringToFront()

        grd = Nothing

        ' Events are re-enabled before openTranslationUnit so its grid changes are handled.
        blockEvents = False

        openTranslationUnit()

    End Sub


    ''' <summary>
    ''' Each "&lt;...&gt;" run is overwritten with the same number of Chr(6) characters, so length
    ''' and positions are kept: "a&lt;b&gt;c" becomes "a", three Chr(6), "c". The loop stops after
    ''' 999 tags or when no "&gt;" follows a "&lt;".
    ''' </summary>
    Public Sub simpleDeletetags(ByRef theSeg As String)

        ' Simply erase all tags by replacing them with a character

        Dim a2, b2 As Integer
        Dim i As Integer = 0

        a2 = InStr(theSeg, "<")
        While a2 > 0 And i < 999 : i += 1
            b2 = InStr(a2, theSeg, ">")
            If b2 <= a2 Then Exit While
            Mid$(theSeg, a2, b2 - a2 + 1) = StrDup(b2 - a2 + 1, Chr(6))
            a2 = InStr(b2, theSeg, "<")
        End While
    End Sub

    ''' <summary>
    ''' Only tags of the form "&lt;digit&gt;" qualify, because "&gt;" must sit at most two places
    ''' after "&lt;" and the next character must be a digit; "&lt;3&gt;" is converted, "&lt;12&gt;"
    ''' and "&lt;&gt;" are not.
    ''' </summary>
    Public Sub changeHTMLtoLessMore(ByRef theSeg As String)

        Dim a2 As Integer = 0
        Dim b2 As Integer = InStr(theSeg, "<")

        While b2 > 0
            If b2 > 0 Then a2 = InStr(b2, theSeg, ">") Else a2 = 0
            If a2 > b2 And a2 < b2 + 3 AndAlso InStr("0123456789", Mid(theSeg, b2 + 1, 1)) > 0 Then
                Mid(theSeg, b2, 1) = lessThan : Mid(theSeg, a2, 1) = moreThan
            End If
            b2 = InStr(b2 + 1, theSeg, "<")
            a2 = 0
        End While

    End Sub

    ''' <summary>
    ''' Head tags of docSeg are copied to the front of mtSeg unless mtSeg already starts with a tag
    ''' or contains the tag's first three characters; tail tags are appended to mtSeg on the same
    ''' check.
    ''' </summary>
    Public Sub restoreTagsFromDoc(docSeg As String, ByRef mtSeg As String)
        'remove any tags offered by DocSeg
        ' and try restoring tags to the translation
        Dim more, less As Integer

        changeHTMLtoLessMore(mtSeg)

        'remove input tags... and restore them if absent from the translation
        'start from left beginning
        While InStr(docSeg, lessThan) = 1
            more = InStr(docSeg, moreThan)
            ' A head tag must close within the first four characters, and a following space is
            ' carried with it.
            If more > 0 And more < 5 Then
                If InStr(mtSeg, lessThan) = 1 Then Exit While : 'NO!
                If Mid(docSeg, more + 1, 1) = " " Then more += 1
                If InStr(mtSeg, Mid(docSeg, 1, 3)) = 0 Then mtSeg = Mid(docSeg, 1, more) & mtSeg
                docSeg = Mid(docSeg, more + 1)
            Else
                Exit While
            End If
            docSeg = Trim(docSeg)
        End While

        'remove IT tags at the end
        less = InStrRev(docSeg, moreThan)
        ' The tail loop runs while docSeg ends with a closing marker in its last two places and
        ' the matching opening marker lies past position 3 and within the last six characters.
        While less > docSeg.Length - 2
            more = InStrRev(docSeg, lessThan)
            If more > 3 And more > docSeg.Length - 7 Then
                If Mid(docSeg, more - 1, 1) = " " Then more -= 1
                If InStr(mtSeg, Mid(docSeg, more, 3)) = 0 Then mtSeg = mtSeg & Mid(docSeg, more)
                docSeg = Mid(docSeg, 1, more - 1)
                docSeg = Trim(docSeg)
                less = InStrRev(docSeg, moreThan)
            Else
                Exit While
            End If
        End While

        mtSeg = Trim(mtSeg)

    End Sub

    ''' <summary>
    ''' Example: "&lt;b&gt;&lt;i&gt;Hello&lt;/i&gt;&lt;/b&gt;", if isTranslatable accepts "Hello",
    ''' gives catSourceHeadTag "&lt;b&gt;&lt;i&gt;", catSourceTailTag "&lt;/i&gt;&lt;/b&gt;" and
    ''' leaves "Hello".
    ''' </summary>
    Public Sub extractXmlHeadTailtags(ByRef theSeg As String)
        'remove input tags on both sides and keep track of them 
        'in the two globals catSourceHeadTag and catSourceTailtag

        theSeg = Trim(theSeg)
        catSourceHeadTag = ""
        catSourceTailTag = ""

        Dim xHead As Integer
        Dim xTail As Integer
        Dim yTail As Integer
        Dim yHead As Integer

        xHead = InStr(theSeg, "<")
        ' Head tags are taken only when the text starts with "<".
        If xHead = 0 Or xHead > 1 Then
            xHead = 0
            GoTo tailTags
        End If

        ' Adjacent tags are walked forward; the run ends at the first tag followed by translatable
        ' text or by no further "<", and xHead becomes that tag's ">" position.
        While xHead > 0
            yTail = InStr(xHead, theSeg, ">")
            If yTail = 0 Then GoTo tailTags
            yHead = InStr(yTail, theSeg, "<")
            If yHead = 0 Or yHead > yTail + 1 Then
                If yHead > yTail + 1 AndAlso isTranslatable(Mid(theSeg, yTail + 1, (yHead - yTail - 1))) Then
                    xHead = yTail
                    GoTo tailTags
                Else
                    If yHead = 0 Then
                        xHead = yTail
                        GoTo tailTags
                    End If
                End If
            End If
            xHead = yHead
        End While

tailTags:
        'find the last ">", and backward the first "<" 
        yHead = InStrRev(theSeg, ">")
        ' Tail tags are taken only when the text ends with ">"; the walk goes backward until text
        ' between tags is translatable or the head run is reached.
        If yHead = 0 Or yHead < theSeg.Length Then
            yHead = 0
        Else
            yHead = theSeg.Length
            While yHead > xHead
                yTail = InStrRev(theSeg, "<", yHead)
                If yTail = 0 Or yTail <= xHead Then yHead = theSeg.Length : Exit While
                yHead = InStrRev(theSeg, ">", yTail)
                If yTail - yHead > 1 AndAlso isTranslatable(Mid(theSeg, yHead + 1, (yTail - yHead - 1))) Then
                    If yTail < xHead Then yTail = xHead
                    yHead = yTail
                    Exit While
                End If
                If yHead <= xHead Or yHead = 0 Then
                    If yTail < xHead Then yTail = xHead
                    yHead = yTail
                    Exit While
                End If
            End While
        End If

        yTail = InStr(xHead + 1, theSeg, "<")
        ' If a "<" remains between the head and tail runs, nothing is removed and both globals
        ' stay empty.
        If yTail > 0 And yTail < yHead Then GoTo dontExtract

        If xHead > 0 Then catSourceHeadTag = Mid(theSeg, 1, xHead)
        If yHead > 0 Then catSourceTailTag = Mid(theSeg, yHead)
        ' Tags of two characters or fewer are recorded but not removed.
        If Len(catSourceHeadTag) > 2 Then theSeg = Mid(theSeg, catSourceHeadTag.Length + 1)
        If Len(catSourceTailTag) > 2 Then theSeg = Mid(theSeg, 1, theSeg.Length - catSourceTailTag.Length)
dontExtract:

    End Sub


    Public Sub addParagraphsMarksToMT(ByRef theText As String)

        Dim lastPeriod As Integer
        Dim lastPeriodTmp As Integer
        Dim sLen As Integer

        sLen = theText.Length
        If sLen < 2 Then Exit Sub

        trimWhiteSpaces(theText, "", 0)
        ' The last of ".", "?", "!", ":" and "。" is found; "Or lastPeriod = 0" lets a later
        ' candidate replace a zero result.
        lastPeriod = InStrRev(theText, ".")
        lastPeriodTmp = InStrRev(theText, "?")
        If lastPeriodTmp > lastPeriod Or lastPeriod = 0 Then lastPeriod = lastPeriodTmp
        lastPeriodTmp = InStrRev(theText, "!")
        If lastPeriodTmp > lastPeriod Or lastPeriod = 0 Then lastPeriod = lastPeriodTmp
        lastPeriodTmp = InStrRev(theText, ":")
        If lastPeriodTmp > lastPeriod Or lastPeriod = 0 Then lastPeriod = lastPeriodTmp
        lastPeriodTmp = InStrRev(theText, "。")
        If lastPeriodTmp > lastPeriod Or lastPeriod = 0 Then lastPeriod = lastPeriodTmp
        ' Text ending in punctuation within its last three characters gets " <hr>. ", otherwise ".
        ' <wbr>. "; "Done." has its period at 5, past 2, so it gets " <hr>. ".
        If lastPeriod > theText.Length - 3 Then theText &= " <hr>. " & vbCrLf Else theText &= ". <wbr>. " & vbCrLf
        ReplaceIfFound(theText, vbVerticalTab, "<br>", CompareMethod.Binary)

    End Sub

    Public Sub addToDocumentToTranslate(theParagraph As String)

        ' Everything up to the end of the first "<w:p" tag is dropped before conversion.
        If instrTag(1, theParagraph, "<w:p", CompareMethod.Text, False) > 0 Then
            Dim offset As Integer = instrTag(1, theParagraph, "<w:p", CompareMethod.Text, False)
            offset = InStr(offset + 1, theParagraph, ">")
            If offset > 0 Then theParagraph = Mid(theParagraph, offset + 1)
        End If

        theParagraph = tagXLIFFSegment_To_Display(theParagraph, 0, 0, True)
        theParagraph = theParagraph.Trim

        ' Markers are replaced from 0 upward and the loop stops at the first number not found, so
        ' "<0>", "<1>", "<3>" leaves "<3>" in place.
        For i As Integer = 0 To 256
            If InStr(theParagraph, lessThan & i & moreThan) <= 0 Then Exit For
            theParagraph = theParagraph.Replace(lessThan & i & moreThan, " ")
        Next

        StripMultipleSpaces(theParagraph)
        trimWhiteSpaces(theParagraph, "", 0)

        If theParagraph.Length >= 2 Then
            ' A paragraph is added only once, and the end marks are then applied to the whole
            ' accumulated originalDocToMT.
            If InStr(originalDocToMT, theParagraph & " ") = 0 Then
                originalDocToMT &= theParagraph & " "
                addParagraphsMarksToMT(originalDocToMT)
            End If
        End If

    End Sub


    Public Sub preMachineTranslate(isSynchronous As Boolean)

        Dim n As Integer
        Dim newT As String
        Dim SaveUserUseMT As Boolean

        ' The MT-use flag is forced on for this call and the user's value is restored before
        ' normal return, including the autoMode 7 exit.
        If catMinimalSetup Then
            SaveUserUseMT = catMinimalUsesMT
            catMinimalUsesMT = True
        Else
            SaveUserUseMT = catUsesMT
            catUsesMT = True
        End If

        Try
            ' if a chunkTM.xlf is loaded, use the whole translation doc
            If originalDocPtTags.Length < 1 Then originalDocPtTags = originalDocToMT
            ' don't initiate MT, if already in progress

            If Not MTstatus(20) = 2 Then
                newT = truncateMTchunk()
                mtTUs(20) = ""
                MTstatus(20) = 1
                MTtimer(20) = 0
                mtSourcePreppedForMT = ""
                mtChannel = 20
                doMachineTranslate(False)
                If Len(newT) < 6 Then newT = vbTab
                sourceChunkToMT = newT
            Else
                ' Otherwise the channel 20 result is read, its target appended once to
                ' targetDocAfterMT and aligned with originalDocPtTags, after which the target
                ' buffer is cleared.
                MTtimer(20) = DateTimeOffset.Now.ToUnixTimeSeconds
                mtTUs(20) = "" : mtChannel = 20
                doMachineTranslate(False)
                mtChannel = 20
                ' mtTUs(20) should be 150+ characters, tabs have been converted to nbsp
                If mtTUs(20).Length > 0 Then
                    newT = getTargetFromMtedTU(mtTUs(20))
                    If InStr(targetDocAfterMT, newT & " ") = 0 Then targetDocAfterMT &= newT & " "
                    If autoMode = 7 Then
                        If catMinimalSetup Then catMinimalUsesMT = SaveUserUseMT Else catUsesMT = SaveUserUseMT
                        Exit Sub
                    End If
                    newT = Solnorix.ToolStripStatusLabel1.Text
                    truncateStr(newT, ChrW(&H2008), CompareMethod.Binary, 0)
                    Solnorix.ToolStripStatusLabel1.Text = newT & ChrW(&H2008) & Chr(160) & "  100%"
                    Solnorix.ToolStripStatusLabel1.Refresh()
                    align2docs(originalDocPtTags, targetDocAfterMT)

                    targetDocAfterMT = ""
                    ' this Channel 20 engine is reserved for full-file/chunking translation that doesn't use tags
                    MTstatus(20) = 1
                End If
            End If

            If catMinimalSetup Then catMinimalUsesMT = SaveUserUseMT Else catUsesMT = SaveUserUseMT

            ' this is not a full document translation in progress
            If sourceChunkToMT.Length < 3 Then
                sourceChunkToMT = ""
                originalDocToMT = ""
                Solnorix.ToolStripStatusLabel1.Text = mtProperties(mtChannel).mtVisibleName & "  100%"
            End If

            If Not originalDocToMT.Length < 3 Then
                blockEvents = True
                ' Progress is the part already sent: 300 characters left of 1200 gives 100 - 25 =
                ' 75, shown as 74%.
                n = 100 - CInt(sourceChunkToMT.Length / originalDocToMT.Length * 100)
                Solnorix.ToolStripStatusLabel1.Text = "MT-ing entire document with " & mtProperties(mtChannel).mtVisibleName & ":  " & n - 1 & "%"
                blockEvents = False
            End If

        Catch pre As Exception
            debugReport("Error in preMachineTranslate()", "")
        End Try

    End Sub


    Public Sub warnIfTimeout()

        ' Display the the current time elapsed  on the status bar
        ' Timeout warnings are in a separate thread 
        ' No warning if running a batch macro
        If autoMode = 2 OrElse autoMode = 7 Then Exit Sub

        ' Elapsed seconds since MTtimer for the channel are shown against mtTimeOut; with MTtimer
        ' 1000 and intTimeOut 30, 1031 gives 31, not over 31, and 1032 sets MTstatus to 90.
        Dim t = DateTimeOffset.Now.ToUnixTimeSeconds
        Solnorix.ToolStripStatusLabel1.Text = mtProperties(mtChannel).mtVisibleName & ": " & t - MTtimer(mtChannel) & "/" & mtProperties(mtChannel).mtTimeOut
        ' A timeout is flagged only when mtProperties(22).mtUrl is non-empty.
        If t - MTtimer(mtChannel) > mtProperties(mtChannel).intTimeOut + 1 AndAlso Len(mtProperties(22).mtUrl) > 0 Then
            statusPrefix = mtProperties(mtChannel).mtVisibleName & " TIMEOUT! "
            Solnorix.ToolStripStatusLabel1.Text = statusPrefix
            MTstatus(mtChannel) = 90
        End If

    End Sub


End Module
