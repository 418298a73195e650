' Cleans up machine-translation output, reads the edited segment from a web browser, fills and
' lays out the autocomplete grid, and picks the target background color. restoreTagsAfterMT splits
' a segment at break markers and hands each piece to restTagsAfterMT, which calls decodeU_encoded
' first and then turns placeholder markers back into numbered tags. addToAC and showPopup share
' module state. addToAC appends to ACcache and advances dgv2ItemCount and dgv2ColIdx as items
' arrive, and showPopup later sizes and places the grid from those values. showPopup computes
' pixelsPerCharInPopup and charsPerLineInPopup once, and addToAC reuses charsPerLineInPopup when
' trimming.
Imports System.Text

Partial Public Module catTool

    Public Sub decodeU_encoded(ByRef theSeg As String)
        theSeg = Replace(theSeg, "\u003c", "<") 'Google Translate
        theSeg = Replace(theSeg, "\u003e", ">")
        Dim tPos As Integer = InStr(theSeg, "\u") 'Google Translate

        Dim asciiNum As Integer
        Do While tPos > 0
            asciiNum = CInt(Val("&h" & Mid(theSeg, tPos + 2, 4))) 'this is 16bit number, higher value than 255
            If asciiNum <> 0 Then
                ' The six-character escape is overwritten in place by the decoded character plus
                ' five ChrW(5) fillers, so the string keeps its length and tPos stays valid while
                ' the search goes on.
                Mid(theSeg, tPos, 6) = ChrW(asciiNum) & StrDup(5, ChrW(5))
            End If
            ' Searching resumes past the current escape, so an escape left undecoded is skipped
            ' rather than found again.
            tPos = InStr(tPos + 4, theSeg, "\u")
        Loop
        ' All fillers are dropped in one pass at the end; any ChrW(5) already in the input is
        ' removed as well.
        theSeg = theSeg.Replace(ChrW(5), "")
    End Sub

    ''' <summary>
    ''' Restores tags in a segment returned by machine translation, both updating theSeg and
    ''' returning it. When &lt;wbr&gt; or &lt;hr&gt; breaks are present, each piece between breaks
    ''' goes through restTagsAfterMT on its own.
    ''' </summary>
    Public Function restoreTagsAfterMT(ByRef theSeg As String) As String
        If InStr(theSeg, "<wbr>") + InStr(theSeg, "<hr>") > 0 Then
            ' Renaming <hr> to <wbrhr> lets one Split on "<wbr" cut at both kinds of break, so
            ' pieces after a break start with ">" or "hr>". Example: "a<hr>b" splits into "a" and
            ' "hr>b".
            theSeg = Replace(theSeg, "<hr>", "<wbrhr>")
            Dim aTrans() As String = Split(theSeg, "<wbr")
            theSeg = ""
            strBuild3 = New StringBuilder("")
            For k = 0 To aTrans.Length - 1
                restTagsAfterMT(aTrans(k))
                strBuild3.Append(aTrans(k))
                ' Each break is put back as " <wbr", so every rejoined break gains a leading
                ' space; "a<hr>b" comes back as "a <hr>b" once the rename is undone below.
                If k < aTrans.Length - 1 Then strBuild3.Append(" <wbr")
            Next
            theSeg = Replace(strBuild3.ToString, "<wbrhr>", "<hr>")
        Else
            restTagsAfterMT(theSeg)
        End If
        ' Collapses double spaces left by the rejoining or by the tag restoration.
        theSeg.ReplaceIfFound("  ", " ", vbBinaryCompare)
        Return theSeg
    End Function

    ''' <summary>
    ''' Cleans one piece of machine-translation output in place. It decodes escapes, strips html
    ''' wrappers and turns &amp;nbsp; into a no-break space. It then rewrites each placeholder
    ''' bounded by aiStartTag(mtChannel) and aiEndTag(mtChannel) as lessThan, tag number, moreThan,
    ''' with spacing chosen by a mode digit.
    ''' </summary>
    Public Sub restTagsAfterMT(ByRef theSeg As String)
        Dim tPos As Integer 'indicates position in string when searching.
        Dim tPos2 As Integer 'indicates second tag position, when searching second tag.
        Dim space1 As String = " "
        Dim tagTransCode As String = ""
        If InStr(1, theSeg, "\u", vbTextCompare) > 0 Then
            decodeU_encoded(theSeg) 'Google Translate sometimes alters \u into \u005c
        End If
        If InStr(1, theSeg, "html>", vbTextCompare) > 0 Then
            theSeg.ReplaceIfFound("<html>", "", vbTextCompare)
            theSeg.ReplaceIfFound("</html>", "", vbTextCompare)
        End If
        If InStr(1, theSeg, "&nbsp;", vbTextCompare) > 0 Then
            theSeg = Replace(theSeg, "&nbsp;", Chr(160), , , vbTextCompare)
        End If
        ' Spaces after an end marker or before a start marker are removed here, so spacing is
        ' re-added below only where the mode digit asks for it.
        If InStr(1, theSeg, aiEndTag(mtChannel) & " ", vbTextCompare) > 0 Then
            theSeg = Replace(theSeg, aiEndTag(mtChannel) & " ", aiEndTag(mtChannel))
        End If
        If InStr(1, theSeg, " " & aiStartTag(mtChannel), vbTextCompare) > 0 Then
            theSeg = Replace(theSeg, " " & aiStartTag(mtChannel), aiStartTag(mtChannel))
        End If
        ' From the third character after a start marker up to the end marker, non-digits are
        ' marked with ChrW(6) and deleted after the loop. Marking instead of deleting keeps tPos
        ' and tPos2 valid during the scan.
        If Len(mtProperties(mtChannel).mtTagPlaceHolder) > 1 Then 'remove digits in mtTagPlaceHolders.
            tPos = InStr(theSeg, aiStartTag(mtChannel))
            Do While tPos > 0
                tPos2 = InStr(tPos, theSeg, aiEndTag(mtChannel))
                ' A placeholder whose end marker lies three or fewer characters after its start
                ' stops this cleanup for the rest of the string, not just for that placeholder.
                If tPos2 <= tPos + 3 Then
                    Exit Do
                End If
                For i2 = tPos + 2 To tPos2 - 1
                    If InStr("0123456789", Mid(theSeg, i2, 1)) = 0 Then
                        Mid(theSeg, i2, 1) = ChrW(6) 'temp chrw(6) for each non-digit
                    End If
                Next
                tPos = InStr(tPos + 1, theSeg, aiStartTag(mtChannel))
            Loop
            theSeg.ReplaceIfFound(ChrW(6), "", vbBinaryCompare)
        End If

        ' Second pass: a placeholder is rewritten only when its end marker is 4 to 6 characters
        ' after the start. The character at tPos+2 is the mode digit and the next two hold the tag
        ' number, with one leading zero dropped. For example, mode 2 with number "07" becomes a
        ' space followed by lessThan, 7, moreThan.
        tPos = InStr(theSeg, aiStartTag(mtChannel))
        Do While tPos > 0
            tPos2 = InStr(tPos, theSeg, aiEndTag(mtChannel))
            If tPos2 > tPos + 3 And tPos2 - tPos < 7 Then
                If Mid(theSeg, tPos + 3, 1) = "0" Then
                    tagTransCode = Mid(theSeg, tPos + 4, 1)
                Else
                    tagTransCode = Mid(theSeg, tPos + 3, 2)
                End If
                ' Each case replaces every identical copy of the span from tPos through the first
                ' character of the end marker, not only the one at tPos. A mode digit outside 1 to
                ' 4 leaves the span unchanged.
                Select Case Mid(theSeg, tPos + 2, 1)
                    Case "1" 'in Google shuffle, tag 1 and 3 behave like tag 2 but word space kept when preceded by tag 1 and first translation word follows without space
                        theSeg = theSeg.Replace(Mid(theSeg, tPos, tPos2 - tPos + 1), lessThan & tagTransCode & moreThan)
                    Case "2"
                        theSeg = theSeg.Replace(Mid(theSeg, tPos, tPos2 - tPos + 1), space1 & lessThan & tagTransCode & moreThan)
                    Case "3"
                        theSeg = theSeg.Replace(Mid(theSeg, tPos, tPos2 - tPos + 1), lessThan & tagTransCode & moreThan & space1)
                    Case "4"
                        theSeg = theSeg.Replace(Mid(theSeg, tPos, tPos2 - tPos + 1), space1 & lessThan & tagTransCode & moreThan & space1)
                End Select
            End If
            ' Searching resumes two characters further on, whether or not a rewrite happened.
            tPos = InStr(tPos + 2, theSeg, aiStartTag(mtChannel))
        Loop
        ' Entities are decoded only when &lt; is present, so a lone &gt; with no &lt; anywhere
        ' stays encoded.
        If InStr(1, theSeg, "&lt;", vbBinaryCompare) > 0 Then
            theSeg = Replace(theSeg, "&lt;", "<")
            theSeg = Replace(theSeg, "&gt;", ">")
        End If
        ' A tag numbered 0 is dropped entirely.
        theSeg.ReplaceIfFound(lessThan & "0" & moreThan, "", vbBinaryCompare)

        ' A single Replace pass turns three or four spaces into two, so longer runs are shortened
        ' rather than fully collapsed.
        If InStr(theSeg, "  ") > 0 Then
            theSeg = theSeg.Replace("  ", " ")
        End If
    End Sub

    ''' <summary>
    ''' Returns the inner HTML of the browser element with id "segment" as plain text. It returns an
    ''' empty string when there is no document or no such element, or when reading it throws.
    ''' </summary>
    Public Function getBrowserSegmentInnerHTML(theBrowser As WebBrowser) As String
        Dim j As Integer
        If theBrowser.Document Is Nothing Then
            Return ""
        End If
        If theBrowser.Document.GetElementById("segment") Is Nothing Then
            Return ""
        End If
        Try
            getBrowserSegmentInnerHTML = theBrowser.Document.GetElementById("segment").InnerHtml
            If getBrowserSegmentInnerHTML Is Nothing Then getBrowserSegmentInnerHTML = ""
            If InStr(getBrowserSegmentInnerHTML, "&") + InStr(getBrowserSegmentInnerHTML, "<") > 0 Then
                ' The list passed to ListReplace pairs &lt; and &gt; with angle brackets and pairs
                ' paragraph and break tags with empty text, compared without regard to case.
                ListReplace(getBrowserSegmentInnerHTML, "&lt;:<,&gt;:>,<p>:,</p>:,<br>:,<br/>:", vbTextCompare)
                If Len(getBrowserSegmentInnerHTML) > 3 Then
                    ' The backward scan begins two characters before the end, so an &nbsp; ending
                    ' in the last two characters is not replaced. Strings of three or fewer
                    ' characters skip this step.
                    j = InStrRev(getBrowserSegmentInnerHTML, "&nbsp;", Len(getBrowserSegmentInnerHTML) - 2)
                    Do While j > 0
                        ' Each "&nbsp;" is overwritten in place by six placeholder chars so the
                        ' backward scan keeps valid positions. Each group then becomes one space.
                        Mid(getBrowserSegmentInnerHTML, j, 6) = "ùùùùùù"
                        j = InStrRev(getBrowserSegmentInnerHTML, "&nbsp;", j - 1)
                    Loop
                    ' Any run of six ù characters already in the text also becomes a space here.
                    If InStr(getBrowserSegmentInnerHTML, "ùùùùùù") > 0 Then
                        getBrowserSegmentInnerHTML = Replace(getBrowserSegmentInnerHTML, "ùùùùùù", " ")
                    End If
                End If
            End If
        Catch ex As Exception
            getBrowserSegmentInnerHTML = ""
        End Try
    End Function

    ''' <summary>
    ''' Adds one autocomplete item to the second grid of the main form and records it in ACcache.
    ''' Items that start with "&lt;" or contain gloArrow always get a new row. Other items get a new
    ''' row until dgv2ItemCount reaches 10 and are then stacked into extra columns. dgv2ItemCount
    ''' counts every call, duplicates included.
    ''' </summary>
    Public Sub addToAC(strU As String)
        blockEvents = True
        ' ACcache stores each item as a space, the item and a tab, so a match needs the tab that
        ' ends the previous entry; the comparison ignores case.
        If ACcache.IndexOf(vbTab & " " & strU & vbTab, 0, StringComparison.OrdinalIgnoreCase) > -1 Then 'Ignore item already added.
            dgv2ItemCount += 1
            Exit Sub
        End If
        ' The row number and no-break space are added after the duplicate check, so the cached
        ' text includes the number.
        If dictationMode Then strU = Solnorix.DataGridView2.Rows.Count + 1 & ChrW(160) & strU 'to add line number to autocomplete list

        Dim tPos As Integer
        Dim tRow As Integer = dgv2ItemCount
        ACcache = ACcache & " " & strU & vbTab

        If strU.IndexOf("<") = 0 Then
            ' The leading tab leaves column 0 empty, so the text starts in column 1; any tabs
            ' inside strU spread it over further columns.
            tRow = Solnorix.DataGridView2.Rows.Add(Split(vbTab & strU, vbTab))
        Else
            tPos = strU.IndexOf(gloArrow) 'usually arrow as in glossary items.
            If tPos > -1 Then
                ' Mid counts from 1 while IndexOf counts from 0, so Mid(strU, tPos + 4) starts
                ' three characters after the arrow's first character. When strU begins with that
                ' remainder, only the part before the arrow is kept.
                If InStr(strU, Mid(strU, tPos + 4), vbBinaryCompare) = 1 Then 'end of source and beginning of target are same
                    strU = Mid(strU, 1, tPos)
                End If
                tRow = Solnorix.DataGridView2.Rows.Add(Split(vbTab & strU, vbTab))
            Else
                If acDoubleHeight = 3 And acListType = 1 Then
                    ' Text longer than two lines of charsPerLineInPopup, which showPopup computes,
                    ' is cut and ended with an ellipsis.
                    If charsPerLineInPopup * 2 < strU.Length Then strU = Mid(strU, 1, charsPerLineInPopup * 2) & ChrW(8230)
                End If
                ' Stacking example: with dgv2ItemCount 23 the item goes to row 3 of column 3, and
                ' each extra column is made visible at 48 pixels on first use. This path writes
                ' into rows that must already exist.
                If dgv2ItemCount \ 10 > 0 Then 'to stack 10 short items per line
                    tRow = tRow Mod 10
                    dgv2ColIdx = dgv2ItemCount \ 10 + 1
                    If Not Solnorix.DataGridView2.Columns(dgv2ColIdx).Visible Then
                        Solnorix.DataGridView2.Columns(dgv2ColIdx).Visible = True
                        Solnorix.DataGridView2.Columns(dgv2ColIdx).Width = 48
                    End If
                    Solnorix.DataGridView2.Rows(tRow).Cells(dgv2ColIdx).Value = strU
                Else
                    tRow = Solnorix.DataGridView2.Rows.Add(Split(vbTab & strU, vbTab))
                End If
            End If
        End If
        ' The tag stores the text as finally shown, at tRow and the current dgv2ColIdx; for new
        ' rows that is whatever column index earlier calls left.
        Solnorix.DataGridView2.Rows(tRow).Cells(dgv2ColIdx).Tag = strU
        dgv2ItemCount += 1
    End Sub

    ''' <summary>
    ''' Sizes, places and shows the autocomplete grid unless autoMode is non-zero. acListType 2
    ''' shows a compact list at webCursor. Other types show a wide drop-down under the target
    ''' browser with column 0 visible, and may switch to wrapped double-height lines.
    ''' </summary>
    Public Sub showPopup(ACidx As Integer)
        If autoMode <> 0 Then Exit Sub
        Dim i As Integer
        Dim thePingResult As String = ""
        Dim k As Integer
        Dim thisW As Integer
        Dim thisH As Integer
        Dim tW As Integer
        Dim testwidth As Integer
        Dim longestString As String = "W"
        Dim testSize As Size

        With Solnorix.DataGridView2

            If .Rows.Count < 1 Then
                Solnorix.ToolStripStatusLabel1.Text = ""
                Exit Sub
            End If
            If acListType = 2 Then
                .Columns(0).Visible = False
                .Columns(1).DefaultCellStyle.ForeColor = Color.DarkBlue
                If catShowNumbers Then
                    thisH = reZoom(26)
                Else
                    thisH = reZoom(4)
                End If
                .SelectionMode = DataGridViewSelectionMode.CellSelect
                ' With one column, the width comes from the longest column 1 text as measured by
                ' getTestSize; with stacked columns, the widths of visible columns 1 to 12 are
                ' summed.
                If dgv2ColIdx < 2 Then  'more than one column with autocomp, adjust to position and width of cursor:
                    longestString = "W"
                    For i = 0 To .Rows.Count - 1
                        thePingResult = .Rows(i).Cells(1).Value.ToString
                        If thePingResult Is Nothing Then thePingResult = ""
                        If thePingResult.Length > longestString.Length Then longestString = thePingResult
                    Next
                    testSize = Solnorix.getTestSize(longestString, Solnorix.WebBrowserTarget.Width + 2, 600)
                Else
                    testSize = New Size(0, 0)
                    Solnorix.DataGridView2.Columns(1).Width = 48
                    For i = 1 To 12
                        If i < .Columns.Count Then
                            If .Columns(i).Visible Then testSize.Width += .Columns(i).Width
                        End If
                        If i < .Rows.Count Then testSize.Height += .Rows(0).Height
                    Next
                End If
                thisW = testSize.Width
                ' The grid is shifted left so its right edge stays within the target browser, then
                ' kept at least 2 pixels from the left.
                If webCursor.X + thisW > Solnorix.WebBrowserTarget.Left + Solnorix.WebBrowserTarget.Width Then
                    webCursor.X = Solnorix.WebBrowserTarget.Left + Solnorix.WebBrowserTarget.Width - thisW
                End If
                If webCursor.X < 2 Then webCursor.X = 2
                .Left = webCursor.X
                .Top = webCursor.Y
                .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
            Else
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .Columns(0).Visible = True
                .Columns(0).Width = textCharWidth * 3 + 6
                thisH = 28 * gridFontSize / 10
                If catRemoteTMactive Then thisH *= 1.1
                If Solnorix.tButton10.Visible Then thisH *= 1.6
                catTopOfAC = Solnorix.WebBrowserTarget.Top + Solnorix.WebBrowserTarget.Height + 8
                .Top = catTopOfAC
                ' Pixels per character is estimated once and kept in pixelsPerCharInPopup. The
                ' sample's label width is scaled from the cell font (at least 8) to gridFontSize,
                ' divided by its length and scaled to uiSmallFont. For example, 1200 pixels over
                ' 200 characters gives 6. Results under 5 become 6, results over 24 become 16, and
                ' languageFamily(0) = 3 multiplies the value by 2.2.
                If pixelsPerCharInPopup < 0.1 Then
                    longestString = "This long string is testing the mean horizontal number of pixels per character in the AutoSuggest drop-down. It's a rough estimate to keep AutoSuggest from wrapping too much."
                    Dim customFontSize As Integer
                    testwidth = .DefaultCellStyle.Font.Size
                    If testwidth < 8 Then testwidth = 8
                    Solnorix.gridLabelTestSize.MaximumSize = New Size(2800, 100)
                    Solnorix.gridLabelTestSize.Text = longestString
                    tW = Solnorix.gridLabelTestSize.Width
                    customFontSize = Solnorix.gridLabelTestSize.Width * (gridFontSize / testwidth)
                    pixelsPerCharInPopup = customFontSize / longestString.Length
                    If gridFontSize > 0 Then pixelsPerCharInPopup = pixelsPerCharInPopup * uiSmallFont.Size / gridFontSize
                    If pixelsPerCharInPopup < 5 Then pixelsPerCharInPopup = 6
                    If pixelsPerCharInPopup > 24 Then pixelsPerCharInPopup = 16
                    If languageFamily(0) = 3 Then pixelsPerCharInPopup *= 2.2
                    charsPerLineInPopup = Solnorix.DGV.Width / pixelsPerCharInPopup
                End If

                ' Each row tag has six characters before its text, which ends at ChrW(3); k is
                ' that length, counted as at least 40. Example: at 8 pixels per character, 120
                ' characters need 960 pixels, which on an 800-pixel grid sets acDoubleHeight to 2
                ' and turns on wrapping.
                testwidth = 0
                For i = 0 To .Rows.Count - 1
                    thePingResult = Solnorix.getDgv2Tag(i, 0)
                    k = InStr(thePingResult, ChrW(3)) - 6
                    If k > 1 Then
                        If k < 40 Then k = 40
                        thisW = k * pixelsPerCharInPopup
                        If thisW > testwidth Then
                            testwidth = thisW
                        End If
                    End If

                Next
                acDoubleHeight = 1
                If testwidth > Solnorix.DGV.Width - 20 Then
                    acDoubleHeight = 2
                End If
                If fnPtr(fileChannel, 10) = 0 Then
                    .Left = Solnorix.DGV.Left + 6
                    thisW = Solnorix.DGV.Width - 12
                Else 'with validation tape, gridview left is left of web left+8
                    .Left = 4
                    thisW = Solnorix.DGV.Left + Solnorix.DGV.Width + 4
                End If
                If acDoubleHeight > 1 Then
                    .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                End If
            End If
            If thisW < 10 Then thisW = 10
            .Width = thisW

            thePingResult = .Rows(0).Cells(1).Value.ToString
            If thePingResult Is Nothing Then thePingResult = ""
            ' isACred records the current color, so the styles are set only when switching between
            ' red and dark blue.
            If acListType = 2 And InStr(thePingResult, lessThan) = 1 Then 'apply special color and wrap mode to name tag (all tags?).
                If Not isACred Then
                    .DefaultCellStyle.ForeColor = Color.Red
                    .RowsDefaultCellStyle.ForeColor = Color.Red
                    isACred = True
                End If
                .Columns(0).Visible = False
                If dgv2ItemCount < 10 Then .Columns(1).Width = thisW - 2
            Else
                If isACred Then
                    .DefaultCellStyle.ForeColor = Color.DarkBlue
                    .RowsDefaultCellStyle.ForeColor = Color.DarkBlue
                    isACred = False
                End If
            End If
            ' For list type 1, column 1 leaves room for column 0's three-character width.
            ' Otherwise column 1 spans the grid only while there are fewer than 10 items, so
            ' stacked columns keep their 48 pixels.
            If acListType = 1 Then
                .Columns(1).Width = thisW - CInt(textCharWidth * 3) - 2
                isACred = False
            Else
                If dgv2ItemCount < 10 Then .Columns(1).Width = thisW - 2
            End If

            ' maxCharInAC allows two lines at the estimated pixels per character, less 5. Each
            ' row's text is taken again from its tag, between position 7 and ChrW(3). A row marked
            ' with ChrW(8198), a space and ChrW(160) gets a waiting message instead, and text too
            ' long for two lines is cut and ended with an ellipsis.
            If acDoubleHeight > 1 And acListType = 1 Then 'double-height autosuggest lines
                thisW = thisW - thisH
                maxCharInAC = thisW / pixelsPerCharInPopup * acDoubleHeight
                maxCharInAC -= 5

                For i = 0 To .Rows.Count - 1
                    If .Rows(i).Cells(1).Value.ToString.IndexOf(ChrW(8198) & " " & ChrW(160)) > -1 Then
                        thePingResult = "Waiting for server…" & ChrW(8198) & " " & ChrW(160)
                    Else
                        thePingResult = Solnorix.getDgv2Tag(i, 0)
                    End If
                    If thePingResult Is Nothing Then thePingResult = ""
                    k = InStr(thePingResult, ChrW(3))
                    If k > 7 Then thePingResult = Mid(thePingResult, 7, k - 7)
                    If thePingResult.Length < thisW / pixelsPerCharInPopup Then
                        .Rows(i).Cells(1).Value = thePingResult
                    ElseIf thePingResult.Length < maxCharInAC Then
                        .Rows(i).Cells(1).Value = thePingResult
                    Else
                        .Rows(i).Cells(1).Value = Mid(thePingResult, 1, maxCharInAC) & ChrW(8230)
                    End If
                Next
            End If

            k = .Rows.Count

            ' Fewer than 10 rows are sized to their content; 10 or more rows get no padding and a
            ' fixed 22-pixel height. The grid height is 4 plus the row heights, with a minimum of
            ' 24.
            If k < 10 Then
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                .AutoResizeRows()
            Else
                .RowsDefaultCellStyle.Padding = New System.Windows.Forms.Padding(0)
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                .AutoResizeRows()
            End If

            thisH = 4
            For i = 0 To .Rows.Count - 1
                If k > 9 Then .Rows(i).Height = 22
                thisH += .Rows(i).Height
            Next
            If thisH < 24 Then thisH = 24
            .Height = thisH
            Solnorix.makeGridView2Visible(True)
            .FirstDisplayedScrollingRowIndex = 0

            ' The status bar shows getTUparams of the first row's tag text between ChrW(3) and
            ' ChrW(2), or up to the end when there is no ChrW(2). When ChrW(3) sits at position 7
            ' or earlier, the whole tag is shown unchanged.
            If acDoubleHeight > 0 And acListType = 1 Then 'status bar with char counts
                thePingResult = Solnorix.getDgv2Tag(0, 0)
                i = InStr(thePingResult, ChrW(3))
                k = InStr(thePingResult, ChrW(2)) 'MT or TM sign follows 2 for TMS
                If k = 0 Then k = Len(thePingResult) + 1 'index of second number
                If i > 7 Then
                    thePingResult = Mid(thePingResult, i + 1, k - i - 1)
                    thePingResult = getTUparams(thePingResult, False)
                End If
                Solnorix.ToolStripStatusLabel1.Text = thePingResult
                statusBarIsTM = True
            Else
                Solnorix.ToolStripStatusLabel1.Text = ""
            End If

            Solnorix.setActiveControl(False)

        End With
        dgv2Column = 0
    End Sub

    ''' <summary>
    ''' Sets the target background from theTU's prefix and catScore. "TM 100" sets catScore to 100
    ''' and selects the 100% color. Any other "MT " or "TM " prefix sets catScore to
    ''' catFuzzyThreshold and selects the MT or fuzzy color, so with a threshold below 100, "TM 87"
    ''' gets the fuzzy color. Without either prefix, catScore keeps its previous value.
    ''' </summary>
    Public Sub setSegmentColor(theTU As String)
        If InStr(theTU, "MT ") = 1 Then
            catScore = catFuzzyThreshold
        End If

        If InStr(theTU, "TM ") = 1 Then
            catScore = catFuzzyThreshold
            If InStr(theTU, "TM 100") = 1 Then
                catScore = 100
            End If
        End If

        Dim colorHasChanged As Boolean
        ' The 0% color is used only when the browser target is empty and the score is below the
        ' threshold. Colors are compared in HTML form, so the stored Color is updated only when
        ' that form differs.
        If targetAsSeenInBrowser.Length > 0 Or catScore >= catFuzzyThreshold Then
            If catScore > 99 Then
                If webTargetBackHTMLcolor <> htmlColor(editorTarget100ColorBack) Then
                    webTargetBackHTMLcolor = htmlColor(editorTarget100ColorBack)
                    webEditorTargetBackColor = editorTarget100ColorBack
                    colorHasChanged = True
                End If
            ElseIf InStr(theTU, "MT ") = 1 Then
                If webTargetBackHTMLcolor <> htmlColor(editorTargetMTColorBack) Then
                    webTargetBackHTMLcolor = htmlColor(editorTargetMTColorBack)
                    webEditorTargetBackColor = editorTargetMTColorBack
                    colorHasChanged = True
                End If
            Else
                If webTargetBackHTMLcolor <> htmlColor(editorTargetFuzzyColorBack) Then
                    webTargetBackHTMLcolor = htmlColor(editorTargetFuzzyColorBack)
                    webEditorTargetBackColor = editorTargetFuzzyColorBack
                    colorHasChanged = True
                End If
            End If
        Else
            ' colorHasChanged is set only when the color differs from the previous one.
            If webTargetBackHTMLcolor <> htmlColor(editorTarget0ColorBack) Then colorHasChanged = True
            webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
            webEditorTargetBackColor = editorTarget0ColorBack
        End If
        ' The QA tape label and panel follow the new color only when fnPtr(fileChannel, 10) is 1
        ' and the color has changed.
        If fnPtr(fileChannel, 10) = 1 And colorHasChanged Then
            Solnorix.LabelQAtape.BackColor = webEditorTargetBackColor
            Solnorix.Panel1.BackColor = webEditorTargetBackColor
        End If
    End Sub

End Module
