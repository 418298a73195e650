' Searches the grid editor's loaded rows for text, and handles the search box, tab labels, window
' buttons, address bar and file dialogs of the main window. FoundInPage and revFoundInPage walk
' rows and cells forward or backward and record a hit in fnPtr and findPosInFile. They use
' FoundText and revFoundText, which read the per-channel settings findText, findCase and findWW.
' When fnPtr(fileChannel, 5) is positive, those two functions also reject matches whose enclosing
' entry fails lineAtPointerIsValid. The search box, window buttons and browse icon call
' HideModeless first, and the window buttons do nothing when finalizeCell(True) returns True.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form


#Region " Find in files "
    ''' <summary>
    ''' Forward search over the loaded rows, from fromLine and, in that first row only, from
    ''' fromColumn. A row qualifies when its Tag text contains the term and its end offset,
    ''' bBlockPointer plus linePtr(row + 1, 1), is at or past findPosInFile. Its fields are then
    ''' split into tuFields and tested one by one. On a hit the cell becomes the current find
    ''' position and is selected with events blocked. Otherwise False is returned and fnPtr is left
    ''' unchanged.
    ''' </summary>
    Function FoundInPage(Optional fromLine As Integer = 0, Optional fromColumn As Integer = 0) As Boolean
        Dim cellFound As Boolean
        Dim blockE As Boolean
        Dim cellText As String
        Dim iCounter As Integer
        Dim iPos As Integer, ignoreLastCol As Integer
        ' The caller's blockEvents value is saved so it can be restored after selectCell runs with
        ' it forced to True.
        blockE = blockEvents
        ' Reset on every call, and set only when the matching column is hidden, for callers to
        ' warn about.
        warnIfHitHidden = False
        For thisLine = fromLine To dgvRowCount - 1
            cellText = DGV.Rows(thisLine).Tag.ToString
            ' The whole row is tested first, so rows without the term skip the field split
            ' entirely.
            iCounter = FoundText(cellText)
            If iCounter > 0 Then
                If flObject(fileChannel).bBlockPointer + linePtr(thisLine + 1, 1) >= findPosInFile Then
                    cellText = DGV.Rows(thisLine).Tag.ToString
                    ignoreLastCol = 0
                    ' Fills tuFields with the row's columns, so the tests below search each field
                    ' rather than the whole row.
                    splitTMXGetColsAndWfcTxt(cellText, ignoreLastCol)
                    For thisCol = fromColumn To dgvColumnCount(fileChannel) - 1
                        ' At most eleven columns per row, indexes 0 to 10, are examined.
                        If thisCol > 10 Then Exit For
                        ' A negative bStatus marks the TMX layout, where each field has an offset
                        ' xCol(10, column + 1) from the row start. Only fields beyond
                        ' findPosInFile count, so a repeated search does not land on the cell just
                        ' found.
                        If flObject(fileChannel).bStatus < 0 Then
                            ' TMX files
                            If flObject(fileChannel).bBlockPointer + linePtr(thisLine, 1) + xCol(10, thisCol + 1) > findPosInFile Then
                                ' revFoundText serves only as a presence test here: with -2 it
                                ' scans the whole field from its end, and any positive result
                                ' counts as a hit.
                                iPos = revFoundText(tuFields(thisCol), -2)
                                If iPos > 0 Then
                                    cellFound = True
                                    If Not DGV.Columns(thisCol).Visible Then
                                        warnIfHitHidden = True
                                    End If
                                    Exit For
                                End If
                            End If
                        Else
                            ' Non-TMX rows have no per-field offsets, so the first field from
                            ' fromColumn that contains the term is taken.
                            iPos = revFoundText(tuFields(thisCol), -2)
                            If iPos > 0 Then
                                cellFound = True
                                If Not DGV.Columns(thisCol).Visible Then
                                    warnIfHitHidden = True
                                End If
                                Exit For
                            End If
                        End If
                    Next thisCol
                End If
            End If
            ' fromColumn applies only to the first row examined; each later row is searched from
            ' column 0.
            fromColumn = 0 : If cellFound Then Exit For
        Next thisLine
        ' thisLine and thisCol are not local, so after the loop they hold the found cell, or the
        ' loop's end values when nothing matched. They are pulled back to 0 when past the grid or
        ' the field array.
        If thisLine > dgvRowCount Then thisLine = 0
        If thisCol >= tuFields.Length Then thisCol = 0
        If cellFound Then
            ' Puts the find position four characters past the start of the found cell, so the next
            ' forward search resumes beyond it. Example: row start 1200 and cell offset 35 give
            ' 1239.
            findPosInFile = linePtr(thisLine, 0) + xCol(10, thisCol + 1) + 4
            fnPtr(fileChannel, 0) = thisLine
            fnPtr(fileChannel, 1) = thisCol
            ' For a hidden column the cell pointer falls back to tuSourceIdx, while findPosInFile
            ' still refers to the hidden cell.
            If Not DGV.Columns(thisCol).Visible Then fnPtr(fileChannel, 1) = tuSourceIdx
            ' Events are blocked so grid selection handlers do not react to this move; the saved
            ' value is restored right after.
            blockEvents = True
            selectCell(False)
            blockEvents = blockE
            FoundInPage = True
        Else
            FoundInPage = False
        End If
    End Function

    ''' <summary>
    ''' Backward counterpart of FoundInPage. Negative defaults start at the last row and last
    ''' column, and a too-large fromCol is clamped to the last column. Rows qualify when they
    ''' contain the term and start at or before findPosInFile. Unlike FoundInPage, selection runs
    ''' with events live and the status bar is refreshed.
    ''' </summary>
    Public Function revFoundInPage(Optional fromLine As Integer = -1, Optional fromCol As Integer = -1) As Boolean
        ' Not blocking events
        Dim cellFound As Boolean
        Dim cellText As String
        Dim iCounter As Integer, iPos As Integer
        Dim ignoreLastCol As Integer
        If fromLine < 0 Then fromLine = dgvRowCount - 1
        If fromCol < 0 Then fromCol = dgvColumnCount(fileChannel) - 1
        If fromCol > dgvColumnCount(fileChannel) - 1 Then fromCol = dgvColumnCount(fileChannel) - 1
        For thisLine = fromLine To 0 Step -1
            cellText = DGV.Rows(thisLine).Tag.ToString
            iCounter = FoundText(cellText)
            If iCounter > 0 Then
                ' Only rows that start at or before the current find position can hold an earlier
                ' match.
                If linePtr(thisLine, 0) <= findPosInFile Then
                    cellText = DGV.Rows(thisLine).Tag.ToString
                    ignoreLastCol = 0
                    splitTMXGetColsAndWfcTxt(cellText, ignoreLastCol)
                    For thisCol = fromCol To 0 Step -1
                        ' In TMX layout a field counts only when its start, row start plus
                        ' xCol(10, column), is not past findPosInFile.
                        If flObject(fileChannel).bStatus < 0 Then
                            ' TMX files
                            If linePtr(thisLine, 0) + xCol(10, thisCol) <= findPosInFile Then
                                iPos = revFoundText(tuFields(thisCol), -2)
                                If iPos > 0 Then
                                    cellFound = True
                                    Exit For
                                End If
                            End If
                        Else
                            ' Non-TMX fields are tested with the forward FoundText, and any
                            ' positive position marks the cell.
                            iPos = FoundText(tuFields(thisCol))
                            If iPos > 0 Then
                                cellFound = True
                                Exit For
                            End If
                        End If
                    Next thisCol
                End If
            End If
            If cellFound Then Exit For
            ' Each row after the first is searched from its last column.
            fromCol = dgvColumnCount(fileChannel) - 1
        Next thisLine
        If cellFound Then
            ' Puts the find position four characters before the found cell's start, so the next
            ' backward search stops short of it. Example: row start 1200 and cell offset 35 give
            ' 1231.
            findPosInFile = linePtr(thisLine, 0) + xCol(10, thisCol) - 4
            fnPtr(fileChannel, 0) = thisLine
            fnPtr(fileChannel, 1) = thisCol
            selectCell(False)
            updateStatusBar()
            revFoundInPage = True
        Else
            revFoundInPage = False
        End If
    End Function
    ''' <summary>
    ''' Searches theText backward for findText(fileChannel) and returns the 1-based start of the
    ''' last accepted match, or 0. Each InStrRev candidate is checked for word borders when findWW
    ''' is on, and for a valid entry when fnPtr(fileChannel, 5) is positive. A rejected candidate is
    ''' stored negated, and the search resumes before it. With adjustUTF8 and bUnicode 3,
    ''' diffUTF16toUTF8 of the text up to the match is added to the result.
    ''' </summary>
    Public Function revFoundText(ByRef theText As String, Optional iOffset As Integer = -2, Optional adjustUTF8 As Boolean = False) As Integer
        ' Searching backwards
        ' iOffset is the search starting position, from the end of the strig
        Dim tempOffset As Integer
        If theText.Length < 1 Then
            revFoundText = 0 : Exit Function
        Else
            ' -2 means start at the very end of the text. Any other offset must leave room for the
            ' whole term, otherwise the call returns 0.
            If iOffset = -2 Then
                iOffset = theText.Length
            ElseIf iOffset < 1 Or iOffset > theText.Length - findText(fileChannel).Length Then
                revFoundText = 0 : Exit Function
            End If
        End If
        ' with a tab, it is a table cell search
        If InStr(findText(fileChannel), vbTab) > 0 Then tempOffset = InStr(theText, findText(fileChannel))
        ' Get the first occurence of string
        If tempOffset > 1 Then
            ' did we get a first occurence BEFORE?
            If InStr(tempOffset - 1, theText, findText(fileChannel), findCase(fileChannel)) < tempOffset - 1 Then
                ' InStr from a start position returns a position at or after that start, or 0, so
                ' this test is true only when the case-aware search finds nothing.
                tempOffset = 0
            End If
            ' probably yes, check if there are not others before that
            If InStr(tempOffset - 1, theText, findText(fileChannel), findCase(fileChannel)) = 0 Then
                tempOffset = 0
            End If
        End If
        ' A term containing a tab is matched once, forward, and returned here, possibly 0; the
        ' word-border and entry checks below never apply to it.
        If findText(fileChannel).Contains(vbTab) Then Return tempOffset
        Do
            ' Offset is negative for words before or after; change to positive to check
            iOffset = InStrRev(theText, findText(fileChannel), iOffset, findCase(fileChannel))

            ' Example of the rejection path: a candidate at 10 that fails the word test becomes
            ' -10, and the loop end restarts InStrRev from 9.
            If iOffset > 0 Then
                If findWW(fileChannel) Then
                    ' word wise find
                    If iOffset > 1 Then
                        ' A match not at position 1 must follow a character found in
                        ' LeftWordBorder; negating the offset rejects it but keeps the place to
                        ' resume from.
                        If InStr(LeftWordBorder, Mid(theText, iOffset - 1, 1)) = 0 Then iOffset = iOffset * -1
                    End If

                    ' The right-border test is skipped when the left test already negated the
                    ' offset, or when the match starts at the last character.
                    If iOffset > 0 And iOffset < Len(theText) Then
                        If InStr(RightWordBorder, Mid(theText, iOffset + findText(fileChannel).Length, 1)) = 0 Then iOffset = iOffset * -1
                    End If
                End If

                ' fnPtr(fileChannel, 5) switches the entry check on; without it any textual match
                ' is accepted.
                If iOffset > 0 And fnPtr(fileChannel, 5) > 0 Then
                    If Not lineAtPointerIsValid(theText, iOffset) Then
                        If iOffset > 4 Then
                            ' When the enclosing entry is invalid, the search resumes at least
                            ' four characters earlier; InStrRev returning 0 there ends the search
                            ' as not found.
                            iOffset = (iOffset - 3) * -1
                        Else
                            ' A rejected match within the first four characters leaves nothing
                            ' earlier to try, so the search ends as not found.
                            iOffset = 0
                        End If
                    End If
                End If
            End If

            If iOffset > 0 Then
                ' Only with adjustUTF8 on a bUnicode 3 file is the character position shifted by
                ' diffUTF16toUTF8 of the text up to the match.
                If flObject(fileChannel).bUnicode = 3 And adjustUTF8 Then
                    revFoundText = iOffset + diffUTF16toUTF8(Mid(theText, 1, iOffset))
                    Exit Function
                Else
                    revFoundText = iOffset
                    Exit Function
                End If
            ElseIf iOffset > -1 Then
                revFoundText = iOffset
                Exit Function                               ' not found
            End If

            ' A negative offset resumes one character before the rejected match; the loop ends
            ' once that reaches 0.
            iOffset = Math.Abs(iOffset) - 1
        Loop Until iOffset < 1
    End Function
    ''' <summary>
    ''' Forward search for findText(fileChannel) in theText from iOffset, returning the 1-based
    ''' start of the first accepted match, or 0. Candidates come from InStr with the channel's
    ''' findCase. They pass the same word-border and entry checks as in revFoundText. Rejected ones
    ''' are negated, and the search resumes after them. The bUnicode 3 adjustment works as in
    ''' revFoundText.
    ''' </summary>
    Public Function FoundText(ByRef theText As String, Optional iOffset As Integer = 1, Optional ByVal adjustUTF8 As Boolean = False) As Integer
        ' theText is the line
        If theText.Length < findText(fileChannel).Length Then
            FoundText = 0
            Exit Function                                       ' text not found
        ElseIf iOffset < 1 Or iOffset > theText.Length - findText(fileChannel).Length + 1 Then
            ' Starts that leave too little room are refused. With a 20-character line and a
            ' 5-character term, only starts 1 to 16 are searched.
            FoundText = 0
            Exit Function                                       ' text not found
        End If
        ' A tab in the term makes this a table search. iOffset is then ignored and the first match
        ' in the whole line is returned, without word or entry checks.
        If InStr(findText(fileChannel), vbTab) > 0 Then
            ' table search
            iOffset = InStr(theText, findText(fileChannel))
            If iOffset > 1 Then
                ' did we get a first occurence BEFORE?
                If InStr(iOffset - 1, theText, findText(fileChannel), findCase(fileChannel)) < iOffset - 1 Then
                    iOffset = 0
                End If
                ' probably yes, check if there are not others before that
                If InStr(iOffset - 1, theText, findText(fileChannel), findCase(fileChannel)) = 0 Then
                    iOffset = 0
                End If
            End If
            FoundText = iOffset
            Exit Function
        End If
        Do While iOffset > 0
            ' iOffset is positive on every pass: the start is validated above, and rejected
            ' candidates are made positive again before looping.
            iOffset = InStr(iOffset, theText, findText(fileChannel), findCase(fileChannel))
            If iOffset = 0 Then
                Exit Do ' not found
            End If

            If findWW(fileChannel) Then
                ' word wise find
                If iOffset > 1 Then
                    ' Same border rule as in revFoundText: a negative offset marks a rejected
                    ' candidate and keeps its place.
                    If InStr(LeftWordBorder, Mid(theText, iOffset - 1, 1)) = 0 Then iOffset = iOffset * -1
                End If

                If iOffset > 0 And iOffset < Len(theText) Then
                    If InStr(RightWordBorder, Mid(theText, iOffset + Len(findText(fileChannel)), 1)) = 0 Then iOffset = iOffset * -1
                End If
            End If

            ' If the entry holding the match fails lineAtPointerIsValid, the search resumes at
            ' least two characters further on, so the loop checks the next occurrence rather
            ' than returning it.
            If iOffset > 0 And fnPtr(fileChannel, 5) > 0 Then
                If Not lineAtPointerIsValid(theText, iOffset) Then
                    iOffset = (iOffset + 1) * -1
                End If
            End If

            If iOffset > 0 Then
                If flObject(fileChannel).bUnicode = 3 And adjustUTF8 Then
                    FoundText = iOffset + diffUTF16toUTF8(Mid(theText, 1, iOffset))
                    Exit Function
                Else
                    FoundText = iOffset
                    Exit Function
                End If
            ElseIf iOffset > -1 Then
                FoundText = iOffset
                Exit Function                               ' not found
            Else
                ' Example: a candidate at 7 rejected by the word test becomes -7, and the next
                ' InStr starts at 8.
                iOffset = Math.Abs(iOffset) + 1
            End If
        Loop
        ' Reached only when InStr found nothing, so the result is 0.
        FoundText = iOffset
    End Function
    ''' <summary>
    ''' Decides whether the entry around thePointer is acceptable for a match. It looks back for a
    ''' start tag and forward for an end tag. If either is missing, or they are less than six
    ''' characters apart, the match counts as valid. Otherwise the entry text goes to
    ''' lineStatusAndSplit. Only status 1, or status 3 while singleBlockPtr holds more than four
    ''' elements, counts as valid.
    ''' </summary>
    Public Function lineAtPointerIsValid(ByRef theText As String, thePointer As Integer) As Boolean
        Dim tmpPos As Integer
        Dim tmpPosEnd As Integer
        Dim iReturn As Integer

        tmpPos = posRevStartTag(theText, thePointer)
        If tmpPos = 0 Then
            lineAtPointerIsValid = True                     ' no issue
            Exit Function
        End If
        tmpPosEnd = posEndTag(theText, thePointer)
        If tmpPosEnd = 0 Or tmpPosEnd < tmpPos + 6 Then
            lineAtPointerIsValid = True                     ' no issue
            Exit Function
        End If
        ' The length is tmpPosEnd - tmpPos plus endEntryTag.Length + 2. Example: tmpPos 100,
        ' tmpPosEnd 180 and a 6-character end tag take 88 characters.
        iReturn = lineStatusAndSplit(Mid(theText, tmpPos, tmpPosEnd - tmpPos + endEntryTag.Length + 2), True)
        If iReturn = 1 Or (singleBlockPtr.Length > 4 And iReturn = 3) Then
            lineAtPointerIsValid = True                     ' good as is
        Else
            lineAtPointerIsValid = False                    ' fix needed
        End If
    End Function
#End Region


    ''' <summary>
    ''' Escape cancels the search and Return starts a new one. Ctrl+N or Ctrl+Down repeats forward,
    ''' and Ctrl+Up or Ctrl+P repeats backward. Any other key returns right after HideModeless.
    ''' </summary>
    Private Sub searchBox_KeyUp(sender As Object, e As KeyEventArgs) Handles searchBox.KeyUp
        Dim repeatFind As Integer = 0
        Dim temp1 As String = ""
        HideModeless()
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            ' fnPtr(fileChannel, 11) is cleared here. It is set to 1 after a forward search that
            ' finds something, or after any backward search.
            fnPtr(fileChannel, 11) = 0
            ' Forwarded as a new key event, so the grid's own Escape handling runs as if the key
            ' had been pressed there.
            DGV_KeyDown(DGV, New System.Windows.Forms.KeyEventArgs(Keys.Escape))
            setActiveControl(False)
            Exit Sub
        End If
        ' Repeat keys count only with Control held; plain Up and Down reach the exit below.
        If e.Control AndAlso (e.KeyCode = Keys.N Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.Up Or e.KeyCode = Keys.P) Then
            repeatFind = 1
        End If
        If repeatFind = 0 And Not e.KeyCode = Keys.Return Then Exit Sub
        ' Nothing is searched while the grid is hidden or has no rows.
        If Not DGV.Visible Or dgvRowCount < 1 Then Exit Sub
        utf8Search = ""
        temp1 = Trim(searchBox.Text)
        ' An empty entry, or text containing the magnifier glyph, redisplays the editor page
        ' instead of searching.
        If Len(temp1) < 1 Or InStr(temp1, "🔍") > 0 Then
            displayEditorPage(True, False)
            Exit Sub
        End If
        findText(fileChannel) = temp1
        ' The first search splits the term on tabs into searchWords; later searches replace only
        ' element 0, leaving the other elements from before.
        If searchWords Is Nothing Then
            searchWords = Split(findText(fileChannel), vbTab)
        Else
            searchWords(0) = findText(fileChannel)
        End If
        DGV.Refresh()
        If e.KeyCode = Keys.Return Then
            ' Return restarts from the first cell. Setting findPosInFile one before bBlockPointer
            ' makes the search cover the whole loaded block.
            fnPtr(fileChannel, 0) = 0
            fnPtr(fileChannel, 1) = 0
        End If

        If (e.KeyCode = Keys.N) Or (e.KeyCode = Keys.Down) Or (e.KeyCode = Keys.Return) Then
            e.SuppressKeyPress = True
            If e.KeyCode = Keys.Return Then
                findPosInFile = flObject(fileChannel).bBlockPointer - 1
                searchInFile("")
            Else
                searchInFile(" again")
            End If
            ' Success is judged from the status bar text: the help tip and the flag follow only
            ' when it does not report "was not found".
            If InStr(ToolStripStatusLabel1.Text, "was not found") = 0 Then
                showHelp(18, "Finding text (" & ctrlKey & "+F)", "Found text is highlighted.~~To cancel a search and the associated highlights, click in the search bar, press Escape", MsgBoxStyle.OkOnly, "")
                fnPtr(fileChannel, 11) = 1
            End If
        End If
        If (e.KeyCode = Keys.Up) Or (e.KeyCode = Keys.P) Then
            e.SuppressKeyPress = True
            fnPtr(fileChannel, 11) = 1
            searchBack(" again")
        End If
        setActiveControl(False)
    End Sub

    ''' <summary>
    ''' Shows or hides the close label named "tabX" plus the given suffix, and does nothing while
    ''' events are blocked.
    ''' </summary>
    Sub tabXEnter(ByVal i As String, isEnter As Boolean)
        If blockEvents Then Exit Sub
        With Controls("tabX" & i)
            .Visible = isEnter
            If isEnter Then .BringToFront()
        End With
    End Sub
    ''' <summary>
    ''' If a form mouse-down is still recorded, hovering only clears that state. Otherwise the label
    ''' is highlighted when its text contains "x", and visibleTabX is then cleared.
    ''' </summary>
    Private Sub tabXMouseEnter(sender As Object, e As System.EventArgs) Handles tabX0.MouseEnter, tabX1.MouseEnter, tabX2.MouseEnter, tabX3.MouseEnter, tabX4.MouseEnter
        Dim thisLabel As Label
        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            Exit Sub
        End If
        thisLabel = sender
        visibleTabX = thisLabel.Name
        If InStr(Controls(visibleTabX).Text, "x") > 0 Then
            thisLabel.ForeColor = UItextColor
            thisLabel.BringToFront()
            visibleTabX = ""
        End If
    End Sub
    ''' <summary>
    ''' Hides the close label by giving its text its back color, but only while visibleTabX names a
    ''' label whose text contains "x".
    ''' </summary>
    Private Sub tabXMouseLeave(sender As Object, e As System.EventArgs) Handles tabX0.MouseLeave, tabX1.MouseLeave, tabX2.MouseLeave, tabX3.MouseLeave, tabX4.MouseLeave
        Dim thisLabel As Label
        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            Exit Sub
        End If
        If visibleTabX.Length > 0 Then
            If InStr(Controls(visibleTabX).Text, "x") > 0 Then
                thisLabel = sender
                thisLabel.ForeColor = thisLabel.BackColor
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows a tab's close label, found by replacing "Label" with "X" in the name (tabLabel2 gives
    ''' tabX2). tabBack has no "Label" in its name and only clears the mouse-down state.
    ''' </summary>
    Private Sub tabLabelMouseEnter(sender As Object, e As System.EventArgs) Handles tabBack.MouseEnter, tabLabel0.MouseEnter, tabLabel1.MouseEnter, tabLabel2.MouseEnter, tabLabel3.MouseEnter, tabLabel4.MouseEnter
        Dim thisLabel As Label
        thisLabel = sender
        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
        End If
        If InStr(thisLabel.Name, "Label") > 0 Then
            visibleTabX = Replace(thisLabel.Name, "Label", "X")
            Controls(visibleTabX).ForeColor = UItextColor
            Controls(visibleTabX).BringToFront()
        End If
    End Sub
    ''' <summary>
    ''' Picks the tab icon from the file type. A label text containing ".tmp" forces type 13, and
    ''' every unlisted type gets the wf image.
    ''' </summary>
    Sub setTabIcon(ByVal myLabel As System.Windows.Forms.Label, localFileType As Integer)
        If noIconsOnTabs Then
            myLabel.Image = Nothing
            Exit Sub
        End If
        If InStr(myLabel.Text, ".tmp") > 0 Then localFileType = 13
        Select Case localFileType
            Case 5                     ' WORD
                myLabel.Image = My.Resources.word
            Case 3, 4                  ' OASIS
                myLabel.Image = My.Resources.oasis
            Case 6, 7                  ' WFS
                myLabel.Image = My.Resources.WFS
            Case 13                     ' clipboard
                myLabel.Image = My.Resources.clip
            Case Else
                myLabel.Image = My.Resources.wf
        End Select
    End Sub
    ''' <summary>
    ''' Hides the matching close label by giving it the tab's back color, unless its text contains
    ''' "x", and then clears visibleTabX.
    ''' </summary>
    Private Sub tabLabelMouseLeave(sender As Object, e As System.EventArgs) Handles tabBack.MouseLeave, tabLabel0.MouseLeave, tabLabel1.MouseLeave, tabLabel2.MouseLeave, tabLabel3.MouseLeave, tabLabel4.MouseLeave
        Dim thisLabel As Label
        thisLabel = sender
        If InStr(thisLabel.Name, "Label") > 0 Then
            visibleTabX = Replace(thisLabel.Name, "Label", "X")
            If InStr(Controls(visibleTabX).Text, "x") = 0 Then
                Controls(visibleTabX).ForeColor = thisLabel.BackColor
                visibleTabX = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' A True result from finalizeCell(True) cancels the minimize.
    ''' </summary>
    Private Sub iconMin_Click(sender As Object, e As EventArgs) Handles iconMin.Click
        If finalizeCell(True) Then Exit Sub
        HideModeless()
        Me.WindowState = FormWindowState.Minimized
    End Sub
    Private Sub iconMax_Click(sender As Object, e As EventArgs) Handles iconMax.Click
        If finalizeCell(True) Then Exit Sub
        HideModeless()
        ' Events stay blocked while the size changes; tabs and editor are then redrawn. formWidth
        ' and formHeight hold the size saved on the last maximize, and restoring goes back to it.
        blockEvents = True
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
            Me.Width = formWidth
            Me.Height = formHeight
            windowIsMaximized = False
        Else
            formWidth = Me.Width
            formHeight = Me.Height
            Me.WindowState = FormWindowState.Maximized
            windowIsMaximized = True
        End If
        blockEvents = False
        drawTabs()
        redrawEditor()
    End Sub
    ''' <summary>
    ''' Closes whichever modeless panel modelessFormRunning names. The whole call is skipped when
    ''' vbBusy, blockEvents and isPcom are all set.
    ''' </summary>
    Sub HideModeless()
        If vbBusy And blockEvents And isPcom Then Exit Sub
        Select Case modelessFormRunning
            Case 2
                showHideHamburgerMenu()
                Exit Select
            Case 1
                ' While WebBrowserTarget is visible this returns at once, leaving blockEvents and
                ' suspendDisplay as they are.
                If WebBrowserTarget.Visible Then Exit Sub
                gridEditBox.Visible = False
                modelessFormRunning = 0
                suspendDisplay = False
                Exit Select
            Case 4
                showHideFileProperties(False)
                Exit Select
            Case 5
                ' The address bar is restored and the state cleared only when events are not
                ' blocked and no bus form is shown.
                If Not blockEvents And Not busFormShown Then
                    setAddressBar(True)
                    modelessFormRunning = 0
                End If
                Exit Select
            Case 256
                If busFormShown Then busFormClose()
                Exit Select
            Case 456
                If busFormShown Then busFormClose()
                Exit Select
            Case 3
                Exit Select
        End Select
        If gridLabelTestSize.Visible And DGV.Visible Then
            gridLabelTestSize.Visible = False
        End If
        If WebBrowserTarget.Visible And DataGridView2.Visible Then
            makeGridView2Visible(False)
        End If
        ' Every path that reaches this point lifts event blocking and display suspension.
        blockEvents = False
        suspendDisplay = False
    End Sub
    ''' <summary>
    ''' Unless finalizeCell(True) cancels, the panel is hidden and a fileChannel above 4 is reset to
    ''' 0. All files are then closed and applicationIsClosing is set before the form closes. An
    ''' exception from Close is ignored.
    ''' </summary>
    Private Sub iconCloseClick(sender As Object, e As EventArgs) Handles iconClose.Click
        If finalizeCell(True) Then Exit Sub
        HideModeless()
        If fileChannel > 4 Then fileChannel = 0
        closeAll()
        applicationIsClosing = True
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub iconCloseMouseEnter(sender As Object, e As EventArgs) Handles iconClose.MouseEnter
        iconClose.BackColor = Color.Red
    End Sub
    Private Sub iconMouseEnter(sender As Object, e As EventArgs) Handles iconMin.MouseEnter, iconMax.MouseEnter
        Dim ci As Label = sender
        ci.BackColor = tabSeps.BackColor
    End Sub
    Private Sub iconMouseLeave(sender As Object, e As EventArgs) Handles iconMin.MouseLeave, iconMax.MouseLeave, iconClose.MouseLeave
        Dim ci As Label = sender
        ci.BackColor = idleTabBackColor
    End Sub

    Sub OpenAnyFile()
        If vbBusy And blockEvents And isPcom Then Exit Sub
        isFirstSegment = 1
        autoMode = 0
        wasWarnedForTags = False
        readBuilder = False
        writeBuilder(fileChannel) = False
        translationInProgress = False
        If fileChannel < 0 Or fileChannel > 5 Then fileChannel = 0
        ' mtChannel is clamped before the next line indexes flObject with it; it is set to 0
        ' further down.
        If mtChannel < 0 Or mtChannel > 21 Then mtChannel = 0
        ' de-reference the http client
        If flObject(mtChannel).bHttpClient IsNot Nothing Then flObject(mtChannel).bHttpClient = Nothing

        fileName(10, 0) = ""
        startEntryTag = ""
        savedGridCntLines = 0
        flObject(fileChannel).bStatus = 0

        ' A tab without a file name has its 22 column offsets, xCol(fileChannel, 0 to 21), zeroed.
        If Len(fileName(fileChannel, 0)) < 1 Then
            For x = 0 To 21
                xCol(fileChannel, x) = 0
            Next
        End If

        ' A name containing "://" clears the editor display first.
        If InStr(fileName(fileChannel, 0), "://") > 0 Then
            emptyWindow(False)                                               ' displays nothing
        End If

        ' catUsesMT is recomputed from the 20 isMTactive slots unless catMinimalSetup is set.
        If Not catMinimalSetup Then
            catUsesMT = False
            For x = 0 To 19
                If isMTactive(x) Then catUsesMT = True : Exit For
            Next
        End If


        singleBlock = ""
        findNextIcon.Visible = False
        searchBox.Text = ""
        drawTabs()
        mtChannel = 0
        redrawEditor()
        updateStatusBar()
    End Sub

    ''' <summary>
    ''' Clears every find, replace and filter setting of the current channel. Filter fields use two
    ''' slots per channel, fileChannel and fileChannel + 10, while filterOffset is shared. findCase
    ''' returns to Binary, a case-sensitive comparison.
    ''' </summary>
    Sub resetFiltersAndConcordance()
        findText(fileChannel) = ""
        findConcExact(fileChannel) = False
        findFilter(fileChannel, 0) = ""
        findFilter(fileChannel, 1) = ""
        findFilter(fileChannel, 2) = ""
        FR_ReplaceText(fileChannel) = ""
        findCase(fileChannel) = CompareMethod.Binary
        findWW(fileChannel) = False
        findSelected(fileChannel) = False
        FR_FindText(fileChannel) = ""
        FR_ReplaceText(fileChannel) = ""
        filterOperande(fileChannel) = ""
        filterOperande(fileChannel + 10) = ""
        filterField(fileChannel) = 0
        filterField(fileChannel + 10) = 0
        filterOperator(fileChannel) = 0
        filterOperator(fileChannel + 10) = 0
        concordanceIndex(fileChannel) = 0
        filterOffset = 0
    End Sub
    ''' <summary>
    ''' Tab is swallowed in the address box. Ctrl+O is handed to the grid's key handler with events
    ''' unblocked.
    ''' </summary>
    Private Sub addressBox_KeyUp(sender As Object, e As KeyEventArgs) Handles addressBox.KeyUp
        If e.KeyCode = Keys.Tab Then
            e.SuppressKeyPress = True
        ElseIf (e.KeyCode = Keys.O) And e.Control Then
            blockEvents = False
            DGV_KeyDown(addressBox, e)
            DGV.Visible = True
            setActiveControl(False)
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Enter Then
            ' Enter opens the connection or file typed; on the address shown it reopens the tab's file.
            If InStr(addressBox.Text, "://") > 0 And InStr(addressBox.Text, "*****") = 0 Then closeBinaryFile() : fileName(fileChannel, 0) = addressBox.Text.Trim
            ' The typed address is taken over only when it has "://" and no run of five asterisks.
            ' Otherwise the tab's current file name goes to userOpensFile unchanged.
            userOpensFile(fileName(fileChannel, 0))
            reallyOpenFile()
        End If
    End Sub
    ''' <summary>
    ''' Opens the save dialog in the default file's folder, or in applicationDir when it has none.
    ''' It returns the chosen path, or an empty string on cancel. An empty filter keeps the dialog's
    ''' previous one.
    ''' </summary>
    Function saveFileAs(defaultFile As String, theFilter As String) As String
        Dim theDir As String
        Dim theFile As String, theExt As String
        theDir = "" : theFile = "" : theExt = ""
        ProcessFileName(defaultFile, theDir, theFile, theExt)
        If theDir = "" Then theDir = applicationDir
        SaveFileDialog1.InitialDirectory = theDir
        SaveFileDialog1.FileName = defaultFile
        If theFilter.Length > 0 Then SaveFileDialog1.Filter = theFilter
        If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            saveFileAs = SaveFileDialog1.FileName
        Else
            saveFileAs = ""
        End If
    End Function
    ''' <summary>
    ''' Shows the open dialog prefilled from defaultFile, or from the current tab's file when that
    ''' is empty. It returns the chosen path. Cancel returns an empty string, and so does an
    ''' exception outside the debugger.
    ''' </summary>
    Function browseOpenFile(theFilter As String, theDefault As String, Optional defaultFile As String = "") As String
        ' Purpose: finds stuff file
        Dim theDir As String, theFile As String, theExt As String
        Dim question As String
        theDir = "" : theFile = "" : theExt = ""
        If defaultFile.Length < 1 Then defaultFile = fileName(fileChannel, 0)
        ProcessFileName(defaultFile, theDir, theFile, theExt)
        OpenFileDialog1.Filter = theFilter
        ' DefaultExt becomes theDefault whenever the file itself or theDefault supplies an
        ' extension.
        If Len(theExt) < 1 Then theExt = theDefault
        If Len(theExt) > 0 Then OpenFileDialog1.DefaultExt = theDefault
        OpenFileDialog1.FileName = theFile 'start file name

        If Len(theDir) > 0 Then OpenFileDialog1.InitialDirectory = theDir
        Try
            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                Me.BringToFront()
                question = OpenFileDialog1.FileName        'selected file name
                Return question
            End If
        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error opening file", MsgBoxStyle.OkOnly, "+Tools") : Stop
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Filter entries come as description|pattern pairs, with txt as the default extension. Nothing
    ''' happens unless fileExists accepts the chosen path.
    ''' </summary>
    Private Sub iconBrowse_Click(sender As Object, e As EventArgs) Handles iconBrowse.Click
        Dim question As String
        HideModeless()
        modelessFormRunning = 0
        iconBrowse.ForeColor = UItextColor
        question = browseOpenFile("All +Tools files|*.txt;*.tmx;*.tbx;*.docx;*.txlf;*.tmp|" &
                        "Solnorix Classic|*.txt|" &
                        "TMX|*.tmx|" &
                        "TBX|*.tbx|" &
                        "Word DOCX|*.docx|" &
                        "All files|*.*", "txt", "")

        If fileExists(question, False) Then
            ' The old name and tab count are kept so the tab can be restored if the new file is
            ' refused.
            Dim oldFile As String = fileName(fileChannel, 0), oldTabs As Integer = nbrTabs
            closeBinaryFile()
            fileName(fileChannel, 0) = question                    ' opened file name
            userOpensFile(question)
            ' A refused file's tab was cleared (doNotOpenFile): the tab's own file is shown again.
            ' An empty tab (new, "+") stays empty.
            If Len(fileName(fileChannel, 0)) > 0 Then
                reallyOpenFile()
            Else
                If Len(oldFile) > 0 Then fileName(fileChannel, 0) = makeFileName(oldFile)
                nbrTabs = oldTabs
                OpenAnyFile()
            End If
        End If
    End Sub

    Sub doNotOpenFile()
        ' The refused file's tab is cleared, then the tabs are counted up to the first one
        ' without a file name. The caller draws them once the tab has its own file back.
        fileName(fileChannel, 0) = ""
        ' fnPtr(fileChannel, 5) is the switch for the entry check in FoundText and revFoundText,
        ' and is cleared along with fnPtr(fileChannel, 3).
        fnPtr(fileChannel, 3) = 0
        fnPtr(fileChannel, 5) = 0
        ' Example: tab names "a", "b", "", "c" give nbrTabs 2; with all five named, the count
        ' stops at 5.
        nbrTabs = 0
        Do
            If Len(fileName(nbrTabs, 0)) < 1 Then Exit Do
            nbrTabs += 1
        Loop Until nbrTabs > 4
    End Sub

End Class
