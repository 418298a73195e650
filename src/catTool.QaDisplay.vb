' Finds segment boundaries in XLIFF and OpenXML paragraph text and shows QA results, either as a
' one-line tape label or as a grid in QAform. externalizeSideTags and preserveSpacesInRuns rewrite
' text in place through ByRef strings. findSegmentInOpenXmlParagraph takes a start position and
' reports only where that segment ends, through posOfESP. The QA display reads the tab-separated
' entries of QAreturns, splitting each into zh. QAformRefresh chooses from autoMode and the layout
' flags whether the tape or the grid is refreshed; for the grid it loads zg(0) and zg(1) and then
' calls QAformUpdateRow, which reads them, so zg must be filled before each such call.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Runtime.InteropServices

Partial Public Module catTool

    ''' <summary>
    ''' Returns a &lt;ph&gt; tag that opens thePar in firstTag and a &lt;ph&gt;…&lt;/ph&gt; run that
    ''' closes it in lastTag, then cuts the same number of characters from each end of strT;
    ''' trimming goes by length alone, so strT must begin and end with exactly those tag texts.
    ''' </summary>
    Public Sub externalizeSideTags(ByVal thePar As String, ByRef strT As String, ByRef firstTag As String, ByRef lastTag As String)

        'XLIFF-only function!
        'used in main auto functions, when importing segments from XLIFF.
        '---------------------------------------------------------------------------

        Dim nr As Integer
        Dim segEndpos As Integer

        firstTag = grabTag(thePar, "<ph", nr, 1, CompareMethod.Binary)
        ' The leading tag is kept only when nr comes back as 1, meaning the tag sits at the very
        ' first character; a tag found later (nr > 1) or none (nr = 0) leaves firstTag empty.
        If nr = 0 Or nr > 1 Then firstTag = ""

        segEndpos = instrRevTag(thePar, "<ph", 0)
        If segEndpos > 0 Then
            nr = InStr(segEndpos, thePar, "</ph>")
            ' The trailing run counts only if its </ph> ends at the end of thePar: for a
            ' 40-character thePar with </ph> at 36, nr + 5 = 41 exceeds 39, so lastTag takes
            ' everything from the last <ph through position 40. lastTag is not cleared when
            ' nothing matches, so it keeps whatever value the caller passed in.
            If nr + 5 > thePar.Length - 1 Then lastTag = Mid(thePar, segEndpos, nr - segEndpos + 5)
        End If

        If firstTag.Length > 0 Then strT = Mid(strT, firstTag.Length + 1)
        If lastTag.Length > 0 Then strT = Mid(strT, 1, strT.Length - lastTag.Length)
    End Sub

    Public Sub preserveSpacesInRuns(ByRef thePar As String)

        '---------------------------------------------------------------------------
        'changes all <w:t> to <w:t xml:space="preserve"> to avoid losing initial and final spaces,
        'when not using the default <w:t space="preserve">
        'in the run tags. Since "xml:space" only affects values of attributes defined in
        ' the DTDs, using it on invalid <w:t> tags has no effect.
        'We are using this for final (sometimes invalid) pieces of filtered parts
        'to avoid unnecessary intensity in processing in the future.
        '---------------------------------------------------------------------------
        Dim cp As Integer     'current position
        Dim i As Integer
        Dim k As Integer
        Dim tagNr As Integer
        Dim t As String = ""

        If InStr(thePar, "<") = 0 Then Exit Sub
        cp = 1
        i = 1
        tagNr = 0
        Dim isHyper As Boolean = InStr(thePar, "<w:hyperlink") > 0
        ' Each pass takes the next <w:t... tag at or after cp, rewrites it if needed and moves cp
        ' on; the loop ends when no tag comes back, when the match is shorter than four
        ' characters, or after more than 32000 tags.
        Do
            t = grabTag(thePar, "<w:t", i, cp, CompareMethod.Binary)
            ' Tags that already carry xml:space are left alone. A matched tag of another element
            ' such as <w:tab/> also comes out unchanged, because the inner Replace only rewrites
            ' the exact text "<w:t>" or "<w:t ".
            If InStr(t, "xml:space=") = 0 Then
                If i = 0 Or t.Length < 4 Then
                    Exit Do
                ElseIf tagNr > 32000 Then
                    'infinite loop prevention
                    Exit Do
                End If
                ' When the paragraph holds a hyperlink, all processing stops at the first tag
                ' whose run opens after cp with a <w:hyperlink between cp and that tag; tags
                ' before it have already been rewritten.
                If isHyper Then
                    'made on purpose to avoid fixing hyperlinks (messy).
                    'in this case, fix those later, manually
                    k = instrRevTag(thePar, "<w:r", i)
                    If k > cp And k < i Then
                        k = InStr(cp, thePar, "<w:hyperlink")
                        If k > 0 And k < i Then Exit Do
                    End If
                End If
                ' Replace changes every occurrence of this exact tag text in the paragraph, so
                ' identical tags further on are fixed in the same pass and are then passed over by
                ' the xml:space check.
                If t = "<w:t>" Then
                    thePar = Replace(thePar, t, Replace(t, "<w:t>", "<w:t xml:space=""preserve"">"))
                Else
                    thePar = Replace(thePar, t, Replace(t, "<w:t ", "<w:t xml:space=""preserve"" "))
                End If
            End If
            ' cp lands just inside the tag handled, which is enough to move the next search past
            ' its "<w:t"; the inserted attribute text lies after that point, so the search ignores
            ' it.
            cp = i + 5
            tagNr += 1
        Loop
    End Sub

    ''' <summary>
    ''' Returns in posOfESP the 1-based position where the segment starting at segStartPos ends.
    ''' Break characters are searched in parCopy but the dot test reads thePar, so both strings must
    ''' have the same length and positions; Chr(6) characters in parCopy are stepped over after a
    ''' break character and removed from abbreviations.
    ''' </summary>
    Public Sub findSegmentInOpenXmlParagraph(ByVal thePar As String, ByVal parCopy As String, ByVal segStartPos As Integer, ByRef posOfESP As Integer)

        '---------------------------------------------------------------------------
        'finds a segment destination in a paragraph.
        'It looks for a segment boundary that fits the variables
        'loaded for each language.
        '----------------------------------------------------------------------------
        Dim fromPos As Integer
        Dim spacePos As Integer
        Dim i As Integer
        Dim k As Integer
        Dim breakPos As Integer
        Dim sourceAbbreviationFound As Boolean
        Dim abbreviation As String = ""
        Dim spacePos2 As Integer
        Dim intoTextSpacePos As Integer = 0

        ' Default when no break is accepted: one past the end of thePar.
        posOfESP = thePar.Length + 1
        ' A {pAr} marker overrides every rule: the segment ends on the last character of the first
        ' marker at or after segStartPos (a marker at 20 gives 24), or at the end of thePar when
        ' none follows the start.
        If InStr(thePar, "{pAr}") > 0 Then
            i = InStr(segStartPos, thePar, "{pAr}")
            If i > 0 Then
                posOfESP = i + 4
                Exit Sub
            Else
                posOfESP = thePar.Length
                Exit Sub
            End If
        End If

        If segmentAtParagraphs Then
            posOfESP = thePar.Length
            Exit Sub
        End If
        ' The soft break is appended to ListOfSegmentBreaks only once, and the change stays for
        ' later calls.
        If segmentAtSoftBreaks And InStr(ListOfSegmentBreaks, softBreak) = 0 Then ListOfSegmentBreaks += softBreak

        sourceAbbreviationFound = False
        ' Each break character is scanned on its own, and the earliest accepted break over all of
        ' them wins.
        For i = 1 To ListOfSegmentBreaks.Length
            sourceAbbreviationFound = False 'set to reset the invalid dot check
            breakPos = thePar.Length
            k = segStartPos
            Do
                ' fromPos is the position just after the next break character, or 1 when none
                ' remains, which ends the scan for this character.
                fromPos = InStr(k, parCopy, Mid(ListOfSegmentBreaks, i, 1)) + 1
                If fromPos < 2 Then Exit Do
                While fromPos < parCopy.Length And Mid(parCopy, fromPos, 1) = Chr(6)
                    fromPos += 1
                End While
                ' A break within the last two characters of parCopy is always accepted.
                If fromPos > parCopy.Length - 2 Then  ' 2, to avoid addressing <6> characters.
                    sourceAbbreviationFound = True
                Else
                    spacePos2 = 0
                    ' A soft break or user segment break right before fromPos is always a
                    ' boundary, and fromPos is pulled back onto it.
                    If Mid(parCopy, fromPos - 1, 1) = softBreak Then
                        sourceAbbreviationFound = True
                        fromPos -= 1
                        spacePos2 = 1
                    End If
                    If Mid(parCopy, fromPos - 1, 1) = userSegmentBreak Then
                        sourceAbbreviationFound = True
                        fromPos -= 1
                        spacePos2 = 1
                    End If
                    ' Otherwise the language rules decide. Family 3 and no-caps languages accept
                    ' any break and pull fromPos back onto the punctuation. Other languages need a
                    ' space followed by a character equal to its own upper case, so "end. The"
                    ' breaks but "e.g. the" does not; digits and punctuation also pass this test.
                    If spacePos2 = 0 Then
                        If languageFamily(0) = 3 Then
                            'Thai type languages (no spaces needed after punctuation).
                            sourceAbbreviationFound = True
                            fromPos = fromPos - 1
                        Else
                            sourceAbbreviationFound = Mid(parCopy, fromPos, 1) = " "
                            If languageRuleNoCaps(0) Then
                                sourceAbbreviationFound = True
                                fromPos -= 1
                            Else
                                sourceAbbreviationFound = Mid(parCopy, fromPos, 1) = " " And
                                    Mid(parCopy, fromPos + 1, 1).ToUpper = Mid(parCopy, fromPos + 1, 1)
                            End If
                        End If
                    End If
                End If

                ' For a dot break, the word before the dot is looked up in
                ' actingSourceAbbreviations. In "see Mr. Smith" the dot is at 7, fromPos is 8 and
                ' the previous space is at 4, so the word is Mid(parCopy, 5, 3) = "Mr."; the list
                ' is searched for ",Mr.,", and a listed word cancels the break.
                If fromPos > 1 Then
                    spacePos = InStrRev(parCopy, " ", fromPos - 1)
                    intoTextSpacePos = 0
                    If spacePos > 0 And Mid(thePar, fromPos - 1, 1) = "." And sourceAbbreviationFound Then
                        If fromPos - spacePos - 1 > 0 Then
                            abbreviation = Replace(Mid(parCopy, spacePos + 1, fromPos - spacePos - 1), Chr(6), "")
                        Else
                            ' An empty word is replaced by a fixed filler text before the lookup.
                            abbreviation = "lk!:io"
                        End If
                        'now to check if it is a known abbreviation
                        If InStr(actingSourceAbbreviations, "," & abbreviation & ",") > 0 Then  'recognized abbreviation
                            sourceAbbreviationFound = False
                            ' A listed single capital letter with its dot restores the break,
                            ' unless the words before and after it both start with a capital: in
                            ' "met John F. Kennedy", "John" and "Kennedy" both start upper case,
                            ' so no break is made after "F.".
                            If InStr("§A.§B.§C.§D.§E.§F.§G.§H.§I.§J.§K.§L.§M.§N.§O.§P.§Q.§R.§S.§T.§U.§V.§W.§X.§Y.§Z.§", abbreviation) > 0 Then
                                'avoiding legal references like 70 A.2d 180; and 7 N.Y.2d 232, 235.
                                sourceAbbreviationFound = True
                                intoTextSpacePos = InStrRev(parCopy, " ", spacePos - 1)
                                spacePos2 = InStrRev(parCopy, Chr(6), spacePos - 1)
                                ' And binds tighter than Or here: a Chr(6) after the previous
                                ' space takes its place, and any Chr(6) is used when no space was
                                ' found.
                                If spacePos2 > 0 And spacePos2 > intoTextSpacePos Or intoTextSpacePos = 0 Then intoTextSpacePos = spacePos2
                                If intoTextSpacePos = 0 Then intoTextSpacePos = 1
                                If Len(abbreviation) = 2 And InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(parCopy, intoTextSpacePos + 1, 1)) > 0 Then
                                    'likely something like A.D., like in 23 B.C.
                                    intoTextSpacePos = InStr(spacePos + 1, parCopy, " ")
                                    spacePos2 = InStr(spacePos + 1, parCopy, Chr(6))
                                    If spacePos2 > 0 And spacePos2 < intoTextSpacePos Then intoTextSpacePos = spacePos2
                                    ' When no space follows the letter, the test reads the last
                                    ' character of parCopy.
                                    If intoTextSpacePos = 0 Then intoTextSpacePos = Len(parCopy) - 1
                                    If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(parCopy, intoTextSpacePos + 1, 1)) > 0 Then
                                        sourceAbbreviationFound = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                If fromPos > 1 And Mid(ListOfSegmentBreaks, i, 1) = ":" Then
                    'a condition specifically for a colon at the end of a sentence.
                    'colons will still likely not be safe if broken down (for other reasons).
                    spacePos = InStrRev(parCopy, " ", fromPos - 1)
                    If spacePos > 0 And sourceAbbreviationFound Then
                        If fromPos - spacePos - 1 > 1 Then
                            abbreviation = Replace(Mid(parCopy, spacePos + 1, fromPos - spacePos - 1), Chr(6), "")
                        Else
                            abbreviation = "lk!:io"
                        End If
                    End If
                End If

                'should we break at this point?
                If sourceAbbreviationFound And fromPos > segStartPos AndAlso isTranslatable(Mid(parCopy, segStartPos, fromPos - segStartPos)) Then
                    breakPos = fromPos
                    Exit Do
                End If
                ' The search start always moves forward by at least two, so a break that was
                ' pulled back onto its own character is not found again.
                If fromPos <= k Then fromPos = k + 1
                k = fromPos + 1
            Loop
            If breakPos < posOfESP Then posOfESP = breakPos
        Next

        ' The end is moved back over trailing whitespace, never below 2 or below segStartPos; this
        ' also brings a break found on the space after punctuation back onto the punctuation
        ' itself.
        If posOfESP > 1 Then
            While InStr(listOfWhiteSpaces, Mid(thePar, posOfESP, 1)) > 0 And posOfESP > 2 And posOfESP > segStartPos
                posOfESP -= 1
            End While
        End If
        ' A result before the start falls back to the full length of parCopy.
        If posOfESP < segStartPos Then posOfESP = parCopy.Length

    End Sub

    ''' <summary>
    ''' Joins field 1 of the QAreturns entries with " ~ " separators into one line and shows it in
    ''' LabelQAtape.
    ''' </summary>
    Public Sub QAtapeRefresh()

        '---------------------------------------------------------------------------
        'reout QA report in Tape mode
        '---------------------------------------------------------------------------
        Dim i As Integer = 0
        Dim j As Integer
        Dim QAreportInTape As String = ""
        Dim TapeLabel As Label = Solnorix.LabelQAtape

        If Not TapeLabel.Visible Then TapeLabel.Visible = True

        For i = 0 To QAreturns.Length - 1
            ' Entries of three characters or fewer are skipped, but one found past index 5 ends
            ' the scan.
            If Len(QAreturns(i)) > 3 Then
                zh = Split(QAreturns(i), vbTab)
                QAreportInTape = QAreportInTape & zh(1) & " ~ "
            Else
                If i > 5 Then Exit For
            End If
        Next

        ' The length limit is 150 characters when fnPtr(fileChannel, 10) is 1 and 300 otherwise; i
        ' is reused to hold it.
        If fnPtr(fileChannel, 10) = 1 Then i = 150 Else i = 300    '150 if in minimal. toolbar

        ' Over the limit, up to ten sections running from gloArrow to "~§" are cut; j starts at 0
        ' because it is only declared.
        If QAreportInTape.Length > i Then
            i = InStr(QAreportInTape, gloArrow)
            While i > 0 And j < 10
                DeleteBetween(QAreportInTape, gloArrow, "~§", CompareMethod.Binary, 0)
                i = InStr(QAreportInTape, gloArrow)
                j += 1
            End While
        End If

        ReplaceIfFound(QAreportInTape, "Glo:", "", CompareMethod.Binary)
        ReplaceIfFound(QAreportInTape, "~§", "", CompareMethod.Binary)

        ' Drops a trailing ", " in the last five characters, then the final " ~ " separator: for
        ' "Tags ~ ", "~" is at 6, above 7 - 3, so the text becomes "Tags ".
        If QAreportInTape.Length > 4 Then
            i = InStrRev(QAreportInTape, ", ")
            If i > QAreportInTape.Length - 5 Then QAreportInTape = Mid(QAreportInTape, 1, i - 1)
            i = InStrRev(QAreportInTape, "~")
            If i > QAreportInTape.Length - 3 Then QAreportInTape = Mid(QAreportInTape, 1, i - 1)
        End If

        TapeLabel.Text = QAreportInTape

        ' Only the local reference is cleared; the label stays on the form.
        TapeLabel = Nothing
    End Sub

    ''' <summary>
    ''' Fills QAform.dgvGlo from QAreturns. autoMode 6 always uses the grid. In other modes, when
    ''' the target browser is visible, minimal setup leads to the tape or to nothing, and
    ''' qaFullInTape leads to the tape; otherwise the grid is filled only when qaFullIPostIt is set.
    ''' </summary>
    Sub QAformRefresh()

        '---------------------------------------------------------------------------------------------------------------------------------------------------------------
        'Refreshes the data in the QA form grid view
        '---------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim rowID As Integer = 0
        Dim colID As Integer
        Dim tmpI As Integer
        Dim QAbackground As Color

        If autoMode <> 6 Then
            If Solnorix.WebBrowserTarget.Visible Then
                If catMinimalSetup Then
                    'so, it is minimal set up.
                    'now, is the QA in tape visible?
                    If Not catMinimalQAinTape Then GoTo exitSub
                    QAtapeRefresh()
                    GoTo exitSub
                End If
                If qaFullInTape Then
                    QAtapeRefresh()
                    GoTo exitSub
                End If
            End If

            If Not qaFullIPostIt Then GoTo exitSub
        End If

        ' blockEvents stays True while the grid is rebuilt and is reset only at the end; the early
        ' exits above leave it untouched.
        blockEvents = True
        If Not QAform.IsHandleCreated Then QAform.Show()
        With QAform.dgvGlo
            If .Rows.Count > 0 Then
                blockEvents = True
                If autoMode = 6 Then
                    .Rows.Clear()
                Else
                    QAformClearDGV()
                End If
            End If
            colID = .Columns.Count
            ' autoMode 7 gives a small post-it; both branches set the form to the same zoomed 200
            ' by 200 size.
            If autoMode = 7 Then
                'something very small only showing the QA errors
                QAbackground = Color.FromArgb(243, 218, 108)
                QAform.Height = reZoom(200)
                QAform.Width = reZoom(200)
            Else
                QAbackground = idleTabBackColor
                QAform.Height = reZoom(200)
                QAform.Width = reZoom(200)
            End If

            ' Full styling runs only when the form colour differs from the wanted one, because the
            ' form keeps the colour set here or at the end of this method.
            If QAform.BackColor <> QAbackground Then
                If autoMode = 7 Then
                    'a post-it for QA errors
                    QAform.BackColor = QAbackground
                    QAform.TransparencyKey = QAbackground

                    ' The form colour doubles as TransparencyKey, so its background is not drawn;
                    ' the grid and Label2 use a shade one step off in red (242 rather than 243),
                    ' so they stay visible.
                    QAbackground = Color.FromArgb(242, 218, 108)
                    .BorderStyle = BorderStyle.None
                    .RowsDefaultCellStyle.BackColor = QAbackground
                    .RowsDefaultCellStyle.ForeColor = Color.Black
                    .DefaultCellStyle.SelectionBackColor = QAbackground
                    .DefaultCellStyle.SelectionForeColor = Color.Black

                    QAform.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    QAform.ControlBox = False
                    QAform.Text = ""

                    With QAform.Label1
                        .AutoSize = False
                        .Width = 61
                        .Height = 29
                        .Image = My.Resources.postIt
                        .BorderStyle = BorderStyle.None
                        .Padding = New Padding(0)
                        .ImageAlign = ContentAlignment.MiddleCenter
                        .Text = ""
                        ' The post-it image label is pinned to the bottom-right corner of the
                        ' client area.
                        .Top = QAform.ClientSize.Height - .Height
                        .Left = QAform.ClientSize.Width - .Width
                        .Visible = True
                        .BringToFront()
                    End With

                    .ScrollBars = ScrollBars.None
                    .ReadOnly = True
                    QAform.Text = ""
                    .Columns(0).Visible = False
                    .Columns(1).Width = QAform.ClientSize.Width
                    .Width = QAform.ClientSize.Width

                    .Height = QAform.ClientSize.Height
                    .RowsDefaultCellStyle.Padding = New Padding(0)
                    .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False

                    ' Label2 fills the whole client area in the visible shade, behind the grid.
                    With QAform.Label2
                        .Top = 0
                        .Left = 0
                        .Width = QAform.ClientSize.Width
                        .Height = QAform.ClientSize.Height
                        .BackColor = QAbackground
                        .Visible = True
                        .SendToBack()
                    End With
                Else
                    setGridColorsAndFont(QAform.dgvGlo)

                    .DefaultCellStyle.SelectionBackColor = gridBackColor
                    .DefaultCellStyle.SelectionForeColor = gridTextColor
                    .ScrollBars = ScrollBars.Both
                    QAform.Text = "QA report.       Click a segment number to reach it."

                    .Columns(0).Width = 40
                    .Columns(1).Width = .Width - 68

                    .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                End If
            Else
                'now just to take care of the colors
                If autoMode = 7 Then
                    QAbackground = Color.FromArgb(242, 218, 108)
                End If
            End If

            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .DefaultCellStyle.Font = uiFont
            .ColumnHeadersVisible = False

            rowID = 0
            ' colID is reused as the index into QAreturns; a trimmed entry shorter than three
            ' characters ends the list.
            For colID = 0 To QAreturns.Length - 1
                If Len(Trim(QAreturns(colID))) < 3 Then Exit For
                QAreturns(colID) = Replace(QAreturns(colID), "~§", "")
                zh = Split(QAreturns(colID), vbTab)
                ' Entries need more than three tab fields. In mode 6 each one gives three rows: a
                ' header with the segment number and the message upper-cased up to its colon
                ' ("Terminology: x" becomes "TERMINOLOGY: x"), then the source in zh(3) and the
                ' target in zh(4), each shown as "[empty!]" when blank.
                If zh.Length > 3 Then
                    ReDim zg(1)
                    If autoMode = 6 Then
                        zg(0) = vbCrLf & zh(0)
                        tmpI = InStr(zh(2), ":")
                        If tmpI > 0 Then zh(2) = UCase(Mid(zh(2), 1, tmpI)) & Mid(zh(2), tmpI + 1)
                        zg(1) = vbCrLf & zh(2) & ": "
                    Else
                        zg(0) = " "
                        zg(1) = zh(2)
                    End If
                    ' Mode 6 adds a header only while rowID is at most 19, so at most seven
                    ' entries (21 rows) appear; other modes stop after 12 rows.
                    If rowID > 19 Then Exit For
                    QAformUpdateRow(rowID)
                    rowID += 1
                    If autoMode = 6 Then
                        If Len(zh(3).Trim) < 1 Then zh(3) = "[empty!]"
                        zg(0) = ""
                        zg(1) = zh(3)
                        QAformUpdateRow(rowID)
                        .Rows(rowID).Cells(1).Style.BackColor = editorSourceColorBack
                        .Rows(rowID).Cells(1).Style.ForeColor = editorTextForeColor
                        rowID += 1
                        If Len(zh(4).Trim) < 1 Then zh(4) = "[empty!]"
                        zg(0) = ""
                        zg(1) = zh(4)
                        QAformUpdateRow(rowID)
                        .Rows(rowID).Cells(1).Style.BackColor = editorTarget100ColorBack
                        .Rows(rowID).Cells(1).Style.ForeColor = editorTextForeColor
                        rowID += 1
                    Else
                        If rowID > 11 Then Exit For
                    End If
                End If
            Next colID

            'for the no termwork case.
            If autoMode = 7 Then
                'make sure that there is indeed an empty array before adding a row.
                If zg.Length < 2 Then ReDim zg(2)
                ' With no reportable rows, one placeholder row carries the message; that row is
                ' added only if the grid is empty.
                If rowID < 1 Then
                    If .Rows.Count < 1 Then
                        zg(0) = ""
                        zg(1) = ""
                        .Rows.Add(zg)
                    End If
                    .Rows(0).Cells(1).Value = "No QA checks to report"
                End If
                ' rowID is reused as a pixel height: the form's non-client height plus 3 plus
                ' every row height, capped at the client height, becomes the grid height.
                rowID = QAform.Height - QAform.ClientSize.Height + 3
                For colID = 0 To .Rows.Count - 1
                    rowID += .Rows(colID).Height
                Next
                If rowID > QAform.ClientSize.Height Then rowID = QAform.ClientSize.Height

                .Height = rowID

                If rowID > reZoom(200) Then QAform.Height = rowID + 4
            Else
                ' Segment numbers in column 0 are underlined and coloured for the theme, matching
                ' the title text that asks the user to click them.
                QAform.BackColor = QAbackground
                .AutoResizeRows()
                If currentTheme = Themes.dark Then
                    .Columns(0).DefaultCellStyle.ForeColor = Color.LightBlue
                Else
                    .Columns(0).DefaultCellStyle.ForeColor = Color.DarkBlue
                End If
                .Columns(0).DefaultCellStyle.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Underline)
                .Columns(1).DefaultCellStyle.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Regular)
            End If

            .BackgroundColor = QAbackground

            ' With two or more rows the grid first moves to row 1, column 1; CurrentCell is then
            ' cleared, leaving no cell selected.
            If .Rows.Count > 1 Then .CurrentCell = .Item(1, 1)
        End With

        QAform.dgvGlo.CurrentCell = Nothing
        blockEvents = False

exitSub:
    End Sub

    ''' <summary>
    ''' Writes zg(0) and zg(1) into row rowID, reusing an existing row or adding one at the end, so
    ''' rowID must not exceed the current row count. For messages containing "Terminology" or
    ''' "proper", the text after the first colon moves into the row's Tag and only the part before
    ''' it is shown: "Terminology: bank" shows "Terminology" and tags " bank". zg(1) itself is
    ''' shortened as well.
    ''' </summary>
    Public Sub QAformUpdateRow(ByVal rowID As Integer)
        Dim tSplit As Integer = 0
        Dim cmt As String = ""

        If InStr(zg(1), "Terminology") > 0 Then tSplit = 1
        If InStr(zg(1), "proper") > 0 Then tSplit = 1
        ' Any exception is swallowed, leaving the row with whatever was set before it.
        Try
            If tSplit = 1 Then
                tSplit = InStr(zg(1), ":")
                If tSplit > 0 Then
                    cmt = Mid(zg(1), tSplit + 1)
                    zg(1) = Mid(zg(1), 1, tSplit - 1)
                End If
            End If
            If rowID < QAform.dgvGlo.Rows.Count Then
                QAform.dgvGlo.Rows(rowID).Cells(1).Value = zg(1)
                QAform.dgvGlo.Rows(rowID).Cells(0).Value = zg(0)
            Else
                QAform.dgvGlo.Rows.Add(zg)
            End If
            ' The Tag is set on every call, so a row without a split gets an empty string.
            QAform.dgvGlo.Rows(rowID).Tag = cmt

            ' Messages mentioning "Tag" are shown bold red; in mode 7 the colour goes on the whole
            ' row, otherwise only on column 1, whose normal colour is gridTextColor.
            If autoMode = 7 Then
                If InStr(zg(1), "Tag") > 0 Then
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Bold)
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.ForeColor = Color.Red
                Else
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = uiFont
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.ForeColor = Color.Black
                End If
            Else
                If InStr(zg(1), "Tag") > 0 Then
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Bold)
                    QAform.dgvGlo.Item(1, rowID).Style.ForeColor = Color.Red
                Else
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = uiFont
                    QAform.dgvGlo.Item(1, rowID).Style.ForeColor = gridTextColor
                End If
            End If
        Catch ex As Exception
            'do nothing.
        End Try
    End Sub

End Module
