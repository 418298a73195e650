' Builds a match-analysis report for the open document and drives the autocomplete popup of the
' target editor. analyseOneFile runs one pass over the file with theJob set to analysis, totals
' analysisCounters into row 10, and writes compact marker text that ListReplace expands into an
' HTML table shown by Concordance. processAutoComplete reads the segment and caret text through
' browser scripts, then uses the last one or two characters to fill DataGridView2 with missing
' tags, glossary items or source-word phrases. getCursorCoordinates, showPopup and
' makeGridView2Visible then place and show or hide the grid. Event guards (isGridBusy,
' blockEvents, vbBusy) stay set while the grid is filled, and zh is shared scratch between
' processAutoComplete and getCursorCoordinates.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Thread
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Microsoft.Office.Interop

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub analyseOneFile()
        Dim j As Integer, charsPerWord As Single
        ' dataBlock is saved here and restored after the pass, so the analysis leaves the current
        ' block and singleBlock as they were.
        Dim theText As String = dataBlock
        theJob = 2   'analysis
        resetTwoDimStringArray(regularTags, 0)
        ProcessEntireFile("Analysing")
        theJob = 0
        dataBlock = theText : singleBlock = dataBlock
        ' Row 10 becomes the column totals of rows 0 to 9, and a zero total is raised to 1 so the
        ' percentage divisions below cannot divide by zero; an empty document therefore reports
        ' totals of 1.
        For j = 0 To 9
            analysisCounters(10, j) = 0
            For i As Integer = 0 To 9
                analysisCounters(10, j) += analysisCounters(i, j)
            Next
            If analysisCounters(10, j) = 0 Then analysisCounters(10, j) = 1
        Next
        ' theText closes the previous row with "]" and opens an indented cell; the markers §, *, ]
        ' and [ are all expanded into real table markup at the end.
        theText = "]<tr><td style=""padding-left:40px;"">"
        thisEntry = htmlHeader & "</head>" & bodyHTML & "<style> table, tr, td {border: 1px solid silver; border-collapse: collapse;}</style>"
        thisEntry &= "&nbsp;<big><b>ANALYSIS REPORT</b></big>"
        thisEntry &= "<p>&nbsp;Document: " & fileName(fileChannel, 0) & "<br>"
        thisEntry &= "&nbsp;Translation Memory: " & fileName(mtFnnb, 0) & "</p>"
        thisEntry &= "<table id=docTable cellpadding=8>"
        If analysisCounters(10, 1) < 1 Then analysisCounters(10, 1) = 1
        thisEntry &= "<tr style=""background-color: #EEEEEE; color:black;""><td>Match Types§Segments§Words§Chars§Percent§Tags"
        ' Column 6 prints as segments, 1 as words, 0 as chars and 2 as tags; Repetitions is a
        ' share of words, while the TM rows below are shares of chars. The Integer j rounds the
        ' result, e.g. 150 of 600 words gives 25.
        j = analysisCounters(7, 1) / analysisCounters(10, 1) * 100
        thisEntry &= "][Repetitions§" & analysisCounters(7, 6) & "*" & analysisCounters(7, 1) & "*" & analysisCounters(7, 0) & "*" & j & "*" & analysisCounters(7, 2)
        thisEntry &= "]<tr><td colspan=6>TM Matches"
        If analysisCounters(10, 0) < 1 Then analysisCounters(10, 0) = 1
        j = analysisCounters(5, 0) / analysisCounters(10, 0) * 100
        ' The printed bands come from counter rows in the order 5, 1, 2, 3, 4, 0, so row 5 holds
        ' exact matches and row 0 unmatched text.
        thisEntry &= theText & "100%&nbsp;§" & analysisCounters(5, 6) & "*" & analysisCounters(5, 1) & "*" & analysisCounters(5, 0) & "*" & j & "*" & analysisCounters(5, 2)
        j = analysisCounters(1, 0) / analysisCounters(10, 0) * 100
        thisEntry &= theText & "95%-99%&nbsp;§" & analysisCounters(1, 6) & "*" & analysisCounters(1, 1) & "*" & analysisCounters(1, 0) & "*" & j & "*" & analysisCounters(1, 2)
        j = analysisCounters(2, 0) / analysisCounters(10, 0) * 100
        thisEntry &= theText & "85%-94%&nbsp;§" & analysisCounters(2, 6) & "*" & analysisCounters(2, 1) & "*" & analysisCounters(2, 0) & "*" & j & "*" & analysisCounters(2, 2)
        j = analysisCounters(3, 0) / analysisCounters(10, 0) * 100
        thisEntry &= theText & "75%-84%&nbsp;§" & analysisCounters(3, 6) & "*" & analysisCounters(3, 1) & "*" & analysisCounters(3, 0) & "*" & j & "*" & analysisCounters(3, 2)
        j = analysisCounters(4, 0) / analysisCounters(10, 0) * 100
        thisEntry &= theText & "50%-74%&nbsp;§" & analysisCounters(4, 6) & "*" & analysisCounters(4, 1) & "*" & analysisCounters(4, 0) & "*" & j & "*" & analysisCounters(4, 2)
        j = analysisCounters(0, 0) / analysisCounters(10, 0) * 100
        thisEntry &= theText & "No match&nbsp;§" & analysisCounters(0, 6) & "*" & analysisCounters(0, 1) & "*" & analysisCounters(0, 0) & "*" & j & "*" & analysisCounters(0, 2)
        thisEntry &= "][Total§" & analysisCounters(10, 6) & "*" & analysisCounters(10, 1) & "*" & analysisCounters(10, 0) & "*100*" & analysisCounters(10, 2)
        ' CInt rounds the ratio before formatting, so 5230 chars over 1000 words shows as "5.00"
        ' rather than "5.23".
        If analysisCounters(10, 1) > 0 Then charsPerWord = CInt(analysisCounters(10, 0) / analysisCounters(10, 1)) Else charsPerWord = 1.0!
        thisEntry &= "][Chars/Word§" & Format(charsPerWord, "##.00") & "</td><td colspan=4>]</table></body></html>"
        ' Each comma-separated pair maps one marker to its HTML: § and * become right-aligned cell
        ' breaks, ] ends a row and [ starts one.
        ListReplace(thisEntry, "§:</td><td align=right>,*:</td><td align=right>,]:</td></tr>,[:<tr><td>", CompareMethod.Text)
        Concordance.pageHTML = thisEntry : Concordance.Show() : DGV.Refresh()
    End Sub

    Public Sub getTextLeftOfCaret()
        ' Both values come from script functions in the target browser; processAutoComplete and
        ' getCursorCoordinates read them afterwards.
        targetAsSeenInBrowser = myInvokeScript("getSegmentText", True, "") 'get full text of segment
        textLeftOfCaret = myInvokeScript("textLeftOfCaret", True, "")     'get text up to cursor position
    End Sub

    Public Sub processAutoComplete()
        Dim j As Integer, m As Integer, i As Integer = 0, aiw As String = ""
        Dim n As Integer, zi As Integer, isBracket As Integer, isOK As Boolean, s2 As String
        getTextLeftOfCaret()
        If Len(textLeftOfCaret) < 1 Then Exit Sub 'nothing to the left of cursor
        ' ACcache collects each offered phrase as a space, the phrase and a tab, so the later
        ' case-insensitive IndexOf on a space plus the phrase drops duplicates.
        ACcache = vbTab
        trimWhiteSpaces(autoCompleteRootWord, "(<[{’'-–", -1)
        ' The root "ù" skips the character checks and goes straight to listing the placeable
        ' source words.
        If autoCompleteRootWord = "ù" Then GoTo placeableList
        j = Len(textLeftOfCaret)
        If Len(autoCompleteRootWord) > 1 Then       'autoCompleteRootWord could be "*some word"
            If InStr(moreThan, Mid(autoCompleteRootWord, 2, 1)) > 0 Then Exit Sub
            ' A root such as "*<" is cut down to its second character "<" when that is one of the
            ' root symbols.
            If InStr("<*/$", Mid(autoCompleteRootWord, 2, 1)) > 0 Then autoCompleteRootWord = Mid(autoCompleteRootWord, 2, 1) 'cut out first root character
        End If

        If j > 0 Then   'some text left of cursor, find the last 2 or 3 characters immediately to the left of the cursor
            If j > 1 Then
                ' With the caret at the end, Mid yields only the last two characters, e.g. "ab c"
                ' gives " c", which Trim reduces to "c".
                aiw = Mid(textLeftOfCaret, j - 1, 3).Trim
            Else
                ' With one character of text, Mid returns just that character.
                aiw = Mid(textLeftOfCaret, j, 2)
            End If
            trimWhiteSpaces(aiw, LeftWordBorder, -1)                       'remove white spaces, beginning of segment or other left word boundary
            trimWhiteSpaces(aiw, RightWordBorder & "’'-–", 1)   'remove white spaces or other right word boundary
        Else                                                    'no text before cursor
            If DataGridView2.Visible Then Exit Sub
            acListType = 1
            showTUsinPopup(False)
            Exit Sub
        End If

        'continuing with some text to the left
        j = Len(aiw) : i = 0
        ' Only one or two characters left after border trimming start autocompletion. In dictation
        ' mode, text containing the first dictation command keeps the popup open through i = 1.
        If j < 1 Or j > 2 Then
            If dictationMode Then
                If InStr(1, textLeftOfCaret, dicCommands(0, 1), VB.CompareMethod.Text) > 0 Then i = 1
            End If
            If acListType <> 1 And DataGridView2.Visible And i = 0 Then makeGridView2Visible(False)
            Exit Sub
        End If
        'valid one or 2 characters before cursor, check if previous character is root symbol or expansion symbol
        If j > 1 Then
            If InStr("<*/$", aiw(1)) > 0 Then
                autoCompleteRootWord = aiw(1)
            End If
        End If
        ' When aiw has two characters, both checks look at the same last character, so a root
        ' symbol in last place becomes the whole root.
        If InStr("<*/$", aiw(j - 1)) > 0 Then
            autoCompleteRootWord = aiw(j - 1)           'last character is a root symbol
        Else
            autoCompleteRootWord = aiw              'last character is a regular character, single or double
        End If
        Timer1.Stop() : timerIsStarted = False
        j = Len(autoCompleteRootWord)
        If j < 1 Then blockEvents = False : Exit Sub
        ' These flags suppress grid and editor events while rows are added, and every path from
        ' here reaches stopIt, which clears them.
        isGridBusy = True                       'to prevent selectionCellChange event
        blockEvents = True : vbBusy = True

        ' A trailing "<", "*" or "/" lists each source tag from tagList row 1 up to the first
        ' empty name whose text is absent from the target. For example, with tags 1 to 3 and tag 2
        ' already present, entries 1 and 3 are offered.
        If "<*/".IndexOf(autoCompleteRootWord(j - 1)) > -1 Then
            DataGridView2.Rows.Clear() : i = 0
            dgv2ColIdx = 1
            dgv2ItemCount = 0
            For j = 1 To 256
                If tagList(j, 0).Length < 1 Then Exit For
                If InStr(targetAsSeenInBrowser, tagList(j, 1)) = 0 Then
                    addToAC(lessThan & CStr(j) & moreThan)
                    i += 1
                End If
            Next
            If i > 0 Then
                acListType = 2
                ' selectBestPlaceable moves the selection to the first listed cell whose text is
                ' not yet in the target.
                getCursorCoordinates() : showPopup(0) : selectBestPlaceable() : GoTo stopIt
            Else
                makeGridView2Visible(False)
                statusPrefix = "All source tags are in the target segment!"
                updateStatusBar() : flashMessage(statusPrefix) : GoTo stopIt
            End If
        End If

        If DataGridView2.Visible And dictationMode = False Then makeGridView2Visible(False)
        i = 0 : acListType = 2
        dgv2ColIdx = 1 : dgv2ItemCount = 0

        ' Each pass asks isGlossaryPlaceable for item i of the lowercased root and adds aiw as it
        ' stands after the call, stopping at the first False. m counts the rows added, and the
        ' grid is cleared only before the first one.
        While True
            aiw = autoCompleteRootWord.ToLower
            If Not isGlossaryPlaceable(aiw, i) Then Exit While     'does not contain att, sentence, or glossary items
            If m = 0 Then DataGridView2.Rows.Clear()
            addToAC(aiw)
            m += 1 : i += 1
        End While
placeableList:
        ' Source phrases are offered for "ù", or when the root is itself placeable and occurs in
        ' the source text.
        If autoCompleteRootWord = "ù" Or (isPlaceable(autoCompleteRootWord, 0) And InStr(sourceAsSeenInBrowser, autoCompleteRootWord) > 0) Then
            If autoCompleteRootWord = "ù" Then DataGridView2.Rows.Clear()
            ' zh holds up to nine candidates, each prefixed by a sort key of 111 minus (length +
            ' 10, capped at 99), so longer phrases sort first. For example, "Paris" becomes
            ' "96Paris" and "Paris Match" becomes "90Paris Match".
            zi = 0 : ReDim zh(8)
            For j = 0 To srcWords.Length - 1
                If Len(autoCompleteRootWord) < 1 Then Exit For
                isOK = False
                If srcWords(j).IndexOf(autoCompleteRootWord) = 0 Then isOK = True 'root words begins the source word
                If autoCompleteRootWord = "ù" And isPlaceable(srcWords(j), 0) Then isOK = True  'source word is a placeable
                If isOK Then
                    s2 = srcRawWords(j) : i = Len(s2) + 10 : If i > 99 Then i = 99
                    isOK = True
                    ' In "ù" mode, words that start with a digit and end with a digit or a listed
                    ' non-letter are not offered.
                    If autoCompleteRootWord = "ù" AndAlso ("0123456789".IndexOf(srcRawWords(j)(0)) > -1 And (listOfNonLetters & "0123456789").IndexOf(srcRawWords(j)(srcRawWords(j).Length - 1)) > -1) Then isOK = False
                    If isOK And ACcache.IndexOf(" " & s2, 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                        ' The cache keeps the raw word, while the displayed candidate has trailing
                        ' ",;:.!" removed.
                        ACcache &= " " & s2 & vbTab : trimWhiteSpaces(s2, ",;:.!", 1) : zh(zi) = (111 - i) & s2 : zi += 1
                        ' The phrase grows by up to six following words. After an opening-bracket
                        ' root, it stops after a word ending in a closing bracket. Otherwise it
                        ' continues only while the next word starts with a character equal to its
                        ' upper case that is not one of "<>/\;:!?", which digits also pass.
                        For n = j + 1 To j + 6  ' up to 6 words ahead
                            If n > srcRawWords.Length - 1 Then Exit For
                            If zi > zh.Length - 1 Then Exit For
                            isBracket = 0 : isOK = False
                            If Len(srcRawWords(n)) > 0 Then '  check if words enclosed within brackets should be left out
                                If InStr("({[<", autoCompleteRootWord(0)) > 0 Then
                                    isBracket = srcRawWords(n).Length : isOK = True
                                    If InStr(")}]>", Mid(srcRawWords(n), isBracket, 1)) = 0 Then isBracket = 0
                                ElseIf srcRawWords(n).Substring(0, 1).ToUpper = srcRawWords(n).Substring(0, 1) AndAlso "<>/\;:!?".IndexOf(srcRawWords(n).Substring(0, 1)) = -1 Then 'if next word capitalized but not a code or tag
                                    isOK = True
                                End If
                            End If
                            If Not isOK Then Exit For
                            s2 &= " " & srcRawWords(n) : i = Len(s2) + 10 : If i > 99 Then i = 99
                            If ACcache.IndexOf(" " & s2, 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                                ACcache &= " " & s2 & vbTab : trimWhiteSpaces(s2, ",;:.!", 1) : zh(zi) = (111 - i) & s2 : zi += 1
                            End If
                            If isBracket > 0 Then Exit For
                        Next
                        ' Scanning of the source stops once seven or more candidates exist.
                        If zi > 6 Then Exit For
                    End If
                End If
            Next
            If zi > 0 Then
                ' Only the first five slots are sorted, and any Nothing entries among them sort
                ' ahead and are skipped below; at most six rows are shown.
                Array.Sort(zh, 0, 5)
                For i = 0 To 5
                    If zh(i) IsNot Nothing AndAlso zh(i).Length > 0 Then
                        ' The leading tab leaves column 0 empty, and Mid drops the two-digit key,
                        ' giving the row {"", phrase, phrase}.
                        zg = Split(vbTab & Mid(zh(i), 3) & vbTab & Mid(zh(i), 3), vbTab)
                        If zg.Length > 2 Then ReDim Preserve zg(2)
                        If dictationMode Then zg(1) = (m + 1) & ChrW(160) & zg(1)
                        DataGridView2.Rows.Add(zg)
                        ' The Tag keeps the plain phrase even when dictation mode numbers the
                        ' visible text.
                        DataGridView2.Rows(DataGridView2.Rows.Count - 1).Cells(0).Tag = Mid(zh(i), 3)
                        m += 1
                    End If
                Next
            End If
        End If

        If m > 0 Then
            acListType = 2
            getCursorCoordinates()
            showPopup(0)
            DataGridView2.Rows(0).Cells(1).Selected = True  'moves current focus to DG
        Else
            If dictationMode = False Then
                If DataGridView2.Visible Then makeGridView2Visible(False)
            End If
        End If
stopIt:
        isGridBusy = False : blockEvents = False : vbBusy = False
        isPcom = False : Call setActiveControl(False)
    End Sub

    ''' <summary>
    ''' Returns True when the popup bottom, estimated as its top plus (rows + 1) row heights, passes
    ''' the preview's top relative to the form. For example, top 100 with five 22-pixel rows reaches
    ''' 232, which is past a preview at 200.
    ''' </summary>
    Public Function isPreviewBlockingAC() As Boolean
        Dim yPreview As Integer, DGrowHeight As Integer, bottomAC As Integer
        If DataGridView2.Rows.Count < 1 Or previewCompanion.Visible = False Then Return False
        yPreview = previewCompanion.Top - Me.Top
        If yPreview < DataGridView2.Top Then Return False
        DGrowHeight = DataGridView2.Rows(0).Height
        bottomAC = DataGridView2.Rows.Count + 1
        If DataGridView2.Top + bottomAC * DGrowHeight > yPreview Then Return True : Else : Return False
    End Function

    Public Sub makeGridView2Visible(ByVal makeVisible As Boolean)
        ' Script calls and focus changes happen only while the target browser is visible, but the
        ' red-to-blue colour reset below applies whenever the grid is hidden.
        If WebBrowserTarget.Visible Then
            If makeVisible Then
                DataGridView2.Visible = makeVisible : DGV2isFront = False
                ' Lists of ten or more items switch the browser to its wide autocomplete mode.
                If dgv2ItemCount > 9 Then
                    myInvokeScript("turnOnACwide", False, "")
                Else
                    myInvokeScript("turnOnAC", False, "")
                End If
                DataGridView2.BringToFront()
            Else
                myInvokeScript("turnOffAC", False, "")
                ' Hiding resets acListType to 0 and refreshes the status bar if it is showing a
                ' "Date:" text.
                acListType = 0
                If InStr(ToolStripStatusLabel1.Text, "Date:") > 0 Then updateStatusBar()
                DataGridView2.Visible = makeVisible
            End If
            WebBrowserTarget.Select()
        End If

        If isACred And makeVisible = False Then
            DataGridView2.DefaultCellStyle.ForeColor = Color.DarkBlue
            DataGridView2.RowsDefaultCellStyle.ForeColor = Color.DarkBlue
            isACred = False
        End If
    End Sub

    Public Sub getCursorCoordinates()
        Dim retValue As String
        retValue = myInvokeScript("getCaretXY", True, "")
        If retValue Is Nothing Then retValue = ""
        webCursor.X = 0 : webCursor.Y = 0
        ' The script result must start with a positive number. "x y" is then offset by the browser
        ' position, plus 4 pixels down.
        If Len(retValue) > 2 And CInt(Val(retValue)) > 0 Then
            zh = Split(retValue.Trim, " ")
            If zh.Length > 1 Then
                webCursor.X = CInt(Val(zh(0))) + WebBrowserTarget.Left
                webCursor.Y = CInt(Val(zh(1))) + WebBrowserTarget.Top + 4
            End If
        Else
            Dim j As Integer, i As Integer, k As Integer
            ' The fallback estimate is the text length times textCharWidth, wrapped at 80% of the
            ' width at most eight times. With width 500 and 100 chars of 8 pixels, 800 becomes
            ' 400, which is under 492, so X is Left + 400.
            i = Len(textLeftOfCaret) * textCharWidth : j = i
            While i > WebBrowserTarget.Width * 0.8 And k < 8
                k += 1
                j -= CInt(WebBrowserTarget.Width * 0.8)
                If j < 1 Then i = 1 : Exit While
                i = j : If j < WebBrowserTarget.Width - 8 Then Exit While
            End While
            webCursor.X = WebBrowserTarget.Left + i
            webCursor.Y = WebBrowserTarget.Top + WebBrowserTarget.Height - 20
        End If
    End Sub

    Public Sub selectBestPlaceable()
        Dim i As Integer, j As Integer, k As Integer
        Dim foundOne As Boolean
        Dim iw As String
        With DataGridView2
            k = 1
            ' Scans columns 1 to 12 and each row within them for the first cell whose text is
            ' missing from the target; a null cell ends that column's scan.
            While k <= 12
                For i = 0 To .Rows.Count - 1
                    j = 1 : If .Rows(i).Cells(k).Value Is Nothing Then Exit For
                    iw = .Rows(i).Cells(k).Value.ToString
                    If iw Is Nothing Then iw = "ùù"
                    j = InStr(targetAsSeenInBrowser, iw)
                    If j = 0 Then foundOne = True : Exit For
                Next
                If foundOne Then Exit While
                If k > .ColumnCount Then k = .ColumnCount - 1 : Exit While
                k += 1
            End While
            ' When no row matched, i equals Rows.Count after the loop, so the choice falls back to
            ' row 0.
            If i > .Rows.Count - 1 Then i = 0
            If i < .Rows.Count Then
                If .Rows(i).Cells(k).Visible Then .Rows(i).Cells(k).Selected = True
                dgv2RowIdx = i
            End If
            ' The chosen row and column are kept in originalMouseOffset as Y and X.
            originalMouseOffset.Y = i : originalMouseOffset.X = k
        End With
    End Sub

    Public Sub createSearchWords()
        Dim w2 As String = "", fc As String = ""
        fc = findConc(fileChannel)
        ' "&" is replaced by "H" before splitting.
        If InStr(fc, "&") > 0 Then fc = fc.Replace("&", "H")
        ' Runs of two or three spaces collapse to one. searchWords(0) then holds the whole phrase,
        ' followed by single words with hyphens split apart. For example, "state-of-art plan"
        ' gives the phrase, then "state", "of", "art" and "plan".
        If InStr(fc, " ") > 0 Then      'multi-word search
            If InStr(fc, "  ") > 0 Then
                If InStr(fc, "   ") > 0 Then
                    fc = fc.Replace("   ", " ")
                End If
                fc = fc.Replace("  ", " ")
            End If
            w2 = fc.Replace(" ", Chr(6))
            If InStr(fc, "-") > 0 Then fc = fc.Replace("-", " ")
            searchWords = Split(w2 & " " & fc)
            searchWords(0) = searchWords(0).Replace(Chr(6), " ")
        ElseIf Len(fc) > 0 Then
            searchWords = Split(fc)
        Else
            searchWords = Nothing
        End If
        ' An empty query yields Split(" "), two empty strings, so callers always receive an array.
        If searchWords Is Nothing Then searchWords = Split(" ")
        If searchWords.Length < 1 Then ReDim Preserve searchWords(1)
        For i As Integer = 0 To searchWords.Length - 1
            If searchWords(i) = Nothing Then searchWords(i) = ""
        Next
    End Sub

End Class
